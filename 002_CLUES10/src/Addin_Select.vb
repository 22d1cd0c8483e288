' A map tool for ArcMap that converts a mouse click into a point in map coordinates and passes it
' on to edge-flag creation. ArcMap enables the tool whenever the host application can be resolved.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports System.Windows.Forms

Public Class Addin_Select
  Inherits ESRI.ArcGIS.Desktop.AddIns.Tool

  Private m_application As IApplication
  Dim m_pFlagSymbol As ISimpleMarkerSymbol
  Dim m_pGeometricNetwork As IGeometricNetwork
  Dim m_lEID As Integer
  Dim m_pPoint As IPoint
  Dim m_pGeometry As IGeometry

  Public Sub New()
    m_application = My.ArcMap.Application
  End Sub

  Protected Overrides Sub OnActivate()
    ' While the tool is active, the cursor shows as a crosshair.
    MyBase.Cursor = System.Windows.Forms.Cursors.Cross
  End Sub

  Protected Overrides Sub OnUpdate()
    ' ArcMap polls this method, so the tool stays disabled until the hook lookup returns an
    ' application.
    MyBase.Enabled = My.ArcMap.Application IsNot Nothing
  End Sub

  Protected Overrides Sub OnMouseDown(ByVal arg As ESRI.ArcGIS.Desktop.AddIns.Tool.MouseEventArgs)
    ' Call the overridden OnMouseDown event
    MyBase.OnMouseDown(arg)

    Dim pView As IActiveView = My.ArcMap.Document.ActiveView
    ' Converts the click's device pixel coordinates to map units through the display
    ' transformation. The result is stored in the shared g_pInputPt before CreateEdgeFlag is
    ' called.
    g_pInputPt = DirectCast(m_application, ESRI.ArcGIS.ArcMapUI.IMxApplication).Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y)
    CreateEdgeFlag()

  End Sub

End Class
