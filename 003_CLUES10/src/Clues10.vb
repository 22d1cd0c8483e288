' ArcGIS add-in button whose click shows a CluesMenu form once and then ignores clicks while the
' menuopen flag stays set.
Imports ESRI.ArcGIS.Desktop.AddIns
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Public Class Clues10
    Inherits Button
    Sub New()
        menuopen = False
    End Sub
    Protected Overrides Sub OnClick()
        Dim S As New CluesMenu()
        ' Once menuopen is true, clicks show no form until something resets the flag.
        If menuopen = True Then
            Exit Sub
        Else
            menuopen = True
            S.Show()
        End If
    End Sub


    Protected Overrides Sub OnUpdate()
        ' The button is enabled on every update.
        Enabled = True
    End Sub

End Class
