/*
 * Wraps a COM loader object whose methods take an editor, an input table with a query filter, an
 * output table with its fields, snapping and validation switches and a flush interval. They return
 * an ISelectionSet and hand back an IEnumInvalidObject through an out parameter. LoadObjects
 * carries a subtype switch and code, while LoadObjectsTemplate takes an edit template in their
 * place. The Step event is tied by ComSourceInterfaces to the COM source interface
 * IFeatureProgress, and the connection point methods are the COM plumbing that subscribing to that
 * event relies on.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.EditorExt;
using ESRI.ArcGIS.Editor;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.EditorExt
{
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("A00B572B-12D2-11D3-9F91-00C04F6BDF0E")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces("ESRI.ArcGIS.Geodatabase.IFeatureProgress, ESRI.ArcGIS.Geodatabase, Version=10.6.0.0, Culture=neutral, PublicKeyToken=8fc3cc631e44ad86\0\0")]
    public class ObjectLoaderClass : ObjectLoader, IObjectLoader, IFeatureProgress_Event, IObjectLoader2, ESRI.ArcGIS.Display.IConnectionPointContainer, ESRI.ArcGIS.esriSystem.ISupportErrorInfo
    {
        /// <summary>
        /// ppInvalidObjectEnum is an out parameter, so the caller need not initialise it, and the
        /// COM side fills it in; setSubType and subTypeCode are passed as a pair.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern ISelectionSet LoadObjects(IEditor Editor, ITable inputTable, IQueryFilter inputQueryFilter, ITable outputTable, IFields OutputFields, bool setSubType, int subTypeCode, bool snapToFeatures, bool applyValidation, int flushInterval, out IEnumInvalidObject ppInvalidObjectEnum);

        /// <summary>
        /// This is the explicit IObjectLoader2 form of the same signature, callable only through an
        /// IObjectLoader2 reference.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        extern ISelectionSet IObjectLoader2.LoadObjects(IEditor Editor, ITable inputTable, IQueryFilter inputQueryFilter, ITable outputTable, IFields OutputFields, bool setSubType, int subTypeCode, bool snapToFeatures, bool applyValidation, int flushInterval, out IEnumInvalidObject ppInvalidObjectEnum);

        /// <summary>
        /// The IEditTemplate takes the place of the setSubType and subTypeCode pair; the other
        /// parameters line up with LoadObjects.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern ISelectionSet LoadObjectsTemplate(IEditor Editor, ITable inputTable, IQueryFilter inputQueryFilter, IEditTemplate editTemplate, ITable outputTable, IFields OutputFields, bool snapToFeatures, bool applyValidation, int flushInterval, out IEnumInvalidObject ppInvalidObjectEnum);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void EnumConnectionPoints(out ESRI.ArcGIS.Display.IEnumConnectionPoints ppEnum);

        /// <summary>
        /// riid is passed as an [In] ref, which matches COM's pointer-to-GUID convention without
        /// copying anything back.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void FindConnectionPoint([In] ref Guid riid, out ESRI.ArcGIS.Display.IConnectionPoint ppCP);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void InterfaceSupportsErrorInfo([In] ref Guid riid);

        /// <summary>
        /// As an extern event it has no managed backing field; adding or removing a handler goes
        /// through the runtime's COM event glue.
        /// </summary>
        public virtual extern event IFeatureProgress_StepEventHandler Step;
    }
}
