' A trace tool for the utility network analysis extension that seeds junction flags from every
' "terminal" feature inside a polygon drawn by the user. A mouse click stores the map point,
' builds the flag symbol and calls Select_PolyFeat. That routine gets the extension and its
' current geometric network, and tracks and draws the polygon. It snaps each contained terminal
' feature to its nearest network junction and adds a flag there. It then runs the trace returned
' by UTIL_coreTraceSetup2 and writes the result back to the extension as a map selection. Layer
' visibility and selectability are changed during the run. RestoreLayers puts them back on both
' the normal path and the error path.
Option Explicit On
Imports System
Imports System.Array
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Display
Imports System.Type
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoanalyst
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Carto
Public Class Addin_polySelect
    Inherits ESRI.ArcGIS.Desktop.AddIns.Tool

    Private m_application As IApplication
    Private m_pFlagSymbol As ISimpleMarkerSymbol
    Private m_pGeometricNetwork As IGeometricNetwork
    Private m_lEID As Integer
    Private m_pGeometry As IGeometry


    Public Sub New()
        m_application = My.ArcMap.Application
    End Sub

    Protected Overrides Sub OnActivate()

        ' Set once when the tool is activated, so the crosshair shows while the polygon is being
        ' picked.
        Me.Cursor = Cursors.Cross

    End Sub

    Protected Overrides Sub OnUpdate()
        Enabled = My.ArcMap.Application IsNot Nothing
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal arg As ESRI.ArcGIS.Desktop.AddIns.Tool.MouseEventArgs)

        MyBase.OnMouseDown(arg)

        Dim pActiveView As IActiveView
        pActiveView = My.ArcMap.Document.ActiveView

        ' Stores the click in map coordinates in the shared g_pInputPt. The polygon traced below
        ' starts from this same point.
        g_pInputPt = CType(m_application, IMxApplication).Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y)

        Dim pRGBColor As IRgbColor
        pRGBColor = New RgbColor
        pRGBColor.Red = 255
        pRGBColor.Green = 0
        pRGBColor.Blue = 255

        ' The flag symbol is a 7-point magenta square with no outline. It is rebuilt on every
        ' click and stored in m_pFlagSymbol, so each junction flag made in Select_PolyFeat uses
        ' it.
        Dim pMarker As ISimpleMarkerSymbol
        pMarker = New SimpleMarkerSymbol
        pMarker.Color = pRGBColor
        pMarker.Outline = False
        pMarker.Size = 7
        pMarker.Style = esriSimpleMarkerStyle.esriSMSSquare

        m_pFlagSymbol = pMarker

        Select_PolyFeat()

    End Sub

    Private Sub Select_PolyFeat()
        Dim pUID As New UID
        Dim pActiveView As IActiveView
        Dim pMxDocument As IMxDocument
        Dim pNetAnalysisExt As INetworkAnalysisExt
        Dim pNetAnalysisExtFlags As INetworkAnalysisExtFlags
        Dim pMap As IMap
        Dim pEnumNetEdges As IEnumNetEID = New EnumNetEIDArrayClass
        Dim pEnumNetEIDMain As IEnumNetEID = New EnumNetEIDArrayClass
        pMxDocument = m_application.Document
        pMap = pMxDocument.FocusMap
        pActiveView = pMxDocument.ActiveView

        System.Windows.Forms.Application.DoEvents()
        Dim pPointToEID As IPointToEID
        Dim pNetElements As INetElements
        Dim ID As Integer
        Dim eid As Integer
        Dim SubID As Integer

        ' The ProgID identifies the utility network analysis extension. If ArcMap has not loaded
        ' it, FindExtensionByCLSID returns Nothing and the routine quits silently before any
        ' drawing.
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)
        If m_pUtilityNetworkAnalysisExt Is Nothing Then Exit Sub
        pNetAnalysisExt = m_pUtilityNetworkAnalysisExt
        pNetAnalysisExtFlags = pNetAnalysisExt
        ' Tracing works on whichever geometric network is current in the extension. Without one
        ' there is nothing to snap to, so the user is told and the routine stops.
        m_pGeometricNetwork = pNetAnalysisExt.CurrentNetwork
        If m_pGeometricNetwork Is Nothing Then
            MsgBox("There is no current geometric network.")
            Exit Sub
        End If

        ' PointToEID maps map-space geometry to network element ids. It needs both the network and
        ' the map whose coordinates the input geometry uses.
        pPointToEID = New PointToEIDClass
        pPointToEID.GeometricNetwork = m_pGeometricNetwork
        pPointToEID.SourceMap = pMap

        With pPointToEID
            ' From here on any error jumps to ErrorHandler, which clears the map selection, restores
            ' the layers changed below and reports the error.
            On Error GoTo ErrorHandler
            ' The extension's snap tolerance is passed through Pixels2MapUnits with the active
            ' view before becoming the search distance for GetNearestJunction.
            .SnapTolerance = Pixels2MapUnits(pNetAnalysisExt.SnapTolerance, pActiveView)

            Dim pFeature As IFeature
            Dim FTypeN As Integer
            Dim pColor As IRgbColor
            Dim pFillStyle As ISimpleFillSymbol
            pFillStyle = New SimpleFillSymbol
            pColor = New RgbColor
            pColor = New RgbColorClass
            ' Select polygon graphic and return the geometry
            Dim pScreenDisplay As IScreenDisplay
            Dim pGeom As IGeometry
            pScreenDisplay = pMxDocument.ActiveView.ScreenDisplay
            Dim pRubberPoly As IRubberBand

            pRubberPoly = New RubberPolygon
            pGeom = pRubberPoly.TrackNew(pScreenDisplay, Nothing)
            ' Exiting here comes before any layer is changed, so a cancelled polygon leaves
            ' nothing to restore.
            If pGeom Is Nothing OrElse pGeom.IsEmpty Then Exit Sub

            Dim junctionFlagEx As IJunctionFlagDisplay
            pColor.Red = 0
            pColor.Green = 0
            pColor.Blue = 255
            pFillStyle.Color = pColor
            pFillStyle.Style = esriSimpleFillStyle.esriSFSDiagonalCross

            ' The cache id -1 draws the blue hatch directly on the window as temporary feedback.
            ' It is not kept as a graphic element.
            pScreenDisplay.StartDrawing(pScreenDisplay.hDC, -1)
            pScreenDisplay.SetSymbol(pFillStyle)
            pScreenDisplay.DrawPolygon(pGeom)
            pScreenDisplay.FinishDrawing()

            Dim layer As Integer
            Dim layname As String

            Dim pFeatureLayer2 As IFeatureLayer = New FeatureLayer
            layname = "nzcoast"
            ' GetLayerByNumber turns a layer name into the index that pMap.Layer expects.
            layer = GetLayerByNumber(pMap, layname)
            pFeatureLayer2 = pMap.Layer(layer)
            ' nzcoast and catchment are made unselectable before SelectByShape, so the polygon
            ' selection skips them. RestoreLayers sets them back to selectable afterwards.
            pFeatureLayer2.Selectable = False

            layname = "catchment"
            layer = GetLayerByNumber(pMap, layname)
            pFeatureLayer2 = pMap.Layer(layer)
            pFeatureLayer2.Selectable = False

            Dim pTerminalLayer As ILayer
            Dim pFeaturelayer As IFeatureLayer
            Dim FeaturelayerName As String = "terminal"

            layer = GetLayerByNumber(pMap, FeaturelayerName)
            pTerminalLayer = pMap.Layer(layer)
            ' The terminal layer is shown while flags are placed. RestoreLayers hides it again.
            pTerminalLayer.Visible = True
            pFeaturelayer = pTerminalLayer
            Dim pgeofeaturelayer As IGeoFeatureLayer = pFeaturelayer
            ' Selects features across all selectable layers that the polygon hits. The False
            ' argument selects every hit rather than just one.
            pMxDocument.FocusMap.SelectByShape(pGeom, Nothing, False)
            Dim pFeatureClass As IFeatureClass = pgeofeaturelayer.FeatureClass

            Dim sShapeField As String = pFeatureClass.ShapeFieldName
            Dim pSpatialFilter1 As ISpatialFilter = New SpatialFilter
                pSpatialFilter1.Geometry = pGeom
                ' Contains keeps only terminal features lying wholly inside the polygon. A
                ' terminal point sitting exactly on the polygon's edge is not returned.
                pSpatialFilter1.SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                pSpatialFilter1.GeometryField = sShapeField

                ' Asks for the shapes in the map's spatial reference. ShapeCopy then matches the
                ' coordinates PointToEID expects through its SourceMap.
                pSpatialFilter1.OutputSpatialReference(sShapeField) = pMap.SpatialReference
                Dim pQueryFilter1 As IQueryFilter = pSpatialFilter1
                Dim pFeatureCursor1 As ESRI.ArcGIS.Geodatabase.IFeatureCursor = pFeatureClass.Search(pQueryFilter1, False)


            pNetElements = m_pGeometricNetwork.Network

            Dim ISJUNCTION, NOTJUNCTION As Integer
            Dim Point As IPoint = Nothing
            ISJUNCTION = 0
            NOTJUNCTION = 0
            pFeature = pFeatureCursor1.NextFeature
            Do Until pFeature Is Nothing
                ' Snaps each terminal shape to the closest junction within the snap tolerance. It
                ' returns that junction's element id and the snapped point, which becomes the flag
                ' location.
                pPointToEID.GetNearestJunction(pFeature.ShapeCopy, eid, Point)

                ' A terminal with no valid junction near it is not flagged and only raises
                ' NOTJUNCTION. For example, with 5 terminals inside and 2 beyond snapping range,
                ' the loop adds 3 flags.
                If pNetElements.IsValidElement(eid, esriElementType.esriETJunction) Then
                    ' QueryIDs turns the network element id into feature class id, feature id and
                    ' sub id. The flag display needs all three to identify its junction.
                    pNetElements.QueryIDs(eid, esriElementType.esriETJunction, FTypeN, ID, SubID)
                    Dim pJuncFlag As IFlagDisplay
                    pJuncFlag = New JunctionFlagDisplay
                    pJuncFlag.FeatureClassID = FTypeN
                    pJuncFlag.FID = ID
                    pJuncFlag.SubID = SubID
                    pJuncFlag.Geometry = Point
                    pJuncFlag.Symbol = m_pFlagSymbol

                    junctionFlagEx = pJuncFlag
                    ' Each flag is added to the extension's flag set. Flags already there are not
                    ' cleared by this routine.
                    pNetAnalysisExtFlags.AddJunctionFlag(junctionFlagEx)
                    ISJUNCTION = ISJUNCTION + 1
                Else
                    NOTJUNCTION = NOTJUNCTION + 1
                End If

                pFeature = pFeatureCursor1.NextFeature
            Loop
            ' The cursor is released once the loop has read every feature. The redraw of the
            ' graphics phase that follows makes the new flags appear.
            ReleaseCursor(pFeatureCursor1)
            pFeatureCursor1 = Nothing
            pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

            Dim m_pTrace As ITraceFlowSolverGEN

            ' Trace setup runs only after every flag has been added. A Nothing result ends the run
            ' and still puts the layers back.
            m_pTrace = UTIL_coreTraceSetup2()
            If m_pTrace Is Nothing Then
                MsgBox("No Network present")
                RestoreLayers(pMap, pTerminalLayer)
                Exit Sub
            End If
            Dim pTT As ITraceTasks

            Dim bTraceEnds As Boolean
            Dim pEFE As esriFlowElements

            pTT = m_pUtilityNetworkAnalysisExt
            ' The extension's own settings decide the trace. TraceEnds chooses between returning
            ' only flow end elements and all connected flow elements, and TraceFlowElements says
            ' which element types to return.
            bTraceEnds = pTT.TraceEnds
            pEFE = pTT.TraceFlowElements
            ' Both enumerators are cleared so that each can receive the solver's output for
            ' junctions and for edges.
            pEnumNetEdges = Nothing
            pEnumNetEIDMain = Nothing

            If bTraceEnds Then
                m_pTrace.FindFlowEndElements(esriFlowMethod.esriFMConnected, pEFE, pEnumNetEIDMain, pEnumNetEdges)

            Else
                m_pTrace.FindFlowElements(esriFlowMethod.esriFMConnected, pEFE, pEnumNetEIDMain, pEnumNetEdges)
            End If


            pNetAnalysisExt = m_pUtilityNetworkAnalysisExt
            ' A missing result is replaced by an empty set of the right type, so CreateSelection
            ' always gets both arguments.
            If pEnumNetEIDMain Is Nothing Then
                Dim pEnumNetEIDBuilder As IEnumNetEIDBuilder

                pEnumNetEIDBuilder = New EnumNetEIDArrayClass
                pEnumNetEIDBuilder.Network = pNetAnalysisExt.CurrentNetwork.Network
                pEnumNetEIDBuilder.ElementType = esriElementType.esriETJunction
                m_pResultJunctions = pEnumNetEIDBuilder
            Else
                m_pResultJunctions = pEnumNetEIDMain
            End If
            If pEnumNetEdges Is Nothing Then
                Dim pEnumNetEIDBuilder As IEnumNetEIDBuilder

                pEnumNetEIDBuilder = New EnumNetEIDArrayClass
                pEnumNetEIDBuilder.Network = pNetAnalysisExt.CurrentNetwork.Network
                pEnumNetEIDBuilder.ElementType = esriElementType.esriETEdge
                m_pResultEdges = pEnumNetEIDBuilder
            Else
                m_pResultEdges = pEnumNetEdges
            End If
            Dim pNetAnalysisExtResults As INetworkAnalysisExtResults

            pNetAnalysisExtResults = m_pUtilityNetworkAnalysisExt
            ' Earlier results are cleared first and results are set to show as a selection. The
            ' map selection then shows only this trace.
            pNetAnalysisExtResults.ClearResults()
            pNetAnalysisExtResults.ResultsAsSelection = True

            pNetAnalysisExtResults.CreateSelection(m_pResultJunctions, m_pResultEdges)

            ' Hides the terminal layer again and restores selectability taken away before
            ' SelectByShape.
            RestoreLayers(pMap, pTerminalLayer)

            ' Forces a garbage collection after the run, before the local references are dropped.
            GC.Collect()

            pNetAnalysisExt = Nothing
            pNetAnalysisExtFlags = Nothing

            pPointToEID = Nothing
            pNetElements = Nothing
            pMap = Nothing
            pScreenDisplay = Nothing
            pFeatureLayer2 = Nothing
            pGeom = Nothing
            pMxDocument = Nothing
            pActiveView = Nothing
            pFillStyle = Nothing
            pColor = Nothing
            pFeature = Nothing
            pFeatureCursor1 = Nothing
            ' The status bar shows ISJUNCTION, the number of terminals that got a flag.
            m_application.StatusBar.Message(0) = ISJUNCTION & " edge flags added."
            Exit Sub


ErrorHandler:
            ' The selection made by SelectByShape is cleared and the cursor released, so a failed
            ' run leaves no partial selection behind.
            pMap.ClearSelection()

            ReleaseCursor(pFeatureCursor1)
            ' pFeatureLayer2 is given a new object where it is declared. Layers are therefore
            ' restored for any error raised after that line.
            If Not pFeatureLayer2 Is Nothing Then
                RestoreLayers(pMap, pTerminalLayer)
            End If
            MsgBox("Error in Select_Polyfeat" + ControlChars.CrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
            ' Redraws the graphics phase so the hatch and any flags added before the error are
            ' brought up to date.
            pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)


        End With


    End Sub

    ''' <summary>
    ''' Sets nzcoast and catchment to selectable whatever their earlier state, and hides the
    ''' terminal layer only when one was passed in.
    ''' </summary>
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
    ''' Builds a spatial filter from the given geometry, relation and where clause and runs it on
    ''' the feature class. It returns a non-recycling cursor that the caller owns and must release.
    ''' </summary>
    Function PerformSpatialQuery(ByVal featureClass As IFeatureClass, ByVal searchGeometry As IGeometry, ByVal spatialRelation As esriSpatialRelEnum, ByVal whereClause As String) As IFeatureCursor
        ' Determine the field that contains the geometry for the feature class .
        Dim shapeFieldName As String = featureClass.ShapeFieldName
        ' Initialize a spatial filter object .
        Dim spatialFilter As ISpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
        With spatialFilter
            ' Set the Geometry property to the given extent geometry .
            .Geometry = searchGeometry
            ' Set the GeometryField property to the field we found above .
            .GeometryField = shapeFieldName
            ' Set the SpatialRel property to the given spatial relation.
            .SpatialRel = spatialRelation
            ' Set the WhereClause property to the given where clause .
            .WhereClause = whereClause
        End With
        ' Initialize a query filter subinterface object (spatial filter or the where clause).
        Dim queryFilter As IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
        queryFilter = spatialFilter
        ' Perform a query and return the cursor.
        Return featureClass.Search(queryFilter, False)

    End Function

End Class
