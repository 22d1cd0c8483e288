' Lets the user pick which of fourteen catchment measures to export, then writes them to a
' comma-separated text file with one line per reach and a final totals line. Make_table links each
' checked list position to a field name and a column label. It reads the "default" table and the
' table named by g_sceneName from the workspace of the "catchment" layer, stepping through both in
' the same order when they differ. Add_Table2 then reopens that file as a standalone table in the
' focus map and shows it in a table window. It stores the table in g_pStTab, which Clean_Up later
' uses to hide the window before removing the map's standalone tables.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports Microsoft.VisualBasic

Public Class frmDisp

    ''' <summary>
    ''' Assigned from My.ArcMap.Application at the start of Make_table; Add_Table2 and Clean_Up read
    ''' the document through it, so they depend on Make_table having run first.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' The position of each item here is what Make_table tests with GetItemChecked(0) through
    ''' GetItemChecked(13), so adding or reordering items must be matched there; g_abort is also
    ''' reset on each load.
    ''' </summary>
    Private Sub frmDisp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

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

    ''' <summary>
    ''' Closes the dialog without writing any file.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Closes the dialog and then runs the export; Make_table still reads the check states from
    ''' CheckedListBox1 on this form.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Me.Close()
        Make_table()

    End Sub

    ''' <summary>
    ''' Collects the checked measures, writes the CSV lines and totals from the table cursors, and
    ''' passes the file name to Add_Table2; any runtime error jumps to ErrorHandler.
    ''' </summary>
    Public Sub Make_table()
        On Error GoTo ErrorHandler
        Dim pMxDocument As IMxDocument
        Dim pMap As IMap
        Dim nzReach As Integer
        Dim Value, MperValue As Double
        Dim nprim As Integer
        Dim OutPutFile As String
        Dim FirstRow As Boolean
 
        ' delr holds the table field names of the checked measures, packed from index 0, and col
        ' holds the matching header labels at the same indexes; 14 slots, one per list item.
        Dim delr() As String

        ReDim delr(13)

        Dim tempstring As String
        Dim col() As String

        ReDim col(13)

        Dim sub_num As Integer

        m_application = My.ArcMap.Application
        pMxDocument = m_application.Document
        pMap = pMxDocument.FocusMap

        ' A cancel flag set elsewhere stops the run before any file is created.
        If g_blnCancel Then Exit Sub

        Dim n, m As Integer

        ' initialize array
        For m = 0 To 13
            delr(m) = ""
        Next

        ' m is the next free slot, so after the checks it equals the number of checked items; for
        ' example, if only items 0 and 8 are checked, delr becomes NLOAD, NCONC and col becomes
        ' N_load, N_conc, with m = 2.
        m = 0

        If Me.CheckedListBox1.GetItemChecked(0) Then
            delr(m) = "NLOAD"
            col(m) = "N_load"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(1) Then
            delr(m) = "PLOAD"
            col(m) = "P_load"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(2) Then
            delr(m) = "SED"
            col(m) = "Sed_load"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(3) Then
            delr(m) = "SEDYIELD"
            col(m) = "gen_Sed_yield"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(4) Then
            delr(m) = "NYIELD"
            col(m) = "N_yield"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(5) Then
            delr(m) = "PYIELD"
            col(m) = "P_yield"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(6) Then
            delr(m) = "NCYIELD"
            col(m) = "gen_N_yield"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(7) Then
            delr(m) = "PCYIELD"
            col(m) = "gen_P_yield"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(8) Then
            delr(m) = "NCONC"
            col(m) = "N_conc"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(9) Then
            delr(m) = "PCONC"
            col(m) = "P_conc"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(10) Then
            delr(m) = "ECOLI"
            col(m) = "Ecoli_load"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(11) Then
            delr(m) = "ECOLIYLD"
            col(m) = "gen_Ecoli_yield"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(12) Then
            delr(m) = "Sumr_TNR"
            col(m) = "Sumr.TN_Ratio"
            m = m + 1
        End If
        If Me.CheckedListBox1.GetItemChecked(13) Then
            delr(m) = "Sumr_TPR"
            col(m) = "Sumr.TP_Ratio"
            m = m + 1
        End If

        ' nprim is the last used index (1 in the example above); if nothing is checked it is -1
        ' and the method returns without opening a file.
        nprim = m - 1
        If nprim < 0 Then Exit Sub

        'Determine the time so we can store that to disk, so future runs can be compared to previous runs
        Dim strModTime As String
        ' Each ReplaceText call targets one separator in the text form of Now, which depends on
        ' the system locale, to build a fragment usable in a file name.
        strModTime = ReplaceText(LTrim(Now), "/", "-")
        strModTime = ReplaceText(strModTime, " ", "_")
        strModTime = ReplaceText(strModTime, " ", "")
        strModTime = ReplaceText(strModTime, ":", "-")
        strModTime = ReplaceText(strModTime, ".", "")
        strModTime = LTrim(strModTime)

        ' Per-measure totals for the default and scenario tables; a value of -1 marks a measure
        ' whose total is printed as "." instead of a number.
        Dim sum(13), sceneSum(13) As Double

        For m = 0 To 13
            sum(m) = 0
            sceneSum(m) = 0
        Next

        ' The name is relative, so the file goes to the current directory, which is also where
        ' Add_Table2 looks for it with CurDir(); file number 2 is closed first in case an earlier
        ' run left it open.
        OutPutFile = "CLUES_" & strModTime & ".txt"
        FileClose(2)
        FileOpen(2, OutPutFile, OpenMode.Output)

        'get stream info for determining if stream value or not
        Dim lLyr As ILayer = Nothing
        ' The first layer named exactly "catchment" supplies the workspace where both tables are
        ' opened; if no layer matches, lLyr stays Nothing.
        Dim lLName As String = "catchment"
        Dim pcount As Integer
        For pcount = 0 To pMap.LayerCount - 1
            If (pMap.Layer(pcount).Name = lLName) Then
                lLyr = pMap.Layer(pcount)
                Exit For
            End If
        Next pcount

        Dim workSp2 As IWorkspace2
        workSp2 = CType(CType(lLyr, IDataset).Workspace, IWorkspace2)

        Dim lLDs As IDataset
        lLDs = CType(lLyr, IDataset)
        If (workSp2 Is Nothing) Then
            MsgBox("cannot find workspace")
            Exit Sub
        End If
        Dim workSp As IFeatureWorkspace
        workSp = CType(workSp2, IFeatureWorkspace)

        Dim tabname As String
        ' The baseline table is always read, whichever scenario is selected.
        tabname = "default"

        Dim defInTable As ITable
        defInTable = workSp.OpenTable(tabname) 'getting the Table 

        If (defInTable Is Nothing) Then
            MsgBox("Default scenario does not exist..create one")
            Exit Sub
        End If

        Dim defpquery As IQueryFilter
        defpquery = New QueryFilter

        ' Both tables get the same filter, because the scenario branch below pairs their rows by
        ' position and checks NZREACH on each pair.
        defpquery.WhereClause = "NLOAD >= 0 "
 
        Dim defCursor As ICursor
        defCursor = defInTable.Search(defpquery, True)

        ' When g_sceneName is "default", the same table is opened a second time and only defCursor
        ' is read.
        tabname = g_sceneName

        Dim inTable As ITable

        inTable = workSp.OpenTable(tabname) 'getting the Table 

        If (inTable Is Nothing) Then
            MsgBox("Scenario does not exist..create one")
            Exit Sub
        End If

        Dim pquery As IQueryFilter
        pquery = New QueryFilter

        pquery.WhereClause = "NLOAD >= 0 "
 
        Dim sceneCursor As ICursor
        sceneCursor = inTable.Search(pquery, True)

        Dim defRowBuf As IRowBuffer
        Dim RowBuf As IRowBuffer

        FirstRow = True

        ' sub_num 0 writes one column per measure; 1 writes a def_/mod_ pair per measure.
        If (g_sceneName = "default") Then
            sub_num = 0
        Else
            sub_num = 1
        End If

        Value = -0.1
        If (sub_num = 0) Then
            defRowBuf = defCursor.NextRow
            While Not defRowBuf Is Nothing
                nzReach = defRowBuf.Value(defInTable.FindField("NZREACH"))
                ' The header is written once, on the first row; with nprim = 1 it reads
                ' "_,NZREACH,def_N_load,def_N_conc".
                If (FirstRow = True) Then
                    tempstring = "def_" & col(0)
                    For n = 1 To nprim
                        tempstring = tempstring & ",def_" & col(n)
                    Next
                    PrintLine(2, "_" & "," & "NZREACH" & "," & tempstring)
                    FirstRow = False
                End If
                tempstring = vbNullString
                ' The reach id is truncated with Int and converted to text under Option Strict Off
                ' to start the data line.
                tempstring = Int(nzReach)
                For n = 0 To nprim
                    MperValue = defRowBuf.Value(defInTable.FindField((delr(n))))
                    tempstring = tempstring & "," & CStr(MperValue)
                    ' Only rows with STRTREACH above 0 add to the totals; the generated-yield and
                    ' summer-ratio fields are forced to -1 so their total prints as ".".
                    If (CInt(defRowBuf.Value(defInTable.FindField("STRTREACH"))) > 0) Then
                        sum(n) = sum(n) + MperValue
                        If delr(n) = "NCYIELD" Or delr(n) = "PCYIELD" Or delr(n) = "Sumr_TNR" Or delr(n) = "Sumr_TPR" Or delr(n) = "ECOLIYLD" Then
                            sum(n) = -1
                        End If
                    End If
                Next
                If (sub_num = 0) Then
                    ' Each data line starts with a "." field, lining up with the "_" header field;
                    ' within this branch the condition always holds.
                    PrintLine(2, ".", ",", tempstring)
                End If
                defRowBuf = defCursor.NextRow
            End While
        Else
            ' Both cursors advance together; a missing default row or a different NZREACH stops
            ' the run, leaving a partial file and no table added to the map.
            defRowBuf = defCursor.NextRow
            RowBuf = sceneCursor.NextRow
            While Not RowBuf Is Nothing
                nzReach = RowBuf.Value(inTable.FindField("NZREACH"))
                If (defRowBuf Is Nothing) OrElse (nzReach <> CDbl(defRowBuf.Value(defInTable.FindField("NZREACH")))) Then
                    MsgBox("Rows not in sync, Ensure stream network selected and/or scenario overlaid")
                    FileClose(2)
                    defCursor = Nothing
                    sceneCursor = Nothing
                    GC.Collect()
                    Exit Sub
                End If

                If (FirstRow = True) Then
                    ' Each measure gets two adjacent columns, baseline first, then scenario.
                    tempstring = "def_" & col(0) & ",mod_" & col(0)
                    For n = 1 To nprim
                        tempstring = tempstring & ",def_" & col(n) & ",mod_" & col(n)
                    Next
                    PrintLine(2, "_" & "," & "NZREACH" & "," & tempstring)
                    FirstRow = False
                End If
                tempstring = vbNullString
                tempstring = Int(nzReach)

                For n = 0 To nprim
                    MperValue = defRowBuf.Value(defInTable.FindField((delr(n))))
                    Value = RowBuf.Value(inTable.FindField((delr(n))))
                    tempstring = tempstring & "," & CStr(MperValue) & "," & CStr(Value)
                    ' Whether a row counts toward both totals is decided by STRTREACH on the
                    ' default row only.
                    If (CInt(defRowBuf.Value(defInTable.FindField("STRTREACH"))) > 0) Then
                        sum(n) = sum(n) + MperValue
                        If delr(n) = "NCYIELD" Or delr(n) = "PCYIELD" Or delr(n) = "Sumr_TNR" Or delr(n) = "Sumr_TPR" Or delr(n) = "ECOLIYLD" Then
                            sum(n) = -1
                        End If
                        sceneSum(n) = sceneSum(n) + Value
                        If delr(n) = "NCYIELD" Or delr(n) = "PCYIELD" Or delr(n) = "Sumr_TNR" Or delr(n) = "Sumr_TPR" Or delr(n) = "ECOLIYLD" Then
                            sceneSum(n) = -1
                        End If
                    End If
                Next
                PrintLine(2, ".", ",", tempstring)
                defRowBuf = defCursor.NextRow
                RowBuf = sceneCursor.NextRow
            End While

        End If

        ' The totals line follows the same column layout as the data: a pair per measure when a
        ' scenario is shown, with ",.,." for measures marked -1.
        If (sub_num > 0) Then
            tempstring = vbNullString
            For n = 0 To nprim
                If (sum(n) = -1) Then
                    tempstring = tempstring & ",.,."
                Else
                    tempstring = tempstring & "," & CStr(sum(n)) & "," & CStr(sceneSum(n))
                End If
            Next
        Else
            tempstring = vbNullString
            For n = 0 To nprim
                If (sum(n) = -1) Then
                    tempstring = tempstring & ",."
                Else
                    tempstring = tempstring & "," & CStr(sum(n))
                End If
            Next
        End If
        ' "Totals" sits in the first field and a blank in the NZREACH field, so the sums line up
        ' under their columns.
        PrintLine(2, "Totals", ",", " ", tempstring)

        FileClose(2)

        ' Cursor and table references are dropped and a collection is forced so their COM wrappers
        ' can be released.
        defCursor = Nothing
        defpquery = Nothing
        defInTable = Nothing
        Add_Table2(OutPutFile)

        pMap = Nothing
        GC.Collect()

        Exit Sub
' Closes file number 2 so the handle is not left open; whatever was already written stays in the
' file.
ErrorHandler:
        MsgBox("Error-Make_Table" & vbCrLf & Err.Description, , "CLUES")
        FileClose(2)
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Opens the finished text file through the text-file workspace factory over CurDir(), so
    ''' filenam must be a bare name in the current directory; it is not changed despite being ByRef.
    ''' </summary>
    Private Sub Add_Table2(ByRef filenam As String)

        Dim pMxDocument As IMxDocument
        Dim pMap As IMap
        Dim pActiveView As IActiveView

        pMxDocument = m_application.Document
        pMap = pMxDocument.FocusMap
        pActiveView = pMap

        On Error GoTo L1:

        Dim pWorkspaceFact As IWorkspaceFactory
        Dim pFeatworkSp As IFeatureWorkspace
        Dim ptable As ITable
        Dim pStandaloneTable As IStandaloneTable
        Dim pTableWindow As ITableWindow2

        ' The factory is created late-bound from its ProgID and cast to IWorkspaceFactory.
        pWorkspaceFact = CType(CreateObject("esriDataSourcesFile.TextFileWorkspaceFactory"), IWorkspaceFactory)

        pFeatworkSp = pWorkspaceFact.OpenFromFile(CurDir(), 0)

        ptable = pFeatworkSp.OpenTable(filenam)

        pStandaloneTable = New StandaloneTableClass

        pStandaloneTable.Table = ptable

        'Add the stand-alone table to the map
        Dim pStandaloneTableCollection As IStandaloneTableCollection
        pStandaloneTableCollection = pMap

        pStandaloneTableCollection.AddStandaloneTable(pStandaloneTable)
        ' Kept globally so Clean_Up can find and hide the window for this table.
        g_pStTab = ptable

        'Create a new Table Window.
        pTableWindow = New TableWindowClass

        pTableWindow.StandaloneTable = pStandaloneTable
        pTableWindow.Application = m_application
        pTableWindow.ShowSelected = False
        ' Selecting rows in the window selects the related features in the map.
        pTableWindow.TableSelectionAction = esriTableSelectionActions.esriSelectFeatures
        pTableWindow.Show(True)

        pMxDocument.UpdateContents()
        Call ChangeArcMapTOC_ContentsView("Source")
        GC.Collect()

        ptable = Nothing
        pStandaloneTable = Nothing


        Exit Sub

' Only reports the error; a table already added to the map stays there.
L1:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, , "CLUES Add_Table2")
    End Sub

    ''' <summary>
    ''' Wraps g_pStTab in a new standalone table, attaches it to a new table window and calls
    ''' Show(False), then clears the focus map's standalone tables.
    ''' </summary>
    Private Sub Clean_Up()

        Dim pMxDocument As IMxDocument
        Dim pMap As IMap
        Dim pActiveView As IActiveView

        pMxDocument = m_application.Document
        pMap = pMxDocument.FocusMap
        pActiveView = pMap

        On Error GoTo L1:
        Dim pStandaloneTable As IStandaloneTable
        Dim pTableWindow As ITableWindow2

        pStandaloneTable = New StandaloneTableClass
        pTableWindow = New TableWindowClass

        Dim pStandaloneTableCollection As IStandaloneTableCollection
        pStandaloneTableCollection = pMap

        If Not g_pStTab Is Nothing Then
            pStandaloneTable.Table = g_pStTab
            pTableWindow.StandaloneTable = pStandaloneTable
            pTableWindow.Application = m_application
            pTableWindow.Show(False)
        End If
        ' Removes every standalone table in the focus map, not only the one that Add_Table2 added.
        pStandaloneTableCollection.RemoveAllStandaloneTables()
        GC.Collect()


        Exit Sub
L1: MsgBox("Unexpected error:" & vbCrLf & Err.Description, , "CLUES Clean_Up")

    End Sub

    ''' <summary>
    ''' Empty handler; check states are read only when Make_table runs.
    ''' </summary>
    Private Sub CheckedListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckedListBox1.SelectedIndexChanged

    End Sub
End Class
