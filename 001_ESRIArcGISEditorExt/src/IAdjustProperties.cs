/*
 * Declares an IUnknown-based, OLE Automation COM interface with one setter-style method for
 * adjustment properties.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS;

namespace ESRI.ArcGIS.EditorExt
{
    #region IAdjustProperties
    [
    ComImport,
    Guid("32f2068c-b2f1-467a-bf43-a645bd31f633"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
    TypeLibType(TypeLibTypeFlags.FOleAutomation)
    ]
    public interface IAdjustProperties
    {
        /// <summary>
        /// Takes the link ID value as a 32-bit integer and returns nothing.
        /// </summary>
        void ResetLinkID([In] Int32 value);
    }
    #endregion
}
