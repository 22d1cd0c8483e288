Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Nts = NetTopologySuite.Geometries

''' <summary>
''' Drawing and overlay tests, each run on the host's window thread through program.Run, so the menu
''' and any modal dialog behave as they would for a user.
''' </summary>
Public Class LandUseTests
    Inherits ProgramTest

    Public Sub New(program As HostFixture)
        MyBase.New(program)
    End Sub

    ''' <summary>Draws a rectangle of land use with the draw tool, as the rubber band would return it.</summary>
    Private Sub Draw(menu As CluesMenu, landUse As String, x0 As Double, y0 As Double, x1 As Double, y1 As Double)
        menu.cboLandUse.SelectedItem = landUse
        ' NTS Envelope takes x-min, x-max, y-min, y-max, so the corners (200, 7000) and (1000,
        ' 8000) give an 800 by 1000 box of 800000 square units. The next rubber-band drag returns
        ' that box.
        RubberPolygonClass.Next = New PolygonClass With {.Shape = New Nts.GeometryFactory().ToGeometry(New Nts.Envelope(x0, x1, y0, y1))}
        ' Selecting the land use above sets g_landUse through the menu's handler. The Landuse
        ' field checked in J8 shows it reaching the stored feature.
        ClickWith(Ids.Addin_draw, x0, y0)
    End Sub

    <Fact>
    Public Sub J8_ADrawnPolygonBecomesALandUseChange()
        program.Run(Sub()
                        Dim menu = OpenMenu()
                        ' Erasing first means the single lcmask feature counted below can only be
                        ' the one drawn in this test.
                        menu.btnErase.PerformClick()
                        Draw(menu, "SBHILL", 200, 7000, 1000, 8000)
                        ' A polygon finished before its third point comes back empty and is not stored.
                        RubberPolygonClass.Next = New PolygonClass()
                        ClickWith(Ids.Addin_draw, 1500, 7500)
                        menu.Close()
                        Dim lcmask = Layer("lcmask").FeatureClass
                        ' Two draws are made but only one feature is expected, because the empty
                        ' polygon from the second draw is skipped.
                        Assert.Equal(1, lcmask.FeatureCount(Nothing))
                        Dim f = lcmask.Search(Nothing, False).NextFeature()
                        Assert.Equal("SBHILL", f.Value(f.Fields.FindField("Landuse")))
                        ' An SBHILL feature stores 100 in HILL and 0 in DAIRY. The area of 800000
                        ' is the 800 by 1000 box built in Draw.
                        Assert.Equal(100.0, CDbl(f.Value(f.Fields.FindField("HILL"))))
                        Assert.Equal(0.0, CDbl(f.Value(f.Fields.FindField("DAIRY"))))
                        Assert.Equal(800000.0, DirectCast(f.Shape, IArea).Area)
                    End Sub)
    End Sub

    <Fact>
    Public Sub J12_TheOverlayChangesTheLandUseOfTheCoveredReachOnly()
        program.Run(Sub()
                        Dim menu = MenuOn("j12")
                        menu.btnErase.PerformClick()
                        ' Column returns the column's values keyed by reach number. Snapshots are
                        ' taken before the overlay so the changes can be measured against them.
                        Dim dairyBefore = Column("j12", "DAIRY"), hillBefore = Column("j12", "SBHILL")
                        Draw(menu, "DAIRY", 200, 7000, 1000, 8000)
                        ' The answer is queued before the click because the overlay dialog is
                        ' modal. The click only returns once Dialogs answers the dialog on a timer
                        ' tick.
                        Dialogs.Answer(Of frmOverlay)(Sub(f) f.btnOK.PerformClick())
                        menu.btnOverlay.PerformClick()
                        menu.Close()
                        Dim dairy = Column("j12", "DAIRY"), hill = Column("j12", "SBHILL")
                        ' Reach 1001's catchment has no dairy and 15% hill country: the drawn 80 ha become all dairy.
                        Assert.Equal(dairyBefore(1001) + 800000, dairy(1001), 3)
                        ' In numbers: 800000 * 0.15 = 120000 square units leave SBHILL. The last
                        ' argument, 3, is the number of decimal places the comparison uses.
                        Assert.Equal(hillBefore(1001) - 800000 * 0.15, hill(1001), 3)
                        ' Every other reach must keep both values, which shows the overlay only
                        ' changes the reach the rectangle covers.
                        For Each reach In dairy.Keys.Where(Function(r) r <> 1001)
                            Assert.Equal(dairyBefore(reach), dairy(reach), 3)
                            Assert.Equal(hillBefore(reach), hill(reach), 3)
                        Next
                    End Sub, expectMessages:=True)
    End Sub

    <Fact>
    Public Sub J12_CancelInTheOverlayDialogChangesNothing()
        program.Run(Sub()
                        Dim menu = OpenMenu()
                        menu.ComboBox1.SelectedItem = "default"
                        Dim before = Column("default", "DAIRY")
                        ' Cancel closes the dialog with g_blnCancel still True, as frmOverlay_Load
                        ' left it, so the overlay must not change the DAIRY column.
                        Dialogs.Answer(Of frmOverlay)(Sub(f) f.btnCancel.PerformClick())
                        menu.btnOverlay.PerformClick()
                        menu.Close()
                        Assert.Equal(before, Column("default", "DAIRY"))
                    End Sub)
    End Sub
End Class
