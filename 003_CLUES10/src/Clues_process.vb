' Runs the CLUES reach model over the reaches traced on the ArcMap utility network and writes the
' results back to a scenario table. RunMod traces from the current flags and turns the result into
' a map selection. It then calls save_sel2b, which writes each selected complex edge to
' Clues_modprep.txt, taking land-use values from the scenario table when g_sceneName is not
' "default", and hands that file to CluesMod. RunMod next sorts each of the four input files with
' mySortS and runs rSparrowN, rsparrowP, rSparrowE and rSparrowS on them. Upd_Sel5b reads the four
' output files, matches their rows to scenario table rows by HYDSEQ, and joins and symbolises that
' table on the catchment layer. All files are in the working directory set from g_path, and the
' steps share state through globals such as g_abort, g_sceneName and m_pUtilityNetworkAnalysisExt.
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.DataSourcesFile


''' <summary>
''' Holds the ArcMap application and the menu form; everything else it uses lives in globals shared
''' with the rest of the program.
''' </summary>
Public Class Clues_Process

    ''' <summary>
    ''' Assigned in RunMod, Upd_Sel5b and Add_Table_TOC. save_sel2b and clearTraces3 read it without
    ''' assigning it, so they need an earlier call that set it.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' Upd_Sel5b sets RadioButton2 on this form, so the Form passed to New has to be a CluesMenu
    ''' for the assignment and that call to work.
    ''' </summary>
    Private m_frm As CluesMenu

    ''' <summary>
    ''' Only stores the form; the application is fetched later, when RunMod runs.
    ''' </summary>
    Public Sub New(ByRef p_form As Form)
        MyBase.New()

        Me.m_frm = p_form
    End Sub

    ''' <summary>
    ''' Each path is passed ByVal with its length in the next Integer, taken from Len. A Declare
    ''' with neither Ansi nor Unicode marshals these strings as ANSI. save_sel2b calls this with
    ''' Clues_modprep.txt first, then the four file names that RunMod later sorts.
    ''' </summary>
    Public Declare Sub CluesMod Lib "CluesMod.dll" (ByVal inFile As String, ByVal inFile_len As Integer, _
        ByVal outfile1 As String, ByVal outFile1_len As Integer, ByVal outfile2 As String, ByVal outFile2_len As Integer, _
        ByVal outfile3 As String, ByVal outFile3_len As Integer, ByVal outfile4 As String, ByVal outFile4_len As Integer)

    ''' <summary>
    ''' RunMod passes an input file, the name for its sorted copy and a column count; the count goes
    ''' through the ByRef Nvar slot.
    ''' </summary>
    Public Declare Sub mySortS Lib "mySortS.dll" (ByVal inFile As String, ByVal inFile_len As Integer, _
    ByVal outFile As String, ByVal outFile_len As Integer, ByRef Nvar As Integer)

    ''' <summary>
    ''' Same argument pattern for all four model routines: input file, parameter file and output
    ''' file, each followed by its length, then ByRef counts.
    ''' </summary>
    Public Declare Sub rSparrowN Lib "rSparrowN.dll" (ByVal inFile As String, ByVal inFile_len As Integer, _
      ByVal paramFile As String, ByVal paramFile_len As Integer, _
    ByVal outFile As String, ByVal outFile_len As Integer, ByRef nsource As Integer, ByRef ndeliver As Integer)

    Public Declare Sub rSparrowE Lib "rSparrowE.dll" (ByVal inFile As String, ByVal inFile_len As Integer, _
           ByVal paramFile As String, ByVal paramFile_len As Integer, _
           ByVal outFile As String, ByVal outFile_len As Integer, ByRef nsource As Integer, ByRef ndeliver As Integer)

    ''' <summary>
    ''' Differs from the others only by the extra ByRef count; RunMod passes ndeliv there.
    ''' </summary>
    Public Declare Sub rsparrowP Lib "rsparrowP.dll" (ByVal inFile As String, ByVal inFile_len As Integer, _
              ByVal paramFile As String, ByVal paramFile_len As Integer, _
       ByVal outFile As String, ByVal outFile_len As Integer, ByRef nsource As Integer, _
       ByRef ndeliver As Integer, ByRef ndisplay As Integer)

    Public Declare Sub rSparrowS Lib "rSparrowS.dll" (ByVal inFile As String, ByVal inFile_len As Integer, _
           ByVal paramFile As String, ByVal paramFile_len As Integer, _
           ByVal outFile As String, ByVal outFile_len As Integer, ByRef nsource As Integer, ByRef ndeliver As Integer)

    ''' <summary>
    ''' The whole modelling run: trace, then select, then save_sel2b, then sort and run each model,
    ''' then Upd_Sel5b. It relies on m_pUtilityNetworkAnalysisExt already holding the utility
    ''' network extension, as clearTraces3 sets it.
    ''' </summary>
    Public Sub RunMod()
        'recurse through source sinks downstream and attribute with sed flux
        On Error GoTo L0
        m_application = My.ArcMap.Application

        ' Every file name below is built from Environment.CurrentDirectory, so this line decides
        ' where the prep, input, parameter, output and .lyr files are read and written.
        Directory.SetCurrentDirectory(g_path)

        Dim pFlags As INetworkAnalysisExtFlags
        Dim pBarriers As INetworkAnalysisExtBarriers
        Dim pTraceResolver As ITraceFlowSolverGEN
        Dim pFEleEnumNetEID As IEnumNetEID
        Dim pEleEnumNetEID As IEnumNetEID
        Dim pTraceTasks As ITraceTasks
        Dim pFlowElements As esriFlowElements
        Dim pExtTasksExec As INetworkAnalysisExt
        Dim pEnumNetEIDBuilder As IEnumNetEIDBuilder
        Dim pNetResults As INetworkAnalysisExtResults
        Dim bFindEnds As Boolean
        Dim pMap As IMap
        Dim pActiveView As IActiveView
        Dim pMxDocument As IMxDocument = m_application.Document
        pMap = pMxDocument.FocusMap
        ' g_Iscene starts at 0 for the default scenario. save_sel2b sets it to 1 when a scenario
        ' table is used and writes it into every prep row.
        g_Iscene = 0
        g_pConv = 1
        ' Same folder as g_path after SetCurrentDirectory, with a trailing backslash so file names
        ' can be appended directly.
        Dim g_trim As String = Environment.CurrentDirectory + "\"

        Dim progPath As String = Environment.CurrentDirectory
        ' Points the DLL search at the working directory, since the Declare statements name bare
        ' DLL files.
        SetDllDirectoryA(progPath)

        'Set step progressor
        Dim m_pStepPro As IStepProgressor = m_application.StatusBar.ProgressBar
        m_pStepPro.Message = Trim("Modelling ...")
        m_pStepPro.MaxRange = 100
        m_pStepPro.MinRange = 0
        m_pStepPro.StepValue = 10
        m_pStepPro.Position = 0
        m_pStepPro.Show()
        ' If no trace solver can be set up, the run stops here without modelling.
        pTraceResolver = UTIL_CoreTraceSetup()
        If pTraceResolver Is Nothing Then
            Exit Sub
        End If
        m_application.StatusBar.ProgressBar.Step()


        pTraceTasks = m_pUtilityNetworkAnalysisExt
        ' The extension's TraceEnds setting chooses between finding only the end elements of the
        ' connected flow and finding all connected elements.
        bFindEnds = pTraceTasks.TraceEnds

        pFlowElements = pTraceTasks.TraceFlowElements

        'get elements
        'trace end junctions
        If bFindEnds Then
            ' Junction results come back in pEleEnumNetEID and edge results in pFEleEnumNetEID;
            ' either may be Nothing when nothing is found.
            pTraceResolver.FindFlowEndElements(esriFlowMethod.esriFMConnected, _
                                pFlowElements, pEleEnumNetEID, pFEleEnumNetEID)
        Else
            pTraceResolver.FindFlowElements _
                         (esriFlowMethod.esriFMConnected, pFlowElements, _
                          pEleEnumNetEID, pFEleEnumNetEID)
        End If
        m_application.StatusBar.ProgressBar.Step()

        pExtTasksExec = m_pUtilityNetworkAnalysisExt

        m_application.StatusBar.ProgressBar.Step()
        ' A missing result is replaced by an empty enumeration bound to the current network, so
        ' CreateSelection always gets two valid inputs.
        If pEleEnumNetEID Is Nothing Then
            pEnumNetEIDBuilder = New EnumNetEIDArray
            pEnumNetEIDBuilder.Network = pExtTasksExec.CurrentNetwork.Network
            pEnumNetEIDBuilder.ElementType = esriElementType.esriETJunction
            m_pResultJunctions = pEnumNetEIDBuilder
        Else
            m_pResultJunctions = pEleEnumNetEID
        End If

        m_application.StatusBar.ProgressBar.Step()
        If pFEleEnumNetEID Is Nothing Then
            pEnumNetEIDBuilder = New EnumNetEIDArray
            pEnumNetEIDBuilder.Network = pExtTasksExec.CurrentNetwork.Network
            pEnumNetEIDBuilder.ElementType = esriElementType.esriETEdge
            m_pResultEdges = pEnumNetEIDBuilder
        Else
            m_pResultEdges = pFEleEnumNetEID
        End If
        m_application.StatusBar.ProgressBar.Step()

        pNetResults = m_pUtilityNetworkAnalysisExt
        ' Earlier results are cleared and results are forced to become a selection. save_sel2b
        ' reads its reaches from the map's FeatureSelection, so the trace only reaches the model
        ' through this selection.
        pNetResults.ClearResults()
        pNetResults.ResultsAsSelection = True

        If pNetResults.ResultsAsSelection Then
            pNetResults.CreateSelection(m_pResultJunctions, m_pResultEdges)
            ' Writes the prep file and makes the four model input files. It sets g_abort on no
            ' selection, a missing scenario table, too many reaches or any error.
            save_sel2b()

            m_application.StatusBar.ProgressBar.Hide()
            ' On abort, results, flags, barriers, selection and the current tool are all reset, so
            ' the map returns to a clean state before exiting.
            If g_abort = True Then
                pNetResults.ClearResults()
                pFlags = pExtTasksExec
                pFlags.ClearFlags()
                pBarriers = pExtTasksExec
                pBarriers.ClearBarriers()
                pMap.ClearSelection()
                m_application.CurrentTool = Nothing
                pMxDocument.ActiveView.Refresh()
                Exit Sub
            End If
            Dim infile, outFile, parmFile As String
            Dim ndeliv, Nvar, nsource, Ncols As Integer
            Dim m_pStepProE As IStepProgressor = m_application.StatusBar.ProgressBar
            m_pStepProE.Message = "Modelling Phase 3.."
            m_pStepProE.MaxRange = 100
            m_pStepProE.MinRange = 0
            m_pStepProE.StepValue = 10
            m_pStepProE.Position = 0
            m_pStepProE.Show()

            m_application.StatusBar.ProgressBar.Step()
            ' Each model stage follows the same order: sort the input into a *S.txt copy with
            ' mySortS, then run the model on the sorted copy with its spParam file.
            infile = g_trim & "sparrowIn.txt"
            outFile = g_trim & "sparrowInS.txt"

            ' Column count for the sorted file: 6 + 19 + 2 + 4 = 31.
            Nvar = 19
            nsource = 2
            Ncols = 6 + Nvar + nsource + 4
            mySortS(infile, Len(infile), outFile, Len(outFile), Ncols)
            infile = g_trim & "sparrowInS.txt"
            outFile = g_trim & "sparrowOut.txt"
            parmFile = g_trim & "spParamN.txt"
            ' Writes sparrowOut.txt, which Upd_Sel5b reads first and whose reach numbers become
            ' the lookup keys for all results.
            rSparrowN(infile, Len(infile), parmFile, Len(parmFile), outFile, Len(outFile), Nvar, nsource)

            infile = g_trim & "sparrowInP.txt"
            outFile = g_trim & "sparrowInPS.txt"
            Nvar = 8
            nsource = 2
            ndeliv = 16
            ' Column count here is 7 + 8 + 2 + 16 + 8 = 41.
            Ncols = 7 + Nvar + nsource + ndeliv + 8
            mySortS(infile, Len(infile), outFile, Len(outFile), Ncols)
            infile = g_trim & "sparrowInPS.txt"
            outFile = g_trim & "sparrowOutP.txt"
            parmFile = g_trim & "spParamP.txt"
            ' Output sparrowOutP.txt carries the 22-value records that Upd_Sel5b reads second.
            rsparrowP(infile, Len(infile), parmFile, Len(parmFile), outFile, Len(outFile), Nvar, nsource, ndeliv)

            infile = g_trim & "sparrowInE.txt"
            outFile = g_trim & "sparrowInES.txt"
            Nvar = 4
            nsource = 3
            ' Column count here is 5 + 4 + 3 = 12.
            Ncols = 5 + Nvar + nsource
            mySortS(infile, Len(infile), outFile, Len(outFile), Ncols)
            infile = g_trim & "sparrowInES.txt"
            outFile = g_trim & "sparrowOutE.txt"
            parmFile = g_trim & "spParamE.txt"
            rSparrowE(infile, Len(infile), parmFile, Len(parmFile), outFile, Len(outFile), Nvar, nsource)

            infile = g_trim & "sparrowInSeD.txt"
            outFile = g_trim & "sparrowInSSeD.txt"
            Nvar = 2
            nsource = 5
            ' Column count here is 5 + 2 + 5 = 12.
            Ncols = 5 + Nvar + nsource
            mySortS(infile, Len(infile), outFile, Len(outFile), Ncols)
            infile = g_trim & "sparrowInSSeD.txt"
            outFile = g_trim & "sparrowOutSeD.txt"
            parmFile = g_trim & "spParamS.txt"
            ' Nvar and nsource are set again before the model call, so rSparrowS receives 2 and 4.
            ' The sort above used 5 for nsource.
            Nvar = 2
            nsource = 4
            rSparrowS(infile, Len(infile), parmFile, Len(parmFile), outFile, Len(outFile), Nvar, nsource)

            m_application.StatusBar.ProgressBar.Step()

            ' The trace results are cleared before the table update, so the map draws the joined
            ' results rather than the trace.
            pNetResults.ClearResults()
            pFlags = pExtTasksExec
            pBarriers = pExtTasksExec
            ' Reads all four output files into the scenario table and renders the catchment layer
            ' from it.
            Upd_Sel5b()

            pActiveView = pMxDocument.ActiveView

            ' Redraws only the selection phase, so the cleared trace selection disappears without
            ' a full redraw.
            pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
        Else
            pNetResults.SetResults _
                (m_pResultJunctions, m_pResultEdges)
        End If
        GC.Collect()

        Exit Sub
' Errors raised here by the Declare'd routines also land on this handler.
L0:
        MsgBox("Error in Run Mod" + vbCrLf + Err.Description, MsgBoxStyle.OkOnly, "CLUES")
    End Sub

    ''' <summary>
    ''' Writes one comma-delimited row per selected complex edge to Clues_modprep.txt, then calls
    ''' CluesMod to make the model inputs. It uses m_application as set by RunMod, and signals
    ''' failure to RunMod only through g_abort.
    ''' </summary>
    Private Sub save_sel2b()
        Dim sOtherAnim, sHigh, sInten, sHydseq, sDairy, sHill, sDeer, sMaize, sApples, sPotatoes, sOnions As Integer
        Dim sKiwi, sOther, sScrub, sPlant, sGrapes, sNatFor, sUrban, sTussock, sSRdairy, sImpN, sUngr, sImpP As Integer
        Dim sSRsheep, sSRbeef, sSRdeer, sTPD, sTND, sECD, sTPH, sECI, sTNI, sTPI, sTNH, sECH As Integer
        Dim sTPDe, sECHi, sTNHi, sTPHi, sTNDe, sECDe, sSdHi, sSdI, sSdD, sSdH, sSdDe As Integer
        Dim sSheepX, sIrrig, sDairyX, sBeefX, sDeerX, sTNFr, sTPFr, sECFr, sSdFr As Integer
        On Error GoTo L2

        Dim pEnumGeoFeature As IEnumFeature
        Dim pEnumFeatureSetup As IEnumFeatureSetup
        Dim pFeature As IFeature
        Dim pFeatureClass As IFeatureClass
        Dim nSel As Integer
        Dim name As String
        Dim pFields As IFields
        Dim tonode, HYDSEQ, fromnode, pID As Integer
        Dim flow, sed_yield, length, resval, Native, psN, psP, Exotic, lakeLength As Double
        Dim sbInten, dairy, deer, sbHill, pastOth, sbHigh, pastUngr As Double
        Dim tussDairy, tussHill, tussDeer, tussInt, tussHigh, tussPast, tussUngr, tussOth, tussock As Double
        Dim kiwifruit, onions, maize, potatoes, apples, grapes As Double
        Dim imp_loadN, imp_loadP, pPtDist, slope, Scrub, drain, frac, Urban As Double
        Dim rchtype As Short
        Dim water, psPload, resload, psNload, othPast, dairyArea, forestArea, treeArea, catArea, othNonPast As Double
        Dim scnHydseq As Integer
        Dim remArea, basesed As Double
        Dim Soilorder As Integer
        Dim rainVal, sedload, rain, otherLC, totArea As Double
        Dim regCode As Integer
        Dim nratio, pratio As Double
        Dim series_id, soilType As String
        Dim doOnce As Boolean
        Dim psEcoliVal, psEcoli, eAgriPast, eNonPast, srBeef, srDairy, srSheep, srDeer As Double
        Dim pcTNI, pcTPD, pcTND, pcECD, pcTPI, pcTPH, pcECI, pcTNH, pcECH, pcECHi, pcTNHi, pcTPHi As Single
        Dim pcTNDe, pcSdI, pcECDe, pcTPDe, pcSdD, pcSdH, pcTNFr, pcTPFr, pcECFr, pcSdFr As Single
        Dim srDairyX, pcSdDe, pcSdHi, irrig, srSheepX, instreamN, srDeerX, srBeefX As Single
        Dim nsprop, instreamP, intrami, travelt, stony As Single
        Dim cattemp As Double

        Dim pMxDocument As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDocument.FocusMap
        Dim g_trim As String = Environment.CurrentDirectory + "\"

        ' The selection made from the trace results in RunMod is what gets modelled; g_selected
        ' exposes its size to the rest of the program.
        pEnumGeoFeature = pMap.FeatureSelection
        nSel = pMap.SelectionCount
        g_selected = nSel
        ' An empty selection sets g_abort, and RunMod then clears the map and stops.
        If nSel = 0 Then
            MsgBox("No reaches selected - exiting..")
            g_abort = True
            Exit Sub
        End If
        pEnumFeatureSetup = pEnumGeoFeature
        'Get relationship class
        Dim inObject As IObject
        Dim distinctObjSet As ISet = New SetClass()
        Dim relatedFClass As IFeatureClass
        Dim nReach, objS As Integer
        Dim objectName As String
        Dim relClassFactory As IMemoryRelationshipClassFactory
        Dim relateClass As IRelationshipClass = Nothing
        relClassFactory = New MemoryRelationshipClassFactoryClass
        Dim displayRC As IDisplayRelationshipClass
        Dim GISextension As INetworkAnalysisExt = m_pUtilityNetworkAnalysisExt
        g_Iscene = 0
        Dim pFeatLayer As IFeatureLayer
        Dim pDataset As IDataset
        Dim pWks As IWorkspace2
        Dim pTable As ITable
        Dim nDone, lengthfield, catareafield, tnodefield, idfield, seqfield, fnodefield, basinfield, lakeinfield As Integer
        Dim psNfield, flowfield, fracfield, sedyieldfield, rchtypefield, resloadfield, psPfield, intenfield As Integer
        Dim dairyfield, scrubfield, nativefield, exoticfield, urbanfield, deerfield, hillfield, tussIntfield As Integer
        Dim tussDairyfield, ungrfield, highfield, othfield, tussDeerfield, tussHillfield, soilfield, slopefield As Integer
        Dim tussOthfield, tussHighfield, tussUngrfield, drainfield, rainfield, maizefield, applesfield, potatoesfield As Integer
        Dim onionsfield, kiwifield, basesedfield, ecolifield, soiltypefield, grapesfield, seriesfield, regfield As Integer
        Dim impNfield, waterfield, impPfield, nratiofield, pratiofield, ptdistfield, stonyfield, cattempfield, m2 As Integer
        Dim doOnceW As Boolean
        Dim outfile2, infile, outfile1, outfile3 As String
        Dim pFeatWS As IFeatureWorkspace
        ' A named scenario makes the code find the scenario table in the network's workspace and
        ' join it to the edge layer by NZREACH, so each reach can fetch its scenario row.
        If g_sceneName <> "default" Then
            objectName = g_sceneName
            g_Iscene = 1
            'find scenario table
            relatedFClass = Nothing
            pFeatLayer = Nothing
            ' Takes the first layer in the network extension whose class is a simple or complex
            ' edge.
            For objS = 0 To GISextension.FeatureLayerCount - 1
                relatedFClass = GISextension.FeatureLayer(objS).FeatureClass
                If relatedFClass.FeatureType = esriFeatureType.esriFTComplexEdge Or _
                   relatedFClass.FeatureType = esriFeatureType.esriFTSimpleEdge Then
                    pFeatLayer = GISextension.FeatureLayer(objS)
                    Exit For
                End If
            Next
            ' The scenario table is looked up by name in the same workspace as that edge class's
            ' feature dataset.
            pDataset = relatedFClass.FeatureDataset
            pWks = pDataset.Workspace
            If pWks Is Nothing Then
                MsgBox("cannot find workspace")
                g_abort = True
                Exit Sub
            End If
            pFeatWS = pWks
            pTable = pFeatWS.OpenTable(objectName)
            If pTable Is Nothing Then
                MsgBox("Scenario does not exist..create one")
                g_abort = True
                Exit Sub
            End If
            'set objectClass based on table
            relateClass = relClassFactory.Open _
                     ("edge_join", relatedFClass, "NZREACH", pTable, "NZREACH", _
                      "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

            displayRC = pFeatLayer
            ' Any existing join on the layer is removed first, then the new one is displayed, so
            ' joins do not pile up across runs.
            displayRC.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
            displayRC.DisplayRelationshipClass(relateClass, esriJoinType.esriLeftOuterJoin)


        End If
        nReach = 0
        ' g_abort is cleared only once the scenario checks have passed; the earlier exits leave it
        ' True.
        g_abort = False
        doOnce = False
        name = g_trim & "Clues_modprep.txt"

        ' File number 1 is also used by Upd_Sel5b and by the error handlers, so this file has to
        ' be closed before another routine opens number 1.
        FileOpen(1, name, OpenMode.Output, OpenAccess.Default, OpenShare.Default)
        ' WriteLine separates values with commas and quotes strings. The data rows below carry
        ' more values than these header names, and CluesMod reads them by position.
        WriteLine(1, "Hydsequence", "ReachType", "FromNode", "ToNode", _
                  "Frac", "Flow", "Length", "Resload", "Area", _
                  "Native", "Exotic", "Scrub", "Urban", _
                  "Dairy", "Deer", "Inten_sheep&beef", "Hill_sheep&beef", _
                  "High_sheep&beef", "Oth_pasture", "tuss_pasture", "Oth_nonpast", "Sedload", _
                  "Ps_N", "Ps_P", "Imp_loadN", "Imp_loadP", "Mean_rain", "Mean_drain", "Tot_area", _
                  "Area_othPast_P", "Area_trees", "EAgri_Past", "ENon_Past", "ps_Ecoli", "Slope", _
                  "RegCode", "Scenario", "Rain", "Soilorder", "soilSeries", "soilType", "Maize", "Onions", "Potatoes", "Kiwifruit", "Apples", _
                  "Grapes", "NRatio", "PRatio", "stony", "mtemp")

        nDone = 0
        doOnceW = True
        pEnumFeatureSetup.AllFields = True
        ' Field positions are looked up once, from the class of the first selected complex edge,
        ' and reused for every feature written below.
        pFeature = pEnumGeoFeature.Next
        ' Non-complex features such as junctions in the selection are skipped until a complex edge
        ' is found.
        Do While Not pFeature Is Nothing AndAlso pFeature.FeatureType <> esriFeatureType.esriFTComplexEdge
            pFeature = pEnumGeoFeature.Next
        Loop
        ' With no complex edge, the enumeration restarts at the first feature so the field lookups
        ' still have a class. The main loop then skips every feature, and the file holds only the
        ' header.
        If pFeature Is Nothing Then
            pEnumGeoFeature.Reset()
            pFeature = pEnumGeoFeature.Next
        End If
        pFeatureClass = pFeature.Class
        pFields = pFeatureClass.Fields
        idfield = pFields.FindField("NZREACH")
        seqfield = pFields.FindField("HYDSEQ")
        tnodefield = pFields.FindField("RMTNODE")
        fnodefield = pFields.FindField("RMFNODE")
        catareafield = pFields.FindField("DEMIAREA")       'incremental cat area
        basinfield = pFields.FindField("DEMTAREA")
        lengthfield = pFields.FindField("LENGTHKM")
        lakeinfield = pFields.FindField("LNINLAKE")
        sedyieldfield = pFields.FindField("SED_YIELD")
        fracfield = pFields.FindField("FRAC")
        rchtypefield = pFields.FindField("RCHTYPE")
        flowfield = pFields.FindField("MEANQ")
        resloadfield = pFields.FindField("RESLOAD")
        psNfield = pFields.FindField("PS_N")
        psPfield = pFields.FindField("PS_P")
        nativefield = pFields.FindField("LC_NATIVE")
        exoticfield = pFields.FindField("LC_EXOTIC")
        scrubfield = pFields.FindField("LC_SCRUB")
        urbanfield = pFields.FindField("LC_URBAN")
        dairyfield = pFields.FindField("DAIRY")
        deerfield = pFields.FindField("DEER")
        intenfield = pFields.FindField("INTENSIV")
        hillfield = pFields.FindField("HILL")
        highfield = pFields.FindField("HIGH")
        ungrfield = pFields.FindField("PAST_UNGR")
        othfield = pFields.FindField("PAST_OTH_A")
        tussDairyfield = pFields.FindField("TUSS_DAIRY")
        tussDeerfield = pFields.FindField("TUSS_DEER")
        tussIntfield = pFields.FindField("TUSS_INT")
        tussHillfield = pFields.FindField("TUSS_HILL")
        tussHighfield = pFields.FindField("TUSS_HIGH")
        tussUngrfield = pFields.FindField("TUSS_UNGR")
        tussOthfield = pFields.FindField("TUSS_OTH_A")
        drainfield = pFields.FindField("LC_DRAIN")
        slopefield = pFields.FindField("SLOPE")
        rainfield = pFields.FindField("RAIN")
        soilfield = pFields.FindField("SOIL_ORDER")
        maizefield = pFields.FindField("MAIZE")
        onionsfield = pFields.FindField("ONIONS")
        potatoesfield = pFields.FindField("POTATOES")
        kiwifield = pFields.FindField("KIWIFRUIT")
        applesfield = pFields.FindField("APPLES")
        grapesfield = pFields.FindField("GRAPES")
        seriesfield = pFields.FindField("SERIES")
        soiltypefield = pFields.FindField("SOILTYPE")
        regfield = pFields.FindField("REGCODE")
        ecolifield = pFields.FindField("PS_ECOLI")
        impNfield = pFields.FindField("Imp_loadN")
        basesedfield = pFields.FindField("BASESED")
        waterfield = pFields.FindField("LC_WATER")
        nratiofield = pFields.FindField("nratio")
        pratiofield = pFields.FindField("pratio")
        impPfield = pFields.FindField("Imp_loadP")
        ptdistfield = pFields.FindField("PtDist")
        stonyfield = pFields.FindField("stony")
        cattempfield = pFields.FindField("CATTEMP")

        ' StepValue is 0, so Step calls do not move the bar; the position is set directly from the
        ' share of reaches done.
        With m_application.StatusBar.ProgressBar
            .Message = Trim("Modelling Phase 1..")
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 0
            .Position = 0
            .Show()
        End With

        Do While Not pFeature Is Nothing
            m_application.StatusBar.ProgressBar.Step()
            ' Only complex edges are written; other selected features go straight to the next
            ' feature.
            If pFeature.FeatureType <> esriFeatureType.esriFTComplexEdge Then GoTo getnext

            nDone = nDone + 1
            ' nSel counts every selected feature, not just complex edges. With nSel = 200 and
            ' nDone = 10, m2 = 5, which is a multiple of 5, so the position becomes 9.
            m2 = CInt(nDone / nSel * 100)
            If (m2 Mod 5 = 0) Then
                m_application.StatusBar.ProgressBar.Position = m2 * 2 - 1
            End If
            pID = pFeature.Value(idfield)
            HYDSEQ = pFeature.Value(seqfield)
            tonode = pFeature.Value(tnodefield)
            fromnode = pFeature.Value(fnodefield)
            catArea = pFeature.Value(catareafield)
            totArea = pFeature.Value(basinfield)
            length = pFeature.Value(lengthfield)
            lakeLength = pFeature.Value(lakeinfield)
            ' Lake length is divided by 1000 and taken off the reach length, then floored at zero.
            ' For example, 2.5 and 800 give 1.7, while 0.5 and 800 give -0.3, which becomes 0.
            length = length - lakeLength / 1000
            If length < 0 Then length = 0
            sed_yield = pFeature.Value(sedyieldfield)
            frac = pFeature.Value(fracfield)
            rchtype = pFeature.Value(rchtypefield)
            flow = pFeature.Value(flowfield)
            resval = pFeature.Value(resloadfield)
            psN = pFeature.Value(psNfield)
            psP = pFeature.Value(psPfield)
            Native = pFeature.Value(nativefield)
            Exotic = pFeature.Value(exoticfield)
            Scrub = pFeature.Value(scrubfield)
            Urban = pFeature.Value(urbanfield)
            dairy = pFeature.Value(dairyfield)
            deer = pFeature.Value(deerfield)
            sbInten = pFeature.Value(intenfield)
            sbHill = pFeature.Value(hillfield)
            sbHigh = pFeature.Value(highfield)
            pastUngr = pFeature.Value(ungrfield)
            pastOth = pFeature.Value(othfield)
            tussDairy = pFeature.Value(tussDairyfield)
            tussDeer = pFeature.Value(tussDeerfield)
            tussInt = pFeature.Value(tussIntfield)
            tussHill = pFeature.Value(tussHillfield)
            tussHigh = pFeature.Value(tussHighfield)
            tussUngr = pFeature.Value(tussUngrfield)
            tussOth = pFeature.Value(tussOthfield)
            drain = pFeature.Value(drainfield)
            slope = pFeature.Value(slopefield)
            rainVal = pFeature.Value(rainfield)
            Soilorder = pFeature.Value(soilfield)
            maize = pFeature.Value(maizefield)
            onions = pFeature.Value(onionsfield)
            potatoes = pFeature.Value(potatoesfield)
            kiwifruit = pFeature.Value(kiwifield)
            apples = pFeature.Value(applesfield)
            grapes = pFeature.Value(grapesfield)
            series_id = pFeature.Value(seriesfield)
            soilType = pFeature.Value(soiltypefield)
            regCode = pFeature.Value(regfield)
            psEcoliVal = pFeature.Value(ecolifield)
            imp_loadN = pFeature.Value(impNfield)
            basesed = pFeature.Value(basesedfield)
            water = pFeature.Value(waterfield)
            nratio = pFeature.Value(nratiofield)
            pratio = pFeature.Value(pratiofield)
            imp_loadP = pFeature.Value(impPfield)
            pPtDist = pFeature.Value(ptdistfield)
            stony = pFeature.Value(stonyfield)
            cattemp = pFeature.Value(cattempfield)
            ' These are the default-scenario values. When a scenario is active they are all
            ' replaced from the scenario row, except nsprop, instreamN, instreamP and intrami.
            srDairy = 100
            srSheep = 100
            srBeef = 100
            srDeer = 100
            pcTND = 100
            pcTPD = 100
            pcECD = 100
            pcTNI = 100
            pcTPI = 100
            pcECI = 100
            pcTNH = 100
            pcTPH = 100
            pcECH = 100
            pcTNHi = 100
            pcTPHi = 100
            pcECHi = 100
            pcTNDe = 100
            pcTPDe = 100
            pcECDe = 100
            pcSdD = 100
            pcSdI = 100
            pcSdH = 100
            pcSdHi = 100
            pcSdDe = 100
            pcTNFr = 0
            pcTPFr = 2.6
            pcECFr = 0
            pcSdFr = 0
            irrig = 0
            srDairyX = 0
            srSheepX = 0
            srBeefX = 0
            srDeerX = 0
            nsprop = 1
            instreamN = 0
            instreamP = 0
            intrami = 0
            resload = resval
            ' Both point-source values are scaled by the same fixed factor. For example, psN = 100
            ' gives psNload = 36.5242199.
            psNload = psN * 0.365242199
            psPload = psP * 0.365242199
            rain = rainVal
            ' sedload = sed_yield * catArea / 1,000,000. For example, 150 and 2,000,000 give 300.
            sedload = sed_yield * catArea / 1000000
            dairyArea = dairy
            ' Pasture, tussock and forest totals are built from the reach's land-use fields. These
            ' totals feed the remainder areas below and the prep row.
            othPast = pastUngr + pastOth
            tussPast = tussDairy + tussDeer + tussInt + tussHill + tussHigh + tussUngr + tussOth
            forestArea = Native + Exotic + Scrub
            treeArea = forestArea
            ' remArea takes off the pasture, forest and water classes but not urban, tussock or
            ' high-country area; it is floored at zero on the next lines.
            remArea = catArea - dairyArea - deer - sbInten - sbHill - othPast - forestArea - water
            ' The other non-pasture area is the catchment area minus every listed class, floored
            ' at zero. For example, 1000 - 300 forest - 200 dairy - 100 other pasture - 50 urban -
            ' 100 intensive - 150 hill - 20 water gives 80.
            othNonPast = catArea - forestArea - dairyArea - othPast - Urban - tussPast - deer - sbInten - sbHill - sbHigh - water
            If othNonPast < 0 Then othNonPast = 0
            If remArea < 0 Then remArea = 0
            ' eAgriPast sums the pastoral classes, and eNonPast is whatever catchment area is
            ' left, floored at zero.
            eAgriPast = dairy + deer + sbInten + sbHill + sbHigh + pastUngr + pastOth
            eNonPast = catArea - eAgriPast
            If eNonPast < 0 Then eNonPast = 0
            psEcoli = psEcoliVal

            ' Scenario mode replaces land use, stocking rates and percentage factors with the
            ' reach's scenario row. It then recomputes the derived areas.
            If g_Iscene <> 0 Then

                If relateClass Is Nothing Then
                    MsgBox("Problem establishing relational join")
                    Exit Sub
                End If

                ' Only the first object related to the reach is used; the join is one-to-one on
                ' NZREACH.
                distinctObjSet = relateClass.GetObjectsRelatedToObject(pFeature)
                inObject = distinctObjSet.Next
                ' FindField returns -1 for a missing field. A related table without a dairy field
                ' is treated as not being a scenario table, and the run aborts.
                If inObject.Table.FindField("dairy") = -1 Then
                    MsgBox("Error in relationship class...Scenario not found")
                    FileClose(1)
                    g_abort = True
                    Exit Sub
                End If
                ' Field positions are read from the first related row's table and cached. All
                ' later rows come from that same table through relateClass.
                If doOnceW Then
                    sHydseq = inObject.Table.FindField("HYDSEQ")
                    sDairy = inObject.Table.FindField("DAIRY")
                    sInten = inObject.Table.FindField("SBINTEN")
                    sHill = inObject.Table.FindField("SBHILL")
                    sHigh = inObject.Table.FindField("SBHIGH")
                    sDeer = inObject.Table.FindField("DEER")
                    sOtherAnim = inObject.Table.FindField("OTHER_ANIM")
                    sMaize = inObject.Table.FindField("MAIZE")
                    sOnions = inObject.Table.FindField("ONIONS")
                    sPotatoes = inObject.Table.FindField("POTATOES")
                    sKiwi = inObject.Table.FindField("KIWIFRUIT")
                    sApples = inObject.Table.FindField("APPLES")
                    sGrapes = inObject.Table.FindField("GRAPES")
                    sPlant = inObject.Table.FindField("PLANT_FOR")
                    sNatFor = inObject.Table.FindField("NAT_FOR")
                    sScrub = inObject.Table.FindField("SCRUB")
                    sUrban = inObject.Table.FindField("URBAN")
                    sOther = inObject.Table.FindField("OTHER")
                    sTussock = inObject.Table.FindField("TUSSOCK")
                    sUngr = inObject.Table.FindField("UNGR_PAST")
                    sImpN = inObject.Table.FindField("Imp_loadN")
                    sImpP = inObject.Table.FindField("Imp_loadP")
                    sSRdairy = inObject.Table.FindField("SRdairy")
                    sSRsheep = inObject.Table.FindField("SRsheep")
                    sSRbeef = inObject.Table.FindField("SRbeef")
                    sSRdeer = inObject.Table.FindField("SRdeer")
                    sTND = inObject.Table.FindField("pcTND")
                    sTPD = inObject.Table.FindField("pcTPD")
                    sECD = inObject.Table.FindField("pcECD")
                    sTNI = inObject.Table.FindField("pcTNI")
                    sTPI = inObject.Table.FindField("pcTPI")
                    sECI = inObject.Table.FindField("pcECI")
                    sTNH = inObject.Table.FindField("pcTNH")
                    sTPH = inObject.Table.FindField("pcTPH")
                    sECH = inObject.Table.FindField("pcECH")
                    sTNHi = inObject.Table.FindField("pcTNHi")
                    sTPHi = inObject.Table.FindField("pcTPHi")
                    sECHi = inObject.Table.FindField("pcECHi")
                    sTNDe = inObject.Table.FindField("pcTNDe")
                    sTPDe = inObject.Table.FindField("pcTPDe")
                    sECDe = inObject.Table.FindField("pcECDe")
                    sSdD = inObject.Table.FindField("pcSdD")
                    sSdI = inObject.Table.FindField("pcSdI")
                    sSdH = inObject.Table.FindField("pcSdH")
                    sSdHi = inObject.Table.FindField("pcSdHi")
                    sSdDe = inObject.Table.FindField("pcSdDe")
                    sTNFr = inObject.Table.FindField("pcTNFr")
                    sTPFr = inObject.Table.FindField("pcTPFr")
                    sECFr = inObject.Table.FindField("pcECFr")
                    sSdFr = inObject.Table.FindField("pcSdFr")
                    sIrrig = inObject.Table.FindField("Irrig")
                    sDairyX = inObject.Table.FindField("srDairyX")
                    sSheepX = inObject.Table.FindField("srSheepX")
                    sBeefX = inObject.Table.FindField("srBeefX")
                    sDeerX = inObject.Table.FindField("srDeerX")
                    doOnceW = False
                End If

                scnHydseq = inObject.Value(sHydseq)
                dairy = inObject.Value(sDairy)
                sbInten = inObject.Value(sInten)
                sbHill = inObject.Value(sHill)
                sbHigh = inObject.Value(sHigh)
                deer = inObject.Value(sDeer)
                pastOth = inObject.Value(sOtherAnim)
                maize = inObject.Value(sMaize)
                onions = inObject.Value(sOnions)
                potatoes = inObject.Value(sPotatoes)
                kiwifruit = inObject.Value(sKiwi)
                apples = inObject.Value(sApples)
                grapes = inObject.Value(sGrapes)
                Exotic = inObject.Value(sPlant)
                Native = inObject.Value(sNatFor)
                Scrub = inObject.Value(sScrub)
                Urban = inObject.Value(sUrban)
                otherLC = inObject.Value(sOther)
                tussock = inObject.Value(sTussock)
                pastUngr = inObject.Value(sUngr)
                imp_loadN = inObject.Value(sImpN)
                imp_loadP = inObject.Value(sImpP)
                srDairy = inObject.Value(sSRdairy)
                srSheep = inObject.Value(sSRsheep)
                srBeef = inObject.Value(sSRbeef)
                srDeer = inObject.Value(sSRdeer)
                pcTND = inObject.Value(sTND)
                pcTPD = inObject.Value(sTPD)
                pcECD = inObject.Value(sECD)
                pcTNI = inObject.Value(sTNI)
                pcTPI = inObject.Value(sTPI)
                pcECI = inObject.Value(sECI)
                pcTNH = inObject.Value(sTNH)
                pcTPH = inObject.Value(sTPH)
                pcECH = inObject.Value(sECH)
                pcTNHi = inObject.Value(sTNHi)
                pcTPHi = inObject.Value(sTPHi)
                pcECHi = inObject.Value(sECHi)
                pcTNDe = inObject.Value(sTNDe)
                pcTPDe = inObject.Value(sTPDe)
                pcECDe = inObject.Value(sECDe)
                pcSdD = inObject.Value(sSdD)
                pcSdI = inObject.Value(sSdI)
                pcSdH = inObject.Value(sSdH)
                pcSdHi = inObject.Value(sSdHi)
                pcSdDe = inObject.Value(sSdDe)
                pcTNFr = inObject.Value(sTNFr)
                pcTPFr = inObject.Value(sTPFr)
                pcECFr = inObject.Value(sECFr)
                pcSdFr = inObject.Value(sSdFr)
                irrig = inObject.Value(sIrrig)
                srDairyX = inObject.Value(sDairyX)
                srSheepX = inObject.Value(sSheepX)
                srBeefX = inObject.Value(sBeefX)
                srDeerX = inObject.Value(sDeerX)

                dairyArea = dairy
                ' Part of the planted forest moves from forest to other pasture by pcTNFr percent.
                ' For example, Exotic = 200 with pcTNFr = 25 adds 50 to othPast and leaves 150 in
                ' forestArea.
                othPast = pastUngr + pastOth + Exotic * (pcTNFr / 100.0)
                tussPast = tussock
                forestArea = Native + Scrub + Exotic * ((100.0 - pcTNFr) / 100.0)
                treeArea = forestArea
                ' Unlike the default calculation above, water is not taken off here, and tussock
                ' comes from the scenario TUSSOCK value.
                othNonPast = catArea - forestArea - dairyArea - othPast - Urban - tussPast - deer - sbInten - sbHill - sbHigh
                If othNonPast < 0 Then othNonPast = 0
                remArea = catArea - dairyArea - deer - sbInten - sbHill - othPast - treeArea
                If remArea < 0 Then remArea = 0
                eAgriPast = dairy + deer + sbInten + sbHill + sbHigh + pastUngr + pastOth
                eNonPast = catArea - eAgriPast
                If eNonPast < 0 Then eNonPast = 0
                ' eNonPast above used the plain pastoral sum. eAgriPast is then overwritten with a
                ' weighted sum, so for example dairy = 100 with pcECD = 80 adds 80 instead of 100.
                eAgriPast = dairy * pcECD / 100 + deer * pcECDe / 100 + sbInten * pcECI / 100 + sbHill * pcECH / 100 + sbHigh * pcECHi / 100 + pastUngr + pastOth
                ' Dropping the related set and object before the next reach keeps one row at a
                ' time referenced.
                distinctObjSet = Nothing
                inObject = Nothing
            End If

            ' Upd_Sel5b holds results in arrays indexed 1 to 95000, so no more reaches than that
            ' can be written.
            nReach = nReach + 1
            If nReach > 95000 Then
                MsgBox("Maximum number of reaches exceeded!")
                g_abort = True
                FileClose(1)
                Exit Sub
            End If
            ' travelt is written as 0 when g_overseer is set and as 1 otherwise.
            If g_overseer = True Then
                travelt = 0
            Else
                travelt = 1
            End If

            ' The order of values here is the column layout CluesMod reads, so a field added or
            ' moved here has to match it.
            WriteLine(1, HYDSEQ, rchtype, fromnode, tonode, _
                     frac, flow, length, resload, catArea, _
                     Native, Exotic, Scrub, Urban, _
                     dairyArea, deer, sbInten, sbHill, sbHigh, _
                     othPast, tussPast, othNonPast, sedload, _
                     psNload, psPload, imp_loadN, imp_loadP, _
                     drain, totArea, remArea, forestArea, treeArea, _
                     eAgriPast, eNonPast, psEcoli, slope, regCode, g_Iscene, _
                     rain, Soilorder, series_id, soilType, _
                     maize, onions, potatoes, kiwifruit, apples, grapes, _
                     basesed, water, nratio, pratio, _
                     srDairy, srSheep, srBeef, srDeer, _
                     pcTND, pcTPD, pcECD, pcSdD, _
                     pcTNI, pcTPI, pcECI, pcSdI, _
                     pcTNH, pcTPH, pcECH, pcSdH, _
                     pcTNHi, pcTPHi, pcECHi, pcSdHi, _
                     pcTNDe, pcTPDe, pcECDe, pcSdDe, _
                     pcTNFr, pcTPFr, pcECFr, pcSdFr, _
                     pPtDist, irrig, srDairyX, srSheepX, srBeefX, srDeerX, _
                     nsprop, instreamN, instreamP, intrami, travelt, stony, cattemp)

getnext:
            pFeature = pEnumGeoFeature.Next

        Loop
        ' The prep file has to be closed before CluesMod opens it by name.
        FileClose(1)

        System.GC.Collect()
        m_application.StatusBar.Message(0) = "Modelling Phase 2 ...(about 2 mins. max)"
        infile = g_trim & "sparrowIn.txt"
        outfile1 = g_trim & "sparrowInP.txt"
        outfile2 = g_trim & "sparrowInE.txt"
        outfile3 = g_trim & "sparrowInSeD.txt"
        ' The prep file goes in, and the four names given are the sparrowIn*.txt files that RunMod
        ' sorts next.
        CluesMod(name, Len(name), infile, Len(infile), outfile1, Len(outfile1), outfile2, Len(outfile2), outfile3, Len(outfile3))

        Exit Sub
' Shows the NZREACH value of the last reach read, which is 0 if none was read yet. It then sets
' g_abort so RunMod clears the map instead of running the models.
L2:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES save_sel2")
        MsgBox(Str(pID))
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True
        FileClose(1)
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Loads the four model output files into parallel arrays indexed by row order. It then writes
    ''' them into the scenario table by HYDSEQ, joins that table to the catchment layer and draws it
    ''' from catchmentN.lyr.
    ''' </summary>
    Private Sub Upd_Sel5b()
        Dim mReach As Integer
        Dim vNLoss, vYield, vLoad, vConc, vPLoss, vGdp, vFwe, vOutput, vCfs, vOfFte As Double
        Dim vDGhg, vFossFuel, vFte, vOthEnrgy, vTGhg, vEnergy, vTransp, vRatesTx, vProtein As Double
        Dim vStart As Integer
        Dim vArea, vPcYield As Double
        m_application = My.ArcMap.Application
        Dim name, rStr As String
        Dim pMxDocument As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDocument.FocusMap
        ' The arrays cover indices 0 to 95000 but are filled from 1, matching the 95000-reach
        ' limit in save_sel2b.
        Dim reachOut(95000) As Integer
        Dim nLoad(95000) As Double
        Dim pLoad(95000) As Double
        Dim ncYield(95000) As Double
        Dim pcYield(95000) As Double
        Dim nLoss(95000) As Double
        Dim pLoss(95000) As Double
        Dim nYield(95000) As Double
        Dim pYield(95000) As Double
        Dim startReach(95000) As Integer
        Dim ecoli(95000) As Double
        Dim ecoliYld(95000) As Double
        Dim sed(95000) As Double
        Dim sedYield(95000) As Double
        Dim nConc(95000) As Double
        Dim pConc(95000) As Double
        Dim cfs(95000) As Double
        Dim gdp(95000) As Double
        Dim fte(95000) As Double
        Dim output(95000) As Double
        Dim fwe(95000) As Double
        Dim ofFte(95000) As Double
        Dim fossFuel(95000) As Double
        Dim othEnrgy(95000) As Double
        Dim dGhg(95000) As Double
        Dim tGhg(95000) As Double
        Dim transp(95000) As Double
        Dim ratesTx(95000) As Double
        Dim energy(95000) As Double
        Dim protein(95000) As Double

        On Error GoTo L0
        Dim k As Integer
        Dim g_trim As String = Environment.CurrentDirectory + "\"
        Dim str_name As String
        Dim stre_lyr As ILayer
        Dim newname, str_layer As String
        Dim layer As Integer
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace2
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pTable As ITable
        Dim pQfilt As IQueryFilter
        Dim testNum As Integer
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim gdpID, fweID, nloadID, outputID, cfsID, ofFteID, proteinID, othEnrgyID, fteID, fossID, energyID As Integer
        Dim dGhgID, pLossID, ratesTxID, tGhgID, transpID, nLossID, pLoadID, ncYieldID, startID, nYieldID, pYieldID As Integer
        Dim ecoliID, pcYieldID, pConcID, sedYieldID, sedID, nConcID, hydseqID, ecoliYldID, outhseq, j, relauNrec As Integer
        Dim perComplete As Short
        Dim cdtFact As IMemoryRelationshipClassFactory
        Dim relateClass As IRelationshipClass
        Dim mDispRC As IDisplayRelationshipClass
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim newLayNum As Short
        Dim oGxFile As IGxFile
        Dim pFullPath As String
        Dim numGroups As Short
        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pGeoFeatureLayerC As IFeatureLayer
        Dim pLegendGroup As ILegendGroup
        Dim pLegendInfo As ILegendInfo
        Dim pGxLayer As IGxLayer
        Dim pSymLayer As IGeoFeatureLayer
        Dim renlayer1 As IClassBreaksRenderer

        Dim m_pStepPro As IStepProgressor = m_application.StatusBar.ProgressBar
        m_pStepPro.Message = "Updating..."
        m_pStepPro.MaxRange = 100
        m_pStepPro.MinRange = 0
        m_pStepPro.StepValue = 0
        m_pStepPro.Position = 0
        m_pStepPro.Show()

        name = g_trim & "sparrowOut.txt"
        FileOpen(1, name, OpenMode.Input, OpenAccess.Default, OpenShare.Default)

        rStr = Nothing
        ' Input reads one comma- or line-delimited item per call, so these calls discard two
        ' leading items before the records start.
        Input(1, rStr)
        Input(1, rStr)

        k = 0
        ' Each record holds a reach number followed by N load, yield and concentration; k ends as
        ' the record count.
        Do Until EOF(1)
            Input(1, mReach)
            Input(1, vLoad)
            Input(1, vYield)
            Input(1, vConc)
            k = k + 1
            reachOut(k) = mReach
            nLoad(k) = vLoad
            ncYield(k) = vYield
            nConc(k) = vConc
        Loop
        FileClose(1)

        name = g_trim & "sparrowOutP.txt"
        FileOpen(1, name, OpenMode.Input, OpenAccess.Default, OpenShare.Default)

        ' Only one leading item is discarded from this file.
        Input(1, rStr)

        k = 0
        ' Each record has 22 values. They are stored by row position k, not by the reach number
        ' read into mReach.
        Do Until EOF(1)
            Input(1, mReach)
            Input(1, vLoad)
            Input(1, vOutput)
            Input(1, vFwe)
            Input(1, vCfs)
            Input(1, vGdp)
            Input(1, vOfFte)
            Input(1, vFte)
            Input(1, vFossFuel)
            Input(1, vOthEnrgy)
            Input(1, vDGhg)
            Input(1, vTGhg)
            Input(1, vTransp)
            Input(1, vRatesTx)
            Input(1, vEnergy)
            Input(1, vProtein)
            Input(1, vNLoss)
            Input(1, vPLoss)
            Input(1, vArea)
            Input(1, vPcYield)
            Input(1, vConc)
            Input(1, vStart)
            k = k + 1
            pLoad(k) = vLoad
            output(k) = vOutput
            fwe(k) = vFwe
            cfs(k) = vCfs
            gdp(k) = vGdp
            ofFte(k) = vOfFte
            fte(k) = vFte
            fossFuel(k) = vFossFuel
            othEnrgy(k) = vOthEnrgy
            dGhg(k) = vDGhg
            tGhg(k) = vTGhg
            transp(k) = vTransp
            ratesTx(k) = vRatesTx
            energy(k) = vEnergy
            protein(k) = vProtein
            nLoss(k) = vNLoss
            pLoss(k) = vPLoss
            ' Loads are scaled by 1000 and area by 1/10000. For example, load 2 over area
            ' 1,000,000 gives 2000 / 100 = 20. A zero area gives an infinite or NaN Double rather
            ' than an error.
            pYield(k) = vLoad * 1000 / (vArea / 10000)
            ' The nitrogen yield uses nLoad at the same k from sparrowOut.txt, so both files have
            ' to list reaches in the same order.
            nYield(k) = nLoad(k) * 1000 / (vArea / 10000)
            pcYield(k) = vPcYield
            pConc(k) = vConc
            startReach(k) = vStart
        Loop
        FileClose(1)

        name = g_trim & "sparrowOutE.txt"
        FileOpen(1, name, OpenMode.Input, OpenAccess.Default, OpenShare.Default)

        Input(1, rStr)
        Input(1, rStr)

        ' The E file and the SeD file below both skip two items, then read a reach number, load
        ' and yield per record.
        k = 0
        Do Until EOF(1)
            Input(1, mReach)
            Input(1, vLoad)
            Input(1, vYield)
            k = k + 1
            ecoli(k) = vLoad
            ecoliYld(k) = vYield
        Loop
        FileClose(1)

        name = g_trim & "sparrowOutSeD.txt"
        FileOpen(1, name, OpenMode.Input, OpenAccess.Default, OpenShare.Default)

        Input(1, rStr)
        Input(1, rStr)

        ' k is reset for each file; its final value, from the SeD file, is the length passed to
        ' BinarySearch.
        k = 0
        Do Until EOF(1)
            Input(1, mReach)
            Input(1, vLoad)
            Input(1, vYield)
            k = k + 1
            sed(k) = vLoad
            sedYield(k) = vYield
        Loop
        FileClose(1)

        stre_lyr = Nothing
        newname = g_sceneName
        str_layer = "catchment"
        ' The scenario table is opened from the catchment layer's workspace. If no layer is named
        ' "catchment", the Nothing dataset makes the next line fail into L0.
        For layer = 0 To pMap.LayerCount - 1
            If pMap.Layer(layer).Name = str_layer Then
                stre_lyr = pMap.Layer(layer)
                Exit For
            End If
        Next

        pDataset = stre_lyr
        pWorkspace = CType(pDataset.Workspace, IWorkspace2)
        If pWorkspace Is Nothing Then
            MsgBox("cannot find workspace")
            Exit Sub
        End If
        pFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)  ' Explicit Cast
        ' The table name is g_sceneName, so in the default scenario a table named "default" has to
        ' exist.
        pTable = pFeatureWorkspace.OpenTable(newname)

        If pTable Is Nothing Then
            MsgBox("Scenario does not exist..create one")
            Exit Sub
        End If

        Add_Table_TOC(pTable)
        pQfilt = New QueryFilter()
        ' The filter matches every row with a non-negative OID; testNum is used only to compute
        ' percent complete.
        pQfilt.WhereClause = "OID >= 0"

        testNum = pTable.RowCount(pQfilt)

        ' An update cursor without recycling, so each row can be changed and written back with
        ' UpdateRow.
        pCursor = pTable.Update(pQfilt, False)

        nloadID = pCursor.Fields.FindField("NLOAD")
        outputID = pCursor.Fields.FindField("OUTPUT")
        fweID = pCursor.Fields.FindField("FWE")
        cfsID = pCursor.Fields.FindField("CFS")
        gdpID = pCursor.Fields.FindField("GDP")
        ofFteID = pCursor.Fields.FindField("OF_FTE")
        fteID = pCursor.Fields.FindField("FTE")
        fossID = pCursor.Fields.FindField("Foss_Fuel")
        othEnrgyID = pCursor.Fields.FindField("Oth_Enrgy")
        energyID = pCursor.Fields.FindField("Energy")
        proteinID = pCursor.Fields.FindField("Protein")
        dGhgID = pCursor.Fields.FindField("D_GHG")
        tGhgID = pCursor.Fields.FindField("T_GHG")
        transpID = pCursor.Fields.FindField("Transp")
        ratesTxID = pCursor.Fields.FindField("RatesTx")
        nLossID = pCursor.Fields.FindField("OVRNLOSS")
        pLossID = pCursor.Fields.FindField("OVRPLOSS")
        pLoadID = pCursor.Fields.FindField("PLOAD")
        nYieldID = pCursor.Fields.FindField("NYIELD")
        pYieldID = pCursor.Fields.FindField("PYIELD")
        startID = pCursor.Fields.FindField("STRTREACH")
        ecoliID = pCursor.Fields.FindField("ECOLI")
        ecoliYldID = pCursor.Fields.FindField("ECOLIYLD")
        ncYieldID = pCursor.Fields.FindField("NCYIELD")
        pcYieldID = pCursor.Fields.FindField("PCYIELD")
        sedID = pCursor.Fields.FindField("SED")
        sedYieldID = pCursor.Fields.FindField("SEDYIELD")
        nConcID = pCursor.Fields.FindField("NCONC")
        pConcID = pCursor.Fields.FindField("PCONC")
        hydseqID = pCursor.Fields.FindField("HYDSEQ")

        relauNrec = 0
        pRow = pCursor.NextRow

        Do Until pRow Is Nothing
            relauNrec = relauNrec + 1
            ' For example, row 50 of 1000 gives 5, a multiple of 5, so the bar moves to 5.
            perComplete = CShort(Int(relauNrec / testNum * 100))
            ' Step the progress bar
            If perComplete Mod 5 = 0 Then
                m_application.StatusBar.ProgressBar.Position = perComplete
            End If
            outhseq = pRow.Value(hydseqID)

            ' Each result field is first set to -0.1, so a row with no match in the model output
            ' shows that value rather than a previous run's result.
            pRow.Value(nloadID) = -0.1
            pRow.Value(outputID) = -0.1
            pRow.Value(fweID) = -0.1
            pRow.Value(cfsID) = -0.1
            pRow.Value(gdpID) = -0.1
            pRow.Value(ofFteID) = -0.1
            pRow.Value(fteID) = -0.1
            pRow.Value(fossID) = -0.1
            pRow.Value(othEnrgyID) = -0.1
            pRow.Value(energyID) = -0.1
            pRow.Value(proteinID) = -0.1
            pRow.Value(dGhgID) = -0.1
            pRow.Value(tGhgID) = -0.1
            pRow.Value(transpID) = -0.1
            pRow.Value(ratesTxID) = -0.1
            pRow.Value(nLossID) = -0.1
            pRow.Value(pLossID) = -0.1
            pRow.Value(pLoadID) = -0.1
            pRow.Value(nYieldID) = -0.1
            pRow.Value(pYieldID) = -0.1
            pRow.Value(startID) = -0.1
            pRow.Value(ecoliID) = -0.1
            pRow.Value(ncYieldID) = -0.1
            pRow.Value(pcYieldID) = -0.1
            pRow.Value(sedID) = -0.1
            pRow.Value(sedYieldID) = -0.1
            pRow.Value(nConcID) = -0.1
            pRow.Value(pConcID) = -0.1
            pRow.Value(ecoliYldID) = -0.1
            ' The lookup key is the row's HYDSEQ, matched against reach numbers from
            ' sparrowOut.txt. A result above zero counts as a match, and index 0 is never filled.
            j = BinarySearch(reachOut, outhseq, k)
            If j > 0 Then

                ' The same j indexes arrays filled from all four files, so they have to hold the
                ' same reaches in the same order.
                pRow.Value(nloadID) = nLoad(j)
                pRow.Value(outputID) = output(j)
                pRow.Value(fweID) = fwe(j)
                pRow.Value(cfsID) = cfs(j)
                pRow.Value(gdpID) = gdp(j)
                pRow.Value(ofFteID) = ofFte(j)
                pRow.Value(fteID) = fte(j)
                pRow.Value(fossID) = fossFuel(j)
                pRow.Value(othEnrgyID) = othEnrgy(j)
                pRow.Value(energyID) = energy(j)
                pRow.Value(proteinID) = protein(j)
                pRow.Value(dGhgID) = dGhg(j)
                pRow.Value(tGhgID) = tGhg(j)
                pRow.Value(transpID) = transp(j)
                pRow.Value(ratesTxID) = ratesTx(j)
                pRow.Value(nLossID) = nLoss(j)
                pRow.Value(pLossID) = pLoss(j)
                pRow.Value(pLoadID) = pLoad(j)
                pRow.Value(nYieldID) = nYield(j)
                pRow.Value(pYieldID) = pYield(j)
                pRow.Value(startID) = startReach(j)
                pRow.Value(ecoliID) = ecoli(j)
                pRow.Value(ecoliYldID) = ecoliYld(j)
                pRow.Value(ncYieldID) = ncYield(j)
                pRow.Value(pcYieldID) = pcYield(j)
                pRow.Value(sedID) = sed(j)
                pRow.Value(sedYieldID) = sedYield(j)
                pRow.Value(nConcID) = nConc(j)
                pRow.Value(pConcID) = pConc(j)

            End If
            pCursor.UpdateRow(pRow)
            pRow = pCursor.NextRow

        Loop

        ' Pending edits are flushed and the cursor's COM object is released before the table is
        ' joined to layers below.
        pCursor.Flush()
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        pCursor = Nothing
        cdtFact = New MemoryRelationshipClassFactoryClass

        oGxFile = New GxLayerClass

        ' Select streams layer
        str_name = "streams"
        ' The streams layer has its legend groups and the layer itself hidden, leaving the
        ' catchment polygons to show the result.
        newLayNum = GetLayerByNumber(pMap, str_name)
        pFeatureLayer = pMap.Layer(newLayNum)
        pFeatureClass = pFeatureLayer.FeatureClass
        relateClass = cdtFact.Open("stream_join", pFeatureClass, "NZREACH", pTable, "NZREACH", _
                    "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

        mDispRC = pFeatureLayer

        pGeoFeatureLayerC = GetFeatureLayer(str_name)
        pLegendGroup = New LegendGroupClass

        pLegendInfo = pGeoFeatureLayerC
        numGroups = pLegendInfo.LegendGroupCount
        For br As Integer = 0 To numGroups - 1
            ' get each legend group
            pLegendGroup = pLegendInfo.LegendGroup(br)
            pLegendGroup.Visible = False
        Next br
        pGeoFeatureLayerC.Visible = False

        str_name = "catchment"
        newLayNum = GetLayerByNumber(pMap, str_name)
        pGeoFeatureLayer = pMap.Layer(newLayNum)

        pFeatureLayer = pMap.Layer(newLayNum)
        pFeatureClass = pFeatureLayer.FeatureClass

        ' The catchment layer gets a one-to-one in-memory join to the scenario table on NZREACH.
        ' Any earlier join is dropped first, so only one is shown.
        relateClass = cdtFact.Open("cat_join", pFeatureClass, "NZREACH", pTable, "NZREACH", _
                    "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

        mDispRC = pFeatureLayer
        mDispRC.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)

        mDispRC.DisplayRelationshipClass(relateClass, esriJoinType.esriLeftOuterJoin)
        ' These globals and the form's radio button record that the polygon view of N load for
        ' this scenario is now shown.
        g_DispTyp = "poly"
        m_frm.RadioButton2.Checked = True
        g_CurMap = "N load - " + g_sceneName
        oGxFile = New GxLayerClass

        ' The renderer is copied from catchmentN.lyr in the working directory. It is then pointed
        ' at the joined field, which is named with the table name in front, as in scenario.NLOAD.
        pFullPath = g_trim & "catchmentN.lyr"
        oGxFile.Path = pFullPath

        ' Renders a layer based on a layer file
        pGxLayer = oGxFile
        pSymLayer = pGxLayer.Layer
        pGeoFeatureLayer.Renderer = pSymLayer.Renderer
        renlayer1 = pGeoFeatureLayer.Renderer
        renlayer1.Field = g_sceneName + ".NLOAD"

        pGeoFeatureLayer.Visible = True
        m_application.StatusBar.ProgressBar.Hide()
        m_application.StatusBar.Message(0) = "Update complete..."
        ' The three source tables are built after the scenario table is filled.
        Create_sourcetableN()
        Create_sourcetableP()
        Create_sourcetableSed()
        pMxDocument.ActiveView.Refresh()
        pMxDocument.UpdateContents()
        GC.Collect()
        Exit Sub
' Releases the cursor if one is still held and closes file number 1, since the error may come from
' any of the four reads.
L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES update5")
        If Not pCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        m_application.StatusBar.ProgressBar.Hide()
        FileClose(1)
        GC.Collect()
    End Sub


    ''' <summary>
    ''' Wraps the table in a StandaloneTable and adds it to the focus map, so it appears in the
    ''' table of contents; pTable itself is not changed.
    ''' </summary>
    Private Sub Add_Table_TOC(ByRef pTable As ITable)
        m_application = My.ArcMap.Application
        Dim pMxDocument As IMxDocument
        Dim pMap As IMap

        pMxDocument = m_application.Document
        pMap = pMxDocument.FocusMap
        On Error GoTo L0
        Dim pstandTable As IStandaloneTable

        pstandTable = New StandaloneTable
        pstandTable.Table = pTable

        Dim pStandaloneTableCollection As IStandaloneTableCollection
        pStandaloneTableCollection = pMap
        pStandaloneTableCollection.AddStandaloneTable(pstandTable)
        pMxDocument.UpdateContents()
        Exit Sub
L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES Add_Table_Toc")
        m_application.StatusBar.ProgressBar.Hide()
    End Sub

    ''' <summary>
    ''' Looks up the utility network extension by ProgID and stores it in the shared
    ''' m_pUtilityNetworkAnalysisExt that RunMod and save_sel2b use. It then clears flags, trace
    ''' results and the selection, and redraws.
    ''' </summary>
    Private Sub clearTraces3()
        Dim pExt As INetworkAnalysisExt
        Dim pNetResults As INetworkAnalysisExtResults
        Dim pFlags As INetworkAnalysisExtFlags
        Dim pUtilExt As IUtilityNetworkAnalysisExt = Nothing
        Dim pActiveView As IActiveView
        Dim pMap As IMap
        Dim utilid As New UID
        On Error GoTo L0
        Dim pMxDocument As IMxDocument = m_application.Document
        pMap = pMxDocument.FocusMap
        utilid.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(utilid)
        pUtilExt = m_pUtilityNetworkAnalysisExt

        'An Exitsub or Goto Fin would unload all extensions - very, very bad
        If pUtilExt Is Nothing Then
            MsgBox("no network")
            Exit Sub
        End If

        pExt = m_pUtilityNetworkAnalysisExt
        pNetResults = pExt
        pFlags = pExt
        ' Flags are cleared before results, then the selection is cleared, and only then is the
        ' view refreshed, so the redraw shows none of them.
        pFlags.ClearFlags()
        pNetResults.ClearResults()
        pMap.ClearSelection()
        pActiveView = pMxDocument.ActiveView
        pActiveView.Refresh()

        GC.Collect()
        Exit Sub
L0:
        MsgBox("Error in ClearTraces3" + vbCrLf + Err.Description, MsgBoxStyle.OkOnly, "CLUES")
    End Sub

End Class
