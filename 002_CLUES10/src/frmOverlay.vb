''' <summary>
''' Options for clsOverlay.Overlay: overlay the drawn land-use changes (lcmask) or a land-use file
''' of the user's own from the data folder. Closing without OK counts as a cancel.
''' </summary>
Public Class frmOverlay

    Private Sub frmOverlay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        g_blnCancel = True
        ' Each dataset in the data folder is one <name>.tab file.
        For Each f As String In IO.Directory.GetFiles(CurDir(), "*.tab")
            cboLanduseFile.Items.Add(IO.Path.GetFileNameWithoutExtension(f))
        Next
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        g_my_landuse = chkMyLanduse.Checked
        g_userluse = cboLanduseFile.Text
        ' An own file needs a name.
        g_abort = g_my_landuse And g_userluse = ""
        g_blnCancel = False
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub

End Class
