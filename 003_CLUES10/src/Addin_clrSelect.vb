' An ArcMap add-in tool that acts only when the user selects it. Activation calls clearTraces
' once, and no map click is handled. The tool is enabled only while the ArcMap application object
' exists.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry

Public Class Addin_clrSelect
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
        ' This runs on every activation, so choosing the tool alone triggers clearTraces.
        clearTraces()
    End Sub

    Protected Overrides Sub OnUpdate()
        Me.Enabled = Not My.ArcMap.Application Is Nothing
    End Sub

End Class
