' Shows or hides the map layer named "lcmask" according to the global g_mask flag, after loading a
' layer file of the same name from the current working directory, then redraws the view.
Imports System
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Object


Public Class Mask

    Dim m_application As IApplication
    Dim m_frm As CluesMenu

    ''' <summary>
    ''' The Form argument is stored in a CluesMenu field, so the implicit conversion throws if the
    ''' form passed is not a CluesMenu.
    ''' </summary>
    Public Sub New(ByRef p_form As Form)
        m_frm = p_form
    End Sub


    Public Sub MaskOn()
        Dim v_pMxDoc As IMxDocument
        ' On Error GoTo L0

        m_application = My.ArcMap.Application
        v_pMxDoc = m_application.Document
        Dim v_pMap As IMap = v_pMxDoc.FocusMap
        Dim pGxF As IGxFile = New GxLayer
        Dim pGxL As IGxLayer
        Dim pUID As UID = New UIDClass
        Dim i As Integer
        Dim strLayer As String
        strLayer = "lcmask"
        i = GetLayerByNumber(v_pMap, strLayer)
        Dim pLayer As IGeoFeatureLayer
        pLayer = v_pMap.Layer(i)

        Dim strFolder As String
        strFolder = CurDir()
        Dim strFile As String
        ' CurDir is the process's current directory, not the add-in's folder, so this path moves
        ' whenever the working directory changes.
        strFile = strFolder + "\" + strLayer + ".lyr"
        Dim pGXFile2 As IGxFile = New GxLayer
        Dim pLayer2 As IGeoFeatureLayer
        pGxL = pGXFile2
        pGXFile2.Path = strFile
        pLayer2 = pGxL.Layer

        'allow turn on and off the mask, which does not exist in shape file form but does have
        ' a display layer

        If g_mask = True Then
            pLayer.Visible = True
        Else

            pLayer.Visible = False
        End If

        v_pMxDoc.ActiveView.Refresh()
        ' UpdateContents redraws the table of contents so the layer's check box matches the new
        ' Visible value.
        v_pMxDoc.UpdateContents()

        GC.Collect()
        Exit Sub
L0:
        MsgBox("Error in MaskOn" + vbCrLf + Err.Description, MsgBoxStyle.OkOnly, "CLUES")
    End Sub
End Class
