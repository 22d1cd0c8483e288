Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

<Collection("program")>
Public Class StartTests
    Private ReadOnly program As HostFixture

    Public Sub New(program As HostFixture)
        Me.program = program
    End Sub

    Private Function OpenMenus() As List(Of CluesMenu)
        Return Application.OpenForms.OfType(Of CluesMenu)().Where(Function(m) m.Visible).ToList()
    End Function

    <Fact>
    Public Sub J1_TheButtonOpensOneMenuListingTheScenarios()
        program.Run(Sub()
                        Assert.Contains(program.Host.Commands, Function(c) c.Id = CLUES10.My.ThisAddIn.IDs.Addin_draw AndAlso c.IsTool)
                        program.Host.Press(CLUES10.My.ThisAddIn.IDs.Clues10)
                        program.Host.Press(CLUES10.My.ThisAddIn.IDs.Clues10)
                        Application.DoEvents()
                        Dim menu = Assert.Single(OpenMenus())
                        Assert.Contains("default", menu.ComboBox1.Items.Cast(Of String)())
                        Assert.DoesNotContain("estuaryreach_info4", menu.ComboBox1.Items.Cast(Of String)())
                        menu.Close()
                        Assert.Empty(OpenMenus())
                        program.Host.Press(CLUES10.My.ThisAddIn.IDs.Clues10)
                        Assert.Single(OpenMenus()).Close()
                    End Sub)
    End Sub

    Private Function OpenMenu() As CluesMenu
        program.Host.Press(CLUES10.My.ThisAddIn.IDs.Clues10)
        Return OpenMenus().Single()
    End Function

    Private Function Lcmask() As IFeatureLayer
        Return program.Host.Map.LayerList.OfType(Of IFeatureLayer)().Single(Function(l) l.Name = "lcmask")
    End Function

    <Fact>
    Public Sub J9_EraseEmptiesTheLandUseChanges()
        program.Run(Sub()
                        Lcmask().FeatureClass.CreateFeature()
                        Assert.Equal(1, Lcmask().FeatureClass.FeatureCount(Nothing))
                        Dim menu = OpenMenu()
                        menu.btnErase.PerformClick()
                        menu.Close()
                        Assert.Equal(0, Lcmask().FeatureClass.FeatureCount(Nothing))
                        Assert.Equal("", File.ReadAllText(Path.Combine(program.DataFolder, "lcmask.tab")).Split(ChrW(10))(1))
                    End Sub)
    End Sub

    <Fact>
    Public Sub J10_TheMaskHidesAndShowsTheLandUseChanges()
        program.Run(Sub()
                        Dim menu = OpenMenu()
                        menu.chkMask.Checked = True
                        Assert.True(Lcmask().Visible)
                        menu.chkMask.Checked = False
                        Assert.False(Lcmask().Visible)
                        menu.Close()
                    End Sub)
    End Sub
End Class
