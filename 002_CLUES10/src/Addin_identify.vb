' An identify tool that shows the attributes of the feature nearest a click in a modeless
' identifyDlg window. OnMouseDown stores the clicked map point in the shared g_pInputPt and makes
' sure a live dialog is showing. It then calls Ident, which asks GetClosestFeature for a feature
' at that point. The search mode comes from the shared g_estinfo flag. Any feature found is handed
' to the dialog's Loadform through PopulateGridFromFeature.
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
Partial Public Class Addin_identify
    Inherits ESRI.ArcGIS.Desktop.AddIns.Tool

    Private m_application As IApplication
    ''' <summary>
    ''' One dialog instance is kept for the life of the tool, so repeated clicks reuse the same
    ''' window until the user closes it.
    ''' </summary>
    Private m_identifyDlg As New identifyDlg()

    Public Sub New()
        m_application = My.ArcMap.Application

    End Sub

    Protected Overrides Sub OnActivate()

        Me.Cursor = Cursors.Cross

    End Sub

    Protected Overrides Sub OnUpdate()
        Enabled = My.ArcMap.Application IsNot Nothing
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal arg As ESRI.ArcGIS.Desktop.AddIns.Tool.MouseEventArgs)

        MyBase.OnMouseDown(arg)

        Dim pActiveView As IActiveView
        pActiveView = My.ArcMap.Document.ActiveView

        g_pInputPt = CType(m_application, IMxApplication).Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y)

        ' Closing a form disposes it and a disposed form cannot be shown again. In that case a
        ' fresh identifyDlg is created, so the next click reopens the window instead of failing.
        If m_identifyDlg.IsDisposed = False Then
            m_identifyDlg.Show()
        ElseIf m_identifyDlg.IsDisposed = True Then
            m_identifyDlg.Close()
            m_identifyDlg = New identifyDlg()
            m_identifyDlg.Show()
        End If
        Ident()
    End Sub

    Private Sub Ident()
        Dim flayer As Collection = Nothing
        Dim feat As IFeature = Nothing
        Dim searchType As Integer
        ' Search mode 1 is used when g_estinfo is False and mode 3 when it is True. Both values
        ' are passed through to GetClosestFeature unchanged.
        If g_estinfo = False Then
            searchType = 1    ' CELL OR POINT SELECT
        Else
            searchType = 3  ' DRAW  POINT OR CELL
        End If

        ' feat starts as Nothing and is tested straight after this call. The dialog is filled only
        ' when GetClosestFeature hands back a feature through that argument.
        Call GetClosestFeature(g_pInputPt, flayer, feat, searchType)

        ' Blank the identify window then populate it with either raster or feature attributes
        If feat Is Nothing = False Then
            Dim pMxDoc As IMxDocument = m_application.Document
            PopulateGridFromFeature(feat)
        End If

    End Sub
    ' ----------
    ' Function to get a reference to the active map
    ' ----------
    Private Function GetMap() As IMap
        On Error GoTo ErrorHandler
        Dim pDoc As IMxDocument = m_application.Document
        ' On success Return leaves before the ErrorHandler label. On a failure the message is
        ' shown and the function ends returning Nothing.
        Return pDoc.FocusMap

ErrorHandler:
        MsgBox("Error in Getmap" + ControlChars.CrLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")

    End Function

    Private Sub PopulateGridFromFeature(ByRef pFeature As IFeature)
        On Error GoTo ErrorHandler

        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDoc.FocusMap
        ' Loadform receives the feature itself and fills the dialog from it. Any error it raises
        ' is caught by the handler below.
        m_identifyDlg.Loadform(pFeature)
        ' Stops a successful call from falling through into the error message.
        Exit Sub
ErrorHandler:
        MsgBox("Error in PopulateGrid" + ControlChars.CrLf + Err.Description, MsgBoxStyle.OkOnly, "CLUES")

    End Sub


End Class
