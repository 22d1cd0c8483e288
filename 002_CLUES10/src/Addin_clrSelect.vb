' A map tool that clears traces through the shared clearTraces routine each time the tool is
' activated. It has no mouse handling of its own, so activating it does the whole job.
Option Explicit On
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
Public Class Addin_clrSelect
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

        ' Runs on every activation, so choosing the tool again repeats the clearing without
        ' needing a click on the map.
        clearTraces()

    End Sub

    Protected Overrides Sub OnUpdate()
        ' The framework polls OnUpdate, so the tool stays disabled until an ArcMap application
        ' object exists.
        Enabled = My.ArcMap.Application IsNot Nothing
    End Sub




End Class
