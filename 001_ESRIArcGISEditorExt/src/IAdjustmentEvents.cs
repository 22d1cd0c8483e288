/*
 * Declares an IUnknown-based COM interface of three parameterless void event methods, so an
 * implementer gets only the call itself and must read any changed state elsewhere.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS;

namespace ESRI.ArcGIS.EditorExt
{
    #region IAdjustmentEvents
    [
    ComImport,
    Guid("6a156bd5-c3c1-4bda-88e7-97a1618e0aa6"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
    TypeLibType(TypeLibTypeFlags.FOleAutomation)
    ]
    public interface IAdjustmentEvents
    {
        void OnCurrentTransformationMethodChanged();
        void OnAdjustLayersChanged();
        void OnLimitedAdjustmentAreaChanged();
    }
    #endregion
}
