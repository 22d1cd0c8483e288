' An ArcMap tool that lets the user sketch a polygon on the map, draws it once with a hatched fill
' and stores it as a new feature in the layer named lcmask. A mouse-down records the clicked map
' point in the shared g_pInputPt and then calls Graph_Feat. Graph_Feat tracks the rubber-band
' polygon and writes the shape through GetFeatureLayer and CreateFeature. It then refreshes the
' view, sets the shared g_scCreate flag to True and calls WaitCurs.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Display

Public Class Addin_draw
    Inherits ESRI.ArcGIS.Desktop.AddIns.Tool

    Private m_application As IApplication
    Private m_pFlagSymbol As ESRI.ArcGIS.Display.ISimpleMarkerSymbol
    Private m_pGeometricNetwork As IGeometricNetwork 'current geometric network
    Private m_lEID As Integer  'network ID of current trace end junction
    Private m_pGeometry As ESRI.ArcGIS.Geometry.IGeometry 'geometry of current trace end junction

    Public Sub New()
        Me.m_application = My.ArcMap.Application
    End Sub

    Protected Overrides Sub OnUpdate()
        ' The cursor is reset to a crosshair on every update cycle, not once on activation.
        Me.Cursor = Cursors.Cross
    End Sub

    Protected Overrides Sub OnMouseDown(arg As ESRI.ArcGIS.Desktop.AddIns.Tool.MouseEventArgs)
        MyBase.OnMouseDown(arg)

        ' Get active view from ArcMap
        Dim activeView As IActiveView = My.ArcMap.Document.ActiveView

        Dim pMxApp As IMxApplication = m_application
        ' This converts the click's device pixel position to map coordinates. The result goes to
        ' the shared g_pInputPt rather than being passed to Graph_Feat.
        g_pInputPt = pMxApp.Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y)

        Call Graph_Feat()

    End Sub

    Private Sub Graph_Feat()

        Dim pMxDoc As IMxDocument
        Dim pScreenDisplay As IScreenDisplay

        pMxDoc = m_application.Document
        pScreenDisplay = pMxDoc.ActiveView.ScreenDisplay

        'Draw a polygon
        Dim pPolygonGeometry As IGeometry = Nothing
        Dim pRubberBand As IRubberBand = New RubberPolygon
        ' TrackNew returns when the user finishes or abandons the sketch. A Nothing or empty
        ' result exits before anything is drawn or stored.
        pPolygonGeometry = pRubberBand.TrackNew(pScreenDisplay, Nothing)
        If pPolygonGeometry Is Nothing OrElse pPolygonGeometry.IsEmpty Then Exit Sub

        Dim pRgbColor As IRgbColor
        Dim pSimpleFillSymbol As ISimpleFillSymbol

        pSimpleFillSymbol = New SimpleFillSymbol
        pRgbColor = New RgbColor

        System.Windows.Forms.Application.DoEvents()
        With pRgbColor
            .Red = 255
            .Green = 128
            .Blue = 128
        End With

        With pSimpleFillSymbol
            .Color = pRgbColor
            .Style = ESRI.ArcGIS.Display.esriSimpleFillStyle.esriSFSDiagonalCross
        End With

        With pScreenDisplay
            ' The polygon is drawn straight to the window with no screen cache. It is only visual
            ' feedback until the view is redrawn by the Refresh below.
            .StartDrawing(pScreenDisplay.hDC, ESRI.ArcGIS.Display.esriScreenCache.esriNoScreenCache)
            .SetSymbol(pSimpleFillSymbol)
            .DrawPolygon(pPolygonGeometry)
            .FinishDrawing()
        End With


        ' find the lcmask layer
        Dim sName As String = "lcmask"
        Dim pFeatureLayer As IFeatureLayer
        ' This assumes GetFeatureLayer finds a layer named exactly lcmask. Its feature class then
        ' receives the sketched polygon unchanged, in map coordinates.
        pFeatureLayer = GetFeatureLayer(sName)

        'add the polygon into the lcmask layer
        Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
        CreateFeature(pFeatureClass, pPolygonGeometry)

        'redraw the display to show the added feature
        pMxDoc.ActiveView.Refresh()
        ' The flag is set only after the feature has been created and the view refreshed.
        g_scCreate = True
        WaitCurs()

    End Sub

End Class
