' Builds a comma-separated report of per-reach catchment values that the user picks, then shows it
' as a table in ArcMap. The form fills a checklist on load, and its OK button closes the form and
' calls Make_table. Make_table turns the checked items into field names and reads the "default"
' table from the catchment layer's workspace. Unless the shared g_sceneName is "default", it also
' reads the named scenario table, then writes one row per NZREACH plus a Totals row. Add_Table2
' reopens the written file through a text-file workspace and records it in the shared g_pStTab,
' which Clean_Up later uses to hide its window before removing all standalone tables.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog

Public Class frmDisp

    ''' <summary>
    ''' Set from My.ArcMap.Application inside Make_table; Add_Table2 and Clean_Up read it, so they
    ''' depend on Make_table having run first.
    ''' </summary>
    Dim m_application As IApplication


    ''' <summary>
    ''' Item order here matters: Make_table reads the checks by index 0 to 13, so inserting or
    ''' reordering an item means moving the matching If block and field name there as well.
    ''' </summary>
    Private Sub frmDisp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        CheckedListBox1.Items.Add("N load")
        CheckedListBox1.Items.Add("P load")
        CheckedListBox1.Items.Add("Sediment load")
        CheckedListBox1.Items.Add("generated Sed. yield")
        CheckedListBox1.Items.Add("cumulative N yield")
        CheckedListBox1.Items.Add("cumulative P yield")
        CheckedListBox1.Items.Add("generated N yield")
        CheckedListBox1.Items.Add("generated P yield")
        CheckedListBox1.Items.Add("N concentration")
        CheckedListBox1.Items.Add("P concentration")
        CheckedListBox1.Items.Add("Ecoli load")
        CheckedListBox1.Items.Add("generated Ecoli yield")
        CheckedListBox1.Items.Add("Summer TN flux ratio")
        CheckedListBox1.Items.Add("Summer TP flux ratio")

        g_abort = False

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()

    End Sub

    ''' <summary>
    ''' Builds the report after closing the form.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
        Make_table()
    End Sub

    Public Sub Make_table()


        ' Any runtime failure below, such as no layer named catchment, a missing field or a failed
        ' conversion, jumps to L0, which reports it and closes file 2.
        On Error GoTo L0

        ' Both arrays hold 14 slots, one per checklist item; checked items are packed from index
        ' 0, so varray holds table field names and namarray the matching column labels, in
        ' checklist order.
        Dim varray(13) As String
        Dim fnam As String
        Dim namarray(13) As String
        Dim var As Double, var2 As Double
        Dim zreach As Integer
        Dim i As Integer, ind As Integer, k As Integer, l As Integer
        Dim idx As Integer, lyr As Integer
        Dim strtreach As Integer

        m_application = My.ArcMap.Application
        Dim mxdoc As IMxDocument = m_application.Document
        Dim pmap As IMap = mxdoc.FocusMap

        ' Shared cancel flag set elsewhere; when it is True, no file is written.
        If g_blnCancel = True Then Exit Sub

        For idx = 0 To 13
            varray(idx) = ""
        Next

        ' ind counts checked items and is the next free slot. Example: checking only items 1 and 8
        ' gives varray(0)=PLOAD, varray(1)=NCONC and ind=2.
        ind = 0
        If CheckedListBox1.GetItemChecked(0) Then
            varray(ind) = "NLOAD"
            namarray(ind) = "N_load"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(1) Then
            varray(ind) = "PLOAD"
            namarray(ind) = "P_load"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(2) Then
            varray(ind) = "SED"
            namarray(ind) = "Sed_load"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(3) Then
            varray(ind) = "SEDYIELD"
            namarray(ind) = "gen_Sed_yield"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(4) Then
            varray(ind) = "NYIELD"
            namarray(ind) = "N_yield"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(5) Then
            varray(ind) = "PYIELD"
            namarray(ind) = "P_yield"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(6) Then
            varray(ind) = "NCYIELD"
            namarray(ind) = "gen_N_yield"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(7) Then
            varray(ind) = "PCYIELD"
            namarray(ind) = "gen_P_yield"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(8) Then
            varray(ind) = "NCONC"
            namarray(ind) = "N_conc"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(9) Then
            varray(ind) = "PCONC"
            namarray(ind) = "P_conc"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(10) Then
            varray(ind) = "ECOLI"
            namarray(ind) = "Ecoli_load"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(11) Then
            varray(ind) = "ECOLIYLD"
            namarray(ind) = "gen_Ecoli_yield"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(12) Then
            varray(ind) = "Sumr_TNR"
            namarray(ind) = "Sumr.TN_Ratio"
            ind = ind + 1
        End If
        If CheckedListBox1.GetItemChecked(13) Then
            varray(ind) = "Sumr_TPR"
            namarray(ind) = "Sumr.TP_Ratio"
            ind = ind + 1
        End If

        ' k is the last filled index; with nothing checked it is -1, and the method returns before
        ' any file is created.
        k = ind - 1
        If k < 0 Then Exit Sub


        ' The file stem comes from the current date and time text, passed through ReplaceText for
        ' slashes, spaces, colons and dots, so each run gets a time-stamped name whose exact form
        ' depends on the system date format.
        Dim datestr As String = LTrim(CStr(Now))
        fnam = datestr
        fnam = ReplaceText(datestr, "/", "-")
        fnam = ReplaceText(fnam, " ", "_")
        fnam = ReplaceText(fnam, " ", "")
        fnam = ReplaceText(fnam, ":", "-")
        fnam = ReplaceText(fnam, ".", "")
        fnam = LTrim(fnam)

        ' Running totals per selected column, for default values and scenario values respectively.
        Dim totarr(13) As Double, totarr2(13) As Double
        For idx = 0 To 13
            totarr(idx) = 0
            totarr2(idx) = 0
        Next

        fnam = "CLUES_" & fnam & ".txt"

        ' Frees file number 2 in case an earlier run left it open, then creates or overwrites the
        ' file under a relative name, so it lands in the current directory where Add_Table2 looks
        ' for it.
        FileClose(2)
        FileOpen(2, fnam, OpenMode.Output)

        Dim pLayer As ILayer = Nothing
        Dim pTableName As String = "catchment"
        ' Takes the first layer named exactly catchment; its dataset's workspace is where the
        ' default and scenario tables are opened.
        For lyr = 0 To pmap.LayerCount - 1
            If pmap.Layer(lyr).Name = pTableName Then
                pLayer = pmap.Layer(lyr)
                Exit For
            End If
        Next

        Dim pDS As IDataset = pLayer

        Dim pWorkspace As IWorkspace2 = pDS.Workspace
        pDS = pLayer
        If pWorkspace Is Nothing Then
            MsgBox("cannot find workspace")
            Exit Sub
        Else
            Dim pWSF As IFeatureWorkspace = pWorkspace

            Dim pCatTab As ITable = pWSF.OpenTable("default")

            If pCatTab Is Nothing Then
                MsgBox("Default scenario does not exist..create one")
                Exit Sub
            Else
                Dim qfilt As IQueryFilter = New QueryFilter
                ' Both cursors use the same filter so that, as long as the two tables list reaches
                ' in the same order, their rows stay paired; the pairing is checked per row below.
                qfilt.WhereClause = "NLOAD >= 0 "
                ' Recycling cursor: each NextRow may reuse the same row object, so values are read
                ' at once and never kept across rows.
                Dim pcursor As ICursor = pCatTab.Search(qfilt, True)

                Dim pCatTab2 As ITable
                pCatTab2 = pWSF.OpenTable(g_sceneName)
                If pCatTab2 Is Nothing Then
                    MsgBox("Scenario does not exist..create one")
                    Exit Sub
                End If
                Dim qfilt2 As IQueryFilter = New QueryFilter
                qfilt2.WhereClause = "NLOAD >= 0 "
                Dim pcursor2 As ICursor = pCatTab2.Search(qfilt2, True)

                Dim pRowbuffer As IRowBuffer
                Dim pRowbuffer2 As IRowBuffer
                Dim firstpass As Boolean = True
                Dim zreach2 As Double

                l = 0
                ' l picks the layout: 0 writes one default column per field, and 1 writes default
                ' and scenario columns side by side.
                If g_sceneName = "default" Then l = 0 Else l = 1

                Dim nulVal As Double = -0.1

                Dim newstr As String

                If l = 0 Then
                    pRowbuffer = pcursor.NextRow()
                    Do Until pRowbuffer Is Nothing
                        zreach = pRowbuffer.Value(pCatTab.FindField("NZREACH"))
                        ' The header is written once, before the first data row. Example with N
                        ' load and P conc checked: _,NZREACH,def_N_load,def_P_conc.
                        If firstpass Then
                            newstr = "def_" & namarray(0)
                            For i = 1 To k
                                newstr = newstr & ",def_" & namarray(i)
                            Next
                            PrintLine(2, "_,NZREACH," & newstr)
                            firstpass = False
                        End If
                        newstr = Nothing
                        ' Each data row starts with the reach number, followed by one value per
                        ' selected field in header order.
                        newstr = Int(zreach)
                        For i = 0 To k
                            var = CDbl(pRowbuffer.Value(pCatTab.FindField(varray(i))))
                            newstr = newstr & "," & CStr(var)
                            ' Only rows with STRTREACH above zero count toward the totals.
                            strtreach = CInt(pRowbuffer.Value(pCatTab.FindField("STRTREACH")))
                            If strtreach > 0 Then
                                totarr(i) = totarr(i) + var
                                ' Generated yields and summer ratios are not summed; -1 marks the
                                ' column so the Totals row prints a dot instead. Example: N load
                                ' values 3.5 and 1.5 on two counted rows give a total of 5.
                                If varray(i) = "NCYIELD" Or varray(i) = "PCYIELD" Or varray(i) = "Sumr_TNR" Or varray(i) = "Sumr_TPR" Or varray(i) = "ECOLIYLD" Then totarr(i) = -1
                            End If
                        Next i
                        If l = 0 Then PrintLine(2, ".", ",", newstr)
                        pRowbuffer = pcursor.NextRow()

                    Loop
                Else
                    pRowbuffer = pcursor.NextRow()
                    pRowbuffer2 = pcursor2.NextRow()
                    ' The scenario cursor drives the loop, and the default cursor advances in
                    ' step; each pair must share the same NZREACH.
                    Do Until pRowbuffer2 Is Nothing
                        zreach = pRowbuffer2.Value(pCatTab2.FindField("NZREACH"))
                        zreach2 = pRowbuffer.Value(pCatTab.FindField("NZREACH"))
                        ' A mismatch means the two tables are not in the same row order, so the
                        ' report is abandoned: the partial file is closed and no table is added to
                        ' the map.
                        If zreach <> zreach2 Then
                            MsgBox("Rows not in sync, Ensure stream network selected and/or scenario overlaid")
                            FileClose(2)
                            pcursor = Nothing
                            pcursor2 = Nothing
                            GC.Collect()
                            Exit Sub
                        End If

                        If firstpass Then
                            ' The scenario header alternates columns, for example
                            ' _,NZREACH,def_N_load,mod_N_load,def_P_conc,mod_P_conc.
                            newstr = "def_" & namarray(0) & ",mod_" & namarray(0)
                            For i = 1 To k
                                newstr = newstr & ",def_" & namarray(i) & ",mod_" & namarray(i)
                            Next
                            PrintLine(2, "_,NZREACH," & newstr)
                            firstpass = False
                        End If
                        newstr = Nothing
                        newstr = Int(zreach)
                        For i = 0 To k
                            var = CDbl(pRowbuffer.Value(pCatTab.FindField(varray(i))))
                            var2 = CDbl(pRowbuffer2.Value(pCatTab2.FindField(varray(i))))
                            newstr = newstr & "," & CStr(var) & "," & CStr(var2)
                            strtreach = CInt(pRowbuffer.Value(pCatTab.FindField("STRTREACH")))
                            ' Both totals test the default row's STRTREACH, so the scenario totals
                            ' cover the same reaches as the default ones.
                            If strtreach > 0 Then
                                totarr(i) = totarr(i) + var
                                If varray(i) = "NCYIELD" Or varray(i) = "PCYIELD" Or varray(i) = "Sumr_TNR" Or varray(i) = "Sumr_TPR" Or varray(i) = "ECOLIYLD" Then totarr(i) = -1
                                totarr2(i) = totarr2(i) + var2
                                If varray(i) = "NCYIELD" Or varray(i) = "PCYIELD" Or varray(i) = "Sumr_TNR" Or varray(i) = "Sumr_TPR" Or varray(i) = "ECOLIYLD" Then totarr2(i) = -1
                            End If

                            strtreach = CInt(pRowbuffer.Value(pCatTab.FindField("STRTREACH")))
                        Next i
                        PrintLine(2, ".", ",", newstr)
                        pRowbuffer = pcursor.NextRow()
                        pRowbuffer2 = pcursor2.NextRow()
                    Loop
                End If

                ' In scenario mode, each column pair gets the default total then the scenario
                ' total, or two dots for marked columns, so the Totals row stays aligned with the
                ' header.
                If l > 0 Then
                    newstr = Nothing
                    For i = 0 To k
                        If totarr(i) = -1 Then
                            newstr = newstr & ",.,."
                        Else
                            newstr = newstr & "," & CStr(totarr(i)) & "," & CStr(totarr2(i))
                        End If
                    Next
                Else
                    newstr = Nothing
                    For i = 0 To k
                        If totarr(i) = -1 Then
                            newstr = newstr & ",."
                        Else
                            newstr = newstr & "," & CStr(totarr(i))
                        End If
                    Next
                End If

                PrintLine(2, "Totals", ",", " ", newstr)


                FileClose(2)

                pcursor = Nothing
                qfilt = Nothing

                pCatTab = Nothing

                ' Runs after FileClose so the text file is complete before it is read back as a
                ' table.
                Add_Table2(fnam)

                pmap = Nothing
                mxdoc = Nothing

                GC.Collect()
                Exit Sub

            End If
        End If


' Reached only through On Error; every normal path exits before this label.
L0:
        MsgBox("Error-Make_Table" & vbCrLf & Err.Description, , "CLUES")
        FileClose(2)
        GC.Collect()
        Exit Sub
    End Sub


    ''' <summary>
    ''' Opens a text-file workspace on CurDir, the same folder Make_table wrote its relative file
    ''' name into, so the current directory must not change between writing and opening.
    ''' </summary>
    Private Sub Add_Table2(ByRef filenam As String)

        Dim mxdoc As IMxDocument = m_application.Document
        Dim pmap As IMap = mxdoc.FocusMap
        Dim pActiveView As IActiveView = pmap
        On Error GoTo L0
        Dim factoryType As System.Type = System.Type.GetTypeFromProgID("esriDataSourcesFile.TextFileWorkspaceFactory")
        Dim workspaceFactory As IWorkspaceFactory = Activator.CreateInstance(factoryType)
        Dim pWorkspace As IWorkspace = workspaceFactory.OpenFromFile(CurDir(), 0)
        Dim pWorkspaceF As IFeatureWorkspace = pWorkspace
        Dim pTable As ITable
        Dim pStandaloneTable As IStandaloneTable
        Dim pStandaloneTableCollection As IStandaloneTableCollection
        Dim pTableWindow As ITableWindow2
        pTable = pWorkspaceF.OpenTable(filenam)
        pStandaloneTable = New StandaloneTable
        pStandaloneTable.Table = pTable
        pStandaloneTableCollection = pmap
        pStandaloneTableCollection.AddStandaloneTable(pStandaloneTable)
        ' Kept in shared state so Clean_Up can later wrap this table in a window and hide it.
        g_pStTab = pTable
        pTableWindow = New TableWindow
        pTableWindow.StandaloneTable = pStandaloneTable
        pTableWindow.Application = m_application
        With pTableWindow
            .ShowSelected = False
            .TableSelectionAction = ESRI.ArcGIS.GeoDatabaseUI.esriTableSelectionActions.esriZoomToSelection
            .Show(True)
        End With

        ' Contents are refreshed first so the newly added standalone table exists before the
        ' table-of-contents view is changed.
        mxdoc.UpdateContents()
        ChangeArcMapTOC_ContentsView("Source")
        GC.Collect()

        pTableWindow = Nothing
        pTable = Nothing
        pStandaloneTable = Nothing
        pTableWindow = Nothing
        pStandaloneTableCollection = Nothing
        mxdoc = Nothing
        pmap = Nothing
        pActiveView = Nothing

        Exit Sub
L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, , "CLUES Add_Table2")

    End Sub

    ''' <summary>
    ''' Hides the window of the last report table recorded in g_pStTab, if there is one, by wrapping
    ''' it in a new StandaloneTable and TableWindow. Afterwards it removes every standalone table
    ''' from the focus map, not only report tables.
    ''' </summary>
    Private Sub Clean_Up()

        Dim mxdoc As IMxDocument = m_application.Document
        Dim pmap As IMap = mxdoc.FocusMap
        Dim pStandaloneTableColl As IStandaloneTableCollection
        Dim pActiveView As IActiveView = pmap
        On Error GoTo L0

        Dim pStandaloneTable As IStandaloneTable
        Dim pTableWindow As ITableWindow2
        pStandaloneTable = New StandaloneTable
        pTableWindow = New TableWindow
        pStandaloneTableColl = mxdoc.FocusMap
        If g_pStTab Is Nothing Then
        Else
            pStandaloneTable.Table = g_pStTab
            pTableWindow.StandaloneTable = pStandaloneTable
            pTableWindow.Application = m_application
            pTableWindow.Show(False)
        End If
        pStandaloneTableColl.RemoveAllStandaloneTables()

        GC.Collect()
        Exit Sub
L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, , "CLUES Clean_Up")

    End Sub


    Private Sub CheckedListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckedListBox1.SelectedIndexChanged

    End Sub
End Class
