' Shows attribute details for a feature picked on the ArcMap display in a list view, in one of
' three modes chosen by the form's buttons: nutrient values, farm economics or estuary
' concentrations. Loadform is the public entry point: it flashes the feature on screen, then
' either builds the nutrient listing itself or hands off to economics or estuary_info according to
' the econ and estuary flags. The nutrient and economics modes look up the feature's reach number
' in the "default" table and in the table named by g_sceneName, both in the feature's own
' workspace. They show the default values alone, or default and scenario values side by side.
' Every listing clears and rebuilds the list view's columns and rows, then paints alternate rows
' in two colours.
Imports System.Windows.Forms
Imports System.Drawing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ES = ESRI.ArcGIS.Geometry.esriSegmentType
Imports ESRI.ArcGIS.Geometry

Public Partial Class identifyDlg
    Inherits Form
    ''' <summary>
    ''' Set from My.ArcMap.Application each time a listing is built, and read when the form closes
    ''' to clear the current tool.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' econ and estuary choose which listing Loadform builds. At most one is True, because the load
    ''' handler and every button handler set both together.
    ''' </summary>
    Dim econ As Boolean = False
    Dim estuary As Boolean = False
    Dim altrow As Boolean = False
    Public Sub New()
        '
        ' The Me.InitializeComponent call is required for Windows Forms designer support.
        '
        Me.InitializeComponent()
    End Sub
    ''' <summary>
    ''' Takes the feature by reference but only reads it. In nutrient mode the listing starts with
    ''' two rows taken from the feature itself (reach number and area), followed by the model values
    ''' for that reach.
    ''' </summary>
    Public Sub Loadform(ByRef pFeature As IFeature)
        m_application = My.ArcMap.Application
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        Dim myMap As IMap
        myMap = pMxDoc.FocusMap


        Dim i As Integer
        ' The flash happens before the mode is checked, so every mode highlights the picked
        ' feature.
        FlashFeature(pFeature)
        Dim nzreach As Double
        If econ = True Then
            altrow = False
            economics(pFeature)
        ElseIf estuary = True Then
            altrow = False
            estuary_info(pFeature)
        Else
            ' Two columns replace whatever columns the previous mode left behind.
            listView1.Columns.Clear()

            listView1.Columns.Add("Attribute", 200, HorizontalAlignment.Left)
            listView1.Columns.Add("Value", 155, HorizontalAlignment.Left)

            ' area starts as a boxed 0. If no area field is found the row shows "0.000", while a
            ' null area value shows blank.
            Dim area As Object = 0

            ' Names are matched in table-qualified form (CATCHMENT.NZREACH), the way fields of a
            ' joined table appear. The SHAPE alias check skips the geometry field.
            For i = 0 To pFeature.Fields.FieldCount - 1
                If UCase(pFeature.Fields.Field(i).AliasName) <> "SHAPE" Then
                    ' If no field matches, nzreach stays 0 and the later queries look up NZREACH =
                    ' 0.
                    If UCase(pFeature.Fields.Field(i).Name) = "CATCHMENT.NZREACH" Then nzreach = pFeature.Value(i)
                    If UCase(pFeature.Fields.Field(i).Name) = "CATCHMENT.AREA_HA" Then area = pFeature.Value(i)
                End If
            Next

            ' Old rows are removed before BeginUpdate, so nothing from a previous listing
            ' survives.
            listView1.Items.Clear()
            listView1.BeginUpdate()
            altrow = False
            nutrient_attrib(".Nzreach", nzreach)
            nutrient_attrib("Catchment area(ha)", ConvertWRTNull(area))


            ' Both tables are opened by name from the workspace that holds the picked feature's
            ' table.
            Dim table_name As String = "default"
            Dim pDataset As IDataset = pFeature.Table
            Dim pWorkspace As IWorkspace = pDataset.Workspace
            Dim pFWorkspace As IFeatureWorkspace = pWorkspace
            Dim pTable As ITable = pFWorkspace.OpenTable(table_name)
            If pTable Is Nothing Then
                MsgBox("Default does not exist..create one")
            Else

                Dim pQueryFilter As IQueryFilter = New QueryFilter
                ' With nzreach = 12345 the clause reads "NZREACH = 12345". The same filter object
                ' is reused for the scenario table, so both lookups match the same reach.
                pQueryFilter.WhereClause = "NZREACH = " & nzreach
                ' Only the first matching row is read from each cursor, so a reach with several
                ' rows shows just one. True requests a recycling cursor, whose row stays valid
                ' only until the next NextRow call.
                Dim dCursor As ICursor = pTable.Search(pQueryFilter, True)
                Dim dfeature As IRowBuffer = dCursor.NextRow

                ' When the active scenario is "default", both cursors read the same table and the
                ' same row.
                table_name = g_sceneName

                Dim scenTable As ITable = pFWorkspace.OpenTable(table_name)
                If scenTable Is Nothing Then
                    MsgBox("Scenario does not exist..create one")
                Else

                    Dim scencursor As ICursor
                    scencursor = scenTable.Search(pQueryFilter, True)

                    Dim scenfeature As IRowBuffer
                    scenfeature = scencursor.NextRow


                    ' Both rows must exist even when only default values are shown, so a missing
                    ' scenario row also blocks the default listing.
                    If dfeature Is Nothing OrElse scenfeature Is Nothing Then
                        MsgBox("No data for this reach")
                    ElseIf g_sceneName = "default" Then

                        ' Default-only listing: each matching field yields one row, labelled with
                        ' its alias plus ".default" and valued to three decimals. For example,
                        ' alias Nload with value 152.3 gives "Nload.default" / "152.300".
                        For i = 0 To dfeature.Fields.FieldCount - 1
                            ' Names are upper-cased before comparison, so matching ignores case.
                            ' Rows appear in the table's field order, not in the order of this
                            ' list.
                            If UCase(dfeature.Fields.Field(i).Name) = "NLOAD" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "PLOAD" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "NCONC" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "PCONC" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "SED" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "NCYIELD" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "PCYIELD" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "NYIELD" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "PYIELD" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "SEDYIELD" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "ECOLI" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "ECOLIYLD" Then




                                nutrient_attrib(dfeature.Fields.Field(i).AliasName & ".default", ConvertWRTNull(dfeature.Value(i)))
                            End If
                        Next

                    Else

                        ' Comparison listing: for each matching field, the default row is followed
                        ' by the scenario row, e.g. "Nload.default" then "Nload.Scen1". The same
                        ' index i reads both rows, so the default and scenario tables must list
                        ' their fields in the same order.
                        For i = 0 To scenfeature.Fields.FieldCount - 1
                            If UCase(scenfeature.Fields.Field(i).Name) = "NLOAD" Or _
                               UCase(scenfeature.Fields.Field(i).Name) = "PLOAD" Or _
                                UCase(scenfeature.Fields.Field(i).Name) = "NCONC" Or _
                               UCase(scenfeature.Fields.Field(i).Name) = "PCONC" Or _
                               UCase(scenfeature.Fields.Field(i).Name) = "SED" Or _
                               UCase(scenfeature.Fields.Field(i).Name) = "NCYIELD" Or _
                               UCase(scenfeature.Fields.Field(i).Name) = "PCYIELD" Or _
                               UCase(scenfeature.Fields.Field(i).Name) = "NYIELD" Or _
                               UCase(scenfeature.Fields.Field(i).Name) = "PYIELD" Or _
                               UCase(scenfeature.Fields.Field(i).Name) = "SEDYIELD" Or _
                               UCase(scenfeature.Fields.Field(i).Name) = "ECOLI" Or _
                               UCase(dfeature.Fields.Field(i).Name) = "ECOLIYLD" Then

                                nutrient_attrib(dfeature.Fields.Field(i).AliasName & ".default", ConvertWRTNull(dfeature.Value(i)))
                                nutrient_attrib(scenfeature.Fields.Field(i).AliasName & "." & g_sceneName, ConvertWRTNull(scenfeature.Value(i)))
                            End If
                        Next
                    End If
                    ' The scenario cursor is passed to ReleaseCursor inside the branch that
                    ' created it. The default cursor is handled after this branch, so it is
                    ' reached even when the scenario table is missing.
                    ReleaseCursor(scencursor)



                    listView1.EndUpdate()


                    listView1.EndUpdate()

                    ' Colours are set after EndUpdate and go by row position: row 0 white, row 1
                    ' light blue, row 2 white, and so on.
                    For i = 0 To listView1.Items.Count - 1
                        If i Mod 2 = 0 Then
                            listView1.Items.Item(i).BackColor = Color.White
                        Else
                            listView1.Items.Item(i).BackColor = Color.LightBlue
                        End If
                    Next

                    listView1.Refresh()
                End If
                ReleaseCursor(dCursor)
            End If


        End If


    End Sub
    ''' <summary>
    ''' Each time the form loads it starts in nutrient mode, with Button1 highlighted as the active
    ''' mode.
    ''' </summary>
    Private Sub IdentifyDlg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        econ = False
        estuary = False
        g_estinfo = False
        Button1.BackColor = Color.Orange

    End Sub
    ''' <summary>
    ''' Clearing the application's current tool leaves no map tool selected once the dialog goes
    ''' away.
    ''' </summary>
    Private Sub IdentifyDlg_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        m_application.CurrentTool = Nothing

    End Sub
    ''' <summary>
    ''' Formats a value with the current culture's currency pattern, e.g. 1234.5 becomes "$1,234.50"
    ''' under a US culture. DBNull becomes an empty string. If Format fails, a message box reports
    ''' the error and the function returns Nothing.
    ''' </summary>
    Private Function ConvertCurr(ByRef vValue As Object) As String
        On Error GoTo L0
        If IsDBNull(vValue) Then
            ConvertCurr = ""
        Else
            ConvertCurr = Format(vValue, "Currency")
        End If
        Exit Function
L0:
        MsgBox("Error-ConvertCurr" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")

    End Function


    ''' <summary>
    ''' Three-decimal form used for most values: 2.5 becomes "2.500" and 1.23456 becomes "1.235".
    ''' DBNull becomes an empty string, and a failure shows a message and returns Nothing.
    ''' </summary>
    Private Function ConvertWRTNull(ByRef vValue As Object) As String
        On Error GoTo L0
        If IsDBNull(vValue) Then
            ConvertWRTNull = ""
        Else
            ConvertWRTNull = Format(vValue, "0.000")
        End If
        Exit Function
L0:
        MsgBox("Error-ConvertWRTNull" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
    End Function

    ''' <summary>
    ''' Whole-number form: 12.6 becomes "13". The economics listing uses it for fossil fuel, other
    ''' energy, protein and both GHG values.
    ''' </summary>
    Private Function ConvertWRTNull2(ByRef vValue As Object) As String
        On Error GoTo L0
        If IsDBNull(vValue) Then
            ConvertWRTNull2 = ""
        Else
            ConvertWRTNull2 = Format(vValue, "0")
        End If
        Exit Function
L0:
        MsgBox("Error-ConvertWRTNull2" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
    End Function
    ''' <summary>
    ''' Makes the picked feature blink once by drawing its shape twice with an inverting raster
    ''' operation. The line, polygon or point drawer is picked from the geometry type, and any other
    ''' geometry type is not drawn.
    ''' </summary>
    Public Sub FlashFeature(ByRef pFeature As IFeature)
        On Error GoTo L0
        'Flash on the map the found feature
        Dim pActiveView As IActiveView = My.ArcMap.Document.ActiveView
        ' StartDrawing and FinishDrawing bracket the draws. Cache id -1 (esriNoScreenCache) draws
        ' straight to the window instead of into a display cache.
        pActiveView.ScreenDisplay.StartDrawing(0, -1)
        Select Case pFeature.Shape.GeometryType
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                FlashLine(pActiveView.ScreenDisplay, pFeature.Shape)
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                FlashPolygon(pActiveView.ScreenDisplay, pFeature.Shape)
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                FlashPoint(pActiveView.ScreenDisplay, pFeature.Shape)
        End Select
        pActiveView.ScreenDisplay.FinishDrawing()
        Exit Sub
L0:
        MsgBox("Error- FlashFeature" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
    End Sub

    Private Sub FlashLine(ByRef pDisplay As IScreenDisplay, ByRef pGeometry As IGeometry)
        On Error GoTo L0
        'Flash the param pGeometry

        'Creating Paint Settings
        Dim pSLS As ISimpleLineSymbol
        pSLS = New SimpleLineSymbol
        pSLS.Width = 4

        Dim pSym As ISymbol
        Dim pCol As IRgbColor

        pCol = New RgbColor
        pCol.Green = 128
        pSym = pSLS
        pSym.ROP2 = esriRasterOpCode.esriROPNotXOrPen
        pDisplay.SetSymbol(pSym)
        pDisplay.DrawPolyline(pGeometry)
        Sleep(300)
        pDisplay.DrawPolyline(pGeometry)
        Exit Sub
L0:
        MsgBox("Error- FlashLine" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")

    End Sub

    ''' <summary>
    ''' Same two-draw inversion as FlashLine, using a fill symbol with its outline removed so only
    ''' the polygon's interior is inverted.
    ''' </summary>
    Private Sub FlashPolygon(ByRef pDisplay As IScreenDisplay, ByRef pGeometry As IGeometry)
        On Error GoTo L0
        'Flash the param pGeometry

        'Creating Paint Settings
        Dim pSFS As ISimpleFillSymbol
        pSFS = New SimpleFillSymbol
        pSFS.Outline = Nothing

        Dim pSym As ISymbol
        Dim pCol As IRgbColor

        pCol = New RgbColor
        pCol.Green = 128
        pSym = pSFS
        pSym.ROP2 = esriRasterOpCode.esriROPNotXOrPen
        pDisplay.SetSymbol(pSym)
        pDisplay.DrawPolygon(pGeometry)
        Sleep(300)
        pDisplay.DrawPolygon(pGeometry)
        Exit Sub
L0:
        MsgBox("Error- FlashPolygon" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
    End Sub

    ''' <summary>
    ''' Same two-draw inversion as FlashLine, drawing a circle marker at the point.
    ''' </summary>
    Private Sub FlashPoint(ByRef pDisplay As IScreenDisplay, ByRef pGeometry As IGeometry)
        On Error GoTo L0
        'Flash the param pGeometry

        'Creating Paint Settings
        Dim pSMS As ISimpleMarkerSymbol
        pSMS = New SimpleMarkerSymbol
        pSMS.Style = esriSimpleMarkerStyle.esriSMSCircle

        Dim pSym As ISymbol
        Dim pCol As IRgbColor

        pCol = New RgbColor
        pCol.Green = 128
        pSym = pSMS
        pSym.ROP2 = esriRasterOpCode.esriROPNotXOrPen
        pDisplay.SetSymbol(pSym)
        pDisplay.DrawPoint(pGeometry)
        Sleep(300)
        pDisplay.DrawPoint(pGeometry)
        Exit Sub
L0:
        MsgBox("Error- FlashPoint" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")

    End Sub

    ''' <summary>
    ''' Economics mode: reads the reach number and area from the picked feature, then pulls
    ''' indicator values from the default and scenario tables. Each indicator is listed as a total,
    ''' a value per hectare and a value per FTE.
    ''' </summary>
    Private Sub economics(ByRef pFeature As IFeature)
        m_application = My.ArcMap.Application
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        Dim myMap As IMap
        myMap = pMxDoc.FocusMap

        FlashFeature(pFeature)

        Dim nzreach As Double
        Dim ha As Double
        Dim farm_size As Object = 0
        Dim nfte As Double
        Dim nfte_scen As Double

        Dim i As Integer
        Dim scenario As Integer

        For i = 0 To pFeature.Fields.FieldCount - 1
            If UCase(pFeature.Fields.Field(i).AliasName) <> "SHAPE" Then
                If UCase(pFeature.Fields.Field(i).Name) = "CATCHMENT.NZREACH" Then nzreach = pFeature.Value(i)
                If UCase(pFeature.Fields.Field(i).Name) = "CATCHMENT.AREA_HA" Then farm_size = pFeature.Value(i)
            End If
        Next
        ' ha takes the area rounded to three decimals by way of the string form, e.g. 402.12345
        ' becomes 402.123. A null area leaves ha at 0.
        If Not IsDBNull(farm_size) Then ha = ConvertWRTNull(farm_size)



        ' Four columns replace whatever columns the previous mode left. The Items.Clear that
        ' follows empties old rows before refilling.
        listView1.Columns.Clear()

        listView1.Columns.Add("Indicator", 160, HorizontalAlignment.Left)
        listView1.Columns.Add("Total", 80, HorizontalAlignment.Left)
        listView1.Columns.Add("per Ha", 80, HorizontalAlignment.Left)
        listView1.Columns.Add("per FTE", 80, HorizontalAlignment.Left)

        listView1.Items.Clear()
        listView1.BeginUpdate()

        Dim table_name As String = "default"
        Dim pDataset As IDataset = pFeature.Table
        Dim pWorkspace As IWorkspace = pDataset.Workspace
        Dim pFWorkspace As IFeatureWorkspace = pWorkspace
        Dim pTable As ITable = pFWorkspace.OpenTable(table_name)
        If pTable Is Nothing Then
            MsgBox("Default does not exist..create one")
        Else

            Dim pQueryFilter As IQueryFilter = New QueryFilter
            ' Same reach lookup as the nutrient listing: the first row from the default table and
            ' the first from the scenario table, and both are required before anything is listed.
            pQueryFilter.WhereClause = "NZREACH = " & nzreach
            Dim dCursor As ICursor = pTable.Search(pQueryFilter, True)
            Dim dfeature As IRowBuffer = dCursor.NextRow

            table_name = g_sceneName

            Dim scenTable As ITable = pFWorkspace.OpenTable(table_name)
            If scenTable Is Nothing Then
                MsgBox("Scenario does not exist..create one")
            Else

                Dim scencursor As ICursor
                scencursor = scenTable.Search(pQueryFilter, True)

                Dim scenfeature As IRowBuffer
                scenfeature = scencursor.NextRow

                If dfeature Is Nothing OrElse scenfeature Is Nothing Then
                    MsgBox("No data for this reach")
                Else
                ' Each array holds one indicator, with index 0 from the default row and index 1
                ' from the scenario row. Any field the row lacks leaves its slot at 0.
                Dim ARRinc_output(2) As Double
                Dim ARRinc_fte(2) As Double
                Dim ARRinc_offte(2) As Double
                Dim ARRinc_fwe(2) As Double
                Dim ARRinc_cfs(2) As Double
                Dim ARRinc_gdp(2) As Double
                Dim ARRfossil(2) As Double
                Dim ARRothenergy(2) As Double
                Dim ARRenergy(2) As Double
                Dim ARRprot(2) As Double
                Dim ARRdghg(2) As Double
                Dim ARRtghg(2) As Double
                Dim ARRtrans(2) As Double
                Dim ARRlocgov(2) As Double


                For i = 0 To dfeature.Fields.FieldCount - 1

                    Select Case UCase(dfeature.Fields.Field(i).Name)
                        Case "OUTPUT"
                            ' Values pass through ConvertWRTNull and back to Double, so they are
                            ' stored rounded to three decimals, e.g. 1520.4567 is stored as
                            ' 1520.457.
                            ARRinc_output(0) = ConvertWRTNull(dfeature.Value(i))
                        Case "FTE"
                            ARRinc_fte(0) = ConvertWRTNull(dfeature.Value(i))
                            ' nfte keeps the default row's FTE count as the divisor for the
                            ' default rows' per-FTE column.
                            nfte = ConvertWRTNull(dfeature.Value(i))
                        Case "OF_FTE"
                            ARRinc_offte(0) = ConvertWRTNull(dfeature.Value(i))
                        Case "FWE"
                            ARRinc_fwe(0) = ConvertWRTNull(dfeature.Value(i))
                        Case "CFS"
                            ARRinc_cfs(0) = ConvertWRTNull(dfeature.Value(i))
                        Case "GDP"
                            ARRinc_gdp(0) = ConvertWRTNull(dfeature.Value(i))
                        Case "FOSS_FUEL"
                            ' The whole-number converter rounds these to integers before they are
                            ' stored, e.g. 87.6 is stored as 88.
                            ARRfossil(0) = ConvertWRTNull2(dfeature.Value(i))
                        Case "OTH_ENRGY"
                            ARRothenergy(0) = ConvertWRTNull2(dfeature.Value(i))
                        Case "ENERGY"
                            ARRenergy(0) = ConvertWRTNull(dfeature.Value(i))
                        Case "PROTEIN"
                            ARRprot(0) = ConvertWRTNull2(dfeature.Value(i))
                        Case "D_GHG"
                            ARRdghg(0) = ConvertWRTNull2(dfeature.Value(i))
                        Case "T_GHG"
                            ARRtghg(0) = ConvertWRTNull2(dfeature.Value(i))
                        Case "TRANSP"
                            ARRtrans(0) = ConvertWRTNull(dfeature.Value(i))
                        Case "RATESTX"
                            ARRlocgov(0) = ConvertWRTNull(dfeature.Value(i))

                    End Select
                Next

                ' Scenario values are read only when a scenario other than default is active.
                ' Otherwise index 1 stays 0 and is never listed.
                If g_sceneName <> "default" Then
                    For i = 0 To scenfeature.Fields.FieldCount - 1

                        Select Case UCase(scenfeature.Fields.Field(i).Name)
                            Case "OUTPUT"
                                ARRinc_output(1) = ConvertWRTNull(scenfeature.Value(i))
                            Case "FTE"
                                ARRinc_fte(1) = ConvertWRTNull(scenfeature.Value(i))
                                nfte_scen = ConvertWRTNull(scenfeature.Value(i))
                            Case "OF_FTE"
                                ARRinc_offte(1) = ConvertWRTNull(scenfeature.Value(i))
                            Case "FWE"
                                ARRinc_fwe(1) = ConvertWRTNull(scenfeature.Value(i))
                            Case "CFS"
                                ARRinc_cfs(1) = ConvertWRTNull(scenfeature.Value(i))
                            Case "GDP"
                                ARRinc_gdp(1) = ConvertWRTNull(scenfeature.Value(i))
                            Case "FOSS_FUEL"
                                ARRfossil(1) = ConvertWRTNull2(scenfeature.Value(i))
                            Case "OTH_ENRGY"
                                ARRothenergy(1) = ConvertWRTNull2(scenfeature.Value(i))
                            Case "ENERGY"
                                ARRenergy(1) = ConvertWRTNull(scenfeature.Value(i))
                            Case "PROTEIN"
                                ARRprot(1) = ConvertWRTNull2(scenfeature.Value(i))
                            Case "D_GHG"
                                ARRdghg(1) = ConvertWRTNull2(scenfeature.Value(i))
                            Case "T_GHG"
                                ARRtghg(1) = ConvertWRTNull2(scenfeature.Value(i))
                            Case "TRANSP"
                                ARRtrans(1) = ConvertWRTNull(scenfeature.Value(i))
                            Case "RATESTX"
                                ARRlocgov(1) = ConvertWRTNull(scenfeature.Value(i))

                        End Select
                    Next
                End If

                ' A zero or negative FTE count is replaced by 1, so the per-FTE column then
                ' repeats the total. With FTE 0 and revenue 50000, per FTE shows 50000, the same
                ' as the Total column.
                If nfte <= 0 Then nfte = 1

                If nfte_scen <= 0 Then nfte_scen = 1

                ' Each row divides the stored total for the other two columns. For example,
                ' revenue 120000 on 400 ha with 3 FTE shows 300 per Ha and 40000 per FTE, each in
                ' currency form.
                If g_sceneName = "default" Then
                    econ_attrib("Revenue.default", ConvertCurr(ARRinc_output(0)), ConvertCurr(ARRinc_output(0) / ha), ConvertCurr(ARRinc_output(0) / nfte))
                    econ_attrib("Farm Expenses.default", ConvertCurr(ARRinc_fwe(0)), ConvertCurr(ARRinc_fwe(0) / ha), ConvertCurr(ARRinc_fwe(0) / nfte))
                    econ_attrib("Total GDP.default", ConvertCurr(ARRinc_gdp(0)), ConvertCurr(ARRinc_gdp(0) / ha), ConvertCurr(ARRinc_gdp(0) / nfte))
                    econ_attrib("Cash surplus.default", ConvertCurr(ARRinc_cfs(0)), ConvertCurr(ARRinc_cfs(0) / ha), ConvertCurr(ARRinc_cfs(0) / nfte))
                    ' FTE and physical quantities pass the stored Double straight into the Total
                    ' column, so it shows the Double's default text (e.g. 3.5), while per Ha and
                    ' per FTE use three decimals. Fossil fuel per FTE uses whole numbers.
                    econ_attrib("On Farm FTE.default", ARRinc_offte(0), ConvertWRTNull(ARRinc_offte(0) / ha), ConvertWRTNull(ARRinc_offte(0) / nfte))
                    econ_attrib("Total FTE.default", ARRinc_fte(0), ConvertWRTNull(ARRinc_fte(0) / ha), ConvertWRTNull(ARRinc_fte(0) / nfte))

                    econ_attrib("Fossil fuel(GJ).default", ARRfossil(0), ConvertWRTNull(ARRfossil(0) / ha), ConvertWRTNull2(ARRfossil(0) / nfte))
                    econ_attrib("Total energy use(GJ).default", ARRothenergy(0), ConvertWRTNull(ARRothenergy(0) / ha), ConvertWRTNull(ARRothenergy(0) / nfte))
                    econ_attrib("Energy produced by farm(GJ).default", ARRenergy(0), ConvertWRTNull(ARRenergy(0) / ha), ConvertWRTNull(ARRenergy(0) / nfte))
                    econ_attrib("Protein(t).default", ARRprot(0), ConvertWRTNull(ARRprot(0) / ha), ConvertWRTNull(ARRprot(0) / nfte))
                    econ_attrib("Direct GHG(co2 equiv t).default", ARRdghg(0), ConvertWRTNull(ARRdghg(0) / ha), ConvertWRTNull(ARRdghg(0) / nfte))
                    econ_attrib("Total GHG(co2 equiv t).default", ARRtghg(0), ConvertWRTNull(ARRtghg(0) / ha), ConvertWRTNull(ARRtghg(0) / nfte))
                    econ_attrib("Transport.default", ConvertCurr(ARRtrans(0)), ConvertCurr(ARRtrans(0) / ha), ConvertCurr(ARRtrans(0) / nfte))
                    econ_attrib("Local govt revenue.default", ConvertCurr(ARRlocgov(0)), ConvertCurr(ARRlocgov(0) / ha), ConvertCurr(ARRlocgov(0) / nfte))

                Else

                    ' Comparison listing: each indicator's default row is followed by its scenario
                    ' row, and the scenario rows divide by the scenario's own FTE count.
                    econ_attrib("Revenue.default", ConvertCurr(ARRinc_output(0)), ConvertCurr(ARRinc_output(0) / ha), ConvertCurr(ARRinc_output(0) / nfte))
                    econ_attrib("Revenue." & g_sceneName, ConvertCurr(ARRinc_output(1)), ConvertCurr(ARRinc_output(1) / ha), ConvertCurr(ARRinc_output(1) / nfte_scen))
                    econ_attrib("Farm Expenses.default", ConvertCurr(ARRinc_fwe(0)), ConvertCurr(ARRinc_fwe(0) / ha), ConvertCurr(ARRinc_fwe(0) / nfte))
                    econ_attrib("Farm Expenses." & g_sceneName, ConvertCurr(ARRinc_fwe(1)), ConvertCurr(ARRinc_fwe(1) / ha), ConvertCurr(ARRinc_fwe(1) / nfte_scen))
                    econ_attrib("Total GDP.default", ConvertCurr(ARRinc_gdp(0)), ConvertCurr(ARRinc_gdp(0) / ha), ConvertCurr(ARRinc_gdp(0) / nfte))
                    econ_attrib("Total GDP." & g_sceneName, ConvertCurr(ARRinc_gdp(1)), ConvertCurr(ARRinc_gdp(1) / ha), ConvertCurr(ARRinc_gdp(1) / nfte_scen))
                    econ_attrib("Cash surplus.default", ConvertCurr(ARRinc_cfs(0)), ConvertCurr(ARRinc_cfs(0) / ha), ConvertCurr(ARRinc_cfs(0) / nfte))
                    econ_attrib("Cash surplus." & g_sceneName, ConvertCurr(ARRinc_cfs(1)), ConvertCurr(ARRinc_cfs(1) / ha), ConvertCurr(ARRinc_cfs(1) / nfte_scen))
                    econ_attrib("On Farm FTE.default", ARRinc_offte(0), ConvertWRTNull(ARRinc_offte(0) / ha), ConvertWRTNull(ARRinc_offte(0) / nfte))
                    econ_attrib("On Farm FTE." & g_sceneName, ARRinc_offte(1), ConvertWRTNull(ARRinc_offte(1) / ha), ConvertWRTNull(ARRinc_offte(1) / nfte_scen))
                    econ_attrib("Total FTE.default", ARRinc_fte(0), ConvertWRTNull(ARRinc_fte(0) / ha), ConvertWRTNull(ARRinc_fte(0) / nfte))
                    econ_attrib("Total FTE." & g_sceneName, ARRinc_fte(1), ConvertWRTNull(ARRinc_fte(1) / ha), ConvertWRTNull(ARRinc_fte(1) / nfte_scen))

                    econ_attrib("Fossil fuel(GJ).default", ARRfossil(0), ConvertWRTNull(ARRfossil(0) / ha), ConvertWRTNull2(ARRfossil(0) / nfte))
                    econ_attrib("Fossil fuel(GJ)." & g_sceneName, ARRfossil(1), ConvertWRTNull(ARRfossil(1) / ha), ConvertWRTNull2(ARRfossil(1) / nfte_scen))
                    econ_attrib("Total energy use(GJ).default", ARRothenergy(0), ConvertWRTNull(ARRothenergy(0) / ha), ConvertWRTNull(ARRothenergy(0) / nfte))
                    econ_attrib("Total energy use(GJ)." & g_sceneName, ARRothenergy(1), ConvertWRTNull(ARRothenergy(1) / ha), ConvertWRTNull(ARRothenergy(1) / nfte_scen))
                    econ_attrib("Energy produced by farm(GJ).default", ARRenergy(0), ConvertWRTNull(ARRenergy(0) / ha), ConvertWRTNull(ARRenergy(0) / nfte))
                    econ_attrib("Energy produced by farm(GJ)." & g_sceneName, ARRenergy(1), ConvertWRTNull(ARRenergy(1) / ha), ConvertWRTNull(ARRenergy(1) / nfte_scen))
                    econ_attrib("Protein(t).default", ARRprot(0), ConvertWRTNull(ARRprot(0) / ha), ConvertWRTNull(ARRprot(0) / nfte))
                    econ_attrib("Protein(t)." & g_sceneName, ARRprot(1), ConvertWRTNull(ARRprot(1) / ha), ConvertWRTNull(ARRprot(1) / nfte_scen))
                    econ_attrib("Direct GHG(co2 equiv t).default", ARRdghg(0), ConvertWRTNull(ARRdghg(0) / ha), ConvertWRTNull(ARRdghg(0) / nfte))
                    econ_attrib("Direct GHG(co2 equiv t)." & g_sceneName, ARRdghg(1), ConvertWRTNull(ARRdghg(1) / ha), ConvertWRTNull(ARRdghg(1) / nfte_scen))
                    econ_attrib("Total GHG(co2 equiv t).default", ARRtghg(0), ConvertWRTNull(ARRtghg(0) / ha), ConvertWRTNull(ARRtghg(0) / nfte))
                    econ_attrib("Total GHG(co2 equiv t)." & g_sceneName, ARRtghg(1), ConvertWRTNull(ARRtghg(1) / ha), ConvertWRTNull(ARRtghg(1) / nfte_scen))
                    econ_attrib("Transport.default", ConvertCurr(ARRtrans(0)), ConvertCurr(ARRtrans(0) / ha), ConvertCurr(ARRtrans(0) / nfte))
                    econ_attrib("Transport." & g_sceneName, ConvertCurr(ARRtrans(1)), ConvertCurr(ARRtrans(1) / ha), ConvertCurr(ARRtrans(1) / nfte_scen))
                    econ_attrib("Local govt revenue.default", ConvertCurr(ARRlocgov(0)), ConvertCurr(ARRlocgov(0) / ha), ConvertCurr(ARRlocgov(0) / nfte))
                    econ_attrib("Local govt revenue." & g_sceneName, ConvertCurr(ARRlocgov(1)), ConvertCurr(ARRlocgov(1) / ha), ConvertCurr(ARRlocgov(1) / nfte_scen))


                End If
                End If
                ReleaseCursor(scencursor)


                listView1.EndUpdate()

                ' Same row colouring as the nutrient listing: even rows white, odd rows light
                ' blue.
                For i = 0 To listView1.Items.Count - 1
                    If i Mod 2 = 0 Then
                        listView1.Items.Item(i).BackColor = Color.White
                    Else
                        listView1.Items.Item(i).BackColor = Color.LightBlue
                    End If

                Next

                listView1.Refresh()

            End If
            ' Placed after the scenario branch, so the default cursor is handled even when the
            ' scenario table is missing.
            ReleaseCursor(dCursor)
        End If

    End Sub

    ''' <summary>
    ''' Estuary mode: reads the estuary name and the nitrate and phosphorus concentrations straight
    ''' from the picked feature, with no table lookup, and lists them in two columns. The name is
    ''' also stored in the shared g_estuary.
    ''' </summary>
    Private Sub estuary_info(ByRef pFeature As IFeature)
        m_application = My.ArcMap.Application
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        Dim myMap As IMap
        myMap = pMxDoc.FocusMap

        Dim i As Integer
        Dim nzreach As Double
        Dim nconc As Double
        Dim pconc As Double

        ' EST_NAME, NCONC and PCONC are matched without a table qualifier. A concentration field
        ' missing from the feature stays 0 and shows as "0.000".
        For i = 0 To pFeature.Fields.FieldCount - 1
            If UCase(pFeature.Fields.Field(i).AliasName) <> "SHAPE" Then
                If UCase(pFeature.Fields.Field(i).Name) = "EST_NAME" Then
                    g_estuary = pFeature.Value(i)
                ElseIf UCase(pFeature.Fields.Field(i).Name) = "NCONC" Then
                    nconc = pFeature.Value(i)
                ElseIf UCase(pFeature.Fields.Field(i).Name) = "PCONC" Then
                    pconc = pFeature.Value(i)
                End If


            End If
        Next

        listView1.Columns.Clear()
        listView1.Items.Clear()
        listView1.BeginUpdate()

        listView1.Columns.Add("Attribute", 120, HorizontalAlignment.Left)
        listView1.Columns.Add("Value", 80, HorizontalAlignment.Left)
        altrow = False
        estuary_attrib("Estuary Name:", g_estuary)
        estuary_attrib("Nitrate conc. (mg/m3)", ConvertWRTNull(nconc))
        estuary_attrib("Total P conc. (mg/m3)", ConvertWRTNull(pconc))

        listView1.EndUpdate()

        ' Colours are reversed from the other listings: row 0 light blue, row 1 white.
        For i = 0 To listView1.Items.Count - 1
            If (i Mod 2) = 0 Then
                listView1.Items.Item(i).BackColor = Color.LightBlue
            Else
                listView1.Items.Item(i).BackColor = Color.White
            End If

        Next

        listView1.Refresh()


    End Sub

    ''' <summary>
    ''' Adds one economics row: indicator label, total, per-hectare and per-FTE text, in the four
    ''' columns set up by economics. Rows are added uncoloured, and the caller colours them
    ''' afterwards.
    ''' </summary>
    Private Sub econ_attrib(ByVal indicator As String, ByVal tot As String, ByVal pha As String, ByVal pfte As String)

        Dim arr(4) As String
        Dim itemX As ListViewItem
        Dim col1 As Color = Color.White
        Dim col2 As Color = Color.LightSteelBlue

        arr(0) = indicator
        arr(1) = tot
        arr(2) = pha
        arr(3) = pfte
        itemX = New ListViewItem(arr)
        listView1.Items.Add(itemX)


    End Sub
    ''' <summary>
    ''' Adds one two-column row for the estuary listing. Colouring is left to estuary_info once
    ''' every row is in place.
    ''' </summary>
    Private Sub estuary_attrib(ByVal attribute As String, ByVal val As String)

        Dim arr(2) As String
        Dim itemX As ListViewItem
        Dim col1 As Color = Color.White
        Dim col2 As Color = Color.LightSteelBlue

        arr(0) = attribute
        arr(1) = val

        itemX = New ListViewItem(arr)
        listView1.Items.Add(itemX)


    End Sub

    ''' <summary>
    ''' Same two-column row builder as estuary_attrib, used by the nutrient listing in Loadform.
    ''' </summary>
    Private Sub nutrient_attrib(ByVal attribute As String, ByVal val As String)

        Dim arr(2) As String
        Dim itemX As ListViewItem
        Dim col1 As Color = Color.White
        Dim col2 As Color = Color.LightSteelBlue

        arr(0) = attribute
        arr(1) = val

        itemX = New ListViewItem(arr)
        listView1.Items.Add(itemX)


    End Sub


    ''' <summary>
    ''' Switches to economics mode. The change applies from the next Loadform call and does not
    ''' redraw the current listing. Orange marks the active mode's button.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        econ = True
        estuary = False
        g_estinfo = False
        Button2.BackColor = Color.Orange
        Button1.BackColor = System.Drawing.SystemColors.Control
        Button3.BackColor = System.Drawing.SystemColors.Control

    End Sub

    ''' <summary>
    ''' Switches back to nutrient mode by clearing both flags and g_estinfo.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        econ = False
        estuary = False
        g_estinfo = False
        Button1.BackColor = Color.Orange
        Button2.BackColor = System.Drawing.SystemColors.Control
        Button3.BackColor = System.Drawing.SystemColors.Control

    End Sub

    Private Sub listView1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Switches to estuary mode. g_estinfo is set True only here, and the other mode handlers and
    ''' the load handler clear it.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        econ = False
        estuary = True
        g_estinfo = True
        Button3.BackColor = Color.Orange
        Button1.BackColor = System.Drawing.SystemColors.Control
        Button2.BackColor = System.Drawing.SystemColors.Control
    End Sub
End Class
