' Clears every barrier held by the utility network analysis extension when the tool is activated,
' then traces the geometric network again from the stored input point. Activation calls
' clearBarriers, which removes the barriers and then calls retrace. retrace snaps g_pInputPt to
' the nearest edge within the snap tolerance, places an edge flag there, runs a connected trace
' and shows the resulting junctions and edges as the map selection. The point comes from
' g_pInputPt, which Addin_setBar2 also assigns on each mouse click. Errors in either method are
' shown in a message box instead of propagating.
Imports System
Imports System.Linq
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' The tool handles no mouse events, so all of its work happens once, when it is activated.
''' </summary>
Public Class Addin_clrBar
    Inherits ESRI.ArcGIS.Desktop.AddIns.Tool

    Private m_application As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Symbol handed to the edge flag that retrace adds.
    ''' </summary>
    Private m_pFlagSymbol As ISimpleMarkerSymbol
    Private m_pGeometricNetwork As IGeometricNetwork
    ''' <summary>
    ''' Element ID of the edge nearest the input point; GetNearestEdge fills it in retrace, and the
    ''' code then checks that it is a valid edge.
    ''' </summary>
    Private m_lEID As Integer
    Private m_pGeometry As IGeometry

    Public Sub New()
        Me.m_application = My.ArcMap.Application

    End Sub

    ''' <summary>
    ''' Choosing the tool, not clicking the map, triggers the clear-and-retrace.
    ''' </summary>
    Protected Overrides Sub OnActivate()
        clearBarriers()

    End Sub

    Protected Overrides Sub OnUpdate()
        ' The tool is enabled only while ArcMap has an application object.
        Enabled = My.ArcMap.Application IsNot Nothing

    End Sub

    '+ Deletes ALL barriers in the network, then re-traces the network from the original input point without barriers

    Private Sub clearBarriers()
        ' The extension is looked up by its ProgID string, and the result is kept in
        ' m_pUtilityNetworkAnalysisExt.
        Dim pUID As New UID
        Dim pMxDocument As IMxDocument
        Dim pNetworkAnalysisExtBarriers As INetworkAnalysisExtBarriers
        Dim pNetworkAnalysisExtResults As INetworkAnalysisExtResults
        Dim pNetworkAnalysisExtFlags As INetworkAnalysisExtFlags

        On Error GoTo ErrorHandler

        pMxDocument = m_application.Document
        Dim pMap As IMap = pMxDocument.FocusMap
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)

        ' Without the extension there are no barriers to clear, so the method stops before any of
        ' the interface casts.
        If m_pUtilityNetworkAnalysisExt Is Nothing Then
            MsgBox("no network")
            Exit Sub
        End If

        ' The same extension object is cast to its results, flags and barrier interfaces; only the
        ' barrier interface is used in this method.
        Dim pNetworkAnalysisExt01 As INetworkAnalysisExt = m_pUtilityNetworkAnalysisExt

        pNetworkAnalysisExtResults = pNetworkAnalysisExt01
        pNetworkAnalysisExtFlags = pNetworkAnalysisExt01
        pNetworkAnalysisExtBarriers = pNetworkAnalysisExt01

        ' Barriers must be removed before retrace runs, or the new trace would still stop at them.
        pNetworkAnalysisExtBarriers.ClearBarriers() 'delete all barriers
        retrace()


        Dim avw As IActiveView
        avw = pMxDocument.ActiveView
        ' Redraws only the graphics phase, where barrier and flag symbols are drawn, so the
        ' removed barrier markers disappear from the view.
        avw.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
        System.GC.Collect()
        Exit Sub

ErrorHandler:
        ' Failures raised directly in this method end here; errors inside retrace are caught by
        ' retrace's own handler.
        MsgBox("Error in Clearbarriers" & vbCrLf & Err.Description, , "CLUES")
        Exit Sub

    End Sub

    Private Sub retrace()
        Dim pUID As New UID
        Dim pMxDocument As IMxDocument
        Dim pMap As IMap

        Dim pNetworkAnalysisExt As INetworkAnalysisExt
        Dim pNetworkAnalysisExtFlags As INetworkAnalysisExtFlags

        Dim pTraceFlowSolverGEN As ITraceFlowSolverGEN

        ' These empty enumerations are passed to the solver, which fills them with the junction
        ' and edge results.
        Dim pResultEdges As IEnumNetEID = New EnumNetEIDArray
        Dim pResultJunctions As IEnumNetEID = New EnumNetEIDArray
        Dim eFlowElements As esriFlowElements
        Dim myTraceEnds As Boolean
        Dim pPoint As IPoint
        Dim dRatio As Double
        Dim iFCID, iFID, iSubID As Integer
        Dim pNetElements As INetElements
        Dim pAV As IActiveView
        Dim pNetworkAnalysisExtEdgeFlag As IEdgeFlagDisplay
        Dim pNetworkAnalysisExtFlag As IFlagDisplay
        Dim pUtilityNetworkAnalysisExt As IUtilityNetworkAnalysisExt = Nothing

        On Error GoTo ErrorHandler

        pNetworkAnalysisExtEdgeFlag = New EdgeFlagDisplay
        pNetworkAnalysisExtFlag = pNetworkAnalysisExtEdgeFlag
        ' Get the map
        pMxDocument = m_application.Document
        pMap = pMxDocument.FocusMap

        ' Find the network analyst extension
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)
        pUtilityNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt

        pNetworkAnalysisExt = pUtilityNetworkAnalysisExt

        ' The active view is used both to convert the snap tolerance and to refresh the drawn
        ' flag.
        pAV = My.ArcMap.Document.ActiveView

        pNetworkAnalysisExt = pUtilityNetworkAnalysisExt
        pNetworkAnalysisExtFlags = pNetworkAnalysisExt

        ' Get the current geometric network
        m_pGeometricNetwork = pNetworkAnalysisExt.CurrentNetwork
        Dim tolerance As Integer = pNetworkAnalysisExt.SnapTolerance

        ' The trace starts at the shared input point rather than at a location picked by this
        ' tool.
        pPoint = g_pInputPt

        'flag display 
        Dim pPointToEID As IPointToEID = New PointToEID()
        pPointToEID.GeometricNetwork = m_pGeometricNetwork
        pPointToEID.SourceMap = pMap
        ' The extension's snap tolerance is passed through Pixels2MapUnits with the active view
        ' before the edge search.
        pPointToEID.SnapTolerance = Pixels2MapUnits(pNetworkAnalysisExt.SnapTolerance, pAV)
        Dim pPointTemp As IPoint = Nothing
        ' Returns the edge EID, the snapped point on that edge, and the fraction along it in
        ' dRatio; for example, 0.25 means a quarter of the way along the edge.
        pPointToEID.GetNearestEdge(pPoint, m_lEID, pPointTemp, dRatio)

        pNetElements = m_pGeometricNetwork.Network
        ' verify that the EID is an edge
        If pNetElements.IsValidElement(m_lEID, esriElementType.esriETEdge) = False Then
            Beep()
            m_application.StatusBar.Message(0) = "No edge feature found at this location"
            Exit Sub
        End If

        ' Turns the network EID into the feature class ID, feature ID and sub-ID that the flag
        ' display needs to identify the edge.
        pNetElements.QueryIDs(m_lEID, esriElementType.esriETEdge, iFCID, iFID, iSubID)
        pNetworkAnalysisExtEdgeFlag = New EdgeFlagDisplay
        pNetworkAnalysisExtFlag = pNetworkAnalysisExtEdgeFlag
        pNetworkAnalysisExtFlag.FeatureClassID = iFCID
        pNetworkAnalysisExtFlag.FID = iFID
        pNetworkAnalysisExtFlag.SubID = iSubID
        pNetworkAnalysisExtFlag.Geometry = pPointTemp
        pNetworkAnalysisExtFlag.Symbol = m_pFlagSymbol
        pNetworkAnalysisExtEdgeFlag.Percentage = dRatio
        ' No flags are cleared first, so any flags the extension already holds remain alongside
        ' this one.
        pNetworkAnalysisExtFlags.AddEdgeFlag(pNetworkAnalysisExtEdgeFlag)
        pAV.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

        '---------
        pTraceFlowSolverGEN = UTIL_coreTraceSetup2()
        ' If the solver cannot be set up, the trace is abandoned, but the edge flag added above
        ' stays in place.
        If pTraceFlowSolverGEN Is Nothing Then
            MsgBox("No Network present")
            Exit Sub
        End If

        Dim pTraceTasks As ITraceTasks = pUtilityNetworkAnalysisExt
        ' The user's trace settings in the extension decide the search: TraceEnds picks
        ' FindFlowEndElements, and otherwise all connected elements are collected.
        myTraceEnds = pTraceTasks.TraceEnds
        eFlowElements = pTraceTasks.TraceFlowElements

        If myTraceEnds Then
            pTraceFlowSolverGEN.FindFlowEndElements(esriFlowMethod.esriFMConnected, eFlowElements, pResultJunctions, pResultEdges)
        Else
            pTraceFlowSolverGEN.FindFlowElements(esriFlowMethod.esriFMConnected, eFlowElements, pResultJunctions, pResultEdges)
        End If

        pNetworkAnalysisExt = pUtilityNetworkAnalysisExt

        ' When the solver leaves an enumeration as Nothing, an empty builder of the matching
        ' element type is used instead, so CreateSelection always receives two enumerations.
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

        ' Create the selection
        pNetworkAnalysisExtResults.CreateSelection(m_pResultJunctions, m_pResultEdges)

        System.GC.Collect()
        Exit Sub

ErrorHandler:

        MsgBox("Error in retrace" & vbCrLf & Err.Description, , "CLUES")
        Exit Sub
    End Sub

End Class
