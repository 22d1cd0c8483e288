' Runs an estuary analysis in ArcMap in two stages that meet through the map's feature selection.
' Proc_estuary reads the reaches listed for the chosen estuary from the estuaryreach_info4 table
' and selects the matching HydroEdge features. It puts an edge flag on each one, traces the
' connected network with the utility network analysis extension, turns the result into a map
' selection and zooms to the estuary. Calc_NutrientC then walks the complex edges in that
' selection and joins each to the scenario table to sum loads and flows from start reaches. It
' mixes the river concentration with ocean values using the dilution returned by the native
' routine, and writes the results and symbology to the estuary layer, so it expects Proc_estuary
' to have run first.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Output

Imports System.Math

Public Class clsEstuary
    Dim m_application As ESRI.ArcGIS.Framework.IApplication
    Dim m_frm As CluesMenu

    ''' <summary>
    ''' Symbol given to every edge flag; Proc_estuary sets it to a green square of size 7 before
    ''' placing flags.
    ''' </summary>
    Dim m_pFlagSymbol As ISimpleMarkerSymbol
    Dim m_pGeometricNetwork As ESRI.ArcGIS.Geodatabase.IGeometricNetwork
    ''' <summary>
    ''' Edge EID of the feature currently being flagged; it is overwritten for each feature in the
    ''' selection.
    ''' </summary>
    Dim m_lEID As Integer

    Dim m_pPoint As IPoint
    Dim m_pGeometry As IGeometry

    Dim m_pFeedbackEnv As INewEnvelopeFeedback

    Public m_pLayer As IFeatureLayer
    Public m_pGContainer As IGraphicsContainer

    ''' <summary>
    ''' With Option Strict Off, the form is converted to CluesMenu at run time, so a form of any
    ''' other type fails here.
    ''' </summary>
    Public Sub New(ByRef p_form As Form)
        MyBase.New()
        m_frm = p_form
        m_application = My.ArcMap.Application
    End Sub
    ''' <summary>
    ''' Builds the estuary's reach selection, flags it, traces the network from those flags and
    ''' leaves the traced features selected for Calc_NutrientC.
    ''' </summary>
    Sub Proc_estuary()
        Dim id1, id2, id3 As Integer
        Dim pDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pDoc.FocusMap
        Dim pActiveView As IActiveView = pMap
        ' Any runtime error after this point jumps to errHandler, which reports it and leaves.
        On Error GoTo errHandler

        ClearTraces()

        Dim i As Integer

        Dim pname As String

        Dim pTable As ITable

        Dim pinfoTable As String = "estuaryreach_info4"

        Dim datasetname As String
        Dim pFLayer As ESRI.ArcGIS.Carto.ILayer = Nothing

        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pWorkspaceName As String

        Dim pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace

        Dim qyear As Long
        Dim pField As Integer
        Dim reachlayer As IFeatureLayer
        Dim layerindex As Integer
        Dim layerName As String

        Dim pFilter As IQueryFilter
        Dim pSelectionSet As ISelectionSet

        Dim pCursor2 As ICursor
        Dim pFCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pRowCursor As IRow
        Dim m_totalCount As Long

        Dim FCID, FID As Long
        Dim pEnumNetEID As ESRI.ArcGIS.Geodatabase.IEnumNetEID
        Dim pUID As UID
        Dim pUtilNetAnaExt As IUtilityNetworkAnalysisExt
        Dim pEdgeFlagDisplay As IEdgeFlagDisplay
        Dim pFlagDisplay As IFlagDisplay
        Dim pExt As INetworkAnalysisExt
        Dim pNetworkAnalysisExtFlags As INetworkAnalysisExtFlags
        Dim pNetworkAnalysisExtResults As INetworkAnalysisExtResults
        Dim pTFS As ITraceFlowSolverGEN
        Dim edgeEnumEIDresults As IEnumNetEID
        Dim pTraceTasks As ITraceTasks
        Dim pResult As IEnumNetEID
        Dim pEnumNetEIDBuilder As IEnumNetEIDBuilder
        Dim flowElements As ESRI.ArcGIS.NetworkAnalysis.esriFlowElements
        Dim bTraceEnds As Boolean
        Dim bResults As Boolean
        Dim pGeom As IGeometry
        Dim uSnapTol As Integer
        Dim pPointToEID As IPointToEID
        Dim dFlagPercent As Double
        Dim index As Integer
        Dim FeatureClass As IFeatureClass
        Dim pFeatureClass As IFeatureClass
        Dim pEstuaryClass As IFeatureClass
        Dim aFeature As IFeature
        Dim eStuaryBoundary As IEnvelope

        Dim pCursor3 As ICursor
        Dim pCursor4 As ICursor

        Dim oFeatureSelection As IFeatureSelection

        'reset clues variables
        g_abort = False

        datasetname = "catchment"

        ' The first layer whose name matches exactly is used; its workspace is where the info
        ' table is opened.
        For i = 0 To pMap.LayerCount - 1
            If pMap.Layer(i).Name = datasetname Then
                pFLayer = pMap.Layer(i)
                Exit For
            End If
        Next i

        pDataset = pFLayer
        pWorkspace = pDataset.Workspace
        pWorkspaceName = pWorkspace.PathName

        pFeatureWorkspace = pWorkspace
        pTable = pFeatureWorkspace.OpenTable(pinfoTable)
        ' Doubling each apostrophe keeps a name that contains one a valid SQL literal, so a quote
        ' in g_estuary becomes two quotes inside the where clause.
        pname = "est_name = '" & Trim(g_estuary).Replace("'", "''") & "'"

        pCursor2 = PerformAttributeQuery(pTable, pname)

        ' The field index is looked up once and reused for every row the cursor returns.
        pField = pCursor2.Fields.FindField("NZREACH")

        '***********************************************************************************************
        ' ROLL THROUGH THE REACHES WITH THE SAME NAME AND BUILD AN ESTUARY SELECTION
        '************************************************************************************************
        reachlayer = New ESRI.ArcGIS.Carto.FeatureLayer
        ' Selectability is turned off on the coast, catchment and estuaries layers and on for
        ' HydroEdge while the trace runs; the coast and estuary layers are made selectable again
        ' near the end.
        pFLayer.Visible = False

        layerName = "nzcoast"
        layerindex = GetLayerByNumber(pMap, layerName)
        reachlayer = pMap.Layer(layerindex)
        reachlayer.Selectable = False

        layerName = "catchment"
        layerindex = GetLayerByNumber(pMap, layerName)
        reachlayer = pMap.Layer(layerindex)
        reachlayer.Selectable = False

        layerName = "estuaries"
        layerindex = GetLayerByNumber(pMap, layerName)
        reachlayer = pMap.Layer(layerindex)
        reachlayer.Selectable = False
        reachlayer.Visible = False

        'set to HydroEdge layer selecting attributes
        layerName = "HydroEdge"
        layerindex = GetLayerByNumber(pMap, layerName)
        reachlayer = pMap.Layer(layerindex)
        reachlayer.Selectable = True


        pCursor3 = Nothing
        oFeatureSelection = TryCast(reachlayer, IFeatureSelection)
        pRowCursor = pCursor2.NextRow

        ' Each NZREACH adds to the HydroEdge selection with esriSelectionResultAdd, so the
        ' selection grows across rows and a repeated reach just selects the same features again.
        Do Until pRowCursor Is Nothing
            'get the nzreach id to select with
            qyear = CInt(pRowCursor.Value(pField))

            pFilter = New QueryFilterClass
            pFilter.WhereClause = "NZREACH =" & qyear
            oFeatureSelection.SelectFeatures(pFilter, esriSelectionResultEnum.esriSelectionResultAdd, False)
            pRowCursor = pCursor2.NextRow
        Loop

        pCursor2.Flush()

        pSelectionSet = oFeatureSelection.SelectionSet
        m_totalCount = pSelectionSet.Count

        '***********************************************************************************************
        'INITIALISE TRACE TURN OFF TRACE BUT GET NETWORK TO DO SELECTIONS
        '***********************************************************************************************

        pUID = New UIDClass
        pUtilNetAnaExt = Nothing
        pEdgeFlagDisplay = New EdgeFlagDisplayClass
        pFlagDisplay = pEdgeFlagDisplay
        pResult = New EnumNetEIDArrayClass
        edgeEnumEIDresults = New EnumNetEIDArrayClass
        pGeom = Nothing
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        ' The extension is looked up by its ProgID and stored for later use; if it is missing, the
        ' method stops before any flag is placed.
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)
        pUtilNetAnaExt = m_pUtilityNetworkAnalysisExt
        If pUtilNetAnaExt Is Nothing Then
            MsgBox("no network")
            Exit Sub
        End If
        pExt = pUtilNetAnaExt

        'Make sure their is a network
        If pExt.NetworkCount = 0 Then
            MsgBox("no network")
            Exit Sub
        End If

        'FIND THE EDGE LAYER----------

        For index = 0 To pExt.FeatureLayerCount - 1
            FeatureClass = pExt.FeatureLayer(index).FeatureClass
            If FeatureClass.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge Or FeatureClass.FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimpleEdge Then Exit For
        Next


        pExt = pUtilNetAnaExt
        pNetworkAnalysisExtFlags = pExt

        m_pGeometricNetwork = pExt.CurrentNetwork

        pPointToEID = New PointToEIDClass
        With pPointToEID
            .GeometricNetwork = m_pGeometricNetwork
            .SourceMap = pMap
            .SnapTolerance = Pixels2MapUnits(pExt.SnapTolerance, pActiveView)
        End With
        uSnapTol = pExt.SnapTolerance

        ' Without a current geometric network, EIDs cannot be resolved, so the method stops here.
        If m_pGeometricNetwork Is Nothing Then
            MsgBox("There is no current geometric network.")
            Exit Sub
        End If

        Dim pNetwork2 As INetElements = m_pGeometricNetwork.Network
        Dim aJucntionFeature As IPoint = Nothing
        Dim aPageEID As Long = 0
        Dim eJunctionID As Long = 0
        Dim m_pMovingVertexColor As RgbColor
        Dim MovingSymbol As SimpleMarkerSymbol

        ' Define the symbol to flag eids
        m_pMovingVertexColor = New RgbColor
        With m_pMovingVertexColor
            .Red = 0
            .Green = 255
            .Blue = 0
        End With

        MovingSymbol = New SimpleMarkerSymbol
        With MovingSymbol
            .Color = m_pMovingVertexColor
            .Outline = False
            .Size = 7
            .Style = esriSimpleMarkerStyle.esriSMSSquare
        End With
        m_pFlagSymbol = MovingSymbol

        pCursor4 = Nothing
        ' A recycling cursor reuses one feature object, so each feature's class and OID are read
        ' before NextFeature is called again.
        pSelectionSet.Search(Nothing, True, pCursor4)
        pFCursor = pCursor4

        pFeature = pFCursor.NextFeature
        Do While Not (pFeature Is Nothing)
            pFeatureClass = pFeature.Class
            FCID = pFeatureClass.FeatureClassID
            FID = pFeature.OID

            ' Only the first edge EID of each feature is flagged, even when a feature maps to
            ' several network edges.
            pEnumNetEID = pNetwork2.GetEIDs(FCID, FID, esriElementType.esriETEdge)
            pEnumNetEID.Reset()
            m_lEID = pEnumNetEID.Next()

            ' A feature whose first EID is not a valid edge gets no flag.
            If pNetwork2.IsValidElement(m_lEID, esriElementType.esriETEdge) Then
                ' QueryIDs returns the user class ID, user ID and sub ID; only the sub ID (id3) is
                ' needed for the flag.
                pNetwork2.QueryIDs(m_lEID, esriElementType.esriETEdge, id1, id2, id3)

                pFlagDisplay = New ESRI.ArcGIS.NetworkAnalysis.EdgeFlagDisplay
                ' Create the edge flag
                With pFlagDisplay
                    .FeatureClassID = FCID
                    .FID = FID
                    .SubID = id3
                    .Geometry = pGeom
                    .Symbol = m_pFlagSymbol
                End With
                ' The percentage places the flag 20% of the way along the edge.
                dFlagPercent = 0.2

                pEdgeFlagDisplay = pFlagDisplay
                pEdgeFlagDisplay.Percentage = dFlagPercent

                pNetworkAnalysisExtFlags.AddEdgeFlag(pEdgeFlagDisplay)
                aPageEID += 1
            End If
            pFeature = pFCursor.NextFeature
        Loop

        ' The solver returned here is what runs the trace; if it is Nothing, no trace can run and
        ' the method stops.
        pTFS = UTIL_coreTraceSetup2()

        If pTFS Is Nothing Then
            MsgBox("No Network present", MsgBoxStyle.OkOnly)
            Exit Sub
        End If


        'run trace
        pTraceTasks = pUtilNetAnaExt
        ' The extension's own settings decide whether only the ends of the traced flow or every
        ' element along it are returned.
        bTraceEnds = pTraceTasks.TraceEnds
        flowElements = pTraceTasks.TraceFlowElements

        If bTraceEnds Then
            ' With esriFMConnected, every element connected to the flags is found; the third
            ' argument receives junctions and the fourth receives edges.
            pTFS.FindFlowEndElements(esriFlowMethod.esriFMConnected, flowElements, edgeEnumEIDresults, pResult)
        Else
            pTFS.FindFlowElements(esriFlowMethod.esriFMConnected, flowElements, edgeEnumEIDresults, pResult)
        End If

        pExt = pUtilNetAnaExt

        ' If either output is missing, an empty enumeration of the right element type is used
        ' instead, so CreateSelection always gets a junction set and an edge set.
        If edgeEnumEIDresults Is Nothing Then
            pEnumNetEIDBuilder = New EnumNetEIDArrayClass

            pEnumNetEIDBuilder.Network = pExt.CurrentNetwork.Network

            ' Tell the ENEB what sort of EIDs are being put into it.
            pEnumNetEIDBuilder.ElementType = ESRI.ArcGIS.Geodatabase.esriElementType.esriETJunction

            ' Cast the Builder as an IEnumNetEID
            m_pResultJunctions = pEnumNetEIDBuilder
        Else
            m_pResultJunctions = edgeEnumEIDresults
        End If

        If pResult Is Nothing Then
            pEnumNetEIDBuilder = New EnumNetEIDArrayClass
            pEnumNetEIDBuilder.Network = pExt.CurrentNetwork.Network
            pEnumNetEIDBuilder.ElementType = ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge
            m_pResultEdges = pEnumNetEIDBuilder
        Else
            m_pResultEdges = pResult
        End If

        ' Earlier results are cleared, and ResultsAsSelection makes CreateSelection select the
        ' traced features rather than draw them; this selection is what Calc_NutrientC later
        ' enumerates.
        pNetworkAnalysisExtResults = pUtilNetAnaExt
        pNetworkAnalysisExtResults.ClearResults()
        pNetworkAnalysisExtResults.ResultsAsSelection = True
        bResults = pNetworkAnalysisExtResults.ResultsAsSelection
        pNetworkAnalysisExtResults.CreateSelection(m_pResultJunctions, m_pResultEdges)

        layerName = "HydroEdge"
        layerindex = GetLayerByNumber(pMap, layerName)
        reachlayer = pMap.Layer(layerindex)
        reachlayer.Visible = True

        layerName = "nzcoast"
        layerindex = GetLayerByNumber(pMap, layerName)
        reachlayer = pMap.Layer(layerindex)
        reachlayer.Selectable = True

        layerName = "estuary"
        layerindex = GetLayerByNumber(pMap, layerName)
        reachlayer = pMap.Layer(layerindex)
        reachlayer.Selectable = True
        reachlayer.Visible = True

        pFilter = New QueryFilterClass

        pname = "EST_NAME = '" & Trim(g_estuary).Replace("'", "''") & "'"

        pFilter.WhereClause = pname
        pEstuaryClass = reachlayer.FeatureClass


        'boundary envelope
        pFCursor = pEstuaryClass.Search(pFilter, True)
        aFeature = pFCursor.NextFeature
        eStuaryBoundary = aFeature.Extent
        ' With asRatio True, the width is scaled by 1.5 and the height by 1.2 about the centre, so
        ' a 1000 by 500 envelope becomes 1500 by 600.
        eStuaryBoundary.Expand(1.5, 1.2, True)
        pActiveView.Extent = eStuaryBoundary
        pActiveView.Refresh()

        m_application.StatusBar.Message(0) = "Working...please wait."

        ' Dropping the COM references before GC.Collect lets the runtime release them before the
        ' method returns.
        pMap = Nothing
        pExt = Nothing
        pNetworkAnalysisExtFlags = Nothing
        pPointToEID = Nothing

        pGeom = Nothing

        pNetwork2 = Nothing

        pActiveView = Nothing
        pFlagDisplay = Nothing
        pEdgeFlagDisplay = Nothing
        GC.Collect()
        Exit Sub

' No layer state is restored here, so layers hidden earlier in the method stay hidden after an
' error.
errHandler:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, , "Proc_estuary")
        GC.Collect()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Sums loads and flows over the selected start reaches, gets a dilution from the native
    ''' routine, and stores the mixed nitrogen and phosphorus concentrations on the estuary feature
    ''' before restyling the layer.
    ''' </summary>
    Public Sub Calc_NutrientC()
        Dim pDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pDoc.FocusMap
        Dim pActiveView As IActiveView = pMap
        On Error GoTo errHandler

        Dim rawNutrientC As Double
        Dim rawPhopsphorusC As Double
        Dim totalFlow_m3s As Double
        Dim salinity As Double
        Dim i As Integer
        Dim FieldPos As Integer

        Dim datasetname As String
        Dim pFLayer As ESRI.ArcGIS.Carto.ILayer

        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pWorkspaceName As String

        Dim pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim sname As String

        Dim pTable, pTable2 As ITable

        Dim pCursor As ICursor = Nothing
        g_abort = False

        Dim pCursor1 As ICursor
        Dim pinfoTable As String

        Dim pFilter As IQueryFilter
        Dim pquerycursor As IQueryFilter

        Dim pFeature As IFeature
        Dim pRowCursor As IRowBuffer
        Dim aRowBuffer As IRowBuffer

        Dim reachCount As Long
        Dim nzreach As Long
        Dim startreach As Long
        Dim countingData As Integer
        Dim percelComp As Short

        Dim streamflow As Double
        Dim nLoad, pLoad As Double
        Dim NO3_fluxes, NH4_fluxes As Double
        Dim NO3_Ocean, NH4_Ocean As Double
        ' A year of 365.25 days, which is 31,557,600 seconds.
        Const seconds_y As Double = 365.25 * 86400
        Dim Dilution_R, DIN_Nitrate, DIP_Ocean As Double
        Dim nutrientC_conc, phosC_conc As Double

        Dim pRelationshipClassFactory As ESRI.ArcGIS.Geodatabase.IMemoryRelationshipClassFactory
        Dim pRelationshipClass As ESRI.ArcGIS.Geodatabase.IRelationshipClass
        Dim pDisplayRelationshipClass As ESRI.ArcGIS.Carto.IDisplayRelationshipClass
        Dim iRelationshipClassArray As esriSystem.ISet
        Dim vObject As ESRI.ArcGIS.Geodatabase.IObject

        Dim pFeatureLayer As IFeatureLayer

        ' Sets the Windows path before loading the DLL
        Dim pPathH As String = Environment.CurrentDirectory
        ' Adding the working directory to the DLL search path lets the native library called later
        ' be found there.
        SetDllDirectoryA(pPathH)

        ' Get the catchment layer

        datasetname = "catchment"
        pFLayer = Nothing

        For i = 0 To pMap.LayerCount - 1
            If pMap.Layer(i).Name = datasetname Then
                pFLayer = pMap.Layer(i)
                Exit For
            End If
        Next i

        pDataset = pFLayer
        pWorkspace = pDataset.Workspace
        pWorkspaceName = pWorkspace.PathName

        ' Open a connection to database

        pFeatureWorkspace = pWorkspace

        ' The scenario table named by g_sceneName supplies NLOAD, PLOAD and STRTREACH for each
        ' reach.
        sname = g_sceneName
        pTable = pFeatureWorkspace.OpenTable(sname)

        If pTable Is Nothing Then
            MsgBox("Default scenario does not exist..create one")
            Exit Sub
        End If
        pinfoTable = "estuaryreach_info4"

        pTable2 = pFeatureWorkspace.OpenTable(pinfoTable)

        If pTable2 Is Nothing Then
            MsgBox("estuary_reach table is not present..")
            Exit Sub
        End If

        'set the order of tables for join: edge joins to the scenario table

        pRelationshipClass = Nothing
        pRelationshipClassFactory = New MemoryRelationshipClassFactory
        Dim apUtilityNetworkAnalysisExt As ESRI.ArcGIS.EditorExt.INetworkAnalysisExt
        apUtilityNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt
        Dim aLayerName As String

        aLayerName = "HydroEdge"
        Dim Layerpos As Long
        Layerpos = CShort(GetLayerByNumber(pMap, aLayerName))
        Dim pLayera As IFeatureLayer = pMap.Layer(Layerpos)
        Dim pFeatureClass1 As ESRI.ArcGIS.Geodatabase.IFeatureClass = pLayera.FeatureClass

        ' The in-memory one-to-one relationship pairs each HydroEdge feature with the scenario row
        ' that has the same NZREACH.
        pRelationshipClass = pRelationshipClassFactory.Open("EDGE_join", pFeatureClass1, "NZREACH", pTable, "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

        ' Changes display

        pDisplayRelationshipClass = pLayera
        ' Passing Nothing first removes any join already on the layer before the new one is
        ' applied.
        pDisplayRelationshipClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        pDisplayRelationshipClass.DisplayRelationshipClass(pRelationshipClass, esriJoinType.esriLeftOuterJoin)

        Dim IEnumFeature As IEnumFeature
        IEnumFeature = pMap.FeatureSelection

        Dim vCount, counter As Integer
        vCount = pMap.SelectionCount

        ' Assigning to an Integer rounds to even, so 41 selected features give 20.5 and then 20;
        ' the progress bar treats half the selection as the edges to be processed.
        vCount = vCount / 2
        counter = 0

        ' Step Progressor for percent complete
        Dim IFeatureCursor As IEnumFeatureSetup
        IFeatureCursor = IEnumFeature

        With m_application.StatusBar.ProgressBar
            .Message = "Calculating nutrient concentrations..."
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 0
            .Position = 0
            .Show()
        End With

        'the code below will need to be different if 10.x web joins are used because
        'searching on the table is not presently allowed.
        'it might be easier to modify the code to use an edge layer in an in_memory workspace


        pFeature = IEnumFeature.Next

        ' Both branches advance the enumerator; without that, a skipped feature would repeat
        ' forever. Only complex edges are processed.
        Do Until pFeature Is Nothing
            If pFeature.FeatureType <> esriFeatureType.esriFTComplexEdge Then
                pFeature = IEnumFeature.Next
            Else
                counter += 1

                ' Because the relationship is one-to-one, the first related object is the reach's
                ' scenario row.
                iRelationshipClassArray = pRelationshipClass.GetObjectsRelatedToObject(pFeature)

                vObject = iRelationshipClassArray.Next
                nzreach = pFeature.Value(pFeature.Class.Fields.FindField("NZREACH"))
                nLoad = vObject.Value(vObject.Table.FindField("NLOAD"))
                pLoad = vObject.Value(vObject.Table.Fields.FindField("PLOAD"))
                startreach = vObject.Value(vObject.Table.Fields.FindField("STRTREACH"))

                ' Progress bar
                percelComp = Int(counter / vCount * 100)

                If percelComp Mod 5 = 0 Then

                    m_application.StatusBar.ProgressBar.Position = percelComp
                End If

                pquerycursor = New QueryFilterClass
                pquerycursor.WhereClause = "NZREACH = " & Str(nzreach)


                pCursor1 = pTable2.Search(pquerycursor, True)

                ' The row count is taken separately so that reaches with no info row are skipped.
                reachCount = pTable2.RowCount(pquerycursor)

                If reachCount > 0 Then
                    ' Only the first info row per reach is read; countingData, the ocean values
                    ' and the salinity are overwritten for each matched reach, so after the loop
                    ' they hold the last matched reach's values.
                    aRowBuffer = pCursor1.NextRow
                    countingData = aRowBuffer.Value(pCursor1.FindField("EST__"))
                    NO3_fluxes = aRowBuffer.Value(pCursor1.FindField("NO3_R"))
                    NH4_fluxes = aRowBuffer.Value(pCursor1.FindField("NH4_R"))
                    NO3_Ocean = aRowBuffer.Value(pCursor1.FindField("OceanN_mea"))
                    NH4_Ocean = aRowBuffer.Value(pCursor1.FindField("OceanP_mea"))
                    salinity = aRowBuffer.Value(pCursor1.FindField("OceanSalin"))
                    Dilution_R = aRowBuffer.Value(pCursor1.FindField("Dilution_R"))

                    streamflow = aRowBuffer.Value(pCursor1.FindField("inflow_l_s"))

                    ' Only reaches with a positive STRTREACH contribute. The nitrogen load is
                    ' scaled by NO3_fluxes, while the phosphorus load is added unscaled.
                    If startreach > 0 Then

                        rawNutrientC += nLoad * NO3_fluxes
                        rawPhopsphorusC += pLoad

                        ' The flows of the start reaches add up, as their loads do. For example,
                        ' 2500 l/s becomes 2.5 m3/s.
                        totalFlow_m3s += streamflow / 1000

                    End If
                End If
                pFeature = IEnumFeature.Next
            End If
        Loop

        Dim OutplutQ As Single
        Dim calculate_0 As Single
        Dim Lo As Single
        Dim Flo As Single
        Dim prism As Single
        Dim fracs As Single
        Dim neum As Single
        ' The globals are copied into Single variables because that is the type the native call
        ' takes; neum carries the last reach's countingData.
        Lo = g_Lo
        Flo = g_Qflw
        fracs = g_frac
        prism = g_prism
        neum = countingData

        ' OutplutQ comes back as the dilution ratio and replaces the table's Dilution_R;
        ' calculate_0 is not used afterwards.
        FortranInterop.CLUESestuary(neum, Flo, Lo, prism, fracs, OutplutQ, calculate_0)

        Dilution_R = OutplutQ

        ' The annual loads are scaled by 1e9 per year's seconds and divided by the summed flow.
        ' For example, 3.15576 gives 3.15576e9 / 31,557,600 = 100, and with 2 m3/s of flow the
        ' result is 50. Double division by a zero flow gives Infinity or NaN, not an error.
        nutrientC_conc = ((rawNutrientC * 1000000000 / seconds_y) / totalFlow_m3s)
        phosC_conc = ((rawPhopsphorusC * 1000000000 / seconds_y) / totalFlow_m3s)

        ' This is a mix of one part river water and Dilution_R - 1 parts ocean water. For example,
        ' a river value of 50, an ocean value of 10 and a dilution of 5 give (50 + 40) / 5 = 18.
        DIN_Nitrate = (nutrientC_conc + (NO3_Ocean * (Dilution_R - 1))) / Dilution_R
        DIP_Ocean = (phosC_conc + (NH4_Ocean * (Dilution_R - 1))) / Dilution_R

        'save results to a table for comparison with model input values
        datasetname = "estuary"

        Dim attname As String

        Layerpos = GetLayerByNumber(pMap, datasetname)
        pFeatureLayer = pMap.Layer(Layerpos)
        pFilter = New QueryFilterClass

        attname = "est_name = '" & Trim(g_estuary).Replace("'", "''") & "'"
        pFeatureClass1 = pFeatureLayer.FeatureClass
        With pFilter
            .WhereClause = attname
        End With

        ' The update cursor writes to the first estuary feature whose name matches; UpdateRow
        ' stores the buffer and Flush commits it.
        pCursor = pFeatureClass1.Update(pFilter, False)

        pRowCursor = pCursor.NextRow

        FieldPos = pCursor.Fields.FindField("nconc")
        pRowCursor.Value(FieldPos) = DIN_Nitrate
        FieldPos = pCursor.Fields.FindField("pconc")
        pRowCursor.Value(FieldPos) = DIP_Ocean

        pCursor.UpdateRow(pRowCursor)
        pCursor.Flush()

        'Apply the estuary symbology to this layer
        Dim cpAtlasR As ESRI.ArcGIS.Catalog.IGxFile
        Dim pGxLayer As ESRI.ArcGIS.Catalog.IGxLayer
        Dim pGeoFeatureLayer As ESRI.ArcGIS.Carto.IGeoFeatureLayer
        Dim pGeoFeatureLayer1 As ESRI.ArcGIS.Carto.IGeoFeatureLayer
        Dim pClassBreaksRenderer As IClassBreaksRenderer
        Dim sFileName1 As String

        ' The renderer is copied from estuaries.lyr in the current directory. It must be a class
        ' breaks renderer or the cast goes to errHandler, and its field is then pointed at the new
        ' concentration.
        cpAtlasR = New ESRI.ArcGIS.Catalog.GxLayer
        pGeoFeatureLayer = pFeatureLayer
        cpAtlasR = New ESRI.ArcGIS.Catalog.GxLayer
        sFileName1 = CurDir() & "\estuaries.lyr"
        cpAtlasR.Path = sFileName1
        pGxLayer = cpAtlasR
        pGeoFeatureLayer1 = pGxLayer.Layer
        pGeoFeatureLayer.Renderer = pGeoFeatureLayer1.Renderer

        pClassBreaksRenderer = pGeoFeatureLayer.Renderer
        pClassBreaksRenderer.Field = "Nconc"
        pGeoFeatureLayer.Visible = True
        m_application.StatusBar.Message(0) = "Calculation complete..."
        m_application.StatusBar.ProgressBar.Hide()
        Beep()

        MsgBox("Run complete, use 'info' to veiw results")

        ClearTraces()


        pActiveView.Refresh()
        pDoc.UpdateContents()
        aLayerName = "HydroEdge"
        Layerpos = CShort(GetLayerByNumber(pMap, aLayerName))
        pLayera = pMap.Layer(Layerpos)
        pFeatureClass1 = pLayera.FeatureClass

        ' Removing the join restores the HydroEdge layer to its own attributes once the results
        ' are stored.
        pDisplayRelationshipClass = pLayera
        pDisplayRelationshipClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)


        pGxLayer = Nothing
        pClassBreaksRenderer = Nothing
        pDisplayRelationshipClass = Nothing
        vObject = Nothing
        IEnumFeature = Nothing
        pFeature = Nothing
        pRowCursor = Nothing
        pTable = Nothing
        pTable2 = Nothing
        pCursor = Nothing
        pCursor1 = Nothing
        pFilter = Nothing
        pquerycursor = Nothing
        GC.Collect()

        Exit Sub

' Any failure, including a missing layer, table or field, ends here with the join possibly still
' applied to HydroEdge.
errHandler:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, , "Calc_Nutrient")
        GC.Collect()
        Exit Sub
    End Sub
End Class
