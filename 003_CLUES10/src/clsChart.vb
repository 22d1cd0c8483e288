' Draws a side-by-side bar chart on the ArcMap "catchment" layer that compares a "default" model
' table against the scenario table named by g_sceneName. Make_Chart hides the "streams" layer and
' joins both tables to the catchment features on NZREACH. It then picks one output field pair from
' g_ChartType and scans both tables for a shared maximum. Last, it builds a two-bar ChartRenderer
' whose bar colours depend on the chart type. RenderBarCharts is a separate, general routine that
' charts any list of fields with colours from a ramp, and GetRGBColor is the colour helper both
' use. The globals g_sceneName and g_ChartType are read here, and g_CurMap is written as the
' display title of the chosen chart.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Drawing
Public Class clsChart
    ''' <summary>
    ''' Assigned only inside Make_Chart; RenderBarCharts never reads it.
    ''' </summary>
    Private m_application As IApplication
    Private m_frm As CluesMenu

    Public Sub New(ByRef p_form As System.Windows.Forms.Form)
        MyBase.New()
        ' With Option Strict Off, assigning the general Form to this CluesMenu field is a
        ' late-bound conversion that throws at run time if a different form type is passed.
        m_frm = p_form
    End Sub


    ''' <summary>
    ''' Runs the whole chart build in one pass: hide streams, locate catchment, open both tables,
    ''' join them, choose fields, find the maximum, then build and apply the renderer. Every early
    ''' exit shows a message box and leaves any joins already made on the layer.
    ''' </summary>
    Public Sub Make_Chart()
        'Declarations
        Dim pLayer As ILayer = Nothing
        Dim pMxDoc As IMxDocument
        Dim pChartFeatureLayer As IGeoFeatureLayer
        Dim pThisWaterWS As IFeatureWorkspace
        Dim sChartField As String, sChartField2 As String
        Dim iGroup As Integer, iMapLayer As Integer
        Dim pMap As IMap
        Dim pDefLayer As IFeatureLayer
        Dim sTableName As String

        Dim aggricultureLayer As IFeatureLayer
        Dim scnTable As ITable
        Dim resultFeatureClass As IFeatureClass
        Dim pDFRC_Default As IMemoryRelationshipClassFactory
        Dim pRelClassDefault As IRelationshipClass
        Dim pDisplayRC As IDisplayRelationshipClass
        Dim pDefChartRend As IChartRenderer
        Dim pDefRendFields As IRendererFields
        Dim pDefGeoLayer As IGeoFeatureLayer
        Dim sFldAlias As String

        Dim pCursor As ICursor
        Dim pQFilter As IQueryFilter
        Dim pTempRowBuf As IRowBuffer
        Dim strExpr As String
        Dim lenStr As Integer, decLoc As Integer, strSize As Integer
        Dim fldIdx(1) As Integer
        Dim maxValue As Double
        Dim bFirstVal As Boolean
        Dim thisVal As Double
        Dim pBarChartSym As IBarChartSymbol
        Dim pFillSym As IFillSymbol
        Dim pMarkerSym As IMarkerSymbol
        Dim pSymbolArray As ISymbolArray
        Dim pChartSymbol As IChartSymbol
        Dim tmpcount As Integer
        Dim pDataExclusion As IDataExclusion
        Dim tableCount As Double
        Dim totalCount As Double
        Dim val As Double

        ' Any run-time error jumps to L0, which releases the open cursor, if any, and reports
        ' Err.Description.
        On Error GoTo L0
        '
        'Get the application - used here to access the status bar
        m_application = My.ArcMap.Application
        pMxDoc = m_application.Document
        pMap = pMxDoc.FocusMap
        ' Clearing the selection and hiding every legend group of "streams", plus the layer
        ' itself, leaves the catchment chart as the only visible result.
        pMap.ClearSelection()
        pDefLayer = GetFeatureLayer("streams")
        'Reset the Reach legend to invisible
        Dim pGroupLayer As ILegendGroup = New LegendGroup
        Dim pLegendInfo As ILegendInfo = CType(pDefLayer, ILegendInfo)
        Dim iTotLayers As Integer = pLegendInfo.LegendGroupCount
        For iGroup = 0 To iTotLayers - 1
            pGroupLayer = pLegendInfo.LegendGroup(iGroup)
            pGroupLayer.Visible = False
        Next iGroup
        pDefLayer.Visible = False
        '
        'create the chart
        m_application.StatusBar.Message(0) = "Making a chart ..."
        '
        sTableName = "default"
        '
        'get the default geofeaturelayer
        pDefLayer = GetFeatureLayer("catchment")
        ' Scans only the map's top-level layers and takes the first one whose name is exactly
        ' "catchment". If none is found, pLayer stays Nothing and the IDataset cast below raises
        ' an error that lands in L0.
        For iMapLayer = 0 To pMap.LayerCount - 1
            If pMap.Layer(iMapLayer).Name = "catchment" Then
                pLayer = pMap.Layer(iMapLayer)
                Exit For
            End If
        Next
        '
        'get the default model table
        Dim pDs As IDataset = pLayer
        ' The "default" and scenario tables are opened from this same workspace, so both must be
        ' stored alongside the catchment feature class.
        Dim pWS As IWorkspace2 = pDs.Workspace
        pDs = pLayer
        If pWS Is Nothing Then
            MsgBox("cannot find workspace")
            Exit Sub
        End If
        pThisWaterWS = pWS
        'open the default table
        Dim sloadTable As ITable = pThisWaterWS.OpenTable(sTableName)
        If sloadTable Is Nothing Then
            MsgBox("Default does not exist..create one")
            Exit Sub
        End If
        'open the scenario table
        sTableName = g_sceneName

        ''7/7/2017
        'instead of opening file table use table in Sedimax.In GDB use the table of name = scenario name
        scnTable = pThisWaterWS.OpenTable(sTableName)
        If scnTable Is Nothing Then
            MsgBox("Scenario does not exist..create one")
            Exit Sub
        End If
        m_application.StatusBar.Message(0) = "Making a chart, joining tables ..."
        '
        'Join the default table to the catchment layer
        ' as a one to one relationship
        iMapLayer = GetLayerByNumber(pMap, "catchment")
        aggricultureLayer = pMap.Layer(iMapLayer)
        resultFeatureClass = aggricultureLayer.FeatureClass
        'make the mem relationship factory and create the new relationship
        pDFRC_Default = New MemoryRelationshipClassFactory
        ' The first relationship joins the default table to the raw catchment feature class on
        ' NZREACH, one-to-one. The left outer join keeps catchments that have no matching row.
        pRelClassDefault = pDFRC_Default.Open("cat_join", sloadTable, "NZREACH", resultFeatureClass, _
                         "NZREACH", "forward", "backward", _
                         esriRelCardinality.esriRelCardinalityOneToOne)
        pDisplayRC = aggricultureLayer
        ' Passing Nothing first removes any join left by an earlier run, so repeated calls do not
        ' stack joins on top of old ones.
        pDisplayRC.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        pDisplayRC.DisplayRelationshipClass(pRelClassDefault, esriJoinType.esriLeftOuterJoin) '


        'join the scenario table to the catchment layer
        pChartFeatureLayer = pDefLayer
        ' This check runs after the default join is already applied, so exiting here leaves that
        ' join on the layer.
        If g_sceneName = "default" Then
            MsgBox("Choose a scenario other than default to chart")
            Exit Sub
        End If
        'Join based on catchment.NZREACH
        pRelClassDefault = pDFRC_Default.Open("cat_join", scnTable, "NZREACH", _
                                              pChartFeatureLayer.DisplayFeatureClass, _
                                              "catchment.NZREACH", "forward", "backward", _
                                              esriRelCardinality.esriRelCardinalityOneToOne)
        pDisplayRC.DisplayRelationshipClass(pRelClassDefault, esriJoinType.esriLeftOuterJoin) '
        'set the chart field in the default and scenario table
        sChartField = "default.NLOAD"
        sChartField2 = g_sceneName & ".NLOAD"

        g_CurMap = "N load"

        If g_ChartType = "P load" Then
            sChartField = "default.PLOAD"
            sChartField2 = g_sceneName & ".PLOAD"
            g_CurMap = "P load"
        ElseIf g_ChartType = "N concentration" Then
            sChartField = "default.NCONC"
            sChartField2 = g_sceneName & ".NCONC"
            g_CurMap = "N concentration"
        ElseIf g_ChartType = "P concentration" Then
            sChartField = "default.PCONC"
            sChartField2 = g_sceneName & ".PCONC"
            g_CurMap = "P concentration"
        ElseIf g_ChartType = "Sediment load" Then
            sChartField = "default.SED"
            sChartField2 = g_sceneName & ".SED"
            g_CurMap = "Sediment load"
        ElseIf g_ChartType = "generated N yield" Then
            sChartField = "default.NCYIELD"
            sChartField2 = g_sceneName & ".NCYIELD"
            g_CurMap = "generated N yield"
        ElseIf g_ChartType = "generated P yield" Then
            sChartField = "default.PCYIELD"
            sChartField2 = g_sceneName & ".PCYIELD"
            g_CurMap = "generated P yield"
        ElseIf g_ChartType = "generated Sed. yield" Then
            sChartField = "default.SEDYIELD"
            sChartField2 = g_sceneName & ".SEDYIELD"
            g_CurMap = "generated sediment yield"
        ElseIf g_ChartType = "Ecoli load" Then
            sChartField = "default.ECOLI"
            sChartField2 = g_sceneName & ".ECOLI"
            g_CurMap = "Ecoli load"
        ElseIf g_ChartType = "generated Ecoli yield" Then
            sChartField = "default.ECOLIYLD"
            sChartField2 = g_sceneName & ".ECOLIYLD"
            g_CurMap = "generated Ecoli yield"
        ElseIf g_ChartType = "GDP" Then
            sChartField = "default.GDP"
            sChartField2 = g_sceneName & ".GDP"
            g_CurMap = "Gross domestic product(GDP)"
        ElseIf g_ChartType = "FTE" Then
            sChartField = "default.FTE"
            sChartField2 = g_sceneName & ".FTE"
            g_CurMap = "Full time equivalent(FTE)"
        ElseIf g_ChartType = "CFS" Then
            sChartField = "default.CFS"
            sChartField2 = g_sceneName & ".CFS"
            g_CurMap = "Cash flow surplus(CFS)"
        End If
        '
        'Redner the catchment layer
        'retrieve the appropriate renderer based on the chart design
        pDefChartRend = New ChartRenderer
        pDefGeoLayer = pMap.Layer(iMapLayer)
        pDefRendFields = pDefChartRend
        pDefRendFields.AddField(sChartField, vbNullString)
        sFldAlias = ""
        ' Reuses iMapLayer as a field index, which is safe only because the layer was already
        ' captured in pDefGeoLayer. The match is case-insensitive, and if no field matches, the
        ' alias stays empty.
        For iMapLayer = 0 To pDefGeoLayer.DisplayFeatureClass.Fields.FieldCount - 1
            If UCase(pDefGeoLayer.DisplayFeatureClass.Fields.Field(iMapLayer).Name) = UCase(sChartField) Then
                sFldAlias = pDefGeoLayer.DisplayFeatureClass.Fields.Field(iMapLayer).AliasName
            End If
        Next iMapLayer
        pDefRendFields.FieldAlias(0) = sFldAlias
        'Add the scenario field
        pDefRendFields.AddField(sChartField2, vbNullString)
        '
        For iMapLayer = 0 To pDefGeoLayer.DisplayFeatureClass.Fields.FieldCount - 1
            ' If no field matches here, sFldAlias still holds the default field's alias from the
            ' loop above, and that alias is reused for field 1.
            If UCase(pDefGeoLayer.DisplayFeatureClass.Fields.Field(iMapLayer).Name) = UCase(sChartField2) Then
                sFldAlias = pDefGeoLayer.DisplayFeatureClass.Fields.Field(iMapLayer).AliasName
            End If
        Next iMapLayer
        pDefRendFields.FieldAlias(1) = sFldAlias

        ''Calculate the max in the scenario table
        ''Make the cursor
        pQFilter = New QueryFilter
        ' Strips the table prefix because scnTable is queried directly, not through the join.
        ' Example: "scen1.NLOAD" has length 11 and the dot at position 6, so Right takes 11 - 6 =
        ' 5 characters and gives "NLOAD".
        lenStr = Len(sChartField2)
        decLoc = InStr(sChartField2, ".")
        strSize = lenStr - decLoc
        strExpr = Right(sChartField2, strSize)
        pQFilter.AddField(strExpr)
        ' Only non-negative values count toward the maximum, in keeping with the renderer's
        ' exclusion of negative scenario values.
        pQFilter.WhereClause = strExpr & " >= 0"
        pCursor = scnTable.Search(pQFilter, True)
        ' The row count is used only to scale progress. If it is 0, the loop below never runs, so
        ' no division by zero occurs.
        tableCount = scnTable.RowCount(pQFilter)
        '
        fldIdx(1) = scnTable.FindField(strExpr)
        bFirstVal = True
        maxValue = 0
        'create the stepped progressor
        Dim pStepPro As IStepProgressor
        pStepPro = m_application.StatusBar.ProgressBar
        pStepPro.Message = "Calculating range..."
        pStepPro.MaxRange = 100
        pStepPro.MinRange = 0
        pStepPro.Position = 0
        pStepPro.Show()
        '
        pTempRowBuf = pCursor.NextRow
        ' The first row seeds maxValue through bFirstVal, and later rows replace it only when
        ' larger. Progress for this pass is scaled to 0–50. Example: with 200 rows, after 40 rows
        ' val = Int(40/200*50) = 10, and since 10 Mod 5 = 0 the bar moves.
        While Not (pTempRowBuf Is Nothing)
            thisVal = pTempRowBuf.Value(fldIdx(1))
            If bFirstVal = True Then
                maxValue = thisVal
                bFirstVal = False
            Else
                If thisVal > maxValue Then maxValue = thisVal
            End If
            'iteration
            pTempRowBuf = pCursor.NextRow
            tmpcount += 1
            val = Int(tmpcount / tableCount * 50)
            If (val Mod 5 = 0) Then
                m_application.StatusBar.ProgressBar.Position = val
            End If

        End While

        'repeat for the default table
        '
        pQFilter = New QueryFilter
        ' Same prefix stripping for the default field, for example "default.PLOAD" gives "PLOAD".
        lenStr = Len(sChartField)
        decLoc = InStr(sChartField, ".")
        strSize = lenStr - decLoc
        strExpr = Right(sChartField, strSize)
        pQFilter.AddField(strExpr)
        pQFilter.WhereClause = strExpr & " >= 0"
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        pCursor = Nothing
        pCursor = sloadTable.Search(pQFilter, True)
        totalCount = sloadTable.RowCount(pQFilter)
        fldIdx(1) = sloadTable.FindField(strExpr)
        tmpcount = 0
        '
        pStepPro = m_application.StatusBar.ProgressBar
        pStepPro.Message = "Calculating range..."
        pStepPro.MaxRange = 100
        pStepPro.MinRange = 0
        pStepPro.Position = 0
        pStepPro.Show()
        '
        pTempRowBuf = pCursor.NextRow
        ' maxValue carries over from the scenario pass, so the result is the maximum across both
        ' tables. This pass scales progress to 0–100.
        While Not (pTempRowBuf Is Nothing)
            thisVal = pTempRowBuf.Value(fldIdx(1))
            If thisVal > maxValue Then maxValue = thisVal
            'iteration
            pTempRowBuf = pCursor.NextRow
            ' tmpcount was reset before this pass, so it counts from zero.
            tmpcount += 1
            val = Int(tmpcount / totalCount * 100)
            If (val Mod 5 = 0) Then
                m_application.StatusBar.ProgressBar.Position = val
            End If
        End While
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        pCursor = Nothing
        m_application.StatusBar.ProgressBar.Hide()
        ' maxValue stays 0 when neither table has a positive value in the field, and the chart is
        ' skipped rather than built with a zero scale.
        If maxValue <= 0 Then
            MsgBox("Failed to calculate the maximum value or max value is 0.")
            Exit Sub
        End If

        'make a bar symbol
        pBarChartSym = New BarChartSymbol
        pChartSymbol = pBarChartSym
        pBarChartSym.Width = 7
        pMarkerSym = pBarChartSym
        pChartSymbol.MaxValue = maxValue
        pMarkerSym.Size = 34
        pSymbolArray = pBarChartSym
        'Loads
        pFillSym = New SimpleFillSymbol
        If g_ChartType = "N load" Then
            pFillSym.Color = GetRGBColor(255, 255, 115)
        ElseIf g_ChartType = "P load" Then
            pFillSym.Color = GetRGBColor(232, 219, 245)
        ElseIf g_ChartType = "N concentration" Then
            pFillSym.Color = GetRGBColor(255, 64, 64)
        ElseIf g_ChartType = "P concentration" Then
            pFillSym.Color = GetRGBColor(255, 64, 255)
        ElseIf g_ChartType = "Sediment load" Then
            pFillSym.Color = GetRGBColor(255, 153, 102)
        ElseIf g_ChartType = "generated N yield" Then
            pFillSym.Color = GetRGBColor(255, 219, 41)
        ElseIf g_ChartType = "generated P yield" Then
            pFillSym.Color = GetRGBColor(232, 235, 190)
        ElseIf g_ChartType = "generated Sed. yield" Then
            pFillSym.Color = GetRGBColor(255, 255, 51)
        ElseIf g_ChartType = "Ecoli load" Then
            pFillSym.Color = GetRGBColor(232, 235, 190)
        ElseIf g_ChartType = "generated Ecoli yield" Then
            pFillSym.Color = GetRGBColor(232, 235, 190)
        ElseIf g_ChartType = "GDP" Then
            pFillSym.Color = GetRGBColor(255, 255, 0)
        ElseIf g_ChartType = "FTE" Then
            pFillSym.Color = GetRGBColor(255, 235, 190)
        ElseIf g_ChartType = "CFS" Then
            pFillSym.Color = GetRGBColor(255, 255, 41)
        End If

        '
        pSymbolArray.AddSymbol(pFillSym)
        'Concentrations
        pFillSym = New SimpleFillSymbol
        If g_ChartType = "N load" Then
            pFillSym.Color = GetRGBColor(232, 36, 2)
        ElseIf g_ChartType = "P load" Then
            pFillSym.Color = GetRGBColor(158, 41, 255)
        ElseIf g_ChartType = "N concentration" Then
            pFillSym.Color = GetRGBColor(250, 243, 198)
        ElseIf g_ChartType = "P concentration" Then
            pFillSym.Color = GetRGBColor(195, 253, 250)
        ElseIf g_ChartType = "Sediment load" Then
            pFillSym.Color = GetRGBColor(204, 0, 0)
        ElseIf g_ChartType = "generated N yield" Then
            pFillSym.Color = GetRGBColor(22, 212, 255)
        ElseIf g_ChartType = "generated P yield" Then
            pFillSym.Color = GetRGBColor(223, 12, 2)
        ElseIf g_ChartType = "generated Sed. yield" Then
            pFillSym.Color = GetRGBColor(255, 204, 153)
        ElseIf g_ChartType = "Ecoli load" Then
            pFillSym.Color = GetRGBColor(150, 12, 90)
        ElseIf g_ChartType = "generated Ecoli yield" Then
            pFillSym.Color = GetRGBColor(150, 12, 90)
        ElseIf g_ChartType = "GDP" Then
            pFillSym.Color = GetRGBColor(223, 115, 255)
        ElseIf g_ChartType = "FTE" Then
            pFillSym.Color = GetRGBColor(0, 197, 255)
        ElseIf g_ChartType = "CFS" Then
            pFillSym.Color = GetRGBColor(115, 255, 223)
        End If

        pSymbolArray.AddSymbol(pFillSym)
        pDefChartRend.ChartSymbol = pBarChartSym
        pDefChartRend.Label = "Loads"

        'make base symbol
        pFillSym = New SimpleFillSymbol
        ' The base symbol fills the catchment polygons under the bars.
        pFillSym.Color = GetRGBColor(186, 212, 99)
        pDefChartRend.BaseSymbol = pFillSym
        pDataExclusion = pDefChartRend
        Dim sExclusionClause As String
        sExclusionClause = ""
        ' Uses the qualified joined field name, so catchments whose scenario value is negative are
        ' drawn without a chart.
        sExclusionClause = sChartField2 & " < 0 "
        pDataExclusion.ExclusionClause = sExclusionClause
        '
        pDefChartRend.UseOverposter = False
        ' The legend is built only after the fields, aliases and symbols are all set, so it
        ' reflects both bars.
        pDefChartRend.CreateLegend()
        pChartFeatureLayer.Renderer = pDefChartRend
        pChartFeatureLayer.Visible = True
        '
        '
        'Cleanup
        pMxDoc.ActiveView.Refresh()
        pMxDoc.UpdateContents()
        'recover memory
        GC.Collect()
        Exit Sub
L0:
        ' pCursor is set to Nothing after each normal release, so this only releases a cursor that
        ' was still open when the error occurred.
        If Not pCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        MsgBox("Error-Make_Chart" & vbCrLf & Err.Description, , "CLUES")
    End Sub

    ''' <summary>
    ''' Returns a new RGB colour object on each call. ByRef is harmless for literal arguments,
    ''' because VB passes a temporary copy of each one.
    ''' </summary>
    Private Function GetRGBColor(ByRef pRed As Integer, ByRef pGreen As Integer, ByRef pBlue As Integer) As IRgbColor
        Dim pRGB As IRgbColor = New RgbColorClass
        With pRGB
            .Red = pRed
            .Green = pGreen
            .Blue = pBlue
        End With
        GetRGBColor = pRGB
    End Function


    ''' <summary>
    ''' Applies a bar chart renderer with one bar per name in sFields to pLayer. The caller supplies
    ''' the bar scale maximum and the two end colours of the ramp that tells the bars apart.
    ''' </summary>
    Public Sub RenderBarCharts(ByRef pLayer As ILayer, _
                                ByRef sFields() As String, _
                                ByRef dMaxValue As Double, _
                                ByRef pFromColor As IRgbColor, _
                                ByRef pToColor As IRgbColor)
        ' '
        ' Render as Bar Charts
        '
        Dim pBarChartSym As IBarChartSymbol
        Dim pFillSym As IFillSymbol
        Dim pMarkerSym As IMarkerSymbol
        Dim pSymbolArray As ISymbolArray
        Dim pChartSymbol As IChartSymbol
        Dim pChartRend As IChartRenderer
        Dim pRendFields As IRendererFields
        Dim cntr As Long
        Dim pAlgColorRamp As IAlgorithmicColorRamp
        Dim pColorsOK As Boolean
        Dim pDataExclusion As IDataExclusion
        Dim sExclusionClause As String
        Dim pGeoLayer As IGeoFeatureLayer
        Dim p3DChartSym As I3DChartSymbol
        '
        pBarChartSym = New BarChartSymbol
        pBarChartSym.Width = 4
        p3DChartSym = pBarChartSym
        ' Flat bars are drawn, with 3D display turned off, at a narrower width than Make_Chart
        ' uses.
        p3DChartSym.Display3D = False
        pChartSymbol = pBarChartSym
        pChartSymbol.MaxValue = dMaxValue
        pMarkerSym = pBarChartSym
        pMarkerSym.Size = 30
        pSymbolArray = pBarChartSym

        pChartRend = New ChartRenderer
        pRendFields = pChartRend

        'Make an algorythmic color ramp
        'to differentiate fields.
        pAlgColorRamp = New AlgorithmicColorRamp
        ' One ramp colour per field. Example: sFields(0 To 2) gives UBound 2, so the size is 3 and
        ' the colours are indexed 0–2.
        pAlgColorRamp.Size = UBound(sFields) + 1
        '
        'This is based on parameters passed to the function. 
        pAlgColorRamp.FromColor = pFromColor
        pAlgColorRamp.ToColor = pToColor

        ' CreateRamp fills the ramp's colours and reports success through the ByRef flag.
        pAlgColorRamp.CreateRamp(pColorsOK)

        '' Charts are additive, so exclude fields
        '' containing zeroes that may exist in the table, to avoid
        '' empty bar charts being drawn in the features.
        pDataExclusion = pChartRend
        sExclusionClause = ""
        ' Terms are joined with AND, so a feature is excluded only when every field is zero.
        ' Example with fields A and B: "A" = 0 AND "B" = 0, with each field name quoted.
        For cntr = 0 To UBound(sFields)
            If cntr > 0 Then
                sExclusionClause = sExclusionClause & "AND "
            End If
            sExclusionClause = sExclusionClause & Chr(34) & sFields(CInt(cntr)) & Chr(34) & " = 0 "
        Next cntr
        pDataExclusion.ExclusionClause = sExclusionClause
        ' Add the chart fields to the symbol and renderer
        '
        For cntr = 0 To UBound(sFields)
            pFillSym = New SimpleFillSymbol
            pFillSym.Color = pAlgColorRamp.Color(CInt(cntr))
            pSymbolArray.AddSymbol(pFillSym)
            pRendFields.AddField(sFields(CInt(cntr)), vbNullString)
        Next cntr
        pChartRend.ChartSymbol = pBarChartSym

        '
        'make base symbol
        pFillSym = New SimpleFillSymbol
        ' A red base fill is drawn under the bars.
        pFillSym.Color = GetRGBColor(255, 0, 0)
        pChartRend.BaseSymbol = pFillSym
        '
        pChartRend.UseOverposter = False
        pChartRend.CreateLegend()
        ' pLayer must be a feature layer that implements IGeoFeatureLayer. With no error handler
        ' here, a failed cast is raised to the caller.
        pGeoLayer = pLayer ' '
        pGeoLayer.Renderer = pChartRend
    End Sub

End Class
