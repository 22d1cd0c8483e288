' ArcMap add-in button that shows a CluesMenu form on click; the menuopen flag stops further
' clicks from opening another menu while it stays True.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog

Public Class Clues10
    Inherits ESRI.ArcGIS.Desktop.AddIns.Button

    Public Sub New()
        menuopen = False
    End Sub

    Protected Overrides Sub OnClick()
        Dim menu As New CluesMenu
        If menuopen = False Then
            menuopen = True
            menu.Show()
        End If
    End Sub

    ''' <summary>
    ''' The button stays enabled on every update, whatever the document state.
    ''' </summary>
    Protected Overrides Sub OnUpdate()
        Enabled = True
    End Sub

End Class
