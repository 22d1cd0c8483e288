''' <summary>
''' The main menu: sets the globals the model classes read and starts each job. The classes it
''' drives take this form and read TextBox2, ComboBox1 and the two radio buttons from it.
''' </summary>
Public Class CluesMenu

    Private Sub CluesMenu_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The data, model and layer files are in the current directory, the map document's folder.
        g_path = CurDir()
        g_catlayer = "catchment"
        If g_sceneName = "" Then g_sceneName = "default"
        If g_currMod = "" Then g_currMod = g_sceneName
        If g_landUse = "" Then g_landUse = "DAIRY"
        LoopTables("catchment", ComboBox1)
        ComboBox1.SelectedItem = g_sceneName
        ' Get_Estuary leaves g_estuary on the last name it lists.
        Get_Estuary("estuaries", cboEstuary)
        cboEstuary.SelectedItem = g_estuary
        cboLandUse.SelectedItem = g_landUse
        If g_DispTyp = "poly" Then RadioButton2.Checked = True Else RadioButton1.Checked = True
        chkOverseer.Checked = g_overseer
        chkMask.Checked = g_mask
        cboPlot.SelectedIndex = 0
        cboChart.SelectedIndex = 0
        cboFormat.SelectedIndex = 0
        Location = My.Settings.CluesMenu
    End Sub

    Private Sub CluesMenu_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        My.Settings.CluesMenu = Location
        My.Settings.Save()
        menuopen = False
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' LoopTables clears the list before refilling it; no selection keeps the current scenario.
        If ComboBox1.SelectedIndex < 0 Then Exit Sub
        g_sceneName = ComboBox1.SelectedItem
        g_currMod = g_sceneName
    End Sub

    Private Sub RadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged, RadioButton2.CheckedChanged
        g_DispTyp = If(RadioButton2.Checked, "poly", "line")
    End Sub

    Private Sub cboLandUse_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboLandUse.SelectedIndexChanged
        g_landUse = cboLandUse.Text
    End Sub

    Private Sub chkOverseer_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOverseer.CheckedChanged
        g_overseer = chkOverseer.Checked
    End Sub

    Private Sub chkMask_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMask.CheckedChanged
        g_mask = chkMask.Checked
        Call New Mask(Me).MaskOn()
    End Sub

    Private Sub btnCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreate.Click
        ' Create_table takes the new name as the scenario first; a cancelled or failed create keeps the one before.
        Dim current As String = g_sceneName
        Call New clsCreate(Me).Create_table()
        If g_abort Then g_sceneName = current
    End Sub

    Private Sub btnErase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnErase.Click
        Call New clsErase(Me).erase_all()
    End Sub

    Private Sub btnOverlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOverlay.Click
        Call New clsOverlay(Me).Overlay()
    End Sub

    Private Sub btnStock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStock.Click
        Call New clsStockR(Me).GetStock_Info()
    End Sub

    Private Sub btnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRun.Click
        Call New Clues_Process(Me).RunMod()
    End Sub

    Private Sub btnResults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResults.Click
        ' frmDisp writes nothing while g_blnCancel is set, and only other dialogs set it.
        g_blnCancel = False
        Dim frm As New frmDisp
        frm.ShowDialog()
    End Sub

    Private Sub btnPlot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPlot.Click
        g_NPtyp = cboPlot.Text
        Call New Plot(Me).PlotMap()
    End Sub

    Private Sub btnChart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChart.Click
        g_ChartType = cboChart.Text
        Call New clsChart(Me).Make_Chart()
    End Sub

    Private Sub btnEstuary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEstuary.Click
        g_estuary = cboEstuary.Text
        g_Qflw = Val(txtQflw.Text)
        g_Lo = Val(txtLo.Text)
        g_prism = Val(txtPrism.Text)
        g_frac = Val(txtFrac.Text)
        ' Calc_NutrientC reads the reaches Proc_estuary leaves selected.
        Dim est As New clsEstuary(Me)
        est.Proc_estuary()
        est.Calc_NutrientC()
    End Sub

    Private Function ImageFile() As String
        Return g_path & "\" & txtImage.Text
    End Function

    Private Sub btnSaveImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveImage.Click
        SaveImage(ImageFile())
    End Sub

    Private Sub btnExportImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportImage.Click
        ExportActiveViewP(cboFormat.Text, 300, 1, False, ImageFile())
    End Sub

    Private Sub btnLoadImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoadImage.Click
        LoadImage(ImageFile())
    End Sub

    Private Sub btnCalibration_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCalibration.Click
        urlread()
    End Sub

End Class
