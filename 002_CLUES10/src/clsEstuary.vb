' Traces the river network that drains into the estuary named by the global g_estuary, and
' computes that estuary's nitrogen and phosphorus concentrations. Proc_estuary reads the estuary's
' reaches from estuaryreach_info4 and selects the matching HydroEdge features. It then puts an
' edge flag on each one, runs the Utility Network Analyst trace and turns the result into the
' map's feature selection. Calc_NutrientC reads that map selection, so the trace must run first
' for it to see the estuary's reaches. It joins each selected edge to the scenario table in
' memory, sums loads and flows from start reaches, gets a dilution factor from
' FortranInterop.CLUESestuary, and writes nconc and pconc onto the estuary feature before
' restyling it. The extension reference is kept in the module-level m_pUtilityNetworkAnalysisExt,
' set here and read again in Calc_NutrientC.
Imports System
Imports System.Environment
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Output

Public Class clsEstuary
    Dim m_application As IApplication
    Dim m_frm As CluesMenu
    ''' <summary>
    ''' Green 7-point square built in Proc_estuary and assigned to every edge flag it places.
    ''' </summary>
    Dim m_pFlagSymbol As ISimpleMarkerSymbol
    ''' <summary>
    ''' Current geometric network of the Utility Network Analyst extension, captured in Proc_estuary
    ''' before flags are placed.
    ''' </summary>
    Dim m_pGeometricNetwork As IGeometricNetwork
    Dim m_lEID As Integer
    Dim m_pPoint As IPoint
    Dim m_pGeometry As IGeometry
    Dim m_pFeedbackEnv As INewEnvelopeFeedback
    Public m_pLayer As IFeatureLayer
    Public m_pGContainer As IGraphicsContainer

    Public Sub New(ByRef p_form As Form)
        m_frm = p_form
        m_application = My.ArcMap.Application
    End Sub

    ''' <summary>
    ''' Requires g_estuary to be set and map layers named catchment, nzcoast, estuaries, HydroEdge
    ''' and estuary to exist, since each is looked up by name and used without a Nothing check.
    ''' </summary>
    Public Sub Proc_estuary()
        'Trace from the estuaries
        'find the features in the estuaryreach_Info table
        'see CLUES user guide section B9.1
        'Step 1 - find 'all' estuaryreaches for the specific estuary

        ' get map

        Dim v_pMxDoc As IMxDocument = m_application.Document
        Dim v_pMap As IMap = v_pMxDoc.FocusMap
        Dim v_pAv As IActiveView = v_pMap
        ' On Error GoTo L0
        Call clearTraces()
        Dim l As Integer
        Dim pCursor As ICursor
        Dim strQuery As String
        Dim strTable As String
        Dim pQFilt As IQueryFilter
        Dim pTable As ITable
        Dim pRow As IRow
        Dim pFeature As IFeature
        Dim strLayer As String = "catchment"
        Dim pLayer As ILayer
        strTable = "estuaryreach_info4"
        g_abort = False
        Dim catchID As Long

        pLayer = Nothing
        ' Exact-name search; if no layer is named catchment, pLayer stays Nothing and reading its
        ' Workspace on the next step throws.
        For l = 0 To v_pMap.LayerCount - 1
            If v_pMap.Layer(l).Name = strLayer Then
                pLayer = v_pMap.Layer(l)
                Exit For
            End If
        Next

        Dim pFWorkspace As IWorkspace
        Dim path As String
        ' estuaryreach_info4 is opened from the same workspace as the catchment layer, so it must
        ' live in that geodatabase or folder.
        pFWorkspace = CType(pLayer, IDataset).Workspace
        path = pFWorkspace.PathName
        Dim pFWTable As IFeatureWorkspace

        pFWTable = pFWorkspace
        pTable = pFWTable.OpenTable(strTable)

        ' Single quotes are doubled so a name containing an apostrophe, such as Bay's, becomes
        ' 'Bay''s' and still parses as one SQL string literal.
        strQuery = "est_name = '" & Replace(Trim(g_estuary), "'", "''") & "'"
        pCursor = PerformAttributeQuery(pTable, strQuery)

        Dim fldIndex As Integer
        ' FindField returns -1 when NZREACH is absent, and reading Value(-1) in the loop then
        ' fails.
        fldIndex = pCursor.Fields.FindField("NZREACH")
        Dim pLayer2 As IFeatureLayer = New FeatureLayerClass

        'turn off catchment and coast so selects faster
        pLayer.Visible = False
        Dim rstr As String
        rstr = "nzcoast"
        Dim ri As Integer
        ' nzcoast, catchment and the estuaries layer are made unselectable here; the restore block
        ' after the trace sets nzcoast and the layer named estuary back to selectable, but
        ' catchment stays hidden and unselectable.
        ri = GetLayerByNumber(v_pMap, rstr)
        Dim pCfeatlayer As IFeatureLayer
        pCfeatlayer = v_pMap.Layer(ri)
        pCfeatlayer.Selectable = False
        rstr = "catchment"
        ri = 0
        ri = GetLayerByNumber(v_pMap, rstr)
        pCfeatlayer = v_pMap.Layer(ri)
        pCfeatlayer.Selectable = False

        rstr = "estuaries"
        ri = 0
        ri = GetLayerByNumber(v_pMap, rstr)
        Dim pEFeatLayer As IFeatureLayer
        pEFeatLayer = v_pMap.Layer(ri)
        pEFeatLayer.Selectable = False
        pEFeatLayer.Visible = False
        rstr = "HydroEdge"
        ri = 0
        ri = GetLayerByNumber(v_pMap, rstr)
        Dim pFeatLayer As IFeatureLayer
        pFeatLayer = v_pMap.Layer(ri)
        pFeatLayer.Selectable = True

        Dim pFeatSel As IFeatureSelection
        pFeatSel = pFeatLayer

        pRow = pCursor.NextRow

        ' Each info row adds the HydroEdge features whose NZREACH matches to the selection with
        ' esriSelectionResultAdd, so the selection grows across rows; for rows 101 and 102 the
        ' filters are "NZREACH =101" then "NZREACH =102". A selection set holds each object ID
        ' once, so repeated reaches add nothing.
        While Not pRow Is Nothing
            catchID = pRow.Value(fldIndex)
            pQFilt = New QueryFilterClass
            pQFilt.WhereClause = "NZREACH =" & catchID
            pFeatSel.SelectFeatures(pQFilt, esriSelectionResultEnum.esriSelectionResultAdd, False)
            pRow = pCursor.NextRow
        End While
        pCursor.Flush()

        Dim pSelectionSet As ISelectionSet

        pSelectionSet = pFeatSel.SelectionSet
        Dim NumSegs As Long
        NumSegs = pSelectionSet.Count

        Dim pUID As UID
        Dim pUtilityNetworkAnalysisExt As IUtilityNetworkAnalysisExt
        Dim pNetworkAnalysisExt As INetworkAnalysisExt
        Dim pNetworkAnalysisExtFlags As INetworkAnalysisExtFlags
        Dim pTraceFlowSolverGEN As ITraceFlowSolverGEN
        Dim pEnumNetEID_2 As IEnumNetEID
        Dim pEnumNetEID As IEnumNetEID
        Dim pEdgeFlagDisplay As IEdgeFlagDisplay
        Dim pFlagDisplay As IFlagDisplay
        Dim pNetElements As INetElements = Nothing

        pUID = New UID()
        pUtilityNetworkAnalysisExt = Nothing
        pNetworkAnalysisExt = Nothing
        pEdgeFlagDisplay = New EdgeFlagDisplay
        pFlagDisplay = pEdgeFlagDisplay
        Dim pEdgeFlag As EdgeFlagDisplay
        pEnumNetEID = New EnumNetEIDArray
        pEnumNetEID_2 = New EnumNetEIDArray
        Dim pGeom As IGeometry = Nothing
        'get enviroment setings
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        ' FindExtensionByCLSID returns Nothing when the Utility Network Analyst extension is not
        ' loaded, which the next check reports; the result is also kept in the module-level field
        ' that Calc_NutrientC reads.
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)
        pUtilityNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt
        If pUtilityNetworkAnalysisExt Is Nothing Then
            MsgBox("no network")
            Exit Sub
        Else
            pNetworkAnalysisExt = pUtilityNetworkAnalysisExt
        End If
        If pNetworkAnalysisExt.NetworkCount = 0 Then
            MsgBox("no network")
            Exit Sub
        End If

        Dim j As Integer
        Dim pFClass As IFeatureClass
        'Get the network from the first FeatureLayer found that is part of the current network.

        For j = 0 To pNetworkAnalysisExt.FeatureLayerCount - 1
            pFClass = pNetworkAnalysisExt.FeatureLayer(j).FeatureClass
            If pFClass.FeatureType = esriFeatureType.esriFTComplexEdge Or _
                pFClass.FeatureType = esriFeatureType.esriFTSimpleEdge Then
                Exit For
            End If
        Next


        pNetworkAnalysisExt = pUtilityNetworkAnalysisExt
        pNetworkAnalysisExtFlags = pNetworkAnalysisExt
        m_pGeometricNetwork = pNetworkAnalysisExt.CurrentNetwork
        Dim pPointToEID As IPointToEID
        pPointToEID = New PointToEID
        pPointToEID.GeometricNetwork = m_pGeometricNetwork
        pPointToEID.SourceMap = v_pMap
        ' The extension's snap tolerance is in screen pixels, so it is converted to map units
        ' through the active view before being given to PointToEID.
        pPointToEID.SnapTolerance = Pixels2MapUnits(pNetworkAnalysisExt.SnapTolerance, v_pAv)
        Dim Tolerance As Double
        Tolerance = pNetworkAnalysisExt.SnapTolerance

        ' CurrentNetwork is Nothing when the extension has no network chosen; exiting here avoids
        ' reading Network from it below.
        If m_pGeometricNetwork Is Nothing Then
            MsgBox("There is no current geometric network.")
            Exit Sub
        End If

        'Trace from the flagged points and find all connected junctions and edges. 
        'Get the INetElements interface from the network's Network interface.
        pNetElements = m_pGeometricNetwork.Network
        Dim lngCount As Long
        lngCount = 0

        'Initialize a green symbol to represent all of the EIDs returned from the flag trace.
        Dim pRGBColor As RgbColor
        pRGBColor = New RgbColor
        pRGBColor.Red = 0
        pRGBColor.Green = 255
        pRGBColor.Blue = 0
        Dim pSimpleMarkerSymbol As SimpleMarkerSymbol
        pSimpleMarkerSymbol = New SimpleMarkerSymbol
        pSimpleMarkerSymbol.Color = pRGBColor
        pSimpleMarkerSymbol.Outline = False
        pSimpleMarkerSymbol.Size = 7
        pSimpleMarkerSymbol.Style = esriSimpleMarkerStyle.esriSMSSquare
        m_pFlagSymbol = pSimpleMarkerSymbol

        'place flags at start point of each module
        Dim pCursor1 As ICursor = Nothing
        ' A recycling cursor reuses one feature object per NextFeature, which is enough because
        ' only the class ID and OID are read from each feature.
        pSelectionSet.Search(Nothing, True, pCursor1)
        Dim pFeatureCursor1 As IFeatureCursor
        pFeatureCursor1 = pCursor1

        pFeature = pFeatureCursor1.NextFeature
        Dim FCID As Long
        Dim lngFID As Long

        While Not pFeature Is Nothing
            FCID = CType(pFeature.Class, IFeatureClass).FeatureClassID
            lngFID = pFeature.OID

            ' Only the first edge EID returned for each feature is used, and its sub-ID goes on
            ' the flag, so a complex edge made of several elements is flagged on that one element.
            Dim pEdgeEIDs As IEnumNetEID = pNetElements.GetEIDs(FCID, lngFID, esriElementType.esriETEdge)
            pEdgeEIDs.Reset()
            Dim lngEID As Integer = pEdgeEIDs.Next()

            Dim strtjunc As Integer
            Dim endjunc As Integer
            Dim subid As Integer

            ' Features with no valid edge element get no flag and are skipped; lngCount counts
            ' only the flags actually added.
            If pNetElements.IsValidElement(lngEID, esriElementType.esriETEdge) Then
                pNetElements.QueryIDs(lngEID, esriElementType.esriETEdge, strtjunc, endjunc, subid)
                'This is an Edge Flag; hence use the EdgeFlagDisplayClass object.
                pEdgeFlag = New EdgeFlagDisplay

                'Fill out all the required information of an Edge FIag-The EdgeFeatureClassID, EdgeFID, EdgeSubID, Geometry
                'Symbol and the Position on the edge at which the Edge Flag should be displayed.
                With pEdgeFlag
                    .FeatureClassID = FCID
                    .FID = lngFID
                    .SubID = subid
                    .Geometry = pGeom   'The geometry of the flag will be calculated during drawing.
                    .Symbol = m_pFlagSymbol
                End With


                Dim pos As Double
                ' 0.2 places the flag a fifth of the way along the edge, from which its drawing
                ' geometry is computed.
                pos = 0.2
                pEdgeFlagDisplay = pEdgeFlag
                pEdgeFlagDisplay.Percentage = pos

                pNetworkAnalysisExtFlags.AddEdgeFlag(pEdgeFlagDisplay)
                lngCount = lngCount + 1

            End If
            pFeature = pFeatureCursor1.NextFeature
        End While

        ' Call the traceflowsolver

        pTraceFlowSolverGEN = UTIL_coreTraceSetup2()

        If pTraceFlowSolverGEN Is Nothing Then
            MsgBox("No Network present")
            Exit Sub
        End If


        Dim bTraceEnds As Boolean
        Dim enumFlowElem As ESRI.ArcGIS.NetworkAnalysis.esriFlowElements
        ' Whether only flow ends or all connected elements are returned, and which element types,
        ' comes from the extension's current trace settings; esriFMConnected follows connectivity
        ' regardless of flow direction.
        With CType(pUtilityNetworkAnalysisExt, ITraceTasks)
            bTraceEnds = .TraceEnds
            enumFlowElem = .TraceFlowElements
        End With
        If bTraceEnds = True Then
            pTraceFlowSolverGEN.FindFlowEndElements(esriFlowMethod.esriFMConnected, enumFlowElem, pEnumNetEID, pEnumNetEID_2)
            GoTo NextCommand
        Else
            pTraceFlowSolverGEN.FindFlowElements(esriFlowMethod.esriFMConnected, enumFlowElem, pEnumNetEID, pEnumNetEID_2)
            GoTo NextCommand
        End If

NextCommand:
        pNetworkAnalysisExt = pUtilityNetworkAnalysisExt
        Dim pEnumNetEIDBuilder_2 As IEnumNetEIDBuilder
        ' When the solver gives back Nothing, an empty enumeration bound to the network and
        ' element type is used instead, so CreateSelection always receives both junction and edge
        ' sets.
        If pEnumNetEID Is Nothing Then
            pEnumNetEIDBuilder_2 = New EnumNetEIDArray
            With pEnumNetEIDBuilder_2
                .Network = pNetworkAnalysisExt.CurrentNetwork.Network
                .ElementType = esriElementType.esriETJunction
            End With
            m_pResultJunctions = pEnumNetEIDBuilder_2
        Else
            m_pResultJunctions = pEnumNetEID
        End If

        Dim pEnumNetEIDBuilder_1 As IEnumNetEIDBuilder
        If pEnumNetEID_2 Is Nothing Then
            pEnumNetEIDBuilder_1 = New EnumNetEIDArray
            With pEnumNetEIDBuilder_1
                .Network = pNetworkAnalysisExt.CurrentNetwork.Network
                .ElementType = esriElementType.esriETEdge
            End With
            m_pResultEdges = pEnumNetEIDBuilder_1
        Else
            m_pResultEdges = pEnumNetEID_2
        End If
        Dim pNetworkAnalysisExtResults As INetworkAnalysisExtResults

        pNetworkAnalysisExtResults = pUtilityNetworkAnalysisExt
        ' ResultsAsSelection makes the trace result the map's feature selection after old results
        ' are cleared; Calc_NutrientC reads exactly that selection through IMap.FeatureSelection.
        With pNetworkAnalysisExtResults
            .ClearResults()
            .ResultsAsSelection = True
            .CreateSelection(m_pResultJunctions, m_pResultEdges)
        End With
        rstr = "HydroEdge"
        ri = GetLayerByNumber(v_pMap, rstr)
        pFeatLayer = v_pMap.Layer(ri)
        pFeatLayer.Visible = True
        rstr = "nzcoast"
        ri = GetLayerByNumber(v_pMap, rstr)

        pCfeatlayer = v_pMap.Layer(ri)
        pCfeatlayer.Selectable = True

        rstr = "estuary"
        ri = 0
        ri = GetLayerByNumber(v_pMap, rstr)
        pEFeatLayer = v_pMap.Layer(ri)
        pEFeatLayer.Selectable = True
        pEFeatLayer.Visible = True

        pQFilt = New QueryFilterClass
        strQuery = "EST_NAME = '" & Replace(Trim(g_estuary), "'", "''") & "'"
        pQFilt.WhereClause = strQuery
        ' If no estuary feature has this EST_NAME, pFeat is Nothing and reading its Extent throws.
        pFeatureCursor1 = pEFeatLayer.FeatureClass.Search(pQFilt, True)
        Dim pFeat As IFeature = pFeatureCursor1.NextFeature

        Dim pEnv As IEnvelope
        pEnv = pFeat.Extent
        ' With asRatio True the envelope is scaled about its centre, so a 10 km by 8 km estuary
        ' extent becomes 15 km by 9.6 km before zooming.
        pEnv.Expand(1.5, 1.2, True)
        v_pAv.Extent = pEnv
        v_pAv.Refresh()
        m_application.StatusBar.Message(0) = "Working...please wait."
        'clean up

        v_pMap = Nothing

        pNetworkAnalysisExt = Nothing
        pNetworkAnalysisExtFlags = Nothing
        pGeom = Nothing
        pNetElements = Nothing
        v_pAv = Nothing
        pEdgeFlagDisplay = Nothing

        GC.Collect()
        Exit Sub
L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "Proc_estuary")
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Works on whatever features are currently selected in the map and needs the scenario table
    ''' named by g_sceneName plus the globals g_Qflw, g_Lo, g_prism and g_frac.
    ''' </summary>
    Public Sub Calc_NutrientC()
        'calculates the nutrient concentrations in the estuary 
        'macroalgae module must be price calculated
        'first find out the scenario chosen 
        Dim v_pMxDoc As IMxDocument
        v_pMxDoc = m_application.Document
        Dim v_pMap As IMap = v_pMxDoc.FocusMap
        Dim v_pAv As IActiveView = v_pMap
        ' On Error GoTo L0
        'reset abort flag so proceedues can actually run
        g_abort = False
        Dim pTable As ITable
        Dim pFWorkspace As IWorkspace
        Dim i As Integer
        Dim strLayer As String = "catchment"
        Dim pLayer As ILayer
        Dim pQFilt As IQueryFilter
        Dim sIDS As String = System.Environment.CurrentDirectory
        ' SetDllDirectoryA adds the current directory to the Win32 DLL search path, so DLLs loaded
        ' by name later in this method can be found there.
        SetDllDirectoryA(sIDS)

        pLayer = Nothing
        For i = 0 To v_pMap.LayerCount - 1
            If v_pMap.Layer(i).Name = strLayer Then
                pLayer = v_pMap.Layer(i)
                Exit For
            End If
        Next


        pFWorkspace = CType(pLayer, IDataset).Workspace
        Dim path As String
        path = pFWorkspace.PathName
        Dim pFWTable As IFeatureWorkspace
        pFWTable = pFWorkspace
        Dim strTable As String

        'get the default scenario
        strTable = g_sceneName
        ' The scenario table is expected to carry NZREACH, NLOAD, PLOAD and STRTREACH, which the
        ' loop reads for each selected edge.
        pTable = pFWTable.OpenTable(strTable)
        'Note no query string here as only one record
        If pTable Is Nothing Then
            MsgBox("Default scenario does not exist..create one")
            Exit Sub

        End If
        'get the estuaryreach_info4 data 
        Dim pEstReachCursor As ICursor = Nothing
        strTable = "estuaryreach_info4"
        Dim pEstuarytable As ITable = pFWTable.OpenTable(strTable)

        '*******  note I am using estuaryreach_info4 for the calculations with both the N leach and OM leach
        'esturary_info4 has All the reach data 
        'if estuary is not present in database 
        If pEstuarytable Is Nothing Then
            MsgBox("estuary_reach table is not present..")
            Exit Sub
        End If
        'hard coded name of the table ...stays with project
        Dim relTable As IRelationshipClass = Nothing
        'make new relateclass
        Dim pMemoryRelFact As IMemoryRelationshipClassFactory
        pMemoryRelFact = New MemoryRelationshipClassFactory

        Dim pNetworkAnalysisExt As INetworkAnalysisExt
        pNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt
        Dim layerID As Int16
        Dim strLayerr As String
        strLayerr = "HydroEdge"
        layerID = GetLayerByNumber(v_pMap, strLayerr)
        Dim HydroEdgeLayer As IFeatureLayer
        HydroEdgeLayer = v_pMap.Layer(layerID)
        Dim v_HydroEdgeFClass As IFeatureClass

        v_HydroEdgeFClass = HydroEdgeLayer.FeatureClass
        ' The in-memory one-to-one relationship links each HydroEdge feature to the scenario row
        ' with the same NZREACH, with HydroEdge as the origin, so GetObjectsRelatedToObject on an
        ' edge returns its scenario row.
        relTable = pMemoryRelFact.Open("EDGE_join", v_HydroEdgeFClass, "NZREACH", _
    pTable, "NZREACH", "forward", "backward", _
    esriRelCardinality.esriRelCardinalityOneToOne)


        'only show relates to HydroEdgeLayer layer

        Dim pDispRelClass As IDisplayRelationshipClass
        pDispRelClass = HydroEdgeLayer
        ' Clearing the layer's displayed relationship before setting the new one leaves EDGE_join
        ' as the only join shown; it is removed again once the calculation finishes.
        pDispRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)

        'render only this relclass  
        pDispRelClass.DisplayRelationshipClass(relTable, esriJoinType.esriLeftOuterJoin)
        'get the selected features list 
        'put selected reaches into pEnumFeature
        Dim pEnumFeature As IEnumFeature
        pEnumFeature = v_pMap.FeatureSelection
        'calc progress bar max
        Dim numModules As Integer
        numModules = v_pMap.SelectionCount
        ' The trace selection holds junctions and edges, and the count is halved on the assumption
        ' of one junction per edge; 40 selected features give 20, so the 10th edge reports 50
        ' percent.
        numModules = numModules / 2 'onedge, one on node

        'loop throuth them - for every reach in estuaryreachlist, then move inwards gathering data
        Dim f As IFeature
        Dim strtReach As Long
        Dim processedmodules As Integer
        Dim LoadN As Double
        Dim LoadP As Double
        Dim nzReach As Long
        Dim dilutionFactor As Double
        Dim NO3conc As Double
        Dim NH4conc As Double
        Dim pNO3Load As Double
        Dim pLoadSum As Double
        Dim estuaryFLow As Double
        Dim oceanNConc As Double
        Dim oceanPConc As Double
        Dim estuaryID As Integer
        Dim per As Short
        processedmodules = 0
        Dim pEnumFeatureSetup As IEnumFeatureSetup
        pEnumFeatureSetup = pEnumFeature
        With m_application.StatusBar.ProgressBar
            .Message = "Calculating nutrient concentrations..."
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 0
            .Position = 0
            .Show()
        End With

        f = pEnumFeature.Next
        While Not f Is Nothing
            ' Junctions and simple edges are skipped; the jump goes past the trailing Next because
            ' the enumerator has already advanced.
            If Not f.FeatureType = esriFeatureType.esriFTComplexEdge Then
                f = pEnumFeature.Next
                GoTo NextOnew
            End If

            processedmodules = processedmodules + 1
            ' Each processed edge needs a scenario row with its NZREACH; without one, Next returns
            ' Nothing and the reads that follow throw.
            Dim row As IObject = relTable.GetObjectsRelatedToObject(f).Next()
            nzReach = f.Value(f.Class.Fields.FindField("NZREACH"))


            LoadN = row.Value(row.Table.FindField("NLOAD"))
            LoadP = row.Value(row.Table.Fields.FindField("PLOAD"))
            strtReach = row.Value(row.Table.Fields.FindField("STRTREACH"))

            'put progress bar message and update 

            per = Int((processedmodules / numModules) * 100)
            ' The progress bar moves only on multiples of 5 percent; 7 of 40 edges gives Int(17.5)
            ' = 17 and leaves it unchanged.
            If per Mod 5 = 0 Then
                m_application.StatusBar.ProgressBar.Position = per
            End If

            pQFilt = New QueryFilterClass
            pQFilt.WhereClause = "NZREACH = " & Str(nzReach)
            ' Only the first estuaryreach_info4 row for the reach is used, and a reach with no row
            ' adds nothing; estuaryID, the ocean concentrations and dilutionFactor are overwritten
            ' on each match, so they end with the last matched reach's values.
            pEstReachCursor = pEstuarytable.Search(pQFilt, True)
            If pEstuarytable.RowCount(pQFilt) > 0 Then
                Dim pSceneRow1 As IRow
                pSceneRow1 = pEstReachCursor.NextRow
                estuaryID = pSceneRow1.Value(pEstReachCursor.FindField("EST__"))
                NO3conc = pSceneRow1.Value(pEstReachCursor.FindField("NO3_R"))
                NH4conc = pSceneRow1.Value(pEstReachCursor.FindField("NH4_R"))
                oceanNConc = pSceneRow1.Value(pEstReachCursor.FindField("OceanN_mea"))
                oceanPConc = pSceneRow1.Value(pEstReachCursor.FindField("OceanP_mea"))
                Dim sal As Double
                sal = pSceneRow1.Value(pEstReachCursor.FindField("OceanSalin"))
                dilutionFactor = pSceneRow1.Value(pEstReachCursor.FindField("Dilution_R"))

                Dim nextflow As Double
                nextflow = pSceneRow1.Value(pEstReachCursor.FindField("inflow_l_s"))

                'collecting the load and flowing down the sites 
                'LoadN and loadP are the reach entering loads for fluxes and macroalgae loading
                If strtReach > 0 Then

                    ' NLoad is kg/y  , nno3conc is mg/m3 
                    pNO3Load = pNO3Load + (LoadN * NO3conc)
                    pLoadSum = pLoadSum + LoadP
                    'the flow is L/sec
                    estuaryFLow = estuaryFLow + nextflow / 1000 ' convert to cumecs

                End If
            End If

            'end of module processing
            f = pEnumFeature.Next
NextOnew:
        End While

        Dim Qflw As Single
        Dim Lo As Single
        Dim Prism As Single
        Dim Frac As Single
        Dim EstNum As Single
        Dim Dilution As Single
        Dim ExtraOut As Single
        Qflw = CSng(g_Qflw)
        Lo = CSng(g_Lo)
        Prism = CSng(g_prism)
        Frac = CSng(g_frac)
        EstNum = estuaryID
        ' The estuary number passed in is the one from the last matched row, and the Single-typed
        ' globals are converted before the call.
        FortranInterop.CLUESestuary(EstNum, Qflw, Lo, Prism, Frac, Dilution, ExtraOut)
        ' Whatever Dilution holds after the call replaces the Dilution_R value read from the
        ' table, and that is the factor used below.
        dilutionFactor = Dilution

        ' convert load to kg/s and divide by the estuary flow to return a concentration
        Dim botLN As Double
        ' 31557600 is the number of seconds in a 365.25-day year; 100 kg/y into 2 m3/s gives 100e9
        ' / 31557600 / 2, about 1584.4. With no start reach matched the flow is zero, and the
        ' Double division yields Infinity or NaN rather than an error.
        botLN = pNO3Load * 1000000000.0 / 31557600.0 / estuaryFLow
        Dim botLP As Double
        botLP = pLoadSum * 1000000000.0 / 31557600.0 / estuaryFLow

        'all  Conc after removal of ocean
        Dim estuaryNconc As Double
        Dim estuaryPconc As Double
        ' River and ocean water are mixed by the dilution factor D as (river + ocean × (D − 1)) /
        ' D; with river 1584.4, ocean 20 and D 5 this gives (1584.4 + 80) / 5 = 332.9.
        estuaryNconc = (botLN + (oceanNConc * (dilutionFactor - 1))) / dilutionFactor ' conc gained by system
        estuaryPconc = (botLP + (oceanPConc * (dilutionFactor - 1))) / dilutionFactor 'conc g
        '  the result should return  g/m3 or mg/l
        'estuaries
        Dim rstr As String
        Dim ri As Long
        rstr = "estuary"
        'get this layer and change its symbology 
        ri = GetLayerByNumber(v_pMap, rstr)
        Dim pFeatLayer As IFeatureLayer
        pFeatLayer = v_pMap.Layer(ri)

        Dim pEstQFilt As IQueryFilter
        Dim strEQuery As String
        Dim pCursor As ICursor
        Dim pFeature As IFeature

        pEstQFilt = New QueryFilterClass
        strEQuery = "est_name = '" & Replace(Trim(g_estuary), "'", "''") & "'"
        pEstQFilt.WhereClause = strEQuery
        ' A non-recycling update cursor is used because the row is modified and written back; only
        ' the first feature with this name is updated, and with none pFeature is Nothing and the
        ' next assignment throws.
        pCursor = pFeatLayer.FeatureClass.Update(pEstQFilt, False)
        pFeature = pCursor.NextRow

        Dim fldIndex As Integer

        fldIndex = pCursor.Fields.FindField("nconc")
        pFeature.Value(fldIndex) = estuaryNconc
        fldIndex = pCursor.Fields.FindField("pconc")
        pFeature.Value(fldIndex) = estuaryPconc

        pCursor.UpdateRow(pFeature)
        ' UpdateRow writes the changed values through the cursor, and Flush pushes any buffered
        ' writes to the table.
        pCursor.Flush()

        Dim pGxFile As IGxFile = New GxLayer
        Dim pGxLayer As IGxLayer
        pGxLayer = pGxFile

        ' Make an IGeoFeatureLayer from the input layer, and copy the 
        ' symbology from the template layer (the one you picked) to it. 
        Dim pGeoFLayer As IGeoFeatureLayer = pFeatLayer

        Dim pGxFile2 As IGxFile = New GxLayer
        Dim pGxlayer2 As IGxLayer
        Dim fname As String
        pGxlayer2 = pGxFile2
        ' estuaries.lyr must be in the data folder and use a class-breaks renderer, or the cast
        ' below fails.
        fname = g_path & "\estuaries.lyr"
        pGxFile2.Path = fname
        Dim v_pGLayer As IGeoFeatureLayer
        v_pGLayer = pGxlayer2.Layer

        ' The renderer from the template layer file is assigned to the estuary layer, then its
        ' classification field is switched to Nconc so the class breaks apply to the values just
        ' written.
        pGeoFLayer.Renderer = v_pGLayer.Renderer

        'change its field name
        Dim pClassRenderer As IClassBreaksRenderer
        pClassRenderer = pGeoFLayer.Renderer
        pClassRenderer.Field = "Nconc"
        pGeoFLayer.Visible = True

        m_application.StatusBar.Message(0) = "Calculation complete..."
        m_application.StatusBar.ProgressBar.Hide()
        Beep()
        MsgBox("Run complete, use 'info' to veiw results")
        Call clearTraces()
        v_pAv.Refresh()
        v_pMxDoc.UpdateContents()
        'turn off the displayed flow load
        strLayerr = "HydroEdge"
        layerID = GetLayerByNumber(v_pMap, strLayerr)
        pFeatLayer = v_pMap.Layer(layerID)
        v_HydroEdgeFClass = pFeatLayer.FeatureClass
        pDispRelClass = pFeatLayer
        ' Passing Nothing removes the EDGE_join display, so HydroEdge shows only its own
        ' attributes again after the run.
        pDispRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        pEnumFeature = Nothing
        f = Nothing
        pFeature = Nothing
        pTable = Nothing
        pEstuarytable = Nothing
        pEstReachCursor = Nothing
        pEstQFilt = Nothing
        pQFilt = Nothing

        GC.Collect()
        Exit Sub
L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, MsgBoxStyle.OkOnly, "Calc_Nutrient")
        GC.Collect()
    End Sub
End Class
