' Turns a land-use scenario into per-reach land-use areas in ArcMap and writes them to a scenario
' table. Overlay runs the options dialog. Xport_file then copies the lcmask layer to lcmask1.shp,
' and overlay_gp runs the Update and Identity tools in the catchment layer's file geodatabase.
' Overlay then sums the overlaid pieces by NZREACH and writes the totals row by row. A separate
' path, convert_raster with GridToAscii, rasterises a scenario on grid_code, dumps the cells to a
' binary file and rewrites sover.txt. Steps report failure through the global g_abort, and
' scenario shapefiles live in the current directory.
Option Explicit On

Imports System.Environment
Imports System.IO
Imports System.Array
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessor
Imports System.Windows.Forms
Imports ESRI.ArcGIS.AnalysisTools

Public Class clsOverlay

    ''' <summary>
    ''' Host application. Every routine reassigns it from My.ArcMap.Application, but convert_raster
    ''' and overlay_gp read its Document before that reassignment. They therefore need it already
    ''' set, as Overlay does before it calls overlay_gp.
    ''' </summary>
    Dim m_application As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Filled from the constructor argument, which is narrowed from Form to CluesMenu on
    ''' assignment, so passing a form of any other type raises InvalidCastException there.
    ''' </summary>
    Dim m_frm As CluesMenu


#Region "Overlay_landuse"


    Public Sub New(ByRef p_form As Form)

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        m_frm = p_form
    End Sub

    ''' <summary>
    ''' Entry point for the whole overlay. After the dialog it rebuilds the &lt;g_userluse&gt;_wshd
    ''' class through Xport_file and overlay_gp, stopping whenever either of them sets g_abort. It
    ''' then aggregates that class per reach into in-memory arrays and writes the sums into the
    ''' scenario table named by g_currMod. Any raised error ends in ErrorCondition.
    ''' </summary>
    Sub Overlay()
        On Error GoTo ErrorCondition
        m_application = My.ArcMap.Application
        Dim pmxdoc As IMxDocument = CType(m_application.Document, IMxDocument)
        Dim pmap As IMap = pmxdoc.FocusMap
        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView = pmap

        Dim frmx As New frmOverlay
        SetDllDirectoryA(CurDir)
        ' Flags are reset before the modal dialog so values left over from an earlier run cannot
        ' end this one. After ShowDialog returns, either g_blnCancel or g_abort being True stops
        ' the run.
        g_fast = True
        g_abort = False
        g_blnCancel = False
        frmx.ShowDialog()
        If g_blnCancel Or g_abort Then
            frmx.Close()
            Exit Sub
        Else
            m_application.StatusBar.ProgressBar.Hide()

        End If
        ' Cleared again after the dialog, so the later checks only see failures raised by
        ' Xport_file and overlay_gp.
        g_abort = False

        ' select catchment layer
        Dim pwork As String = CurDir()
        ' Name of the Identity output; for example g_userluse = "lcmask1" gives "lcmask1_wshd".
        ' This uses g_userluse as it stands before overlay_gp, which can overwrite it, so the name
        ' is rebuilt further down.
        Dim landuse_wshd As String = g_userluse & "_wshd"
        Dim player As ILayer = Nothing
        Dim cat As String
        cat = "catchment"

        Dim pqtrDataSet As IDataset
        Dim pWorkspace As IWorkspace

        Dim lpath As String
        Dim pFiletrWS As IWorkspaceFactory
        Dim pFtrWS As IFeatureWorkspace
        Dim wshdd_base_file As IFeatureClass

        Dim wshdd_base As IWorkspace
        Dim pDS As IDataset


        Dim i, row, FIDx As Integer
        Dim dArea As Double


        Dim pFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature

        ' Takes the first map layer named exactly "catchment". If none matches, player stays
        ' Nothing, and reading its Workspace below raises and sends control to ErrorCondition.
        For i = 0 To pmap.LayerCount - 1
            If (pmap.Layer(i).Name = cat) Then
                player = pmap.Layer(i)
                Exit For
            End If
        Next i

        pqtrDataSet = player ' dataset. first, the feature layer
        pWorkspace = pqtrDataSet.Workspace 'the workspace associated with the layer
        lpath = pWorkspace.PathName 'the path of the workspace
        ' The layer's workspace path is reopened through the file geodatabase factory, so the
        ' catchment layer has to live in a file geodatabase. That same path later receives updateX
        ' and the _wshd output in overlay_gp.
        pFiletrWS = New FileGDBWorkspaceFactoryClass 'define a workspace factory
        wshdd_base = pFiletrWS.OpenFromFile(lpath, 0) 'get the workspace
        pFtrWS = wshdd_base

        ' Opening a class that does not exist would raise, so errors are skipped while probing. A
        ' missing class leaves wshdd_base_file Nothing and nothing is deleted.
        On Error Resume Next

        wshdd_base_file = pFtrWS.OpenFeatureClass(landuse_wshd)
        On Error GoTo ErrorCondition
        ' An earlier overlay result is removed so the Identity run in overlay_gp can write a class
        ' of the same name.
        If Not wshdd_base_file Is Nothing Then
            pDS = wshdd_base_file
            pDS.Delete()

        End If
        ' Returns at once when the user supplied their own land-use shapefile. Otherwise it writes
        ' lcmask1.shp in the current directory, which overlay_gp then reads.
        Xport_file()

        If g_abort Then
            Exit Sub
        End If
        m_application.StatusBar.Message(0) = "Overlaying...please wait"
        ' Runs before the working directory is switched to g_path below, so overlay_gp still finds
        ' the scenario shapefile in the folder Xport_file wrote to.
        overlay_gp()

        ' Shown before the abort check, so this message appears even when overlay_gp has failed.
        With m_application.StatusBar.ProgressBar
            .Message = "Overlay complete"
            .Show()
        End With

        If g_abort Then
            Exit Sub
        End If

        With m_application.StatusBar.ProgressBar
            .Message = "Preparing to update.."
            .Show()
        End With

        ' From here on, CurDir returns g_path.
        Directory.SetCurrentDirectory(g_path)
        Dim WD As String = CurDir()
        Dim tfile4 As String = WD & "\"

        m_application.StatusBar.Message(0) = "Analysing..."

        Dim fid(), fid1() As Integer
        Dim sdairy(), sbintent(), sbhill(), sbhigh(), sbdeer(), sbanimal() As Double
        Dim scmaize(), sconion(), scpotato(), sckiwi(), scapple(), sbbeef(), sbsheep(), sbirr(), scgrape() As Double
        Dim scplantfor(), scnatfor(), scscrub(), scurban(), scother(), sctussock(), scungpast() As Double
        Dim srirrig(), srdairy(), srsheep(), srbeef(), srdeer() As Double

        Directory.SetCurrentDirectory(g_path)

        ' Each array holds indexes 0 to 95000, and all arrays share the same row index. Slot 0 is
        ' never handed out because x is incremented before use, so at most 95000 distinct reaches
        ' fit. The next distinct reach indexes past the end and raises.
        ReDim fid(95000)
        ReDim fid1(95000)
        ReDim sdairy(95000)
        ReDim sbintent(95000)
        ReDim sbhill(95000)
        ReDim sbhigh(95000)
        ReDim sbdeer(95000)
        ReDim sbanimal(95000)
        ReDim scmaize(95000)
        ReDim sconion(95000)
        ReDim scpotato(95000)
        ReDim sckiwi(95000)
        ReDim scapple(95000)
        ReDim sbbeef(95000)
        ReDim sbsheep(95000)
        ReDim sbirr(95000)
        ReDim scgrape(95000)
        ReDim scplantfor(95000)
        ReDim scnatfor(95000)
        ReDim scscrub(95000)
        ReDim scurban(95000)
        ReDim scother(95000)
        ReDim sctussock(95000)
        ReDim scungpast(95000)
        ReDim srirrig(95000)
        ReDim srdairy(95000)
        ReDim srsheep(95000)
        ReDim srbeef(95000)
        ReDim srdeer(95000)

        WD = CurDir()
        ' Rebuilt because overlay_gp sets g_userluse to the shapefile it used, for example
        ' "lcmask1" when no user land use was given, and its Identity output is named after that.
        landuse_wshd = g_userluse & "_wshd"
        cat = "catchment"

        ' Same lookup and reopen as above. The overlay output now exists in that workspace, and
        ' OpenFeatureClass runs under ErrorCondition here, so a missing output ends the run.
        For i = 0 To pmap.LayerCount - 1
            If (pmap.Layer(i).Name = cat) Then
                player = pmap.Layer(i)
                Exit For
            End If
        Next i

        pqtrDataSet = player ' dataset. first, the feature layer
        pWorkspace = pqtrDataSet.Workspace 'the workspace associated with the layer
        lpath = pWorkspace.PathName 'the path of the workspace
        pFiletrWS = New FileGDBWorkspaceFactoryClass 'define a workspace factory
        wshdd_base = pFiletrWS.OpenFromFile(lpath, 0) 'get the workspace
        pFtrWS = wshdd_base

        wshdd_base_file = pFtrWS.OpenFeatureClass(landuse_wshd)

        ' Reads every overlay piece. The Identity output can hold several pieces for one reach,
        ' and the loop below folds them into one row.
        pFeatureCursor = wshdd_base_file.Search(Nothing, False)
        If (pFeatureCursor Is Nothing) Then
            Exit Sub
        End If

        pFeature = pFeatureCursor.NextFeature
        Dim x As Integer = 0


        While Not (pFeature Is Nothing)

            ' Reach identifier of the piece, read through the cursor's field list. A missing
            ' NZREACH field gives index -1, and the read raises.
            FIDx = CInt(pFeature.Value(pFeatureCursor.Fields.FindField("NZREACH")))

            ' Array.IndexOf scans fid from index 0 each time, and unused slots hold 0, so a reach
            ' id of 0 matches slot 0, which the write-back later skips. Example: the first piece
            ' with reach 1234 is not found, so x becomes 1 and row 1 is used. A later piece with
            ' 1234 finds row 1 and adds to it.
            row = Array.IndexOf(fid, FIDx)
            If row < 0 Then
                x = x + 1
                fid1(x) = x
                row = x
            End If
            ' Area of this piece in the units of the geodatabase's spatial reference; each
            ' land-use field below is a percentage of it.
            dArea = CDbl(pFeature.Value(pFeatureCursor.Fields.FindField("shape_area")))

            fid(row) = FIDx
            ' Turns a percentage into an area and accumulates it: DAIRY 40 on a piece of area 2000
            ' adds 800 to this reach. A Null field value makes CDbl raise, which ends the run in
            ' ErrorCondition.
            sdairy(row) = sdairy(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("DAIRY"))) / 100 * dArea
            sbintent(row) = sbintent(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("INTENSIV"))) / 100 * dArea
            sbhill(row) = sbhill(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("HILL"))) / 100 * dArea
            sbhigh(row) = sbhigh(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("HIGH"))) / 100 * dArea
            sbdeer(row) = sbdeer(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("DEER"))) / 100 * dArea
            sbanimal(row) = sbanimal(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("PAST_OTH_A"))) / 100 * dArea
            scmaize(row) = scmaize(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("MAIZE"))) / 100 * dArea
            sconion(row) = sconion(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("ONIONS"))) / 100 * dArea
            scpotato(row) = scpotato(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("POTATOES"))) / 100 * dArea
            sckiwi(row) = sckiwi(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("KIWIFRUIT"))) / 100 * dArea
            scapple(row) = scapple(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("APPLES"))) / 100 * dArea
            ' These three totals are set to 0 for every piece rather than summed, so every reach
            ' ends up with 0 for them.
            sbbeef(row) = 0
            sbsheep(row) = 0
            sbirr(row) = 0
            scgrape(row) = scgrape(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("GRAPES"))) / 100 * dArea
            scplantfor(row) = scplantfor(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("LC_EXOTIC"))) / 100 * dArea
            scnatfor(row) = scnatfor(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("LC_NATIVE"))) / 100 * dArea
            scscrub(row) = scscrub(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("LC_SCRUB"))) / 100 * dArea
            scurban(row) = scurban(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("LC_URBAN"))) / 100 * dArea
            scother(row) = scother(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("LC_WATER"))) / 100 * dArea
            sctussock(row) = sctussock(row) + CDbl(pFeature.Value(pFeature.Fields.FindField("TUSS_DAIRY"))) / 100 * dArea
            ' Ungrazed pasture, irrigation and the four stocking-rate totals are likewise reset to
            ' 0, so the write-back stores 0 in UNGR_PAST, Irrig and the four srXxxX columns.
            scungpast(row) = 0
            srirrig(row) = 0
            srdairy(row) = 0
            srsheep(row) = 0
            srbeef(row) = 0
            srdeer(row) = 0

            pFeature = pFeatureCursor.NextFeature()

        End While

        pFeatureCursor = Nothing

        ' The bar runs from 0 to 100 and is set directly from the row percentage in the update
        ' loop.
        With m_application.StatusBar.ProgressBar
            .Message = "Updating database..."
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 10
            .Position = 0
        End With

        m_application.StatusBar.ProgressBar.Show()

        Dim sbdairy, sbinten, sbhil, sbhig, sbdee, sbanim, sbmaize, sbonion, sbpotat, sbkiwi, sbappl, sbvit As String
        Dim sbplantfor, sbnatfor, sbscrub, sburban, sbother, sbtussoc, sbungpast, srdairyx, srsheepx, sbirr1 As String

        ' Output column names, several of which differ from the overlay fields they come from.
        ' INTENSIV, HILL, HIGH, PAST_OTH_A, LC_EXOTIC, LC_NATIVE, LC_SCRUB, LC_URBAN, LC_WATER and
        ' TUSS_DAIRY are written to SBINTEN, SBHILL, SBHIGH, OTHER_ANIM, PLANT_FOR, NAT_FOR,
        ' SCRUB, URBAN, OTHER and TUSSOCK.
        sbdairy = "DAIRY"
        sbinten = "SBINTEN"
        sbhil = "SBHILL"

        sbhig = "SBHIGH"
        sbdee = "DEER"
        sbanim = "OTHER_ANIM"

        sbmaize = "MAIZE"
        sbonion = "ONIONS"
        sbpotat = "POTATOES"

        sbkiwi = "KIWIFRUIT"
        sbappl = "APPLES"


        sbvit = "GRAPES"

        sbplantfor = "PLANT_FOR"
        sbnatfor = "NAT_FOR"

        sbscrub = "SCRUB"

        sburban = "URBAN"
        sbother = "OTHER"

        sbtussoc = "TUSSOCK"
        sbungpast = "UNGR_PAST"


        sbirr1 = "Irrig"

        ' Target columns for the stocking-rate totals; they receive the zeros set in the
        ' aggregation loop.
        srdairyx = "srDairyX" '//////////// sb x variables added
        srsheepx = "srSheepX"
        Dim srbeefx As String = "srBeefX"
        Dim srdeerx As String = "srDeerX"

        ' The scenario table is looked up in the workspace of the layer named by g_catlayer, which
        ' can differ from the "catchment" layer used for the overlay.
        Dim scen_table As String = g_currMod
        cat = g_catlayer
        For i = 0 To pmap.LayerCount - 1
            If (pmap.Layer(i).Name = cat) Then
                player = pmap.Layer(i)
                Exit For
            End If
        Next i
        pqtrDataSet = player ' dataset. first, the feature layer
        pWorkspace = pqtrDataSet.Workspace 'the workspace associated with the layer
        lpath = pWorkspace.PathName 'the path of the workspace
        pFiletrWS = New FileGDBWorkspaceFactoryClass 'define a workspace factory
        wshdd_base = pFiletrWS.OpenFromFile(lpath, 0)
        pFtrWS = wshdd_base
        ' If OpenTable raises for a missing table, control goes to ErrorCondition; the check below
        ' only covers a Nothing return.
        Dim scentable_base As ITable = pFtrWS.OpenTable(scen_table)

        If (scentable_base Is Nothing) Then
            MsgBox("Default does not exist..create one")
            Exit Sub
        End If

        Dim pqueryfilter As IQueryFilter = New QueryFilterClass()
        ' Matches every row with a non-negative object id. The count is only used to turn the
        ' running row number into a percentage.
        pqueryfilter.WhereClause = "OID >= 0"
        Dim tableRows As Integer = scentable_base.RowCount(pqueryfilter)
        ' Non-recycling update cursor: each fetched row is edited in place, written back with
        ' UpdateRow, and committed by Flush after the loop.
        Dim pSaveTopoCursor As ICursor = scentable_base.Update(pqueryfilter, False)

        Dim fidindex, DaIndex, SBinteIndex, SBHillIndex, SBHighindex, SBDeerIndex, SBAnimalIndex, SBPlantForIndex, SBnatforest As Integer
        Dim SBMaizeIndex, SBionionsIndex, SBPotatoIndex, SBKiwifIndex, SBaplesIndex, SBVitiIndex, SBDeerXIndex As Integer
        Dim SBScrubIndex, SBTussockIndex, SBUrbanIndex, SBothIndex, SBUngPastIndex, SBIrrIndex As Integer
        Dim SBDairyXIndex, SBBeefXIndex, SBSheepXIndex As Integer
        Dim porlvar As Short

        ' Field positions are looked up once. FindField returns -1 for a missing column, and
        ' writing Value(-1) on the first matched row raises, so every listed column must exist in
        ' the scenario table.
        fidindex = Int(pSaveTopoCursor.Fields.FindField("NZREACH"))

        DaIndex = pSaveTopoCursor.Fields.FindField(sbdairy)
        SBinteIndex = pSaveTopoCursor.Fields.FindField(sbinten)
        SBHillIndex = pSaveTopoCursor.Fields.FindField(sbhil)
        SBHighindex = pSaveTopoCursor.Fields.FindField(sbhig)
        SBDeerIndex = pSaveTopoCursor.Fields.FindField(sbdee)
        SBAnimalIndex = pSaveTopoCursor.Fields.FindField(sbanim)
        SBMaizeIndex = pSaveTopoCursor.Fields.FindField(sbmaize)
        SBionionsIndex = pSaveTopoCursor.Fields.FindField(sbonion)
        SBPotatoIndex = pSaveTopoCursor.Fields.FindField(sbpotat)
        SBKiwifIndex = pSaveTopoCursor.Fields.FindField(sbkiwi)
        SBaplesIndex = pSaveTopoCursor.Fields.FindField(sbappl)
        SBVitiIndex = pSaveTopoCursor.Fields.FindField(sbvit)
        SBPlantForIndex = pSaveTopoCursor.Fields.FindField(sbplantfor)
        SBnatforest = pSaveTopoCursor.Fields.FindField(sbnatfor)
        SBScrubIndex = pSaveTopoCursor.Fields.FindField(sbscrub)
        SBUrbanIndex = pSaveTopoCursor.Fields.FindField(sburban)
        SBothIndex = pSaveTopoCursor.Fields.FindField(sbother)
        SBTussockIndex = pSaveTopoCursor.Fields.FindField(sbtussoc)
        SBUngPastIndex = pSaveTopoCursor.Fields.FindField(sbungpast)

        SBIrrIndex = pSaveTopoCursor.Fields.FindField(sbirr1)
        SBDairyXIndex = pSaveTopoCursor.Fields.FindField(srdairyx)
        SBSheepXIndex = pSaveTopoCursor.Fields.FindField(srsheepx)
        SBBeefXIndex = pSaveTopoCursor.Fields.FindField(srbeefx)
        SBDeerXIndex = pSaveTopoCursor.Fields.FindField(srdeerx)

        Dim i16 As Integer = 0
        Dim ScenFeature As IRow = pSaveTopoCursor.NextRow()

        While Not (ScenFeature Is Nothing)
            i16 = i16 + 1
            ' Example: with 250 rows, row 25 gives 10 and moves the bar, while row 26 gives
            ' Int(10.4) = 10 and sets the same position again. Only multiples of 5 are pushed to
            ' the bar.
            porlvar = Int((i16 / tableRows) * 100)

            If porlvar Mod 5 = 0 Then
                m_application.StatusBar.ProgressBar.Position = porlvar
            End If

            FIDx = CInt(ScenFeature.Value(fidindex))

            ' A reach that is not in the overlay gives -1, and reach 0 gives 0. Neither case is
            ' written, so those rows keep their old values, although UpdateRow still runs for
            ' them.
            row = Array.IndexOf(fid, FIDx)

            If row > 0 Then
                ScenFeature.Value(DaIndex) = sdairy(row)
                ScenFeature.Value(SBinteIndex) = sbintent(row)
                ScenFeature.Value(SBHillIndex) = sbhill(row)
                ScenFeature.Value(SBHighindex) = sbhigh(row)
                ScenFeature.Value(SBDeerIndex) = sbdeer(row)
                ScenFeature.Value(SBAnimalIndex) = sbanimal(row)

                ScenFeature.Value(SBMaizeIndex) = scmaize(row)
                ScenFeature.Value(SBionionsIndex) = sconion(row)
                ScenFeature.Value(SBPotatoIndex) = scpotato(row)
                ScenFeature.Value(SBKiwifIndex) = sckiwi(row)
                ScenFeature.Value(SBaplesIndex) = scapple(row)
                ScenFeature.Value(SBVitiIndex) = scgrape(row)

                ScenFeature.Value(SBPlantForIndex) = scplantfor(row)
                ScenFeature.Value(SBnatforest) = scnatfor(row)
                ScenFeature.Value(SBScrubIndex) = scscrub(row)
                ScenFeature.Value(SBUrbanIndex) = scurban(row)
                ScenFeature.Value(SBothIndex) = scother(row)
                ScenFeature.Value(SBTussockIndex) = sctussock(row)
                ScenFeature.Value(SBUngPastIndex) = scungpast(row)

                ScenFeature.Value(SBIrrIndex) = srirrig(row)


                ScenFeature.Value(SBDairyXIndex) = srdairy(row)
                ScenFeature.Value(SBSheepXIndex) = srsheep(row)
                ScenFeature.Value(SBBeefXIndex) = srbeef(row)

                ScenFeature.Value(SBDeerXIndex) = srdeer(row)

            End If
            ' Called for every row, matched or not.
            pSaveTopoCursor.UpdateRow(ScenFeature)
            ScenFeature = pSaveTopoCursor.NextRow()
        End While

        ' Commits the updates still held in the cursor's buffer.
        pSaveTopoCursor.Flush()

        System.GC.Collect()
        g_scCreate = False
        m_application.StatusBar.ProgressBar.Hide()
        m_application.StatusBar.Message(0) = "Overlay complete"
        MsgBox("Overlay Complete!")


        Exit Sub
' Shared failure exit. It reports the error, closes file number 1 and clears the status bar.
ErrorCondition:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, vbOKOnly, "Overlay")
        FileClose(1)
        m_application.StatusBar.Message(0) = ""
        m_application.StatusBar.ProgressBar.Hide()
        System.GC.Collect()
    End Sub
    ''' <summary>
    ''' Copies every feature of the map layer "lcmask" into a newly created shapefile lcmask1 in the
    ''' current directory, simplifying each shape on the way and copying the source indexes
    ''' afterwards. It does nothing when g_my_landuse is set. Every failure sets g_abort, which
    ''' Overlay checks before going on.
    ''' </summary>
    Private Sub Xport_file()
        Dim lAfter As Integer
        On Error GoTo ErrorCondition
        m_application = My.ArcMap.Application

        If g_my_landuse Then
            Exit Sub
        End If
        Dim Feature As IFeature
        Dim targetFClass As IFeatureClass
        Dim inFCursor As IFeatureCursor
        Dim outFBuffer As IFeatureBuffer
        Dim outFCursor As IFeatureCursor
        Dim lFeat As Integer
        Dim topo As ITopologicalOperator2


        ' If GetFeatureLayer gives back Nothing, reading FeatureClass raises and control jumps to
        ' ErrorCondition. The message below therefore only fires for a layer whose feature class
        ' is Nothing.
        Dim sourceFClass As IFeatureClass = ModUtils.GetFeatureLayer("lcmask").FeatureClass

        If sourceFClass Is Nothing Then
            MsgBox("Error shape file not found.  Exiting.")
            g_abort = True
            Exit Sub
        End If

        Dim count As Integer = sourceFClass.FeatureCount(Nothing)

        ' g_my_landuse is already known to be False here, so only the empty-source test decides.
        If Not (g_my_landuse) And count = 0 Then
            MsgBox("Scenario file is empty. Use tools to make a new one")
            g_abort = True
            Exit Sub
        End If

        ' CreateNewShapefile returns Nothing and sets g_abort itself on failure.
        targetFClass = CreateNewShapefile(sourceFClass)

        If targetFClass Is Nothing Then
            MsgBox("Error creating new Scenario Shapefile, check folder permissions.")
            g_abort = True
            Exit Sub
        End If

        ' Buffered insert cursor: features are held until the Flush below. One feature buffer is
        ' reused for every insert, and InsertFeature overwrites its values each time.
        outFCursor = targetFClass.Insert(True)
        outFBuffer = targetFClass.CreateFeatureBuffer

        inFCursor = sourceFClass.Search(Nothing, False)
        Feature = inFCursor.NextFeature

        While Not (Feature Is Nothing)
            lFeat = lFeat + 1
            ' A feature without geometry gets an empty shape of the target type, set only on the
            ' in-memory feature, so the topological calls below have an object to work on. For a
            ' shape type that CreateNewGeometry does not cover it returns Nothing, and the next
            ' step raises.
            If (Feature.Shape Is Nothing) Then
                Feature.Shape = CreateNewGeometry(targetFClass)
            End If

            topo = Feature.Shape
            ' Marking the shape as not known to be simple makes Simplify actually run instead of
            ' trusting the flag. Simplify can leave an empty shape, which is still inserted and is
            ' counted below.
            topo.IsKnownSimple = False
            topo.Simplify()

            InsertFeature(outFCursor, outFBuffer, Feature, CType(topo, IGeometry))

            If (CType(topo, IGeometry).IsEmpty) Then
                lAfter = lAfter + 1
            End If

            Feature = inFCursor.NextFeature
        End While


        outFCursor.Flush()
        outFBuffer = Nothing
        ReleaseCursor(outFCursor)
        outFCursor = Nothing

        ' Runs after loading. CreateIndexes has no handler of its own, so an error raised inside
        ' it lands in this routine's ErrorCondition.
        CreateIndexes(sourceFClass, targetFClass)

        m_application.StatusBar.Message(0) = "Scenario saved"
        System.GC.Collect()
        Exit Sub

ErrorCondition:
        ' Reports how many features were read before the failure and marks the run as aborted.
        MsgBox("Unexpected Error in Xport_file" & vbLf & vbLf & lFeat & " Features processed." & vbLf)
        g_abort = True
        Exit Sub
    End Sub
    ''' <summary>
    ''' Builds an empty shapefile with the same fields and shape field as the input, after deleting
    ''' any earlier one of the same name. g_Iscene is forced to 1, so the name is always "lcmask1":
    ''' Str(1) gives " 1" and LTrim removes the space. Success leaves through Return; any error
    ''' returns Nothing and sets g_abort.
    ''' </summary>
    Private Function CreateNewShapefile(ByRef pInFeatureClass As IFeatureClass) As IFeatureClass
        On Error GoTo ErrorCondition
        m_application = My.ArcMap.Application
        Dim pOutWorkspace As String
        Dim pOutFeatureClassName As String
        Dim pOutFeatureClass As IFeatureClass
        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pFields As IFields
        Dim pClone As IClone

        'remove existing file

        pOutWorkspace = CurDir() & "\"
        g_Iscene = 1
        pOutFeatureClassName = ("lcmask") & LTrim(Str(g_Iscene))

        pOutFeatureClass = ModUtils.OpenShapeFile(pOutWorkspace, pOutFeatureClassName)

        If Not (pOutFeatureClass Is Nothing) Then
            CType(pOutFeatureClass, IDataset).Delete()
        End If

        pWorkspaceFactory = New ShapefileWorkspaceFactoryClass
        ' The current directory is opened as a shapefile workspace, so the new class is written as
        ' lcmask1.shp beside the other scenario files.
        pFeatureWorkspace = pWorkspaceFactory.OpenFromFile(pOutWorkspace, 0)


        ' Fields are cloned so the new class gets its own copies of the field definitions in the
        ' same order, which InsertFeature relies on.
        pClone = pInFeatureClass.Fields
        pFields = pClone.Clone

        Return pFeatureWorkspace.CreateFeatureClass(pOutFeatureClassName, pFields, Nothing, Nothing, esriFeatureType.esriFTSimple, pInFeatureClass.ShapeFieldName, "")

ErrorCondition:
        CreateNewShapefile = Nothing
        g_abort = True
    End Function
    ''' <summary>
    ''' Copies attribute values by position from the source feature into the shared buffer, skipping
    ''' geometry, object-id and non-editable fields, then inserts the buffer with the supplied
    ''' geometry. Copying by position is correct only while the target fields keep the source order,
    ''' as CreateNewShapefile sets them up.
    ''' </summary>
    Private Sub InsertFeature(ByRef pInsertFeatureCursor As IFeatureCursor, ByRef pInsertFeatureBuffer As IFeatureBuffer, ByRef pOrigFeature As IFeature, ByRef pGeometry As IGeometry)
        Dim pInFields As IFields
        Dim pInField As IField
        Dim i As Short

        pInFields = pOrigFeature.Fields
        For i = 0 To pInFields.FieldCount - 1
            pInField = pInFields.Field(i)
            If Not pInField.Type = esriFieldType.esriFieldTypeGeometry And Not pInField.Type = esriFieldType.esriFieldTypeOID And pInField.Editable Then
                pInsertFeatureBuffer.Value(i) = pOrigFeature.Value(i)
            End If
        Next

        pInsertFeatureBuffer.Shape = pGeometry
        pInsertFeatureCursor.InsertFeature(pInsertFeatureBuffer)
    End Sub
    ''' <summary>
    ''' Clones the source index collection and adds each index to the target class. There is no
    ''' error handler, so failures surface in the caller's handler.
    ''' </summary>
    Private Sub CreateIndexes(ByRef pInFeatureClass As IFeatureClass, ByRef pOutFeatureClass As IFeatureClass)
        Dim pIndex As IIndex
        Dim pIndexes As IIndexes
        Dim pIndexesClone As IClone
        Dim pFields As IFields
        Dim j As Short

        pIndexesClone = pInFeatureClass.Indexes
        pIndexes = pIndexesClone.Clone
        For j = 0 To pIndexes.IndexCount - 1
            pIndex = pIndexes.Index(j)
            pFields = pIndex.Fields
            pOutFeatureClass.AddIndex(pIndex)
        Next

    End Sub
    ''' <summary>
    ''' Returns an empty geometry matching the class's shape type for points, multipoints, polylines
    ''' and polygons. Any other shape type yields Nothing.
    ''' </summary>
    Private Function CreateNewGeometry(ByRef pFeatureClass As IFeatureClass) As ESRI.ArcGIS.Geometry.IGeometry
        Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry

        pGeometry = Nothing

        Select Case pFeatureClass.ShapeType
            Case esriGeometryType.esriGeometryPoint
                pGeometry = New ESRI.ArcGIS.Geometry.Point
            Case esriGeometryType.esriGeometryMultipoint
                pGeometry = New ESRI.ArcGIS.Geometry.Multipoint
            Case esriGeometryType.esriGeometryPolyline
                pGeometry = New ESRI.ArcGIS.Geometry.Polyline
            Case esriGeometryType.esriGeometryPolygon
                pGeometry = New ESRI.ArcGIS.Geometry.Polygon
        End Select

        Return pGeometry
    End Function
    'write raster output in chunks of 2000 rows
    Private Sub GridToAscii(ByRef sDirectory As String, ByRef sbaseName As String, ByRef dXmin As Double, ByRef dYmin As Double, ByRef dXmax As Double, ByRef dYmax As Double, ByRef rLength As Short)
        On Error GoTo ErrorCondition
        m_application = My.ArcMap.Application
        With m_application.StatusBar.ProgressBar
            .Message = "Processing raster..."
            .MaxRange = 100
            .MinRange = 0
            .Position = 0
        End With

        Dim pRaster As IRaster = Nothing
        Dim pRasterDataset As IRasterDataset
        Dim pPoint As IPnt
        Dim pRasterInfo As IRasterProps
        Dim pRawPixels As IRawPixels
        Dim pDataBlock As IPixelBlock3

        Dim iFileHandle As Integer
        Dim sFileName As String

        Dim iX As Integer
        Dim iIntX As Integer
        Dim iY As Integer
        Dim iTempStore(12600) As Integer

        Dim DatumLevel As IPnt

        Dim msg As String

        'remove existing file

        iFileHandle = 1

        ' File number 1 is closed first in case an earlier run left it open. Dir returns the bare
        ' file name when the file exists, so a match deletes the old output before it is reopened.
        ' For sbaseName "lcraster" the file is lcrasterX.dta.
        FileClose(iFileHandle)
        sFileName = sDirectory + sbaseName + "X.dta"

        If Dir(sFileName, vbNormal) = (sbaseName & "X.dta") Then
            Kill(sFileName)
            iFileHandle = FreeFile()
        End If

        ' Binary mode with no record position, so each FilePut of an Integer appends 4 bytes at
        ' the current position.
        FileOpen(iFileHandle, sFileName, OpenMode.Binary)

        iY = 0

        Dim pworkspacefactory As IWorkspaceFactory
        Dim pFeatureWorkspace As IRasterWorkspace

        pworkspacefactory = New RasterWorkspaceFactoryClass
        pFeatureWorkspace = pworkspacefactory.OpenFromFile(sDirectory, 0)
        pRasterDataset = pFeatureWorkspace.OpenRasterDataset(sbaseName)

        ' Pixel offset of a block's top-left cell; (0, 0) is the raster's first row and column.
        DatumLevel = New DblPnt
        DatumLevel.SetCoords(0, 0)
        pRaster = pRasterDataset.CreateDefaultRaster
        pRasterInfo = CType(pRaster, IRasterProps)
        ' Only band 0 is read, and the size and NoData properties are taken from that band.
        Dim pRasterBand As IRasterBand = CType(pRaster, IRasterBandCollection).Item(0)
        pRasterInfo = CType(pRasterBand, IRasterProps)
        pRawPixels = CType(pRasterBand, IRawPixels)

        Dim rastercheck = pRasterInfo.Height
        Dim ncount As Integer = 0

        Dim iRows As Integer = pRasterInfo.Height

        Dim iChunkSize As Integer = 2000
        Dim iRowsLeft As Integer

        ' Tall rasters are read in strips, so no single pixel block has to span the whole grid.
        If pRasterInfo.Height > 5000 Then


            iRowsLeft = 0
            While iY < iRows
                pPoint = New DblPnt
                ' The strip is the full raster width wide and the current chunk size high, read
                ' starting at row iRowsLeft.
                pPoint.SetCoords(pRasterInfo.Width, iChunkSize)
                pDataBlock = CType(pRawPixels.CreatePixelBlock(pPoint), IPixelBlock3)
                DatumLevel.SetCoords(0, iRowsLeft)
                pRawPixels.Read(DatumLevel, pDataBlock)

                ' Writes row iX of the strip cell by cell. iTempStore has 12601 slots, so a raster
                ' wider than 12601 columns indexes past its end and raises. Any value below -9999
                ' is written as -9999.
                For iX = 0 To iChunkSize - 1
                    For iIntX = 0 To pPoint.X - 1
                        iTempStore(iIntX) = CInt(pDataBlock.GetVal(0, iIntX, iX))
                        If iTempStore(iIntX) < -9999 Then
                            iTempStore(iIntX) = -9999

                        End If
                        FilePut(iFileHandle, iTempStore(iIntX))
                    Next
                    iY = iY + 1

                    ' Every 100 rows the bar is set to the whole percentage done; for example, row
                    ' 3000 of 6000 gives 50.
                    If iY Mod 100 = 0 Then
                        Dim rorlvar As Short
                        rorlvar = Int((iY / iRows) * 100)

                        With m_application.StatusBar.ProgressBar
                            .StepValue = rorlvar
                            .Show()
                        End With

                        m_application.StatusBar.ProgressBar.Position = rorlvar
                    End If


                Next
                ' Advances to the next strip. Example with 5500 rows: strips of 2000 at rows 0 and
                ' 2000, then ncount = 1500 gives a last strip of 1500 at row 4000. After that, iY
                ' = 5500 ends the loop.
                iRowsLeft = iRowsLeft + iChunkSize
                ncount = iRows - iRowsLeft

                If ncount >= 2000 Then
                    iChunkSize = 2000
                Else
                    iChunkSize = ncount
                End If

                pPoint = Nothing
                pDataBlock = Nothing

            End While
        Else
            pPoint = New DblPnt
            pPoint.SetCoords(pRasterInfo.Width, pRasterInfo.Height)
            pDataBlock = CType(pRawPixels.CreatePixelBlock(pPoint), IPixelBlock3)
            pRawPixels.Read(DatumLevel, pDataBlock)
            ' Same row-major write for a raster read in one block; here the bar moves every 20
            ' rows.
            For iX = 0 To pPoint.Y - 1
                For iIntX = 0 To pPoint.X - 1
                    iTempStore(iIntX) = CInt(pDataBlock.GetVal(0, iIntX, iX))

                    If iTempStore(iIntX) < -9999 Then
                        iTempStore(iIntX) = -9999
                    End If
                    FilePut(iFileHandle, iTempStore(iIntX))

                Next

                iY = iY + 1
                If iY Mod 20 = 0 Then
                    Dim rorlvar As Short
                    ' Assigning the Double to a Short rounds to the nearest even whole number,
                    ' unlike the Int used in the strip branch. For example, 13 of 200 rows gives
                    ' 6.5, which is stored as 6.
                    rorlvar = (iY / iRows) * 100

                    With m_application.StatusBar.ProgressBar
                        .StepValue = rorlvar
                        .Show()
                    End With

                    m_application.StatusBar.ProgressBar.Position = rorlvar
                End If

            Next
        End If

        ' Closes the binary file before the same file number is reused for sover.txt.
        FileClose(iFileHandle)

        m_application.StatusBar.ProgressBar.Hide()

        m_application.StatusBar.Message(0) = "Raster Processing done, Update next.."

        Dim pbarvar As Short
        Dim sfile, scenmod(23) As String

        sfile = sDirectory + "sover.txt"

        ' Reads the first 16 items of sover.txt into scenmod(0) to scenmod(15). Input splits on
        ' commas as well as line ends, so these are fields rather than strictly lines.
        FileOpen(iFileHandle, sfile, OpenMode.Input)

        ' read data file into array
        Dim pbar As Short
        pbar = 15
        For pbarvar = 0 To pbar
            Input(iFileHandle, scenmod(pbarvar))
        Next pbarvar
        FileClose(iFileHandle)
        ' Rewrites sover.txt. Item 0 becomes the new data file name and items 1 to 15 are written
        ' back unchanged, so the positions convert_raster reads stay the same. Anything after them
        ' is replaced by the values below.
        FileOpen(iFileHandle, sfile, OpenMode.Output)
        msg = sbaseName + "X.dta"

        PrintLine(iFileHandle, msg)

        For pbarvar = 1 To pbar
            PrintLine(iFileHandle, Left(scenmod(pbarvar), Len(scenmod(pbarvar))))
        Next pbarvar

        ' 1 when g_fast is set and 2 otherwise; written as one of the appended lines.
        Dim iReturnval As Short
        If g_fast Then
            iReturnval = 1
        Else
            iReturnval = 2  'set as integer return value
        End If
        ' Appended after the 16 kept items, in this order: rLength, width, height, NoData value,
        ' the 1 or 2 flag, dXmin and dYmax. Left(s, Len(s)) returns s unchanged.
        PrintLine(iFileHandle, Left(CStr(rLength), Len(CStr(rLength))))
        PrintLine(iFileHandle, Left(CStr(pRasterInfo.Width), Len(CStr(pRasterInfo.Width))))
        PrintLine(iFileHandle, Left(CStr(pRasterInfo.Height), Len(CStr(pRasterInfo.Height))))
        ' An empty NoData string falls back to a line starting with 0.
        If Len(CStr(pRasterInfo.NoDataValue)) = 0 Then
            PrintLine(iFileHandle, "0", 1)
        Else

            PrintLine(iFileHandle, Left(CStr(pRasterInfo.NoDataValue), Len(CStr(pRasterInfo.NoDataValue))))

        End If
        PrintLine(iFileHandle, Left(CStr(iReturnval), Len(CStr(iReturnval))))
        PrintLine(iFileHandle, Left(CStr(dXmin), Len(CStr(dXmin))))
        PrintLine(iFileHandle, Left(CStr(dYmax), Len(CStr(dYmax))))
        FileClose(iFileHandle)
        System.GC.Collect()
        Exit Sub
ErrorCondition:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, vbOKOnly, "Grid_to_Ascii")
        g_abort = True
        Exit Sub
    End Sub
#End Region
#Region "convert_raster"
    ''' <summary>
    ''' Writes luseattr.txt with one comma-separated line of land-use percentages per scenario
    ''' feature. It then rasterises the scenario polygons on grid_code into the GRID "lcraster" in
    ''' the current directory and hands that grid to GridToAscii. Cell size is 100 when g_fast is
    ''' set and 30 otherwise, and the extent is clipped to the grid described in sover.txt. Failures
    ''' set g_abort.
    ''' </summary>
    Private Sub convert_raster()
        ' These lines read m_application and run before On Error is set, so m_application must
        ' already be assigned, and an error here goes to the caller.
        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDoc.FocusMap
        Dim pActiveView As IActiveView = pMap


        On Error GoTo ErrorCondition
        m_application = My.ArcMap.Application

        Dim pFeatureLayer As IFeatureLayer
        Dim LUSEattFile As String
        Dim pFeatureClass2 As IFeatureClass
        Dim inFCursor As ICursor = Nothing
        Dim pSelectionSet As IFeatureSelection
        Dim scen_name, scen_name_wshd As String
        Dim xCount As Short


        m_application.StatusBar.ProgressBar.Hide()

        m_application.StatusBar.Message(0) = "Rasterising..."

        Dim targetDirectory As String = CurDir() & "\"
        g_Iscene = 1

        If (g_my_landuse) Then

            scen_name = g_userluse

        Else
            ' Same "lcmask1" name that CreateNewShapefile produces.
            scen_name = ("lcmask") & LTrim(Str(g_Iscene))

        End If

        pFeatureClass2 = ModUtils.OpenShapeFile(targetDirectory, scen_name)

        ' When a user's own shapefile is missing, this check does not stop the run; reading Extent
        ' from Nothing below raises and goes to ErrorCondition.
        If Not (g_my_landuse) And (pFeatureClass2 Is Nothing) Then
            MsgBox("Scenario file not found - create one")
            g_abort = True
            Exit Sub
        End If

        Dim pGeoDataset As IGeoDataset = pFeatureClass2
        Dim pScenExtent As IEnvelope = pGeoDataset.Extent
        Dim xMin, yMin, xMax, yMax As Double
        pScenExtent.QueryCoords(xMin, yMin, xMax, yMax)

        If (g_my_landuse = False) Then
            ' Adds the generated scenario as a map layer so GetFeatureLayer can find it below; it
            ' is removed again at the end.
            ModUtils.AddShapeFile(targetDirectory, scen_name)
        End If

        scen_name_wshd = ("lcraster")
        Dim pWorkspace As IRasterDataset = ModUtils.OpenRasterDataset(targetDirectory, scen_name_wshd)

        ' An old lcraster grid is deleted so ToRasterDataset can create one of the same name.
        If Not (pWorkspace Is Nothing) Then
            CType(pWorkspace, IDataset).Delete()
        End If

        pFeatureLayer = ModUtils.GetFeatureLayer(scen_name)
        pFeatureClass2 = pFeatureLayer.FeatureClass


        If (Not (pFeatureLayer Is Nothing)) Then
            pSelectionSet = pFeatureLayer

            ' With a selection on the layer, only the selected features are written to
            ' luseattr.txt. The rasterisation further down still uses the whole feature class.
            If (pSelectionSet.SelectionSet.Count <= 0) Then
                inFCursor = pFeatureLayer.Search(Nothing, False)
            Else
                pSelectionSet.SelectionSet.Search(Nothing, False, inFCursor)
            End If
        End If

        Dim pFields As IFields
        pFields = inFCursor.Fields
        Dim pFeature As IRow
        pFeature = inFCursor.NextRow


        Dim grid_code As Integer
        Dim dairy_xc, scents_x, sbill_x, sbihigh_x, deer_x, beef_x As Double
        Dim grapA, grass_seedA, datum_long, datum_lat As Double
        Dim plant_forA, less_devoD, nat_forA, scrubD, pbs_arA As Double
        Dim sbtussoc_x, Sbung_pastx As Double
        Dim kiwi_x, potatoes_x, appl_x, maize_x, ionions_x As Double
        Dim irrix, DSdairy, dssheepx, dsbeefx, dsdeerx As Double
        Dim F1 As Integer
        Dim CATCHMENT As String = Nothing

        LUSEattFile = targetDirectory & "luseattr.txt"


        ' FreeFile picks an unused file number, which the error exit closes if it has been set.
        F1 = FreeFile()
        FileOpen(F1, LUSEattFile, OpenMode.Output)


        While Not (pFeature Is Nothing)

            'process raster input
            If (pFeature.Fields.FindField("FID") = -1) Then
                MsgBox("FID does not exist for this layer - create one")
                FileClose(F1)
                g_abort = True
                Exit Sub
            End If

            grid_code = CInt(pFeature.Value(pFeature.Fields.FindField("grid_code")))

            If Not (g_my_landuse) Then
                ' For generated scenarios the Landuse attribute is upper-cased and used as a
                ' fallback. When a land-use column is missing, the class Landuse names gets 100
                ' and every other missing column gets 0. Example: with no DAIRY field and Landuse
                ' "dairy", dairy_xc = 100.
                CATCHMENT = CStr((pFeature.Value(pFeature.Fields.FindField("Landuse"))))
                CATCHMENT = UCase(CATCHMENT)
            End If

            If Not (pFeature.Fields.FindField("DAIRY") = -1) Then
                dairy_xc = CDbl(pFeature.Value(pFeature.Fields.FindField("DAIRY")))
            Else
                dairy_xc = 0
                If (CATCHMENT = "DAIRY") Then
                    dairy_xc = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("SBINTEN") = -1) Then
                scents_x = CDbl(pFeature.Value(pFeature.Fields.FindField("SBINTEN")))
            Else
                scents_x = 0
                If (CATCHMENT = "SBINTEN") Then
                    scents_x = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("SBHILL") = -1) Then
                sbill_x = CDbl(pFeature.Value(pFeature.Fields.FindField("SBHILL")))
            Else
                sbill_x = 0
                If (CATCHMENT = "SBHILL") Then
                    sbill_x = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("SBHIGH") = -1) Then
                sbihigh_x = CDbl(pFeature.Value(pFeature.Fields.FindField("SBHIGH")))
            Else
                sbihigh_x = 0
                If (CATCHMENT = "SBHIGH") Then
                    sbihigh_x = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("DEER") = -1) Then
                deer_x = CDbl(pFeature.Value(pFeature.Fields.FindField("DEER")))
            Else
                deer_x = 0
                If (CATCHMENT = "DEER") Then
                    deer_x = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("OTHER_ANIM") = -1) Then
                beef_x = CDbl(pFeature.Value(pFeature.Fields.FindField("OTHER_ANIM")))
            Else
                beef_x = 0
                If (CATCHMENT = "OTHER_ANIM") Then
                    beef_x = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("MAIZE") = -1) Then
                maize_x = CDbl(pFeature.Value(pFeature.Fields.FindField("MAIZE")))
            Else
                maize_x = 0
                If (CATCHMENT = "MAIZE") Then
                    maize_x = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("ONIONS") = -1) Then
                ionions_x = CDbl(pFeature.Value(pFeature.Fields.FindField("ONIONS")))
            Else
                ionions_x = 0
                If (CATCHMENT = "ONIONS") Then
                    ionions_x = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("POTATOES") = -1) Then
                potatoes_x = CDbl(pFeature.Value(pFeature.Fields.FindField("POTATOES")))
            Else
                potatoes_x = 0
                If (CATCHMENT = "POTATOES") Then
                    potatoes_x = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("KIWIFRUIT") = -1) Then
                kiwi_x = CDbl(pFeature.Value(pFeature.Fields.FindField("KIWIFRUIT")))
            Else
                kiwi_x = 0
                If (CATCHMENT = "KIWIFRUIT") Then
                    kiwi_x = 100.0
                End If

            End If


            If Not (pFeature.Fields.FindField("APPLES") = -1) Then
                appl_x = CDbl(pFeature.Value(pFeature.Fields.FindField("APPLES")))
            Else
                appl_x = 0
                If (CATCHMENT = "APPLES") Then
                    appl_x = 100.0
                End If

            End If


            If Not (pFeature.Fields.FindField("GRAPES") = -1) Then
                grapA = CDbl(pFeature.Value(pFeature.Fields.FindField("GRAPES")))
            Else
                grapA = 0
                If (CATCHMENT = "GRAPES") Then
                    grapA = 100.0
                End If

            End If


            If Not (pFeature.Fields.FindField("PLANT_FOR") = -1) Then
                plant_forA = CDbl(pFeature.Value(pFeature.Fields.FindField("PLANT_FOR")))
            Else
                plant_forA = 0
                If (CATCHMENT = "PLANT_FOR") Then
                    plant_forA = 100.0
                End If

            End If


            If Not (pFeature.Fields.FindField("NAT_FOR") = -1) Then
                nat_forA = CDbl(pFeature.Value(pFeature.Fields.FindField("NAT_FOR")))
            Else
                nat_forA = 0
                If (CATCHMENT = "NAT_FOR") Then
                    nat_forA = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("SCRUB") = -1) Then
                scrubD = CDbl(pFeature.Value(pFeature.Fields.FindField("SCRUB")))
            Else
                scrubD = 0
                If (CATCHMENT = "SCRUB") Then
                    scrubD = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("URBAN") = -1) Then
                less_devoD = CDbl(pFeature.Value(pFeature.Fields.FindField("URBAN")))
            Else
                less_devoD = 0
                If (CATCHMENT = "URBAN") Then
                    less_devoD = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("OTHER") = -1) Then
                pbs_arA = CDbl(pFeature.Value(pFeature.Fields.FindField("OTHER")))
            Else
                pbs_arA = 0
                If (CATCHMENT = "OTHER") Then
                    pbs_arA = 100.0
                End If

            End If


            If Not (pFeature.Fields.FindField("TUSSOCK") = -1) Then
                sbtussoc_x = CDbl(pFeature.Value(pFeature.Fields.FindField("TUSSOCK")))
            Else
                sbtussoc_x = 0
                If (CATCHMENT = "TUSSOCK") Then
                    sbtussoc_x = 100.0
                End If

            End If

            If Not (pFeature.Fields.FindField("UNGR_PAST") = -1) Then
                Sbung_pastx = CDbl(pFeature.Value(pFeature.Fields.FindField("UNGR_PAST")))
            Else
                Sbung_pastx = 0
                If (CATCHMENT = "UNGR_PAST") Then
                    Sbung_pastx = 100.0
                End If

            End If


            ' Irrigation and the four stocking-rate values are 0 whenever their column is missing,
            ' whatever Landuse says.
            If Not (pFeature.Fields.FindField("IRRIG") = -1) Then
                irrix = CDbl(pFeature.Value(pFeature.Fields.FindField("IRRIG")))
            Else
                irrix = 0
                If (CATCHMENT = "IRRIG") Then
                    irrix = 0
                End If

            End If

            If Not (pFeature.Fields.FindField("DAIRY_SR") = -1) Then
                DSdairy = CDbl(pFeature.Value(pFeature.Fields.FindField("DAIRY_SR")))
            Else
                DSdairy = 0
                If (CATCHMENT = "DAIRY_SR") Then
                    DSdairy = 0.0
                End If

            End If


            If Not (pFeature.Fields.FindField("SHEEP_SR") = -1) Then
                dssheepx = CDbl(pFeature.Value(pFeature.Fields.FindField("SHEEP_SR")))
            Else
                dssheepx = 0
                If (CATCHMENT = "SHEEP_SR") Then
                    dssheepx = 0.0
                End If

            End If

            If Not (pFeature.Fields.FindField("BEEF_SR") = -1) Then
                dsbeefx = CDbl(pFeature.Value(pFeature.Fields.FindField("BEEF_SR")))
            Else
                dsbeefx = 0
                If (CATCHMENT = "BEEF_SR") Then
                    dsbeefx = 0.0
                End If

            End If

            If Not (pFeature.Fields.FindField("DEER_SR") = -1) Then
                dsdeerx = CDbl(pFeature.Value(pFeature.Fields.FindField("DEER_SR")))
            Else
                dsdeerx = 0
                If (CATCHMENT = "DEER_SR") Then
                    dsdeerx = 0.0
                End If

            End If

            ' WriteLine separates values with commas and ends the line, and this argument order is
            ' the column layout of luseattr.txt. grass_seedA, datum_long and datum_lat are not
            ' assigned in this routine, so those three positions hold 0.
            WriteLine(F1, grid_code, dairy_xc, scents_x, sbill_x, sbihigh_x, deer_x, beef_x, maize_x, ionions_x, potatoes_x, kiwi_x, appl_x, grass_seedA, datum_long, datum_lat, grapA, plant_forA, nat_forA, scrubD, less_devoD, pbs_arA, sbtussoc_x, Sbung_pastx, irrix, DSdairy, dssheepx, dsbeefx, dsdeerx)
            pFeature = inFCursor.NextRow
        End While

        FileClose(F1)

        pFeature = Nothing
        inFCursor = Nothing
        Dim pConversionOp As IConversionOp
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
        pConversionOp = New RasterConversionOpClass

        Dim pOutputWS As IWorkspace
        Dim pWorkspaceFactory As IWorkspaceFactory
        pWorkspaceFactory = New RasterWorkspaceFactoryClass
        pOutputWS = pWorkspaceFactory.OpenFromFile(targetDirectory, 0)

        pRasterAnalysisEnv = pConversionOp
        pRasterAnalysisEnv.OutWorkspace = pOutputWS

        ' Output cell size in map units, matching the 100 or 30 spacing used for the grid origin
        ' below.
        If (g_fast) Then
            pRasterAnalysisEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, 100)
        Else
            pRasterAnalysisEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, 30)

        End If

        Dim pextent As IEnvelope = New EnvelopeClass()
        pextent = pGeoDataset.Extent
        ' ExtentObject refers to the same envelope as pextent, so the clipped coordinates set
        ' further down are the ones passed to SetExtent.
        Dim ExtentObject As Object = pextent
        Dim extentMask As Object = Type.Missing
        Dim rastin As String = targetDirectory & "sover.txt"

        F1 = FreeFile()
        Dim scenmod(23) As String
        FileOpen(F1, rastin, OpenMode.Input)

        ' read data file into array


        Dim pbarvar As Integer
        For pbarvar = 0 To 15
            Input(F1, scenmod(pbarvar))
        Next pbarvar

        FileClose(F1)

        F1 = FreeFile()
        Dim xRastMin, yRastMin, xnCells, xRastMax, yRastMax, ynCells As Double

        ' Reference grid from sover.txt: items 8, 9, 12 and 13 describe the 100-unit grid, and
        ' items 10, 11, 14 and 15 the 30-unit grid. The y origin is the top edge, so the bottom is
        ' found by subtracting. Example: origin (1000, 5000) with 50 columns and 40 rows at 100
        ' gives x from 1000 to 6000 and y from 1000 to 5000.
        If g_fast Then
            xRastMin = CDbl(scenmod(8))
            yRastMin = CDbl(scenmod(9))
            xnCells = CDbl(scenmod(12))
            ' Column count passed to GridToAscii as rLength; CShort raises for values above 32767.
            xCount = CShort(scenmod(12))
            ynCells = CDbl(scenmod(13))
            xRastMax = xRastMin + 100 * xnCells
            yRastMax = yRastMin - 100 * ynCells

        Else
            xRastMin = CDbl(scenmod(10))
            yRastMin = CDbl(scenmod(11))
            xnCells = CDbl(scenmod(14))
            xCount = CShort(scenmod(14))
            ynCells = CDbl(scenmod(15))
            xRastMax = xRastMin + 30 * xnCells
            yRastMax = yRastMin - 30 * ynCells

        End If

        ' Clamps the scenario extent inside the reference grid, where yRastMax is the grid's
        ' bottom and yRastMin its top.
        If (xMin < xRastMin) Then
            xMin = xRastMin
        End If
        If (xMax > xRastMax) Then
            xMax = xRastMax
        End If
        If (yMin < yRastMax) Then
            yMin = yRastMax
        End If
        If (yMax > yRastMin) Then
            yMax = yRastMin
        End If
        pextent.XMin = xMin
        pextent.YMin = yMin
        pextent.XMax = xMax
        pextent.YMax = yMax

        pRasterAnalysisEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, ExtentObject, extentMask)
        Dim pFC As IFeatureClassDescriptor
        pFC = New FeatureClassDescriptorClass
        ' The descriptor exposes the feature class with grid_code as the value field, so each
        ' output cell carries the grid_code of the polygon it falls in.
        pFC.Create(pFeatureClass2, Nothing, "grid_code")
        Dim pGDS As IGeoDataset = pFC
        Dim pSpaRef As ISpatialReference = pGDS.SpatialReference
        pRasterAnalysisEnv.OutSpatialReference = pSpaRef
        pConversionOp.ToRasterDataset(pGDS, "GRID", pOutputWS, scen_name_wshd)
        ' xMin to yMax are the clipped extent; GridToAscii writes xMin and yMax into sover.txt.
        GridToAscii(targetDirectory, scen_name_wshd, xMin, yMin, xMax, yMax, xCount)


        If (g_my_landuse = False) Then
            ' Removes the layer added above. A user-supplied land use was never added, so it stays
            ' in the map.
            pMap.DeleteLayer(pFeatureLayer)
        End If
        pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
        System.GC.Collect()
        Exit Sub
ErrorCondition:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, vbOKOnly, "Convert_raster")
        If F1 > 0 Then FileClose(F1)
        m_application.StatusBar.ProgressBar.Hide()
        System.GC.Collect()
        g_abort = True
        Exit Sub
    End Sub
    ''' <summary>
    ''' Rasterises a feature class to an ArcInfo GRID in the given folder, with the cell size chosen
    ''' so the extent's width spans the requested number of cells. Example: a width of 50000 and 500
    ''' cells gives a cell size of 100. A cell count of 0 makes the Double division give an infinite
    ''' cell size instead of raising. There is no error handler, so failures reach the caller.
    ''' </summary>
    Public Function CreateGridFromFeatureClass(ByVal feaureClass As IFeatureClass, _
ByVal string_RasterWorkspace As String, ByVal int32_NumberOfCells As Int32) As IGeoDataset
        ' get the InputDataset as IGeoDataset
        Dim geoDataset As IGeoDataset = feaureClass
        ' get the spatial reference
        Dim pInSpatialRef As ISpatialReference = geoDataset.SpatialReference
        ' create the conversion ops
        Dim featureClassToGrid As IConversionOp = New RasterConversionOpClass
        ' open the output workspace
        Dim pWorkspaceFactory As IWorkspaceFactory = New RasterWorkspaceFactoryClass
        Dim pOutputWS As IWorkspace = pWorkspaceFactory.OpenFromFile(string_RasterWorkspace, 0)
        ' set the analysis environment
        Dim gridAnalysisEnv As IRasterAnalysisEnvironment = featureClassToGrid
        gridAnalysisEnv.OutWorkspace = pOutputWS
        ' set the cellsize to the Xlength of the extent
        ' divided by the number of cells set as a parameter of this method
        ' create the extent, so we can get the XLength
        Dim theExtent As IEnvelope = New EnvelopeClass
        ' set extent on feature class
        theExtent = geoDataset.Extent
        Dim xMin As Double = theExtent.XMin
        Dim cellSize As Object = (theExtent.XMax - xMin) / int32_NumberOfCells
        ' Get the extent and make it an object
        Dim theExtentObject As Object = theExtent
        ' Because we only want to set ONE parameter of the extent.
        Dim extentMask As Object = Type.Missing
        ' set the cellsize and extent
        gridAnalysisEnv.SetCellSize( _
  esriRasterEnvSettingEnum.esriRasterEnvValue, cellSize)
        gridAnalysisEnv.SetExtent( _
  esriRasterEnvSettingEnum.esriRasterEnvValue, theExtentObject, extentMask)
        ' set the output spatialReference
        gridAnalysisEnv.OutSpatialReference = pInSpatialRef
        ' create the OutputDataset
        Dim pOutputGDS As IGeoDataset = New RasterDatasetClass
        Dim featureClassName As String
        featureClassName = feaureClass.AliasName
        ' check if the featureclass name is longer than 13 characters
        ' since ArcInfo Grid do not allow grid name with lenth greater than 13
        If featureClassName.Length > 13 Then
            ' only take the first 13 characters from the original featureclass name
            featureClassName = featureClassName.Substring(0, 13)
        End If
        ' Example: the alias "Land Use Scenario" is cut to "Land Use Scen" and then becomes
        ' "Land_Use_Scen".
        featureClassName = featureClassName.Replace(" ", "_")
        ' convert the featureclass to grid
        pOutputGDS = featureClassToGrid.ToRasterDataset(geoDataset, "GRID", pOutputWS, featureClassName)
        Return pOutputGDS
    End Function
    ''' <summary>
    ''' Runs two geoprocessing tools in the catchment layer's file geodatabase. Update replaces
    ''' agri_lcdb3 geometry with the scenario shapefile where they overlap and writes updateX.
    ''' Identity then splits the catchment polygons by updateX into &lt;lu&gt;_wshd, which Overlay
    ''' aggregates. Old outputs are deleted first, g_userluse is set to the shapefile name used, and
    ''' failures set g_abort.
    ''' </summary>
    Private Sub overlay_gp()
        Dim GP As New Geoprocessor
        Dim Ident As New Identity
        Dim update As New Update
        ' Reads m_application before it is reassigned below, relying on Overlay having set it.
        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDoc.FocusMap
        Dim pActiveView As IActiveView = pMap

        On Error GoTo ErrorCondition
        m_application = My.ArcMap.Application

        Dim path, lu_temp, erase_lu, cat, lu As String
        Dim player As ILayer = Nothing

        ' Captured while the current directory is still the scenario folder; Overlay switches to
        ' g_path only after this routine returns.
        path = CurDir()
        cat = "catchment"

        Dim pqtrDataSet As IDataset
        Dim pWorkspace As IWorkspace
        Dim lpath As String
        Dim i As Integer

        Dim pFiletrWS As IWorkspaceFactory
        Dim pFtrWS As IFeatureWorkspace
        Dim wshdd_base_file As IFeatureClass
        Dim wshdd_base As IWorkspace

        Dim pDS As IDataset

        For i = 0 To pMap.LayerCount - 1
            If (pMap.Layer(i).Name = cat) Then
                player = pMap.Layer(i)
                Exit For
            End If
        Next i

        pqtrDataSet = player ' dataset. first, the feature layer
        pWorkspace = pqtrDataSet.Workspace 'the workspace associated with the layer
        lpath = pWorkspace.PathName 'the path of the workspace
        pFiletrWS = New FileGDBWorkspaceFactoryClass 'define a workspace factory
        wshdd_base = pFiletrWS.OpenFromFile(lpath, 0) 'get the workspace
        pFtrWS = wshdd_base

        ' From here to the geoprocessing steps, errors are skipped instead of jumping to
        ' ErrorCondition. A missing class therefore leaves wshdd_base_file Nothing.
        On Error Resume Next

        wshdd_base_file = pFtrWS.OpenFeatureClass("updateX")
        If Not wshdd_base_file Is Nothing Then
            pDS = wshdd_base_file
            pDS.Delete()

        End If

        ' A user-supplied shapefile is first checked for the expected land-use columns, and a True
        ' result ends the routine with g_abort set.
        If (g_my_landuse) Then
            lu = g_userluse
            If check_forfields() Then
                g_abort = True
                MsgBox("Check that your scenario input file has the correct fields, you may be using an outdated file")
                Exit Sub
            End If
        Else
            lu = "lcmask1"
        End If

        ' Overwrites the global so that Overlay rebuilds the same _wshd name when it reads the
        ' result.
        g_userluse = lu
        lu_temp = lu + "_wshd"
        erase_lu = "agri_lcdb3"

        wshdd_base_file = pFtrWS.OpenFeatureClass(lu_temp)
        If Not wshdd_base_file Is Nothing Then
            pDS = wshdd_base_file
            pDS.Delete()

        End If

        ' Errors are handled by ErrorCondition again from here, so a failing tool run sets
        ' g_abort.
        On Error GoTo ErrorCondition
        update.in_features = lpath & "\" & erase_lu
        ' The scenario is read as a .shp from the folder captured above; the other input and both
        ' outputs are paths inside the geodatabase.
        update.update_features = path & "\" & lu & ".shp"
        update.out_feature_class = lpath & "\" & "updateX"
        ' Outputs are not added to the map, so Overlay opens the result through the workspace
        ' instead.
        GP.AddOutputsToMap = False
        GP.Execute(update, Nothing)

        ' Identity keeps every catchment polygon, splits it where updateX boundaries cross it and
        ' carries updateX attributes onto each piece. Overlay relies on this to sum areas per
        ' reach.
        Ident.in_features = lpath & "\" & "catchment"
        Ident.identity_features = lpath & "\" & "updateX"
        Ident.out_feature_class = lpath & "\" & lu_temp
        GP.AddOutputsToMap = False
        GP.Execute(Ident, Nothing)
        System.GC.Collect()
        Exit Sub
ErrorCondition:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, vbOKOnly, "overlay_gp")
        m_application.StatusBar.ProgressBar.Hide()
        System.GC.Collect()
        g_abort = True
        Exit Sub
    End Sub
    ''' <summary>
    ''' Returns True when the user shapefile named by g_userluse has neither INTENSIV nor HILL, and
    ''' False when HILL is present. Fields are the same for every feature, so the first feature
    ''' decides. With only INTENSIV present, the loop runs through all features and the function
    ''' ends with its default False, as it also does for an empty class. On error it sets g_abort
    ''' and returns False.
    ''' </summary>
    Function check_forfields() As Boolean
        Dim CATCHMENT As String
        Dim Feature As IFeature
        Dim pFeatureClass As IFeatureClass
        Dim inFCursor As IFeatureCursor
        On Error GoTo ErrorCondition
        m_application = My.ArcMap.Application

        CATCHMENT = g_userluse
        Dim targetDirectory As String = CurDir() & "\"
        pFeatureClass = ModUtils.OpenShapeFile(targetDirectory, CATCHMENT)
        inFCursor = pFeatureClass.Search(Nothing, False)

        If (inFCursor Is Nothing) Then
            Exit Function
        End If

        Feature = inFCursor.NextFeature

        While Not (Feature Is Nothing)

            ' Example: a shapefile carrying INTENSIV but not HILL matches neither branch, so the
            ' loop moves on to the next feature.
            If Feature.Fields.FindField("INTENSIV") = -1 And Feature.Fields.FindField("HILL") = -1 Then
                check_forfields = True
                Exit While
            ElseIf Not (Feature.Fields.FindField("HILL") = -1) Then
                check_forfields = False
                Exit While
            End If
            Feature = inFCursor.NextFeature
        End While
        inFCursor = Nothing
        Exit Function
ErrorCondition:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, vbOKOnly, "check_forfields")
        m_application.StatusBar.ProgressBar.Hide()
        System.GC.Collect()
        g_abort = True
        Exit Function
    End Function


#End Region
End Class
