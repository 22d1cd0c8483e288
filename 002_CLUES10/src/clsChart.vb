' Draws side-by-side bar charts on the catchment layer that compare one chosen measure between the
' default table and the currently selected scenario table. Make_Chart hides the streams layer and
' its legend, joins both tables to the catchment features by NZREACH, and scans both tables for
' the largest non-negative value so that both bars share one scale. It then builds a two-bar chart
' renderer colored by chart type. It reads the globals g_sceneName and g_ChartType and writes
' g_CurMap for use elsewhere. RenderBarCharts is a separate routine that charts any list of
' fields, with colors taken from a ramp.
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

Public Class clsChart

    ''' <summary>
    ''' Set at the start of Make_Chart from the running ArcMap application, and used there for the
    ''' document, status bar and progress bar.
    ''' </summary>
    Dim m_application As IApplication
    Dim m_frm As CluesMenu

    ''' <summary>
    ''' Keeps the passed form as a CluesMenu; if a form of another type is passed, the implicit
    ''' conversion fails at run time.
    ''' </summary>
    Public Sub New(ByRef p_form As Form)

        m_frm = p_form

    End Sub
    ''' <summary>
    ''' Needs layers named "streams" and "catchment", tables named "default" and g_sceneName in the
    ''' catchment layer's workspace, and a scenario other than "default". Any run-time error jumps
    ''' to the err label.
    ''' </summary>
    Public Sub Make_Chart()
        Dim pDocument As IMxDocument
        Dim pMap As IMap
        Dim pLayer As ILayer
        Dim pGeoFeatLayer As IGeoFeatureLayer
        Dim j As Integer
        Dim sField As String
        Dim sLayerName As String

        On Error GoTo err

        m_application = My.ArcMap.Application

        '-------------------------------------------------------------------------------------------------
        'set the current map and unselect all featurs
        pDocument = m_application.Document
        pMap = pDocument.FocusMap
        ' Clearing the selection means no selected catchments are highlighted over the new chart
        ' display.
        pMap.ClearSelection()

        '----------------------------------------------------------------------------------------------------

        'turn off the legend and the stream layer
        sLayerName = "streams"
        Dim pFeatLayer As IFeatureLayer = GetFeatureLayer(sLayerName)
        Dim pLegendGroup As ILegendGroup = New ESRI.ArcGIS.Carto.LegendGroup
        Dim pLegendInfo As ILegendInfo = pFeatLayer

        Dim n As Integer  'number of legend groups on the map
        Dim lLayerNum As Integer

        ' Every legend group of the streams layer is hidden as well as the layer itself, so stream
        ' symbols drop out of both the map and the table of contents.
        For n = 0 To pLegendInfo.LegendGroupCount - 1
            pLegendInfo.LegendGroup(n).Visible = False
        Next n
        pFeatLayer.Visible = False

        ' progress bar
        m_application.StatusBar.Message(0) = "Making a chart ..."
        '-----------------------------------------------------------------------------------------------------
        'reset the renderer based on values in chart field
        sLayerName = "catchment"
        ' pFeatLayer now points at the catchment layer; it is later used as pGeoFeatLayer, which
        ' receives the renderer.
        pFeatLayer = GetFeatureLayer(sLayerName)

        Dim pWorkspace As IWorkspace2
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pDefaultTable As ITable
        Dim pScenarioTable As ITable
        Dim sScenario As String
        Dim pDataset As IDataset
        Dim pFeatureClass As IFeatureClass

        sScenario = "default"

        ' The first layer whose name is exactly "catchment" is used, and both tables are opened
        ' from its workspace, so they must live beside the catchment data.
        For n = 0 To pMap.LayerCount - 1
            If pMap.Layer(n).Name = sLayerName Then
                pLayer = pMap.Layer(n)
                Exit For
            End If
        Next

        pWorkspace = CType(CType(pLayer, IDataset).Workspace, IWorkspace2)
        pDataset = pLayer
        If pWorkspace Is Nothing Then
            MsgBox("cannot find workspace")
            Exit Sub
        End If

        pFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)
        pDefaultTable = pFeatureWorkspace.OpenTable(sScenario)

        If pDefaultTable Is Nothing Then
            MsgBox("Default does not exist..create one")
            Exit Sub
        End If
        ' After the default table is confirmed, the same variable switches to the global scenario
        ' name for the second table.
        sScenario = g_sceneName

        pScenarioTable = pFeatureWorkspace.OpenTable(sScenario)

        If pScenarioTable Is Nothing Then
            MsgBox("Scenario does not exist..create one")
            Exit Sub
        End If

        'join the scenario table and DEFAULT table to the catchments for retrieving loading values
        m_application.StatusBar.Message(0) = "Making a chart, joining tables ..."
        '-----------------------------------------------------------------------------------------------
        sLayerName = "catchment"
        ' This lookup returns an index into the map's layers; the same index is used again later
        ' to read field aliases from the joined layer.
        lLayerNum = GetLayerByNumber(pMap, sLayerName)
        Dim pCatchLayer As IFeatureLayer = pMap.Layer(lLayerNum)
        pFeatureClass = pCatchLayer.FeatureClass

        Dim pRelationshipFactory As IMemoryRelationshipClassFactory
        Dim pRelationshipClass As IRelationshipClass
        Dim pDisplayRelClass As IDisplayRelationshipClass
        pRelationshipFactory = New MemoryRelationshipClassFactory
        ' The in-memory relationship is one-to-one on NZREACH in both the default table and the
        ' catchment feature class, so each catchment picks up at most one default row.
        pRelationshipClass = pRelationshipFactory.Open("cat_join", pDefaultTable, "NZREACH", pFeatureClass, "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

        pDisplayRelClass = pCatchLayer ''From the Focus Map, you specify the layer
        'you want to join the attribute table

        'First remove existing relationship, if any:
        pDisplayRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)

        'create new join with default table to the catchments
        pDisplayRelClass.DisplayRelationshipClass(pRelationshipClass, esriJoinType.esriLeftOuterJoin)
        pGeoFeatLayer = pFeatLayer

        'Apply join of selected scenario table to catchment
        If g_sceneName = "default" Then
            ' The default join is already on the layer at this point, so it stays in place when
            ' the sub exits here.
            MsgBox("Choose a scenario other than default to chart")
            Exit Sub
        End If

        ' The scenario table is joined onto the display feature class, which already carries the
        ' default join. Joined field names are qualified by table, so the catchment key is
        ' addressed as "catchment.NZREACH". Each catchment then carries both default.X and
        ' <scenario>.X fields.
        pRelationshipClass = pRelationshipFactory.Open("cat_join", pScenarioTable, "NZREACH", pGeoFeatLayer.DisplayFeatureClass, "catchment.NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)
        pDisplayRelClass.DisplayRelationshipClass(pRelationshipClass, esriJoinType.esriLeftOuterJoin)

        Dim concatStr As String
        Dim secondField As String
        ' indicate the default tablename for the key field. THis is necessary, because the field in the default table may have a unique name
        concatStr = "default.NLOAD"
        secondField = g_sceneName & ".NLOAD"
        ' These defaults cover "N load" and any other chart type without a case in the Select
        ' below.
        g_CurMap = "N load"

        'set the fields needed for renderer
        Select Case g_ChartType
            Case "P load"
                concatStr = "default.PLOAD"
                secondField = g_sceneName & ".PLOAD"
                g_CurMap = "P load"
            Case "N concentration"
                concatStr = "default.NCONC"
                secondField = g_sceneName & ".NCONC"
                g_CurMap = "N concentration"
            Case "P concentration"
                concatStr = "default.PCONC"
                secondField = g_sceneName & ".PCONC"
                g_CurMap = "P concentration"
            Case "Sediment load"
                concatStr = "default.SED"
                secondField = g_sceneName & ".SED"
                g_CurMap = "Sediment load"
            Case "generated N yield"
                concatStr = "default.NCYIELD"
                secondField = g_sceneName & ".NCYIELD"
                g_CurMap = "generated N yield"
            Case "generated P yield"
                concatStr = "default.PCYIELD"
                secondField = g_sceneName & ".PCYIELD"
                g_CurMap = "generated P yield"
            Case "generated Sed. yield"
                concatStr = "default.SEDYIELD"
                secondField = g_sceneName & ".SEDYIELD"
                ' The g_CurMap text here is spelled out in full and does not match the chart type
                ' string.
                g_CurMap = "generated sediment yield"
            Case "Ecoli load"
                concatStr = "default.ECOLI"
                secondField = g_sceneName & ".ECOLI"
                g_CurMap = "Ecoli load"
            Case "generated Ecoli yield"
                concatStr = "default.ECOLIYLD"
                secondField = g_sceneName & ".ECOLIYLD"
                g_CurMap = "generated Ecoli yield"
            Case "GDP"
                concatStr = "default.GDP"
                secondField = g_sceneName & ".GDP"
                g_CurMap = "Gross domestic product(GDP)"
            Case "FTE"
                concatStr = "default.FTE"
                secondField = g_sceneName & ".FTE"
                g_CurMap = "Full time equivalent(FTE)"
            Case "CFS"
                concatStr = "default.CFS"
                secondField = g_sceneName & ".CFS"
                g_CurMap = "Cash flow surplus(CFS)"
        End Select

        Dim pChartRenderer As IChartRenderer
        pChartRenderer = New ChartRenderer
        Dim pCatchGeoLayer As IGeoFeatureLayer
        pCatchGeoLayer = pMap.Layer(lLayerNum)
        Dim pRenderFields As IRendererFields
        pRenderFields = pChartRenderer
        ' Field 0 is the default value and field 1 is the scenario value; the two fill symbols
        ' added later follow the same order.
        pRenderFields.AddField(concatStr, vbNullString)
        'set field alias
        Dim sFldAlias As String = ""
        For j = 0 To pCatchGeoLayer.DisplayFeatureClass.Fields.FieldCount - 1
            ' The comparison ignores case, so the qualified name matches whatever case the joined
            ' field names carry.
            If UCase(pCatchGeoLayer.DisplayFeatureClass.Fields.Field(j).Name) = UCase(concatStr) Then
                sFldAlias = pCatchGeoLayer.DisplayFeatureClass.Fields.Field(j).AliasName
            End If
        Next j
        pRenderFields.FieldAlias(0) = sFldAlias
        pRenderFields.AddField(secondField, vbNullString)

        For j = 0 To pCatchGeoLayer.DisplayFeatureClass.Fields.FieldCount - 1
            If UCase(pCatchGeoLayer.DisplayFeatureClass.Fields.Field(j).Name) = UCase(secondField) Then
                sFldAlias = pCatchGeoLayer.DisplayFeatureClass.Fields.Field(j).AliasName
            End If
        Next j
        pRenderFields.FieldAlias(1) = sFldAlias

        '=============largest value
        Dim pQueryFilter As IQueryFilter
        Dim Cursor As ICursor
        Dim Row As IRowBuffer
        pQueryFilter = New QueryFilter
        Dim CValue As Double
        Dim bFirstValue As Boolean
        Dim Num As Integer
        'secondField for scenario table
        Dim concatLen As Integer
        Dim d As Integer
        concatLen = Len(secondField)
        d = InStr(secondField, ".")
        concatLen = concatLen - d
        ' Strips the table prefix for querying the unjoined table. For example, with scenario
        ' "scen1" and "P load", secondField "scen1.PLOAD" has length 11 and its dot at position 6,
        ' so Right keeps 5 characters, "PLOAD".
        sField = Right(secondField, concatLen)
        pQueryFilter.AddField(sField)
        ' Only rows with a non-negative value are scanned, so negative values never set the
        ' maximum.
        pQueryFilter.WhereClause = sField & " >= 0"
        ' The cursor is recycling, so its row object is reused; each value is read before NextRow
        ' is called.
        Cursor = pScenarioTable.Search(pQueryFilter, True)
        Num = pScenarioTable.RowCount(pQueryFilter)
        Dim iSec(1) As Integer
        iSec(1) = pScenarioTable.FindField(sField)
        bFirstValue = True
        Dim dMaxValue As Double
        dMaxValue = 0

        Dim percent As Double
        Dim countedFeatures As Integer

        With m_application.StatusBar.ProgressBar

            .Message = "Calculating range..."
            .MaxRange = 100
            .MinRange = 0
            .Position = 0
            '! this controls amount chart progress is displayed to let user know progress
            .Show()
        End With

        Row = Cursor.NextRow()
        Do Until Row Is Nothing
            CValue = Row.Value(iSec(1))
            ' The first scanned value seeds the maximum, so the scenario maximum does not depend
            ' on the initial 0.
            If bFirstValue Then
                dMaxValue = CValue
                bFirstValue = False
            Else
                If CValue > dMaxValue Then dMaxValue = CValue
            End If
            Row = Cursor.NextRow()
            countedFeatures += 1

            ' This first pass fills only the lower half of the bar. For example, with Num = 200,
            ' after 100 rows percent = Int(0.5*50) = 25, and 25 Mod 5 = 0, so Position moves to
            ' 25. The bar only moves at multiples of 5.
            percent = Int(((countedFeatures / Num) * 50))
            If percent Mod 5 = 0 Then
                m_application.StatusBar.ProgressBar.Position = CInt(percent)
            End If

        Loop
        ReleaseCursor(Cursor)
        Cursor = Nothing

        pQueryFilter = New QueryFilter
        concatLen = Len(concatStr)
        d = InStr(concatStr, ".")
        concatLen = concatLen - d
        ' Same prefix stripping as above, this time on the default field, e.g. "default.PLOAD"
        ' becomes "PLOAD".
        sField = Right(concatStr, concatLen)
        pQueryFilter.AddField(sField)
        pQueryFilter.WhereClause = sField & " >= 0"

        Cursor = pDefaultTable.Search(pQueryFilter, True)
        Num = pDefaultTable.RowCount(pQueryFilter)
        iSec(1) = pDefaultTable.FindField(sField)
        countedFeatures = 0
        With m_application.StatusBar.ProgressBar

            .Message = "Calculating range..."
            .MaxRange = 100
            .MinRange = 0
            .Position = 0
            '! this controls amount chart progress is displayed to let user know progress
            .Show()
        End With

        Row = Cursor.NextRow()
        Do Until Row Is Nothing
            CValue = Row.Value(iSec(1))
            ' There is no seeding here: dMaxValue already holds the scenario maximum (or 0 if no
            ' scenario rows were found), so the result is the largest value across both tables.
            If CValue > dMaxValue Then dMaxValue = CValue
            Row = Cursor.NextRow()
            countedFeatures += 1
            ' The position was reset to 0 above, and this pass scales over the full 0–100 range.
            percent = Int(((countedFeatures / Num) * 100))
            If percent Mod 5 = 0 Then
                m_application.StatusBar.ProgressBar.Position = CInt(percent)
            End If

        Loop
        ReleaseCursor(Cursor)
        Cursor = Nothing

        m_application.StatusBar.ProgressBar.Hide()

        'calculate data values for charts from join table
        '==================================================================
        If dMaxValue <= 0 Then
            ' A maximum of zero or less, from all-zero values or no non-negative rows, stops
            ' before any renderer is built. The joins stay on the layer.
            MsgBox("Failed to calculate the maximum value or max value is 0.")
            Exit Sub
        End If

        Dim pBarChartS As IBarChartSymbol
        Dim pFillSymbol As IFillSymbol
        Dim pChartSymArray As ISymbolArray
        Dim pChartSym As IChartSymbol
        Dim pMarkerSymbol As IMarkerSymbol

        pBarChartS = New BarChartSymbol
        pChartSym = pBarChartS
        pBarChartS.Width = 7
        pMarkerSymbol = pBarChartS
        ' Both bars are scaled against this shared maximum, so default and scenario heights are
        ' directly comparable.
        pChartSym.MaxValue = dMaxValue
        pMarkerSymbol.Size = 34

        pChartSymArray = pBarChartS
        pFillSymbol = New SimpleFillSymbol
        ' This first fill symbol colors the default bar (field 0). A chart type without a case
        ' keeps the new symbol's own color.
        Select Case g_ChartType
            Case "N load"
                pFillSymbol.Color = GetRGBColor(255, 255, 115)
            Case "P load"
                pFillSymbol.Color = GetRGBColor(232, 219, 245)
            Case "N concentration"
                pFillSymbol.Color = GetRGBColor(255, 64, 64)
            Case "P concentration"
                pFillSymbol.Color = GetRGBColor(255, 64, 255)
            Case "Sediment load"
                pFillSymbol.Color = GetRGBColor(255, 153, 102)
            Case "generated N yield"
                pFillSymbol.Color = GetRGBColor(255, 219, 41)
            Case "generated P yield"
                pFillSymbol.Color = GetRGBColor(232, 235, 190)
            Case "generated Sed. yield"
                pFillSymbol.Color = GetRGBColor(255, 255, 51)
            Case "Ecoli load"
                pFillSymbol.Color = GetRGBColor(232, 235, 190)
            Case "generated Ecoli yield"
                pFillSymbol.Color = GetRGBColor(232, 235, 190)
            Case "GDP"
                pFillSymbol.Color = GetRGBColor(255, 255, 0)
            Case "FTE"
                pFillSymbol.Color = GetRGBColor(255, 235, 190)
            Case "CFS"
                pFillSymbol.Color = GetRGBColor(255, 255, 41)
        End Select
        pChartSymArray.AddSymbol(pFillSymbol)

        ' This second fill symbol colors the scenario bar (field 1).
        pFillSymbol = New SimpleFillSymbol
        Select Case g_ChartType
            Case "N load"
                pFillSymbol.Color = GetRGBColor(232, 36, 2)
            Case "P load"
                pFillSymbol.Color = GetRGBColor(158, 41, 255)
            Case "N concentration"
                pFillSymbol.Color = GetRGBColor(250, 243, 198)
            Case "P concentration"
                pFillSymbol.Color = GetRGBColor(195, 253, 250)
            Case "Sediment load"
                pFillSymbol.Color = GetRGBColor(204, 0, 0)
            Case "generated N yield"
                pFillSymbol.Color = GetRGBColor(22, 212, 255)
            Case "generated P yield"
                pFillSymbol.Color = GetRGBColor(223, 12, 2)
            Case "generated Sed. yield"
                pFillSymbol.Color = GetRGBColor(255, 204, 153)
            Case "Ecoli load"
                pFillSymbol.Color = GetRGBColor(150, 12, 90)
            Case "generated Ecoli yield"
                pFillSymbol.Color = GetRGBColor(150, 12, 90)
            Case "GDP"
                pFillSymbol.Color = GetRGBColor(223, 115, 255)
            Case "FTE"
                pFillSymbol.Color = GetRGBColor(0, 197, 255)
            Case "CFS"
                pFillSymbol.Color = GetRGBColor(115, 255, 223)
        End Select
        pChartSymArray.AddSymbol(pFillSymbol)

        pChartRenderer.ChartSymbol = pBarChartS
        pChartRenderer.Label = "Loads"

        pFillSymbol = New SimpleFillSymbol
        pFillSymbol.Color = GetRGBColor(186, 212, 99)
        ' The base symbol fills the catchment polygons that the bar charts are drawn on.
        pChartRenderer.BaseSymbol = pFillSymbol


        Dim pDataEx As IDataExclusion
        pDataEx = pChartRenderer

        Dim sWhere As String
        sWhere = ""
        ' The exclusion uses the qualified scenario field, so catchments with a negative scenario
        ' value are not drawn, which matches the non-negative filter used when scanning.
        sWhere = secondField & " < 0 "
        pDataEx.ExclusionClause = sWhere

        pChartRenderer.UseOverposter = False
        pChartRenderer.CreateLegend()
        ' The renderer goes on the same catchment layer that carries both joins, so the qualified
        ' field names resolve.
        pGeoFeatLayer.Renderer = pChartRenderer
        pGeoFeatLayer.Visible = True

        pDocument.ActiveView.Refresh()
        ' UpdateContents refreshes the table of contents so the legend created by CreateLegend
        ' appears.
        pDocument.UpdateContents()
        'call GC to release some memory
        System.GC.Collect()
        Exit Sub

' Any run-time error lands here: any open cursor is released, then the error text is shown.
err:
        ReleaseCursor(Cursor)
        MsgBox("Error-Make_Chart" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")

    End Sub

    ''' <summary>
    ''' Builds an RgbColor from three 0–255 components; the ByRef arguments are only read.
    ''' </summary>
    Private Function GetRGBColor(ByRef pRed As Integer, ByRef pGreen As Integer, ByRef pBlue As Integer) As IRgbColor
        Dim pColor As IRgbColor
        pColor = New RgbColor
        pColor.Red = pRed
        pColor.Green = pGreen
        pColor.Blue = pBlue
        GetRGBColor = pColor
    End Function

    ''' <summary>
    ''' Charts each field in sFields as one bar on pLayer, scaled against dMaxValue, with colors
    ''' ramped from pFromColor to pToColor. pLayer must support IGeoFeatureLayer.
    ''' </summary>
    Public Sub RenderBarCharts(ByRef pLayer As ILayer, ByRef sFields() As String, _
            ByRef dMaxValue As Double, ByRef pFromColor As IRgbColor, _
            ByRef pToColor As IRgbColor)
        Dim j As Long
        Dim pBarChartS As IBarChartSymbol
        Dim pFillSymbol As IFillSymbol
        Dim pChartSymArray As ISymbolArray
        Dim bOK As Boolean
        Dim pChartSym As IChartSymbol
        Dim u3 As I3DChartSymbol
        Dim pMarkerSymbol As IMarkerSymbol

        pBarChartS = New BarChartSymbol
        pChartSym = pBarChartS
        u3 = pBarChartS
        u3.Display3D = False
        pChartSym.MaxValue = dMaxValue
        pBarChartS.Width = 4
        pMarkerSymbol = pBarChartS
        pMarkerSymbol.Size = 30

        Dim pColorRamp As IAlgorithmicColorRamp
        pColorRamp = New AlgorithmicColorRamp
        ' One ramp color per field, so Color(j) below exists for every index from 0 to
        ' UBound(sFields).
        pColorRamp.Size = UBound(sFields) + 1
        pColorRamp.FromColor = pFromColor
        pColorRamp.ToColor = pToColor
        pColorRamp.CreateRamp(bOK)

        pChartSymArray = pBarChartS
        Dim pChartRenderer As IChartRenderer
        pChartRenderer = New ChartRenderer
        Dim pRenderFields As IRendererFields
        pRenderFields = pChartRenderer

        Dim pDataEx As IDataExclusion
        pDataEx = pChartRenderer

        Dim sWhere As String
        sWhere = ""
        'exclude features where all chart fields are 0
        For j = 0 To UBound(sFields)
            If j > 0 Then
                sWhere = sWhere & "AND "
            End If
            ' Builds an AND chain over quoted field names. For example, fields {"A","B"} give "A"
            ' = 0 AND "B" = 0, so only features where every field is zero are hidden.
            sWhere = sWhere & """" & sFields(j) & """" & " = 0 "
        Next j

        pDataEx.ExclusionClause = sWhere

        ' Symbol j and field j are added together, keeping each bar's color paired with its field.
        For j = 0 To UBound(sFields)
            pFillSymbol = New SimpleFillSymbol
            pFillSymbol.Color = pColorRamp.Color(j)
            pChartSymArray.AddSymbol(pFillSymbol)
            pRenderFields.AddField(sFields(j), vbNullString)
        Next j

        pChartRenderer.ChartSymbol = pBarChartS

        pFillSymbol = New SimpleFillSymbol
        pFillSymbol.Color = GetRGBColor(255, 0, 0)
        pChartRenderer.BaseSymbol = pFillSymbol
        pChartRenderer.UseOverposter = False
        pChartRenderer.CreateLegend()

        ' The renderer is applied through IGeoFeatureLayer, so a layer without that interface
        ' fails this conversion.
        CType(pLayer, IGeoFeatureLayer).Renderer = pChartRenderer
    End Sub

End Class
