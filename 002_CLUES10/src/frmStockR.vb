''' <summary>
''' Options for clsStockR.GetStock_Info: stocking rates and mitigation factors for the traced
''' reaches, a CSV of per-reach factors, or a reset of every reach. The caller sets g_blnCancel
''' before showing it, so closing without OK counts as a cancel.
''' </summary>
Public Class frmStockR

    Private Sub frmStockR_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        g_reset_fac = False
        lblDairy.Text = "Dairy (average " & Format(g_adairy, "0.##") & ")"
        lblSheep.Text = "Sheep (average " & Format(g_asheep, "0.##") & ")"
        lblBeef.Text = "Beef (average " & Format(g_abeef, "0.##") & ")"
        lblDeer.Text = "Deer (average " & Format(g_adeer, "0.##") & ")"
        ' Rows TN, TP, EC, Sd; columns D, I, H, Hi, De, Fr. These are the defaults Update_All writes.
        Dim rows() As String = {"TN", "TP", "EC", "Sd"}
        Dim fr() As String = {"0", "2.6", "0", "0"}
        For r As Integer = 0 To 3
            grdFactors.Rows.Add("100", "100", "100", "100", "100", fr(r))
            grdFactors.Rows(r).HeaderCell.Value = rows(r)
        Next
    End Sub

    Private Function F(ByVal r As Integer, ByVal c As Integer) As Single
        Return CSng(Val(grdFactors(c, r).Value))
    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        g_useCSV = chkUseCSV.Checked
        g_importfile = txtImportFile.Text
        g_pcdairy = Val(txtDairy.Text)
        g_pcsheep = Val(txtSheep.Text)
        g_pcbeef = Val(txtBeef.Text)
        g_pcdeer = Val(txtDeer.Text)
        g_pcTND = F(0, 0) : g_pcTNI = F(0, 1) : g_pcTNH = F(0, 2) : g_pcTNHi = F(0, 3) : g_pcTNDe = F(0, 4) : g_pcTNFr = F(0, 5)
        g_pcTPD = F(1, 0) : g_pcTPI = F(1, 1) : g_pcTPH = F(1, 2) : g_pcTPHi = F(1, 3) : g_pcTPDe = F(1, 4) : g_pcTPFr = F(1, 5)
        g_pcECD = F(2, 0) : g_pcECI = F(2, 1) : g_pcECH = F(2, 2) : g_pcECHi = F(2, 3) : g_pcECDe = F(2, 4) : g_pcECFr = F(2, 5)
        g_pcSdD = F(3, 0) : g_pcSdI = F(3, 1) : g_pcSdH = F(3, 2) : g_pcSdHi = F(3, 3) : g_pcSdDe = F(3, 4) : g_pcSdFr = F(3, 5)
        g_blnCancel = False
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ' GetStock_Info runs the reset before it looks at g_blnCancel.
        g_reset_fac = True
        Close()
    End Sub

End Class
