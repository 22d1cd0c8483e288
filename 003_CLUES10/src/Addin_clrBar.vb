Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ArcMapUI.IMxApplication
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem.ISet
Imports ESRI.ArcGIS.Display
Imports System.ComponentModel
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.NetworkAnalysis
Imports System.Windows.Forms


''' <summary>
''' Tool that acts as soon as it is activated: it removes every barrier and traces again from the
''' last clicked point.
''' </summary>
Public Class Addin_clrBar
    Inherits ESRI.ArcGIS.Desktop.AddIns.Tool
    Public Sub New()
        m_application = My.ArcMap.Application
    End Sub

    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Private m_pFlagSymbol As ISimpleMarkerSymbol
    Private m_pGeometricNetwork As IGeometricNetwork

    Private m_lEID As Integer
    Private m_pGeometry As ESRI.ArcGIS.Geometry.IGeometry

    ''' <summary>
    ''' Clearing runs on activation, so choosing the tool is enough and no map click is needed.
    ''' </summary>
    Protected Overrides Sub OnActivate()
        clearBarriers()
    End Sub


    Protected Overrides Sub OnUpdate()
        Me.Enabled = My.ArcMap.Application IsNot Nothing
    End Sub

    ''' <summary>
    ''' Removes all barriers from the utility network analysis extension, re-runs the trace and
    ''' refreshes the graphics.
    ''' </summary>
    Private Sub clearBarriers()

        On Error GoTo errhandler
        Dim pMxDoc As IMxDocument
        Dim pMap As IMap
        Dim pActiveView As IActiveView
        Dim pUid As New UID


        Dim pNetAnalysisExtBarriers As INetworkAnalysisExtBarriers
        Dim pNetAnalysisExtResults As INetworkAnalysisExtResults
        Dim pNetAnalysisExt As INetworkAnalysisExt
        Dim pNetAnalysisExtFlags As INetworkAnalysisExtFlags


        Dim pUNExt As IUtilityNetworkAnalysisExt = Nothing
        pMxDoc = m_application.Document
        pMap = pMxDoc.FocusMap

        pUid.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        '' set our read only variables
        '' get a network analysis extension interface (we know its the utility network analysis extension but we like using these
        '' type of interfaces (shared interfaces) rather than calling the interface by its class name.
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUid)

        pUNExt = m_pUtilityNetworkAnalysisExt


        ' Without the extension there are no barriers to clear and nothing to trace.
        If pUNExt Is Nothing Then
            MsgBox("no network")
            Exit Sub
        End If

        pNetAnalysisExt = m_pUtilityNetworkAnalysisExt

        pNetAnalysisExtResults = pNetAnalysisExt
        pNetAnalysisExtFlags = pNetAnalysisExt

        pNetAnalysisExtBarriers = pNetAnalysisExt

        ' Delete the barrier set on the network using the NetworkAnalysis Extension
        '' QI barriers interface based on the network extension
        ''clear all the barriers in the current network
        '' clear the barriers from the NetworkAnalysis currently set barriers
        pNetAnalysisExtBarriers.ClearBarriers()

        ' The barriers must already be gone here so the new trace runs with none in play.
        Call retrace()
        pActiveView = pMxDoc.ActiveView
        ' Redraws only the graphics phase so the removed barrier symbols disappear.
        pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)


        pMap = Nothing
        pNetAnalysisExt = Nothing
        pActiveView = Nothing

        ' Forces a collection so the references released above are reclaimed now.
        GC.Collect()
        Exit Sub
errhandler:
        MsgBox("Error in Clearbarriers" & vbNewLine & Err.Description, MsgBoxStyle.OkOnly, "CLUES")

    End Sub

    ''' <summary>
    ''' Adds an edge flag on the edge nearest the last clicked point, traces with the extension's
    ''' settings and replaces the selection with the result.
    ''' </summary>
    Private Sub retrace()

        On Error GoTo errhandler
        Dim pDoc As IMxDocument
        Dim pMap As IMap
        Dim pUid As New UID

        Dim pNetAnalysisExt As INetworkAnalysisExt
        Dim pNetAnalysisExtFlags As INetworkAnalysisExtFlags
        Dim pNetAnalysExtResults As INetworkAnalysisExtResults

        Dim pUNExt As IUtilityNetworkAnalysisExt = Nothing
        pDoc = m_application.Document
        pMap = pDoc.FocusMap


        pUid.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        '' set our read only variables
        '' get a network analysis extension interface (we know its the utility network analysis extension but we like using these
        '' type of interfaces (shared interfaces) rather than calling the interface by its class name.
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUid)

        pUNExt = m_pUtilityNetworkAnalysisExt

        ''QI to get the total flags interface on the network analysis ext and grab total flags
        pNetAnalysisExt = m_pUtilityNetworkAnalysisExt
        Dim pActiveView As IActiveView

        pActiveView = My.ArcMap.Document.ActiveView
        pNetAnalysisExt = m_pUtilityNetworkAnalysisExt
        pNetAnalysisExtFlags = pNetAnalysisExt

        m_pGeometricNetwork = pNetAnalysisExt.CurrentNetwork
        Dim lsnapTolerance As Integer = pNetAnalysisExt.SnapTolerance

        Dim pInputPoint As ESRI.ArcGIS.Geometry.IPoint

        ' g_pInputPt holds the last point clicked with the barrier tool, so the flag lands on the
        ' edge found from that click.
        pInputPoint = g_pInputPt

        Dim pPoint2EID As IPointToEID = New PointToEID

        With pPoint2EID
            .GeometricNetwork = m_pGeometricNetwork
            .SourceMap = pMap
            ' Same pixel-to-map conversion as in CreateBarrier, using the active view's current
            ' scale.
            .SnapTolerance = Pixels2MapUnits(pNetAnalysisExt.SnapTolerance, pActiveView)
        End With

        Dim pOutPt As ESRI.ArcGIS.Geometry.IPoint = Nothing
        Dim pDPerc As Double

        'Call a method to find the nearest feature Edge only geometry id. 
        pPoint2EID.GetNearestEdge(pInputPoint, m_lEID, pOutPt, pDPerc)

        Dim pNetElements As INetElements
        pNetElements = m_pGeometricNetwork.Network

        ' If no edge lies within the tolerance, no flag is added and no trace runs, but the
        ' barriers stay cleared.
        If Not pNetElements.IsValidElement(m_lEID, esriElementType.esriETEdge) Then
            Beep()
            m_application.StatusBar.Message(0) = "No edge feature found at this location"
            Exit Sub
        End If

        Dim lSubID As Integer
        Dim lFID As Integer
        Dim pFCID As Integer

        'Get the feature properties of the found edge. 
        pNetElements.QueryIDs(m_lEID, esriElementType.esriETEdge, pFCID, lFID, lSubID)

        'Create a new EdgeFlagDisplay. Set the feature class ID from the pointtoeid 
        'instead of a feature class object. 
        Dim pEdgeFlagDisplay As IEdgeFlagDisplay
        Dim pFlagDis As IFlagDisplay = New EdgeFlagDisplay

        With pFlagDis
            .FeatureClassID = pFCID
            .FID = lFID
            .SubID = lSubID
            ' The flag is drawn at the snapped point on the edge, not at the raw click.
            .Geometry = pOutPt
            .Symbol = CType(m_pFlagSymbol, ISymbol)
        End With
        pEdgeFlagDisplay = pFlagDis

        'Store the position of the flag. 
        pEdgeFlagDisplay.Percentage = (pDPerc)

        'Add the flag to the bag of flags. 
        pNetAnalysisExtFlags.AddEdgeFlag(pEdgeFlagDisplay)

        ' Redraws only the graphics phase so the new flag shows without a full map redraw.
        pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

        'Do the retrace with no barriers
        Dim pTraceFlowSolverGEN As ITraceFlowSolverGEN

        ' The flag has already been added, so it stays in place even if the trace setup fails
        ' here.
        pTraceFlowSolverGEN = UTIL_coreTraceSetup2()
        If pTraceFlowSolverGEN Is Nothing Then
            MsgBox("No Network present")
            Exit Sub
        End If


        Dim pTraceTasks As ITraceTasks
        Dim pUNte As IUtilityNetworkAnalysisExt

        Dim pTraceEnds As Boolean
        Dim pFlowElements As esriFlowElements

        pUNte = pUNExt

        pTraceTasks = pUNte
        pTraceEnds = pTraceTasks.TraceEnds

        pFlowElements = pTraceTasks.TraceFlowElements
        ' The solver fills these by reference and may hand back Nothing, which the checks below
        ' handle.
        Dim pEIDsJunc As IEnumNetEID = New EnumNetEIDArray
        Dim pEIDsEdge As IEnumNetEID = New EnumNetEIDArray
        ' Follows the extension's setting: only the ends of the trace, or every element it
        ' reaches.
        If pTraceEnds Then
            pTraceFlowSolverGEN.FindFlowEndElements(esriFlowMethod.esriFMConnected, pFlowElements, pEIDsJunc, pEIDsEdge)
        Else
            pTraceFlowSolverGEN.FindFlowElements(esriFlowMethod.esriFMConnected, pFlowElements, pEIDsJunc, pEIDsEdge)
        End If

        pNetAnalysisExt = pUNte

        ' Builds an empty junction set on the current network so CreateSelection always receives
        ' both sets.
        If pEIDsJunc Is Nothing Then
            Dim pEnumNetEIDBuilder As IEnumNetEIDBuilder
            pEnumNetEIDBuilder = New EnumNetEIDArray
            pEnumNetEIDBuilder.Network = pNetAnalysisExt.CurrentNetwork.Network
            pEnumNetEIDBuilder.ElementType = esriElementType.esriETJunction

            'Bugid=22295
            m_pResultJunctions = pEnumNetEIDBuilder
        Else
            m_pResultJunctions = pEIDsJunc
        End If
        If pEIDsEdge Is Nothing Then
            Dim pEnumNetEIDBuilder As IEnumNetEIDBuilder
            pEnumNetEIDBuilder = New ESRI.ArcGIS.Geodatabase.EnumNetEIDArray
            pEnumNetEIDBuilder.Network = pNetAnalysisExt.CurrentNetwork.Network
            pEnumNetEIDBuilder.ElementType = esriElementType.esriETEdge

            'Bugid=22295
            m_pResultEdges = pEnumNetEIDBuilder
        Else
            m_pResultEdges = pEIDsEdge
        End If


        pNetAnalysExtResults = pUNte

        ' Previous results are removed first so the selection reflects only this trace.
        pNetAnalysExtResults.ClearResults()

        ''Set output to be selection
        pNetAnalysExtResults.ResultsAsSelection = True

        ''Recreate with new data
        Dim bCreateSelection As Boolean

        bCreateSelection = pNetAnalysExtResults.ResultsAsSelection

        pNetAnalysExtResults.CreateSelection(m_pResultJunctions, m_pResultEdges)

        GC.Collect()


        Exit Sub

errhandler:
        ' The flag already added is not removed when a later step fails.
        MsgBox("Error in retrace" & vbNewLine & Err.Description, MsgBoxStyle.OkOnly, "CLUES")
    End Sub


End Class
