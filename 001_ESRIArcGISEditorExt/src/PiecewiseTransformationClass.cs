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
    /// <summary>
    /// Both the GEN and non-GEN interfaces are implemented, so each transform name exists in an
    /// array overload and a count overload, and C# picks one by argument types: double[] versus an
    /// int count followed by a ref double.
    /// </summary>
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("4212862A-ABCD-4EB2-A887-ED20732048D9")]
    [ClassInterface(ClassInterfaceType.None)]
    public class PiecewiseTransformationClass : PiecewiseTransformation, IPiecewiseTransformation, IPiecewiseTransformationGEN, ITransformationGEN, ITransformation
    {
        /// <summary>
        /// inMeasures is [In], so it is marshalled only toward the COM object; outMeasures is a
        /// plain ref and travels both ways, so the array the COM side returns replaces the
        /// caller's.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformMeasuresFF(esriTransformDirection Direction, [In] ref double[] inMeasures, ref double[] outMeasures);

        /// <summary>
        /// Mixed forms convert types across the call; here double measures go in and int measures
        /// come back.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformMeasuresFI(esriTransformDirection Direction, [In] ref double[] inMeasures, ref int[] outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformMeasuresIF(esriTransformDirection Direction, [In] ref int[] inMeasures, ref double[] outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformMeasuresII(esriTransformDirection Direction, [In] ref int[] inMeasures, ref int[] outMeasures);

        /// <summary>
        /// Points travel as flat arrays of doubles or ints rather than as IPoint objects, with the
        /// same [In] input and ref output split as the measure forms.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformPointsFF(esriTransformDirection Direction, [In] ref double[] inPoints, ref double[] outPoints);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformPointsFI(esriTransformDirection Direction, [In] ref double[] inPoints, ref int[] outPoints);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformPointsIF(esriTransformDirection Direction, [In] ref int[] inPoints, ref double[] outPoints);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformPointsII(esriTransformDirection Direction, [In] ref int[] inPoints, ref int[] outPoints);

        /// <summary>
        /// These explicit IPiecewiseTransformationGEN members repeat the public array signatures
        /// and are callable only through that interface.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformationGEN.TransformMeasuresFF(esriTransformDirection direction, [In] ref double[] inMeasures, ref double[] outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformationGEN.TransformMeasuresFI(esriTransformDirection direction, [In] ref double[] inMeasures, ref int[] outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformationGEN.TransformMeasuresIF(esriTransformDirection direction, [In] ref int[] inMeasures, ref double[] outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformationGEN.TransformMeasuresII(esriTransformDirection direction, [In] ref int[] inMeasures, ref int[] outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformationGEN.TransformPointsFF(esriTransformDirection direction, [In] ref double[] inPoints, ref double[] outPoints);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformationGEN.TransformPointsFI(esriTransformDirection direction, [In] ref double[] inPoints, ref int[] outPoints);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformationGEN.TransformPointsIF(esriTransformDirection direction, [In] ref int[] inPoints, ref double[] outPoints);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformationGEN.TransformPointsII(esriTransformDirection direction, [In] ref int[] inPoints, ref int[] outPoints);

        /// <summary>
        /// Both IPoint arrays are [In], so the COM side reads them and changes are not copied back;
        /// identityLinks is a geometry enumerator and extent an envelope, both passed as interface
        /// references.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void DefineFromControlPoints(bool NaturalNeighbor, [In] ref IPoint[] fromPoints, [In] ref IPoint[] toPoints, IEnumGeometry identityLinks, IEnvelope extent);

        /// <summary>
        /// FRestricted hides the member from automation clients; it takes WKSPointZ structs instead
        /// of IPoint objects, so each point is a plain value rather than a COM object.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [TypeLibFunc(TypeLibFuncFlags.FRestricted)]
        public virtual extern void DefineFromControlPointsEx(bool NaturalNeighbor, [In] ref WKSPointZ[] fromPoints, [In] ref WKSPointZ[] toPoints, IEnumGeometry identityLinks, IEnvelope extent);

        /// <summary>
        /// In the count forms, inMeasures and outMeasures are references to single values. A buffer
        /// is therefore passed as a ref to its first element, for example ref arr[0], together with
        /// the count cMeasures.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformMeasuresFF(esriTransformDirection Direction, int cMeasures, ref double inMeasures, ref double outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformMeasuresFI(esriTransformDirection Direction, int cMeasures, ref double inMeasures, ref int outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformMeasuresIF(esriTransformDirection Direction, int cMeasures, ref int inMeasures, ref double outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformMeasuresII(esriTransformDirection Direction, int cMeasures, ref int inMeasures, ref int outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformPointsFF(esriTransformDirection Direction, int cPoints, ref double inPoints, ref double outPoints);

        /// <summary>
        /// Only this FI count form and its interface twin mark inPoints as [In]. The other count
        /// forms pass inPoints as a plain ref, so it is marshalled in both directions.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformPointsFI(esriTransformDirection Direction, int cPoints, [In] ref double inPoints, ref int outPoints);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformPointsIF(esriTransformDirection Direction, int cPoints, ref int inPoints, ref double outPoints);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void TransformPointsII(esriTransformDirection Direction, int cPoints, ref int inPoints, ref int outPoints);

        /// <summary>
        /// These explicit IPiecewiseTransformation members repeat the public count signatures and
        /// are callable only through that interface.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformation.TransformMeasuresFF(esriTransformDirection Direction, int cMeasures, ref double inMeasures, ref double outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformation.TransformMeasuresFI(esriTransformDirection Direction, int cMeasures, ref double inMeasures, ref int outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformation.TransformMeasuresIF(esriTransformDirection Direction, int cMeasures, ref int inMeasures, ref double outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformation.TransformMeasuresII(esriTransformDirection Direction, int cMeasures, ref int inMeasures, ref int outMeasures);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformation.TransformPointsFF(esriTransformDirection Direction, int cPoints, ref double inPoints, ref double outPoints);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformation.TransformPointsFI(esriTransformDirection Direction, int cPoints, [In] ref double inPoints, ref int outPoints);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformation.TransformPointsIF(esriTransformDirection Direction, int cPoints, ref int inPoints, ref double outPoints);

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IPiecewiseTransformation.TransformPointsII(esriTransformDirection Direction, int cPoints, ref int inPoints, ref int outPoints);

        /// <summary>
        /// This is the count form of DefineFromControlPoints: numPoints says how many IPoint
        /// references follow, and fromPoints and toPoints are each passed as a ref to their first
        /// element.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void DefineFromControlPoints(bool NaturalNeighbor, int numPoints, [In] ref IPoint fromPoints, [In] ref IPoint toPoints, IEnumGeometry identityLinks, IEnvelope extent);

        /// <summary>
        /// This overload takes raw WKSPointZ structs for both the source and target points, as the
        /// array-based Ex form does. It is likewise restricted from automation.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [TypeLibFunc(TypeLibFuncFlags.FRestricted)]
        public virtual extern void DefineFromControlPointsEx(bool NaturalNeighbor, int numPoints, [In] ref WKSPointZ fromPoints, [In] ref WKSPointZ toPoints, IEnumGeometry identityLinks, IEnvelope extent);
    }
}
