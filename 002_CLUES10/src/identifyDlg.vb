' Shows an identify dialog for a clicked ArcMap feature in one of three modes: nutrient results,
' economic indicators, or estuary concentrations. The mode is chosen by the three buttons, which
' set the econ and estuary flags and the global g_estinfo. Loadform reads those flags on each call
' and hands the feature to the matching filler. The nutrient and economics fillers take the
' feature's reach id, look it up in the "default" table and in the table named by
' CLUES10.g_sceneName, and show one row for the default run and, for a scenario, one for the
' scenario as well. Each filler rebuilds the list columns, fills rows inside
' BeginUpdate/EndUpdate, then stripes the rows in alternating colours.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI


Public Class identifyDlg
    ''' <summary>
    ''' Set again on each Loadform call, and used on closing to clear the current ArcMap tool.
    ''' </summary>
    Dim m_application As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' The econ and estuary flags pick the display mode. Both False means nutrient mode. The button
    ''' handlers keep at most one of them True.
    ''' </summary>
    Dim econ As Boolean = False
    Dim estuary As Boolean = False
    Dim altrow As Boolean = False
    ''' <summary>
    ''' Entry point for each identify. It flashes the feature, then returns early into economics or
    ''' estuary_info when that mode is set. Otherwise it fills the two-column nutrient list. Values
    ''' come from the default row and, for a named scenario, also from the matching scenario row.
    ''' Both rows are found by the feature's NZREACH value.
    ''' </summary>
    Public Sub Loadform(ByRef pFeature As IFeature)

        m_application = My.ArcMap.Application
        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDoc.FocusMap
        ' The flash runs before any table lookups, so the user sees which feature is being
        ' reported even if the lookup later exits early.
        FlashFeature(pFeature)


        ' Economics mode wins when both flags are set, but the button handlers never set both at
        ' once.
        If econ = True Then
            altrow = False
            economics(pFeature)
            Exit Sub
        End If
        If estuary = True Then
            altrow = False
            estuary_info(pFeature)
            Exit Sub

        End If

        ' Columns are rebuilt on every call, because the economics and estuary views change the
        ' column count and widths.
        Me.listView1.Columns.Clear()

        Me.listView1.Columns.Add("Attribute", 200, HorizontalAlignment.Left)
        Me.listView1.Columns.Add("Value", 155, HorizontalAlignment.Left)
        Dim pnzR As Double
        Dim pCarea As Double
        Dim pCarea_cell As Object
        pCarea_cell = 0
        ' Fields are matched by their qualified join names ("CATCHMENT.*"). If the feature lacks
        ' NZREACH, pnzR stays 0. If it lacks AREA_HA, the area stays 0.
        For j As Integer = 0 To pFeature.Fields.FieldCount - 1
            ' The geometry field is skipped by its alias, so its value is never read.
            If UCase(pFeature.Fields.Field(j).AliasName) <> "SHAPE" Then
                If UCase(pFeature.Fields.Field(j).Name) = "CATCHMENT.NZREACH" Then
                    pnzR = pFeature.Value(j)
                End If
                If UCase(pFeature.Fields.Field(j).Name) = "CATCHMENT.AREA_HA" Then
                    pCarea_cell = pFeature.Value(j)
                End If

            End If

        Next


        ' Clearing first means items from an earlier identify or another mode never mix with these
        ' rows. BeginUpdate must be matched by EndUpdate on every exit path below.
        Me.listView1.Items.Clear()
        Me.listView1.BeginUpdate()
        altrow = False
        ' The reach id is passed as a Double and shown in its default string form, e.g. 12345
        ' shows as "12345".
        nutrient_attrib(".Nzreach", pnzR)

        ' Area is shown to three decimals, e.g. 123.45678 becomes "123.457". A DB null shows as an
        ' empty cell.
        nutrient_attrib("Catchment area(ha)", ConvertWRTNull(pCarea_cell))

        Dim sTable As String
        Dim pFWspc As IFeatureWorkspace

        ' Both the default and scenario tables are opened from the same workspace as the clicked
        ' feature's table.
        sTable = "default"
        pFWspc = CType(pFeature.Table, IDataset).Workspace
        Dim pTab As ITable
        pTab = pFWspc.OpenTable(sTable)
        If pTab Is Nothing Then
            MsgBox("Default does not exist..create one")
            Me.listView1.EndUpdate()
            Exit Sub
        End If
        Dim pQF As IQueryFilter
        pQF = New QueryFilter
        ' The reach id is concatenated unquoted into the filter, e.g. 12345 gives "NZREACH =
        ' 12345". A missing id gives "NZREACH = 0".
        pQF.WhereClause = "NZREACH = " & pnzR
        Dim pRow As IRow
        ' Only the first matching row is read, so duplicate reach ids are ignored. The cursor
        ' does not recycle rows, so the row stays valid after the cursor is released.
        Dim pCursor As ICursor = pTab.Search(pQF, False)
        pRow = pCursor.NextRow
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        ' The scenario table is named by the global scene name. When that name is "default", the
        ' same table is opened again and pSRow equals the default row.
        sTable = CLUES10.g_sceneName
        Dim pSTab As ITable
        pSTab = pFWspc.OpenTable(sTable)
        If pSTab Is Nothing Then
            MsgBox("Scenario does not exist..create one")
            Me.listView1.EndUpdate()
            Exit Sub
        End If
        Dim pSRow As IRow
        pCursor = pSTab.Search(pQF, False)
        pSRow = pCursor.NextRow
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        ' With no matching row in either table, the list keeps only the reach id and area rows
        ' added above.
        If pRow Is Nothing OrElse pSRow Is Nothing Then
            Me.listView1.EndUpdate()
            Exit Sub
        End If
        ' In the default scenario only the default values are listed, each labelled with its field
        ' alias plus ".default".
        If CLUES10.g_sceneName = "default" Then
            For j As Integer = 0 To pRow.Fields.FieldCount - 1

                ' Only these twelve load, concentration, yield, sediment and E. coli fields are
                ' shown. Their order in the list follows their order in the table, not this list.
                If UCase(pRow.Fields.Field(j).Name) = "NLOAD" Or
                    UCase(pRow.Fields.Field(j).Name) = "PLOAD" Or
                    UCase(pRow.Fields.Field(j).Name) = "NCONC" Or
                    UCase(pRow.Fields.Field(j).Name) = "PCONC" Or
                    UCase(pRow.Fields.Field(j).Name) = "SED" Or
                    UCase(pRow.Fields.Field(j).Name) = "NCYIELD" Or
                    UCase(pRow.Fields.Field(j).Name) = "PCYIELD" Or
                    UCase(pRow.Fields.Field(j).Name) = "NYIELD" Or
                    UCase(pRow.Fields.Field(j).Name) = "PYIELD" Or
                    UCase(pRow.Fields.Field(j).Name) = "SEDYIELD" Or
                    UCase(pRow.Fields.Field(j).Name) = "ECOLI" Or
                    UCase(pRow.Fields.Field(j).Name) = "ECOLIYLD" Then

                    Dim sfield As String
                    sfield = pRow.Fields.Field(j).AliasName & ".default"

                    nutrient_attrib(sfield, ConvertWRTNull(pRow.Value(j)))

                End If
            Next
        Else
            ' In a scenario, each matched field adds two rows: the default value and then the
            ' scenario value. Index j is used on both rows, so the default and scenario tables are
            ' expected to share field order and names.
            For j As Integer = 0 To pSRow.Fields.FieldCount - 1
                If UCase(pSRow.Fields.Field(j).Name) = "NLOAD" Or
                    UCase(pSRow.Fields.Field(j).Name) = "PLOAD" Or
                    UCase(pSRow.Fields.Field(j).Name) = "NCONC" Or
                    UCase(pSRow.Fields.Field(j).Name) = "PCONC" Or
                    UCase(pSRow.Fields.Field(j).Name) = "SED" Or
                    UCase(pSRow.Fields.Field(j).Name) = "NCYIELD" Or
                    UCase(pSRow.Fields.Field(j).Name) = "PCYIELD" Or
                    UCase(pSRow.Fields.Field(j).Name) = "NYIELD" Or
                    UCase(pSRow.Fields.Field(j).Name) = "PYIELD" Or
                    UCase(pSRow.Fields.Field(j).Name) = "SEDYIELD" Or
                    UCase(pSRow.Fields.Field(j).Name) = "ECOLI" Or
                    UCase(pRow.Fields.Field(j).Name) = "ECOLIYLD" Then
                    Dim sfield2 As String
                    sfield2 = pRow.Fields.Field(j).AliasName & ".default"
                    nutrient_attrib(sfield2, ConvertWRTNull(pRow.Value(j)))

                    Dim aField As String
                    ' The scenario row is labelled with the scene name, e.g. alias "NLoad" and
                    ' scene "dairy" give "NLoad.dairy".
                    aField = pSRow.Fields.Field(j).AliasName & "." & CLUES10.g_sceneName
                    nutrient_attrib(aField, ConvertWRTNull(pSRow.Value(j)))

                End If


            Next


        End If


        listView1.EndUpdate()
        listView1.EndUpdate()
        ' Even indices get white and odd indices light blue, so the first row (the reach id) is
        ' white.
        For m As Integer = 0 To listView1.Items.Count - 1

            If m Mod 2 = 0 Then
                listView1.Items(m).BackColor = Color.White

            Else
                listView1.Items(m).BackColor = Color.LightBlue
            End If
        Next
        listView1.Refresh()

    End Sub

    ''' <summary>
    ''' Each time the form loads it starts in nutrient mode and highlights Button1 as the active
    ''' mode. The global estuary flag is cleared as well.
    ''' </summary>
    Private Sub IdentifyDlg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        econ = False
        estuary = False
        g_estinfo = False
        Me.Button1.BackColor = Color.Orange
    End Sub

    ''' <summary>
    ''' Clearing CurrentTool ends the active ArcMap tool when the dialog closes.
    ''' </summary>
    Private Sub IdentifyDlg_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        m_application.CurrentTool = Nothing
    End Sub

    ''' <summary>
    ''' Formats a value with the "Currency" named format. Its symbol and separators follow the
    ''' current culture, e.g. 250 shows as "$250.00" under US English. A DB null gives "". On an
    ''' error the message is shown and Nothing is returned.
    ''' </summary>
    Private Function ConvertCurr(ByRef vValue As Object) As String
        On Error GoTo ErrHandler
        If Not IsDBNull(vValue) Then
            ConvertCurr = Format(vValue, "Currency")
        Else
            ConvertCurr = ""
        End If
        Exit Function
ErrHandler:
        MsgBox("Error-ConvertCurr" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
        Exit Function

    End Function


    ''' <summary>
    ''' Formats to three decimals, e.g. 0.12345 becomes "0.123". A DB null gives "". A formatting
    ''' error shows a message box and returns Nothing.
    ''' </summary>
    Private Function ConvertWRTNull(ByRef vValue As Object) As String
        On Error GoTo ErrHandler
        If Not IsDBNull(vValue) Then
            ConvertWRTNull = Format(vValue, "0.000")
        Else
            ConvertWRTNull = ""
        End If
        Exit Function
ErrHandler:
        MsgBox("Error-ConvertWRTNull" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
        Exit Function

    End Function

    ''' <summary>
    ''' Formats to a whole number, e.g. 12.6 becomes "13". It is used for the fossil fuel, other
    ''' energy, protein and GHG fields. A DB null gives "".
    ''' </summary>
    Private Function ConvertWRTNull2(ByRef vValue As Object) As String
        On Error GoTo ErrHandler
        If Not IsDBNull(vValue) Then
            ConvertWRTNull2 = Format(vValue, "0")
        Else
            ConvertWRTNull2 = ""
        End If
        Exit Function
ErrHandler:
        MsgBox("Error-ConvertWRTNull2" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
        Exit Function

    End Function

    ''' <summary>
    ''' Briefly highlights the feature on the map. The draw helpers rely on the screen display being
    ''' between StartDrawing and FinishDrawing.
    ''' </summary>
    Sub FlashFeature(ByRef pFeature As IFeature)

        On Error GoTo ErrHandler
        Dim pActiveView As IActiveView
        pActiveView = My.ArcMap.Document.ActiveView
        ' An hDC of 0 and cache -1 draw straight to the window rather than into one of the
        ' display's caches, so the flash is not kept on redraw.
        pActiveView.ScreenDisplay.StartDrawing(0, -1)
        ' Only polylines, polygons and points flash. Any other geometry type, such as multipoint,
        ' draws nothing and simply finishes drawing.
        Select Case pFeature.Shape.GeometryType
            Case esriGeometryType.esriGeometryPolyline
                FlashLine(pActiveView.ScreenDisplay, pFeature.Shape)
            Case esriGeometryType.esriGeometryPolygon
                FlashPolygon(pActiveView.ScreenDisplay, pFeature.Shape)
            Case esriGeometryType.esriGeometryPoint
                FlashPoint(pActiveView.ScreenDisplay, pFeature.Shape)
        End Select
        pActiveView.ScreenDisplay.FinishDrawing()
        Exit Sub
ErrHandler:
        MsgBox("Error- FlashFeature" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
        Exit Sub

    End Sub
    ''' <summary>
    ''' Flashes a polyline with a 4-unit wide line symbol.
    ''' </summary>
    Private Sub FlashLine(ByRef pDisplay As IScreenDisplay, ByRef pGeometry As IGeometry)
        On Error GoTo ErrHandler
        Dim pSymbol As ILineSymbol
        ' Symbol for highlighting.
        Dim pColor As IRgbColor

        Dim pSimpleLineSymbol As ISimpleLineSymbol = New SimpleLineSymbol

        pSimpleLineSymbol.Width = 4

        pColor = New RgbColor
        pColor.Green = 128

        ' With the NotXOrPen raster op, drawing the same shape twice returns the pixels to what
        ' they were. The second draw after the pause erases the highlight without a map refresh.
        CType(pSimpleLineSymbol, ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen
        pSymbol = pSimpleLineSymbol

        pDisplay.SetSymbol(pSymbol)
        pDisplay.DrawPolyline(pGeometry)

        ' This pause is how long the highlight stays visible before the second draw inverts it
        ' back.
        Sleep(300)

        pDisplay.DrawPolyline(pGeometry)
        Exit Sub
ErrHandler:
        MsgBox("Error- FlashLine" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Flashes a polygon by filling it with the same draw, pause, redraw pattern as FlashLine.
    ''' </summary>
    Private Sub FlashPolygon(ByRef pDisplay As IScreenDisplay, ByRef pGeometry As IGeometry)
        On Error GoTo ErrHandler
        Dim pSymbol As IFillSymbol
        Dim pColor As IRgbColor
        Dim pFillSymbol As ISimpleFillSymbol

        pFillSymbol = New SimpleFillSymbol
        ' Without an outline, only the fill is inverted, so the polygon's edges are not XOR-drawn
        ' a second time on top of the fill.
        pFillSymbol.Outline = Nothing
        pColor = New RgbColor
        pColor.Green = 128
        CType(pFillSymbol, ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen
        pSymbol = pFillSymbol

        pDisplay.SetSymbol(pSymbol)
        pDisplay.DrawPolygon(pGeometry)
        Sleep(300)

        pDisplay.DrawPolygon(pGeometry)
        Exit Sub
ErrHandler:
        MsgBox("Error- FlashPolygon" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Flashes a point as a circle marker, using the same invert, pause, invert pattern.
    ''' </summary>
    Private Sub FlashPoint(ByRef pDisplay As IScreenDisplay, ByRef pGeometry As IGeometry)
        On Error GoTo ErrHandler
        Dim pSymbol As IMarkerSymbol
        Dim pPointSymbol As ISimpleMarkerSymbol
        Dim pColor As IRgbColor

        ' Create the symbol.
        pPointSymbol = New SimpleMarkerSymbol
        pPointSymbol.Style = esriSimpleMarkerStyle.esriSMSCircle
        pColor = New RgbColor
        pColor.Green = 128

        CType(pPointSymbol, ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen
        pSymbol = pPointSymbol
        pDisplay.SetSymbol(pSymbol)


        pDisplay.DrawPoint(pGeometry)

        Sleep(300)
        pDisplay.DrawPoint(pGeometry)
        Exit Sub
ErrHandler:
        MsgBox("Error- FlashPoint" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Fills the four-column economics view: each indicator's total, its value per hectare of
    ''' catchment, and its value per FTE. It finds the reach's default and scenario rows the same
    ''' way Loadform does. Values are held in two-slot arrays, with index 0 for default and index 1
    ''' for scenario.
    ''' </summary>
    Private Sub economics(ByRef pFeature As IFeature)
        m_application = My.ArcMap.Application
        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDoc.FocusMap
        FlashFeature(pFeature)

        Dim pnzR As Double
        Dim pCarea As Double
        Dim pCarea_cell As Object
        pCarea_cell = 0
        For j As Integer = 0 To pFeature.Fields.FieldCount - 1
            If UCase(pFeature.Fields.Field(j).AliasName) <> "SHAPE" Then
                If UCase(pFeature.Fields.Field(j).Name) = "CATCHMENT.NZREACH" Then
                    pnzR = pFeature.Value(j)
                End If
                If UCase(pFeature.Fields.Field(j).Name) = "CATCHMENT.AREA_HA" Then
                    pCarea_cell = pFeature.Value(j)
                End If

            End If

        Next
        ' The area is rounded to three decimals through ConvertWRTNull before the per-hectare
        ' division, e.g. 200.00049 becomes 200. A DB null area becomes 0.
        pCarea = If(IsDBNull(pCarea_cell), 0, CDbl(ConvertWRTNull(pCarea_cell)))

        Me.listView1.Columns.Clear()

        Me.listView1.Columns.Add("Indicator", 160, HorizontalAlignment.Left)
        Me.listView1.Columns.Add("Total", 80, HorizontalAlignment.Left)
        Me.listView1.Columns.Add("per Ha", 80, HorizontalAlignment.Left)
        Me.listView1.Columns.Add("per FTE", 80, HorizontalAlignment.Left)
        Me.listView1.Items.Clear()
        Me.listView1.BeginUpdate()

        Dim sTable As String
        Dim pFWspc As IFeatureWorkspace

        sTable = "default"
        pFWspc = CType(pFeature.Table, IDataset).Workspace
        Dim pTab As ITable
        pTab = pFWspc.OpenTable(sTable)
        If pTab Is Nothing Then
            MsgBox("Default does not exist..create one")
            Me.listView1.EndUpdate()
            Exit Sub
        End If
        Dim pQF As IQueryFilter
        pQF = New QueryFilter
        pQF.WhereClause = "NZREACH = " & pnzR
        Dim pRow As IRow
        Dim pCursor As ICursor = pTab.Search(pQF, False)
        pRow = pCursor.NextRow
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        sTable = CLUES10.g_sceneName
        Dim pSTab As ITable
        pSTab = pFWspc.OpenTable(sTable)
        If pSTab Is Nothing Then
            MsgBox("Scenario does not exist..create one")
            Me.listView1.EndUpdate()
            Exit Sub
        End If
        Dim pSRow As IRow
        pCursor = pSTab.Search(pQF, False)
        pSRow = pCursor.NextRow
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        If pRow Is Nothing OrElse pSRow Is Nothing Then
            Me.listView1.EndUpdate()
            Exit Sub
        End If

        ' Each array pairs the default value (0) with the scenario value (1). The scenario slots
        ' stay 0 in the default scenario.
        Dim drevenue(2), dfte(2), doffte(2), dfarmexpend(2), dcashsurp(2) As Double
        Dim dtotalGDP(2), dfossfuel(2), denergy_oth(2), denergy(2), dproteins(2) As Double
        Dim ddghg(2), dtghg(2), dtrans(2), dlgr(2) As Double
        Dim dftedef, dftescen As Double
        ' The string results of the Convert helpers are converted back to Double on assignment. So
        ' these fields are held already rounded to three decimals, or to whole numbers for the
        ' ConvertWRTNull2 fields.
        For j As Integer = 0 To pRow.Fields.FieldCount - 1
            Select Case UCase(pRow.Fields.Field(j).Name)
                Case "OUTPUT"
                    drevenue(0) = ConvertWRTNull(pRow.Value(j))
                Case "FTE"
                    dfte(0) = ConvertWRTNull(pRow.Value(j))
                    ' The default FTE is copied separately, because it becomes the divisor for
                    ' every default per-FTE value.
                    dftedef = ConvertWRTNull(pRow.Value(j))
                Case "OF_FTE"
                    doffte(0) = ConvertWRTNull(pRow.Value(j))
                Case "FWE"
                    dfarmexpend(0) = ConvertWRTNull(pRow.Value(j))
                Case "CFS"
                    dcashsurp(0) = ConvertWRTNull(pRow.Value(j))
                Case "GDP"
                    dtotalGDP(0) = ConvertWRTNull(pRow.Value(j))
                Case "FOSS_FUEL"
                    dfossfuel(0) = ConvertWRTNull2(pRow.Value(j))
                Case "OTH_ENRGY"
                    denergy_oth(0) = ConvertWRTNull2(pRow.Value(j))
                Case "ENERGY"
                    denergy(0) = ConvertWRTNull(pRow.Value(j))
                Case "PROTEIN"
                    dproteins(0) = ConvertWRTNull2(pRow.Value(j))
                Case "D_GHG"
                    ddghg(0) = ConvertWRTNull2(pRow.Value(j))
                Case "T_GHG"
                    dtghg(0) = ConvertWRTNull2(pRow.Value(j))
                Case "TRANSP"
                    dtrans(0) = ConvertWRTNull(pRow.Value(j))
                Case "RATESTX"
                    dlgr(0) = ConvertWRTNull(pRow.Value(j))

            End Select
        Next

        ' The scenario row is read only for a named scenario. In the default scenario pSRow is the
        ' default row and would duplicate slot 0.
        If CLUES10.g_sceneName <> "default" Then
            For j As Integer = 0 To pSRow.Fields.FieldCount - 1
                Select Case UCase(pSRow.Fields.Field(j).Name)
                    Case "OUTPUT"
                        drevenue(1) = ConvertWRTNull(pSRow.Value(j))
                    Case "FTE"
                        dfte(1) = ConvertWRTNull(pSRow.Value(j))
                        dftescen = ConvertWRTNull(pSRow.Value(j))
                    Case "OF_FTE"
                        doffte(1) = ConvertWRTNull(pSRow.Value(j))
                    Case "FWE"
                        dfarmexpend(1) = ConvertWRTNull(pSRow.Value(j))
                    Case "CFS"
                        dcashsurp(1) = ConvertWRTNull(pSRow.Value(j))
                    Case "GDP"
                        dtotalGDP(1) = ConvertWRTNull(pSRow.Value(j))
                    Case "FOSS_FUEL"
                        dfossfuel(1) = ConvertWRTNull2(pSRow.Value(j))
                    Case "OTH_ENRGY"
                        denergy_oth(1) = ConvertWRTNull2(pSRow.Value(j))
                    Case "ENERGY"
                        denergy(1) = ConvertWRTNull(pSRow.Value(j))
                    Case "PROTEIN"
                        dproteins(1) = ConvertWRTNull2(pSRow.Value(j))
                    Case "D_GHG"
                        ddghg(1) = ConvertWRTNull2(pSRow.Value(j))
                    Case "T_GHG"
                        dtghg(1) = ConvertWRTNull2(pSRow.Value(j))
                    Case "TRANSP"
                        dtrans(1) = ConvertWRTNull(pSRow.Value(j))
                    Case "RATESTX"
                        dlgr(1) = ConvertWRTNull(pSRow.Value(j))

                End Select
            Next
        End If

        ' An FTE of zero or less becomes 1, so the per-FTE column then repeats the total instead
        ' of dividing by zero. For example, FTE 0 and revenue 5000 give 5000 per FTE.
        If dftedef <= 0 Then dftedef = 1
        If dftescen <= 0 Then dftescen = 1


        ' Default scenario: one row per indicator. For example, revenue 50000 over 200 ha and 4
        ' FTE shows 50000, 250 per ha and 12500 per FTE, each in currency format.
        If CLUES10.g_sceneName = "default" Then
            Dim sField As String
            sField = "Revenue.default"
            econ_attrib((sField), ConvertCurr(drevenue(0)), ConvertCurr(drevenue(0) / pCarea), ConvertCurr(drevenue(0) / dftedef))
            sField = "Farm Expenses.default"
            econ_attrib((sField), ConvertCurr(dfarmexpend(0)), ConvertCurr(dfarmexpend(0) / pCarea), ConvertCurr(dfarmexpend(0) / dftedef))
            sField = "Total GDP.default"
            econ_attrib((sField), ConvertCurr(dtotalGDP(0)), ConvertCurr(dtotalGDP(0) / pCarea), ConvertCurr(dtotalGDP(0) / dftedef))
            sField = "Cash surplus.default"
            econ_attrib((sField), ConvertCurr(dcashsurp(0)), ConvertCurr(dcashsurp(0) / pCarea), ConvertCurr(dcashsurp(0) / dftedef))
            sField = "On Farm FTE.default"
            ' For the FTE, energy, protein and GHG rows, the total is passed as a Double and shown
            ' in its default string form. The ratio columns are formatted to three decimals.
            econ_attrib((sField), doffte(0), ConvertWRTNull(doffte(0) / pCarea), ConvertWRTNull(doffte(0) / dftedef))
            sField = "Total FTE.default"
            econ_attrib((sField), dfte(0), ConvertWRTNull(dfte(0) / pCarea), ConvertWRTNull(dfte(0) / dftedef))
            sField = "Fossil fuel(GJ).default"
            ' Fossil fuel per FTE is the one ratio rounded to a whole number, e.g. 130 GJ over 4
            ' FTE gives 32.5, shown as "33" under VB rounding.
            econ_attrib((sField), dfossfuel(0), ConvertWRTNull(dfossfuel(0) / pCarea), ConvertWRTNull2(dfossfuel(0) / dftedef))
            sField = "Total energy use(GJ).default"
            econ_attrib((sField), denergy_oth(0), ConvertWRTNull(denergy_oth(0) / pCarea), ConvertWRTNull(denergy_oth(0) / dftedef))
            sField = "Energy produced by farm(GJ).default"
            econ_attrib((sField), denergy(0), ConvertWRTNull(denergy(0) / pCarea), ConvertWRTNull(denergy(0) / dftedef))
            sField = "Protein(t).default"
            econ_attrib((sField), dproteins(0), ConvertWRTNull(dproteins(0) / pCarea), ConvertWRTNull(dproteins(0) / dftedef))
            sField = "Direct GHG(co2 equiv t).default"
            econ_attrib((sField), ddghg(0), ConvertWRTNull(ddghg(0) / pCarea), ConvertWRTNull(ddghg(0) / dftedef))
            sField = "Total GHG(co2 equiv t).default"
            econ_attrib((sField), dtghg(0), ConvertWRTNull(dtghg(0) / pCarea), ConvertWRTNull(dtghg(0) / dftedef))
            sField = "Transport.default"
            econ_attrib((sField), ConvertCurr(dtrans(0)), ConvertCurr(dtrans(0) / pCarea), ConvertCurr(dtrans(0) / dftedef))
            sField = "Local govt revenue.default"
            econ_attrib((sField), ConvertCurr(dlgr(0)), ConvertCurr(dlgr(0) / pCarea), ConvertCurr(dlgr(0) / dftedef))

        Else
            ' Named scenario: each indicator gets a default row followed by its scenario row.
            ' Scenario per-FTE values divide by the scenario's own FTE, not the default's.
            Dim sField As String
            sField = "Revenue.default"
            econ_attrib((sField), ConvertCurr(drevenue(0)), ConvertCurr(drevenue(0) / pCarea), ConvertCurr(drevenue(0) / dftedef))
            sField = "Revenue." & CLUES10.g_sceneName
            econ_attrib((sField), ConvertCurr(drevenue(1)), ConvertCurr(drevenue(1) / pCarea), ConvertCurr(drevenue(1) / dftescen))
            sField = "Farm Expenses.default"
            econ_attrib((sField), ConvertCurr(dfarmexpend(0)), ConvertCurr(dfarmexpend(0) / pCarea), ConvertCurr(dfarmexpend(0) / dftedef))
            sField = "Farm Expenses." & CLUES10.g_sceneName
            econ_attrib((sField), ConvertCurr(dfarmexpend(1)), ConvertCurr(dfarmexpend(1) / pCarea), ConvertCurr(dfarmexpend(1) / dftescen))
            sField = "Total GDP.default"
            econ_attrib((sField), ConvertCurr(dtotalGDP(0)), ConvertCurr(dtotalGDP(0) / pCarea), ConvertCurr(dtotalGDP(0) / dftedef))
            sField = "Total GDP." & CLUES10.g_sceneName
            econ_attrib((sField), ConvertCurr(dtotalGDP(1)), ConvertCurr(dtotalGDP(1) / pCarea), ConvertCurr(dtotalGDP(1) / dftescen))
            sField = "Cash surplus.default"
            econ_attrib((sField), ConvertCurr(dcashsurp(0)), ConvertCurr(dcashsurp(0) / pCarea), ConvertCurr(dcashsurp(0) / dftedef))
            sField = "Cash surplus." & CLUES10.g_sceneName
            econ_attrib((sField), ConvertCurr(dcashsurp(1)), ConvertCurr(dcashsurp(1) / pCarea), ConvertCurr(dcashsurp(1) / dftescen))
            sField = "On Farm FTE.default"
            econ_attrib((sField), doffte(0), ConvertWRTNull(doffte(0) / pCarea), ConvertWRTNull(doffte(0) / dftedef))
            sField = "On Farm FTE." & CLUES10.g_sceneName
            econ_attrib((sField), doffte(1), ConvertWRTNull(doffte(1) / pCarea), ConvertWRTNull(doffte(1) / dftescen))
            sField = "Total FTE.default"
            econ_attrib((sField), dfte(0), ConvertWRTNull(dfte(0) / pCarea), ConvertWRTNull(dfte(0) / dftedef))
            sField = "Total FTE." & CLUES10.g_sceneName
            econ_attrib((sField), dfte(1), ConvertWRTNull(dfte(1) / pCarea), ConvertWRTNull(dfte(1) / dftescen))
            sField = "Fossil fuel(GJ).default"
            econ_attrib((sField), dfossfuel(0), ConvertWRTNull(dfossfuel(0) / pCarea), ConvertWRTNull2(dfossfuel(0) / dftedef))
            sField = "Fossil fuel(GJ)." & CLUES10.g_sceneName
            econ_attrib((sField), dfossfuel(1), ConvertWRTNull(dfossfuel(1) / pCarea), ConvertWRTNull2(dfossfuel(1) / dftescen))
            sField = "Total energy use(GJ).default"
            econ_attrib((sField), denergy_oth(0), ConvertWRTNull(denergy_oth(0) / pCarea), ConvertWRTNull(denergy_oth(0) / dftedef))
            sField = "Total energy use(GJ)." & CLUES10.g_sceneName
            econ_attrib((sField), denergy_oth(1), ConvertWRTNull(denergy_oth(1) / pCarea), ConvertWRTNull(denergy_oth(1) / dftescen))
            sField = "Energy produced by farm(GJ).default"
            econ_attrib((sField), denergy(0), ConvertWRTNull(denergy(0) / pCarea), ConvertWRTNull(denergy(0) / dftedef))
            sField = "Energy produced by farm(GJ)." & CLUES10.g_sceneName
            econ_attrib((sField), denergy(1), ConvertWRTNull(denergy(1) / pCarea), ConvertWRTNull(denergy(1) / dftescen))
            sField = "Protein(t).default"
            econ_attrib((sField), dproteins(0), ConvertWRTNull(dproteins(0) / pCarea), ConvertWRTNull(dproteins(0) / dftedef))
            sField = "Protein(t)." & CLUES10.g_sceneName
            econ_attrib((sField), dproteins(1), ConvertWRTNull(dproteins(1) / pCarea), ConvertWRTNull(dproteins(1) / dftescen))
            sField = "Direct GHG(co2 equiv t).default"
            econ_attrib((sField), ddghg(0), ConvertWRTNull(ddghg(0) / pCarea), ConvertWRTNull(ddghg(0) / dftedef))
            sField = "Direct GHG(co2 equiv t)." & CLUES10.g_sceneName
            econ_attrib((sField), ddghg(1), ConvertWRTNull(ddghg(1) / pCarea), ConvertWRTNull(ddghg(1) / dftescen))
            sField = "Total GHG(co2 equiv t).default"
            econ_attrib((sField), dtghg(0), ConvertWRTNull(dtghg(0) / pCarea), ConvertWRTNull(dtghg(0) / dftedef))
            sField = "Total GHG(co2 equiv t)." & CLUES10.g_sceneName
            econ_attrib((sField), dtghg(1), ConvertWRTNull(dtghg(1) / pCarea), ConvertWRTNull(dtghg(1) / dftescen))
            sField = "Transport.default"
            econ_attrib((sField), ConvertCurr(dtrans(0)), ConvertCurr(dtrans(0) / pCarea), ConvertCurr(dtrans(0) / dftedef))
            sField = "Transport." & CLUES10.g_sceneName
            econ_attrib((sField), ConvertCurr(dtrans(1)), ConvertCurr(dtrans(1) / pCarea), ConvertCurr(dtrans(1) / dftescen))
            sField = "Local govt revenue.default"
            econ_attrib((sField), ConvertCurr(dlgr(0)), ConvertCurr(dlgr(0) / pCarea), ConvertCurr(dlgr(0) / dftedef))
            sField = "Local govt revenue." & CLUES10.g_sceneName
            econ_attrib((sField), ConvertCurr(dlgr(1)), ConvertCurr(dlgr(1) / pCarea), ConvertCurr(dlgr(1) / dftescen))

        End If

        ' Economics rows are striped with the same white-first pattern as the nutrient view.
        listView1.EndUpdate()
        For m As Integer = 0 To listView1.Items.Count - 1

            If m Mod 2 = 0 Then
                listView1.Items(m).BackColor = Color.White

            Else
                listView1.Items(m).BackColor = Color.LightBlue
            End If
        Next
        listView1.Refresh()
    End Sub


    ''' <summary>
    ''' Fills the estuary view from the clicked feature's own attributes, with no table lookups:
    ''' name, nitrate and total P concentration. The name is also stored in the global g_estuary.
    ''' </summary>
    Private Sub estuary_info(ByRef pFeature As IFeature)
        m_application = My.ArcMap.Application
        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDoc.FocusMap
        Dim endo_n As Double
        Dim endo_p As Double

        ' Fill up list
        For j As Integer = 0 To pFeature.Fields.FieldCount - 1
            If UCase(pFeature.Fields.Field(j).AliasName) <> "SHAPE" Then

                If UCase(pFeature.Fields.Field(j).Name) = "EST_NAME" Then
                    ' The estuary name goes into the global g_estuary, so it stays available after
                    ' the dialog moves on. If a feature lacks EST_NAME, the previous value is kept
                    ' and shown.
                    g_estuary = pFeature.Value(j)
                ElseIf UCase(pFeature.Fields.Field(j).Name) = "NCONC" Then
                    ' A DB null concentration cannot be assigned to a Double, so these fields are
                    ' expected to hold values.
                    endo_n = pFeature.Value(j)
                ElseIf UCase(pFeature.Fields.Field(j).Name) = "PCONC" Then
                    endo_p = pFeature.Value(j)
                End If
            End If
        Next

        Me.listView1.Columns.Clear()
        Me.listView1.Items.Clear()
        Me.listView1.BeginUpdate()
        Me.listView1.Columns.Add("Attribute", 120, HorizontalAlignment.Left)
        Me.listView1.Columns.Add("Value", 80, HorizontalAlignment.Left)

        altrow = False
        estuary_attrib("Estuary Name:", g_estuary)
        ' The concentrations pass through ConvertWRTNull as Doubles, so they always show three
        ' decimals, e.g. 512.3 shows as "512.300".
        estuary_attrib("Nitrate conc. (mg/m3)", ConvertWRTNull(endo_n))
        estuary_attrib("Total P conc. (mg/m3)", ConvertWRTNull(endo_p))
        listView1.EndUpdate()

        ' Here the striping is reversed, with even rows light blue, so the estuary name row is
        ' blue.
        For m As Integer = 0 To listView1.Items.Count - 1
            If m Mod 2 = 0 Then
                listView1.Items(m).BackColor = Color.LightBlue
            Else
                listView1.Items(m).BackColor = Color.White
            End If
        Next

        listView1.Refresh()


    End Sub


    ''' <summary>
    ''' Appends one economics row. The four strings become the item text and its subitems, in column
    ''' order.
    ''' </summary>
    Private Sub econ_attrib(ByVal indicator As String, ByVal tot As String, ByVal pha As String, ByVal pfte As String)
        Dim lvi(4) As String
        Dim clr1 As Color = Color.White
        Dim clr2 As Color = Color.LightSteelBlue
        lvi(0) = indicator
        lvi(1) = tot
        lvi(2) = pha
        lvi(3) = pfte

        Dim row As New ListViewItem(lvi)
        listView1.Items.Add(row)

    End Sub

    ''' <summary>
    ''' Appends an attribute/value row in the estuary view. The first string is the item text and
    ''' the second fills the Value column.
    ''' </summary>
    Private Sub estuary_attrib(ByVal attribute As String, ByVal val As String)
        Dim lvi(2) As String
        Dim clr1 As Color = Color.White
        Dim clr2 As Color = Color.LightSteelBlue
        lvi(0) = attribute
        lvi(1) = val

        Dim row As New ListViewItem(lvi)
        listView1.Items.Add(row)

    End Sub


    ''' <summary>
    ''' Appends an attribute/value row in the nutrient view, in the same two-column layout as
    ''' estuary_attrib.
    ''' </summary>
    Private Sub nutrient_attrib(ByVal attribute As String, ByVal val As String)
        Dim lvi(2) As String
        Dim clr1 As Color = Color.White
        Dim clr2 As Color = Color.LightSteelBlue
        lvi(0) = attribute
        lvi(1) = val

        Dim row As New ListViewItem(lvi)
        listView1.Items.Add(row)

    End Sub

    ''' <summary>
    ''' Switches to economics mode for the next identify and highlights Button2. The current list is
    ''' not refreshed until Loadform runs again.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        econ = True
        estuary = False
        g_estinfo = False
        Me.Button2.BackColor = Color.Orange
        Me.Button1.BackColor = SystemColors.Control
        Me.Button3.BackColor = SystemColors.Control
    End Sub

    ''' <summary>
    ''' Switches back to nutrient mode, where both flags are False, and clears the global estuary
    ''' flag.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        econ = False
        estuary = False
        g_estinfo = False
        Me.Button1.BackColor = Color.Orange
        Me.Button2.BackColor = SystemColors.Control
        Me.Button3.BackColor = SystemColors.Control
    End Sub

    Private Sub listView1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Switches to estuary mode. This is the only place the global g_estinfo is set True, so other
    ''' code can tell that estuary identifies are active.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button3.Click
        econ = False
        estuary = True
        g_estinfo = True
        Me.Button3.BackColor = Color.Orange
        Me.Button1.BackColor = SystemColors.Control
        Me.Button2.BackColor = SystemColors.Control

    End Sub

End Class
