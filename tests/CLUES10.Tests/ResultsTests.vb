Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Each test runs the model through RunBoth. It then checks one output (the identify dialog, the
''' class-break plot, the chart or the text results) against values read back from the scenario
''' tables with Column.
''' </summary>
Public Class ResultsTests
    Inherits ProgramTest

    Public Sub New(program As HostFixture)
        MyBase.New(program)
    End Sub

    ''' <summary>Runs the model on default and on a new scenario over the whole network; leaves the menu open on the scenario.</summary>
    Private Function RunBoth(scenario As String) As CluesMenu
        ' MenuOn creates the scenario if it is missing and selects it. FlagOutlet then flags the
        ' outlet, so each run covers the whole network. Default runs before the scenario, which
        ' leaves the scenario selected for the caller.
        Dim menu = MenuOn(scenario)
        FlagOutlet()
        menu.ComboBox1.SelectedItem = "default"
        menu.btnRun.PerformClick()
        menu.ComboBox1.SelectedItem = scenario
        menu.btnRun.PerformClick()
        Return menu
    End Function

    <Fact>
    Public Sub J7_IdentifyListsTheClickedReachsLoadInBothTables()
        program.Run(Sub()
                        ' Only the identify tool is used after the runs, so the menu is closed at
                        ' once.
                        RunBoth("j7").Close()
                        ClickWith(Ids.Addin_identify, 1500, 5500)
                        Dim dialog = Application.OpenForms.OfType(Of identifyDlg)().Single()
                        ' Rows are keyed by the first column's text, such as "N load(t/y).j7",
                        ' which joins a label and a table name. ToDictionary throws on a repeated
                        ' key, so each label must appear only once.
                        Dim items = dialog.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().ToDictionary(Function(i) i.Text, Function(i) i.SubItems(1).Text)
                        Assert.Equal("1005", items(".Nzreach"))
                        ' The dialog shows loads to three decimals, so the table value is rounded
                        ' the same way before comparing; 2.34567 becomes "2.346".
                        Assert.Equal(Format(Column("default", "NLOAD")(1005), "0.000"), items("N load(t/y).default"))
                        Assert.Equal(Format(Column("j7", "NLOAD")(1005), "0.000"), items("N load(t/y).j7"))
                        ' Just inside 1007, 1005 also meets the search box; the catchment holding the click is listed.
                        ClickWith(Ids.Addin_identify, 1500, 4495)
                        ' The first row's second column holds the NZREACH of the reach that was
                        ' found.
                        Assert.Equal("1007", dialog.Controls.OfType(Of ListView)().Single().Items(0).SubItems(1).Text)
                        dialog.Close()
                    End Sub, expectMessages:=True)
    End Sub

    <Fact>
    Public Sub J15_ThePlotShadesTheCatchmentsByTheScenariosLoad()
        program.Run(Sub()
                        Dim menu = RunBoth("j15")
                        menu.RadioButton2.Checked = True
                        ' The renderer field checked below is "j15.PLOAD", the scenario's own
                        ' field, not the default one.
                        menu.cboPlot.SelectedItem = "pload"
                        ' A file dialog may have moved the current directory; the layer files stay in the data folder.
                        Directory.SetCurrentDirectory(Path.GetTempPath())
                        Try
                            menu.btnPlot.PerformClick()
                        Finally
                            Directory.SetCurrentDirectory(program.DataFolder)
                        End Try
                        menu.Close()
                        Dim catchment = DirectCast(Layer("catchment"), IGeoFeatureLayer)
                        Dim renderer = DirectCast(catchment.Renderer, ClassBreaksRendererClass)
                        Assert.Equal("j15.PLOAD", renderer.Field)
                        Assert.True(catchment.Visible)
                        Dim byLoad As New SortedList(Of Double, Integer)
                        Dim cursor = catchment.Search(Nothing, False)
                        Dim f = cursor.NextFeature()
                        Do Until f Is Nothing
                            byLoad.Add(CDbl(f.Value(f.Fields.FindField("j15.PLOAD"))), renderer.ClassOf(f))
                            f = cursor.NextFeature()
                        Loop
                        Assert.Equal(byLoad.Values.OrderBy(Function(c) c), byLoad.Values)
                        ' The top class must be above the bottom one, so at least two shades are
                        ' used.
                        Assert.True(byLoad.Values.Last() > byLoad.Values.First())
                    End Sub, expectMessages:=True)
    End Sub

    <Fact>
    Public Sub J16_TheChartComparesDefaultWithTheScenario()
        program.Run(Sub()
                        Dim menu = RunBoth("j16")
                        menu.cboChart.SelectedItem = "N load"
                        menu.btnChart.PerformClick()
                        menu.Close()
                        Dim renderer = DirectCast(DirectCast(Layer("catchment"), IGeoFeatureLayer).Renderer, ChartRendererClass)
                        ' The default field comes before the scenario field, and both carry the
                        ' same alias.
                        Assert.Equal({"default.NLOAD", "j16.NLOAD"}, renderer.Fields)
                        Assert.Equal({"N load(t/y)", "N load(t/y)"}, {renderer.FieldAlias(0), renderer.FieldAlias(1)})
                        Dim highest = Column("default", "NLOAD").Values.Concat(Column("j16", "NLOAD").Values).Max()
                        ' The chart's top value is the highest load over both tables. If default
                        ' peaks at 3.2 and j16 at 4.1, MaxValue must be 4.1.
                        Assert.Equal(highest, DirectCast(renderer.ChartSymbol, IChartSymbol).MaxValue)
                    End Sub, expectMessages:=True)
    End Sub

    <Fact>
    Public Sub J18_TheResultsTableHoldsTheChosenMeasuresPerReach()
        program.Run(Sub()
                        Dim menu = RunBoth("j18")
                        ' Files taken before the click let Except(before).Single() find exactly
                        ' one new results file, even when older ones remain.
                        Dim before = Directory.GetFiles(program.DataFolder, "CLUES_*.txt")
                        ' The handler for frmDisp is registered before the click that shows the
                        ' form. It ticks the first two measures, which give the N and P load
                        ' column pairs in the header.
                        Dialogs.Answer(Of frmDisp)(Sub(f)
                                                       f.CheckedListBox1.SetItemChecked(0, True)
                                                       f.CheckedListBox1.SetItemChecked(1, True)
                                                       f.Button1.PerformClick()
                                                   End Sub)
                        menu.btnResults.PerformClick()
                        menu.Close()
                        Dim written = Directory.GetFiles(program.DataFolder, "CLUES_*.txt").Except(before).Single()
                        Dim lines = File.ReadAllLines(written)
                        Assert.Equal("_,NZREACH,def_N_load,mod_N_load,def_P_load,mod_P_load", lines(0))
                        ' PrintLine's print zones: "." in column 1, "," in column 15, the values from column 29.
                        Dim nload = Column("default", "NLOAD"), scenario = Column("j18", "PLOAD")
                        Assert.Equal(".             ,             1005," & CStr(nload(1005)) & "," & CStr(Column("j18", "NLOAD")(1005)) & "," & CStr(Column("default", "PLOAD")(1005)) & "," & CStr(scenario(1005)), lines(5))
                        Assert.Equal(9, lines.Length - 1)
                        Assert.StartsWith("Totals", lines(9))
                    End Sub, expectMessages:=True)
    End Sub
End Class
