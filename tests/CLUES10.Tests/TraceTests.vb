Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>The network tools, used on the map as a user would: press the tool, click a reach.</summary>
Public Class TraceTests
    Inherits ProgramTest

    Public Sub New(program As HostFixture)
        MyBase.New(program)
    End Sub

    ''' <summary>
    ''' These are the reaches selected by a trace from the outlet. Selected sorts its result, so
    ''' this list is in ascending order.
    ''' </summary>
    Private Shared ReadOnly All As Integer() = {1001, 1002, 1003, 1004, 1005, 1006, 1007, 1008}

    <Fact>
    Public Sub J2_AFlagOnAReachSelectsTheConnectedNetwork()
        program.Run(Sub()
                        program.Host.Press(Ids.Addin_clrSelect)
                        ' This point lies beside no reach, so no flag is added and the status bar
                        ' reports it.
                        ClickWith(Ids.Addin_Select, 7800, 3000)
                        Assert.Equal(0, program.Host.NetworkAnalysis.EdgeFlagCount)
                        Assert.Equal("No edge feature found at this location", program.Host.Application.Status(0))
                        ' One flag here selects every reach in All.
                        ClickWith(Ids.Addin_Select, 1200, 7500)
                        Assert.Equal(1, program.Host.NetworkAnalysis.EdgeFlagCount)
                        Assert.Equal(All, Selected())
                    End Sub)
    End Sub

    <Fact>
    Public Sub J3_ClearingRemovesFlagsBarriersAndTheSelection()
        program.Run(Sub()
                        ' Nothing is cleared first, so flags left by earlier tests may remain.
                        ' clrSelect must still remove all flags, barriers and the selection.
                        ClickWith(Ids.Addin_Select, 1200, 7500)
                        ClickWith(Ids.Addin_setBar2, 2800, 5500)
                        program.Host.Press(Ids.Addin_clrSelect)
                        Assert.Equal(0, program.Host.NetworkAnalysis.EdgeFlagCount)
                        Assert.Empty(program.Host.NetworkAnalysis.EdgeBarriers)
                        Assert.Equal(0, program.Host.Map.SelectionCount)
                    End Sub)
    End Sub

    <Fact>
    Public Sub J4_J5_ABarrierStopsTheTraceUntilBarriersAreCleared()
        program.Run(Sub()
                        program.Host.Press(Ids.Addin_clrSelect)
                        ClickWith(Ids.Addin_Select, 1200, 7500)
                        ClickWith(Ids.Addin_setBar2, 2800, 5500)
                        ' With the barrier in place, the trace from the same flag reaches only
                        ' 1001 and 1002.
                        Assert.Equal({1001, 1002}, Selected())
                        ' Clearing barriers reruns the trace from the remaining flag, so the full
                        ' network is selected again without a new click.
                        program.Host.Press(Ids.Addin_clrBar)
                        Assert.Empty(program.Host.NetworkAnalysis.EdgeBarriers)
                        Assert.Equal(All, Selected())
                        ' A click beside the reach snaps to it, and the barrier's marker sits on the reach.
                        ClickWith(Ids.Addin_setBar2, 2830, 5500)
                        Dim marker = DirectCast(program.Host.NetworkAnalysis.EdgeBarriers.Single(), ESRI.ArcGIS.NetworkAnalysis.IFlagDisplay).Geometry
                        Assert.Equal(0.0, DirectCast(marker, IProximityOperator).ReturnDistance(Layer("HydroEdge").FeatureClass.Search(New QueryFilter With {.WhereClause = "NZREACH = 1005"}, False).NextFeature().Shape), 6)
                    End Sub)
    End Sub

    <Fact>
    Public Sub J6_APolygonFlagsTheTerminalPointsInsideIt()
        program.Run(Sub()
                        program.Host.Press(Ids.Addin_clrSelect)
                        ClickWith(Ids.Addin_setBar2, 2800, 5500)
                        ' The ring repeats its first coordinate at the end, as a closed LinearRing
                        ' needs.
                        Dim ring = New NetTopologySuite.Geometries.Polygon(New NetTopologySuite.Geometries.LinearRing(
                            {New NetTopologySuite.Geometries.Coordinate(4500, 8000), New NetTopologySuite.Geometries.Coordinate(7500, 8000),
                             New NetTopologySuite.Geometries.Coordinate(7500, 9000), New NetTopologySuite.Geometries.Coordinate(4500, 9000),
                             New NetTopologySuite.Geometries.Coordinate(4500, 8000)}))
                        ' Next is set before the click, which hands this ring to the polygon tool.
                        RubberPolygonClass.Next = New PolygonClass With {.Shape = ring}
                        ClickWith(Ids.Addin_polySelect, 6000, 8500)
                        Assert.Equal(2, program.Host.NetworkAnalysis.JunctionFlagCount)
                        Assert.Equal({1003, 1004, 1006, 1007, 1008}, Selected())
                    End Sub)
    End Sub
End Class
