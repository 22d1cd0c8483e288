Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Each test runs in its own program.Run and checks the menu button, the mask layer's visibility or
''' the erasing of the mask.
''' </summary>
Public Class StartTests
    Inherits ProgramTest

    Public Sub New(program As HostFixture)
        MyBase.New(program)
    End Sub

    <Fact>
    Public Sub J1_TheButtonOpensOneMenuListingTheScenarios()
        program.Run(Sub()
                        ' Addin_draw must be registered as a tool, not as a plain command.
                        Assert.Contains(program.Host.Commands, Function(c) c.Id = Ids.Addin_draw AndAlso c.IsTool)
                        program.Host.Press(Ids.Clues10)
                        program.Host.Press(Ids.Clues10)
                        ' Pressing twice and then pumping events lets any second menu show, so
                        ' Single proves that one menu is reused.
                        Application.DoEvents()
                        Dim menu = Assert.Single(OpenMenus())
                        Assert.Contains("default", menu.ComboBox1.Items.Cast(Of String)())
                        Assert.DoesNotContain("estuaryreach_info4", menu.ComboBox1.Items.Cast(Of String)())
                        menu.Close()
                        ' After the close, a new press must open a fresh menu.
                        Assert.Empty(OpenMenus())
                        program.Host.Press(Ids.Clues10)
                        Assert.Single(OpenMenus()).Close()
                    End Sub)
    End Sub

    <Fact>
    Public Sub J9_EraseEmptiesTheLandUseChanges()
        program.Run(Sub()
                        ' One feature is added first so that the erase has something to remove.
                        Layer("lcmask").FeatureClass.CreateFeature()
                        Assert.Equal(1, Layer("lcmask").FeatureClass.FeatureCount(Nothing))
                        Dim menu = OpenMenu()
                        menu.btnErase.PerformClick()
                        menu.Close()
                        Assert.Equal(0, Layer("lcmask").FeatureClass.FeatureCount(Nothing))
                        ' After the erase, the second line of lcmask.tab (split on LF) must be
                        ' empty. Without a line feed, index 1 would throw.
                        Assert.Equal("", File.ReadAllText(Path.Combine(program.DataFolder, "lcmask.tab")).Split(ChrW(10))(1))
                    End Sub)
    End Sub

    <Fact>
    Public Sub J10_TheMaskHidesAndShowsTheLandUseChanges()
        program.Run(Sub()
                        Dim menu = OpenMenu()
                        menu.chkMask.Checked = True
                        Assert.True(Layer("lcmask").Visible)
                        menu.chkMask.Checked = False
                        Assert.False(Layer("lcmask").Visible)
                        menu.Close()
                    End Sub)
    End Sub
End Class
