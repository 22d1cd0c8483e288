' Runs a catchment model over a traced stream network inside ArcMap. RunMod solves a connected
' trace, turns the result into the map selection and calls save_sel2b, which writes one attribute
' row per selected complex-edge reach to Clues_modprep.txt and hands that file to CluesMod. RunMod
' then sorts each of the four sparrowIn files with mySortS and runs the matching rSparrow library
' on it. Upd_Sel5b reads the four output files back, writes their values into the scenario table
' and renders the joined catchment layer. All files sit in the working directory that RunMod sets
' from g_path, and g_abort carries failure from save_sel2b back to RunMod.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.EditorExt


''' <summary>
''' Keeps the ArcMap application and the menu form for the model run. m_application is not set in
''' the constructor. Each entry method reloads it from My.ArcMap.Application before using it.
''' </summary>
Public Class Clues_Process
    Private m_application As IApplication
    Private m_frm As CluesMenu
    ''' <summary>
    ''' With Option Strict Off the Form argument is narrowed to CluesMenu implicitly, so passing any
    ''' other form type fails at run time. Upd_Sel5b later checks RadioButton2 on this stored form.
    ''' </summary>
    Public Sub New(ByRef p_form As Windows.Forms.Form)
        m_frm = p_form
    End Sub
    ''' <summary>
    ''' Native entry points. Each path string goes ByVal and is followed by its length as a separate
    ''' Integer, so the library receives both the text and how much of it to read. CluesMod takes
    ''' one input path and four output paths.
    ''' </summary>
    Public Declare Sub CluesMod Lib "CluesMod.dll" (ByVal inFile As String, ByVal inFile_len As Integer, ByVal outfile1 As String, ByVal outFile1_len As Integer, ByVal outfile2 As String, ByVal outFile2_len As Integer, ByVal outfile3 As String, ByVal outFile3_len As Integer, ByVal outfile4 As String, ByVal outFile4_len As Integer)
    ''' <summary>
    ''' Sorts one text file into another. Nvar is passed ByRef as the number of columns per record,
    ''' and RunMod computes it differently for each of the four model inputs.
    ''' </summary>
    Public Declare Sub mySortS Lib "mySortS.dll" (ByVal inFile As String, ByVal inFile_len As Integer, ByVal outFile As String, ByVal outFile_len As Integer, ByRef Nvar As Integer)
    ''' <summary>
    ''' In RunMod's calls the second path slot gets an spParam*.txt file and the third gets the
    ''' sparrowOut*.txt file that Upd_Sel5b later reads. The two ByRef counts come from Nstr_var and
    ''' P_var.
    ''' </summary>
    Public Declare Sub rSparrowN Lib "rSparrowN.dll" (ByVal inFile As String, ByVal inFile_len As Integer, ByVal paramFile As String, ByVal paramFile_len As Integer, ByVal outFile As String, ByVal outFile_len As Integer, ByRef nsource As Integer, ByRef ndeliver As Integer)
    Public Declare Sub rSparrowE Lib "rSparrowE.dll" (ByVal inFile As String, ByVal inFile_len As Integer, ByVal paramFile As String, ByVal paramFile_len As Integer, ByVal outFile As String, ByVal outFile_len As Integer, ByRef nsource As Integer, ByRef ndeliver As Integer)
    ''' <summary>
    ''' rsparrowP takes a third ByRef count, which RunMod fills from Source_var.
    ''' </summary>
    Public Declare Sub rsparrowP Lib "rsparrowP.dll" (ByVal inFile As String, ByVal inFile_len As Integer, ByVal paramFile As String, ByVal paramFile_len As Integer, ByVal outFile As String, ByVal outFile_len As Integer, ByRef nsource As Integer, ByRef ndeliver As Integer, ByRef ndisplay As Integer)
    Public Declare Sub rSparrowS Lib "rSparrowS.dll" (ByVal inFile As String, ByVal inFile_len As Integer, ByVal paramFile As String, ByVal paramFile_len As Integer, ByVal outFile As String, ByVal outFile_len As Integer, ByRef nsource As Integer, ByRef ndeliver As Integer)

    ''' <summary>
    ''' The steps must run in this order. The trace creates the map selection before save_sel2b
    ''' reads it. Each mySortS call must finish before its model reads the sorted file. Upd_Sel5b
    ''' runs only after all four models have written output. Any run-time error jumps to L0, which
    ''' only shows a message, so trace results and the progress bar stay as they were at the
    ''' failure.
    ''' </summary>
    Public Sub RunMod()
        'runs the C++ code in CluesMod.dll and rsparrowxx.dll modules

        'Runs accumulated traces, preps txt file for C++, runs C++, updates layers and scene tables
        'Path contained globally in g_path string


        'first set path variable to enable the C++ code to find additional needed files in this directory

        On Error GoTo L0

        ' Reloaded on every run so that the helpers called below, which all read m_application,
        ' see the current ArcMap session.
        m_application = My.ArcMap.Application

        Dim inFile As String
        Dim outfile1 As String
        Dim outfile2 As String

        ' Every file name below is built from the current directory. save_sel2b and Upd_Sel5b
        ' rebuild sPath from the same directory, so they only find their files after this call has
        ' run.
        Call System.IO.Directory.SetCurrentDirectory(g_path)


        Dim pTraceFlowSolver As ITraceFlowSolverGEN
        Dim pTraceTasks As ITraceTasks
        Dim pUtilityNetworkAnalysisExt As INetworkAnalysisExt
        Dim pUtilityNetworkAnalysisExtRes As INetworkAnalysisExtResults
        Dim pCLUTraceFlag As INetworkAnalysisExtFlags
        Dim pUtilityNetworkAnalysisExtBarr As INetworkAnalysisExtBarriers
        Dim pResultEdges As IEnumNetEID
        Dim pResultJunctions As IEnumNetEID
        Dim pFlowElements As esriFlowElements
        Dim bTraceEnds As Boolean

        Dim pDoc As IMxDocument
        Dim pMap As IMap
        pDoc = m_application.Document
        pMap = pDoc.FocusMap

        ' Starts as the no-scenario value. save_sel2b sets it to 1 when a named scenario table is
        ' used and writes it into every modprep row.
        g_Iscene = 0

        g_pConv = 1

        Dim sPath As String
        Dim fname As String
        sPath = Environment.CurrentDirectory & "\"

        fname = Environment.CurrentDirectory
        ' The same directory is handed to SetDllDirectoryA, so the native libraries declared above
        ' are looked up in the model folder rather than only on the default search path.
        Call SetDllDirectoryA(fname)

        Dim pStepProgressor As IStepProgressor
        ' The bar runs from 0 to 100 with a step of 10. The five Step calls in the trace section
        ' below therefore advance it to 50 before save_sel2b takes over the bar.
        pStepProgressor = m_application.StatusBar.ProgressBar
        pStepProgressor.Message = Trim("Modelling ...")
        pStepProgressor.MaxRange = 100
        pStepProgressor.MinRange = 0
        pStepProgressor.StepValue = 10
        pStepProgressor.Position = 0
        pStepProgressor.Show()

        ' If the trace setup gives back Nothing, the method ends quietly before any selection,
        ' file or progress message changes, and the progress bar stays shown.
        pTraceFlowSolver = UTIL_CoreTraceSetup()

        If pTraceFlowSolver Is Nothing Then
            Exit Sub
        End If

        m_application.StatusBar.ProgressBar.Step()

        'gets selected features and flowelement=edge,junction

        pTraceTasks = m_pUtilityNetworkAnalysisExt

        ' The end-elements option and the element types come from the extension's current trace
        ' settings. With ends on, only the end elements of the connected trace are returned;
        ' otherwise every connected element is returned. esriFMConnected follows connectivity
        ' regardless of flow direction.
        bTraceEnds = pTraceTasks.TraceEnds

        pFlowElements = pTraceTasks.TraceFlowElements

        If bTraceEnds = True Then
            pTraceFlowSolver.FindFlowEndElements(esriFlowMethod.esriFMConnected, pFlowElements, pResultJunctions, pResultEdges)
        Else
            pTraceFlowSolver.FindFlowElements(esriFlowMethod.esriFMConnected, pFlowElements, pResultJunctions, pResultEdges)
        End If

        m_application.StatusBar.ProgressBar.Step()

        pUtilityNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt

        m_application.StatusBar.ProgressBar.Step()

        'establishes special types to handle calsification of code into its general direction

        If pResultJunctions Is Nothing Then
            ' When no junction enumeration comes back, an empty EnumNetEIDArray bound to the
            ' current network is used. CreateSelection below then always receives two enumerations
            ' of the right element types.
            Dim enumNetEIDBuilder As IEnumNetEIDBuilder
            enumNetEIDBuilder = New EnumNetEIDArray
            enumNetEIDBuilder.Network = pUtilityNetworkAnalysisExt.CurrentNetwork.Network
            enumNetEIDBuilder.ElementType = esriElementType.esriETJunction
            ' The shared m_pResultJunctions and m_pResultEdges hold the trace output between this
            ' point and CreateSelection.
            m_pResultJunctions = enumNetEIDBuilder
        Else
            m_pResultJunctions = pResultJunctions
        End If

        m_application.StatusBar.ProgressBar.Step()

        If pResultEdges Is Nothing Then
            Dim enumNetEIDBuilder As IEnumNetEIDBuilder
            enumNetEIDBuilder = New EnumNetEIDArray
            enumNetEIDBuilder.Network = pUtilityNetworkAnalysisExt.CurrentNetwork.Network
            enumNetEIDBuilder.ElementType = esriElementType.esriETEdge
            m_pResultEdges = enumNetEIDBuilder
        Else
            m_pResultEdges = pResultEdges
        End If

        m_application.StatusBar.ProgressBar.Step()

        pUtilityNetworkAnalysisExtRes = m_pUtilityNetworkAnalysisExt

        ' ClearResults removes earlier trace drawing. Switching ResultsAsSelection on makes the
        ' results go into the map's feature selection rather than into drawn results.
        pUtilityNetworkAnalysisExtRes.ClearResults()

        pUtilityNetworkAnalysisExtRes.ResultsAsSelection = True

        '### This is the normal termination

        If pUtilityNetworkAnalysisExtRes.ResultsAsSelection Then
            ' CreateSelection puts the traced junctions and edges into pMap.FeatureSelection,
            ' which is exactly what save_sel2b enumerates. Junctions are therefore in the
            ' selection too, and save_sel2b skips them.
            pUtilityNetworkAnalysisExtRes.CreateSelection(m_pResultJunctions, m_pResultEdges)

            ' Writes Clues_modprep.txt and runs CluesMod to produce the four sparrowIn files. Its
            ' only signal of failure back to this method is g_abort.
            save_sel2b()

            m_application.StatusBar.ProgressBar.Hide()

            ' On abort the results, flags, barriers and selection are all cleared and the active
            ' tool is dropped, returning the map to an untraced state before any model runs.
            If g_abort Then
                pUtilityNetworkAnalysisExtRes.ClearResults()
                CType(pUtilityNetworkAnalysisExt, INetworkAnalysisExtFlags).ClearFlags()
                CType(pUtilityNetworkAnalysisExt, INetworkAnalysisExtBarriers).ClearBarriers()
                pMap.ClearSelection()
                m_application.CurrentTool = Nothing
                pDoc.ActiveView.Refresh()
                Exit Sub
            End If

            'Initializeing a stepprogressor object
            Dim pStepProgressor4 As IStepProgressor
            ' Progress display for the sort and model calls. Only one Step comes before the models
            ' run, so the bar shows 10 while they work.
            pStepProgressor4 = m_application.StatusBar.ProgressBar

            pStepProgressor4.Message = "Modelling Phase 3.."
            pStepProgressor4.MaxRange = 100
            pStepProgressor4.MinRange = 0
            pStepProgressor4.StepValue = 10
            pStepProgressor4.Position = 0
            pStepProgressor4.Show()

            m_application.StatusBar.ProgressBar.Step()

            ' sparrowIn.txt is the first of the four paths CluesMod received in save_sel2b. Its
            ' sorted copy goes to sparrowInS.txt, which the model then reads.
            inFile = sPath & "sparrowIn.txt"
            outfile1 = sPath & "sparrowInS.txt"


            Dim Nstr_var As Integer
            Dim P_var As Integer
            Dim Source_var As Integer
            Dim totIn_var As Integer
            Dim Deliver_var As Integer
            Dim Nvar As Integer
            'these str must be sorted as per prior version of code


            Nstr_var = 19
            ' The column count for this file is 19 + 2 + 6 = 27, plus 4 gives Nvar = 31 for
            ' mySortS. Nstr_var and P_var, 19 and 2, are then passed on to rSparrowN as its two
            ' counts.
            P_var = 2
            Source_var = 6
            totIn_var = Nstr_var + P_var + Source_var
            Deliver_var = 4
            Nvar = totIn_var + Deliver_var

            Call mySortS(inFile, Len(inFile), outfile1, Len(outfile1), Nvar)

            ' The model reads the sorted copy, uses spParamN.txt in its parameter slot and writes
            ' sparrowOut.txt. Upd_Sel5b reads that output first, and its reach numbers drive every
            ' later lookup.
            inFile = sPath & "sparrowInS.txt"
            outfile1 = sPath & "sparrowOut.txt"
            outfile2 = sPath & "spParamN.txt"


            Call rSparrowN(inFile, Len(inFile), outfile2, Len(outfile2), outfile1, Len(outfile1), Nstr_var, P_var)

            inFile = sPath & "sparrowInP.txt"
            outfile1 = sPath & "sparrowInPS.txt"

            ' This count adds a fixed 8 columns: 8 + 2 + 16 + 8 = 34, plus 7 gives Nvar = 41.
            ' Source_var, 16, is also passed as rsparrowP's extra count.
            Nstr_var = 8
            P_var = 2
            Source_var = 16
            totIn_var = Nstr_var + P_var + Source_var + 8
            Deliver_var = 7
            Nvar = totIn_var + Deliver_var

            'sort
            Call mySortS(inFile, Len(inFile), outfile1, Len(outfile1), Nvar)

            inFile = sPath & "sparrowInPS.txt"
            outfile1 = sPath & "sparrowOutP.txt"
            outfile2 = sPath & "spParamP.txt"

            'P model
            Call rsparrowP(inFile, Len(inFile), outfile2, Len(outfile2), outfile1, Len(outfile1), Nstr_var, P_var, Source_var)

            'E model

            inFile = sPath & "sparrowInE.txt"
            ' The third input goes through the same sort-then-model pattern.
            outfile1 = sPath & "sparrowInES.txt"

            ' 4 + 3 + 1 = 8, plus 4 gives Nvar = 12 for the sort. Source_var keeps its earlier
            ' value of 16 but is not passed to rSparrowE.
            Nstr_var = 4
            P_var = 3
            totIn_var = Nstr_var + P_var + 1
            Deliver_var = 4
            Nvar = totIn_var + Deliver_var

            'sort

            Call mySortS(inFile, Len(inFile), outfile1, Len(outfile1), Nvar)

            inFile = sPath & "sparrowInES.txt"
            outfile1 = sPath & "sparrowOutE.txt"
            outfile2 = sPath & "spParamE.txt"

            Call rSparrowE(inFile, Len(inFile), outfile2, Len(outfile2), outfile1, Len(outfile1), Nstr_var, P_var)

            'SedD model--------

            inFile = sPath & "sparrowInSeD.txt"
            ' The sediment input follows the same pattern.
            outfile1 = sPath & "sparrowInSSeD.txt"

            ' 2 + 5 = 7, plus 5 gives Nvar = 12 columns for sorting the sediment input.
            Nstr_var = 2
            P_var = 5
            totIn_var = Nstr_var + P_var
            Deliver_var = 5
            Nvar = totIn_var + Deliver_var

            'sort

            Call mySortS(inFile, Len(inFile), outfile1, Len(outfile1), Nvar)

            inFile = sPath & "sparrowInSSeD.txt"
            outfile1 = sPath & "sparrowOutSeD.txt"
            outfile2 = sPath & "spParamS.txt"
            ' P_var is reassigned after the sort. rSparrowS therefore receives the counts 2 and 4,
            ' while the sort was sized with 2 and 5.
            Nstr_var = 2
            P_var = 4

            'SedD model

            Call rSparrowS(inFile, Len(inFile), outfile2, Len(outfile2), outfile1, Len(outfile1), Nstr_var, P_var)

            m_application.StatusBar.ProgressBar.Step()
            ' Trace results are cleared before the tables are updated. The selection made by
            ' CreateSelection stays, and the PartialRefresh below redraws only the geographic
            ' selection phase.
            pUtilityNetworkAnalysisExtRes.ClearResults()

            pCLUTraceFlag = pUtilityNetworkAnalysisExt
            pUtilityNetworkAnalysisExtBarr = pUtilityNetworkAnalysisExt

            ' Loads the four output files into the scenario table, joins that table to the
            ' catchment layer and sets the layer's renderer.
            Call Upd_Sel5b()
            pDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

        Else
            pUtilityNetworkAnalysisExtRes.SetResults(m_pResultJunctions, m_pResultEdges)

        End If

        ' Forces collection of released wrappers left from the trace and table work.
        GC.Collect()

        Exit Sub

L0:
        ' Reports the error text only. Trace results, selection and the progress bar are left as
        ' they were at the failure point.
        MsgBox("Error in Run Mod" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
        Exit Sub


    End Sub

    ''' <summary>
    ''' Builds one comma-separated row per selected complex edge. The values come from the stream
    ''' attributes, or, when a named scenario is active, from those attributes overlaid by the
    ''' joined scenario row. It then calls CluesMod on the finished file. It expects RunMod to have
    ''' set the working directory and made the selection, and it reports failure only through
    ''' g_abort.
    ''' </summary>
    Private Sub save_sel2b()
        'saves the selected features to the modprep.txt file for C++ in ArcMapt folder

        Dim pMap As IMap, pDoc As IMxDocument
        Dim pFeature As IFeature
        Dim pEnumFeature As IEnumFeature
        Dim pEnumFeatureSetup As IEnumFeatureSetup
        Dim numfeats As Integer

        Dim sPath As String

        Dim Hydsequence As Integer
        Dim Reachtype As Short
        Dim rmtnode As Integer
        Dim rmfnode As Integer
        Dim NZReach As Integer
        Dim Upareagross As Double
        Dim TotalArea As Double
        Dim lenstout As Double
        Dim lakelength As Double
        Dim TProload As Double
        Dim Frac As Double
        Dim Flow As Double
        Dim ResLoad As Double
        Dim NativeVeg As Double
        Dim ExoticN As Double
        Dim SageScrub As Double
        Dim Urban As Double
        Dim Dairy As Double
        Dim ScenDairy As Double
        Dim deer As Double
        Dim Inten_SB As Double
        Dim Hill_SB As Double
        Dim High_SB As Double
        Dim OthPast As Double
        Dim TussPast As Double
        Dim tdairy As Double
        Dim tdeer As Double
        Dim tintens As Double
        Dim thill As Double
        Dim thigh As Double
        Dim tUNGR As Double
        Dim tOTHA As Double
        Dim OthNonPast As Double
        Dim Slope As Double
        Dim Rain As Double
        Dim Ps_N As Double
        Dim Ps_P As Double
        Dim ImpLoadN As Double
        Dim ImpLoadP As Double
        Dim stony As Single
        Dim laketemp As Double
        Dim TussockArea As Double
        Dim OtherArea As Double
        Dim scenReach As Integer

        Dim SoilOrder As Integer

        Dim regcode As Integer

        Dim PS_Ecoli As Double

        Dim MAIZE As Double
        Dim Onions As Double
        Dim Potatoes As Double
        Dim KiwiFruit As Double
        Dim Apples As Double
        Dim Grapes As Double

        Dim Series As String
        Dim SoilText As String

        Dim basesed As Double
        Dim LakeSed As Double
        Dim pdNratio As Double
        Dim pdPratio As Double
        Dim ProtDist As Double

        'values computed for the model input
        Dim ResLoadOut As Double
        Dim PsNload As Double
        Dim PsPload As Double
        Dim MeanRain As Double
        Dim Sedload As Double
        Dim DairyArea As Double
        Dim OthPastArea As Double
        Dim TussArea As Double
        Dim ForestArea As Double
        Dim Trees As Double
        Dim pInCatAreaExNFixED As Double
        Dim pInCatAreaExNFixN As Double
        Dim AgriPast As Double
        Dim NonPast As Double
        Dim PsEcoliLoad As Double

        Dim SRdairy As Double
        Dim SRsheep As Double
        Dim SRbeef As Double
        Dim SRdeer As Double

        Dim pcTNdairy As Single
        Dim pcTPdairy As Single
        Dim pcecdairy As Single
        Dim pcTNinten As Single
        Dim pcTPinten As Single
        Dim pcecinten As Single
        Dim pcTNhill As Single
        Dim pcTPhill As Single
        Dim pcechill As Single
        Dim pcTNhigh As Single
        Dim pcTPhigh As Single
        Dim pcechigh As Single
        Dim pcTNdeer As Single
        Dim pcTPdeer As Single
        Dim pcecdeer As Single
        Dim pcSDdairy As Single
        Dim pcSDinten As Single
        Dim pcSDhill As Single
        Dim pcSDhigh As Single
        Dim pcSdDeer As Single

        Dim pcTNofor As Single
        Dim pcTPofor As Single
        Dim pcEcofor As Single
        Dim pcSDofor As Single

        Dim Irrig As Single
        Dim srDairyX As Single
        Dim srSheepX As Single
        Dim srBeefX As Single
        Dim srDeerX As Single

        Dim pcGW As Single
        Dim pcTNfrt As Single
        Dim pcTPfrt As Single
        Dim pcECfrt As Single
        Dim susip As Single

        ' ninput counts complex edges for progress, k counts rows written against the 95000 cap, s
        ' holds the progress percentage and t indexes the extension's layers.
        Dim ninput As Integer
        Dim k As Integer
        Dim s As Integer

        Dim t As Integer

        'field indexes of the stream features
        Dim llreach As Integer, lhydseq As Integer, tnode As Integer, fnode As Integer
        Dim larea As Integer, lareades As Integer, lflen As Integer, lnlake As Integer
        Dim lsed As Integer, lfrac As Integer, lrchtyp As Integer, lmeanq As Integer
        Dim lreslod As Integer, lpsn As Integer, lpsp As Integer, lnat As Integer
        Dim lexotic As Integer, lsms As Integer, lurb As Integer, ldairy As Integer
        Dim ldeer As Integer, lintens As Integer, lhill As Integer, lhigh As Integer
        Dim lpastun As Integer, lothpast As Integer, ltussdar As Integer, ltusdeer As Integer
        Dim ltussint As Integer, ltusshill As Integer, ltusshigh As Integer, ltussUNGR As Integer
        Dim ltussOTHA As Integer, lldrain As Integer, lslope As Integer, lrain As Integer
        Dim lsoilord As Integer, lmaize As Integer, lonion As Integer, lpotato As Integer
        Dim lkiwi As Integer, lapples As Integer, lgrapes As Integer, lSoilSer As Integer
        Dim lSoiltyp As Integer, lregcode As Integer, lpsecoli As Integer, limpcn As Integer
        Dim lbsed As Integer, lwater As Integer, lNRatio As Integer, lPRatio As Integer
        Dim limpcP As Integer, lprodist As Integer, lstony As Integer, llmet As Integer

        'field indexes of the scenario table
        Dim liHydseq As Integer, liDairy As Integer, liInten As Integer, liHill As Integer
        Dim liHigh As Integer, liDeer As Integer, liOthAnim As Integer, liMaize As Integer
        Dim liOnions As Integer, liPotatoes As Integer, liKiwi As Integer, liApples As Integer
        Dim liGrapes As Integer, liPlantFor As Integer, liNatFor As Integer, liScrub As Integer
        Dim liUrban As Integer, liOther As Integer, liTussock As Integer, liUngrPast As Integer
        Dim liImpLoadN As Integer, liImpLoadP As Integer, liSRdairy As Integer, liSRsheep As Integer
        Dim liSRbeef As Integer, liSRdeer As Integer
        Dim liPcTND As Integer, liPcTPD As Integer, liPcECD As Integer
        Dim liPcTNI As Integer, liPcTPI As Integer, liPcECI As Integer
        Dim liPcTNH As Integer, liPcTPH As Integer, liPcECH As Integer
        Dim liPcTNHi As Integer, liPcTPHi As Integer, liPcECHi As Integer
        Dim liPcTNDe As Integer, liPcTPDe As Integer, liPcECDe As Integer
        Dim liPcSdD As Integer, liPcSdI As Integer, liPcSdH As Integer, liPcSdHi As Integer, liPcSdDe As Integer
        Dim liPcTNFr As Integer, liPcTPFr As Integer, liPcECFr As Integer, liPcSdFr As Integer
        Dim liIrrig As Integer, liSrDairyX As Integer, liSrSheepX As Integer, liSrBeefX As Integer, liSrDeerX As Integer

        ' Stays Nothing unless a scenario is active. The row loop checks it before reading related
        ' rows.
        Dim pRelClass As IRelationshipClass = Nothing
        Dim pMemoryRelFact As IMemoryRelationshipClassFactory

        Dim pUtilityNetworkAnalysisExt2 As INetworkAnalysisExt

        Dim pFeatLayer2 As IFeatureLayer
        Dim pRelObject As IObject
        Dim pWorkspace2 As IWorkspace2
        Dim pTable As ITable
        Dim sceneTable As String
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureLayerDisplay As IDisplayRelationshipClass

        On Error GoTo L0

        pDoc = m_application.Document
        pMap = pDoc.FocusMap

        sPath = Environment.CurrentDirectory & "\"

        ' This is the selection CreateSelection made in RunMod, so it holds traced junctions as
        ' well as edges, and numfeats counts both.
        pEnumFeature = pMap.FeatureSelection

        numfeats = pMap.SelectionCount

        g_selected = numfeats

        ' An empty selection aborts before any file is opened. RunMod then sees g_abort and clears
        ' the trace.
        If numfeats = 0 Then
            MsgBox("No reaches selected - exiting..", MsgBoxStyle.OkOnly, Nothing)
            g_abort = True
            Exit Sub
        End If

        pEnumFeatureSetup = pEnumFeature


        pMemoryRelFact = New MemoryRelationshipClassFactory

        pUtilityNetworkAnalysisExt2 = m_pUtilityNetworkAnalysisExt

        g_Iscene = 0

        ' Any name other than "default" is taken as the name of a scenario table, which is opened
        ' from the workspace of the network's edge feature class.
        If g_sceneName <> "default" Then
            sceneTable = g_sceneName
            g_Iscene = 1
            pFeatureClass = Nothing
            pFeatLayer2 = Nothing
            ' Keeps the first simple or complex edge layer among the extension's feature layers.
            ' Its class supplies both the join key and the feature dataset whose workspace holds
            ' the scenario table.
            For t = 0 To pUtilityNetworkAnalysisExt2.FeatureLayerCount - 1
                pFeatureClass = pUtilityNetworkAnalysisExt2.FeatureLayer(t).FeatureClass
                If (pFeatureClass.FeatureType = esriFeatureType.esriFTComplexEdge) Or (pFeatureClass.FeatureType = esriFeatureType.esriFTSimpleEdge) Then
                    pFeatLayer2 = pUtilityNetworkAnalysisExt2.FeatureLayer(t)
                    Exit For
                End If
            Next t
            pWorkspace2 = CType(pFeatureClass.FeatureDataset, IDataset).Workspace

            If pWorkspace2 Is Nothing Then
                MsgBox("cannot find workspace", MsgBoxStyle.OkOnly, Nothing)
                g_abort = True
                Exit Sub
            End If

            ' The table is opened by the scenario name itself, so that name must match a table in
            ' the same geodatabase as the network.
            pTable = CType(pWorkspace2, IFeatureWorkspace).OpenTable(sceneTable)

            If pTable Is Nothing Then
                MsgBox("Scenario does not exist..create one", MsgBoxStyle.OkOnly, Nothing)
                g_abort = True
                Exit Sub
            End If

            'Source feature class
            'Relationship name
            'Foreign key class
            'Primary key table
            'Relationship name
            'Primary key field
            'Forward path label
            'Backward path label
            'Cardinality

            pRelClass = pMemoryRelFact.Open("edge_join", pFeatureClass, "NZREACH", pTable, "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)
            ' The in-memory one-to-one relationship opened above matches NZREACH in the edge class
            ' to NZREACH in the scenario table, and the loop uses it to fetch each reach's
            ' scenario row. Passing Nothing to DisplayRelationshipClass first removes any join
            ' already on the layer, so only this left outer join remains.
            pFeatureLayerDisplay = pFeatLayer2
            pFeatureLayerDisplay.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
            pFeatureLayerDisplay.DisplayRelationshipClass(pRelClass, esriJoinType.esriLeftOuterJoin)

        End If

        k = 0
        ' g_abort is reset only once the scenario checks have passed. An early exit above leaves
        ' it set to True for RunMod.
        g_abort = False

        Dim outstring As String
        ' File number 1 stays open from here until the loop ends or an error path closes it.
        ' Upd_Sel5b reuses the same file number later.
        outstring = sPath & "Clues_modprep.txt" 'new file name

        FileOpen(1, outstring, OpenMode.Output)


        ' WriteLine quotes string values and separates values with commas, so the header is one
        ' line of quoted names and each data line uses the same delimiting.
        WriteLine(1, "Hydsequence", "ReachType", "FromNode", "ToNode", "Frac", "Flow", "Length", "Resload", "Area", "Native", "Exotic", "Scrub", "Urban", "Dairy", "Deer", "Inten_sheep&beef", "Hill_sheep&beef", "High_sheep&beef", "Oth_pasture", "tuss_pasture", "Oth_nonpast", "Sedload", "Ps_N", "Ps_P", "Imp_loadN", "Imp_loadP", "Mean_rain", "Mean_drain", "Tot_area", "Area_othPast_P", "Area_trees", "EAgri_Past", "ENon_Past", "ps_Ecoli", "Slope", "RegCode", "Scenario", "Rain", "Soilorder", "soilSeries", "soilType", "Maize", "Onions", "Potatoes", "Kiwifruit", "Apples", "Grapes", "NRatio", "PRatio", "stony", "mtemp")
        ninput = 0

        Dim firstrun As Boolean

        firstrun = True

        ' With AllFields on, the enumerated features carry every attribute, so the many Value
        ' reads by index below find their columns. The loop starts from the feature
        ' FirstComplexEdge returns, and that feature's class also supplies the field indexes.
        pEnumFeatureSetup.AllFields = True

        'cycle through reaches
        pFeature = FirstComplexEdge(pEnumFeature)

        Dim pFields As IFields

        ' Field indexes are taken once from the class of the first selected complex edge and reused for
        ' every edge, so all edges read must share that schema. FindField returns -1 for a missing
        ' name, and reading index -1 errors into L0.
        pFields = CType(pFeature.Class, IFeatureClass).Fields

        llreach = pFields.FindField("NZREACH")
        lhydseq = pFields.FindField("HYDSEQ")
        tnode = pFields.FindField("RMTNODE")
        fnode = pFields.FindField("RMFNODE")
        larea = pFields.FindField("DEMIAREA")
        lareades = pFields.FindField("DEMTAREA")
        lflen = pFields.FindField("LENGTHKM")
        lnlake = pFields.FindField("LNINLAKE")
        lsed = pFields.FindField("SED_YIELD")
        lfrac = pFields.FindField("FRAC")
        lrchtyp = pFields.FindField("RCHTYPE")
        lmeanq = pFields.FindField("MEANQ")
        lreslod = pFields.FindField("RESLOAD")
        lpsn = pFields.FindField("PS_N")
        lpsp = pFields.FindField("PS_P")
        lnat = pFields.FindField("LC_NATIVE")
        lexotic = pFields.FindField("LC_EXOTIC")
        lsms = pFields.FindField("LC_SCRUB")
        lurb = pFields.FindField("LC_URBAN")
        ldairy = pFields.FindField("DAIRY")
        ldeer = pFields.FindField("DEER")
        lintens = pFields.FindField("INTENSIV")
        lhill = pFields.FindField("HILL")
        lhigh = pFields.FindField("HIGH")
        lpastun = pFields.FindField("PAST_UNGR")
        lothpast = pFields.FindField("PAST_OTH_A")
        ltussdar = pFields.FindField("TUSS_DAIRY")
        ltusdeer = pFields.FindField("TUSS_DEER")
        ltussint = pFields.FindField("TUSS_INT")
        ltusshill = pFields.FindField("TUSS_HILL")
        ltusshigh = pFields.FindField("TUSS_HIGH")
        ltussUNGR = pFields.FindField("TUSS_UNGR")
        ltussOTHA = pFields.FindField("TUSS_OTH_A")
        lldrain = pFields.FindField("LC_DRAIN")
        lslope = pFields.FindField("SLOPE")
        lrain = pFields.FindField("RAIN")
        lsoilord = pFields.FindField("SOIL_ORDER")
        lmaize = pFields.FindField("MAIZE")
        lonion = pFields.FindField("ONIONS")
        lpotato = pFields.FindField("POTATOES")
        lkiwi = pFields.FindField("KIWIFRUIT")
        lapples = pFields.FindField("APPLES")
        lgrapes = pFields.FindField("GRAPES")
        lSoilSer = pFields.FindField("SERIES")
        lSoiltyp = pFields.FindField("SOILTYPE")
        lregcode = pFields.FindField("REGCODE")
        lpsecoli = pFields.FindField("PS_ECOLI")
        limpcn = pFields.FindField("Imp_loadN")
        lbsed = pFields.FindField("BASESED")
        lwater = pFields.FindField("LC_WATER")
        lNRatio = pFields.FindField("nratio")
        lPRatio = pFields.FindField("pratio")
        limpcP = pFields.FindField("Imp_loadP")
        lprodist = pFields.FindField("PtDist")
        lstony = pFields.FindField("stony")
        llmet = pFields.FindField("CATTEMP")

        'Initializeing a stepprogressor object
        Dim pStepProgressor3 As IStepProgressor
        pStepProgressor3 = m_application.StatusBar.ProgressBar

        pStepProgressor3.Message = Trim("Modelling Phase 1..")
        pStepProgressor3.MaxRange = 100
        pStepProgressor3.MinRange = 0
        ' StepValue is 0 here, so the Step calls in the loop do not move the bar. Progress comes
        ' only from the Position set directly below.
        pStepProgressor3.StepValue = 0
        pStepProgressor3.Position = 0
        pStepProgressor3.Show()


        ' Features that are not complex edges, such as the traced junctions, are skipped without
        ' being counted. Each complex edge yields exactly one output row.
        While Not pFeature Is Nothing
            m_application.StatusBar.ProgressBar.Step()
            If pFeature.FeatureType <> esriFeatureType.esriFTComplexEdge Then
                pFeature = pEnumFeature.Next
            Else
                ninput = ninput + 1
                ' Example: with 200 selected features, the 10th edge gives s = 5 and puts the bar
                ' at 9. The position changes only when s is a multiple of 5.
                s = CInt(ninput / numfeats * 100)
                If s Mod 5 = 0 Then
                    m_application.StatusBar.ProgressBar.Position = s * 2 - 1
                End If
                NZReach = pFeature.Value(llreach)
                Hydsequence = pFeature.Value(lhydseq)
                rmtnode = pFeature.Value(tnode)
                rmfnode = pFeature.Value(fnode)
                Upareagross = pFeature.Value(larea)
                TotalArea = pFeature.Value(lareades)

                lenstout = pFeature.Value(lflen)
                lakelength = pFeature.Value(lnlake)
                ' The lake length is divided by 1000 before it is taken from the reach length, and
                ' the result is floored at 0. For example, 2.5 and 800 give 1.7, while 0.5 and 800
                ' give 0.
                lenstout = lenstout - (lakelength / 1000)
                If (lenstout < 0) Then lenstout = 0.0

                TProload = pFeature.Value(lsed)
                Frac = pFeature.Value(lfrac)
                Reachtype = pFeature.Value(lrchtyp)
                Flow = pFeature.Value(lmeanq)
                ResLoad = pFeature.Value(lreslod)
                Ps_N = pFeature.Value(lpsn)
                Ps_P = pFeature.Value(lpsp)
                NativeVeg = pFeature.Value(lnat)
                ExoticN = pFeature.Value(lexotic)
                SageScrub = pFeature.Value(lsms)
                Urban = pFeature.Value(lurb)
                Dairy = pFeature.Value(ldairy)
                deer = pFeature.Value(ldeer)
                Inten_SB = pFeature.Value(lintens)
                Hill_SB = pFeature.Value(lhill)
                High_SB = pFeature.Value(lhigh)
                OthPast = pFeature.Value(lpastun)
                ' PAST_UNGR goes into OthPast and PAST_OTH_A into TussPast. Both are summed into
                ' OthPastArea below.
                TussPast = pFeature.Value(lothpast)
                tdairy = pFeature.Value(ltussdar)
                tdeer = pFeature.Value(ltusdeer)
                tintens = pFeature.Value(ltussint)
                thill = pFeature.Value(ltusshill)
                thigh = pFeature.Value(ltusshigh)
                tUNGR = pFeature.Value(ltussUNGR)
                tOTHA = pFeature.Value(ltussOTHA)

                OthNonPast = pFeature.Value(lldrain)
                Slope = pFeature.Value(lslope)
                Rain = pFeature.Value(lrain)
                SoilOrder = pFeature.Value(lsoilord)
                MAIZE = pFeature.Value(lmaize)
                Onions = pFeature.Value(lonion)
                Potatoes = pFeature.Value(lpotato)
                KiwiFruit = pFeature.Value(lkiwi)
                Apples = pFeature.Value(lapples)
                Grapes = pFeature.Value(lgrapes)
                Series = pFeature.Value(lSoilSer)
                SoilText = pFeature.Value(lSoiltyp)
                regcode = pFeature.Value(lregcode)
                PS_Ecoli = pFeature.Value(lpsecoli)
                ImpLoadN = pFeature.Value(limpcn)
                basesed = pFeature.Value(lbsed)
                LakeSed = pFeature.Value(lwater)
                pdNratio = pFeature.Value(lNRatio)
                pdPratio = pFeature.Value(lPRatio)
                ImpLoadP = pFeature.Value(limpcP)
                ProtDist = pFeature.Value(lprodist)
                stony = pFeature.Value(lstony)
                laketemp = pFeature.Value(llmet)

                ' Defaults for the stocking and percentage adjustments. Without a scenario every
                ' row carries these values unchanged; in scenario mode each one is replaced from
                ' the related row.
                SRdairy = 100.0
                SRsheep = 100.0
                SRbeef = 100.0
                SRdeer = 100.0
                pcTNdairy = 100.0
                pcTPdairy = 100.0
                pcecdairy = 100.0
                pcTNinten = 100.0
                pcTPinten = 100.0
                pcecinten = 100.0
                pcTNhill = 100.0
                pcTPhill = 100.0
                pcechill = 100.0
                pcTNhigh = 100.0
                pcTPhigh = 100.0
                pcechigh = 100.0
                pcTNdeer = 100.0
                pcTPdeer = 100.0
                pcecdeer = 100.0
                pcSDdairy = 100.0
                pcSDinten = 100.0
                pcSDhill = 100.0
                pcSDhigh = 100.0
                pcSdDeer = 100.0

                pcTNofor = 0.0
                pcTPofor = 2.6
                pcEcofor = 0.0
                pcSDofor = 0.0
                Irrig = 0.0
                srDairyX = 0.0
                srSheepX = 0.0
                srBeefX = 0.0
                srDeerX = 0.0
                pcGW = 1.0
                pcTNfrt = 0.0
                pcTPfrt = 0.0
                pcECfrt = 0.0

                ResLoadOut = ResLoad
                ' Both point-source values are scaled by the same factor. For example, Ps_N = 100
                ' gives PsNload = 36.5242199.
                PsNload = Ps_N * 0.365242199
                PsPload = Ps_P * 0.365242199
                ' Sedload, next, multiplies the yield by the gross upstream area and divides by
                ' 1,000,000. For example, 50 and 2,000,000 give 100.
                MeanRain = Rain

                'new setup on load variables
                Sedload = TProload * Upareagross / 1000000.0

                DairyArea = Dairy
                OthPastArea = OthPast + TussPast
                TussArea = tdairy + tdeer + tintens + thill + thigh + tUNGR + tOTHA
                ForestArea = NativeVeg + ExoticN + SageScrub
                Trees = ForestArea

                ' Whatever area remains after the pasture, forest and water classes. Example: 1000
                ' less dairy 200, deer 50, inten 100, hill 150, other pasture 100, forest 300 and
                ' water 50 leaves 50. Negative results are floored at 0 below.
                pInCatAreaExNFixED = Upareagross - DairyArea - deer - Inten_SB - Hill_SB - OthPastArea - ForestArea - LakeSed

                ' The N version also subtracts urban, tussock and high-country areas. It can reach
                ' 0 where the ED version stays positive.
                pInCatAreaExNFixN = Upareagross - ForestArea - DairyArea - OthPastArea - Urban - TussArea - deer - Inten_SB - Hill_SB - High_SB - LakeSed

                If (pInCatAreaExNFixN < 0.0) Then pInCatAreaExNFixN = 0.0
                If (pInCatAreaExNFixED < 0.0) Then pInCatAreaExNFixED = 0.0

                AgriPast = Dairy + deer + Inten_SB + Hill_SB + High_SB + OthPast + TussPast
                ' NonPast is the area left after every pasture class, floored at 0. For example,
                ' an area of 1000 with 1200 of pasture gives 0.
                NonPast = Upareagross - AgriPast
                If (NonPast < 0.0) Then NonPast = 0.0

                PsEcoliLoad = PS_Ecoli

                ' Scenario mode recomputes the land-use areas from the related scenario row,
                ' replacing the values just derived from the stream attributes.
                If g_Iscene <> 0 Then
                    If pRelClass Is Nothing Then
                        MsgBox("Problem establishing relational join", MsgBoxStyle.OkOnly, Nothing)
                        Exit Sub
                    End If

                    ' Takes the first scenario row related to this reach. A reach with no row in
                    ' the scenario table yields Nothing, and the FindField call that follows then
                    ' raises into L0, which aborts the run.
                    pRelObject = pRelClass.GetObjectsRelatedToObject(pFeature).Next

                    ' A related row without a dairy field means the join reached the wrong table.
                    ' The file is closed and the run aborted before anything else is written.
                    If pRelObject.Table.FindField("dairy") = -1 Then
                        MsgBox("Error in relationship class...Scenario not found", MsgBoxStyle.OkOnly, Nothing)
                        FileClose(1)
                        g_abort = True
                        Exit Sub
                    End If

                    ' Scenario column indexes are looked up once, from the first related row, and
                    ' reused, because every related row comes from the same table.
                    If firstrun Then
                        liHydseq = pRelObject.Table.FindField("HYDSEQ")
                        liDairy = pRelObject.Table.FindField("DAIRY")
                        liInten = pRelObject.Table.FindField("SBINTEN")
                        liHill = pRelObject.Table.FindField("SBHILL")
                        liHigh = pRelObject.Table.FindField("SBHIGH")
                        liDeer = pRelObject.Table.FindField("DEER")
                        liOthAnim = pRelObject.Table.FindField("OTHER_ANIM")
                        liMaize = pRelObject.Table.FindField("MAIZE")
                        liOnions = pRelObject.Table.FindField("ONIONS")
                        liPotatoes = pRelObject.Table.FindField("POTATOES")
                        liKiwi = pRelObject.Table.FindField("KIWIFRUIT")
                        liApples = pRelObject.Table.FindField("APPLES")
                        liGrapes = pRelObject.Table.FindField("GRAPES")
                        liPlantFor = pRelObject.Table.FindField("PLANT_FOR")
                        liNatFor = pRelObject.Table.FindField("NAT_FOR")
                        liScrub = pRelObject.Table.FindField("SCRUB")
                        liUrban = pRelObject.Table.FindField("URBAN")
                        liOther = pRelObject.Table.FindField("OTHER")
                        liTussock = pRelObject.Table.FindField("TUSSOCK")
                        liUngrPast = pRelObject.Table.FindField("UNGR_PAST")
                        liImpLoadN = pRelObject.Table.FindField("Imp_loadN")
                        liImpLoadP = pRelObject.Table.FindField("Imp_loadP")
                        liSRdairy = pRelObject.Table.FindField("SRdairy")
                        liSRsheep = pRelObject.Table.FindField("SRsheep")
                        liSRbeef = pRelObject.Table.FindField("SRbeef")
                        liSRdeer = pRelObject.Table.FindField("SRdeer")
                        liPcTND = pRelObject.Table.FindField("pcTND")
                        liPcTPD = pRelObject.Table.FindField("pcTPD")
                        liPcECD = pRelObject.Table.FindField("pcECD")
                        liPcTNI = pRelObject.Table.FindField("pcTNI")
                        liPcTPI = pRelObject.Table.FindField("pcTPI")
                        liPcECI = pRelObject.Table.FindField("pcECI")
                        liPcTNH = pRelObject.Table.FindField("pcTNH")
                        liPcTPH = pRelObject.Table.FindField("pcTPH")
                        liPcECH = pRelObject.Table.FindField("pcECH")
                        liPcTNHi = pRelObject.Table.FindField("pcTNHi")
                        liPcTPHi = pRelObject.Table.FindField("pcTPHi")
                        liPcECHi = pRelObject.Table.FindField("pcECHi")
                        liPcTNDe = pRelObject.Table.FindField("pcTNDe")
                        liPcTPDe = pRelObject.Table.FindField("pcTPDe")
                        liPcECDe = pRelObject.Table.FindField("pcECDe")
                        liPcSdD = pRelObject.Table.FindField("pcSdD")
                        liPcSdI = pRelObject.Table.FindField("pcSdI")
                        liPcSdH = pRelObject.Table.FindField("pcSdH")
                        liPcSdHi = pRelObject.Table.FindField("pcSdHi")
                        liPcSdDe = pRelObject.Table.FindField("pcSdDe")
                        liPcTNFr = pRelObject.Table.FindField("pcTNFr")
                        liPcTPFr = pRelObject.Table.FindField("pcTPFr")
                        liPcECFr = pRelObject.Table.FindField("pcECFr")
                        liPcSdFr = pRelObject.Table.FindField("pcSdFr")
                        liIrrig = pRelObject.Table.FindField("Irrig")
                        liSrDairyX = pRelObject.Table.FindField("srDairyX")
                        liSrSheepX = pRelObject.Table.FindField("srSheepX")
                        liSrBeefX = pRelObject.Table.FindField("srBeefX")
                        liSrDeerX = pRelObject.Table.FindField("srDeerX")
                        firstrun = False
                    End If

                    ' These assignments replace the stream values for the land-use, crop, load and
                    ' adjustment fields. Fields not listed here, such as flow, rain, slope, soil
                    ' and point sources, keep their stream-layer values.
                    scenReach = pRelObject.Value(liHydseq)
                    ScenDairy = pRelObject.Value(liDairy)
                    Inten_SB = pRelObject.Value(liInten)
                    Hill_SB = pRelObject.Value(liHill)
                    High_SB = pRelObject.Value(liHigh)
                    deer = pRelObject.Value(liDeer)
                    TussPast = pRelObject.Value(liOthAnim)
                    MAIZE = pRelObject.Value(liMaize)
                    Onions = pRelObject.Value(liOnions)
                    Potatoes = pRelObject.Value(liPotatoes)
                    KiwiFruit = pRelObject.Value(liKiwi)
                    Apples = pRelObject.Value(liApples)
                    Grapes = pRelObject.Value(liGrapes)
                    ExoticN = pRelObject.Value(liPlantFor)
                    NativeVeg = pRelObject.Value(liNatFor)
                    SageScrub = pRelObject.Value(liScrub)
                    Urban = pRelObject.Value(liUrban)
                    OtherArea = pRelObject.Value(liOther)
                    TussockArea = pRelObject.Value(liTussock)
                    OthPast = pRelObject.Value(liUngrPast)
                    ImpLoadN = pRelObject.Value(liImpLoadN)
                    ImpLoadP = pRelObject.Value(liImpLoadP)
                    SRdairy = pRelObject.Value(liSRdairy)
                    SRsheep = pRelObject.Value(liSRsheep)
                    SRbeef = pRelObject.Value(liSRbeef)
                    SRdeer = pRelObject.Value(liSRdeer)
                    pcTNdairy = pRelObject.Value(liPcTND)
                    pcTPdairy = pRelObject.Value(liPcTPD)
                    pcecdairy = pRelObject.Value(liPcECD)
                    pcTNinten = pRelObject.Value(liPcTNI)
                    pcTPinten = pRelObject.Value(liPcTPI)
                    pcecinten = pRelObject.Value(liPcECI)
                    pcTNhill = pRelObject.Value(liPcTNH)
                    pcTPhill = pRelObject.Value(liPcTPH)
                    pcechill = pRelObject.Value(liPcECH)
                    pcTNhigh = pRelObject.Value(liPcTNHi)
                    pcTPhigh = pRelObject.Value(liPcTPHi)
                    pcechigh = pRelObject.Value(liPcECHi)
                    pcTNdeer = pRelObject.Value(liPcTNDe)
                    pcTPdeer = pRelObject.Value(liPcTPDe)
                    pcecdeer = pRelObject.Value(liPcECDe)
                    pcSDdairy = pRelObject.Value(liPcSdD)
                    pcSDinten = pRelObject.Value(liPcSdI)
                    pcSDhill = pRelObject.Value(liPcSdH)
                    pcSDhigh = pRelObject.Value(liPcSdHi)
                    pcSdDeer = pRelObject.Value(liPcSdDe)
                    pcTNofor = pRelObject.Value(liPcTNFr)
                    pcTPofor = pRelObject.Value(liPcTPFr)
                    pcEcofor = pRelObject.Value(liPcECFr)
                    pcSDofor = pRelObject.Value(liPcSdFr)
                    Irrig = pRelObject.Value(liIrrig)
                    srDairyX = pRelObject.Value(liSrDairyX)
                    srSheepX = pRelObject.Value(liSrSheepX)
                    srBeefX = pRelObject.Value(liSrBeefX)
                    srDeerX = pRelObject.Value(liSrDeerX)

                    DairyArea = ScenDairy
                    ' The pcTNofor percentage of planted forest moves from forest to other
                    ' pasture. For example, ExoticN 100 with pcTNofor 30 adds 30 to OthPastArea
                    ' and leaves 70 in ForestArea.
                    OthPastArea = OthPast + TussPast + ExoticN * (pcTNofor / 100.0)
                    TussArea = TussockArea
                    ForestArea = NativeVeg + SageScrub + ExoticN * ((100.0 - pcTNofor) / 100.0)
                    Trees = ForestArea

                    ' In this branch neither remaining-area figure subtracts LakeSed. The ED
                    ' version subtracts Trees, which equals ForestArea.
                    pInCatAreaExNFixN = Upareagross - ForestArea - DairyArea - OthPastArea - Urban - TussArea - deer - Inten_SB - Hill_SB - High_SB
                    If (pInCatAreaExNFixN < 0.0) Then pInCatAreaExNFixN = 0.0

                    pInCatAreaExNFixED = Upareagross - DairyArea - deer - Inten_SB - Hill_SB - OthPastArea - Trees
                    If (pInCatAreaExNFixED < 0.0) Then pInCatAreaExNFixED = 0.0

                    ' NonPast is taken from this unweighted pasture sum before AgriPast is
                    ' replaced below, so the weighting does not change NonPast.
                    AgriPast = ScenDairy + deer + Inten_SB + Hill_SB + High_SB + OthPast + TussPast
                    NonPast = Upareagross - AgriPast
                    If (NonPast < 0.0) Then NonPast = 0.0

                    ' AgriPast is rebuilt with each livestock class scaled by its ec percentage,
                    ' while OthPast and TussPast count in full. For example, ScenDairy 200 at
                    ' pcecdairy 50 contributes 100.
                    AgriPast = ScenDairy * pcecdairy / 100.0 + deer * pcecdeer / 100.0 + Inten_SB * pcecinten / 100.0 + Hill_SB * pcechill / 100.0 + High_SB * pcechigh / 100.0 + OthPast + TussPast

                    pRelObject = Nothing
                End If

                k = k + 1

                ' The 95000 cap matches the arrays Upd_Sel5b fills from the model output. Going
                ' past it closes the file and aborts before CluesMod runs.
                If k > 95000 Then
                    MsgBox("Maximum number of reaches exceeded!")
                    g_abort = True
                    FileClose(1)
                    Exit Sub
                End If

                ' susip is written as 0 when g_overseer is set and as 1 otherwise.
                If g_overseer Then
                    susip = 0.0
                Else
                    susip = 1.0
                End If

                ' Values are written by position only, so inserting or moving one shifts every
                ' later column. g_Iscene gets its own column, so each row records whether scenario
                ' values were applied.
                WriteLine(1, Hydsequence, Reachtype, rmfnode, _
                                        rmtnode, Frac, Flow, _
                                        lenstout, ResLoadOut, Upareagross, NativeVeg, ExoticN, _
                                        SageScrub, Urban, DairyArea, _
                                        deer, Inten_SB, Hill_SB, _
                                        High_SB, OthPastArea, TussArea, _
                                        pInCatAreaExNFixN, Sedload, PsNload, _
                                        PsPload, ImpLoadN, ImpLoadP, _
                                        OthNonPast, TotalArea, pInCatAreaExNFixED, _
                                        ForestArea, Trees, AgriPast, _
                                        NonPast, PsEcoliLoad, Slope, _
                                        regcode, g_Iscene, MeanRain, _
                                        SoilOrder, Series, SoilText, _
                                        MAIZE, Onions, Potatoes, _
                                        KiwiFruit, Apples, Grapes, _
                                        basesed, LakeSed, pdNratio, pdPratio, _
                                        SRdairy, SRsheep, SRbeef, SRdeer, _
                                        pcTNdairy, pcTPdairy, pcecdairy, pcSDdairy, _
                                        pcTNinten, pcTPinten, pcecinten, pcSDinten, _
                                        pcTNhill, pcTPhill, pcechill, pcSDhill, _
                                        pcTNhigh, pcTPhigh, pcechigh, pcSDhigh, _
                                        pcTNdeer, pcTPdeer, pcecdeer, pcSdDeer, _
                                        pcTNofor, pcTPofor, pcEcofor, pcSDofor, _
                                        ProtDist, Irrig, _
                                        srDairyX, srSheepX, srBeefX, srDeerX, pcGW, _
                                        pcTNfrt, pcTPfrt, pcECfrt, _
                                        susip, stony, laketemp)

                pFeature = pEnumFeature.Next
            End If
        End While

        ' The file must be closed here so its contents are complete before CluesMod opens it by
        ' name.
        FileClose(1)

        GC.Collect()

        m_application.StatusBar.Message(0) = "Modelling Phase 2 ...(about 2 mins. max)" 'Officially, Modeling Phase 2.  Send message to user that the code is analyzing the input data and running the rSPARROW model.

        'Call CluesMod.dll for rsparrow analysis
        'read in "clues_modprep.txt file with all prepped snapshot data

        Dim sparrowin As String
        Dim sparrowinP As String
        Dim sparrowinE As String
        Dim sparrowinSsed As String

        ' CluesMod reads Clues_modprep.txt and is given these four paths, which RunMod sorts next.
        ' Nothing here checks that they were written.
        sparrowin = sPath & "sparrowIn.txt"
        sparrowinP = sPath & "sparrowInP.txt"
        sparrowinE = sPath & "sparrowInE.txt"
        sparrowinSsed = sPath & "sparrowInSeD.txt"

        'main model pass so model prepped output flows into C++ to run the rSPARROW NLoad model

        Call CluesMod(outstring, Len(outstring), sparrowin, Len(sparrowin), sparrowinP, Len(sparrowinP), sparrowinE, Len(sparrowinE), sparrowinSsed, Len(sparrowinSsed))

        Exit Sub

L0:
        ' The error message is followed by the NZReach of the last reach read. File 1 is closed
        ' and g_abort is set, so RunMod clears the trace and stops.
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES save_sel2")
        MsgBox(Str(NZReach))
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True
        FileClose(1)
        GC.Collect()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Loads the four model output files into parallel arrays and writes the values into every row
    ''' of the scenario table, matched by HYDSEQ. It then joins that table to the catchment layer
    ''' and renders the layer by the NLOAD field.
    ''' </summary>
    Private Sub Upd_Sel5b()

        Dim inFile As String
        Dim readString As String
        Dim reachno As Integer

        Dim Ncumload As Double
        Dim dNcYield As Double
        Dim dNConc As Double

        Dim strtReach As Integer
        Dim dOvrPLoss As Double

        Dim Pcumload As Double
        Dim dOutput As Double
        Dim dFWE As Double
        Dim dCFS As Double
        Dim dOfFte As Double
        Dim dOthEnrgy As Double
        Dim dDGHG As Double
        Dim dRatesTx As Double
        Dim dEnergy As Double
        Dim dTransp As Double
        Dim dProtein As Double
        Dim dGDP As Double
        Dim dFTE As Double
        Dim dFossFuel As Double
        Dim dTGHG As Double
        Dim dOvrNLoss As Double
        Dim dPcYield As Double
        Dim dPConc As Double
        Dim reachArea As Double

        Dim e1load As Double
        Dim e2load As Double
        Dim sedload1 As Double
        Dim sedload2 As Double

        Dim p As Integer
        Dim tempreach As Integer

        Dim pMap As IMap
        Dim pDoc As IMxDocument

        m_application = My.ArcMap.Application

        pDoc = m_application.Document
        pMap = pDoc.FocusMap

        ' The arrays hold indexes 0 to 95000. The readers below start storing at index 1, so the
        ' 95000-row cap in save_sel2b keeps every record in range.
        Dim aReach(95000) As Integer
        Dim aNload(95000) As Double
        Dim aPload(95000) As Double
        Dim aNcyield(95000) As Double
        Dim aPcyield(95000) As Double
        Dim aOvrNLoss(95000) As Double
        Dim aOvrPLoss(95000) As Double
        Dim aNyield(95000) As Double
        Dim aPyield(95000) As Double
        Dim aStrtReach(95000) As Integer
        Dim aEcoli(95000) As Double
        Dim aEcoliYld(95000) As Double
        Dim aSed(95000) As Double
        Dim aSedYield(95000) As Double
        Dim aNconc(95000) As Double
        Dim aPconc(95000) As Double
        Dim aCFS(95000) As Double
        Dim aGDP(95000) As Double
        Dim aFTE(95000) As Double
        Dim aOutput(95000) As Double
        Dim aFWE(95000) As Double
        Dim aOF_FTE(95000) As Double
        Dim aFossFuel(95000) As Double
        Dim aOthEnrgy(95000) As Double
        Dim aDGHG(95000) As Double
        Dim aTGHG(95000) As Double
        Dim aTransp(95000) As Double
        Dim aRatesTx(95000) As Double
        Dim aEnergy(95000) As Double
        Dim aProtein(95000) As Double

        Dim pFeatLayer As IFeatureLayer

        Dim layerName As String

        On Error GoTo L0

        Dim sPath As String
        sPath = Environment.CurrentDirectory & "\"

        Dim pStepProgressor2 As IStepProgressor
        pStepProgressor2 = m_application.StatusBar.ProgressBar

        pStepProgressor2.Message = ("Updating...")
        pStepProgressor2.MaxRange = 100
        pStepProgressor2.MinRange = 0
        pStepProgressor2.StepValue = 0
        pStepProgressor2.Position = 0
        pStepProgressor2.Show()

        '*****for N load
        inFile = sPath & "sparrowOut.txt"
        ' Two leading fields are discarded as header, then each record is four values: reach
        ' number, load, yield and concentration.
        FileOpen(1, inFile, OpenMode.Input)
        Input(1, readString)
        Input(1, readString)
        p = 0
        While Not EOF(1)
            Input(1, reachno)
            Input(1, Ncumload)
            Input(1, dNcYield)
            Input(1, dNConc)
            ' p counts records, so aReach(1) to aReach(p) hold the reach numbers in file order.
            p = p + 1
            aReach(p) = reachno
            aNload(p) = Ncumload
            aNcyield(p) = dNcYield
            aNconc(p) = dNConc
        End While
        FileClose(1)

        'for P load
        inFile = sPath & "sparrowOutP.txt"
        FileOpen(1, inFile, OpenMode.Input)
        ' One leading field is discarded, then 22 values are read per record. The reach number
        ' read here is not compared with aReach: record n of this file is taken to be the same
        ' reach as record n of sparrowOut.txt.
        Input(1, readString)
        tempreach = 0
        While Not EOF(1)

            Input(1, reachno)

            Input(1, Pcumload)
            Input(1, dOutput)
            Input(1, dFWE)

            Input(1, dCFS)
            Input(1, dGDP)
            Input(1, dOfFte)

            Input(1, dFTE)
            Input(1, dFossFuel)
            Input(1, dOthEnrgy)

            Input(1, dDGHG)
            Input(1, dTGHG)
            Input(1, dTransp)

            Input(1, dRatesTx)
            Input(1, dEnergy)
            Input(1, dProtein)

            Input(1, dOvrNLoss)
            Input(1, dOvrPLoss)
            Input(1, reachArea)
            Input(1, dPcYield)
            Input(1, dPConc)
            Input(1, strtReach)

            tempreach = tempreach + 1
            aPload(tempreach) = Pcumload
            aOutput(tempreach) = dOutput
            aFWE(tempreach) = dFWE
            aCFS(tempreach) = dCFS
            aGDP(tempreach) = dGDP
            aOF_FTE(tempreach) = dOfFte
            aFTE(tempreach) = dFTE
            aFossFuel(tempreach) = dFossFuel
            aOthEnrgy(tempreach) = dOthEnrgy
            aDGHG(tempreach) = dDGHG
            aTGHG(tempreach) = dTGHG
            aTransp(tempreach) = dTransp
            aRatesTx(tempreach) = dRatesTx
            aEnergy(tempreach) = dEnergy
            aProtein(tempreach) = dProtein
            aOvrNLoss(tempreach) = dOvrNLoss
            aOvrPLoss(tempreach) = dOvrPLoss
            ' Each yield is the load times 1000 divided by the area over 10000. For example, load
            ' 2 with reachArea 1,000,000 gives 2000 / 100 = 20. The N yield uses aNload at the
            ' same index, so sparrowOut.txt must be read first. A zero reachArea gives an infinite
            ' or NaN Double rather than an error.
            aPyield(tempreach) = Pcumload * 1000 / (reachArea / 10000)
            aNyield(tempreach) = aNload(tempreach) * 1000 / (reachArea / 10000)
            aPcyield(tempreach) = dPcYield
            aPconc(tempreach) = dPConc
            aStrtReach(tempreach) = strtReach

        End While

        FileClose(1)


        inFile = sPath & "sparrowOutE.txt"
        FileOpen(1, inFile, OpenMode.Input)
        ' Two header fields are discarded, then three values per record. p is reset so these
        ' arrays line up by position with the earlier ones.
        Input(1, readString)
        Input(1, readString)
        p = 0

        While Not EOF(1)
            Input(1, reachno)
            Input(1, e1load)
            Input(1, e2load)
            p = p + 1
            aEcoli(p) = e1load
            aEcoliYld(p) = e2load
        End While
        FileClose(1)

        inFile = sPath & "sparrowOutSeD.txt"
        FileOpen(1, inFile, OpenMode.Input)

        ' This file has the same layout. After this loop p holds its record count, and that count
        ' bounds the search below.
        Input(1, readString)
        Input(1, readString)
        p = 0
        While Not EOF(1)
            Input(1, reachno)
            Input(1, sedload1)
            Input(1, sedload2)
            p = p + 1
            aSed(p) = sedload1
            aSedYield(p) = sedload2
        End While
        FileClose(1)

        '''Get the scene name and set g_Iscene to on
        Dim pLyr2 As ILayer = Nothing
        Dim sceneTable As String
        sceneTable = g_sceneName
        layerName = "catchment"
        Dim pWorkspace2 As IWorkspace2

        Dim index As Integer
        Dim pTable As ITable
        Dim pQueryFilter As IQueryFilter
        Dim RowCount As Integer
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim querystr As String
        '**************************************************************************************

        For index = 0 To pMap.LayerCount - 1
            If pMap.Layer(index).Name = layerName Then
                pLyr2 = pMap.Layer(index)
                Exit For
            End If
        Next index
        pWorkspace2 = CType(pLyr2, IDataset).Workspace
        If pWorkspace2 Is Nothing Then
            MsgBox("cannot find workspace", MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If
        pTable = CType(pWorkspace2, IFeatureWorkspace).OpenTable(sceneTable)

        If pTable Is Nothing Then
            MsgBox("Scenario does not exist..create one", MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End If

        ' The scenario table is added to the table of contents so its updated fields can be opened
        ' directly.
        Add_Table_TOC(pTable)

        pQueryFilter = New QueryFilter

        ' The filter matches every row with a non-negative OID. RowCount is used only to scale the
        ' progress percentage.
        querystr = "OID >= 0"
        pQueryFilter.WhereClause = querystr
        RowCount = pTable.RowCount(pQueryFilter)

        ' The update cursor has recycling off, so each NextRow returns its own row object, which
        ' UpdateRow then writes back.
        pCursor = pTable.Update(pQueryFilter, False)

        Dim NLOAD_IND As Integer, OUTPUT_IND As Integer, FWE_IND As Integer, CFS_IND As Integer
        Dim GDP_IND As Integer, OF_FTE_IND As Integer, FTE_IND As Integer
        Dim Fossil_Energy As Integer, Other_Energy As Integer, Energy As Integer
        Dim PROTEIN_IND As Integer, DIR_GHG_IND As Integer, TOT_GHG_IND As Integer
        Dim TRANSP_IND As Integer, RATES_IND As Integer, OVRNLOSS_IND As Integer
        Dim OVRPLOSS_IND As Integer, PLOAD_IND As Integer, NYIELD_IND As Integer
        Dim PYIELD_IND As Integer, STRTREACH_IND As Integer, ECOLI_IND As Integer
        Dim ECOLIYLD_IND As Integer, NCYIELD_IND As Integer, PCYIELD_IND As Integer
        Dim SED_IND As Integer, SEDYIELD_IND As Integer, NCONC_IND As Integer
        Dim PCONC_IND As Integer, hydsequence_index As Integer

        ' Result field indexes are looked up once. A missing field gives -1, and the first write
        ' to it raises into L0 with the cursor still open until ReleaseCursor there.
        NLOAD_IND = pCursor.Fields.FindField("NLOAD")
        OUTPUT_IND = pCursor.Fields.FindField("OUTPUT")

        FWE_IND = pCursor.Fields.FindField("FWE")
        CFS_IND = pCursor.Fields.FindField("CFS")
        GDP_IND = pCursor.Fields.FindField("GDP")
        OF_FTE_IND = pCursor.Fields.FindField("OF_FTE")
        FTE_IND = pCursor.Fields.FindField("FTE")
        Fossil_Energy = pCursor.Fields.FindField("Foss_Fuel")
        Other_Energy = pCursor.Fields.FindField("Oth_Enrgy")
        Energy = pCursor.Fields.FindField("Energy")
        PROTEIN_IND = pCursor.Fields.FindField("Protein")
        DIR_GHG_IND = pCursor.Fields.FindField("D_GHG")
        TOT_GHG_IND = pCursor.Fields.FindField("T_GHG")
        TRANSP_IND = pCursor.Fields.FindField("Transp")
        RATES_IND = pCursor.Fields.FindField("RatesTx")
        OVRNLOSS_IND = pCursor.Fields.FindField("OVRNLOSS")
        OVRPLOSS_IND = pCursor.Fields.FindField("OVRPLOSS")
        PLOAD_IND = pCursor.Fields.FindField("PLOAD")
        NYIELD_IND = pCursor.Fields.FindField("NYIELD")
        PYIELD_IND = pCursor.Fields.FindField("PYIELD")
        STRTREACH_IND = pCursor.Fields.FindField("STRTREACH")
        ECOLI_IND = pCursor.Fields.FindField("ECOLI")
        ECOLIYLD_IND = pCursor.Fields.FindField("ECOLIYLD")

        NCYIELD_IND = pCursor.Fields.FindField("NCYIELD")
        PCYIELD_IND = pCursor.Fields.FindField("PCYIELD")
        SED_IND = pCursor.Fields.FindField("SED")
        SEDYIELD_IND = pCursor.Fields.FindField("SEDYIELD")
        NCONC_IND = pCursor.Fields.FindField("NCONC")
        PCONC_IND = pCursor.Fields.FindField("PCONC")

        hydsequence_index = pCursor.Fields.FindField("HYDSEQ")

        Dim hydsequence As Integer
        Dim key As Integer
        Dim n As Integer
        Dim s As Short

        n = 0
        pRow = pCursor.NextRow

        While Not pRow Is Nothing

            n = n + 1
            ' Example: row 37 of 740 gives s = 5, so the bar moves to 5.
            s = CShort(Int(n / RowCount * 100))
            If s Mod 5 = 0 Then
                m_application.StatusBar.ProgressBar.Position = s
            End If
            hydsequence = pRow.Value(hydsequence_index)
            ' Every result field is first set to -0.1. A row whose reach is not in the model
            ' output is then marked instead of keeping values from an earlier run.
            pRow.Value(NLOAD_IND) = -0.1
            pRow.Value(OUTPUT_IND) = -0.1
            pRow.Value(FWE_IND) = -0.1
            pRow.Value(CFS_IND) = -0.1

            pRow.Value(GDP_IND) = -0.1
            pRow.Value(OF_FTE_IND) = -0.1
            pRow.Value(FTE_IND) = -0.1

            pRow.Value(Fossil_Energy) = -0.1
            pRow.Value(Other_Energy) = -0.1
            pRow.Value(Energy) = -0.1

            pRow.Value(PROTEIN_IND) = -0.1
            pRow.Value(DIR_GHG_IND) = -0.1
            pRow.Value(TOT_GHG_IND) = -0.1

            pRow.Value(TRANSP_IND) = -0.1
            pRow.Value(RATES_IND) = -0.1
            pRow.Value(OVRNLOSS_IND) = -0.1

            pRow.Value(OVRPLOSS_IND) = -0.1
            pRow.Value(PLOAD_IND) = -0.1
            pRow.Value(NYIELD_IND) = -0.1

            pRow.Value(PYIELD_IND) = -0.1
            pRow.Value(STRTREACH_IND) = -0.1
            pRow.Value(ECOLI_IND) = -0.1

            pRow.Value(NCYIELD_IND) = -0.1
            pRow.Value(PCYIELD_IND) = -0.1

            pRow.Value(SED_IND) = -0.1
            pRow.Value(SEDYIELD_IND) = -0.1
            pRow.Value(NCONC_IND) = -0.1

            pRow.Value(PCONC_IND) = -0.1
            pRow.Value(ECOLIYLD_IND) = -0.1

            ' Searches aReach for the row's HYDSEQ, bounded by p. A binary search needs aReach in
            ' ascending order. A key of 0 or less keeps the -0.1 values. A found key indexes every
            ' array, so all four output files must list the same reaches in the same order.
            key = ModUtils.BinarySearch(aReach, hydsequence, p)
            If key <= 0 Then
            Else
                pRow.Value(NLOAD_IND) = aNload(key)
                pRow.Value(OUTPUT_IND) = aOutput(key)
                pRow.Value(FWE_IND) = aFWE(key)

                pRow.Value(CFS_IND) = aCFS(key)
                pRow.Value(GDP_IND) = aGDP(key)
                pRow.Value(OF_FTE_IND) = aOF_FTE(key)

                pRow.Value(FTE_IND) = aFTE(key)
                pRow.Value(Fossil_Energy) = aFossFuel(key)
                pRow.Value(Other_Energy) = aOthEnrgy(key)

                pRow.Value(Energy) = aEnergy(key)
                pRow.Value(PROTEIN_IND) = aProtein(key)
                pRow.Value(DIR_GHG_IND) = aDGHG(key)

                pRow.Value(TOT_GHG_IND) = aTGHG(key)

                pRow.Value(TRANSP_IND) = aTransp(key)
                pRow.Value(RATES_IND) = aRatesTx(key)

                pRow.Value(OVRNLOSS_IND) = aOvrNLoss(key)
                pRow.Value(OVRPLOSS_IND) = aOvrPLoss(key)

                pRow.Value(PLOAD_IND) = aPload(key)
                pRow.Value(NYIELD_IND) = aNyield(key)
                pRow.Value(PYIELD_IND) = aPyield(key)

                pRow.Value(STRTREACH_IND) = aStrtReach(key)
                pRow.Value(ECOLI_IND) = aEcoli(key)
                pRow.Value(ECOLIYLD_IND) = aEcoliYld(key)

                pRow.Value(NCYIELD_IND) = aNcyield(key)
                pRow.Value(PCYIELD_IND) = aPcyield(key)
                pRow.Value(SED_IND) = aSed(key)

                pRow.Value(SEDYIELD_IND) = aSedYield(key)
                pRow.Value(NCONC_IND) = aNconc(key)
                pRow.Value(PCONC_IND) = aPconc(key)

            End If

            pCursor.UpdateRow(pRow)
            pRow = pCursor.NextRow
        End While
        ' Flush commits the buffered row updates before the cursor is released. L0 also releases
        ' it if the update fails.
        pCursor.Flush()
        ReleaseCursor(pCursor)
        pCursor = Nothing

        Dim pFeatureLayerDisplay As IDisplayRelationshipClass
        Dim pFeatureClass As IFeatureClass
        Dim pMemoryRelFact As IMemoryRelationshipClassFactory
        Dim pRelClass As IRelationshipClass
        Dim pGxFile As IGxFile
        Dim pRenderLayer As IGeoFeatureLayer

        Dim layerindex As Short
        Dim pFeatLayer1 As IFeatureLayer

        pMemoryRelFact = New MemoryRelationshipClassFactory
        pGxFile = New GxLayer

        ' The streams layer's legend groups and the layer itself are hidden, leaving the catchment
        ' layer to show the results.
        layerName = "streams"
        layerindex = GetLayerByNumber(pMap, layerName)
        pFeatLayer1 = pMap.Layer(layerindex)

        pFeatureClass = pFeatLayer1.FeatureClass
        pRelClass = pMemoryRelFact.Open("stream_join", pFeatureClass, "NZREACH", pTable, "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

        pFeatureLayerDisplay = pFeatLayer1
        pFeatLayer = GetFeatureLayer(layerName)
        Dim pLegendGroup2 As ILegendGroup = Nothing
        Dim pLegendInfo As ILegendInfo

        pLegendGroup2 = New LegendGroup

        pLegendInfo = pFeatLayer
        Dim k1 As Integer

        For k1 = 0 To CShort(pLegendInfo.LegendGroupCount) - 1

            pLegendInfo.LegendGroup(k1).Visible = False
        Next k1

        pFeatLayer.Visible = False

        layerName = "catchment"
        layerindex = GetLayerByNumber(pMap, layerName)
        Dim pGeoLayer As IGeoFeatureLayer
        pGeoLayer = pMap.Layer(layerindex)
        pFeatLayer1 = pMap.Layer(layerindex)
        pFeatureClass = pFeatLayer1.FeatureClass
        ' The catchment features are joined to the scenario table by NZREACH, although the rows
        ' were updated by HYDSEQ above. The earlier join is cleared first so only this left outer
        ' join stays.
        pRelClass = pMemoryRelFact.Open("cat_join", pFeatureClass, "NZREACH", pTable, "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)
        pFeatureLayerDisplay = pFeatLayer1
        pFeatureLayerDisplay.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        pFeatureLayerDisplay.DisplayRelationshipClass(pRelClass, esriJoinType.esriLeftOuterJoin)

        'set global display type
        g_DispTyp = "poly"
        ' These display globals and the form's radio button record that the map now shows the
        ' N-load polygon view for this scenario.
        m_frm.RadioButton2.Checked = True
        g_CurMap = "N load - " & g_sceneName

        pGxFile = New GxLayer
        Dim renderfile As String

        ' The renderer is copied from catchmentN.lyr in the working directory. Its class-break
        ' field then points at the joined column, which is prefixed with the table name; for
        ' example, a scenario named S1 gives S1.NLOAD.
        renderfile = sPath & "catchmentN.lyr"
        pGxFile.Path = renderfile
        pRenderLayer = CType(pGxFile, IGxLayer).Layer

        pGeoLayer.Renderer = pRenderLayer.Renderer
        CType(pGeoLayer.Renderer, IClassBreaksRenderer).Field = g_sceneName & ".NLOAD"
        pGeoLayer.Visible = True

        m_application.StatusBar.ProgressBar.Hide()
        m_application.StatusBar.Message(0) = "Update complete..."

        ' The source tables are built after the map update, so the status bar reports completion
        ' before these calls finish.
        Create_sourcetableN()
        Create_sourcetableP()
        Create_sourcetableSed()

        pDoc.ActiveView.Refresh()

        pDoc.UpdateContents()
        GC.Collect()

        Exit Sub

L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES update5")
        ' The cursor may still be open when an error lands here, and file 1 may be one of the
        ' output files, so both are released before returning.
        ReleaseCursor(pCursor)

        m_application.StatusBar.ProgressBar.Hide()
        FileClose(1)
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Wraps the table in a new StandaloneTable and adds it to the focus map's table collection so
    ''' it shows in the table of contents. On error it reports the message and hides the progress
    ''' bar.
    ''' </summary>
    Private Sub Add_Table_TOC(ByRef pTable As ITable)

        Dim pStandaloneTable As IStandaloneTable
        Dim pDoc As IMxDocument, pMap As IMap

        m_application = My.ArcMap.Application

        pDoc = m_application.Document
        pMap = pDoc.FocusMap

        On Error GoTo L0

        pStandaloneTable = New StandaloneTable
        pStandaloneTable.Table = pTable

        CType(pMap, IStandaloneTableCollection).AddStandaloneTable(pStandaloneTable)
        pDoc.UpdateContents()

        Exit Sub

L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES Add_Table_Toc")
        m_application.StatusBar.ProgressBar.Hide()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Clears flags, trace results and the map selection from the utility network extension.
    ''' Barriers are left in place.
    ''' </summary>
    Private Sub clearTraces3()

        'clears all trace results

        Dim pUtilityNetworkAnalysisExt As INetworkAnalysisExt
        Dim pUtilityNetworkAnalysisExtResults As INetworkAnalysisExtResults
        Dim sUID As New UID
        Dim pMap As IMap

        m_application = My.ArcMap.Application

        On Error GoTo L0

        Dim pDoc As IMxDocument
        pDoc = m_application.Document
        pMap = pDoc.FocusMap

        sUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"

        ' The extension is looked up by ProgID and stored in the shared
        ' m_pUtilityNetworkAnalysisExt that RunMod and save_sel2b read. If it is not found, the
        ' method reports this and stops before clearing anything.
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(sUID)
        If m_pUtilityNetworkAnalysisExt Is Nothing Then
            MsgBox("no network")
            Exit Sub
        End If

        pUtilityNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt
        pUtilityNetworkAnalysisExtResults = pUtilityNetworkAnalysisExt
        CType(pUtilityNetworkAnalysisExt, INetworkAnalysisExtFlags).ClearFlags()

        pUtilityNetworkAnalysisExtResults.ClearResults()
        pMap.ClearSelection()
        pDoc.ActiveView.Refresh()
        GC.Collect()
        Exit Sub

L0:
        MsgBox("Error in ClearTraces3" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")

    End Sub

End Class
