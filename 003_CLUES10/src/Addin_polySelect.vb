Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.NetworkAnalysis

''' <summary>
''' Tool that flags the network junctions nearest the terminal points inside a drawn polygon, then
''' shows everything connected to those flags as a feature selection.
''' </summary>
Public Class Addin_polySelect
    Inherits ESRI.ArcGIS.Desktop.AddIns.Tool

    Private m_application As IApplication
    Private m_pFlagSymbol As ESRI.ArcGIS.Display.ISimpleMarkerSymbol
    Private m_pGeometricNetwork As IGeometricNetwork 'current geometric network
    Private m_lEID As Integer  'network ID of current trace end junction
    Private m_pGeometry As ESRI.ArcGIS.Geometry.IGeometry 'geometry of current trace end junction

    Public Sub New()
        Me.m_application = My.ArcMap.Application
    End Sub

    Protected Overrides Sub OnActivate()
        Me.Cursor = Cursors.Cross
    End Sub

    Protected Overrides Sub OnUpdate()
        Me.Enabled = Not My.ArcMap.Application Is Nothing

    End Sub

    Protected Overrides Sub OnMouseDown(arg As ESRI.ArcGIS.Desktop.AddIns.Tool.MouseEventArgs)
        MyBase.OnMouseDown(arg)

        ' Get active view from ArcMap
        Dim activeView As IActiveView = My.ArcMap.Document.ActiveView

        Dim pMxApp As IMxApplication = m_application
        ' The click is converted from screen pixels to map coordinates and stored in the shared
        ' g_pInputPt.
        g_pInputPt = pMxApp.Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y)

        Dim pColor As IRgbColor
        pColor = New RgbColor
        With pColor
            .Red = 255
            .Green = 0
            .Blue = 255
        End With

        Dim pFlagSymbol As ISimpleMarkerSymbol
        pFlagSymbol = New SimpleMarkerSymbol
        With pFlagSymbol
            .Color = pColor
            .Outline = False
            .Size = 7
            .Style = esriSimpleMarkerStyle.esriSMSSquare
        End With
        ' Select_PolyFeat uses this field as the symbol for every junction flag it adds, so it
        ' must be set before that call.
        m_pFlagSymbol = pFlagSymbol

        Select_PolyFeat()

    End Sub

    Private Sub Select_PolyFeat()

        'initialise edges junctions etc
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim mxdoc As IMxDocument
        Dim pActiveView As IActiveView
        Dim ipFeatureSelection As IFeatureSelection
        Dim lLayerID As Integer
        Dim pSelectionSet As ISelectionSet
        Dim sLayerName As String
        Dim pUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass
        Dim pUtilityNetworkAnalysisExt As IUtilityNetworkAnalysisExt
        pUtilityNetworkAnalysisExt = Nothing
        Dim netAnlysisExt As INetworkAnalysisExt
        Dim pNetworkAnalysisExtFlags As INetworkAnalysisExtFlags
        Dim pNetworkAnalysisExtResults As INetworkAnalysisExtResults
        Dim ipTraceFlowSolver As ITraceFlowSolverGEN
        Dim pEdgeFC As IEnumNetEID = New EnumNetEIDArray
        Dim pJunctionFC As IEnumNetEID = New EnumNetEIDArray

        mxdoc = m_application.Document
        pMap = mxdoc.FocusMap
        pActiveView = mxdoc.ActiveView

        Dim tTraceTasks As ITraceTasks
        Dim eFlow As ESRI.ArcGIS.NetworkAnalysis.esriFlowElements
        Dim bResultsonly As Boolean
        Dim bTraceEnds As Boolean
        Dim pPoint2EID As IPointToEID
        Dim pNetElements As INetElements
        Dim lJuncID, lJuncFID, lJuncFCID, lJuncSubID As Integer
        Dim pGeometry As IGeometry
        Dim pFlagDisplay As IFlagDisplay
        Dim pEdgeFlagDisplay As IEdgeFlagDisplay
        Dim pJuncFlagDisplay As IJunctionFlagDisplay
        Dim lJuncCount, lEdgeCount As Integer

        'draw and define the polygon selector 
        Dim pScreenDisplay As IScreenDisplay = mxdoc.ActiveView.ScreenDisplay
        Dim pRectangleGeometry As IGeometry
        Dim pRubberBand As IRubberBand = New RubberPolygon
        ' The user draws the polygon here. This runs before On Error is set, so a failure while
        ' tracking is not caught by errHandler in this sub.
        pRectangleGeometry = pRubberBand.TrackNew(pScreenDisplay, Nothing)
        If pRectangleGeometry Is Nothing OrElse pRectangleGeometry.IsEmpty Then Exit Sub

        Dim pBoxSymbol As ISimpleFillSymbol = New SimpleFillSymbol
        Dim pBoxColor As IRgbColor = New RgbColor
        pBoxColor = New RgbColor

        ' From here on, errors jump to errHandler. pMap and pActiveView are already assigned, so
        ' the handler can use them.
        On Error GoTo errHandler

        System.Windows.Forms.Application.DoEvents()
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        ' The same extension object is also read through its flags, results and trace-task
        ' interfaces below. If it is not found, the CurrentNetwork read raises an error and goes
        ' to errHandler.
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)

        'set pointer to current network
        pUtilityNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt

        netAnlysisExt = m_pUtilityNetworkAnalysisExt
        pNetworkAnalysisExtFlags = netAnlysisExt

        m_pGeometricNetwork = netAnlysisExt.CurrentNetwork
        ' Without a current network nothing is flagged or traced, and no layer settings have been
        ' changed yet.
        If m_pGeometricNetwork Is Nothing Then
            MsgBox("There is no current geometric network.")
            Exit Sub
        End If

        'search for nearest route junction to input point
        pPoint2EID = New PointToEID

        Dim pFeatureLayer As IFeatureLayer
        Dim pTerminalLayer As ESRI.ArcGIS.Carto.ILayer
        Dim pTermGeoLayer As IGeoFeatureLayer
        Dim pSearchFeatureClass As IFeatureClass
        Dim pSearchShapeFieldName As String
        Dim pSpatialFilter As ISpatialFilter
        Dim pTermFeatureCursor As IFeatureCursor
        Dim pFeatureC As IFeature
        Dim pJuncPoint As IPoint

        With pPoint2EID
            .GeometricNetwork = m_pGeometricNetwork
            .SourceMap = pMap
            ' The extension's snap tolerance is in pixels. It is converted to map units at the
            ' current view scale, so the junction search radius follows the zoom level.
            .SnapTolerance = Pixels2MapUnits(netAnlysisExt.SnapTolerance, pActiveView)
        End With

        With pBoxColor
            .Red = 0
            .Green = 0
            .Blue = 255
        End With
        With pBoxSymbol
            .Color = pBoxColor
            .Style = esriSimpleFillStyle.esriSFSDiagonalCross
        End With

        With pScreenDisplay
            ' esriNoScreenCache draws straight to the window rather than into the map's caches, so
            ' the hatched outline is only a temporary mark that a later redraw can remove.
            .StartDrawing(pScreenDisplay.hDC, ESRI.ArcGIS.Display.esriScreenCache.esriNoScreenCache)
            .SetSymbol(pBoxSymbol)
            .DrawPolygon(pRectangleGeometry)
            .FinishDrawing()
        End With

        'deselect and unlock all existing layers apart from terminal
        pFeatureLayer = New ESRI.ArcGIS.Carto.FeatureLayer()
        sLayerName = "nzcoast"
        ' Layers are found by name, so the map must hold layers named exactly nzcoast, catchment
        ' and terminal.
        lLayerID = GetLayerByNumber(pMap, sLayerName)
        pFeatureLayer = pMap.Layer(lLayerID)
        ' nzcoast and catchment are made unselectable so the SelectByShape below does not pick
        ' their features. They are set selectable again after the trace results are shown.
        pFeatureLayer.Selectable = False

        sLayerName = "catchment"
        lLayerID = GetLayerByNumber(pMap, sLayerName)
        pFeatureLayer = pMap.Layer(lLayerID)
        pFeatureLayer.Selectable = False

        'only select features from the terminal layer
        sLayerName = "terminal"
        lLayerID = GetLayerByNumber(pMap, sLayerName)

        pTerminalLayer = pMap.Layer(lLayerID)
        ' The terminal layer is made visible for the selection and hidden again once the results
        ' are created.
        pTerminalLayer.Visible = True  'switch on visibility, but ensure that at end visiblity is returned to false
        pTermGeoLayer = pTerminalLayer

        ' This highlights features in the polygon on the map. The junction search below runs its
        ' own spatial query and does not read this selection.
        mxdoc.FocusMap.SelectByShape(pRectangleGeometry, Nothing, False)

        pSearchFeatureClass = pTermGeoLayer.FeatureClass
        pSearchShapeFieldName = pSearchFeatureClass.ShapeFieldName

        'new spatial filter to over ride the work acquired using spatial querying

        pSpatialFilter = New SpatialFilter

        pSpatialFilter.Geometry = pRectangleGeometry
        ' Contains keeps only terminals that lie strictly inside the drawn polygon, so a point
        ' exactly on the outline is not returned.
        pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
        pSpatialFilter.GeometryField = pSearchShapeFieldName
        ' Shapes come back in the map's spatial reference, matching pPoint2EID, whose SourceMap is
        ' this map.
        pSpatialFilter.OutputSpatialReference(pSearchShapeFieldName) = pMap.SpatialReference

        ' With a non-recycling cursor, each NextFeature returns its own feature object.
        pTermFeatureCursor = pSearchFeatureClass.Search(pSpatialFilter, False)

        pNetElements = m_pGeometricNetwork.Network

        lJuncCount = 0
        lEdgeCount = 0
        pJuncPoint = Nothing
        pFeatureC = pTermFeatureCursor.NextFeature
        Do Until pFeatureC Is Nothing
            'for each selected point attempt to find the nearest junction on the network
            'if successful add a new junction flag with the properties of that junction to the netext flags for display
            pPoint2EID.GetNearestJunction(pFeatureC.ShapeCopy, lJuncID, pJuncPoint)
            ' A terminal with no valid junction within the snap tolerance gets no flag; it is only
            ' counted in lEdgeCount.
            If pNetElements.IsValidElement(lJuncID, esriElementType.esriETJunction) Then
                'get the junction id
                pNetElements.QueryIDs(lJuncID, esriElementType.esriETJunction, lJuncFCID, lJuncFID, lJuncSubID)

                'if successful, create a new junction flag for that point
                pFlagDisplay = New JunctionFlagDisplay
                With pFlagDisplay
                    .FeatureClassID = lJuncFCID
                    .FID = lJuncFID
                    .SubID = lJuncSubID
                    .Geometry = pJuncPoint
                    .Symbol = m_pFlagSymbol
                End With
                pJuncFlagDisplay = pFlagDisplay
                'and add it to the junction flags for display
                pNetworkAnalysisExtFlags.AddJunctionFlag(pJuncFlagDisplay)
                lJuncCount = lJuncCount + 1
            Else
                lEdgeCount = lEdgeCount + 1
            End If
            pFeatureC = pTermFeatureCursor.NextFeature()

        Loop
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pTermFeatureCursor)
        pTermFeatureCursor = Nothing

        ' Redraws the graphics phase so the new junction flags appear before the trace runs.
        pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

        'trace downstream until a sink is reached or two streams confluence
        'checking for loops and number of junctions in the network involved 
        '

        ipTraceFlowSolver = UTIL_coreTraceSetup2()

        If ipTraceFlowSolver Is Nothing Then
            MsgBox("No Network present")
            RestoreLayers(pMap, pTerminalLayer)
            Exit Sub
        End If

        'get the task within the network flow utility that is being called as a result of a menu click
        'this determines whether we trace only the ends or everything disovered during the trace
        'then collect all the EIDs discovered in the trace by providing a pointer to a list of junctions
        'and a list of edges
        tTraceTasks = m_pUtilityNetworkAnalysisExt
        ' These come from the extension's trace options. TraceEnds picks end elements only instead
        ' of every element reached, and eFlow chooses junctions, edges or both.
        bTraceEnds = tTraceTasks.TraceEnds
        eFlow = tTraceTasks.TraceFlowElements

        If bTraceEnds Then
            ' esriFMConnected collects everything connected to the flags, whatever the flow
            ' direction.
            ipTraceFlowSolver.FindFlowEndElements(esriFlowMethod.esriFMConnected, eFlow, pJunctionFC, pEdgeFC)
        Else
            ipTraceFlowSolver.FindFlowElements(esriFlowMethod.esriFMConnected, eFlow, pJunctionFC, pEdgeFC)
        End If

        'return pointers to our results in gloabal so that other parts of program can access them
        netAnlysisExt = m_pUtilityNetworkAnalysisExt
        ' If the solver returns no junction list, an empty one bound to the current network is
        ' used, so CreateSelection always gets two valid enumerations.
        If pJunctionFC Is Nothing Then
            Dim pNewEnumJunctionID As IEnumNetEIDBuilder
            pNewEnumJunctionID = New EnumNetEIDArray
            pNewEnumJunctionID.Network = netAnlysisExt.CurrentNetwork.Network
            pNewEnumJunctionID.ElementType = esriElementType.esriETJunction
            m_pResultJunctions = pNewEnumJunctionID

        Else
            m_pResultJunctions = pJunctionFC
        End If

        If pEdgeFC Is Nothing Then
            Dim pNewEnumEdgeID As IEnumNetEIDBuilder
            pNewEnumEdgeID = New EnumNetEIDArray
            pNewEnumEdgeID.Network = netAnlysisExt.CurrentNetwork.Network
            pNewEnumEdgeID.ElementType = esriElementType.esriETEdge
            m_pResultEdges = pNewEnumEdgeID
        Else
            m_pResultEdges = pEdgeFC
        End If

        'clear the network traces from the results
        'take the directional information from the information in the trace results control panel 
        'then create a new selection set based on the discovered elements

        pNetworkAnalysisExtResults = m_pUtilityNetworkAnalysisExt
        ' Earlier trace results are cleared first. With ResultsAsSelection set, CreateSelection
        ' shows the junctions and edges as a feature selection.
        pNetworkAnalysisExtResults.ClearResults()
        pNetworkAnalysisExtResults.ResultsAsSelection = True
        bResultsonly = pNetworkAnalysisExtResults.ResultsAsSelection

        pNetworkAnalysisExtResults.CreateSelection(m_pResultJunctions, m_pResultEdges)

        'make terminal layer invisible again and other layers re-selectable
        RestoreLayers(pMap, pTerminalLayer)

        System.GC.Collect()

        netAnlysisExt = Nothing
        pNetworkAnalysisExtFlags = Nothing
        pPoint2EID = Nothing
        pNetElements = Nothing
        pGeometry = Nothing
        pFlagDisplay = Nothing
        pEdgeFlagDisplay = Nothing
        ipFeatureSelection = Nothing
        pMap = Nothing
        pSelectionSet = Nothing
        pScreenDisplay = Nothing
        pFeatureLayer = Nothing
        pRectangleGeometry = Nothing
        mxdoc = Nothing
        pActiveView = Nothing
        pRubberBand = Nothing
        pBoxSymbol = Nothing
        pBoxColor = Nothing
        pFeatureC = Nothing
        pTermFeatureCursor = Nothing

        m_application.StatusBar.Message(0) = lJuncCount & " edge flags added."
        Exit Sub

        '*******************************************************************
        ' Error Clean-Up Code
        '*******************************************************************
errHandler:

        'unselect all features and ensure layers are set to selectable again

        pMap.ClearSelection()
        If Not pTermFeatureCursor Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pTermFeatureCursor)
            pTermFeatureCursor = Nothing
        End If
        If Not pFeatureLayer Is Nothing Then
            RestoreLayers(pMap, pTerminalLayer)
        End If
        MsgBox("Error in Select_Polyfeat" & vbCrLf & Err.Description, , "CLUES")
        'refresh map before exiting sub 
        pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

    End Sub

    Private Sub RestoreLayers(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal pTerminalLayer As ESRI.ArcGIS.Carto.ILayer)
        Dim pLayer As IFeatureLayer
        If Not pTerminalLayer Is Nothing Then
            pTerminalLayer.Visible = False
        End If
        pLayer = pMap.Layer(GetLayerByNumber(pMap, "nzcoast"))
        pLayer.Selectable = True
        pLayer = pMap.Layer(GetLayerByNumber(pMap, "catchment"))
        pLayer.Selectable = True
    End Sub

    ''' <summary>
    ''' Returns the features of featureClass that meet both the spatial relation to searchGeometry
    ''' and whereClause.
    ''' </summary>
    Public Function PerformSpatialQuery(ByVal featureClass As IFeatureClass, ByVal searchGeometry As IGeometry, _
    ByVal spatialRelation As esriSpatialRelEnum, ByVal whereClause As String) As IFeatureCursor
        '* Takes a feature class, a geometry and a spatial relationship enum. The function builds a 
        '* spatial query and executes it against the input feature class. The resulting feature cursor 
        '* is returned to the caller

        '* The spatial relation should be one of the following
        '* esriSpatialRelContains
        '* esriSpatialRelCrosses
        '* esriSpatialRelEnvelopeIntersects
        '* esriSpatialRelIndexIntersects
        '* esriSpatialRelIntersects
        '* esriSpatialRelOverlaps
        '* esriSpatialRelTouches

        '* Check out the ESRI help on ISpatialFilter for more information

        Dim spatialFilter As ISpatialFilter
        spatialFilter = New SpatialFilter
        spatialFilter.Geometry = searchGeometry

        Dim shapeFieldName As String
        shapeFieldName = featureClass.ShapeFieldName
        spatialFilter.GeometryField = shapeFieldName
        spatialFilter.SpatialRel = spatialRelation
        spatialFilter.WhereClause = whereClause

        Dim queryFilter As IQueryFilter
        queryFilter = New QueryFilter
        ' ISpatialFilter extends IQueryFilter, so the geometry, relation and where clause all go
        ' with this reference into Search.
        queryFilter = spatialFilter

        Dim featureCursor As IFeatureCursor
        ' The cursor does not recycle, so each feature it returns stays valid after the next
        ' NextFeature call. The caller owns the cursor.
        featureCursor = featureClass.Search(queryFilter, False)
        Return featureCursor
    End Function


End Class
