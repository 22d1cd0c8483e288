' Places a barrier on the utility network edge nearest a map click, then reruns the trace so the
' map selection reflects it. OnMouseDown converts the click to map coordinates, stores it in the
' shared g_pInputPt and calls CreateBarrier, which reads that point back, so the point must be set
' first. CreateBarrier gets the utility network analysis extension and snaps the point to an edge
' within the extension's snap tolerance. It adds a red X edge barrier there, builds a solver with
' UTIL_coreTraceSetup2, and replaces the extension's results with a selection of the traced
' junctions and edges.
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
Imports System.Math

Public Class Addin_setBar2
    Inherits ESRI.ArcGIS.Desktop.AddIns.Tool
    Public Sub New()
        m_application = My.ArcMap.Application
    End Sub

    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Private m_pBarriersymbol As ISimpleMarkerSymbol
    Private m_pGeometricNetwork As IGeometricNetwork

    Private m_lEID As Integer
    Private m_pGeometry As ESRI.ArcGIS.Geometry.IGeometry


    Protected Overrides Sub OnActivate()
        Me.Cursor = System.Windows.Forms.Cursors.Cross
    End Sub

    Protected Overrides Sub OnMouseDown(arg As ESRI.ArcGIS.Desktop.AddIns.Tool.MouseEventArgs)
        MyBase.OnMouseDown(arg)
        Dim pActiveView As IActiveView
        pActiveView = My.ArcMap.Document.ActiveView
        Dim pPoint As IPoint
        Dim pMxApp2 As IMxApplication
        pMxApp2 = m_application
        ' The click arrives in device pixels; the display transformation turns it into a point in
        ' map units.
        pPoint = pMxApp2.Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y)


        ' CreateBarrier takes no parameter and reads this shared point instead; the retrace in the
        ' clear-barriers tool also starts from it, so clearing barriers retraces from the last
        ' click.
        g_pInputPt = pPoint

        '' Code added to send mouse location (snapped or not) to the status bar.
        m_application.StatusBar.Message(0) = Str(pPoint.X) & "," & Str(pPoint.Y)

        Call CreateBarrier()


    End Sub

    Protected Overrides Sub OnUpdate()
        Me.Enabled = My.ArcMap.Application IsNot Nothing
    End Sub

    Private Sub CreateBarrier()

        On Error GoTo errhandler
        Dim pDoc As IMxDocument
        Dim pMap As IMap
        Dim pUid As New UID

        Dim pNetAnalysExtBarrs As INetworkAnalysisExtBarriers
        Dim pNetAnalysExt As INetworkAnalysisExt

        pDoc = m_application.Document
        pMap = pDoc.FocusMap

        Dim pUNExt As IUtilityNetworkAnalysisExt = Nothing

        pUid.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        '' set our read only variables
        '' get a network analysis extension interface (we know its the utility network analysis extension but we like using these
        '' type of interfaces (shared interfaces) rather than calling the interface by its class name.
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUid)
        pUNExt = m_pUtilityNetworkAnalysisExt

        ''QI to get the barriers interface on the network analysis ext.
        pNetAnalysExt = m_pUtilityNetworkAnalysisExt
        pNetAnalysExtBarrs = pNetAnalysExt

        ' Without a current geometric network PointToEID has nothing to search, so the check below
        ' stops the method before any barrier is made.
        m_pGeometricNetwork = pNetAnalysExt.CurrentNetwork
        Dim lsnapTolerance As Integer = pNetAnalysExt.SnapTolerance

        If m_pGeometricNetwork Is Nothing Then
            MsgBox("There is no current geometric network.")
            Exit Sub
        End If

        Dim pInputPoint As ESRI.ArcGIS.Geometry.IPoint

        pInputPoint = g_pInputPt
        Dim pDocument As IMxDocument
        pDocument = pDoc
        Dim pActiveView As IActiveView
        pActiveView = pDocument.ActiveView

        Dim dTol As Double


        ' The extension's snap tolerance is in pixels, so it is converted to map distance for the
        ' current view; for example, 5 pixels covers a smaller map distance when zoomed in than
        ' when zoomed out.
        dTol = Pixels2MapUnits(lsnapTolerance, pActiveView)


        Dim pPntToEID As IPointToEID = New PointToEID


        pPntToEID.GeometricNetwork = m_pGeometricNetwork
        pPntToEID.SourceMap = pMap
        pPntToEID.SnapTolerance = dTol

        Dim pOutPt As ESRI.ArcGIS.Geometry.IPoint = Nothing
        Dim pDPerc As Double

        ' Fills m_lEID with the nearest edge's network element ID, pOutPt with the snapped point
        ' on that edge, and pDPerc with the position along the edge.
        pPntToEID.GetNearestEdge(pInputPoint, m_lEID, pOutPt, pDPerc)


        Dim pNetElements As INetElements
        pNetElements = m_pGeometricNetwork.Network

        ' When no edge lies within tolerance the returned ID is not a valid edge, so the user gets
        ' a beep and a status bar message and no barrier is added.
        If Not pNetElements.IsValidElement(m_lEID, esriElementType.esriETEdge) Then
            Beep()
            m_application.StatusBar.Message(0) = "No edge feature found at this location"
            Exit Sub
        End If

        Dim pFCID As Integer
        Dim lSubID As Integer
        Dim pFid As Integer

        ' The barrier display names its edge by feature class ID, feature ID and sub ID rather
        ' than by network element ID, so the element ID is translated here.
        pNetElements.QueryIDs(m_lEID, esriElementType.esriETEdge, pFCID, pFid, lSubID)


        ' The symbol is rebuilt on every click, and m_pBarriersymbol always holds the latest one.
        Dim pRGBColor As New RgbColor
        pRGBColor = New RgbColor
        With pRGBColor
            .Red = 255
            .Green = 0
            .Blue = 0
        End With
        Dim pMarkerSymbol As New SimpleMarkerSymbol

        With pMarkerSymbol
            .Color = pRGBColor
            .Outline = False
            .Size = 9
            .Style = esriSimpleMarkerStyle.esriSMSX
        End With

        m_pBarriersymbol = pMarkerSymbol
        Dim pFlagDis As IFlagDisplay = New EdgeFlagDisplay

        With pFlagDis
            .FeatureClassID = pFCID
            .FID = pFid
            .SubID = lSubID
            ' The symbol is drawn at the snapped point on the edge, while its place on the network
            ' comes from Percentage.
            .Geometry = pOutPt
            .Symbol = CType(m_pBarriersymbol, ISymbol)
        End With

        Dim pEdgeFlagDisplay As IEdgeFlagDisplay
        pEdgeFlagDisplay = pFlagDis
        ''QI EdgeFlagDisplay (for the percentage
        ''   along point
        pEdgeFlagDisplay.Percentage = pDPerc

        ''Add the barrier point to the barriers.

        pNetAnalysExtBarrs.AddEdgeBarrier(pEdgeFlagDisplay)

        ' Redrawing only the graphics phase shows the new barrier without a full map redraw.
        pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)


        'Do the retrace with barrier in play
        Dim pTraceFlowSolverGEN As ITraceFlowSolverGEN

        ' The trace solver is set up after the barrier is added so it can take the barrier into
        ' account; a Nothing result ends the method with the barrier still in place.
        pTraceFlowSolverGEN = UTIL_coreTraceSetup2()
        If pTraceFlowSolverGEN Is Nothing Then
            MsgBox("network tracing error")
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
        Dim pEIDsJunc As IEnumNetEID = New EnumNetEIDArray
        Dim pEIDsEdge As IEnumNetEID = New EnumNetEIDArray
        ' The extension's TraceEnds setting chooses between returning only the end elements of the
        ' flow and returning every element reached; both use the connected method.
        If pTraceEnds Then
            pTraceFlowSolverGEN.FindFlowEndElements(esriFlowMethod.esriFMConnected, pFlowElements, pEIDsJunc, pEIDsEdge)
        Else
            pTraceFlowSolverGEN.FindFlowElements(esriFlowMethod.esriFMConnected, pFlowElements, pEIDsJunc, pEIDsEdge)
        End If

        pNetAnalysExt = pUNte

        ' A Nothing junction result is replaced by an empty junction enumeration bound to the
        ' current network, so CreateSelection always gets a collection.
        If pEIDsJunc Is Nothing Then
            Dim pEnumNetEIDBuilder As IEnumNetEIDBuilder
            pEnumNetEIDBuilder = New EnumNetEIDArray
            pEnumNetEIDBuilder.Network = pNetAnalysExt.CurrentNetwork.Network
            pEnumNetEIDBuilder.ElementType = esriElementType.esriETJunction

            'Bugid=22295
            m_pResultJunctions = pEnumNetEIDBuilder
        Else
            m_pResultJunctions = pEIDsJunc
        End If
        ' The edge result gets the same treatment as the junctions, with an empty edge
        ' enumeration.
        If pEIDsEdge Is Nothing Then
            Dim pEnumNetEIDBuilder As IEnumNetEIDBuilder
            pEnumNetEIDBuilder = New ESRI.ArcGIS.Geodatabase.EnumNetEIDArray
            pEnumNetEIDBuilder.Network = pNetAnalysExt.CurrentNetwork.Network
            pEnumNetEIDBuilder.ElementType = esriElementType.esriETEdge

            'Bugid=22295
            m_pResultEdges = pEnumNetEIDBuilder
        Else
            m_pResultEdges = pEIDsEdge
        End If
        Dim pNetAnalysisExtResults As INetworkAnalysisExtResults
        pNetAnalysisExtResults = pUNte

        ' Earlier results are cleared first so the selection shows only this trace.
        pNetAnalysisExtResults.ClearResults()

        ''Set output to be selection
        pNetAnalysisExtResults.ResultsAsSelection = True

        ''Recreate with new data
        Dim bCreateSelection As Boolean

        bCreateSelection = pNetAnalysisExtResults.ResultsAsSelection

        pNetAnalysisExtResults.CreateSelection(m_pResultJunctions, m_pResultEdges)


        Exit Sub
errhandler:
        ' Any runtime error after On Error lands here; steps already done, such as an added
        ' barrier, stay in effect.
        MsgBox("Error in CreateBarrier" & vbNewLine & Err.Description, MsgBoxStyle.OkOnly, "CLUES")

    End Sub

End Class
