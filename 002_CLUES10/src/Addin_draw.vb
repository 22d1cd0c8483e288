' A map tool that turns a polygon drawn by the user into a new feature. A mouse click stores the
' clicked map point in the shared g_pInputPt and then starts Graph_Feat. Graph_Feat lets the user
' rubber-band a polygon and shows it at once with a hatched fill. It then passes that geometry to
' CreateFeature for the feature class behind the "lcmask" layer. After that it refreshes the view
' and sets the shared g_scCreate flag.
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
Public Class Addin_draw
    Inherits ESRI.ArcGIS.Desktop.AddIns.Tool

    Private m_application As IApplication
    Private m_pFlagSymbol As ISimpleMarkerSymbol
    Private m_pGeometricNetwork As IGeometricNetwork
    Private m_lEID As Integer
    Private m_pGeometry As IGeometry


    Public Sub New()
        m_application = My.ArcMap.Application
    End Sub

    Protected Overrides Sub OnUpdate()

        ' Reset on every framework update poll, so the crosshair cursor comes back whenever the
        ' tool is current.
        Me.Cursor = Cursors.Cross

    End Sub

    Protected Overrides Sub OnMouseDown(ByVal arg As ESRI.ArcGIS.Desktop.AddIns.Tool.MouseEventArgs)

        MyBase.OnMouseDown(arg)

        Dim pActiveView As IActiveView
        pActiveView = My.ArcMap.Document.ActiveView

        ' Converts the click from screen pixels to map coordinates through the display
        ' transformation and stores it in the shared g_pInputPt before the polygon is tracked.
        g_pInputPt = CType(m_application, IMxApplication).Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y)
        Graph_Feat()

    End Sub


    Private Sub Graph_Feat()
        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pScreenDisplay As IScreenDisplay
        Dim pGeom As IGeometry
        pScreenDisplay = pMxDoc.ActiveView.ScreenDisplay
        Dim pRubberPoly As IRubberBand
        pRubberPoly = New RubberPolygon

        ' TrackNew starts at the clicked point and returns once the user finishes the polygon. A
        ' cancelled or degenerate shape returns Nothing or an empty geometry, and then the sub
        ' exits before anything is drawn or created.
        pGeom = pRubberPoly.TrackNew(pScreenDisplay, Nothing)
        If pGeom Is Nothing OrElse pGeom.IsEmpty Then Exit Sub

        Dim pFillStyle As ISimpleFillSymbol
        Dim pColor As IRgbColor
        pFillStyle = New SimpleFillSymbol

        pColor = New RgbColor

        System.Windows.Forms.Application.DoEvents()
        pColor.Red = 255
        pColor.Green = 128
        pColor.Blue = 128

        pFillStyle.Color = pColor
        pFillStyle.Style = esriSimpleFillStyle.esriSFSDiagonalCross
        ' The cache id -1 draws straight to the window rather than into a screen cache. The hatch
        ' is not stored as a graphic, so the full Refresh below redraws over it.
        pScreenDisplay.StartDrawing(pScreenDisplay.hDC, -1)
        pScreenDisplay.SetSymbol(pFillStyle)

        pScreenDisplay.DrawPolygon(pGeom)
        pScreenDisplay.FinishDrawing()

        Dim LayerName As String = "lcmask"
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer = ModUtils.GetFeatureLayer(LayerName)
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFeatureLayer.FeatureClass

        ' The geometry is in map coordinates from the tracked display, and CreateFeature receives
        ' it unchanged together with the lcmask feature class.
        CreateFeature(pFeatureClass, pGeom)

        pMxDoc.ActiveView.Refresh()
        g_scCreate = True
        WaitCurs()

    End Sub

End Class
