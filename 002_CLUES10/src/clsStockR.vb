' Computes per-reach stock rate factors for a traced utility network in ArcMap and writes them to
' the current scenario table in a file geodatabase. GetStock_Info drives the sequence: SetNet
' traces the network from the user's flags and barriers and selects the result, then Upd_SR
' averages lookup-table values over the selected edges into the shared g_adairy, g_asheep, g_abeef
' and g_adeer values. After that the frmStockR dialog decides the outcome through shared flags:
' g_reset_fac sends control to Update_All, which resets every row, and a cleared g_blnCancel sends
' it to Update_SRtable, which writes either imported CSV values or the shared g_pc values to rows
' matched by NZREACH. Module-level flags such as g_abort carry failure and cancel state between
' these steps.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
''' <summary>
''' Holds the ArcMap application and a menu form reference; every method fetches
''' My.ArcMap.Application again before use, so m_application always points at the running ArcMap.
''' </summary>
Public Class clsStockR
    Dim m_application As IApplication
    Dim m_frm As CLUES10.CluesMenu
    ''' <summary>
    ''' The passed form is stored in m_frm, which is typed as CLUES10.CluesMenu, so the argument
    ''' must be of that type at run time.
    ''' </summary>
    Sub New(ByRef p_form As Form)
        m_frm = p_form
        m_application = My.ArcMap.Application
    End Sub
    ''' <summary>
    ''' Entry point: trace and select, let the dialog choose between reset, cancel and update, then
    ''' write the table. Any error jumps to L0, which reports Err.Number and Err.Source and uses
    ''' Err.Description as the message box title.
    ''' </summary>
    Sub GetStock_Info()

        On Error GoTo L0
        m_application = My.ArcMap.Application
        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDoc.FocusMap
        Dim pActiveView As IActiveView = pMap
        ' SetNet also runs Upd_SR, so the shared averages are ready before the dialog opens; when
        ' Upd_SR fails it sets g_abort and the run ends here.
        SetNet()
        If g_abort Then
            Exit Sub
        End If
        Dim frmS As New frmStockR
        ' The flag is set to True before the dialog opens, so closing the dialog counts as a
        ' cancel unless the dialog sets g_blnCancel back to False.
        g_blnCancel = True
        frmS.ShowDialog()
        ' The reset check comes before the cancel check, so a reset request runs Update_All even
        ' while g_blnCancel is still True.
        If g_reset_fac Then
            Update_All()
            Exit Sub
        End If
        If g_blnCancel Then
            frmS.Hide()
            Exit Sub
        End If

        ' Only reached when the dialog cleared g_blnCancel and did not ask for a reset.
        Update_SRtable()
        m_application.StatusBar.ProgressBar.Hide()
        m_application.StatusBar.Message(0) = "Factors Updated"
        System.GC.Collect()
        Exit Sub
L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Number & vbCrLf & Err.Source, 0, Err.Description)
        System.GC.Collect()
        Exit Sub

    End Sub
    ''' <summary>
    ''' Traces the active utility network, turns the result into a map selection and runs Upd_SR on
    ''' it. "No network" exits return without setting g_abort, so the caller goes on to the dialog.
    ''' The error path clears the selection and resets g_abort to False.
    ''' </summary>
    Private Sub SetNet()
        On Error GoTo L0
        m_application = My.ArcMap.Application
        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDoc.FocusMap
        Dim pActiveView As IActiveView = pMap
        Dim pUID As New UID
        Dim pNetworkExtR As INetworkAnalysisExtResults
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"

        Dim pUNExt As IUtilityNetworkAnalysisExt = Nothing
        ' The extension is stored in the shared m_pUtilityNetworkAnalysisExt, which later lines
        ' cast to the trace, results, flags and barriers interfaces.
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)


        pUNExt = m_pUtilityNetworkAnalysisExt
        If pUNExt Is Nothing Then
            MsgBox("no network")
            Exit Sub
        End If
        Dim pNetworkExt As INetworkAnalysisExt
        pNetworkExt = pUNExt

        ' With no loaded geometric network there is nothing to trace, so the method stops before
        ' the progress bar is shown.
        If pNetworkExt.NetworkCount = 0 Then
            MsgBox("no network")
            Exit Sub
        End If

        Dim pStepProgressor As IStepProgressor
        pStepProgressor = m_application.StatusBar.ProgressBar
        pStepProgressor.Message = "Updating Stock Rate..."
        pStepProgressor.MaxRange = 100
        pStepProgressor.MinRange = 0
        pStepProgressor.StepValue = 10
        pStepProgressor.Position = 0
        pStepProgressor.Show()
        Dim pTraceFlowSolver As ITraceFlowSolverGEN
        ' UTIL_coreTraceSetup2 supplies the solver, which is expected to carry the current flags
        ' and barriers; Nothing means no usable network.
        pTraceFlowSolver = UTIL_coreTraceSetup2()
        If pTraceFlowSolver Is Nothing Then
            MsgBox("No Network present")
            Exit Sub
        End If
        Dim pTraceTasks As ITraceTasks
        pTraceTasks = m_pUtilityNetworkAnalysisExt
        ' The extension's own settings decide between end elements only and all connected
        ' elements, and which element types are returned.
        Dim blnTraceEnds As Boolean = pTraceTasks.TraceEnds
        Dim fElements As esriFlowElements = pTraceTasks.TraceFlowElements
        Dim pEnumNetEIDinJ As IEnumNetEID = New EnumNetEIDArray
        Dim pEnumNetEIDinE As IEnumNetEID = New EnumNetEIDArray
        If blnTraceEnds = True Then
            pTraceFlowSolver.FindFlowEndElements(esriFlowMethod.esriFMConnected, fElements, pEnumNetEIDinJ, pEnumNetEIDinE)
        Else
            pTraceFlowSolver.FindFlowElements(esriFlowMethod.esriFMConnected, fElements, pEnumNetEIDinJ, pEnumNetEIDinE)
        End If
        pNetworkExt = m_pUtilityNetworkAnalysisExt
        ' When the solver returns no junction enumeration, an empty builder bound to the current
        ' network stands in, so CreateSelection always gets a valid junction set.
        If pEnumNetEIDinJ Is Nothing Then
            Dim pEnumNetEIDBuilder As IEnumNetEIDBuilder
            pEnumNetEIDBuilder = New ESRI.ArcGIS.Geodatabase.EnumNetEIDArray
            pEnumNetEIDBuilder.Network = pNetworkExt.CurrentNetwork.Network
            pEnumNetEIDBuilder.ElementType = ESRI.ArcGIS.Geodatabase.esriElementType.esriETJunction
            m_pResultJunctions = pEnumNetEIDBuilder
        Else
            m_pResultJunctions = pEnumNetEIDinJ
        End If
        ' The same fallback for edges: an empty edge enumeration bound to the current network.
        If pEnumNetEIDinE Is Nothing Then
            Dim pEnumNetEIDBuilder As IEnumNetEIDBuilder
            pEnumNetEIDBuilder = New ESRI.ArcGIS.Geodatabase.EnumNetEIDArray
            pEnumNetEIDBuilder.Network = pNetworkExt.CurrentNetwork.Network
            pEnumNetEIDBuilder.ElementType = ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge
            m_pResultEdges = pEnumNetEIDBuilder
        Else
            m_pResultEdges = pEnumNetEIDinE
        End If
        pNetworkExtR = m_pUtilityNetworkAnalysisExt
        ' Old results are cleared before the new ones are shown as a selection.
        pNetworkExtR.ClearResults()

        ' Upd_SR reads pMap.FeatureSelection, so the trace result has to become a selection before
        ' it is called.
        pNetworkExtR.ResultsAsSelection = True
        If pNetworkExtR.ResultsAsSelection = True Then
            pNetworkExtR.CreateSelection(m_pResultJunctions, m_pResultEdges)
            Call Upd_SR()
            m_application.StatusBar.ProgressBar.Hide()
            ' g_abort is set by Upd_SR's error handler; then flags, barriers, results and the
            ' selection are all cleared and the view is fully refreshed.
            If g_abort Then
                pNetworkExtR.ClearResults()
                CType(pNetworkExt, INetworkAnalysisExtFlags).ClearFlags()
                CType(pNetworkExt, INetworkAnalysisExtBarriers).ClearBarriers()
                pMap.ClearSelection()
                m_application.CurrentTool = Nothing
                pMxDoc.ActiveView.Refresh()
            Else
                pNetworkExtR.ClearResults()
                Dim pNetworkExtF As INetworkAnalysisExtFlags
                pNetworkExtF = pNetworkExt
                Dim pNetworkExtB As INetworkAnalysisExtBarriers
                pNetworkExtB = pNetworkExt
                m_application.CurrentTool = Nothing
                pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
            End If
        Else
            pNetworkExtR.SetResults(m_pResultJunctions, m_pResultEdges)
        End If

        m_application.StatusBar.ProgressBar.Hide()
        Exit Sub
' g_abort is reset to False here, so an error inside SetNet itself does not stop GetStock_Info
' from opening the dialog.
L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, 0, "SetNet")
        m_application.StatusBar.ProgressBar.Hide()
        If Not pMap Is Nothing Then pMap.ClearSelection()
        g_abort = False
        Exit Sub

    End Sub

    ''' <summary>
    ''' Averages factor values from fixed tables over every selected network edge. Each edge's
    ''' REGCODE picks a row from 0 to 6 and its SLOPE picks one of two column sets. Per-edge values
    ''' are summed, then divided by the edge count and stored in g_adairy, g_asheep, g_abeef and
    ''' g_adeer.
    ''' </summary>
    Private Sub Upd_SR()
        On Error GoTo L0
        m_application = My.ArcMap.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim pActiveView As IActiveView
        pMxDoc = m_application.Document
        pMap = pMxDoc.FocusMap
        pActiveView = pMap
        Dim classspath As String = System.Environment.CurrentDirectory & "\"
        Dim rcode As Short
        Dim pFeatSelection As IEnumFeature
        Dim selCount As Integer
        Dim pFeature As IFeature

        Dim rec As Integer
        Dim hydseq, reachno As Integer
        Dim regcode As Double

        Dim adairyTN, asheepTN, abeefTN, adeerTN As Double
        Dim adairyTP, asheepTP As Double
        Dim adairyEC, asheepEC As Double
        Dim slope As Integer
        ' Seven-entry tables, indexes 0 to 6, indexed by the band code rcode computed from REGCODE
        ' further down.
        Dim dairyTN(6), dairyEC(6), sheepTN(6), sheepEC(6), beefTN(6), beefEC(6), deerTN(6) As Single
        Dim dairyTP(6) As Single
        'From table 2.6-4 pg 57-58 of TR
        dairyTN(0) = 2.84
        dairyTN(1) = 2.06
        dairyTN(2) = 1.6
        dairyTN(3) = 0.56
        dairyTN(4) = 0.12
        dairyTN(5) = 0
        dairyTN(6) = 0

        dairyTP(0) = 0
        dairyTP(1) = 0
        dairyTP(2) = 0
        dairyTP(3) = 0
        dairyTP(4) = 0
        dairyTP(5) = 0
        dairyTP(6) = 0

        sheepTN(0) = 10.98
        sheepTN(1) = 8.82
        sheepTN(2) = 7.42
        sheepTN(3) = 4.74
        sheepTN(4) = 2.14
        sheepTN(5) = 0.44
        sheepTN(6) = 0

        beefTN(0) = 4.56
        beefTN(1) = 4.61
        beefTN(2) = 2.49
        beefTN(3) = 1.3
        beefTN(4) = 0.53
        beefTN(5) = 0.13
        beefTN(6) = 0

        deerTN(0) = 2.52
        deerTN(1) = 1.51
        deerTN(2) = 0.74
        deerTN(3) = 0.08
        deerTN(4) = 0
        deerTN(5) = 0
        deerTN(6) = 0

        dairyEC(0) = 0
        dairyEC(1) = 0
        dairyEC(2) = 0
        dairyEC(3) = 0
        dairyEC(4) = 0
        dairyEC(5) = 0
        dairyEC(6) = 0

        sheepEC(0) = 10.17
        sheepEC(1) = 8.12
        sheepEC(2) = 4.38
        sheepEC(3) = 2.16
        sheepEC(4) = 0.67
        sheepEC(5) = 0.21
        sheepEC(6) = 0

        beefEC(0) = 4.66
        beefEC(1) = 3.27
        beefEC(2) = 2.58
        beefEC(3) = 1.3
        beefEC(4) = 0.56
        beefEC(5) = 0.12
        beefEC(6) = 0
        ' This is the selection made by SetNet from the trace result.
        pFeatSelection = pMap.FeatureSelection
        selCount = pMap.SelectionCount
        g_selected = selCount
        ' With nothing selected it returns before the averages are reset, so g_adairy etc. keep
        ' earlier values, and g_abort is cleared.
        g_abort = False
        If selCount = 0 Then
            MsgBox("No reaches selected - import factors from file/reset stocking rates")
            Exit Sub
        End If
        Dim pEnumFeatSetup As IEnumFeatureSetup
        pEnumFeatSetup = pFeatSelection
        g_abort = False

        ' The accumulators start at zero only when the selection is not empty; the early exit
        ' above skips this reset.
        adairyTP = 0
        asheepTP = 0
        adairyEC = 0
        asheepEC = 0
        g_adairy = 0
        g_asheep = 0
        g_abeef = 0
        g_adeer = 0

        rec = 0

        ' AllFields makes the enumerator load every attribute, which the Value reads below rely
        ' on.
        pEnumFeatSetup.AllFields = True
        pFeature = pFeatSelection.Next
        Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
        ' Field indexes come from the class of the first selected feature and are looked up again
        ' for each edge in the loop.
        pFields = pFeature.Class.Fields
        Dim findex As Integer
        findex = pFields.FindField("NZREACH")
        Dim indexH As Integer
        indexH = pFields.FindField("HYDSEQ")
        Dim indexR As Integer
        indexR = pFields.FindField("REGCODE")
        Dim indexS As Integer
        indexS = pFields.FindField("SLOPE")

        Dim pStepProgressor As IStepProgressor
        pStepProgressor = m_application.StatusBar.ProgressBar
        pStepProgressor.Message = "Stock Rate Calculation.."
        pStepProgressor.MaxRange = 100
        pStepProgressor.MinRange = 0
        pStepProgressor.StepValue = 0
        pStepProgressor.Position = 0
        pStepProgressor.Show()

        ' The selection can hold junctions and other features; only network edges are counted and
        ' contribute to the sums.
        While Not pFeature Is Nothing
            m_application.StatusBar.ProgressBar.Step()
            If pFeature.FeatureType <> esriFeatureType.esriFTNetworkEdge Then
                pFeature = pFeatSelection.Next
            Else
                rec = rec + 1
                ' The percentage is based on the whole selection count, junctions included, so it
                ' can end below 100. Example: 40 selected and edge number 2 gives Int(0.05*100) =
                ' 5, a multiple of 5, so the bar moves to 5; edge 3 gives 7 and the bar stays put.
                Dim perc As Integer = Int((rec / selCount) * 100)
                If perc Mod 5 = 0 Then m_application.StatusBar.ProgressBar.Position = perc
                pFields = pFeature.Class.Fields
                findex = pFields.FindField("NZREACH")
                indexH = pFields.FindField("HYDSEQ")
                indexR = pFields.FindField("REGCODE")
                indexS = pFields.FindField("SLOPE")
                ' Value returns Object, and the assignments convert it to Integer or Double; a
                ' null attribute raises an error and goes to L0.
                reachno = pFeature.Value(findex)
                hydseq = pFeature.Value(indexH)
                regcode = pFeature.Value(indexR)
                slope = pFeature.Value(indexS)

                'by SLOPE type...will use values for 0-5% [higher => more runoff]
                'watershed in general is flats - <3% at start of network: [ARS]
                If regcode > 35 Then
                    ' Bands: >35 gives 6, (25,35] gives 5, (20,25] gives 4, (15,20] gives 3,
                    ' (7,15] gives 2, (3,7] gives 1, 3 or less gives 0.
                    rcode = 6
                ElseIf regcode > 25 And regcode <= 35 Then
                    ' Example: REGCODE 30 fails the >35 test and passes (25,35], so rcode is 5 and
                    ' index 5 of each table is used.
                    rcode = 5
                ElseIf regcode > 20 And regcode <= 25 Then
                    rcode = 4
                ElseIf regcode > 15 And regcode <= 20 Then
                    rcode = 3
                ElseIf regcode > 7 And regcode <= 15 Then
                    rcode = 2
                ElseIf regcode > 3 And regcode <= 7 Then
                    rcode = 1
                ElseIf regcode <= 3 Then
                    rcode = 0
                End If

                ' SLOPE values outside 1 to 15 are forced to 11, which then falls into Case Else.
                ' Example: 0 becomes 11 and takes the second set of tables.
                If slope < 1 Or slope > 15 Then
                    slope = 11
                End If

                ' SLOPE 1, 3, 4, 5, 6, 7, 9, 12 and 14 use the first set of tables; 2, 8, 10, 11,
                ' 13 and 15 use the second.
                Select Case slope
                    Case 1, 3, 4, 5, 6, 7, 9, 12, 14 'Ranges/Generic/Strong-textured Glacial Till/River bottomlands-Flat-Medium Soils/Coastal Plains
                        adairyTN = dairyTN(rcode)
                        abeefTN = dairyTP(rcode)
                        asheepTN = sheepTN(rcode)
                        adeerTN = beefTN(rcode)

                    Case Else
                        adairyTN = deerTN(rcode)
                        abeefTN = dairyEC(rcode)
                        asheepTN = sheepEC(rcode)
                        adeerTN = beefEC(rcode)

                End Select

                ' Running totals over edges, later divided by rec. Example: two edges picking 2.84
                ' and 1.6 give a sum of 4.44 and an average of 2.22.
                adairyTP = adairyTP + adairyTN
                asheepTP = asheepTP + asheepTN
                adairyEC = adairyEC + abeefTN
                asheepEC = asheepEC + adeerTN

                pFeature = pFeatSelection.Next
            End If
        End While
        ' rec counts only network edges, and the edges add to the sums in the order the selection
        ' returns them.
        adairyTP = adairyTP / rec
        asheepTP = asheepTP / rec
        adairyEC = adairyEC / rec
        asheepEC = asheepEC / rec
        ' These shared averages are what the frmStockR dialog can work with after SetNet returns.
        g_adairy = adairyTP
        g_asheep = asheepTP
        g_abeef = adairyEC
        g_adeer = asheepEC

        m_application.StatusBar.ProgressBar.Hide()

        System.GC.Collect()
        Exit Sub
' g_abort is set to True so SetNet clears results, flags and barriers and GetStock_Info ends
' without opening the dialog.
L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, 0, "Upd_SR")
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True
        System.GC.Collect()
        Exit Sub
    End Sub
    ''' <summary>
    ''' Writes factor values into the scenario table named by g_currMod. The table sits in the file
    ''' geodatabase that holds the layer named "catchment". Rows are matched by NZREACH, and all
    ''' rows with that value are updated. Values come from a CSV file when g_useCSV is set,
    ''' otherwise from the shared g_pc values for each selected edge.
    ''' </summary>
    Private Sub Update_SRtable()
        m_application = My.ArcMap.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim pActiveView As IActiveView
        pMxDoc = m_application.Document
        pMap = pMxDoc.FocusMap
        pActiveView = pMap
        Dim pLayer As ILayer = Nothing
        Dim pLayers As IApplication = m_application

        Dim pFeatSelection As IEnumFeature
        Dim selCount As Integer
        Dim pFeature As IFeature
        Dim reachno As Integer
        Dim rec As Integer

        Dim pQfilter As IQueryFilter
        Dim pCursor As ICursor
        Dim pRow As IRow

        Dim windex As Short

        Dim iname, ipath As String
        Dim hdr As String = Nothing
        Dim mname As String = g_currMod
        Dim ERname As String = "catchment"
        Dim K As Integer

        ' Finds the first focus-map layer whose name is exactly "catchment"; its dataset's
        ' workspace path locates the geodatabase.
        For K = 0 To pMap.LayerCount - 1
            If pMap.Layer(K).Name = ERname Then
                pLayer = pMap.Layer(K)
                Exit For
            End If
        Next
        Dim pDataset As IDataset = pLayer
        ipath = pDataset.Workspace.PathName
        ' The path is opened as a file geodatabase whatever the layer's workspace type.
        Dim pFWS As IFeatureWorkspace = New FileGDBWorkspaceFactory().OpenFromFile(ipath, 0)

        ' The table name comes from g_currMod, set elsewhere as the current scenario.
        Dim pRTab As ITable = pFWS.OpenTable(mname)

        If pRTab Is Nothing Then
            MsgBox("Default does not exist..create one")
            Exit Sub
        End If
        'pRTab..now add in the fields to the table!
        Add_StdTable(pRTab)
        Dim i As Short

        ' Add_StdTable is given the table before any row is written, so the FindField lookups
        ' below act on the table as it leaves it.
        If g_useCSV Then
            ' File number 1 is closed first so the FileOpen below can reuse it.
            FileClose(1)

            iname = g_importfile
            FileOpen(1, iname, OpenMode.Input)
            Try
            ' Input reads one comma-separated item per call, so this skips the first 21 items,
            ' which is one header record of the same width as a data record.
            For i = 0 To 20
                Input(1, hdr)
            Next

            Dim id As Integer
            Dim pcTND, pcTPD, pcECD As Single
            Dim pcSdD As Single
            Dim pcTNH, pcTPH, pcECH, pcSdH As Single
            Dim pcTNHi, pcTPHi, pcECHi, pcSdHi As Single
            Dim pcTNDe, pcTPDe, pcECDe, pcSdDe As Single
            Dim pcTNI, pcTPI, pcECI, pcSdI As Single
            rec = 0
            ' Each record is an NZREACH id followed by 20 values in the column order D, I, H, Hi,
            ' De, with TN, TP, EC and Sd within each group. The SR and Fr columns are not written
            ' in this branch.
            While Not EOF(1)
                Input(1, id)
                Input(1, pcTND)
                Input(1, pcTPD)
                Input(1, pcECD)
                Input(1, pcSdD)
                Input(1, pcTNI)
                Input(1, pcTPI)
                Input(1, pcECI)
                Input(1, pcSdI)
                Input(1, pcTNH)
                Input(1, pcTPH)
                Input(1, pcECH)
                Input(1, pcSdH)
                Input(1, pcTNHi)
                Input(1, pcTPHi)
                Input(1, pcECHi)
                Input(1, pcSdHi)
                Input(1, pcTNDe)
                Input(1, pcTPDe)
                Input(1, pcECDe)
                Input(1, pcSdDe)
                rec = rec + 1

                'update rows with values
                pQfilter = New QueryFilter
                ' Only rows whose NZREACH equals the CSV id are updated; an id with no match
                ' changes nothing but still adds to rec.
                pQfilter.WhereClause = "NZREACH = " & id
                ' The second argument of Update is False, so each NextRow returns a new row
                ' object, which UpdateRow then writes back.
                pCursor = pRTab.Update(pQfilter, False)
                pRow = pCursor.NextRow
                Do Until pRow Is Nothing

                    pRow.Value(pCursor.Fields.FindField("pcTND")) = pcTND
                    pRow.Value(pCursor.Fields.FindField("pcTPD")) = pcTPD
                    pRow.Value(pCursor.Fields.FindField("pcECD")) = pcECD
                    pRow.Value(pCursor.Fields.FindField("pcSdD")) = pcSdD
                    pRow.Value(pCursor.Fields.FindField("pcTNI")) = pcTNI
                    pRow.Value(pCursor.Fields.FindField("pcTPI")) = pcTPI
                    pRow.Value(pCursor.Fields.FindField("pcECI")) = pcECI
                    pRow.Value(pCursor.Fields.FindField("pcSdI")) = pcSdI
                    pRow.Value(pCursor.Fields.FindField("pcTNH")) = pcTNH
                    pRow.Value(pCursor.Fields.FindField("pcTPH")) = pcTPH
                    pRow.Value(pCursor.Fields.FindField("pcECH")) = pcECH
                    pRow.Value(pCursor.Fields.FindField("pcSdH")) = pcSdH
                    pRow.Value(pCursor.Fields.FindField("pcTNHi")) = pcTNHi
                    pRow.Value(pCursor.Fields.FindField("pcTPHi")) = pcTPHi
                    pRow.Value(pCursor.Fields.FindField("pcECHi")) = pcECHi
                    pRow.Value(pCursor.Fields.FindField("pcSdHi")) = pcSdHi
                    pRow.Value(pCursor.Fields.FindField("pcTNDe")) = pcTNDe
                    pRow.Value(pCursor.Fields.FindField("pcTPDe")) = pcTPDe
                    pRow.Value(pCursor.Fields.FindField("pcECDe")) = pcECDe
                    pRow.Value(pCursor.Fields.FindField("pcSdDe")) = pcSdDe

                    pCursor.UpdateRow(pRow)
                    pRow = pCursor.NextRow
                Loop
                ' Flush writes buffered row updates before the next record's cursor is opened.
                pCursor.Flush()
            End While
            Finally
                ' The Finally block closes the file even when a read or write fails partway.
                FileClose(1)
            End Try

        Else 'from layer
            ' The layer branch uses the selection left by SetNet, so the edges written are the
            ' traced ones.
            pFeatSelection = pMap.FeatureSelection
            selCount = pMap.SelectionCount
            g_selected = selCount
            ' Unlike Upd_SR, an empty selection here sets g_abort to True.
            If selCount = 0 Then
                MsgBox("No reaches selected - exiting..")
                g_abort = True
                Exit Sub
            End If


            Dim pEnumFeatSetup As IEnumFeatureSetup
            pEnumFeatSetup = pFeatSelection
            g_abort = False

            rec = 0

            pEnumFeatSetup.AllFields = True
            pFeature = pFeatSelection.Next
            ' NZREACH index is taken from the first selected feature's class and looked up again
            ' for each edge in the loop.
            windex = pFeature.Class.Fields.FindField("NZREACH")

            Dim pStepProgressor As IStepProgressor
            pStepProgressor = m_application.StatusBar.ProgressBar
            pStepProgressor.Message = "Stock Rate Update.."
            pStepProgressor.MaxRange = 100
            pStepProgressor.MinRange = 0
            pStepProgressor.StepValue = 0
            pStepProgressor.Position = 0
            pStepProgressor.Show()

            Dim pc As Short
            ' Every selected network edge gets the same shared g_pc values; junctions are skipped
            ' as in Upd_SR.
            While Not pFeature Is Nothing
                m_application.StatusBar.ProgressBar.Step()
                If pFeature.FeatureType <> esriFeatureType.esriFTNetworkEdge Then
                    pFeature = pFeatSelection.Next
                Else
                    rec = rec + 1

                    ' Same 5 percent step rule as Upd_SR, computed as a Short from the whole
                    ' selection count.
                    pc = Int((rec / selCount) * 100)
                    If pc Mod 5 = 0 Then m_application.StatusBar.ProgressBar.Position = pc

                    windex = pFeature.Class.Fields.FindField("NZREACH")
                    reachno = pFeature.Value(windex)

                    pQfilter = New QueryFilter
                    ' reachno is built straight into the SQL text; an NZREACH that more than one
                    ' row shares updates all of them.
                    pQfilter.WhereClause = "NZREACH = " & reachno
                    pCursor = pRTab.Update(pQfilter, False)

                    pRow = pCursor.NextRow
                    Do Until pRow Is Nothing
                        ' The SR columns are filled from g_pcdairy, g_pcsheep, g_pcbeef and
                        ' g_pcdeer, and the pc columns from the matching g_pc values, including
                        ' the Fr group.
                        pRow.Value(pCursor.Fields.FindField("SRdairy")) = g_pcdairy
                        pRow.Value(pCursor.Fields.FindField("SRsheep")) = g_pcsheep
                        pRow.Value(pCursor.Fields.FindField("SRbeef")) = g_pcbeef
                        pRow.Value(pCursor.Fields.FindField("SRdeer")) = g_pcdeer

                        pRow.Value(pCursor.Fields.FindField("pcTND")) = g_pcTND
                        pRow.Value(pCursor.Fields.FindField("pcTPD")) = g_pcTPD
                        pRow.Value(pCursor.Fields.FindField("pcECD")) = g_pcECD
                        pRow.Value(pCursor.Fields.FindField("pcSdD")) = g_pcSdD

                        pRow.Value(pCursor.Fields.FindField("pcTNI")) = g_pcTNI
                        pRow.Value(pCursor.Fields.FindField("pcTPI")) = g_pcTPI
                        pRow.Value(pCursor.Fields.FindField("pcECI")) = g_pcECI
                        pRow.Value(pCursor.Fields.FindField("pcSdI")) = g_pcSdI

                        pRow.Value(pCursor.Fields.FindField("pcTNH")) = g_pcTNH
                        pRow.Value(pCursor.Fields.FindField("pcTPH")) = g_pcTPH
                        pRow.Value(pCursor.Fields.FindField("pcECH")) = g_pcECH
                        pRow.Value(pCursor.Fields.FindField("pcSdH")) = g_pcSdH

                        pRow.Value(pCursor.Fields.FindField("pcTNHi")) = g_pcTNHi
                        pRow.Value(pCursor.Fields.FindField("pcTPHi")) = g_pcTPHi
                        pRow.Value(pCursor.Fields.FindField("pcECHi")) = g_pcECHi
                        pRow.Value(pCursor.Fields.FindField("pcSdHi")) = g_pcSdHi

                        pRow.Value(pCursor.Fields.FindField("pcTNDe")) = g_pcTNDe
                        pRow.Value(pCursor.Fields.FindField("pcTPDe")) = g_pcTPDe
                        pRow.Value(pCursor.Fields.FindField("pcECDe")) = g_pcECDe
                        pRow.Value(pCursor.Fields.FindField("pcSdDe")) = g_pcSdDe

                        pRow.Value(pCursor.Fields.FindField("pcTNFr")) = g_pcTNFr
                        pRow.Value(pCursor.Fields.FindField("pcTPFr")) = g_pcTPFr
                        pRow.Value(pCursor.Fields.FindField("pcECFr")) = g_pcECFr
                        pRow.Value(pCursor.Fields.FindField("pcSdFr")) = g_pcSdFr

                        pCursor.UpdateRow(pRow)
                        pRow = pCursor.NextRow
                    Loop
                    pCursor.Flush()
                    pFeature = pFeatSelection.Next
                End If
            End While

        End If
        ' rec counts CSV records in one branch and network edges in the other, so the message
        ' reports whichever applies.
        m_application.StatusBar.ProgressBar.Hide()
        m_application.StatusBar.Message(0) = "Stock Rate Update complete..."
        MsgBox("Stock Rate Update Complete," & Str(rec) & " records processed")
        System.GC.Collect()

    End Sub

    ''' <summary>
    ''' Resets every row of the current scenario table to fixed values with no trace or selection
    ''' involved. It is reached only when the dialog sets g_reset_fac.
    ''' </summary>
    Private Sub Update_All()
        m_application = My.ArcMap.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim pActiveView As IActiveView
        pMxDoc = m_application.Document
        pMap = pMxDoc.FocusMap
        pActiveView = pMap
        Dim pLayer As ILayer = Nothing

        Dim rec As Integer

        ' The bar is hidden first, then set up again for the reset.
        m_application.StatusBar.ProgressBar.Hide()

        Dim pStepProgressor As IStepProgressor
        pStepProgressor = m_application.StatusBar.ProgressBar
        pStepProgressor.Message = "Resetting stock factors..."
        pStepProgressor.MaxRange = 100
        pStepProgressor.MinRange = 0
        pStepProgressor.StepValue = 0
        pStepProgressor.Position = 0
        pStepProgressor.Show()

        Dim mname As String = g_currMod
        Dim ERname As String = "catchment"
        Dim K As Integer

        ' The scenario table is found the same way as in Update_SRtable, through the "catchment"
        ' layer's workspace.
        For K = 0 To pMap.LayerCount - 1
            If pMap.Layer(K).Name = ERname Then
                pLayer = pMap.Layer(K)
                Exit For
            End If
        Next
        Dim ipath As String

        Dim pDataset As IDataset = pLayer
        ipath = pDataset.Workspace.PathName

        Dim pFWS As IFeatureWorkspace = New FileGDBWorkspaceFactory().OpenFromFile(ipath, 0)

        ' A missing table ends the method with a message before any field is added.
        Dim pRTab As ITable = pFWS.OpenTable(mname)

        If pRTab Is Nothing Then
            MsgBox("Scenario does not exist..create one")
            Exit Sub
        End If
        'pRTab..now add in the fields to the table!

        Add_StdTable(pRTab)

        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim pQfilter As IQueryFilter
        Dim rowCount As Integer
        pQfilter = New QueryFilter
        ' The OID >= 0 filter takes every row, and rowCount gives the progress denominator.
        ' Example: with 200 rows, row 10 gives 5 percent.
        pQfilter.WhereClause = "OID >= 0"
        rowCount = pRTab.RowCount(pQfilter)
        pCursor = pRTab.Update(pQfilter, False)
        pRow = pCursor.NextRow

        Dim perc As Short
        Do Until pRow Is Nothing
            rec = rec + 1
            perc = Int((rec / rowCount) * 100)
            If perc Mod 5 = 0 Then m_application.StatusBar.ProgressBar.Position = perc
            ' The SR and pc columns are set to 100.
            pRow.Value(pCursor.Fields.FindField("SRdairy")) = 100
            pRow.Value(pCursor.Fields.FindField("SRsheep")) = 100
            pRow.Value(pCursor.Fields.FindField("SRbeef")) = 100
            pRow.Value(pCursor.Fields.FindField("SRdeer")) = 100
            pRow.Value(pCursor.Fields.FindField("pcTND")) = 100
            pRow.Value(pCursor.Fields.FindField("pcTPD")) = 100
            pRow.Value(pCursor.Fields.FindField("pcECD")) = 100
            pRow.Value(pCursor.Fields.FindField("pcSdD")) = 100
            pRow.Value(pCursor.Fields.FindField("pcTNI")) = 100
            pRow.Value(pCursor.Fields.FindField("pcTPI")) = 100
            pRow.Value(pCursor.Fields.FindField("pcECI")) = 100
            pRow.Value(pCursor.Fields.FindField("pcSdI")) = 100
            pRow.Value(pCursor.Fields.FindField("pcTNH")) = 100
            pRow.Value(pCursor.Fields.FindField("pcTPH")) = 100
            pRow.Value(pCursor.Fields.FindField("pcECH")) = 100
            pRow.Value(pCursor.Fields.FindField("pcSdH")) = 100

            pRow.Value(pCursor.Fields.FindField("pcTNHi")) = 100
            pRow.Value(pCursor.Fields.FindField("pcTPHi")) = 100
            pRow.Value(pCursor.Fields.FindField("pcECHi")) = 100
            pRow.Value(pCursor.Fields.FindField("pcSdHi")) = 100
            pRow.Value(pCursor.Fields.FindField("pcTNDe")) = 100
            pRow.Value(pCursor.Fields.FindField("pcTPDe")) = 100
            pRow.Value(pCursor.Fields.FindField("pcECDe")) = 100
            pRow.Value(pCursor.Fields.FindField("pcSdDe")) = 100
            ' The Fr group is not set to 100: TN, EC and Sd become 0 and TP becomes 2.6.
            pRow.Value(pCursor.Fields.FindField("pcTNFr")) = 0
            pRow.Value(pCursor.Fields.FindField("pcTPFr")) = 2.6
            pRow.Value(pCursor.Fields.FindField("pcECFr")) = 0
            pRow.Value(pCursor.Fields.FindField("pcSdFr")) = 0
            pCursor.UpdateRow(pRow)
            pRow = pCursor.NextRow
        Loop
        ' A single Flush after the loop writes the buffered updates for every row.
        pCursor.Flush()
        m_application.StatusBar.ProgressBar.Hide()
        m_application.StatusBar.Message(0) = "Stock Rate Reset complete..."
        MsgBox("Stock Rate Reset Complete")
        System.GC.Collect()


    End Sub


End Class
