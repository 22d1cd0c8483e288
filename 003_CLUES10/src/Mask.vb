' Shows or hides the lcmask layer of the focus map in ArcMap according to the global g_mask flag.
' MaskOn finds the layer's index, sets its visibility, then redraws the map and table of contents,
' and reports any error in a CLUES message box.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase

Public Class Mask
    Dim m_application As IApplication
    Private m_frm As CluesMenu

    Public Sub New(ByRef p_form As System.Windows.Forms.Form)
        Me.m_frm = p_form
    End Sub

    Public Sub MaskOn()

        On Error GoTo L0

        Dim lyrGxFile As IGxFile = New GxLayer
        Dim strFileName As String
        Dim newMaskFileName As String
        Dim layerCount As Integer
        Dim currentMap As IMap
        Dim currentDoc As IMxDocument
        Dim gxLayerMask As IGxLayer
        Dim gFeatureLayerMask As IGeoFeatureLayer
        Dim uidChangeWell As New UID

        m_application = My.ArcMap.Application
        currentDoc = m_application.Document
        currentMap = currentDoc.FocusMap

        'get layer file from current directory 
        newMaskFileName = "lcmask.lyr"

        Dim maskLayer As IGeoFeatureLayer

        ' The helper's result is used as the index of the mask layer in the focus map.
        layerCount = GetLayerByNumber(currentMap, "lcmask")
        maskLayer = currentMap.Layer(layerCount)

        'make source maskLayer layer file
        strFileName = CurDir() & "\" & newMaskFileName
        lyrGxFile = New GxLayer
        lyrGxFile.Path = strFileName
        gxLayerMask = lyrGxFile
        gFeatureLayerMask = gxLayerMask.Layer

        If g_mask = True Then
            maskLayer.Visible = True
        Else
            maskLayer.Visible = False
        End If

        ' Redrawing the view and updating the contents make the visibility change show at once.
        currentDoc.ActiveView.Refresh()
        currentDoc.UpdateContents()
        'update TOC
        System.GC.Collect()

        Exit Sub
' An error in any step above jumps here and is shown with its description.
L0:
        MsgBox("Error in MaskOn" & vbCrLf & Err.Description, _
             MsgBoxStyle.OkOnly, "CLUES")
        Exit Sub
    End Sub

End Class
