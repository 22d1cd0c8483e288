Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.AnalysisTools

Public Class clsOverlay

    Private m_application As IApplication
    Private m_frm As CluesMenu

    Public Sub New(ByRef p_form As Form)

        Cursor.Current = Cursors.WaitCursor
        ' p_form must be a CluesMenu; any other form throws InvalidCastException here.
        m_frm = CType(p_form, CluesMenu)

    End Sub

    ''' <summary>
    ''' Runs the whole overlay in this order: settings dialog, scenario export, geoprocessing
    ''' overlay, per-catchment area totals from the _wshd table, then write-back into table
    ''' g_currMod. The table is found in the workspace of layer g_catlayer. Any error shows a
    ''' message and ends the run.
    ''' </summary>
    Public Sub Overlay()
        ' Purpose: overlay land catchments with landcover mask

        Dim tFlag As String = ""

on_error:
        On Error GoTo catch_err

        ' Set reference to application
        m_application = My.ArcMap.Application

        ' Set references to current document, map, activeview
        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDoc.FocusMap
        Dim pAV As IActiveView = pMap

        ' Open  form to get overlay settings.
        Dim f As New frmOverlay
        Dim curr As String
        curr = System.Environment.CurrentDirectory()
        SetDllDirectoryA(curr)  'need to clear busy flag in other dll
        g_fast = True
        g_abort = False

        g_blnCancel = False
        f.ShowDialog()

        ' Either flag set through the dialog ends the run before anything is deleted or written.
        If g_blnCancel = True Or g_abort Then
            f.Close()
            Exit Sub
        End If

        m_application.StatusBar.ProgressBar.Hide()
        g_abort = False

on_error2:

        'previously feature loop
        Dim currentpath As String
        currentpath = System.Environment.CurrentDirectory
        Dim tableName As String
        tableName = g_userluse + "_wshd"
        Dim sName As String = Nothing
        Dim pFLayer As ILayer = Nothing

        sName = "catchment"

        Dim i As Integer

        ' If there is a previous scenario delete everything
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pFullPath As String
        Dim pWS As IFeatureWorkspace
        Dim pWSDB As IWorkspaceFactory
        Dim pWorkspace2 As IWorkspace2
        Dim pFeatureClass As IFeatureClass
        Dim pDeleteTable As ITable

        ' find the catchment file in the TOC
        For i = 0 To pMap.LayerCount - 1
            ' Without a layer named exactly "catchment", pFLayer stays Nothing; the following
            ' lines then raise and end in catch_err.
            If pMap.Layer(i).Name = sName Then
                pFLayer = pMap.Layer(i)
                Exit For
            End If
        Next i

        ' Find which workspace the layer is going to and set it so
        pDataset = pFLayer
        pWorkspace = pDataset.Workspace
        pFullPath = pWorkspace.PathName
        ' Reopened through the file geodatabase factory, so the catchment layer must live in a
        ' file geodatabase.
        pWSDB = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        pWorkspace = pWSDB.OpenFromFile(pFullPath, 0)
        pWS = pWorkspace

        Dim eObjectType As esriDatasetType
        eObjectType = esriDatasetType.esriDTFeatureClass

        ' If there is a previous wshd table delete it
        On Error Resume Next
        pFeatureClass = pWS.OpenFeatureClass(tableName)
        On Error GoTo catch_err
        If Not pFeatureClass Is Nothing Then
            pDeleteTable = pFeatureClass
            pDataset = pDeleteTable
            pDataset.Delete()
        End If

        ' Returns at once when g_my_landuse is True; otherwise it rebuilds the lcmask1 shapefile.
        ' It sets g_abort on failure, which is checked next.
        Call Xport_file()             ' **** calls to other vb clases ****
        If g_abort Then Exit Sub


        'Overlay
        m_application.StatusBar.Message(0) = "Overlaying...please wait"

        Overlay_gp()

        Dim pBar As IStepProgressor
        pBar = m_application.StatusBar.ProgressBar
        pBar.Message = "Overlay complete"
        pBar.Show()
        pBar = Nothing

        If g_abort Then Exit Sub

        pBar = m_application.StatusBar.ProgressBar
        pBar.Message = "Preparing to update.."
        pBar.Show()
        pBar = Nothing

        ' read the overlayed layer and store in arrays
on_error3:

        ' reset current directory to that of process folder
        ChDir(g_path)
        currentpath = System.Environment.CurrentDirectory + "\"

        ' Get catchment info and overlay input to other layers
        m_application.StatusBar.Message(0) = "Analysing..."

        'catchment grid code, total area, diary area, hill area, dairy, totals are the
        '  variables  1, 2, 3, 4 and 5, in this respective order with value "catching" "ridge_code"
        'landuse codes are in the form NZREACH and area is varname SHAPE_AREA, area class
        'is area_class
        ' read the whole of the current catchment table and stores values into 
        'temporary arrays

        ChDir(g_path)

        'all dIM( in classes as temporary
        ' dim changed to 95000 from 12000 to include east coast
        Dim nzreach(95000) As Integer
        ' nzreach_class array is just 1..num nzreach values, equiv to 1 record each, but only if nzreach not same
        Dim nzreach_class(95000) As Integer
        Dim dairy(95000) As Double
        Dim intensiv(95000) As Double
        Dim sheep(95000) As Double
        Dim hill(95000) As Double
        Dim high(95000) As Double
        Dim deer(95000) As Double
        Dim past_oth_a(95000) As Double
        Dim maize(95000) As Double
        Dim onions(95000) As Double
        Dim potatoes(95000) As Double
        Dim kiwifruit(95000) As Double
        Dim Apples(95000) As Double
        Dim tubexpo(95000) As Double
        Dim others(95000) As Double
        Dim grapes(95000) As Double
        Dim lc_exotic(95000) As Double
        Dim lc_native(95000) As Double
        Dim lc_scrub(95000) As Double
        Dim lc_tussock(95000) As Double
        Dim lc_urban(95000) As Double
        Dim lc_water(95000) As Double
        Dim lc_flax(95000) As Double
        Dim avpasteff(95000) As Double
        Dim srdairyx(95000) As Double
        Dim srsheepx(95000) As Double
        Dim srbeefx(95000) As Double
        Dim srdeerx(95000) As Double
        Dim pfeacher As IFeature
        Dim current_nzreach As Integer

        currentpath = CurDir()
        ' Rebuilt because Overlay_gp sets g_userluse to the name it overlaid, which may differ
        ' from the value used to delete the old table above.
        tableName = g_userluse + "_wshd"

        sName = "catchment"

        ' find the catchment file in the TOC
        For i = 0 To pMap.LayerCount - 1
            If pMap.Layer(i).Name = sName Then
                pFLayer = pMap.Layer(i)
                Exit For
            End If
        Next i

        ' Find which workspace the layer is going to and set it so
        pDataset = pFLayer
        pWorkspace = pDataset.Workspace
        pFullPath = pWorkspace.PathName
        pWSDB = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        pWorkspace = pWSDB.OpenFromFile(pFullPath, 0)
        pWS = pWorkspace

        ' Not guarded: if Overlay_gp left no output table, this raises and ends in catch_err.
        pFeatureClass = pWS.OpenFeatureClass(tableName)
        Dim pFCur As IFeatureCursor

        pFCur = pFeatureClass.Search(Nothing, False)

        If pFCur Is Nothing Then
            Exit Sub
        End If

        pfeacher = pFCur.NextFeature

        Dim area As Double
        Dim this_item As Integer
        Dim num_items As Integer

        num_items = 0
        Do While Not (pfeacher Is Nothing)
            current_nzreach = pfeacher.Value(pFCur.Fields.FindField("NZREACH"))
            ' Slots are filled from 1 upward and slot 0 never gets a new catchment. An NZREACH of
            ' 0 matches an unused zero slot and is summed into slot 0. That slot is never written
            ' back, because the update step takes only indexes above 0. With 95001 slots, at most
            ' 95000 distinct NZREACH values fit; one more raises an index error that ends in
            ' catch_err.
            this_item = Array.IndexOf(nzreach, current_nzreach)
            If this_item < 0 Then
                ' did not find catchment record, so increment record counter /catchment counter
                num_items = num_items + 1
                nzreach_class(num_items) = num_items
                this_item = num_items
            End If
            area = pfeacher.Value(pFCur.Fields.FindField("shape_area"))
            nzreach(this_item) = current_nzreach
            ' Each piece adds its percentage times its own area, summed over all Identity pieces
            ' of one catchment. Example: pieces of 2000 and 500 with DAIRY 40 and 100 give
            ' 0.4*2000 + 1.0*500 = 1300, in the area units of shape_area.
            dairy(this_item) = dairy(this_item) + (pfeacher.Value(pfeacher.Fields.FindField("DAIRY")) / 100) * area
            intensiv(this_item) = intensiv(this_item) + pfeacher.Value(pfeacher.Fields.FindField("INTENSIV")) / 100 * area
            hill(this_item) = hill(this_item) + pfeacher.Value(pfeacher.Fields.FindField("HILL")) / 100 * area
            high(this_item) = high(this_item) + pfeacher.Value(pfeacher.Fields.FindField("HIGH")) / 100 * area
            deer(this_item) = deer(this_item) + pfeacher.Value(pfeacher.Fields.FindField("DEER")) / 100 * area
            past_oth_a(this_item) = past_oth_a(this_item) + pfeacher.Value(pfeacher.Fields.FindField("PAST_OTH_A")) / 100 * area
            maize(this_item) = maize(this_item) + pfeacher.Value(pfeacher.Fields.FindField("MAIZE")) / 100 * area
            onions(this_item) = onions(this_item) + pfeacher.Value(pfeacher.Fields.FindField("ONIONS")) / 100 * area
            potatoes(this_item) = potatoes(this_item) + pfeacher.Value(pfeacher.Fields.FindField("POTATOES")) / 100 * area
            kiwifruit(this_item) = kiwifruit(this_item) + pfeacher.Value(pfeacher.Fields.FindField("KIWIFRUIT")) / 100 * area
            Apples(this_item) = Apples(this_item) + pfeacher.Value(pfeacher.Fields.FindField("APPLES")) / 100 * area
            ' These and the other zeroed arrays are written back as 0 for every matched catchment,
            ' overwriting what the table held.
            tubexpo(this_item) = 0  ' column no longer exists
            others(this_item) = 0   ' column no longer exists
            sheep(this_item) = 0
            grapes(this_item) = grapes(this_item) + pfeacher.Value(pfeacher.Fields.FindField("GRAPES")) / 100 * area
            lc_exotic(this_item) = lc_exotic(this_item) + pfeacher.Value(pfeacher.Fields.FindField("LC_EXOTIC")) / 100 * area
            lc_native(this_item) = lc_native(this_item) + pfeacher.Value(pfeacher.Fields.FindField("LC_NATIVE")) / 100 * area
            lc_scrub(this_item) = lc_scrub(this_item) + pfeacher.Value(pfeacher.Fields.FindField("LC_SCRUB")) / 100 * area
            lc_urban(this_item) = lc_urban(this_item) + pfeacher.Value(pfeacher.Fields.FindField("LC_URBAN")) / 100 * area
            lc_water(this_item) = lc_water(this_item) + pfeacher.Value(pfeacher.Fields.FindField("LC_WATER")) / 100 * area
            ' OTHER is added onto the water total, so the OTHER column written back holds LC_WATER
            ' plus OTHER.
            lc_water(this_item) = lc_water(this_item) + pfeacher.Value(pfeacher.Fields.FindField("OTHER")) / 100 * area
            ' Tussock is taken from TUSS_DAIRY; a TUSSOCK column is not read here.
            lc_tussock(this_item) = lc_tussock(this_item) + pfeacher.Value(pfeacher.Fields.FindField("TUSS_DAIRY")) / 100 * area
            lc_flax(this_item) = 0              ' field gone
            avpasteff(this_item) = 0            ' gone
            srdairyx(this_item) = 0             ' ignore sr
            srsheepx(this_item) = 0             ' ignore sr
            srbeefx(this_item) = 0              ' ignore sr
            srdeerx(this_item) = 0              ' ignore sr
            pfeacher = pFCur.NextFeature
        Loop
        pFCur = Nothing

        'Update database
on_error5:
        pBar = m_application.StatusBar.ProgressBar
        pBar.Message = "Updating database..."
        pBar.MaxRange = 100
        pBar.MinRange = 0
        pBar.StepValue = 10
        pBar.Position = 0
        pBar = Nothing
        m_application.StatusBar.ProgressBar.Show()


        Dim dairyfld As String
        Dim hillfld As String
        Dim intensivfld As String
        Dim highfld As String
        Dim deerfld As String
        Dim past_oth_afld As String
        Dim othanimfld As String
        Dim maizefld As String
        Dim onionsfld As String
        Dim potatoesfld As String
        Dim kiwifruitfld As String
        Dim applesfld As String
        Dim tubexpofld As String
        Dim pineapplefld As String
        Dim grapesfld As String
        Dim plantforfld As String
        Dim natforfld As String
        Dim scrubfld As String
        Dim tussockfld As String
        Dim urbanfld As String
        Dim otherfld As String
        Dim ungrpastfld As String
        Dim flaxfld As String
        Dim irrigfld As String
        Dim avpastefffld As String
        Dim srdairyxfld As String
        Dim srsheepxfld As String
        Dim srbeefxfld As String
        Dim srdeerxfld As String

        dairyfld = "DAIRY"
        intensivfld = "SBINTEN"
        hillfld = "SBHILL"
        highfld = "SBHIGH"
        deerfld = "DEER"
        othanimfld = "OTHER_ANIM"
        maizefld = "MAIZE"
        onionsfld = "ONIONS"
        potatoesfld = "POTATOES"
        kiwifruitfld = "KIWIFRUIT"
        applesfld = "APPLES"
        grapesfld = "GRAPES"
        plantforfld = "PLANT_FOR"
        natforfld = "NAT_FOR"
        scrubfld = "SCRUB"
        urbanfld = "URBAN"
        otherfld = "OTHER"
        tussockfld = "TUSSOCK"
        ungrpastfld = "UNGR_PAST"
        irrigfld = "Irrig"
        srdairyxfld = "srDairyX"
        srsheepxfld = "srSheepX"
        srbeefxfld = "srBeefX"
        srdeerxfld = "srDeerX"


        ' current scenario name currmod will be the same as catalayer
        tableName = g_currMod
        sName = g_catlayer

        ' find the catchment file in the TOC
        For i = 0 To pMap.LayerCount - 1
            If pMap.Layer(i).Name = sName Then
                pFLayer = pMap.Layer(i)
                Exit For
            End If
        Next i

        ' Find which workspace the layer is going to and set it so
        pDataset = pFLayer
        pWorkspace = pDataset.Workspace
        pFullPath = pWorkspace.PathName
        pWSDB = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        pWorkspace = pWSDB.OpenFromFile(pFullPath, 0)
        pWS = pWorkspace

        Dim pTable As ITable
        pTable = pWS.OpenTable(tableName)

        If pTable Is Nothing Then
            MsgBox("Default does not exist..create one")
            Exit Sub
        End If

        Dim querydef2 As IQueryFilter = New QueryFilter
        ' Matches every row, so total is the full row count used for the percentage.
        querydef2.WhereClause = "OID >= 0"

        Dim total As Integer
        total = pTable.RowCount(querydef2)

        Dim currentrow As Integer
        Dim ccature As ICursor

        ' Non-recycling update cursor. Each row is written back by UpdateRow, and pending edits
        ' are pushed by Flush after the loop.
        ccature = pTable.Update(querydef2, False)


        Dim drow As IRow
        Dim dairyfldIDX As Integer
        Dim intensivfldIDX As Integer
        Dim hillfldIDX As Integer
        Dim highfldIDX As Integer
        Dim deerfldIDX As Integer
        Dim othanimfldIDX As Integer
        Dim maizefldIDX As Integer
        Dim onionsfldIDX As Integer
        Dim potatoesfldIDX As Integer
        Dim kiwifruitfldIDX As Integer
        Dim applesfldIDX As Integer
        Dim tubexpofldIDX As Integer
        Dim pineapplefldIDX As Integer
        Dim grapesfldIDX As Integer
        Dim plantforfldIDX As Integer
        Dim natforfldIDX As Integer
        Dim scrubfldIDX As Integer
        Dim tussockfldIDX As Integer
        Dim urbanfldIDX As Integer
        Dim otherfldIDX As Integer
        Dim ungrpastfldIDX As Integer
        Dim flaxfldIDX As Integer
        Dim irrigfldIDX As Integer
        Dim avpastefffldIDX As Integer
        Dim srdairyxfldIDX As Integer
        Dim srsheepxfldIDX As Integer
        Dim srbeefxfldIDX As Integer
        Dim srdeerxfldIDX As Integer
        Dim nzreachfldIDX As Integer

        currentrow = 0

        drow = ccature.NextRow

        nzreachfldIDX = Int(ccature.Fields.FindField("NZREACH"))
        dairyfldIDX = ccature.Fields.FindField(dairyfld)
        intensivfldIDX = ccature.Fields.FindField(intensivfld)
        hillfldIDX = ccature.Fields.FindField(hillfld)
        highfldIDX = ccature.Fields.FindField(highfld)
        deerfldIDX = ccature.Fields.FindField(deerfld)
        othanimfldIDX = ccature.Fields.FindField(othanimfld)
        maizefldIDX = ccature.Fields.FindField(maizefld)
        onionsfldIDX = ccature.Fields.FindField(onionsfld)
        potatoesfldIDX = ccature.Fields.FindField(potatoesfld)
        kiwifruitfldIDX = ccature.Fields.FindField(kiwifruitfld)
        applesfldIDX = ccature.Fields.FindField(applesfld)
        grapesfldIDX = ccature.Fields.FindField(grapesfld)
        plantforfldIDX = ccature.Fields.FindField(plantforfld)
        natforfldIDX = ccature.Fields.FindField(natforfld)
        scrubfldIDX = ccature.Fields.FindField(scrubfld)
        urbanfldIDX = ccature.Fields.FindField(urbanfld)
        otherfldIDX = ccature.Fields.FindField(otherfld)
        tussockfldIDX = ccature.Fields.FindField(tussockfld)
        ungrpastfldIDX = ccature.Fields.FindField(ungrpastfld)
        irrigfldIDX = ccature.Fields.FindField(irrigfld)
        srdairyxfldIDX = ccature.Fields.FindField(srdairyxfld)
        srsheepxfldIDX = ccature.Fields.FindField(srsheepxfld)
        srbeefxfldIDX = ccature.Fields.FindField(srbeefxfld)
        srdeerxfldIDX = ccature.Fields.FindField(srdeerxfld)

        Dim curr_nzreach As Integer
        Dim catfldIDX As Integer
        Dim i2 As Short
        Dim narable As Boolean
        Dim irrigfeed As Boolean
        Dim excludetot As Boolean

        Do Until drow Is Nothing
            currentrow = currentrow + 1
            ' Percent of rows done; e.g. row 37 of 740 gives 5. The bar moves only on multiples of
            ' 5, which keeps status bar calls down.
            i2 = Int(currentrow / total * 100)
            ' Update the progress bar
            If i2 Mod 5 = 0 Then
                m_application.StatusBar.ProgressBar.Position = CInt(i2)
            End If

            curr_nzreach = CInt(drow.Value(nzreachfldIDX))
            catfldIDX = System.Array.IndexOf(nzreach, curr_nzreach)

            ' IndexOf gives -1 for a catchment with no overlay pieces. Such rows, and slot 0, keep
            ' their stored values, though UpdateRow is still called on them.
            If catfldIDX > 0 Then
                drow.Value(dairyfldIDX) = dairy(catfldIDX)
                drow.Value(intensivfldIDX) = intensiv(catfldIDX)
                drow.Value(hillfldIDX) = hill(catfldIDX)
                drow.Value(highfldIDX) = high(catfldIDX)
                drow.Value(deerfldIDX) = deer(catfldIDX)
                drow.Value(othanimfldIDX) = past_oth_a(catfldIDX)
                drow.Value(maizefldIDX) = maize(catfldIDX)
                drow.Value(onionsfldIDX) = onions(catfldIDX)
                drow.Value(potatoesfldIDX) = potatoes(catfldIDX)
                drow.Value(kiwifruitfldIDX) = kiwifruit(catfldIDX)
                drow.Value(applesfldIDX) = Apples(catfldIDX)
                drow.Value(grapesfldIDX) = grapes(catfldIDX)
                drow.Value(plantforfldIDX) = lc_exotic(catfldIDX)
                drow.Value(natforfldIDX) = lc_native(catfldIDX)
                drow.Value(scrubfldIDX) = lc_scrub(catfldIDX)
                drow.Value(urbanfldIDX) = lc_urban(catfldIDX)
                drow.Value(otherfldIDX) = lc_water(catfldIDX)
                drow.Value(tussockfldIDX) = lc_tussock(catfldIDX)
                drow.Value(ungrpastfldIDX) = lc_flax(catfldIDX)
                drow.Value(irrigfldIDX) = avpasteff(catfldIDX)
                drow.Value(srdairyxfldIDX) = srdairyx(catfldIDX)
                drow.Value(srsheepxfldIDX) = srsheepx(catfldIDX)
                drow.Value(srbeefxfldIDX) = srbeefx(catfldIDX)
                drow.Value(srdeerxfldIDX) = srdeerx(catfldIDX)
            End If

            ccature.UpdateRow(drow)

            drow = ccature.NextRow
        Loop

        ccature.Flush()
        GC.Collect()

        g_scCreate = False
        m_application.StatusBar.ProgressBar.Hide()

        m_application.StatusBar.Message(0) = "Overlay complete"

        MsgBox("Overlay Complete!")

        Exit Sub

catch_err:
        'handle the error

        MsgBox("Unexpected error:" & vbCrLf & Err.Description, , "Overlay")
        ' Closes file number 1 in case GridToAscii stopped with it open.
        FileClose(1)
        m_application.StatusBar.Message(0) = ""
        m_application.StatusBar.ProgressBar.Hide()

        GC.Collect()

    End Sub

    ''' <summary>
    ''' Copies every feature of the lcmask layer, simplified, into a new shapefile lcmask1 in the
    ''' current directory, then copies its indexes. Any failure sets g_abort so Overlay stops.
    ''' </summary>
    Private Sub Xport_file()

        ' Purpose: copy lcmask0 into internal format for overlay
        Dim iCount As Integer
        Dim lCount2 As Integer

        On Error GoTo catch_err
        m_application = My.ArcMap.Application

        ' A user-supplied land use skips the copy; convert_raster and Overlay_gp then work from
        ' g_userluse.
        If g_my_landuse = True Then
            Exit Sub
        End If

        Dim pInFLayer As IFeatureLayer
        Dim pInFeatureClass As IFeatureClass
        Dim pInFeature As IFeature
        Dim pOutFeatureClass As IFeatureClass
        Dim pOutFeature As IFeature
        Dim pInFCursor As IFeatureCursor
        Dim pDummyFCursor As IFeatureCursor
        Dim pInArea As IArea
        Dim pGeom As IGeometry
        Dim pTmpGeom As IGeometry
        Dim pInFBuffer As IFeatureBuffer
        Dim pOutFCursor As IFeatureCursor
        Dim pTopoOp2 As ITopologicalOperator2

        ' Resource the input file and cursor from the attribute file
        pInFLayer = GetFeatureLayer("lcmask")
        pInFeatureClass = pInFLayer.FeatureClass
        If (pInFeatureClass Is Nothing) Then
            MsgBox("Error shape file not found.  Exiting.")
            g_abort = True
            Exit Sub
        End If

        ' count number of objects in the input file to know that it is not empty (of objects), as this is an error
        Dim FCCount As Integer
        FCCount = pInFeatureClass.FeatureCount(Nothing)
        ' g_my_landuse is always False here, given the return above, so an empty layer alone
        ' aborts.
        If (g_my_landuse = False And FCCount = 0) Then
            MsgBox("Scenario file is empty. Use tools to make a new one")
            g_abort = True
            Exit Sub
        End If

        ' Create and setup the output feature class
        pOutFeatureClass = CreateNewShapefile(pInFeatureClass)
        If (pOutFeatureClass Is Nothing) Then
            MsgBox("Error creating new Scenario Shapefile, check folder permissions.")
            g_abort = True
            Exit Sub
        End If

        ' Prepare the output feature cursor and input feature buffer
        pDummyFCursor = pOutFeatureClass.Insert(True)

        pInFBuffer = pOutFeatureClass.CreateFeatureBuffer

        ' Search for input features in the source feature class using the feature cursor
        pInFCursor = pInFeatureClass.Search(Nothing, False)
        pInFeature = pInFCursor.NextFeature

        Do While Not (pInFeature Is Nothing)
            iCount = iCount + 1
            ' A null shape gets an empty geometry of the output shape type so Simplify has an
            ' object to work on. Such features are still written, with empty shapes.
            If pInFeature.Shape Is Nothing Then
                pInFeature.Shape = CreateNewGeometry(pOutFeatureClass)
            End If

            'new code to simplify input shape feature 
            pTopoOp2 = pInFeature.Shape
            ' Clearing the flag makes Simplify do the work instead of returning early on a stored
            ' simple state.
            pTopoOp2.IsKnownSimple = False
            pTopoOp2.Simplify()

            pTmpGeom = pTopoOp2

            ' The simplified shape replaces the input's shape in the copy; attributes are copied
            ' as they are.
            InsertFeature(pDummyFCursor, pInFBuffer, pInFeature, pTmpGeom)

            ' check if the polygon is empty
            pGeom = pTopoOp2
            If pGeom.IsEmpty Then
                lCount2 = lCount2 + 1
            End If

            pInFeature = pInFCursor.NextFeature
        Loop

        pInFBuffer = Nothing
        pDummyFCursor.Flush()
        pDummyFCursor = Nothing

        ' Add any indexes from your source featureclass to output featureclass
        CreateIndexes(pInFeatureClass, pOutFeatureClass)

        m_application.StatusBar.Message(0) = "Scenario saved"


        GC.Collect()

        Exit Sub
catch_err:
        'handle the error
        MsgBox("Unexpected Error in Xport_file" & vbLf & vbLf & iCount & " Features processed." & vbLf)
        g_abort = True
    End Sub

    ''' <summary>
    ''' Creates an empty shapefile named lcmask1 in the current directory with a clone of the input
    ''' fields, deleting any old one first. Returns Nothing and sets g_abort on error.
    ''' </summary>
    Private Function CreateNewShapefile(ByRef pInFeatureClass As IFeatureClass) As IFeatureClass
        'system example

        On Error GoTo catch_err
        m_application = My.ArcMap.Application
        Dim pPath As String

        Dim pClone As IClone
        Dim pWorkspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pFields As IFields
        Dim pOutFeatureClass As IFeatureClass
        Dim pDataset As IDataset

        pPath = System.IO.Directory.GetCurrentDirectory() + "\"

        ' Forced to 1, so the name is always lcmask1. Str$ puts a leading space before positive
        ' numbers, which LTrim removes.
        g_Iscene = 1

        Dim teststring As String
        teststring = "lcmask" + LTrim(Str$(g_Iscene))

        pOutFeatureClass = OpenShapeFile(pPath, teststring)

        ' An existing lcmask1 is deleted so CreateFeatureClass can reuse the name.
        If Not (pOutFeatureClass Is Nothing) Then
            pDataset = pOutFeatureClass
            pDataset.Delete()
        End If

        pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
        pFeatureWorkspace = pWorkspaceFactory.OpenFromFile(pPath, 0)

        pClone = pInFeatureClass.Fields

        ' Get the cloned fields collection from the input feature class
        pFields = pClone.Clone
        'in a versioned environment, you should return an error here if the feature class is versioned
        pOutFeatureClass = pFeatureWorkspace.CreateFeatureClass(teststring, pFields, Nothing, _
                                        Nothing, esriFeatureType.esriFTSimple, pInFeatureClass.ShapeFieldName, "")

        CreateNewShapefile = pOutFeatureClass
        Exit Function
catch_err:
        'handle the error
        CreateNewShapefile = Nothing
        g_abort = True
    End Function

    ''' <summary>
    ''' Copies editable attribute values from pOrigFeature into the buffer, sets the given shape,
    ''' and inserts one feature through the cursor.
    ''' </summary>
    Private Sub InsertFeature(ByRef pInsertFeatureCursor As IFeatureCursor, _
                              ByRef pInsertFeatureBuffer As IFeatureBuffer, _
                              ByRef pOrigFeature As IFeature, _
                              ByRef pGeometry As IGeometry)

        Dim pFields As IFields
        Dim pField As IField
        Dim i As Short

        'get the fields collection from the feature
        pFields = pOrigFeature.Fields

        For i = 0 To pFields.FieldCount - 1
            pField = pFields.Field(i)
            ' The buffer is indexed by source field position, so both field sets must be in the
            ' same order. The output assigns its own OID, and the shape is set below.
            If pField.Type <> esriFieldType.esriFieldTypeOID And pField.Type <> esriFieldType.esriFieldTypeGeometry And pField.Editable = True Then
                'it is also a good idea to check for other non-editable field 
                ' types like esriFieldTypeBlob, esriFieldTypeGUID, 
                'esriFieldTypeRaster and esriFieldTypeGlobalID

                pInsertFeatureBuffer.Value(i) = pOrigFeature.Value(i)
            End If
        Next i

        pInsertFeatureBuffer.Shape = pGeometry
        pInsertFeatureCursor.InsertFeature(pInsertFeatureBuffer)

    End Sub

    Private Sub CreateIndexes(ByRef pInFeatureClass As IFeatureClass, _
                              ByRef pOutFeatureClass As IFeatureClass)

        ' Get Indexes from the input feature class (interface ISchemaLock is 
        ' used to access the underlying input data objects)
        Dim pClone As IClone
        Dim pIndexes As IIndexes
        Dim pIndex As IIndex
        Dim pFields As IFields
        Dim iIndexCount As Short, iColCount As Short
        Dim i As Short


        pClone = pInFeatureClass.Indexes

        pIndexes = pClone.Clone
        For i = 0 To pIndexes.IndexCount - 1
            pIndex = pIndexes.Index(i)
            pFields = pIndex.Fields

            pOutFeatureClass.AddIndex(pIndex)

        Next i
    End Sub

    ''' <summary>
    ''' Returns an empty geometry matching the class shape type, or Nothing for any other type.
    ''' </summary>
    Private Function CreateNewGeometry(ByRef pFeatureClass As IFeatureClass) As IGeometry
        Dim pNewGeometry As IGeometry = Nothing

        Select Case pFeatureClass.ShapeType
            Case esriGeometryType.esriGeometryPoint
                pNewGeometry = New Point
            Case esriGeometryType.esriGeometryMultipoint
                pNewGeometry = New Multipoint
            Case esriGeometryType.esriGeometryPolyline
                pNewGeometry = New Polyline
            Case esriGeometryType.esriGeometryPolygon
                pNewGeometry = New Polygon
        End Select

        Return pNewGeometry
    End Function

    ''' <summary>
    ''' Writes band 0 of raster sbaseName as a headerless binary grid sbaseName + "X.dta". It then
    ''' rewrites sover.txt so value 0 names that file and values 16 to 22 describe the grid. Only
    ''' dXmin, dYmax and rLength reach the file. Errors set g_abort.
    ''' </summary>
    Private Sub GridToAscii(ByRef sDirectory As String, _
                        ByRef sbaseName As String, _
                        ByRef dXmin As Double, _
                        ByRef dYmin As Double, _
                        ByRef dXmax As Double, _
                        ByRef dYmax As Double, _
                        ByRef rLength As Short)


        On Error GoTo catch_err

        m_application = My.ArcMap.Application

        Dim pBar As IStepProgressor
        pBar = m_application.StatusBar.ProgressBar
        pBar.Message = "Processing raster..."
        pBar.MaxRange = 100
        pBar.MinRange = 0
        pBar.Position = 0
        pBar = Nothing

        ' One row buffer; a raster wider than 12601 columns raises an index error.
        Dim pArray(12600) As Integer
        Dim iFileNumber As Integer
        iFileNumber = 1
        ' Clears file number 1 in case an earlier run left it open.
        FileClose(iFileNumber)

        Dim outFilename As String
        outFilename = sDirectory + sbaseName + "X" + ".dta"
        Dim pFileName As String

        ' If file already exists, delete it because otherwise, data will be appended
        ' instead of rewriting the file.
        pFileName = Dir(outFilename)

        ' Dir returns the bare name only when the file exists. A Binary-mode open keeps existing
        ' bytes, so the old file is removed first.
        If pFileName = sbaseName + "X" + ".dta" Then
            Kill(outFilename)
            iFileNumber = FreeFile()
        End If

        FileOpen(iFileNumber, outFilename, OpenMode.Binary)

        ' For efficiency, read 1 row at a time.
        ' Set up cell cursor  - rows, colums
        Dim iCount As Integer
        Dim i4 As Integer = 0

        Dim pWSFact As IWorkspaceFactory
        Dim pRasWS As IRasterWorkspace
        Dim pRasDS As IRasterDataset
        Dim pRaw As IRaster
        Dim pRastBC As IRasterBandCollection
        Dim pRastBand As IRasterBand
        Dim pRastProps As IRasterProps

        pWSFact = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
        pRasWS = pWSFact.OpenFromFile(sDirectory, 0)
        pRasDS = pRasWS.OpenRasterDataset(sbaseName)

        Dim pDPnt As IPnt
        pDPnt = New DblPnt
        pDPnt.SetCoords(0, 0)

        pRaw = pRasDS.CreateDefaultRaster
        pRastProps = pRaw
        pRastBC = pRaw
        pRastBand = pRastBC.Item(0)
        pRastProps = pRastBand

        ' Get a raw pixel object
        Dim pRawPix As IRawPixels
        pRawPix = pRastBand

        Dim pPB As IPixelBlock3
        Dim rows As Integer
        Dim cols As Integer
        Dim iTotal As Integer
        iTotal = pRastProps.Height
        Dim rTotal As Integer
        rTotal = pRastProps.Height
        Dim y As Integer

        Dim readset As Integer
        Dim stringset As String

        y = 0
        readset = 2000

        ' Rasters taller than 5000 rows are read in blocks of 2000 rows. Example: 5500 rows are
        ' read as 2000, 2000 and 1500; after the last block readset becomes 0 and i4 equals
        ' rTotal, which ends the loop.
        If pRastProps.Height > 5000 Then
            Dim yr As Integer
            yr = 0
            ' first read whole 5000 set
            Do While i4 < rTotal
                Dim pPoint As IPnt
                pPoint = New DblPnt
                pPoint.SetCoords(pRastProps.Width, readset)

                pPB = pRawPix.CreatePixelBlock(pPoint)
                pDPnt.SetCoords(0, y)
                pRawPix.Read(pDPnt, pPB)
                ' If band has NoData values then initialize the Nodata mask

                For rows = 0 To readset - 1
                    For cols = 0 To pPoint.X - 1           ' pRastProps.Width() - 1
                        ' get pixel value in the block and modify it
                        pArray(cols) = pPB.GetVal(0, cols, rows)
                        ' get rid of missing and use the default noDataValue
                        If pArray(cols) < -9999 Then pArray(cols) = -9999

                        ' Each cell is written as a 4-byte Integer in row order with no separators
                        ' or header. The file holds width × height × 4 bytes; e.g. 3000 × 2000
                        ' cells gives 24,000,000 bytes.
                        FilePut(iFileNumber, pArray(cols))
                    Next cols
                    i4 = i4 + 1
                    If i4 Mod 100 = 0 Then
                        Dim i9 As Short
                        ' Percent of rows done, shown every 100 rows.
                        i9 = Int(i4 / rTotal * 100)
                        With m_application.StatusBar.ProgressBar
                            .StepValue = CInt(i9)
                            .Show()
                        End With
                        m_application.StatusBar.ProgressBar.Position = CInt(i9)
                    End If


                Next rows
                y = y + readset
                yr = rTotal - y
                If yr >= 2000 Then
                    readset = 2000
                Else
                    readset = yr
                End If
                pPoint = Nothing
                pPB = Nothing
            Loop
        Else
            ' do the small number


            Dim pPoint As IPnt
            pPoint = New DblPnt
            pPoint.SetCoords(pRastProps.Width, pRastProps.Height)

            pPB = pRawPix.CreatePixelBlock(pPoint)
            pRawPix.Read(pDPnt, pPB)

            ' If band has NoData values then initialize the Nodata mask

            For rows = 0 To pPoint.Y - 1                ' pRastProps.Height - 1
                For cols = 0 To pPoint.X - 1           ' pRastProps.Width() - 1
                    ' get pixel value in the block and modify it
                    pArray(cols) = pPB.GetVal(0, cols, rows)
                    ' get rid of missing and use the default noDataValue
                    If pArray(cols) < -9999 Then pArray(cols) = -9999

                    FilePut(iFileNumber, pArray(cols))
                Next cols
                i4 = i4 + 1
                If i4 Mod 20 = 0 Then
                    Dim i9 As Short
                    i9 = (i4 / rTotal * 100)
                    With m_application.StatusBar.ProgressBar
                        .StepValue = CInt(i9)
                        .Show()
                    End With
                    m_application.StatusBar.ProgressBar.Position = CInt(i9)
                End If
            Next rows
        End If

        FileClose(iFileNumber)
        m_application.StatusBar.ProgressBar.Hide()

        m_application.StatusBar.Message(0) = "Raster Processing done, Update next.."

        Dim pFileNumber2 As Integer
        Dim outFilename2 As String
        outFilename2 = sDirectory & "sover.txt"

        Dim hstVariables(23) As String
        Dim i As Short
        Dim k As Short

        ' Read in variables from existing file
        ' 14 is the number of variables that do not change.
        FileOpen(iFileNumber, outFilename2, OpenMode.Input)
        ' Input splits on commas as well as line ends, so each of the first 16 values must hold no
        ' comma. Value 0 is replaced and values 1 to 15 are written back unchanged, keeping the
        ' positions convert_raster reads.
        k = 15
        For i = 0 To k
            Input(iFileNumber, hstVariables(i))
        Next i
        FileClose(iFileNumber)

        ' Write new file
        FileOpen(iFileNumber, outFilename2, OpenMode.Output)
        ' Value 0 now names the binary grid just written.
        PrintLine(iFileNumber, sbaseName + "X" + ".dta")

        Dim j As Short
        For j = 1 To k
            PrintLine(iFileNumber, Left$(hstVariables(j), Len(hstVariables(j))))
        Next j

        Dim g_fastx As Short, g_fastz As Short
        ' 1 marks the 100 cell size used by convert_raster when g_fast is True; 2 marks the 30
        ' size.
        If g_fast = True Then
            g_fastx = 1
        Else
            g_fastx = 2
        End If

        ' line 16
        PrintLine(iFileNumber, Left$(CStr(rLength), Len(CStr(rLength))))

        ' line 17
        PrintLine(iFileNumber, Left$(CStr(pRastProps.Width), Len(CStr(pRastProps.Width))))
        ' line 18
        PrintLine(iFileNumber, Left$(CStr(pRastProps.Height), Len(CStr(pRastProps.Height))))
        ' line 19
        If Len(CStr(pRastProps.NoDataValue)) = 0 Then
            PrintLine(iFileNumber, "0", 1)
        Else
            PrintLine(iFileNumber, Left(CStr(pRastProps.NoDataValue), Len(CStr(pRastProps.NoDataValue))))
        End If
        PrintLine(iFileNumber, Left(CStr(g_fastx), Len(CStr(g_fastx))))
        ' line 21 = dXmin
        PrintLine(iFileNumber, Left(CStr(dXmin), Len(CStr(dXmin))))
        ' line 22 = dYmax
        PrintLine(iFileNumber, Left(CStr(dYmax), Len(CStr(dYmax))))

        FileClose(iFileNumber)

        GC.Collect()
        Exit Sub
catch_err:
        'handle the error
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, , "Grid_to_Ascii")
        g_abort = True

    End Sub

    ''' <summary>
    ''' Writes one line per scenario feature to luseattr.txt. Converts the scenario to an ArcGRID
    ''' named lcraster, keyed on grid_code and clipped to the grid described in sover.txt, then
    ''' calls GridToAscii. Sets g_abort on failure.
    ''' </summary>
    Private Sub convert_raster()
        ' Purpose: call rasterise routines from g_gps.vb and
        '          raster over pse.txt to get cell value links only
        '          then extract the more links in ras_stats.
        '          raster made from attr file in extract_overlay() as
        '          we must use the same file.

        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDoc.FocusMap
        Dim pAV As IActiveView = pMap

on_error:

        On Error GoTo catch_err
        m_application = My.ArcMap.Application

        Dim sName As String = Nothing
        Dim mycursor As ICursor = Nothing

        m_application.StatusBar.ProgressBar.Hide()
        m_application.StatusBar.Message(0) = "Rasterising..."

on_error2:

        Dim pCurrentDir As String
        pCurrentDir = System.Environment.CurrentDirectory + "\"

        'Rasterise the file
        g_Iscene = 1

        If g_my_landuse = True Then
            sName = g_userluse
        Else
            ' Same lcmask1 name that Xport_file writes.
            sName = "lcmask" + LTrim(Str$(g_Iscene))
        End If

        Dim pBaseLayer As IFeatureLayer
        Dim pInputFClass As IFeatureClass
        pInputFClass = OpenShapeFile(pCurrentDir, sName)
        If Not g_my_landuse Then
            If (pInputFClass Is Nothing) Then
                MsgBox("Scenario file not found - create one")
                g_abort = True
                Exit Sub
            End If
        End If

        ' Get the extent of the scenario file
        Dim pInGeoD As IGeoDataset
        pInGeoD = pInputFClass

        Dim dXmin As Double, dXmax As Double, dYmin As Double, dYmax As Double
        pInGeoD.Extent.QueryCoords(dXmin, dYmin, dXmax, dYmax)
        ' Replace the lcmask by adding base map file of same name, after creating overlaymap object

        If Not g_my_landuse Then
            ' Added so GetFeatureLayer below finds it; it is removed again near the end.
            AddShapeFile(pCurrentDir, sName)
        End If

        'Pass the Layer to feature raster
        Dim pOutDS As IRasterDataset

        Dim lFilename As String
        lFilename = "lcraster"

        'delete the last file if there
        pOutDS = OpenRasterDataset(pCurrentDir, lFilename)
        Dim pDeleteDSet As IDataset
        ' Deleted so the conversion can write a new lcraster under the same name.
        If Not (pOutDS Is Nothing) Then
            pDeleteDSet = pOutDS
            pDeleteDSet.Delete()
        End If

        ' Loop to make one datafile only for catchments within the region
        ' This will be the target file in the case of overlay and will follow
        ' scenario.
        ' cover by previously set up operation for global landcover

        pBaseLayer = GetFeatureLayer(sName)
        pInputFClass = pBaseLayer.FeatureClass

        ' The dropdown feature object
        If Not (pBaseLayer Is Nothing) Then
            ' This is a property of the layer, not the class
            Dim pFeatureSelection As IFeatureSelection
            pFeatureSelection = pBaseLayer
            ' When features are selected, only those go to luseattr.txt; the raster below is still
            ' built from the whole feature class.
            If pFeatureSelection.SelectionSet.Count > 0 Then
                Dim pSelectionSet As ISelectionSet
                pSelectionSet = pFeatureSelection.SelectionSet

                pSelectionSet.Search(Nothing, False, mycursor)

            Else
                mycursor = pBaseLayer.Search(Nothing, False)
            End If
        End If


        ' should be => v2File to layers
        Dim lFields As IFields
        Dim lRow As IRow
        lFields = mycursor.Fields
        lRow = mycursor.NextRow
        Dim landuse As String = Nothing
        Dim i As Integer
        Dim glu_baseu_IDX As Double
        Dim grapesIDX As Double
        Dim dairyIDX As String
        Dim sbintenIDX As Double
        Dim sbhillIDX As Double
        Dim sbhighIDX As Double
        Dim deerIDX As Double
        Dim other_animIDX As Double
        Dim maizeIDX As Double
        Dim onionsIDX As Double
        Dim potatoesIDX As Double
        Dim kiwifruitIDX As Double
        Dim applesIDX As Double
        Dim plant_forIDX As Double
        Dim nat_forIDX As Double
        Dim scrubIDX As Double
        Dim urbanIDX As Double
        Dim ungr_pastIDX As Double
        Dim irrigIDX As Double
        Dim otherIDX As Double
        Dim tussockIDX As Double
        Dim glu_IDX As Double
        Dim dairy_srIDX As Double
        Dim sheep_srIDX As Double
        Dim beef_srIDX As Double
        Dim deer_srIDX As Double
        Dim glu_basei_IDX As Double

        Dim iTotal As Integer
        Dim iClassifiedCells As Integer

        Dim FNUM As Integer
        Dim FPATH As String

        FPATH = pCurrentDir + "luseattr.txt"

        Dim sOutLine As String
        FNUM = FreeFile()
        FileOpen(FNUM, FPATH, OpenMode.Output)

        Do Until lRow Is Nothing

            ' Checked on every row; a layer without FID stops the run and leaves a partial
            ' luseattr.txt.
            If lRow.Fields.FindField("FID") = -1 Then
                MsgBox("FID does not exist for this layer - create one")
                FileClose(FNUM)
                g_abort = True
                Exit Sub
            End If

            ' Get the value of each primary attribute for output
            ' So do like was done in xport_file above, but dealing with NULLs
            Dim grid_code As Integer
            grid_code = lRow.Value(lRow.Fields.FindField("grid_code"))

            ' landuse should be in uppercase so there is no mismatch
            If Not g_my_landuse Then
                ' Upper-cased so it compares equal to the upper-case field names tested below.
                landuse = lRow.Value(lRow.Fields.FindField("Landuse"))
                landuse = UCase(landuse)
            End If

            'group of fields to read fromlookups
            Dim glu_base_u As Double
            Dim grapes As Double
            Dim dairy As Double
            Dim intensiv As Double
            Dim hill As Double
            Dim high As Double
            Dim deer As Double
            Dim other_anim As Double
            Dim maize As Double
            Dim onions As Double
            Dim potatoes As Double
            Dim kiwifruit As Double
            Dim Apples As Double
            Dim tubexpo As Double
            Dim others As Double
            Dim pineapple As Double
            Dim plant_for As Double
            Dim nat_for As Double
            Dim scrub As Double
            Dim urban As Double
            Dim ungr_past As Double
            Dim irrig As Double
            Dim other As Double
            Dim tussock As Double
            Dim glu As Double
            Dim dairy_sr As Double
            Dim sheep_sr As Double
            Dim beef_sr As Double
            Dim deer_sr As Double
            Dim glu_basei As Double

            'attributes in file

            If Not lRow.Fields.FindField("DAIRY") = -1 Then
                dairy = lRow.Value(lRow.Fields.FindField("DAIRY"))
            Else
                dairy = 0
                If landuse = "DAIRY" Then dairy = 100
            End If

            If Not lRow.Fields.FindField("SBINTEN") = -1 Then
                intensiv = lRow.Value(lRow.Fields.FindField("SBINTEN"))
            Else
                intensiv = 0
                If landuse = "SBINTEN" Then intensiv = 100
            End If

            If Not lRow.Fields.FindField("SBHILL") = -1 Then
                hill = lRow.Value(lRow.Fields.FindField("SBHILL"))
            Else
                hill = 0
                If landuse = "SBHILL" Then hill = 100
            End If

            If Not lRow.Fields.FindField("SBHIGH") = -1 Then
                high = lRow.Value(lRow.Fields.FindField("SBHIGH"))
            Else
                high = 0
                If landuse = "SBHIGH" Then high = 100
            End If

            If Not lRow.Fields.FindField("DEER") = -1 Then
                deer = lRow.Value(lRow.Fields.FindField("DEER"))
            Else
                deer = 0
                If landuse = "DEER" Then deer = 100
            End If

            If Not lRow.Fields.FindField("OTHER_ANIM") = -1 Then
                other_anim = lRow.Value(lRow.Fields.FindField("OTHER_ANIM"))
            Else
                other_anim = 0
                If landuse = "OTHER_ANIM" Then other_anim = 100
            End If

            If Not lRow.Fields.FindField("MAIZE") = -1 Then
                maize = lRow.Value(lRow.Fields.FindField("MAIZE"))
            Else
                maize = 0
                If landuse = "MAIZE" Then maize = 100
            End If

            If Not lRow.Fields.FindField("ONIONS") = -1 Then
                onions = lRow.Value(lRow.Fields.FindField("ONIONS"))
            Else
                onions = 0
                If landuse = "ONIONS" Then onions = 100
            End If

            If Not lRow.Fields.FindField("POTATOES") = -1 Then
                potatoes = lRow.Value(lRow.Fields.FindField("POTATOES"))
            Else
                potatoes = 0
                If landuse = "POTATOES" Then potatoes = 100
            End If

            If Not lRow.Fields.FindField("KIWIFRUIT") = -1 Then
                kiwifruit = lRow.Value(lRow.Fields.FindField("KIWIFRUIT"))
            Else
                kiwifruit = 0
                If landuse = "KIWIFRUIT" Then kiwifruit = 100
            End If

            If Not lRow.Fields.FindField("APPLES") = -1 Then
                Apples = lRow.Value(lRow.Fields.FindField("APPLES"))
            Else
                Apples = 0
                If landuse = "APPLES" Then Apples = 100
            End If

            If Not lRow.Fields.FindField("GRAPES") = -1 Then
                grapes = lRow.Value(lRow.Fields.FindField("GRAPES"))
            Else
                grapes = 0
                If landuse = "GRAPES" Then grapes = 100
            End If

            If Not lRow.Fields.FindField("PLANT_FOR") = -1 Then
                plant_for = lRow.Value(lRow.Fields.FindField("PLANT_FOR"))
            Else
                plant_for = 0
                If landuse = "PLANT_FOR" Then plant_for = 100
            End If

            If Not lRow.Fields.FindField("NAT_FOR") = -1 Then
                nat_for = lRow.Value(lRow.Fields.FindField("NAT_FOR"))
            Else
                nat_for = 0
                If landuse = "NAT_FOR" Then nat_for = 100
            End If

            If Not lRow.Fields.FindField("SCRUB") = -1 Then
                scrub = lRow.Value(lRow.Fields.FindField("SCRUB"))
            Else
                scrub = 0
                If landuse = "SCRUB" Then scrub = 100
            End If

            If Not lRow.Fields.FindField("URBAN") = -1 Then
                urban = lRow.Value(lRow.Fields.FindField("URBAN"))
            Else
                urban = 0
                If landuse = "URBAN" Then urban = 100
            End If

            If Not lRow.Fields.FindField("OTHER") = -1 Then
                other = lRow.Value(lRow.Fields.FindField("OTHER"))
            Else
                other = 0
                If landuse = "OTHER" Then other = 100
            End If

            If Not lRow.Fields.FindField("TUSSOCK") = -1 Then
                tussock = lRow.Value(lRow.Fields.FindField("TUSSOCK"))
            Else
                tussock = 0
                If landuse = "TUSSOCK" Then tussock = 100
            End If

            If Not lRow.Fields.FindField("UNGR_PAST") = -1 Then
                ungr_past = lRow.Value(lRow.Fields.FindField("UNGR_PAST"))
            Else
                ungr_past = 0
                If landuse = "UNGR_PAST" Then ungr_past = 100
            End If
            'flax is mistake - never was FLAX

            If Not lRow.Fields.FindField("IRRIG") = -1 Then
                irrig = lRow.Value(lRow.Fields.FindField("IRRIG"))
            Else
                ' Irrigation and stocking-rate values have no Landuse fallback; a missing column
                ' always gives 0.
                irrig = 0
                If landuse = "IRRIG" Then irrig = 0
            End If

            If Not lRow.Fields.FindField("DAIRY_SR") = -1 Then
                dairy_sr = lRow.Value(lRow.Fields.FindField("DAIRY_SR"))
            Else
                dairy_sr = 0
                If landuse = "DAIRY_SR" Then dairy_sr = 0
            End If

            If Not lRow.Fields.FindField("SHEEP_SR") = -1 Then
                sheep_sr = lRow.Value(lRow.Fields.FindField("SHEEP_SR"))
            Else
                sheep_sr = 0
                If landuse = "SHEEP_SR" Then sheep_sr = 0
            End If

            If Not lRow.Fields.FindField("BEEF_SR") = -1 Then
                beef_sr = lRow.Value(lRow.Fields.FindField("BEEF_SR"))
            Else
                beef_sr = 0
                If landuse = "BEEF_SR" Then beef_sr = 0
            End If

            If Not lRow.Fields.FindField("DEER_SR") = -1 Then
                deer_sr = lRow.Value(lRow.Fields.FindField("DEER_SR"))
            Else
                deer_sr = 0
                If landuse = "DEER_SR" Then deer_sr = 0
            End If

            'other attributes set here

            glu_base_u = 0
            ' The line written below holds 28 comma-separated values in a fixed order, grid_code
            ' first. tubexpo, others and pineapple are never assigned and always write 0.
            glu = 0
            glu_basei = 0

            ' write this to the file for output and end of program processing
            WriteLine(FNUM, grid_code, _
                      dairy, _
                      intensiv, hill, high, deer, other_anim, maize, onions, potatoes, kiwifruit, Apples, tubexpo, others, pineapple, _
                      grapes, plant_for, nat_for, scrub, urban, other, tussock, ungr_past, irrig, _
                      dairy_sr, sheep_sr, beef_sr, deer_sr)

            lRow = mycursor.NextRow
        Loop

        FileClose(FNUM)

        lRow = Nothing
        mycursor = Nothing
        lFields = Nothing

        ' Time to convert the temporary feature layer to an ArcGRID

        Dim pConvOp As IConversionOp
        Dim pEnv As IRasterAnalysisEnvironment
        pConvOp = New RasterConversionOp
        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim pFeatureWorkspace As IWorkspace

        pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
        pFeatureWorkspace = pWorkspaceFactory.OpenFromFile(pCurrentDir, 0)
        pEnv = pConvOp
        pEnv.OutWorkspace = pFeatureWorkspace
        If g_fast = True Then
            ' Cell size is 100 when g_fast is True and 30 otherwise. The same choice selects which
            ' set of sover.txt values bounds the extent below and which marker GridToAscii writes.
            pEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, 100)
        Else
            pEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, 30)
        End If

        ' Restrict Envelope to smallest size to speed conversion and save space
        Dim pEnvL As IEnvelope
        pEnvL = New Envelope
        pEnvL = pInGeoD.Extent
        Dim pItem As Object
        Dim pItem2 As Object
        'GRIDS are BOTTOM LEFT origin, but envelope coordinates for shapefiles are TOP RIGHT origin
        'so steps are different from before when we used part of an ascii grid
        'increasing the limits of the envelope slightly relative to the inputgrid
        pItem = pEnvL
        pItem2 = Type.Missing
        ' then read clipped corners and set cellsize to 1250.0
        Dim header As String
        Dim header2(23) As String
        Dim hstXmin As Double
        Dim hstYmax As Double
        Dim rlength As Double
        Dim rlength2 As Double
        Dim FNUM2 As Integer
        Dim rLength3 As Short
        Dim Xmin2 As Double
        Dim Ymax2 As Double

        header = pCurrentDir + "sover.txt"

        ' Read in variables from existing file
        ' 14 is the number of variables that do not change.
        FNUM2 = FreeFile()

        FileOpen(FNUM2, header, OpenMode.Input)
        For i = 0 To 15
            Input(FNUM2, header2(i))
        Next i
        FileClose(FNUM2)
        FNUM2 = FreeFile()
        ' As used here, values 8 to 11 of sover.txt are a left X and top Y, and values 12 to 15
        ' are column and row counts, one set per cell size. Example: a left X of 1,500,000 and 400
        ' columns at 100 gives a right edge of 1,540,000.
        If g_fast = True Then
            hstXmin = header2(8)
            hstYmax = header2(9)
            rlength = CDbl(header2(12))
            ' Conversion to Short: a count above 32767 raises an overflow that ends in catch_err.
            rLength3 = header2(12)
            rlength2 = CDbl(header2(13))
            Xmin2 = hstXmin + (100 * rlength)
            Ymax2 = hstYmax - (100 * rlength2)
        Else
            hstXmin = header2(10)
            hstYmax = header2(11)
            rlength = CDbl(header2(14))
            rLength3 = header2(14)
            rlength2 = CDbl(header2(15))
            Xmin2 = hstXmin + (30 * rlength)
            Ymax2 = hstYmax - (30 * rlength2)
        End If

        ' Clips the scenario extent to that grid. Example: scenario X from 1,490,000 to 1,560,000
        ' against a grid from 1,500,000 to 1,540,000 becomes 1,500,000 to 1,540,000. Ymax2 is the
        ' grid's lower edge, so it bounds dYmin.
        If dXmin < hstXmin Then dXmin = hstXmin
        If dXmax > Xmin2 Then dXmax = Xmin2
        If dYmin < Ymax2 Then dYmin = Ymax2
        If dYmax > hstYmax Then dYmax = hstYmax

        pEnvL.XMin = dXmin
        pEnvL.YMin = dYmin
        pEnvL.XMax = dXmax
        pEnvL.YMax = dYmax

        pEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pItem, pItem2)


        Dim pFCDescriptor As IFeatureClassDescriptor
        Dim pGeoDataset As IGeoDataset
        pFCDescriptor = New FeatureClassDescriptor

        ' grid_code becomes the cell value, the same key written first on each luseattr.txt line.
        pFCDescriptor.Create(pInputFClass, Nothing, "grid_code")
        pGeoDataset = pFCDescriptor

        Dim pSR As ISpatialReference
        pSR = pGeoDataset.SpatialReference
        pEnv.OutSpatialReference = pSR

        Dim pOutRaster As IRasterDataset

        pOutRaster = pConvOp.ToRasterDataset(pGeoDataset, "GRID", pFeatureWorkspace, lFilename)

        'call the grid to ascii
        Call GridToAscii(pCurrentDir, lFilename, dXmin, dYmin, dXmax, dYmax, rLength3)

        ' Delete the temporary layer 
        If Not g_my_landuse Then
            ' Removes the layer added above for a built-in scenario.
            pMxDoc.DeleteLayer(pBaseLayer)
        End If

        pAV.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

        GC.Collect()
        Exit Sub

catch_err:
        'handle the error
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, , "Convert_raster")
        If FNUM > 0 Then FileClose(FNUM)
        m_application.StatusBar.ProgressBar.Hide()
        GC.Collect()
        g_abort = True
    End Sub

    Public Function CreateGridFromFeatureClass(ByVal feaureClass As IFeatureClass, ByVal string_RasterWorkspace As String, ByVal int32_NumberOfCells As Integer) As IGeoDataset
        'this is an older structure for a function written for earlier versions of clues
        ' code lines have been moved around within the structure, but it is in essence
        ' the same old function. A new routine Overlay_gp is built here.
        'Both work effectively but only this routine produces a subset grid layer with
        'proper values (Overlay_gp produces all data in terms of 1m size grids and must
        'be subsectted afterwards.

        Dim pInputGeoDataset As IGeoDataset
        pInputGeoDataset = feaureClass

        Dim mySpatialReference As ISpatialReference

        mySpatialReference = pInputGeoDataset.SpatialReference 'Gets the spatial reference of the feature class to be converted

        'Creating the layer to be converted and the output workspace
        Dim pOutRaster As IRasterDataset

        Dim pConvOp As IConversionOp
        pConvOp = New RasterConversionOp

        Dim pWorkspaceFactory As IWorkspaceFactory

        pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
        Dim pFeatureWorkspace As IWorkspace  'Workspace to be used to store the converted raster

        pFeatureWorkspace = pWorkspaceFactory.OpenFromFile(string_RasterWorkspace, 0)

        Dim pEnv As IRasterAnalysisEnvironment
        pEnv = pConvOp
        pEnv.OutWorkspace = pFeatureWorkspace  'Set the output workspace.  This is one of two required enviro settings for the Conversion Operation.

        'Setting the cell size
        Dim myEnvelope As IEnvelope  'This is simply a rectangle that fits around your feature layer
        myEnvelope = New Envelope
        myEnvelope = pInputGeoDataset.Extent
        Dim myXMin As Double
        myXMin = myEnvelope.XMin
        Dim myXMax As Double
        myXMax = myEnvelope.XMax
        Dim myXWidth As Double
        myXWidth = myXMax - myXMin
        Dim myCellSize As Double
        ' Spreads the requested number of cells across the extent width; e.g. a width of 50,000
        ' and 500 cells gives 100.
        myCellSize = myXWidth / int32_NumberOfCells   'Gets the number of cell

        Dim myItem As Object
        myItem = myCellSize
        pEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, myItem)   'Set cell size cannot be called without either setting a cell size
        'or snap raster with first

        Dim myEnvelopeObj As Object
        myEnvelopeObj = myEnvelope
        pEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, myEnvelopeObj, Type.Missing)
        pEnv.OutSpatialReference = mySpatialReference  'Set the output spacial reference

        pOutRaster = New RasterDataset
        Dim strGridName As String
        strGridName = feaureClass.AliasName
        ' GRID dataset names have a length limit and cannot hold spaces, hence the cut to 13
        ' characters and the underscores.
        If strGridName.Length > 13 Then
            strGridName = strGridName.Substring(0, 13)
        End If
        strGridName = strGridName.Replace(" ", "_")
        pOutRaster = pConvOp.ToRasterDataset(pInputGeoDataset, "GRID", pFeatureWorkspace, strGridName)

        '# Returns a geodataset so other functions can work with the layer it creates
        CreateGridFromFeatureClass = pOutRaster

    End Function

    ''' <summary>
    ''' Deletes old updateX and output tables and calls ConvertShapefileToFeatureClass for lcmask0.
    ''' Runs Update of agri_lcdb3 by lcmask0 into updateX, then Identity of catchment with updateX
    ''' into lcname2 + "_wshd", which Overlay reads next.
    ''' </summary>
    Private Sub Overlay_gp()

        Dim pGeoProcessor As Geoprocessor = New Geoprocessor()
        Dim pIdentity As New Identity
        Dim pUpdate As New ESRI.ArcGIS.AnalysisTools.Update

        ' Set references to current document, map, activeview
        Dim pMxDoc As IMxDocument = m_application.Document
        Dim pMap As IMap = pMxDoc.FocusMap
        Dim pAV As IActiveView = pMap

        On Error GoTo catch_err
        m_application = My.ArcMap.Application

        '2013 changes dont reuqire an attribute run from tictac and allow overlays
        'over already overlaid datafiles, in which case the current scenario
        'will still be current and overlay_gp may need to be re-run after a change

        Dim lgFldr As String
        Dim lgName As String

        lgFldr = CurDir()

        ' Find which workspace the layer is going to and set it so
        Dim pFLayer As ILayer = Nothing
        Dim sName As String
        sName = "catchment"

        Dim i As Integer

        For i = 0 To pMap.LayerCount - 1
            If pMap.Layer(i).Name = sName Then
                pFLayer = pMap.Layer(i)
                Exit For
            End If
        Next i

        ' Find which workspace the layer is going to and set it so
        Dim pDataset As IDataset
        pDataset = pFLayer
        Dim pWorkspace As IWorkspace
        pWorkspace = pDataset.Workspace
        Dim pFullPath As String
        pFullPath = pWorkspace.PathName
        Dim pWS As IFeatureWorkspace
        Dim pWSDB As IWorkspaceFactory
        pWSDB = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        pWorkspace = pWSDB.OpenFromFile(pFullPath, 0)
        Dim pWorkspace2 As IWorkspace2
        pWS = pWorkspace

        ' delete existing output file
        ' If updating an existing file, then will need to debug how
        ' messages are returned and handled here.
        Dim pFeatureClass As IFeatureClass
        Dim eObjectType As esriDatasetType
        eObjectType = esriDatasetType.esriDTFeatureClass
        ' This stays in force until the geoprocessing runs. A failing statement before then is
        ' skipped and catch_err is not reached; until then g_abort is set only by the field check.
        On Error Resume Next
        pFeatureClass = pWS.OpenFeatureClass("updateX")
        Dim pDeleteTable As ITable
        If Not pFeatureClass Is Nothing Then
            pDeleteTable = pFeatureClass
            pDataset = pDeleteTable
            pDataset.Delete()
        End If

        ' Overlay land cover with catchments
        Dim FNUM As Integer
        Dim lcname2 As String
        Dim wshd_name2 As String
        Dim wshd_name3 As String
        Dim FPATH As String

        ' 2009 releases to support legacy scenarios and new global data run

        ' important to get names right between Global and Legacy
        ' lcmask0 is filename for Global datasource 2008

        Dim scriptstring As String = Nothing

        If g_my_landuse Then
            lcname2 = g_userluse
            ' check ifs scenario has correct fields
            Dim checkresult As Boolean
            ' True means the user's file lacks both INTENSIV and HILL.
            checkresult = check_forfields()
            If checkresult Then
                g_abort = True
                MsgBox("Check that your scenario input file has the correct fields, you may be using an outdated file")
                Exit Sub
            End If
        Else
            lcname2 = Trim("lcmask0")
        End If

        'NOTE that the scenario files changed name internally but NOT on disc
        'to lcmask0 within these routines and programs
        g_userluse = lcname2

        wshd_name2 = lcname2 + "_wshd"
        wshd_name3 = "agri_lcdb3"

        ' make sure both files dont exist (they shouldn't by now)
        pFeatureClass = pWS.OpenFeatureClass(wshd_name2)
        If Not pFeatureClass Is Nothing Then
            pDeleteTable = pFeatureClass
            pDataset = pDeleteTable
            pDataset.Delete()
        End If

        ' real problem was to make sure that we have the lcmask0 file in the public workspace now
        pFeatureClass = pWS.OpenFeatureClass(lcname2)
        If Not pFeatureClass Is Nothing Then
            pDeleteTable = pFeatureClass
            pDataset = pDeleteTable
            pDataset.Delete()
        End If

        ConvertShapefileToFeatureClass(lgFldr, pFullPath, "lcmask0")

        On Error GoTo catch_err

        ' lcmask0 polygons replace agri_lcdb3 where they overlap; the rest of agri_lcdb3 is kept.
        pUpdate.in_features = pFullPath + "\" + wshd_name3
        ' Always lcmask0, even when lcname2 names a user file.
        pUpdate.update_features = pFullPath + "\lcmask0"

        pUpdate.out_feature_class = pFullPath + "\updateX"
        pGeoProcessor.AddOutputsToMap = False
        pGeoProcessor.Execute(pUpdate, Nothing)

        ' Identity splits each catchment by the updated land cover. Each output piece carries one
        ' catchment's NZREACH and one land-cover polygon's percentage fields, which Overlay then
        ' sums.
        pIdentity.in_features = pFullPath + "\catchment"
        pIdentity.identity_features = pFullPath + "\updateX"
        pIdentity.out_feature_class = pFullPath + "\" + wshd_name2
        pGeoProcessor.AddOutputsToMap = False
        pGeoProcessor.Execute(pIdentity, Nothing)

        GC.Collect()
        Exit Sub

catch_err:
        'handle the error
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, , "overlay_gp")
        m_application.StatusBar.ProgressBar.Hide()
        GC.Collect()
        g_abort = True

    End Sub

    ''' <summary>
    ''' Returns True when the first feature of the g_userluse shapefile has neither INTENSIV nor
    ''' HILL. Returns False when HILL is present, when the class is empty, or on error after a
    ''' message and g_abort. With INTENSIV but no HILL, every feature is read and False is returned.
    ''' </summary>
    Public Function check_forfields() As Boolean
        ' Nothing converts to False for a Boolean.
        check_forfields = Nothing
        Dim tFlag As String = ""

        On Error GoTo catch_err
        m_application = My.ArcMap.Application

        Dim sFolder As String
        Dim lgName As String

        lgName = g_userluse
        sFolder = System.Environment.CurrentDirectory + "\"
        Dim pFeatureClass As IFeatureClass = OpenShapeFile(sFolder, lgName)
        Dim pFCur As IFeatureCursor
        pFCur = pFeatureClass.Search(Nothing, False)

        If pFCur Is Nothing Then
            Exit Function
        End If

        Dim pfeacher As IFeature
        pfeacher = pFCur.NextFeature
        Do While Not (pfeacher Is Nothing)
            If pfeacher.Fields.FindField("INTENSIV") = -1 And pfeacher.Fields.FindField("HILL") = -1 Then
                check_forfields = True
                Exit Do
            ElseIf Not (pfeacher.Fields.FindField("HILL") = -1) Then
                check_forfields = False
                Exit Do
            End If
            pfeacher = pFCur.NextFeature
        Loop
        pFCur = Nothing
        Exit Function

catch_err:

        'handle the error
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, , "check_forfields")
        m_application.StatusBar.ProgressBar.Hide()
        GC.Collect()

        g_abort = True

        Return check_forfields

    End Function

    ' Don't think these are being used in the program, except for RunTool
    Private Shared Sub RunTool(ByVal geoprocessor As Geoprocessor, _
                               ByVal process As IGPProcess, ByVal TC As ITrackCancel)
        ' Lets the tool replace existing outputs. Errors go to the console, and all geoprocessor
        ' messages are then shown, one message box each.
        geoprocessor.OverwriteOutput = True
        Try
            geoprocessor.Execute(process, Nothing)
            ReturnMessages(geoprocessor)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            ReturnMessages(geoprocessor)
        End Try
    End Sub

    Private Shared Sub ReturnMessages(ByVal gp As Geoprocessor)
        If gp.MessageCount > 0 Then
            Dim Count As Integer
            For Count = 0 To gp.MessageCount - 1
                MsgBox(gp.GetMessage(Count))
            Next
        End If
    End Sub


End Class
