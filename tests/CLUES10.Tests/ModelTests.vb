Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Scenario creation and model run tests, driven through the menu's buttons.
''' </summary>
Public Class ModelTests
    Inherits ProgramTest

    Public Sub New(program As HostFixture)
        MyBase.New(program)
    End Sub

    ''' <summary>Creates a scenario from the menu, answering its message boxes.</summary>
    Protected Sub CreateScenario(menu As CluesMenu, name As String)
        ' The new table's name is read from TextBox2.
        menu.TextBox2.Text = name
        ' Dialogs closes the message boxes the create raises with their first button, unless a
        ' reply has been queued.
        menu.btnCreate.PerformClick()
    End Sub

    <Fact>
    Public Sub J11_ANewScenarioHasSchemaSAndTheLandUseOfEveryReach()
        program.Run(Sub()
                        Dim menu = OpenMenu()
                        CreateScenario(menu, "j11")
                        Assert.Contains("j11", menu.ComboBox1.Items.Cast(Of String)())
                        menu.Close()
                        Dim schema = Table("default").Fields, created = Table("j11").Fields
                        ' The field name plus type is compared, field by field and in order, so
                        ' the new table must copy the schema of "default" exactly.
                        Assert.Equal(Enumerable.Range(0, schema.FieldCount).Select(Function(i) schema.Field(i).Name & schema.Field(i).Type.ToString()),
                                     Enumerable.Range(0, created.FieldCount).Select(Function(i) created.Field(i).Name & created.Field(i).Type.ToString()))
                        ' Eight rows, one for each sample reach; the reach numbers 1001 to 1008
                        ' appear across these tests.
                        Assert.Equal(8, Table("j11").RowCount(Nothing))
                        Dim intensive = Column("j11", "SBINTEN"), edge = Layer("HydroEdge").FeatureClass
                        Dim cursor = edge.Search(Nothing, False)
                        Dim f = cursor.NextFeature()
                        Do Until f Is Nothing
                            ' For each HydroEdge feature, its INTENSIV value must equal the new
                            ' table's SBINTEN for the same NZREACH.
                            Assert.Equal(CDbl(f.Value(f.Fields.FindField("INTENSIV"))), intensive(CInt(f.Value(f.Fields.FindField("NZREACH")))))
                            f = cursor.NextFeature()
                        Loop
                        ' Every SRdairy value in the new table is 100.
                        Assert.Equal(New Double() {100}, Column("j11", "SRdairy").Values.Distinct())
                    End Sub, expectMessages:=True)
        ' This is checked after Run returns, since Run clears Messages only before the body runs.
        ' It is the only message box the create shows.
        Assert.Equal({"Scenario table Created & Updated"}, Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub J11_AnExistingNameIsKeptWhenTheUserSaysNo()
        program.Run(Sub()
                        Dim menu = OpenMenu()
                        CreateScenario(menu, "keep")
                        ' The extra row makes nine rows, so a kept table can be told apart from a
                        ' recreated one, which would have eight.
                        Table("keep").CreateRow()
                        ' The queued No is taken by the next message box, which is the question
                        ' about the existing name.
                        Dialogs.Reply(DialogResult.No)
                        CreateScenario(menu, "keep")
                        menu.Close()
                        Assert.Equal(9, Table("keep").RowCount(Nothing))
                    End Sub, expectMessages:=True)
    End Sub

    <Fact>
    Public Sub J11_AnEmptyNameMakesNoTableAndKeepsTheScenario()
        program.Run(Sub()
                        Dim menu = MenuOn("default")
                        CreateScenario(menu, "")
                        menu.Close()
                        ' An empty name would produce a file called ".tab" in clues.gdb. Its
                        ' absence shows that no table was made.
                        Assert.False(File.Exists(Path.Combine(program.DataFolder, "clues.gdb", ".tab")))
                        ' btnCreate_Click puts back the previous scenario when g_abort comes back
                        ' set.
                        Assert.Equal("default", g_sceneName)
                    End Sub, expectMessages:=True)
        Assert.Equal({"A table needs a name"}, Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub J13_TheRunLoadsTheTracedReachesAndRoutesThemDownstream()
        program.Run(Sub()
                        Dim menu = MenuOn("j13")
                        FlagOutlet()
                        ' The barrier click at (2800, 5500) cuts reaches 1001, 1002 and 1005 out
                        ' of the trace, as the untraced set below shows.
                        ClickWith(Ids.Addin_setBar2, 2800, 5500)
                        menu.btnRun.PerformClick()
                        menu.Close()
                        Dim nload = Column("j13", "NLOAD")
                        For Each untraced In {1001, 1002, 1005}
                            ' After the run, untraced reaches hold -0.1 in NLOAD.
                            Assert.Equal(-0.1, nload(untraced))
                        Next
                        For Each traced In {1003, 1004, 1006, 1007, 1008}
                            Assert.True(nload(traced) > 0)
                        Next
                        ' Loads build up downstream: 1006 must exceed 1003's load plus 90% of
                        ' 1004's, and each step from 1006 to 1007 to 1008 must grow.
                        Assert.True(nload(1006) > nload(1003) + nload(1004) * 0.9)
                        Assert.True(nload(1008) > nload(1007) AndAlso nload(1007) > nload(1006))
                        Dim renderer = DirectCast(DirectCast(Layer("catchment"), IGeoFeatureLayer).Renderer, IClassBreaksRenderer)
                        ' The run renders the catchment layer by the scenario's NLOAD field, named
                        ' as table.field.
                        Assert.Equal("j13.NLOAD", renderer.Field)
                        For Each source In {"j13_Nsource", "j13_Psource", "j13_Sedsource"}
                            ' Each source table holds five rows, one for each traced reach: 1003,
                            ' 1004, 1006, 1007 and 1008.
                            Assert.Equal(5, Table(source).RowCount(Nothing))
                        Next
                    End Sub, expectMessages:=True)
    End Sub

    <Fact>
    Public Sub J13_ARunWithNothingFlaggedStopsAndChangesNothing()
        program.Run(Sub()
                        ' Clearing the selection first leaves nothing flagged, so RunMod must stop
                        ' with the message checked below.
                        program.Host.Press(Ids.Addin_clrSelect)
                        Dim before = Column("default", "NLOAD")
                        Dim menu = OpenMenu()
                        menu.ComboBox1.SelectedItem = "default"
                        menu.btnRun.PerformClick()
                        menu.Close()
                        Assert.Equal(before, Column("default", "NLOAD"))
                    End Sub, expectMessages:=True)
        Assert.Equal({"No reaches selected - exiting.."}, Dialogs.Messages)
    End Sub
End Class
