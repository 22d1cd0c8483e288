/*
 * Lets C# code create the library's COM classes with new and hold them by a class-named type. Each
 * interface carries a Guid and a CoClass attribute, so the compiler turns new X() into creation of
 * XClass followed by a cast to X, and that cast queries the object for X's Guid. None of them
 * declares a member, so a caller who needs to call anything casts the object again to an interface
 * that does, such as IObjectLoader or ITraceTasks. Each such cast on a COM object asks for that
 * interface's id and throws InvalidCastException when the object does not answer it.
 */
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.EditorExt
{
	/// <summary>
	/// The coclass interfaces: each names its class, so "new X()" creates the X class. Their
	/// default interfaces are not known here, so they declare no members of their own.
	/// </summary>
	[ComImport, Guid("022C7568-53B5-4B12-A76D-9DE63D3E59D0"), CoClass(typeof(EdgeSnapTransformationMethodClass))]
	public interface EdgeSnapTransformationMethod
	{
	}

	/// <summary>
	/// Its Guid differs from that of IEditorSnapping, so holding an EditorSnapping does not give
	/// IEditorSnapping; getting that interface takes a separate cast.
	/// </summary>
	[ComImport, Guid("EBFD0E40-8DC3-4713-8D66-F52573732907"), CoClass(typeof(EditorSnappingClass))]
	public interface EditorSnapping
	{
	}

	[ComImport, Guid("19247982-B1C9-457E-8540-C0B98BF237D6"), CoClass(typeof(ErrorWindowClass))]
	public interface ErrorWindow
	{
	}

	[ComImport, Guid("22159669-93B5-4D5C-8FB9-E43EC25691EA"), CoClass(typeof(FieldMapClass))]
	public interface FieldMap
	{
	}

	/// <summary>
	/// To show the dialog, cast to IFieldMappingUI and call DoModal, since this interface has no
	/// slot for it.
	/// </summary>
	[ComImport, Guid("FB707FA9-AF06-465F-900E-04605576F6C9"), CoClass(typeof(FieldMappingUIClass))]
	public interface FieldMappingUI
	{
	}

	[ComImport, Guid("18DD7B3B-6E53-4D24-A13A-46FA33B280AB"), CoClass(typeof(FindAccumulationTaskClass))]
	public interface FindAccumulationTask
	{
	}

	[ComImport, Guid("2A6E70AF-1042-4179-A5E8-5EBA280FD71E"), CoClass(typeof(FindAncestorsTaskClass))]
	public interface FindAncestorsTask
	{
	}

	[ComImport, Guid("26919B0E-9877-4438-AADC-7B7E1821E1F6"), CoClass(typeof(FindConnectedTaskClass))]
	public interface FindConnectedTask
	{
	}

	[ComImport, Guid("BE1259B9-2113-4D35-9424-59B2738F20E8"), CoClass(typeof(FindDisconnectedTaskClass))]
	public interface FindDisconnectedTask
	{
	}

	[ComImport, Guid("BFC5A700-D115-404A-BBDB-C3BCB8D1695B"), CoClass(typeof(FindLoopsTaskClass))]
	public interface FindLoopsTask
	{
	}

	[ComImport, Guid("8FC836C2-46F9-49EB-BD1B-A6F14EED1A8B"), CoClass(typeof(FindPathUpstreamTaskClass))]
	public interface FindPathUpstreamTask
	{
	}

	[ComImport, Guid("6629C1F7-0F28-4140-9954-95C7DDAB9CBB"), CoClass(typeof(GNIncrementalLoaderClass))]
	public interface GNIncrementalLoader
	{
	}

	[ComImport, Guid("62037BD3-6495-4627-8FEE-92151CBA3136"), CoClass(typeof(GNIncrementalLoaderUIClass))]
	public interface GNIncrementalLoaderUI
	{
	}

	/// <summary>
	/// Operation members are declared on IElementOperation and IEditOperation; a cast from this
	/// type to either succeeds only if the object answers that interface's id.
	/// </summary>
	[ComImport, Guid("09E7A96F-7EBF-4992-9F7F-92C12E6263E7"), CoClass(typeof(NewLinkElementOperationClass))]
	public interface NewLinkElementOperation
	{
	}

	/// <summary>
	/// Loading goes through IObjectLoader.LoadObjects, or through IObjectLoader2 for the template
	/// form; the two have different ids, so cast to the one whose member the call needs.
	/// </summary>
	[ComImport, Guid("3354C20C-5267-4A2D-92F6-86E06C6B09AD"), CoClass(typeof(ObjectLoaderClass))]
	public interface ObjectLoader
	{
	}

	[ComImport, Guid("18F4D6D0-5404-4488-A0E2-756DF1F884CD"), CoClass(typeof(ObjectLoaderUIClass))]
	public interface ObjectLoaderUI
	{
	}

	[ComImport, Guid("BDFF31F3-E486-4A86-8FE3-4292A91F3A74"), CoClass(typeof(PiecewiseTransformationClass))]
	public interface PiecewiseTransformation
	{
	}

	[ComImport, Guid("27504752-941F-49F9-851D-9FD82E864579"), CoClass(typeof(PiecewiseTransformationMethodClass))]
	public interface PiecewiseTransformationMethod
	{
	}

	[ComImport, Guid("EE44754B-2103-4289-954C-1CBBE6B002E8"), CoClass(typeof(ProjectiveTransformationMethodClass))]
	public interface ProjectiveTransformationMethod
	{
	}

	[ComImport, Guid("80F482A9-F1BD-4BA0-9609-9179F71394AC"), CoClass(typeof(SharedEdgeRendererClass))]
	public interface SharedEdgeRenderer
	{
	}

	[ComImport, Guid("63CF82DC-C690-47A3-9A9A-F4E853A0BC0D"), CoClass(typeof(SharedFeaturesDockWindowClass))]
	public interface SharedFeaturesDockWindow
	{
	}

	[ComImport, Guid("D05C7262-4962-4679-8733-A5D1214A82C0"), CoClass(typeof(SharedFeaturesWindowClass))]
	public interface SharedFeaturesWindow
	{
	}

	[ComImport, Guid("22158B5A-4084-47CE-8D90-4466F773386A"), CoClass(typeof(TopologyLayerFactoryClass))]
	public interface TopologyLayerFactory
	{
	}

	[ComImport, Guid("BE65C380-DCA6-4AF8-B036-598C337AE068"), CoClass(typeof(TraceDownstreamTaskClass))]
	public interface TraceDownstreamTask
	{
	}

	[ComImport, Guid("7D10D90F-2DAE-4BB5-ADBB-1BE08E0A066E"), CoClass(typeof(TracePathTaskClass))]
	public interface TracePathTask
	{
	}

	[ComImport, Guid("0EA2D782-433F-4B16-89BF-3AC914D60AF9"), CoClass(typeof(TraceUpstreamTaskClass))]
	public interface TraceUpstreamTask
	{
	}

	[ComImport, Guid("E3D00E25-76AE-456E-BCA9-6A4DFE0EC53C"), CoClass(typeof(TrackPointOperationClass))]
	public interface TrackPointOperation
	{
	}

	[ComImport, Guid("57A86F8D-BD78-47FF-AE9A-1E6B545564CC"), CoClass(typeof(TransformedFeatureCursorFactoryClass))]
	public interface TransformedFeatureCursorFactory
	{
	}

	/// <summary>
	/// IUtilityNetworkAnalysisExt is empty as well, so trace settings are read by casting to
	/// ITraceTasks.
	/// </summary>
	[ComImport, Guid("0649260E-1FF8-4308-98D2-953DAFA02BF3"), CoClass(typeof(UtilityNetworkAnalysisExtClass))]
	public interface UtilityNetworkAnalysisExt
	{
	}
}
