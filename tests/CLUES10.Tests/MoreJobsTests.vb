Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Stocking factor, estuary, image and calibration tests, each driven through the menu's buttons.
''' </summary>
Public Class MoreJobsTests
    Inherits ProgramTest

    Public Sub New(program As HostFixture)
        MyBase.New(program)
    End Sub

    <Fact>
    Public Sub J14_ResetRestoresEveryReachAndACsvRowChangesItsReachOnly()
        program.Run(Sub()
                        Dim menu = MenuOn("j14")
                        FlagOutlet()
                        Dim csv = Path.Combine(program.DataFolder, "factors.csv")
                        ' The header is NZREACH followed by the pc columns. There is only one data
                        ' row: reach 1003 gets 50, 60, 70 and 80 in its D columns and 100
                        ' everywhere else.
                        File.WriteAllText(csv, "NZREACH,pcTND,pcTPD,pcECD,pcSdD,pcTNI,pcTPI,pcECI,pcSdI,pcTNH,pcTPH,pcECH,pcSdH,pcTNHi,pcTPHi,pcECHi,pcSdHi,pcTNDe,pcTPDe,pcECDe,pcSdDe" & vbLf &
                                          "1003,50,60,70,80,100,100,100,100,100,100,100,100,100,100,100,100,100,100,100,100" & vbLf)
                        ' The answer is queued before the click because frmStockR is modal.
                        ' Ticking chkUseCSV makes the factors come from the file.
                        Dialogs.Answer(Of frmStockR)(Sub(f)
                                                         f.chkUseCSV.Checked = True
                                                         f.txtImportFile.Text = csv
                                                         f.btnOK.PerformClick()
                                                     End Sub)
                        menu.btnStock.PerformClick()
                        Dim tnd = Column("j14", "pcTND"), tpd = Column("j14", "pcTPD")
                        Assert.Equal(50, tnd(1003))
                        Assert.Equal(60, tpd(1003))
                        ' Every reach except 1003 keeps 100 for pcTND.
                        Assert.All(tnd.Where(Function(kv) kv.Key <> 1003), Sub(kv) Assert.Equal(100, kv.Value))
                        ' Reset closes the dialog with g_reset_fac set. Every reach then gets the
                        ' grid defaults from frmStockR_Load, whatever the CSV had set.
                        Dialogs.Answer(Of frmStockR)(Sub(f) f.btnReset.PerformClick())
                        menu.btnStock.PerformClick()
                        menu.Close()
                        Assert.Equal(New Double() {100}, Column("j14", "pcTND").Values.Distinct())
                        ' The value 2.6 is the default in the TP row's Fr column. Rounding to five
                        ' places absorbs the gap between 2.6 stored as a Single and the Double
                        ' literal.
                        Assert.Equal(New Double() {2.6}, Column("j14", "pcTPFr").Values.Select(Function(v) Math.Round(v, 5)).Distinct())
                    End Sub, expectMessages:=True)
    End Sub

    <Fact>
    Public Sub J17_TheEstuaryConcentrationsFollowTheTracedLoadsAndTheDilution()
        program.Run(Sub()
                        ' check reruns the model on "default" with fixed estuary inputs. It then
                        ' recomputes NCONC and PCONC from the loads and compares them. inflows is
                        ' the expected number of reaches that start an inflow.
                        Dim check = Sub(inflows As Integer)
                                        Dim menu = MenuOn("default")
                                        menu.btnRun.PerformClick()
                                        menu.cboEstuary.SelectedItem = "Sample Estuary"
                                        ' btnEstuary_Click turns these four boxes into g_Qflw,
                                        ' g_Lo, g_prism and g_frac with Val.
                                        menu.txtQflw.Text = "10"
                                        menu.txtLo.Text = "50000000"
                                        menu.txtPrism.Text = "20000000"
                                        menu.txtFrac.Text = "0.3"
                                        menu.btnEstuary.PerformClick()
                                        menu.Close()
                                        ' The reaches that start the estuary's inflow carry the loads and the flow that reach it.
                                        Dim starts = Column("default", "STRTREACH").Where(Function(kv) kv.Value > 0).Select(Function(kv) kv.Key).ToList()
                                        Assert.Equal(inflows, starts.Count)
                                        Dim no3 = Column("estuaryreach_info4", "NO3_R"), inflow = Column("estuaryreach_info4", "inflow_l_s")
                                        Dim nload = Column("default", "NLOAD"), pload = Column("default", "PLOAD")
                                        ' flow is the sum of inflow_l_s over the start reaches,
                                        ' divided by 1000.
                                        Dim flow = starts.Sum(Function(r) inflow(r)) / 1000
                                        Dim d, tr As Single
                                        ' The same four inputs the menu was given go into
                                        ' CLUESestuary, which fills d and tr by reference; only d
                                        ' is used below.
                                        CLUES10.FortranInterop.CLUESestuary(1, 10, 50000000, 20000000, 0.3, d, tr)
                                        ' The summed NLOAD times NO3_R is scaled by 1e9 and
                                        ' divided by 31557600 (365.25 * 86400) and by flow. It is
                                        ' then mixed as (value + 150 * (d - 1)) / d, so with d = 2
                                        ' the result is the mean of the value and 150.
                                        Dim expectedN = (starts.Sum(Function(r) nload(r) * no3(r)) * 1000000000.0 / 31557600.0 / flow + 150 * (d - 1)) / d
                                        ' The P concentration uses the same form, with the plain
                                        ' PLOAD sum and 20 in place of 150.
                                        Dim expectedP = (starts.Sum(Function(r) pload(r)) * 1000000000.0 / 31557600.0 / flow + 20 * (d - 1)) / d
                                        Dim estuary = Layer("estuary").FeatureClass.Search(Nothing, False).NextFeature()
                                        Assert.Equal(expectedN, CDbl(estuary.Value(estuary.Fields.FindField("NCONC"))), 3)
                                        Assert.Equal(expectedP, CDbl(estuary.Value(estuary.Fields.FindField("PCONC"))), 3)
                                        Assert.Equal("Nconc", DirectCast(DirectCast(Layer("estuary"), IGeoFeatureLayer).Renderer, IClassBreaksRenderer).Field)
                                    End Sub
                        FlagOutlet()
                        ' With only the outlet flagged, a single reach starts the inflow.
                        check(1)
                        ' Cut off by a barrier on 1005, 1001 and 1002 each start an inflow: their flows add up, as their loads do.
                        program.Host.Press(Ids.Addin_clrSelect)
                        ' This selection and the barrier on 1005 leave two separate start reaches,
                        ' so check expects two.
                        ClickWith(Ids.Addin_Select, 1200, 7500)
                        ClickWith(Ids.Addin_setBar2, 2800, 5500)
                        check(2)
                        ' The selection is cleared afterwards so later tests start with nothing
                        ' flagged.
                        program.Host.Press(Ids.Addin_clrSelect)
                    End Sub, expectMessages:=True)
        ' Only the last message is checked, since each run and estuary step may show others before
        ' it.
        Assert.Equal("Run complete, use 'info' to veiw results", Dialogs.Messages.Last())
    End Sub

    <Fact>
    Public Sub J19_ImagesAreSavedExportedAndLoaded()
        program.Run(Sub()
                        Dim menu = OpenMenu()
                        ' ImageFile joins g_path, the data folder, with this text, so the files
                        ' land in the test's copy of the data.
                        menu.txtImage.Text = "j19map"
                        menu.btnSaveImage.PerformClick()
                        menu.cboFormat.SelectedItem = "PNG"
                        ' The export runs at 300 dpi in the format chosen in cboFormat.
                        menu.btnExportImage.PerformClick()
                        Assert.True(CLUES10.ModUtils.GetFontSmoothing())
                        ' The save writes a .tif and the export writes a .png. Both must be real
                        ' images wider than 100 pixels.
                        For Each picture In {"j19map.tif", "j19map.png"}
                            Using image = System.Drawing.Image.FromFile(Path.Combine(program.DataFolder, picture))
                                Assert.True(image.Width > 100)
                            End Using
                        Next
                        ' The .tfw world file written next to the .tif has six lines.
                        Assert.Equal(6, File.ReadAllLines(Path.Combine(program.DataFolder, "j19map.tfw")).Length)
                        ' The load needs the extension, since ImageFile adds none.
                        menu.txtImage.Text = "j19map.tif"
                        menu.btnLoadImage.PerformClick()
                        menu.Close()
                        ' The loaded raster sits at index 1 of the layer list. It is removed so
                        ' later tests see the map as it was.
                        Assert.IsType(Of RasterLayerClass)(program.Host.Map.LayerList(1))
                        program.Host.Map.DeleteLayer(program.Host.Map.LayerList(1))
                    End Sub, expectMessages:=True)
        ' Exactly two messages are shown, one from the save and one from the export, and both
        ' start with "Finished Exporting".
        Assert.All(Dialogs.Messages, Sub(m) Assert.StartsWith("Finished Exporting", m))
        Assert.Equal(2, Dialogs.Messages.Count)
    End Sub

    <Fact>
    Public Sub J20_TheCalibrationPageIsSavedAsWeburlCsv()
        ' Binding to port 0 makes the system pick a free port. The port number is read, then
        ' released for the stub server.
        Dim port = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        port.Start()
        Dim number = DirectCast(port.LocalEndpoint, Net.IPEndPoint).Port
        port.Stop()
        Dim page = Path.Combine(program.DataFolder, "calibration.html")
        ' The stub server is run with python3 and given the page file and the port.
        Dim server = Process.Start(New ProcessStartInfo("python3", String.Format("""{0}"" ""{1}"" {2}", Path.Combine(program.Stubs, "calibration_server.py"), page, number)) With {.UseShellExecute = False})
        Try
            ' The test tries up to 100 times, 50 ms apart (about five seconds), until the server
            ' accepts a connection.
            For attempt = 1 To 100
                Try
                    Using client As New Net.Sockets.TcpClient("localhost", number)
                    End Using
                    Exit For
                Catch ex As Net.Sockets.SocketException
                    Threading.Thread.Sleep(50)
                End Try
            Next
            program.Run(Sub()
                            ' This setting points urlread at the local server.
                            CLUES10.My.Settings("CalibrationUrl") = "http://localhost:" & number & "/display/HYPRO/Calibration+records"
                            Dim menu = OpenMenu()
                            menu.btnCalibration.PerformClick()
                            menu.Close()
                            ' WEBURL.csv must hold the page's text followed by one newline.
                            Assert.Equal(File.ReadAllText(page) & Environment.NewLine, File.ReadAllText(Path.Combine(program.DataFolder, "WEBURL.csv")))
                        End Sub)
        Finally
            ' The server is killed in Finally so it stops even when the test fails.
            server.Kill()
        End Try
    End Sub
End Class
