' Places an edge barrier where the user clicks on a geometric network, then runs the trace again
' with that barrier in force. OnMouseDown converts the click to map coordinates, stores it in
' g_pInputPt, shows it on the status bar and calls CreateBarrier. CreateBarrier snaps that point
' to the nearest network edge within the extension's snap tolerance and adds a red X-shaped edge
' barrier there. It then runs a connected trace and replaces the extension's results with the new
' junctions and edges as a selection. Addin_clrBar reads the same g_pInputPt when it retraces
' after clearing barriers.
Imports System
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Carto

Public Class Addin_setBar2
    Inherits ESRI.ArcGIS.Desktop.AddIns.Tool

    Private m_application As ESRI.ArcGIS.Framework.IApplication

    ''' <summary>
    ''' A new symbol is built and stored here on every barrier click.
    ''' </summary>
    Private m_pBarriersymbol As ISimpleMarkerSymbol
    Private m_pGeometricNetwork As IGeometricNetwork
    ''' <summary>
    ''' Element ID of the edge nearest the click, filled by GetNearestEdge in CreateBarrier.
    ''' </summary>
    Private m_lEID As Integer
    Private m_pGeometry As IGeometry

    Public Sub New()

        Me.m_application = My.ArcMap.Application

    End Sub

    Protected Overrides Sub OnActivate()
        ' A crosshair cursor marks the tool as waiting for a map click.
        MyBase.Cursor = System.Windows.Forms.Cursors.Cross

    End Sub

    Protected Overrides Sub OnMouseDown(ByVal arg As ESRI.ArcGIS.Desktop.AddIns.Tool.MouseEventArgs)
        MyBase.OnMouseDown(arg)

        Dim pAV As IActiveView = My.ArcMap.Document.ActiveView

        ' Screen pixel coordinates from the event are converted to map coordinates through the map
        ' view's display transformation.
        Dim pPoint As IPoint = CType(m_application, IMxApplication).Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y)
        ' The point must be stored before CreateBarrier runs, because CreateBarrier reads the
        ' location from here rather than taking it as a parameter.
        g_pInputPt = pPoint
        ' GET MAP COORDINATES AND DISPLAY ON STATUS BAR
        m_application.StatusBar.Message(0) = Str(pPoint.X) & "," & Str(pPoint.Y)

        CreateBarrier()
    End Sub

    '+ Enables the control when a document is opened

    Protected Overrides Sub OnUpdate()
        Enabled = My.ArcMap.Application IsNot Nothing

    End Sub

    Private Sub CreateBarrier()

        ' Any runtime error in the method jumps to ErrorHandler, which shows the error description
        ' in a message box.
        On Error GoTo ErrorHandler

        Dim pUID As New UID
        Dim pMxDocument As IMxDocument
        Dim pMap As IMap
        Dim pNetworkAnalysisExtBarriers As INetworkAnalysisExtBarriers
        Dim pNetworkAnalysisExt As INetworkAnalysisExt
        Dim pResultEdges As IEnumNetEID = New EnumNetEIDArray
        Dim pResultJunctions As IEnumNetEID = New EnumNetEIDArray
        Dim pUtilityNetworkAnalysisExt As IUtilityNetworkAnalysisExt = Nothing
        Dim lTolerance As Integer

        Dim dMapTolerance As Double
        Dim pPoint As IPoint
        Dim pSnapPoint As IPoint = Nothing
        Dim dPercentAlong As Double
        Dim iFCID, iFID, iSubID As Integer
        Dim pNetElements As INetElements
        Dim pAV As IActiveView
        Dim pNetworkAnalysisExtFlag As IFlagDisplay
        Dim pNetworkAnalysisExtBarEdgeFlag As IEdgeFlagDisplay
        Dim tracer As ITraceFlowSolverGEN
        Dim myTraceEnds As Boolean
        Dim eFlowElements As esriFlowElements
        pMxDocument = m_application.Document
        pMap = pMxDocument.FocusMap

        ' Find the network analyst extension
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)
        pUtilityNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt

        pNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt
        ' The barrier interface comes from the same extension object that supplies the current
        ' network and snap tolerance.
        pNetworkAnalysisExtBarriers = pNetworkAnalysisExt

        ' Get the current geometric network
        m_pGeometricNetwork = pNetworkAnalysisExt.CurrentNetwork
        lTolerance = pNetworkAnalysisExt.SnapTolerance
        ' With no current network, the user sees a message and no barrier is added.
        If m_pGeometricNetwork Is Nothing Then
            MsgBox("There is no current geometric network.")
            Exit Sub
        End If

        pPoint = g_pInputPt
        pAV = pMxDocument.ActiveView
        ' The pixel tolerance is passed through Pixels2MapUnits with the active view before it is
        ' used as the PointToEID search radius.
        dMapTolerance = Pixels2MapUnits(lTolerance, pAV)
        Dim pPointToEID As IPointToEID = New PointToEID()
        pPointToEID.GeometricNetwork = m_pGeometricNetwork
        pPointToEID.SourceMap = pMap
        pPointToEID.SnapTolerance = dMapTolerance
        ' Returns the edge EID, the snapped point and the fraction along the edge; for example,
        ' 0.5 puts the barrier at the edge's midpoint.
        pPointToEID.GetNearestEdge(pPoint, m_lEID, pSnapPoint, dPercentAlong)
        pNetElements = m_pGeometricNetwork.Network

        ' verify that the EID is an edge
        If pNetElements.IsValidElement(m_lEID, esriElementType.esriETEdge) = False Then
            Beep()
            m_application.StatusBar.Message(0) = "No edge feature found at this location"
            Exit Sub
        End If

        ' The flag display identifies the edge by feature class ID, feature ID and sub-ID rather
        ' than by EID.
        pNetElements.QueryIDs(m_lEID, esriElementType.esriETEdge, iFCID, iFID, iSubID)

        'create symbol
        Dim pColor As IRgbColor = New RgbColor
        ' The marker is a red X of size 9 with no outline.
        pColor = New RgbColor
        pColor.Red = 255
        pColor.Green = 0
        pColor.Blue = 0
        Dim pSimpleMarkerSymbol As ISimpleMarkerSymbol = New SimpleMarkerSymbol
        pSimpleMarkerSymbol.Color = pColor
        pSimpleMarkerSymbol.Outline = False
        pSimpleMarkerSymbol.Size = 9
        pSimpleMarkerSymbol.Style = esriSimpleMarkerStyle.esriSMSX
        m_pBarriersymbol = pSimpleMarkerSymbol

        pNetworkAnalysisExtBarEdgeFlag = New EdgeFlagDisplay
        pNetworkAnalysisExtFlag = pNetworkAnalysisExtBarEdgeFlag
        pNetworkAnalysisExtFlag.FeatureClassID = iFCID
        pNetworkAnalysisExtFlag.FID = iFID
        pNetworkAnalysisExtFlag.SubID = iSubID
        ' The symbol sits at the snapped point on the edge, while Percentage places the barrier at
        ' that spot along the edge.
        pNetworkAnalysisExtFlag.Geometry = pSnapPoint
        pNetworkAnalysisExtFlag.Symbol = m_pBarriersymbol
        pNetworkAnalysisExtBarEdgeFlag.Percentage = dPercentAlong
        ' Each click adds to the existing barriers, so several clicks build up several barriers
        ' until Addin_clrBar clears them all.
        pNetworkAnalysisExtBarriers.AddEdgeBarrier(pNetworkAnalysisExtBarEdgeFlag)

        ' Only the graphics phase is redrawn, which is enough to show the new barrier marker.
        pAV.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

        tracer = UTIL_coreTraceSetup2()
        ' If the solver cannot be set up, the barrier stays in place, but no trace runs.
        If tracer Is Nothing Then
            MsgBox("network tracing error")
            Exit Sub
        End If

        Dim pTraceTasks As ITraceTasks = pUtilityNetworkAnalysisExt

        ' The extension's trace settings choose between collecting only the flow end elements and
        ' collecting all connected elements.
        myTraceEnds = pTraceTasks.TraceEnds
        eFlowElements = pTraceTasks.TraceFlowElements
        If myTraceEnds Then
            tracer.FindFlowEndElements(esriFlowMethod.esriFMConnected, eFlowElements, pResultJunctions, pResultEdges)
        Else
            tracer.FindFlowElements(esriFlowMethod.esriFMConnected, eFlowElements, pResultJunctions, pResultEdges)
        End If

        pNetworkAnalysisExt = pUtilityNetworkAnalysisExt

        ' An enumeration that the solver left as Nothing is replaced by an empty one of the right
        ' element type, so CreateSelection gets valid input.
        If pResultJunctions Is Nothing Then
            Dim pIEnumNetEIDBuilder As IEnumNetEIDBuilder = New EnumNetEIDArrayClass()
            pIEnumNetEIDBuilder.Network = pNetworkAnalysisExt.CurrentNetwork.Network
            pIEnumNetEIDBuilder.ElementType = esriElementType.esriETJunction
            m_pResultJunctions = pIEnumNetEIDBuilder
        Else
            m_pResultJunctions = pResultJunctions
        End If

        If pResultEdges Is Nothing Then
            Dim pIEnumNetEIDBuilder As IEnumNetEIDBuilder = New EnumNetEIDArrayClass()
            pIEnumNetEIDBuilder.Network = pNetworkAnalysisExt.CurrentNetwork.Network
            pIEnumNetEIDBuilder.ElementType = esriElementType.esriETEdge
            m_pResultEdges = pIEnumNetEIDBuilder
        Else
            m_pResultEdges = pResultEdges
        End If

        ' check out - allow to retrieve result off Info Window
        Dim pNetworkAnalysisExtResults As INetworkAnalysisExtResults = pUtilityNetworkAnalysisExt

        ' Clear the current result selection
        pNetworkAnalysisExtResults.ClearResults()

        ' Set the trace results as selection
        pNetworkAnalysisExtResults.ResultsAsSelection = True

        ' ClearResults above removes the previous trace, so this selection shows only the trace
        ' that respects the new barrier.
        pNetworkAnalysisExtResults.CreateSelection(m_pResultJunctions, m_pResultEdges)

        Exit Sub

ErrorHandler:

        ' The message names this method, which tells apart errors reported by this tool's handler.
        MsgBox("Error in CreateBarrier" & vbCrLf & Err.Description, , "CLUES")
        Exit Sub

    End Sub

End Class
