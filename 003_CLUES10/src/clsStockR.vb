''' <summary>
''' Computes averaged stocking factors for a traced set of river reaches in ArcMap and writes
''' stock-rate and percentage factors into a scenario table. GetStock_Info drives the sequence:
''' SetNet traces the utility network from the user's flags and barriers and makes the traced
''' features the map selection, then Upd_SR averages lookup factors over the selected complex edges
''' into g_adairy, g_asheep, g_abeef and g_adeer. After the modal frmStockR dialog closes,
''' g_reset_fac and g_blnCancel choose the next step. The next step is Update_All, which rewrites
''' every row of the g_currMod table to fixed values, or Update_SRtable, which writes rows from a
''' CSV file or from the g_pc* values into rows matched by NZREACH. The methods share state through
''' the g_ variables and through the map selection that SetNet leaves behind and Update_SRtable
''' reads.
''' </summary>
Public Class clsStockR
    ''' <summary>
    ''' Reassigned from My.ArcMap.Application at the start of every method, including the
    ''' constructor, so each call works against the application current at that moment.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Private m_frm As CluesMenu

    Public Sub New(ByRef p_form As Form)
        m_frm = p_form
        m_application = My.ArcMap.Application
    End Sub

    ''' <summary>
    ''' The order of steps is fixed. SetNet runs first so that the trace selection and the g_a*
    ''' averages exist before the dialog opens and before Update_SRtable walks the selection.
    ''' </summary>
    Public Sub GetStock_Info()

        Dim sMes As String = ""
        On Error GoTo L0
        m_application = My.ArcMap.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = m_application.Document
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap
        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView = pMap

        '** Set the Network
        SetNet()
        ' Stops before the dialog when Upd_SR failed inside SetNet. SetNet's early "no network"
        ' exits do not touch g_abort, so whatever value it already held decides here.
        If g_abort = True Then
            Exit Sub
        End If

        '** Popup form
        Dim frm As New frmStockR()
        ' Preset to True before the modal dialog. Unless g_blnCancel is set False while the dialog
        ' is open, the method returns after it without writing anything.
        g_blnCancel = True
        frm.ShowDialog()

        ' Reset is tested before cancel, so a reset request runs Update_All even while g_blnCancel
        ' is still True.
        If g_reset_fac = True Then
            Update_All()
            Exit Sub
        End If

        If g_blnCancel = True Then
            frm.Hide()
            Exit Sub
        End If


        ' Reached only when the dialog closed with g_reset_fac False and g_blnCancel False.
        Update_SRtable()
        m_application.StatusBar.ProgressBar.Hide()
        m_application.StatusBar.Message(0) = "Factors Updated"

        System.GC.Collect()
        Exit Sub
' Update_SRtable and Update_All have no error handler of their own, so an error raised in either
' of them also ends here with this message box.
L0:
        'unexpected error
        MsgBox("Unexpected error:" & vbNewLine & Err.Number & vbNewLine & Err.Description, , "GetStock_Info")
        System.GC.Collect()
        Exit Sub
    End Sub
    ''' <summary>
    ''' Traces the current utility network with its flags and barriers, turns the result into the
    ''' map selection, then averages factors over that selection. g_abort is True on return only if
    ''' Upd_SR failed. When no trace can be made, the map selection is cleared instead.
    ''' </summary>
    Private Sub SetNet()
        Dim sMes As String = ""
        Dim pNetworkAnalysisExt As ESRI.ArcGIS.EditorExt.INetworkAnalysisExt
        Dim pNetwork_Flag_Ext As ESRI.ArcGIS.EditorExt.INetworkAnalysisExtFlags
        Dim pNetwork_Results_Ext As ESRI.ArcGIS.EditorExt.INetworkAnalysisExtResults

        Dim pTraceFlowSolverGEN As ESRI.ArcGIS.NetworkAnalysis.ITraceFlowSolverGEN 'used for geodatabase networks
        Dim pEnumNetEIDJunctions As ESRI.ArcGIS.Geodatabase.IEnumNetEID = New ESRI.ArcGIS.Geodatabase.EnumNetEIDArray
        Dim pEnumNetEIDEdges As ESRI.ArcGIS.Geodatabase.IEnumNetEID = New ESRI.ArcGIS.Geodatabase.EnumNetEIDArray

        '** for IUtilityNetworkAnalysisExt only
        Dim pTraceTasks As ESRI.ArcGIS.EditorExt.ITraceTasks 'used for utility network only ******
        Dim pFlowElements As ESRI.ArcGIS.NetworkAnalysis.esriFlowElements 'used for utility network only ******
        Dim pEnumNetEIDBuilder As ESRI.ArcGIS.Geodatabase.IEnumNetEIDBuilder
        Dim bTraceEnds As Boolean
        Dim pNetworkAnalysisBarriersExt As ESRI.ArcGIS.EditorExt.INetworkAnalysisExtBarriers

        On Error GoTo L0
        m_application = My.ArcMap.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = m_application.Document
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap
        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView = pMap

        Dim pUID As New ESRI.ArcGIS.esriSystem.UID
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        Dim pExtensionMgr As ESRI.ArcGIS.EditorExt.IUtilityNetworkAnalysisExt = Nothing
        ' The extension is looked up by ProgID through a UID and kept in
        ' m_pUtilityNetworkAnalysisExt. The later casts to the trace-task, results, flag and
        ' barrier interfaces all query this same object.
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)
        pExtensionMgr = m_pUtilityNetworkAnalysisExt

        ' If the extension is not loaded, or it has no networks, the method returns before the
        ' progress bar is shown and without changing g_abort.
        If pExtensionMgr Is Nothing Then
            MsgBox("no network")
            Exit Sub
        End If
        pNetworkAnalysisExt = pExtensionMgr
        Dim iCount As Integer = pNetworkAnalysisExt.NetworkCount
        If iCount = 0 Then
            MsgBox("no network")
            Exit Sub
        End If

        '** Create progressor
        With m_application.StatusBar.ProgressBar
            .Message = "Updating Stock Rate..."
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 10
            .Position = 0
            .Show()
        End With

        '************use traceflowsolver to find features
        pTraceFlowSolverGEN = UTIL_coreTraceSetup2() 'get the trace solver

        ' With no solver there is nothing to trace. The progress bar is hidden and the selection
        ' cleared, so the dialog can still import from file or reset but updates no old reaches.
        If pTraceFlowSolverGEN Is Nothing Then
            MsgBox("No Network present")
            m_application.StatusBar.ProgressBar.Hide()
            pMap.ClearSelection()
            g_abort = False
            Exit Sub
        End If
        pTraceTasks = m_pUtilityNetworkAnalysisExt
        ' TraceEnds and TraceFlowElements are the extension's current trace settings. TraceEnds
        ' picks which solver call runs, and TraceFlowElements says whether junctions, edges or
        ' both are returned.
        bTraceEnds = pTraceTasks.TraceEnds
        pFlowElements = pTraceTasks.TraceFlowElements

        If bTraceEnds Then
            'traces without intermediate junctions
            pTraceFlowSolverGEN.FindFlowEndElements(ESRI.ArcGIS.NetworkAnalysis.esriFlowMethod.esriFMConnected, pFlowElements, pEnumNetEIDJunctions, pEnumNetEIDEdges)  ' simple junction trace
        Else
            'normal traces
            pTraceFlowSolverGEN.FindFlowElements(ESRI.ArcGIS.NetworkAnalysis.esriFlowMethod.esriFMConnected, pFlowElements, pEnumNetEIDJunctions, pEnumNetEIDEdges)
        End If

        pNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt
        ' If the solver left an output enumeration as Nothing, an empty EnumNetEIDArray is used in
        ' its place. It is bound to the current network and the matching element type, so
        ' CreateSelection always receives two valid enumerations.
        If pEnumNetEIDJunctions Is Nothing Then
            pEnumNetEIDBuilder = New ESRI.ArcGIS.Geodatabase.EnumNetEIDArray
            pEnumNetEIDBuilder.Network = pNetworkAnalysisExt.CurrentNetwork.Network
            pEnumNetEIDBuilder.ElementType = ESRI.ArcGIS.Geodatabase.esriElementType.esriETJunction
            m_pResultJunctions = pEnumNetEIDBuilder
        Else
            m_pResultJunctions = pEnumNetEIDJunctions
        End If

        If pEnumNetEIDEdges Is Nothing Then
            pEnumNetEIDBuilder = New ESRI.ArcGIS.Geodatabase.EnumNetEIDArray
            pEnumNetEIDBuilder.Network = pNetworkAnalysisExt.CurrentNetwork.Network
            pEnumNetEIDBuilder.ElementType = ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge
            m_pResultEdges = pEnumNetEIDBuilder
        Else
            m_pResultEdges = pEnumNetEIDEdges
        End If

        pNetwork_Results_Ext = m_pUtilityNetworkAnalysisExt
        ' Earlier results are cleared and results are set to appear as a selection, so the traced
        ' junctions and edges become the map selection that Upd_SR reads.
        pNetwork_Results_Ext.ClearResults()
        '***** results in form of selection of network features *******
        pNetwork_Results_Ext.ResultsAsSelection = True
        'decide whether addresults or not
        If pNetwork_Results_Ext.ResultsAsSelection Then
            'results as selection
            pNetwork_Results_Ext.CreateSelection(m_pResultJunctions, m_pResultEdges)
            ' Upd_SR reads pMap.FeatureSelection, so it must run after CreateSelection and before
            ' anything clears the selection.
            Upd_SR()
            m_application.StatusBar.ProgressBar.Hide()
            ' On a failed calculation, all trace state is wiped: results, flags, barriers, the map
            ' selection and the current tool, followed by a full refresh.
            If g_abort = True Then
                pNetwork_Results_Ext.ClearResults()
                pNetwork_Flag_Ext = pNetworkAnalysisExt
                pNetwork_Flag_Ext.ClearFlags()
                pNetworkAnalysisBarriersExt = pNetworkAnalysisExt
                pNetworkAnalysisBarriersExt.ClearBarriers()
                pMap.ClearSelection()
                m_application.CurrentTool = Nothing
                pMxDoc.ActiveView.Refresh()
                Exit Sub
            Else
                ' On success, only the result graphics are cleared, and only the graphics draw
                ' phase is redrawn. Flags, barriers and the map selection stay in place, and that
                ' selection is what Update_SRtable later walks.
                pNetwork_Results_Ext.ClearResults()
                pNetwork_Flag_Ext = pNetworkAnalysisExt
                pNetworkAnalysisBarriersExt = pNetworkAnalysisExt
                m_application.CurrentTool = Nothing
                pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
            End If
        Else
            pNetwork_Results_Ext.SetResults(m_pResultJunctions, m_pResultEdges)
        End If

        m_application.StatusBar.ProgressBar.Hide()

        Exit Sub
' Any error during the trace clears the selection and leaves g_abort False. GetStock_Info
' therefore still opens the dialog, and an import from file or a reset can still be run.
L0: MsgBox("Unexpected error:" & vbNewLine & Err.Description, , "SetNet")
        m_application.StatusBar.ProgressBar.Hide()
        If Not pMap Is Nothing Then pMap.ClearSelection()
        g_abort = False
    End Sub

    ''' <summary>
    ''' Averages four lookup factors over every selected complex edge and stores the means in
    ''' g_adairy, g_asheep, g_abeef and g_adeer. Each reach picks a band index k from its REGCODE
    ''' and one of two table sets from its SLOPE. The four values at index k in that set are added
    ''' to running sums, which are then divided by the number of complex edges counted.
    ''' </summary>
    Private Sub Upd_SR()
        'loop through selection and calculate new totals
        On Error GoTo L0
        m_application = My.ArcMap.Application
        Dim iEnumFeature As ESRI.ArcGIS.Geodatabase.IEnumFeature
        Dim iNumSel As Integer

        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim iHydSeq, iNzReach, iReachId As Integer
        Dim k As Short
        Dim dRegCode, fBeef, fDairy, fDeer, fSheep As Double
        Dim iSlope As Integer

        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = m_application.Document
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap
        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView = pMap
        Dim sDir As String = System.Environment.CurrentDirectory & "\"

        'fixed factors
        Dim SRD(6) As Single 'dairy
        Dim lDsed_Dairy(6) As Single
        Dim pcerDN_Dairy(6) As Single
        Dim pcerDP_Dairy(6) As Single
        Dim pcerDeEC(6) As Single

        Dim lDsed_SF(6) As Single
        Dim pcerDN_SF(6) As Single
        Dim pcerDP_SF(6) As Single

        SRD(0) = 2.84
        SRD(1) = 2.06
        SRD(2) = 1.6
        SRD(3) = 0.56
        SRD(4) = 0.12
        SRD(5) = 0
        SRD(6) = 0
        ' Both lDsed tables hold only zeros, so fBeef is 0 for every reach and g_abeef comes out
        ' as 0.
        lDsed_Dairy(0) = 0
        lDsed_Dairy(1) = 0
        lDsed_Dairy(2) = 0
        lDsed_Dairy(3) = 0
        lDsed_Dairy(4) = 0
        lDsed_Dairy(5) = 0
        lDsed_Dairy(6) = 0
        pcerDN_Dairy(0) = 10.98
        pcerDN_Dairy(1) = 8.82
        pcerDN_Dairy(2) = 7.42
        pcerDN_Dairy(3) = 4.74
        pcerDN_Dairy(4) = 2.14
        pcerDN_Dairy(5) = 0.44
        pcerDN_Dairy(6) = 0

        pcerDP_Dairy(0) = 4.56
        pcerDP_Dairy(1) = 4.61
        pcerDP_Dairy(2) = 2.49
        pcerDP_Dairy(3) = 1.3
        pcerDP_Dairy(4) = 0.53
        pcerDP_Dairy(5) = 0.13
        pcerDP_Dairy(6) = 0

        pcerDeEC(0) = 2.52
        pcerDeEC(1) = 1.51
        pcerDeEC(2) = 0.74
        pcerDeEC(3) = 0.08
        pcerDeEC(4) = 0
        pcerDeEC(5) = 0
        pcerDeEC(6) = 0

        lDsed_SF(0) = 0
        lDsed_SF(1) = 0
        lDsed_SF(2) = 0
        lDsed_SF(3) = 0
        lDsed_SF(4) = 0
        lDsed_SF(5) = 0
        lDsed_SF(6) = 0

        pcerDN_SF(0) = 10.17
        pcerDN_SF(1) = 8.12
        pcerDN_SF(2) = 4.38
        pcerDN_SF(3) = 2.16
        pcerDN_SF(4) = 0.67
        pcerDN_SF(5) = 0.21
        pcerDN_SF(6) = 0

        pcerDP_SF(0) = 4.66
        pcerDP_SF(1) = 3.27
        pcerDP_SF(2) = 2.58
        pcerDP_SF(3) = 1.3
        pcerDP_SF(4) = 0.56
        pcerDP_SF(5) = 0.12
        pcerDP_SF(6) = 0

        '** retrieve details of selected reaches
        iEnumFeature = pMap.FeatureSelection
        ' SelectionCount counts every selected feature, not only complex edges. It is used only
        ' for g_selected and for the progress percentage, never as the divisor of the averages.
        iNumSel = pMap.SelectionCount
        g_selected = iNumSel
        ' g_abort is reset before the empty-selection check, so an empty trace still lets
        ' GetStock_Info open the dialog for import from file or reset.
        g_abort = False
        If iNumSel = 0 Then
            MsgBox("No reaches selected - import factors from file/reset stocking rates")
            Exit Sub
        End If

        Dim pEnumFeatureSetup As ESRI.ArcGIS.Geodatabase.IEnumFeatureSetup
        pEnumFeatureSetup = iEnumFeature

        'set counters for adjusting overall factors
        Dim adairy, asheep, abeef, adeer As Double
        adairy = 0
        asheep = 0
        abeef = 0
        adeer = 0
        g_adairy = 0
        g_asheep = 0
        g_abeef = 0
        g_adeer = 0
        Dim ireach As Integer
        ireach = 0

        ' Requests all attribute fields on the enumerated features, which the Value reads of
        ' NZREACH, HYDSEQ, REGCODE and SLOPE depend on.
        pEnumFeatureSetup.AllFields = True
        pFeature = FirstComplexEdge(iEnumFeature) '******
        ' Field indexes come from the first selected complex edge's class and are reused for every
        ' feature, so all counted features must share that field layout.
        pFeatureClass = pFeature.Class
        pFields = pFeatureClass.Fields
        ' FindField gives -1 for a field missing from the class, and the Value reads below would
        ' then fail into L0.
        iNzReach = pFields.FindField("NZREACH")
        Dim iord As Integer = pFields.FindField("HYDSEQ")
        Dim iRegCode As Integer = pFields.FindField("REGCODE")
        Dim ifdSlope As Integer = pFields.FindField("SLOPE")
        Dim t As Integer
        'loop though selected features
        With m_application.StatusBar.ProgressBar
            .Message = "Stock Rate Calculation.."
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 0
            .Position = 0
            .Show()
        End With

        While Not (pFeature Is Nothing)
            m_application.StatusBar.ProgressBar.Step()
            ' Features that are not complex edges are passed over without being counted, so they
            ' neither add to the sums nor enlarge the divisor.
            If pFeature.FeatureType <> ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge Then
                'go to next feature
                pFeature = iEnumFeature.Next
            Else
                ireach = ireach + 1
                ' Progress is counted reaches over all selected features. For example, 10 reaches
                ' of 40 selected features gives t = 25. The bar moves only when t is a multiple of
                ' 5, and when junctions are selected too it stops short of 100.
                t = Int((ireach / iNumSel) * 100)
                If t Mod 5 = 0 Then
                    m_application.StatusBar.ProgressBar.Position = t
                End If

                iReachId = CInt(pFeature.Value(iNzReach))
                iHydSeq = CInt(pFeature.Value(iord))
                dRegCode = CDbl(pFeature.Value(iRegCode))
                iSlope = CInt(pFeature.Value(ifdSlope))
                'correct factors need correct slope
                If dRegCode > 35 Then
                    k = 6
                Else
                    If dRegCode > 25 And dRegCode <= 35 Then
                        k = 5
                    Else
                        If dRegCode > 20 And dRegCode <= 25 Then
                            k = 4
                        Else
                            If dRegCode > 15 And dRegCode <= 20 Then
                                k = 3
                            Else
                                If dRegCode > 7 And dRegCode <= 15 Then
                                    k = 2
                                Else
                                    If dRegCode > 3 And dRegCode <= 7 Then
                                        k = 1
                                    Else
                                        If dRegCode <= 3 Then
                                            k = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Slope classes outside 1 to 15 fall back to 11. Class 11 is not in the Case list,
                ' so these reaches take the second table set.
                If iSlope < 1 Or iSlope > 15 Then iSlope = 11

                '*** Only left hand 8 classes (modified soils)

                Select Case iSlope
                    Case 1, 3, 4, 5, 6, 7, 9, 12, 14
                        fDairy = SRD(k)
                        fBeef = lDsed_Dairy(k)
                        fSheep = pcerDN_Dairy(k)
                        fDeer = pcerDP_Dairy(k)

                    Case Else
                        fDairy = pcerDeEC(k)
                        fBeef = lDsed_SF(k)
                        fSheep = pcerDN_SF(k)
                        fDeer = pcerDP_SF(k)

                End Select
                adairy = adairy + fDairy
                asheep = asheep + fSheep
                abeef = abeef + fBeef
                adeer = adeer + fDeer
                pFeature = iEnumFeature.Next
            End If
        End While

        ' Each average is a plain mean over the counted reaches. For example, two reaches with
        ' fSheep 4.74 and 2.16 give g_asheep = 6.9 / 2 = 3.45.
        adairy = adairy / ireach
        abeef = abeef / ireach
        asheep = asheep / ireach
        adeer = adeer / ireach
        g_adairy = adairy
        g_asheep = asheep
        g_abeef = abeef
        g_adeer = adeer

        m_application.StatusBar.ProgressBar.Hide()
        System.GC.Collect()
        Exit Sub
' Setting g_abort True makes SetNet wipe the trace state and makes GetStock_Info stop before the
' dialog.
L0:
        MsgBox("Unexpected error:" & vbNewLine & Err.Description, , "Upd_SR")
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True
        System.GC.Collect()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Writes factor values into the g_currMod table of the workspace that holds the catchment
    ''' layer. When g_useCSV is True, it writes records from the file g_importfile, keyed by reach
    ''' id. Otherwise it writes the current g_pc* values into every row whose NZREACH matches a
    ''' selected complex edge.
    ''' </summary>
    Private Sub Update_SRtable()

        m_application = My.ArcMap.Application
        Dim iNumProc As Integer

        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim pcTND, pcTNH, pcTNI, pcTNHi, pcTNDe As Single
        Dim pcTPD, pcTPH, pcTPI, pcTPHi, pcTPDe As Single
        Dim pcECD, pcECH, pcECI, pcECHi, pcECDe As Single
        Dim pcSdD, pcSdH, pcSdI, pcSdHi, pcSdDe As Single

        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = m_application.Document
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap
        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView = pMap
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer

        pLayer = Nothing
        Dim pApp As ESRI.ArcGIS.Framework.IApplication = m_application
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor, pRow As ESRI.ArcGIS.Geodatabase.IRow

        Dim i As Integer, sMes As String
        Dim z As Short
        sMes = Nothing
        Dim currMod As String = g_currMod
        Dim LayerName As String = "catchment"
        ' Takes the first layer whose name is exactly "catchment". If no layer matches, pLayer
        ' stays Nothing and reading the workspace below fails into the caller's handler.
        For i = 0 To pMap.LayerCount - 1
            If pMap.Layer(i).Name = LayerName Then
                pLayer = pMap.Layer(i)
                Exit For
            End If
        Next i

        Dim pDataSet As ESRI.ArcGIS.Geodatabase.IDataset = pLayer
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = pDataSet.Workspace
        Dim sPath As String = pWorkspace.PathName
        ' The workspace is reopened from its path as a file geodatabase, and the table is then
        ' opened by the scenario name held in g_currMod.
        Dim pWorkspaceFact As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        Dim pWorkspace2 As ESRI.ArcGIS.Geodatabase.IWorkspace = pWorkspaceFact.OpenFromFile(sPath, 0)
        Dim pFeatWork As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = pWorkspace2
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = pFeatWork.OpenTable(currMod)

        If pTable Is Nothing Then
            MsgBox("Default does not exist..create one")
            Exit Sub
        End If

        '** Add stock table
        Add_StdTable(pTable)

        If g_useCSV = True Then
            ' File number 1 is closed first in case an earlier run left it open, then reused for
            ' the import file. The Finally block closes it again even if an update fails.
            FileClose(1)
            Dim sFile As String = g_importfile
            FileOpen(1, sFile, OpenMode.Input)
            Try

            ' Reads and discards the first 21 comma- or line-separated values as a header.
            For z = 0 To 20
                Input(1, sMes)
            Next z

            iNumProc = 0
            ' Each record is a reach id followed by 20 values, in group order D, I, H, Hi, De,
            ' each group given as TN, TP, EC, Sd. Input reads value by value across lines, so a
            ' short record shifts every value after it.
            Do Until EOF(1)
                Dim iReachId As Integer
                Input(1, iReachId)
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

                ' Counts records read, not rows updated, so a reach id with no matching table row
                ' is still counted.
                iNumProc = iNumProc + 1

                pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                pQueryFilter.WhereClause = "NZREACH = " & iReachId

                ' Every row with this NZREACH gets the same 20 pc values. In this mode the SR and
                ' Fr fields keep their existing contents.
                pCursor = pTable.Update(pQueryFilter, False)
                pRow = pCursor.NextRow

                Do While Not pRow Is Nothing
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
                ' Flush commits the buffered row updates of this reach's cursor before the next
                ' record opens a new cursor.
                pCursor.Flush()
            Loop
            Finally
                FileClose(1) ' Close file.
            End Try

        Else

            Dim pEnumFeature As ESRI.ArcGIS.Geodatabase.IEnumFeature
            Dim pEnumFeatureSetup As ESRI.ArcGIS.Geodatabase.IEnumFeatureSetup
            pEnumFeature = pMap.FeatureSelection
            Dim iNumSelection As Integer = pMap.SelectionCount

            g_selected = iNumSelection
            ' Unlike Upd_SR, an empty selection here sets g_abort True and nothing is written.
            If iNumSelection = 0 Then
                MsgBox("No reaches selected - exiting..")
                g_abort = True
                Exit Sub
            End If
            pEnumFeatureSetup = pEnumFeature

            g_abort = False
            iNumProc = 0
            pEnumFeatureSetup.AllFields = True
            pFeature = FirstComplexEdge(pEnumFeature)
            pFeatureClass = pFeature.Class
            pFields = pFeatureClass.Fields
            ' As in Upd_SR, the field index comes from the first selected complex edge's class and is
            ' reused for the rest.
            Dim iReach As Int16 = pFields.FindField("NZREACH")
            With m_application.StatusBar.ProgressBar
                .Message = "Stock Rate Update.."
                .MaxRange = 100
                .MinRange = 0
                .StepValue = 0
                .Position = 0
                .Show()
            End With

            While Not pFeature Is Nothing
                m_application.StatusBar.ProgressBar.Step()
                If pFeature.FeatureType <> ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge Then
                    'go to next feature
                    pFeature = pEnumFeature.Next
                Else
                    'updating
                    iNumProc = iNumProc + 1
                    ' Same progress rule as in Upd_SR: processed complex edges over all selected
                    ' features, applied only on multiples of 5.
                    Dim t As Short = Int((iNumProc / iNumSelection) * 100)
                    If t Mod 5 = 0 Then
                        m_application.StatusBar.ProgressBar.Position = t
                    End If

                    Dim iReach2 As Integer = CInt(pFeature.Value(iReach))

                    pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    pQueryFilter.WhereClause = "NZREACH = " & iReach2

                    pCursor = pTable.Update(pQueryFilter, False)
                    pRow = pCursor.NextRow

                    ' Each matching row gets the same global values: four SR, twenty pc and four
                    ' Fr fields. The file mode writes only the twenty pc fields.
                    Do While Not pRow Is Nothing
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
                    pFeature = pEnumFeature.Next
                End If

            End While

        End If
        m_application.StatusBar.ProgressBar.Hide()
        m_application.StatusBar.Message(0) = "Stock Rate Update complete..."
        ' Str puts a leading space before a non-negative number, so 12 records shows as "Complete,
        ' 12 records processed".
        MsgBox("Stock Rate Update Complete," & Str(iNumProc) & " records processed")
        System.GC.Collect()
        Exit Sub


    End Sub

    ''' <summary>
    ''' Rewrites every row of the g_currMod table with OID 0 or above. The four SR fields and the
    ''' twenty pc fields are set to 100. The Fr fields for TN, TP, EC and Sd are set to 0, 2.6, 0
    ''' and 0. It uses the same catchment-layer lookup and file-geodatabase reopen as
    ''' Update_SRtable, and errors also go to the caller's handler.
    ''' </summary>
    Private Sub Update_All()
        'reset all factors to 1.00
        m_application = My.ArcMap.Application
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = m_application.Document
        Dim pMap As ESRI.ArcGIS.Carto.IMap = pMxDoc.FocusMap
        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView = pMap
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer

        pLayer = Nothing
        m_application.StatusBar.ProgressBar.Hide()

        With m_application.StatusBar.ProgressBar
            .Message = "Resetting stock factors..."
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 0
            .Position = 0
            .Show()
        End With

        Dim currMod As String = g_currMod
        Dim LayerName As String = "catchment"
        Dim iLayer As Integer
        For iLayer = 0 To pMap.LayerCount - 1
            If pMap.Layer(iLayer).Name = LayerName Then
                pLayer = pMap.Layer(iLayer)
                Exit For
            End If
        Next iLayer

        Dim pDataSet As ESRI.ArcGIS.Geodatabase.IDataset = pLayer
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = pDataSet.Workspace
        Dim sPath As String = pWorkspace.PathName
        Dim pWorkspaceFact As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        Dim pWorkspace2 As ESRI.ArcGIS.Geodatabase.IWorkspace = pWorkspaceFact.OpenFromFile(sPath, 0)
        Dim pFeatWork As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = pWorkspace2
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = pFeatWork.OpenTable(currMod)

        If pTable Is Nothing Then
            MsgBox("Scenario does not exist..create one")

            Exit Sub
        End If
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter

        '** Add stock table
        Add_StdTable(pTable)
        pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
        pQueryFilter.WhereClause = "OID >= 0"
        ' RowCount with the same filter gives the total used for the percentage. For example, row
        ' 30 of 120 gives t = 25. With zero rows the loop never runs, so no division by iNumRow
        ' takes place.
        Dim iNumRow As Integer = pTable.RowCount(pQueryFilter)
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = pTable.Update(pQueryFilter, False)
        Dim pRow As ESRI.ArcGIS.Geodatabase.IRow = pCursor.NextRow
        Dim i As Integer = 0

        Do While Not pRow Is Nothing
            i = i + 1
            Dim t As Short = Int((i / iNumRow) * 100)
            If t Mod 5 = 0 Then
                m_application.StatusBar.ProgressBar.Position = t
            End If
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
            pRow.Value(pCursor.Fields.FindField("pcTNFr")) = 0
            pRow.Value(pCursor.Fields.FindField("pcTPFr")) = 2.6
            pRow.Value(pCursor.Fields.FindField("pcECFr")) = 0
            pRow.Value(pCursor.Fields.FindField("pcSdFr")) = 0
            pCursor.UpdateRow(pRow)
            pRow = pCursor.NextRow
        Loop
        ' A single Flush after the loop commits all buffered row updates from the one cursor.
        pCursor.Flush()
        m_application.StatusBar.ProgressBar.Hide()
        m_application.StatusBar.Message(0) = "Stock Rate Reset complete..."
        MsgBox("Stock Rate Reset Complete")
        System.GC.Collect()
        Exit Sub


    End Sub

End Class
