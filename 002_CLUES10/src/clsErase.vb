' Deletes every feature from the map layer named lcmask, then clears the shared flag g_scCreate
' and redraws the active view. The constructor must run first, because erase_all relies on the
' ArcMap application reference it stores.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataManagementTools
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.DataSourcesRaster

Public Class clsErase

    Private m_application As IApplication
    Private m_frm As CluesMenu

    ''' <summary>
    ''' The passed form is stored in a CluesMenu field, so the caller must pass a CluesMenu
    ''' instance.
    ''' </summary>
    Public Sub New(ByRef p_form As System.Windows.Forms.Form)
        m_frm = p_form
        m_application = My.ArcMap.Application
    End Sub

    Public Sub erase_all()

        Dim mxdoc As IMxDocument = m_application.Document
        Dim activeView As IActiveView = mxdoc.FocusMap

        Dim pFC As IFeatureClass
        pFC = GetFeatureLayer("lcmask").FeatureClass
        Dim pTable As ITable = pFC
        ' A Nothing query filter matches every row, so this one call empties the whole feature
        ' class.
        pTable.DeleteSearchedRows(Nothing)

        g_scCreate = False
        mxdoc.ActiveView.Refresh()

    End Sub

End Class
