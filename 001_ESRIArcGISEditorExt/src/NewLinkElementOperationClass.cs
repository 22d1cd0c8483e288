/*
 * Exposes a COM operation object to managed code. Creating the class asks the COM runtime for the
 * coclass named by the Guid attribute, and every member is an extern InternalCall stub that the
 * runtime forwards to that object. The object is configured through set_Name and set_Elements,
 * then run through IOperation's Do, Undo and Redo. CanUndo, CanRedo and MenuString report its
 * state. Each of the six IOperation members appears twice, once as a public virtual method and
 * once as an explicit interface member, so it can be called through the class or through an
 * IOperation reference.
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
    /// <summary>
    /// ClassInterfaceType.None means no class interface is generated, so calls travel only through
    /// the listed interfaces; FCanCreate marks the coclass as creatable with new.
    /// </summary>
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("35920C4D-019E-464D-841F-BAAD21A4E1BD")]
    [ClassInterface(ClassInterfaceType.None)]
    public class NewLinkElementOperationClass : NewLinkElementOperation, INewLinkElementOperation, IElementOperation, IOperation
    {
        /// <summary>
        /// The get_ and set_ prefixes are the raw accessor names of COM properties, exposed here as
        /// plain methods; BStr marshalling turns the returned COM string into a managed string.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_MenuString();

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool get_CanUndo();

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool get_CanRedo();

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Do();

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Undo();

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Redo();

        /// <summary>
        /// The [In] parameters of the setters are marshalled only toward the COM object, and
        /// nothing is copied back to the caller.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void set_Name([In, MarshalAs(UnmanagedType.BStr)] string A_1);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void set_Elements([In, MarshalAs(UnmanagedType.Interface)] IEnumElement A_1);

        /// <summary>
        /// These explicit members are reachable only through an IOperation reference; the public
        /// get_ methods above serve callers that hold the class type.
        /// </summary>
        extern string IOperation.MenuString
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        extern bool IOperation.CanUndo
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        extern bool IOperation.CanRedo
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IOperation.Do();

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IOperation.Undo();

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IOperation.Redo();
    }
}
