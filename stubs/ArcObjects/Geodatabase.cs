// Stand-in for the ArcObjects Geodatabase library: only the types and members this project's code calls.
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriElementType { esriETNone = 0, esriETJunction = 1, esriETEdge = 2 }
    public enum esriTopologyRuleType { esriTRTAny = 1 }

    [ComImport, Guid("EB5A87F3-AE82-4E90-B49D-D08626FCAFB3")] public interface IFields { }
    [ComImport, Guid("8418A021-B63A-488B-9446-9577EF6BD112")] public interface IField { }
    [ComImport, Guid("385FF546-F72F-47DF-BDE7-A3DE5ACD2D23")] public interface IQueryFilter { }
    [ComImport, Guid("785AA659-43C9-4E94-9EDB-536A824CD875")] public interface ISelectionSet { }
    [ComImport, Guid("73F9A70E-8DFE-47C3-8727-5E9532F9D2BA")] public interface IObjectClass { }
    [ComImport, Guid("D8D3A314-6B9B-4666-8234-F5B533269942")] public interface ITable { }
    [ComImport, Guid("404D2721-294B-4920-8F74-0A3C78618BEC")] public interface IFeatureClass : IObjectClass { }
    [ComImport, Guid("BEF373A8-9004-4F26-8DA6-4E31EAA2E8F4")] public interface IObject { }
    [ComImport, Guid("71D9477C-7D94-425A-B259-52E61C83F8EA")] public interface IFeature : IObject { }
    [ComImport, Guid("7AFE98D8-2868-4928-AA54-2FE4CEF99E15")] public interface IFeatureCursor { }
    [ComImport, Guid("0C3CF256-F3B9-4BC6-91D7-0D307B4BDD7F")] public interface ITopologyErrorFeature { }
    [ComImport, Guid("4114D998-3E18-482D-83D6-E6A9EA51532C")] public interface ITopologyGraph { }
    [ComImport, Guid("355A9780-0DBA-4C47-A2FB-3330B49D2141")] public interface IGeometricNetwork { }
    [ComImport, Guid("31BBF4AC-5C82-42B4-858C-5E5ED10C7D3B")] public interface IGeometricNetworkName { }
    [ComImport, Guid("7B936AC4-376C-4559-AFE1-6520D0FE6278")] public interface IEnumNameMapping { }
    [ComImport, Guid("3F4B99EB-1FD4-4EC9-8E65-67999A0C6740")] public interface IEnumNetEID { }
    [ComImport, Guid("7C2CE98E-6129-492C-839F-521E2F28B53E")] public interface IEnumInvalidObject { }

    /// <summary>The progress source interface whose events 001 delivers; its id is the one 001 asks the container for.</summary>
    [ComImport, Guid("29D3B6DD-3917-11D2-AADF-00C04FA33C20"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IFeatureProgress
    {
        string FeatureClassName { set; }
        bool IsCancelled { get; }
        int MaxFeatures { set; }
        int MinFeatures { set; }
        int Position { set; }
        int StepValue { set; }
        void Step();
    }
}
