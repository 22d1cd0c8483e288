' Empties the map layer named "lcmask" of every feature, resets g_scCreate and redraws the active
' view.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms

Public Class clsErase
    Private m_application As IApplication
    Private m_frm As CluesMenu
    ''' <summary>
    ''' The form is held as a CluesMenu, and the running ArcMap application supplies the document
    ''' that erase_all reads.
    ''' </summary>
    Public Sub New(ByRef p_form As Form)
        m_frm = p_form
        m_application = My.ArcMap.Application
    End Sub

    Public Sub erase_all()
        Dim pMXDoc As IMxDocument
        pMXDoc = m_application.Document
        Dim pMap As IMap
        pMap = pMXDoc.FocusMap
        Dim pactview As IActiveView
        pactview = pMap
        Dim pFlayer As IFeatureLayer
        Dim ptable As ITable
        pFlayer = GetFeatureLayer("lcmask")
        ptable = pFlayer.FeatureClass
        ' A Nothing filter matches all rows, so the whole feature class is emptied in one call.
        ptable.DeleteSearchedRows(Nothing)
        g_scCreate = False
        ' Redraws the view so the deleted features vanish from the display.
        pMXDoc.ActiveView.Refresh()
    End Sub

End Class
