Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>What the tests do as a user would: press a command, click the map, use the menu; and read the data back.</summary>
<Collection("program")>
Public MustInherit Class ProgramTest
    Protected ReadOnly program As HostFixture

    Protected Sub New(program As HostFixture)
        Me.program = program
    End Sub

    ''' <summary>Presses a tool and clicks the map at a map coordinate.</summary>
    Protected Sub ClickWith(tool As String, x As Double, y As Double)
        program.Host.Press(tool)
        Dim p = program.Host.Map.Display.Transformation.ToPixel(x, y)
        program.Host.MapClick(CInt(p.X), CInt(p.Y))
    End Sub

    Protected Function OpenMenus() As List(Of CluesMenu)
        Return Application.OpenForms.OfType(Of CluesMenu)().Where(Function(m) m.Visible).ToList()
    End Function

    Protected Function OpenMenu() As CluesMenu
        program.Host.Press(Ids.Clues10)
        Return OpenMenus().Single()
    End Function

    ''' <summary>Opens the menu on a scenario, creating it first if it is new.</summary>
    Protected Function MenuOn(scenario As String) As CluesMenu
        Dim menu = OpenMenu()
        If Not menu.ComboBox1.Items.Contains(scenario) Then
            menu.TextBox2.Text = scenario
            menu.btnCreate.PerformClick()
        End If
        menu.ComboBox1.SelectedItem = scenario
        Return menu
    End Function

    ''' <summary>Clears the trace and flags the outlet reach, so the whole network is traced.</summary>
    Protected Sub FlagOutlet()
        program.Host.Press(Ids.Addin_clrSelect)
        ClickWith(Ids.Addin_Select, 4200, 1800)
    End Sub

    Protected Function Layer(name As String) As IFeatureLayer
        Return program.Host.Map.LayerList.OfType(Of IFeatureLayer)().Single(Function(l) l.Name = name)
    End Function

    Protected Function Table(name As String) As ITable
        Return DirectCast(CType(Layer("catchment"), IDataset).Workspace, IFeatureWorkspace).OpenTable(name)
    End Function

    ''' <summary>A field of every row of a table, by NZREACH.</summary>
    Protected Function Column(tableName As String, field As String) As Dictionary(Of Integer, Double)
        Dim t = Table(tableName)
        Dim values As New Dictionary(Of Integer, Double)
        Dim cursor = t.Search(Nothing, False)
        Dim row = cursor.NextRow()
        Do Until row Is Nothing
            values(CInt(row.Value(t.FindField("NZREACH")))) = CDbl(row.Value(t.FindField(field)))
            row = cursor.NextRow()
        Loop
        Return values
    End Function

    ''' <summary>NZREACH of the selected reaches, in order.</summary>
    Protected Function Selected() As Integer()
        Dim found As New List(Of Integer)
        Dim features = DirectCast(program.Host.Map.FeatureSelection, IEnumFeature)
        Dim f = features.Next()
        Do Until f Is Nothing
            If f.FeatureType = esriFeatureType.esriFTComplexEdge Then found.Add(CInt(f.Value(f.Fields.FindField("NZREACH"))))
            f = features.Next()
        Loop
        found.Sort()
        Return found.ToArray()
    End Function
End Class
