/*
 * Wraps a COM loader window object. Editor hands in the editor, and Show shows or hides the window
 * with a simple-loader flag and a parent window handle. The remaining methods count, read and
 * remove the chosen data sources, either by index or by IName. Every member is an extern stub
 * forwarded to the COM object.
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
    [Guid("12B8D2A9-152F-11D3-9F97-00C04F6BDF0E")]
    [ClassInterface(ClassInterfaceType.None)]
    public class ObjectLoaderUIClass : ObjectLoaderUI, IObjectLoaderUI, IObjectLoaderUIProperties
    {
        /// <summary>
        /// Because the parameter is an [In] ref, the editor reference goes to the COM side only,
        /// and the caller's variable is not updated.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Editor([In] ref IEditor Editor);

        /// <summary>
        /// parentHWnd is a raw window handle passed as an int.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Show(bool Show, bool simpleLoader, int parentHWnd);

        /// <summary>
        /// Pair this with DataSourceCount to walk the source list by index.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern IName GetSourceFullName(int index);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void DeleteSourceFullName(IName sourceName);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void DeleteAllSources();

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int DataSourceCount();
    }
}
