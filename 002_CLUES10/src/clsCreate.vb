' Builds a scenario attribute table in the file geodatabase that holds the map layer named
' catchment, seeds it with one row per catchment record, and then fills its land-use and preset
' columns from the HydroEdge reach layer. Create_table is the public entry. It reads the scenario
' name from the menu form, creates the table with its fields and two indexes when
' CheckGdbTableExists reports it absent, copies NZREACH and HYDSEQ into each new row, and then
' calls Upd_table. Upd_table loads reach values into arrays, sorts the HYDSEQ keys, and matches
' each scenario row to a reach by binary search on HYDSEQ. The two methods share m_application,
' m_frm and the globals g_sceneName and g_abort, and whenever either method sets g_abort to True
' Create_table stops before the LoopTables call and before TextBox2 is cleared.
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.IO

''' <summary>
''' Keeps only the host application and the menu form between calls; each call to Create_table finds
''' the layers, the workspace and the table afresh from the current focus map.
''' </summary>
Public Class clsCreate

    ''' <summary>
    ''' Set at the start of Create_table and only read by Upd_table, which never sets it itself, so
    ''' Upd_table works only when it is called from Create_table after that assignment.
    ''' </summary>
    Private m_application As IApplication

    ''' <summary>
    ''' Supplies TextBox2, whose text is the table name for both methods and is cleared after a
    ''' successful run, and ComboBox1, which is handed to LoopTables.
    ''' </summary>
    Private m_frm As CluesMenu

    ''' <summary>
    ''' The parameter is typed as a plain Form but is stored in a CluesMenu field, so the object
    ''' passed must be a CluesMenu at run time or the conversion on assignment fails.
    ''' </summary>
    Public Sub New(ByRef p_form As Form)
        m_frm = p_form
    End Sub
    ''' <summary>
    ''' Runs the whole set-up in a fixed order: find the workspace, create and seed the table or ask
    ''' to overwrite it, call Upd_table, then LoopTables. After On Error GoTo is set, any error in
    ''' these steps jumps to Err_Handler, which sets g_abort to True.
    ''' </summary>
    Public Sub Create_table()
        m_application = My.ArcMap.Application
        ' The focus map and active view are read before On Error GoTo is set, so a failure in
        ' these first statements is not handled by Err_Handler.
        Dim pMap As ESRI.ArcGIS.Carto.IMap = CType(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        Dim pActiveView As IActiveView
        pActiveView = CType(pMap, IActiveView)
        On Error GoTo Err_Handler
        ' g_sceneName is a global that other code can read; the same text becomes the geodatabase
        ' table name, so it must be a name the file geodatabase accepts or CreateTable raises an
        ' error into Err_Handler.
        g_sceneName = m_frm.TextBox2.Text
        Dim ts_name As String = g_sceneName
        ' Cleared at the start so a True left over from an earlier failed run does not stop this
        ' one.
        g_abort = False

        Dim pFLayername As String = "catchment"
        Dim pFGLayer As ILayer = Nothing
        Dim idx As Integer
        ' Takes the first layer whose name equals catchment exactly. If no layer matches, pFGLayer
        ' stays Nothing and reading its workspace below raises an error that goes to Err_Handler.
        For idx = 0 To pMap.LayerCount - 1
            If pMap.Layer(idx).Name = pFLayername Then
                pFGLayer = pMap.Layer(idx)
                Exit For
            End If
        Next idx
        ' Only the path is taken from the layer; the workspace is later reopened from this path
        ' with a FileGDBWorkspaceFactory, so the catchment layer must be stored in a file
        ' geodatabase.
        Dim w_path As String = DirectCast(pFGLayer, IDataset).Workspace.PathName

        ' The status bar progressor runs from 0 to 100: it is set to 10 once the field list is
        ' built, to 15 after the indexes, and moves between 15 and 90 while rows are copied.
        Dim pStPrWin As ESRI.ArcGIS.esriSystem.IStepProgressor
        pStPrWin = m_application.StatusBar.ProgressBar
        With pStPrWin
            .Message = "Creating Scenario..."
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 10
            .Position = 0
            .Show()
        End With

        ' The three cursors and the table start as Nothing outside the branch so Err_Handler can
        ' pass them to ReleaseCursor whichever step the error came from.
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable = Nothing
        Dim pCursor As ICursor = Nothing
        Dim pInsertCursor As ICursor = Nothing
        Dim pDisRelClass As ESRI.ArcGIS.Carto.IDisplayRelationshipClass
        ' When the table is absent it is built and seeded inside this branch. When it exists, the
        ' Else branch only asks whether to go on, and the existing table keeps its rows for
        ' Upd_table to rewrite.
        If CheckGdbTableExists(w_path, ts_name) = False Then 'checks to see if the requested table already exists
            Dim pFieldEdit As IFieldEdit
            ' The object ID field is added first, so in the new table it sits at index 0, with
            ' NZREACH at 1 and HYDSEQ at 2; the zeroing loop further down relies on this order.
            pFieldEdit = New Field
            pFieldEdit.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID
            pFieldEdit.Name = "OID"

            Dim pFieldsEdit As IFieldsEdit
            pFieldsEdit = New Fields
            pFieldsEdit.AddField(pFieldEdit)
            '* add non-required fields
            pFieldEdit = New Field
            ' pFieldEdit is pointed at a fresh Field before each block so that each AddField call
            ' receives a separate field object rather than the one already added.
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                ' NZREACH and HYDSEQ are the only two columns filled from the catchment layer when
                ' rows are seeded; every other column starts at zero.
                .Name = "NZREACH"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                ' HYDSEQ is an integer column, matching the Integer key array and the Integer
                ' variable that Upd_table uses for the lookup; a different type would change the
                ' values BinarySearch compares.
                .Type = esriFieldType.esriFieldTypeInteger
                .Name = "HYDSEQ"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "NLOAD"
                ' AliasName only sets the caption shown for the field; all code here finds columns
                ' by Name through FindField, so aliases can change but names must stay in step
                ' with those lookups.
                .AliasName = "N load(t/y)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "PLOAD"
                .AliasName = "P load(t/y)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "OVRNLOSS"
                .AliasName = "N leach(kg)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "OVRPLOSS"
                .AliasName = "P leach(kg)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "NYIELD"
                .AliasName = "N cum.yield(kg/ha/y)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "PYIELD"
                .AliasName = "P cum.yield(kg/ha/y)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "NCYIELD"
                .AliasName = "N gen.yield(kg/ha/y)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "PCYIELD"
                .AliasName = "P gen.yield(kg/ha/y)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "SED"
                .AliasName = "Sediment load(kt/y)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "SEDYIELD"
                .AliasName = "Sed. gen.yield(t/ha/y)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "NCONC"
                .AliasName = "N conc.(mg/m3)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "PCONC"
                .AliasName = "P conc.(mg/m3)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "ECOLI"
                .AliasName = "peta E.coli per year"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "ECOLIYLD"
                .AliasName = "E.coli gen.yield(peta/ha/y)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "OUTPUT"
                .AliasName = "Revenue($)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "FTE"
                .AliasName = "Total_FTE"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "OF_FTE"
                .AliasName = "OnFarmFTE"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "FWE"
                .AliasName = "Expenses($)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "CFS"
                .AliasName = "Cash_surplus($)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "GDP"
                .AliasName = "Total_GDP($)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "Foss_Fuel"
                .AliasName = "Fossil_Fuel(J)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "Oth_Enrgy"
                .AliasName = "Tot_Energy_use(J)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "Energy"
                .AliasName = "Farm_Energy(J)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "Protein"
                .AliasName = "Farm_Protein(kg protein)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "D_GHG"
                .AliasName = "Direct_GHG(CO2 equiv kg)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "T_GHG"
                .AliasName = "Total_GHG(CO2 equiv kg)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "Transp"
                .AliasName = "Transport($)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "RatesTx"
                .AliasName = "Local_gov_rev($)"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                ' DAIRY through UNGR_PAST, apart from OTHER, are the land-use columns Upd_table
                ' fills from the HydroEdge reach of the same HYDSEQ; TUSSOCK receives the sum of
                ' seven tussock columns.
                .Name = "DAIRY"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "SBINTEN"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "SBHILL"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "SBHIGH"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "DEER"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "OTHER_ANIM"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "MAIZE"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "ONIONS"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "POTATOES"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "KIWIFRUIT"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "APPLES"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "GRAPES"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "PLANT_FOR"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "NAT_FOR"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "SCRUB"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "URBAN"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                ' OTHER is never written by Upd_table, so it keeps zero in newly seeded rows and
                ' its earlier value in an overwritten table.
                .Name = "OTHER"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "TUSSOCK"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "UNGR_PAST"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                ' Irrig and the four columns ending in X are not written by either method, so they
                ' hold zero in new rows and keep whatever value an existing table already has.
                .Name = "Irrig"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "srDairyX"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "srSheepX"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "srBeefX"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "srDeerX"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "Imp_loadN"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "Imp_loadP"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeInteger
                ' STRTREACH is an integer column that neither method fills; seeded rows leave it
                ' at zero.
                .Name = "STRTREACH"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                ' The four SR columns and all pc columns are reset by Upd_table to fixed values on
                ' every matched row, so each new or overwritten scenario starts from the same
                ' presets.
                .Name = "SRdairy"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "SRsheep"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "SRbeef"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "SRdeer"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                ' The pc columns are Single rather than Double, so the fixed values Upd_table
                ' writes into them, including 2.6, are stored at single precision.
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTND"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTPD"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcECD"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcSdD"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTNI"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTPI"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcECI"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcSdI"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTNH"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTPH"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcECH"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcSdH"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTNHi"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTPHi"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcECHi"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcSdHi"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTNDe"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTPDe"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcECDe"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcSdDe"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTNFr"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcTPFr"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcECFr"
                pFieldsEdit.AddField(pFieldEdit)
            End With
            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeSingle
                .Name = "pcSdFr"
                pFieldsEdit.AddField(pFieldEdit)
            End With

            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                ' Sumr_TNR and Sumr_TPR are copied unchanged by Upd_table from the HydroEdge
                ' fields of the same names.
                .Name = "Sumr_TNR"
                pFieldsEdit.AddField(pFieldEdit)
            End With

            pFieldEdit = New Field
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "Sumr_TPR"
                pFieldsEdit.AddField(pFieldEdit)
            End With

            ' Set as an absolute position, matching the absolute positions used by the copy loop
            ' below.
            m_application.StatusBar.ProgressBar.Position = 10

            Dim pFields As IFields = pFieldsEdit

            Dim pCFs As String = ""
            ' OpenFromFile with a window handle of 0 opens the workspace without showing any
            ' dialog.
            Dim pWorkspaceFactory As IWorkspaceFactory = New FileGDBWorkspaceFactory
            Dim pFeatureWS As IFeatureWorkspace
            pFeatureWS = CType(pWorkspaceFactory.OpenFromFile(w_path, 0), IFeatureWorkspace) ' Explicit Cast
            ' No CLSID, extension CLSID or configuration keyword is given, so the geodatabase
            ' creates a plain table with its default settings.
            pTable = pFeatureWS.CreateTable(ts_name, pFields, Nothing, Nothing, pCFs)

            '  add indexes
            Dim pIndex As IIndex
            Dim pFieldsEdit1 As IFieldsEdit
            Dim pIndexEdit As IIndexEdit
            'Create a fields collection
            pFieldsEdit1 = New Fields
            'Add the index fields to the collection
            pFieldEdit = New Field
            ' An index takes its own fields collection, whose field must match the table column in
            ' name and type, so NZREACH is described again here as a Double.
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeDouble
                .Name = "NZREACH"
                pFieldsEdit1.AddField(pFieldEdit)
            End With

            pFields = pFieldsEdit1
            'Instantiate the index
            pIndex = New ESRI.ArcGIS.Geodatabase.Index
            ' pIndexEdit is the editing interface on the same Index object, so setting Fields,
            ' Name and IsAscending through it configures pIndex before AddIndex attaches it to the
            ' table.
            pIndexEdit = pIndex
            'Add the index fields to the index
            pIndexEdit.Fields = pFields
            'Set other necessary properties
            pIndexEdit.Name = "NZREACH"
            pIndexEdit.IsAscending = True
            'add to table index
            pTable.AddIndex(pIndex)

            'Create a fields collection
            pFieldsEdit1 = New Fields
            'Add the index fields to the collection
            pFieldEdit = New Field
            ' Second index, built the same way for the integer HYDSEQ column; each index is named
            ' after its column.
            With pFieldEdit
                .Type = esriFieldType.esriFieldTypeInteger
                .Name = "HYDSEQ"
                pFieldsEdit1.AddField(pFieldEdit)
            End With

            pFields = pFieldsEdit1
            'Instantiate the index
            pIndex = New ESRI.ArcGIS.Geodatabase.Index
            pIndexEdit = pIndex
            'Add the index fields to the index
            pIndexEdit.Fields = pFields
            'Set other necessary properties
            pIndexEdit.Name = "HYDSEQ"
            pIndexEdit.IsAscending = True
            'add to table index
            pTable.AddIndex(pIndex)

            m_application.StatusBar.ProgressBar.Position = 15
            Dim vLayerNum As Short
            Dim pFeatureLayer As IGeoFeatureLayer
            Dim vCount As Integer
            Dim vIndex As Integer
            Dim pRowBuffer As IRowBuffer
            ' These are Short, which limits field positions and the zeroing counter to 32767; the
            ' table built above has under a hundred fields.
            Dim StartValue As Short
            Dim CheckValue As Short
            Dim CatValue As Short
            Dim pRow As IRow
            Dim lyr_name1 As String
            ' progvalue is also Short and ranges from 0 to 74 in the copy loop, so the bar
            ' position it sets stays between 15 and 89.
            Dim progvalue As Short

            lyr_name1 = "catchment"
            ' The result of GetLayerByNumber is used directly as an index into pMap.Layer, so the
            ' name must match a layer in the focus map.
            vLayerNum = GetLayerByNumber(pMap, lyr_name1)
            pFeatureLayer = pMap.Layer(vLayerNum)
            'remove all table joins
            pDisRelClass = CType(pMap.Layer(vLayerNum), IFeatureLayer)
            ' This is read as (RelationshipClass Is Nothing) = False, so the join is removed only
            ' when the layer has one.
            If pDisRelClass.RelationshipClass Is Nothing = False Then
                'remove the relationship
                pDisRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
            End If
            Dim pTable2 As ITable
            ' A feature layer also exposes ITable, so rows are read through the layer; vCount is
            ' the total number of rows, used to scale the 75-point progress span.
            pTable2 = pFeatureLayer
            vCount = pTable2.RowCount(Nothing)
            ' The search cursor recycles its row object, which works here because both values are
            ' copied out before the next NextRow. The insert cursor buffers rows, so the Flush
            ' after the loop is what writes the last batch.
            pCursor = pTable2.Search(Nothing, True)
            pInsertCursor = pTable.Insert(True)
            pRow = pCursor.NextRow
            vIndex = 0
            While Not (pRow Is Nothing)
                ' vIndex counts the rows already done, so the first row gives 0. Example: with
                ' vCount = 400 and vIndex = 80, Int(80 / 400 * 75) = 15, a multiple of 5, so the
                ' bar moves to 30; at vIndex = 81 the value is Int(15.1875) = 15 again and the
                ' position is set to 30 once more.
                progvalue = CShort(Int(vIndex / vCount * 75))
                If (progvalue Mod 5 = 0) Then
                    m_application.StatusBar.ProgressBar.Position = progvalue + 15
                End If
                vIndex = vIndex + 1
                ' A new buffer is created for each row from the new table, so its field positions
                ' are those of pTable.
                pRowBuffer = pTable.CreateRowBuffer
                With pRowBuffer
                    ' Starts at index 3 to skip the object ID, NZREACH and HYDSEQ in the order
                    ' they were added above; the object ID is not writable and the other two are
                    ' filled next, so every remaining column starts at 0 rather than null.
                    For CheckValue = 3 To pRowBuffer.Fields.FieldCount - 1
                        .Value(CheckValue) = 0
                    Next
                    'copy over required items
                    CatValue = pRow.Fields.FindField("NZREACH")
                    StartValue = pTable.Fields.FindField("NZREACH")
                    .Value(StartValue) = pRow.Value(CatValue)
                    CatValue = pRow.Fields.FindField("HYDSEQ")
                    StartValue = pTable.Fields.FindField("HYDSEQ")
                    .Value(StartValue) = pRow.Value(CatValue)
                End With
                pInsertCursor.InsertRow(pRowBuffer)
                pRow = pCursor.NextRow
            End While
            ' Flush writes any rows still buffered by the insert cursor; an error from a buffered
            ' insert is raised here and goes to Err_Handler.
            pInsertCursor.Flush()
            pCursor.Flush()
            ' Each cursor is released and then set to Nothing, so a later error that reaches
            ' Err_Handler passes Nothing rather than an already released cursor.
            ReleaseCursor(pInsertCursor)
            pInsertCursor = Nothing
            ReleaseCursor(pCursor)
            pCursor = Nothing
        Else
            ' No sets g_abort and leaves without touching the table. Yes does not drop or recreate
            ' it: the existing rows stay, and Upd_table rewrites the land-use and preset columns
            ' of the rows it can match.
            If MessageBox.Show("Table exists, YES to overwrite, NO to cancel", " ", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                g_abort = True
                m_application.StatusBar.ProgressBar.Hide()
                Exit Sub
            End If
            g_abort = False
        End If

        ' GC.Collect lets the runtime reclaim the released cursor and row wrappers before
        ' Upd_table opens its own cursors on the same geodatabase.
        m_application.StatusBar.ProgressBar.Hide()
        GC.Collect()
        pDisRelClass = Nothing

        If g_abort = True Then Exit Sub

        ' Upd_table reads the scenario name from TextBox2 again, so the box must be cleared only
        ' after it returns. Upd_table shows its own errors and sets g_abort, so a failed update
        ' skips LoopTables and the clearing below.
        Upd_table()
        If g_abort = True Then Exit Sub

        ' LoopTables receives the layer name and ComboBox1; an error raised inside it that it does
        ' not handle itself comes back to Err_Handler below.
        LoopTables("catchment", m_frm.ComboBox1)
        m_frm.TextBox2.Text = ""
        ' Left False after a complete run, so the next run starts clean even if other code reads
        ' g_abort in between.
        g_abort = False
        Exit Sub
Err_Handler:
        ' Reports the error text, releases whichever cursors are open, hides the progress bar and
        ' sets g_abort so any caller that reads it sees that the run failed.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Creating Table")
        ReleaseCursor(pInsertCursor)
        ReleaseCursor(pCursor)
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True
    End Sub
    ''' <summary>
    ''' Fills an existing scenario table from the HydroEdge reaches. It reads every reach with
    ''' NZREACH &gt; 0 into arrays, sorts the HYDSEQ keys, then for each scenario row finds the
    ''' reach with the same HYDSEQ and writes its land use, its load and summary values, and the
    ''' fixed preset columns.
    ''' </summary>
    Private Sub Upd_table()
        '************************************************************************************

        'copies the land use of the river network into the scenario table

        '************************************************************************************
        Dim pMap As ESRI.ArcGIS.Carto.IMap = CType(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        Dim pActiveView As IActiveView
        pActiveView = CType(pMap, IActiveView)
        ' Each array has indices 0 to 95000. Reaches are stored from index 1, so up to 95000
        ' reaches fit; one more raises an index error that goes to Err_Handler. Slot 0 is never
        ' written by the read loop.
        Dim pdairy(95000), pintensiv(95000), phill(95000), phigh(95000) As Double
        Dim pdeer(95000), ppast_oth_a(95000), pungr_past(95000), py_tuss(95000) As Double
        Dim tussock_dairy As Double, tussock_deer As Double, tussock_int As Double
        Dim tussock_hill As Double, tussock_high As Double, tussock_ungr As Double, tussock_oth_a As Double
        ' pyx and pHYDSEQ are Integer arrays, so HYDSEQ values read from the reach features are
        ' converted to Integer when stored.
        Dim pyx(95000), pHYDSEQ(95000) As Integer, cnt(95000) As Double
        Dim plc_exotic(95000), plc_native(95000), plc_scrub(95000), plc_other(95000), plc_urban(95000) As Double
        Dim pmaize(95000), ponions(95000), ppotatoes(95000), pkiwifruit(95000), papples(95000), pgrapes(95000) As Double
        Dim Imp_loadN(95000), Imp_loadP(95000) As Double
        Dim Sumr_TNR(95000), Sumr_TPR(95000) As Double
        Dim stRowsTotal As Integer
        Dim stRow1 As Integer

        Dim SceneTable As ITable

        On Error GoTo Err_Handler
        Dim pFact As New SetClass
        Dim pMemFact As New MemoryRelationshipClassFactory
        g_sceneName = m_frm.TextBox2.Text
        Dim ts_name As String = g_sceneName

        ' check scenario table exists
        Dim pFLayername As String = "catchment"
        Dim pFGLayer As ILayer = Nothing
        Dim idx As Integer
        For idx = 0 To pMap.LayerCount - 1
            If pMap.Layer(idx).Name = pFLayername Then
                pFGLayer = pMap.Layer(idx)
                Exit For
            End If
        Next idx
        ' Same lookup as in Create_table: the scenario table is opened from the catchment layer's
        ' workspace, not from the workspace of the HydroEdge layer.
        Dim w_path As String = DirectCast(pFGLayer, IDataset).Workspace.PathName
        Dim pWorkspaceFactory As IWorkspaceFactory = New FileGDBWorkspaceFactory
        Dim pFeatureWS As IFeatureWorkspace
        pFeatureWS = CType(pWorkspaceFactory.OpenFromFile(w_path, 0), IFeatureWorkspace) ' Explicit Cast
        SceneTable = pFeatureWS.OpenTable(ts_name)

        ' Setting g_abort here makes Create_table return before LoopTables and before the name box
        ' is cleared.
        If SceneTable Is Nothing Then
            MsgBox("Scenario does not exist..create one")
            g_abort = True
            Exit Sub    'table does not exist
        End If
        Dim pStPrWin As ESRI.ArcGIS.esriSystem.IStepProgressor
        pStPrWin = m_application.StatusBar.ProgressBar
        With pStPrWin
            .Message = "Fetching data for update..."
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 10
            .Position = 0
            .Show()
        End With

        Dim retProgress As Short
        '***********************************************************************************************************
        'THERE IS A DISCREPENCY IN MAF & LCDB on the  division of various tussock classes, MAF conversion     ***
        'looses 'low producing tussock', therefore land cover ends up being bigger but this is not an error
        '***********************************************************************************************************

        Dim vLayerNum As Short
        Dim pFeatureLayer As IGeoFeatureLayer
        Dim pfLayer As IFeatureLayer

            ' pDisRelClass is the HydroEdge layer seen through its join interface; it is set from
            ' pfLayer below.
            Dim pDisRelClass As ESRI.ArcGIS.Carto.IDisplayRelationshipClass
            Dim vCount As Integer
            Dim pQueryFilter As IQueryFilter
            Dim pEdgeCursor As ICursor
            Dim pEdgeFeature As IFeature
            Dim selectionSet As ISelectionSet
            Dim nReaches As Integer
            Dim rowIdx As Integer
            Dim pRow As IRow

            ' The reach layer is found by the name HydroEdge, and its position indexes pMap.Layer
            ' twice, once as a geo feature layer and once as a feature layer.
            vLayerNum = GetLayerByNumber(pMap, "HydroEdge")
            pFeatureLayer = pMap.Layer(vLayerNum)

            Dim fclass As IFeatureClass
            pfLayer = pMap.Layer(vLayerNum)
            pDisRelClass = pfLayer
            'remove all table joins
            pDisRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
            fclass = pfLayer.FeatureClass

            ' This first count covers all features and is replaced by the selection count below,
            ' which is the number of reaches the loop reads and the divisor for its progress.
            vCount = fclass.FeatureCount(Nothing)
            pQueryFilter = New QueryFilter
            pQueryFilter.WhereClause = "NZREACH > 0"
            pEdgeCursor = Nothing
            ' Select builds an ID set of the features with NZREACH > 0, and Search on that set
            ' with the same filter hands back a non-recycling cursor through pEdgeCursor, passed
            ' by reference.
            selectionSet = fclass.Select(pQueryFilter, ESRI.ArcGIS.Geodatabase.esriSelectionType.esriSelectionTypeIDSet, ESRI.ArcGIS.Geodatabase.esriSelectionOption.esriSelectionOptionNormal, Nothing)
            selectionSet.Search(pQueryFilter, False, pEdgeCursor)
            vCount = selectionSet.Count
            'assign codes for catchment land use for col 9-22
            nReaches = 0
            ' nReaches counts the reaches read; after the loop slots 1 to nReaches are filled, and
            ' that count is passed to the sort and to BinarySearch.
            pEdgeFeature = pEdgeCursor.NextRow
            While Not pEdgeFeature Is Nothing
                nReaches += 1
                ' nReaches is incremented before this, so the last reach gives 100. Example: 1 of 1000
                ' gives Int(0.1) = 0.
                retProgress = CShort(Int(nReaches / vCount * 100))
                If retProgress Mod 5 = 0 Then
                    m_application.StatusBar.ProgressBar.Position = retProgress
                End If
                ' pyx starts as the identity map from each slot to itself, so after the sort it
                ' can lead from a sorted HYDSEQ position back to the slot holding that reach's
                ' values.
                pyx(nReaches) = nReaches
                ' Each field is found by name on every reach. A field missing from HydroEdge gives
                ' -1 and an error, and a null value cannot be converted to these numeric arrays;
                ' both end in Err_Handler with the partial read discarded.
                pHYDSEQ(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("HYDSEQ"))
                pdairy(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("DAIRY"))
                pintensiv(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("INTENSIV"))
                phill(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("HILL"))
                phigh(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("HIGH"))
                pdeer(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("DEER"))
                ppast_oth_a(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("PAST_OTH_A"))
                pmaize(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("MAIZE"))
                ponions(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("ONIONS"))
                ppotatoes(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("POTATOES"))
                pkiwifruit(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("KIWIFRUIT"))
                papples(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("APPLES"))
                pgrapes(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("GRAPES"))
                plc_exotic(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("LC_EXOTIC"))
                plc_native(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("LC_NATIVE"))
                plc_scrub(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("LC_SCRUB"))
                plc_urban(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("LC_URBAN"))
                ' The seven tussock values are per-reach temporaries; only their sum is kept, in
                ' py_tuss.
                tussock_dairy = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("TUSS_DAIRY"))
                tussock_deer = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("TUSS_DEER"))
                tussock_int = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("TUSS_INT"))
                tussock_hill = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("TUSS_HILL"))
                tussock_high = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("TUSS_HIGH"))
                tussock_ungr = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("TUSS_UNGR"))
                tussock_oth_a = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("TUSS_OTH_A"))
                pungr_past(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("PAST_UNGR"))
                Imp_loadN(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("Imp_loadN"))
                Imp_loadP(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("Imp_loadP"))
                Sumr_TNR(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("Sumr_TNR"))
                Sumr_TPR(nReaches) = pEdgeFeature.Value(pEdgeFeature.Fields.FindField("Sumr_TPR"))
                ' Example: tussock values 1, 0, 2, 0, 0, 3.5 and 0 give py_tuss = 6.5 for that
                ' reach.
                py_tuss(nReaches) = tussock_dairy + tussock_deer + tussock_int + tussock_hill + tussock_high + tussock_ungr + tussock_oth_a
                pEdgeFeature = pEdgeCursor.NextRow
            End While
            'set up query
            pEdgeFeature = Nothing
            ' Only pHYDSEQ and pyx are handed to the sort, so every land-use array keeps its read
            ' order and the update loop reaches it through pyx at the position BinarySearch
            ' returns; BinarySearch depends on this sort having run first.
            SortOIDsByVal(pHYDSEQ, pyx, nReaches, True)

            Dim pQueryFilter1 As IQueryFilter
            pQueryFilter1 = New QueryFilter
            ' OID >= 0 matches every row; the same filter gives the row count for progress and the
            ' rows for the update cursor.
            pQueryFilter1.WhereClause = "OID >= 0"
            Dim pUpdateCursor As ICursor
            vCount = SceneTable.RowCount(pQueryFilter1)
            ' Non-recycling update cursor; every row it returns is written back with UpdateRow,
            ' whether or not a reach was matched.
            pUpdateCursor = SceneTable.Update(pQueryFilter1, False)
            Dim dairy_idx As Integer
            Dim sbintens_idx As Integer
            Dim sbhill_idx As Integer
            Dim sbhigh_idx As Integer
            Dim deer_idx As Integer
            Dim other_anim_idx As Integer
            Dim maize_idx As Integer
            Dim onions_idx As Integer
            Dim potatoes_idx As Integer
            Dim kiwifruit_idx As Integer
            Dim apples_idx As Integer
            Dim grapes_idx As Integer
            Dim plantation_for_idx As Integer
            Dim natural_for_idx As Integer
            Dim scrub_idx As Integer
            Dim urban_idx As Integer
            Dim tussock_idx As Integer
            Dim ungr_past_idx As Integer
            Dim imp_loadN_idx As Integer
            Dim imp_loadP_idx As Integer
            Dim hydseq_idx As Integer
            Dim SRdairy_idx As Integer
            Dim SRsheep_idx As Integer
            Dim SRbeef_idx As Integer
            Dim SRdeer_idx As Integer
            Dim pcTND_idx As Integer
            Dim pcTPD_idx As Integer
            Dim pcECD_idx As Integer
            Dim pcSdD_idx As Integer
            Dim pcTNI_idx As Integer
            Dim pcTPI_idx As Integer
            Dim pcECI_idx As Integer
            Dim pcSdI_idx As Integer
            Dim pcTNH_idx As Integer
            Dim pcTPH_idx As Integer
            Dim pcECH_idx As Integer
            Dim pcSdH_idx As Integer
            Dim pcTNHi_idx As Integer
            Dim pcTPHi_idx As Integer
            Dim pcECHi_idx As Integer
            Dim pcSdHi_idx As Integer
            Dim pcTNDe_idx As Integer
            Dim pcTPDe_idx As Integer
            Dim pcECDe_idx As Integer
            Dim pcSdDe_idx As Integer
            Dim pcTNFr_idx As Integer
            Dim pcTPFr_idx As Integer
            Dim pcECFr_idx As Integer
            Dim pcSdFr_idx As Integer
            Dim Sumr_TNR_idx As Integer
            Dim Sumr_TPR_idx As Integer

            ' Positions are found once on the cursor's fields. A name missing from the scenario
            ' table gives -1, and writing to it raises an error into Err_Handler; tables built by
            ' Create_table have every one of these columns.
            dairy_idx = pUpdateCursor.Fields.FindField("DAIRY")
            sbintens_idx = pUpdateCursor.Fields.FindField("SBINTEN")
            sbhill_idx = pUpdateCursor.Fields.FindField("SBHILL")
            sbhigh_idx = pUpdateCursor.Fields.FindField("SBHIGH")
            deer_idx = pUpdateCursor.Fields.FindField("DEER")
            other_anim_idx = pUpdateCursor.Fields.FindField("OTHER_ANIM")
            maize_idx = pUpdateCursor.Fields.FindField("MAIZE")
            onions_idx = pUpdateCursor.Fields.FindField("ONIONS")
            potatoes_idx = pUpdateCursor.Fields.FindField("POTATOES")
            kiwifruit_idx = pUpdateCursor.Fields.FindField("KIWIFRUIT")
            apples_idx = pUpdateCursor.Fields.FindField("APPLES")
            grapes_idx = pUpdateCursor.Fields.FindField("GRAPES")
            plantation_for_idx = pUpdateCursor.Fields.FindField("PLANT_FOR")
            natural_for_idx = pUpdateCursor.Fields.FindField("NAT_FOR")
            scrub_idx = pUpdateCursor.Fields.FindField("SCRUB")
            urban_idx = pUpdateCursor.Fields.FindField("URBAN")
            tussock_idx = pUpdateCursor.Fields.FindField("TUSSOCK")
            ungr_past_idx = pUpdateCursor.Fields.FindField("UNGR_PAST")
            imp_loadN_idx = pUpdateCursor.Fields.FindField("Imp_loadN")
            imp_loadP_idx = pUpdateCursor.Fields.FindField("Imp_loadP")
            hydseq_idx = pUpdateCursor.Fields.FindField("HYDSEQ")
            SRdairy_idx = pUpdateCursor.Fields.FindField("SRdairy")
            SRsheep_idx = pUpdateCursor.Fields.FindField("SRsheep")
            SRbeef_idx = pUpdateCursor.Fields.FindField("SRbeef")
            SRdeer_idx = pUpdateCursor.Fields.FindField("SRdeer")
            pcTND_idx = pUpdateCursor.Fields.FindField("pcTND")
            pcTPD_idx = pUpdateCursor.Fields.FindField("pcTPD")
            pcECD_idx = pUpdateCursor.Fields.FindField("pcECD")
            pcSdD_idx = pUpdateCursor.Fields.FindField("pcSdD")
            pcTNI_idx = pUpdateCursor.Fields.FindField("pcTNI")
            pcTPI_idx = pUpdateCursor.Fields.FindField("pcTPI")
            pcECI_idx = pUpdateCursor.Fields.FindField("pcECI")
            pcSdI_idx = pUpdateCursor.Fields.FindField("pcSdI")
            pcTNH_idx = pUpdateCursor.Fields.FindField("pcTNH")
            pcTPH_idx = pUpdateCursor.Fields.FindField("pcTPH")
            pcECH_idx = pUpdateCursor.Fields.FindField("pcECH")
            pcSdH_idx = pUpdateCursor.Fields.FindField("pcSdH")
            pcTNHi_idx = pUpdateCursor.Fields.FindField("pcTNHi")
            pcTPHi_idx = pUpdateCursor.Fields.FindField("pcTPHi")
            pcECHi_idx = pUpdateCursor.Fields.FindField("pcECHi")
            pcSdHi_idx = pUpdateCursor.Fields.FindField("pcSdHi")
            pcTNDe_idx = pUpdateCursor.Fields.FindField("pcTNDe")
            pcTPDe_idx = pUpdateCursor.Fields.FindField("pcTPDe")
            pcECDe_idx = pUpdateCursor.Fields.FindField("pcECDe")
            pcSdDe_idx = pUpdateCursor.Fields.FindField("pcSdDe")
            pcTNFr_idx = pUpdateCursor.Fields.FindField("pcTNFr")
            pcTPFr_idx = pUpdateCursor.Fields.FindField("pcTPFr")
            pcECFr_idx = pUpdateCursor.Fields.FindField("pcECFr")
            pcSdFr_idx = pUpdateCursor.Fields.FindField("pcSdFr")
            Sumr_TNR_idx = pUpdateCursor.Fields.FindField("Sumr_TNR")
            Sumr_TPR_idx = pUpdateCursor.Fields.FindField("Sumr_TPR")

            ' Progress restarts at 0 for the update pass under a new message.
            With m_application.StatusBar.ProgressBar
                .Message = "Updating Scenario..."
                .MaxRange = 100
                .MinRange = 0
                .StepValue = 10
                .Position = 0
                .Show()
            End With

            rowIdx = 0
            pRow = pUpdateCursor.NextRow
            While Not (pRow Is Nothing)
                rowIdx += 1
                ' rowIdx is incremented first, so the last row gives 100. Example: with vCount =
                ' 2000, row 100 gives Int(5) = 5 and moves the bar; row 101 gives Int(5.05) = 5
                ' and sets the same position again.
                retProgress = CShort(Int(rowIdx / vCount * 100))
                If (retProgress Mod 5 = 0) Then
                    m_application.StatusBar.ProgressBar.Position = retProgress
                End If
                ' The scenario row's HYDSEQ is the only lookup key; NZREACH is not used for
                ' matching, so a correct match depends on HYDSEQ being distinct across the reaches
                ' read.
                Dim HYD_vl As Integer = pRow.Value(hydseq_idx)
                ' BinarySearch gives a position in the sorted keys, and pyx at that position gives
                ' the read-order slot. For example, if reaches read with HYDSEQ 30, 10 and 20 fill
                ' slots 1 to 3 and the sort leaves pHYDSEQ as 10, 20, 30 with pyx as 2, 3, 1, a
                ' row with HYDSEQ 20 finds position 2 and takes its values from slot 3.
                stRow1 = BinarySearch(pHYDSEQ, HYD_vl, nReaches)
                stRowsTotal = pyx(stRow1)
                ' A slot of 0 or less skips the copy; such rows still pass through UpdateRow
                ' unchanged, keeping zeros in a new table or their earlier values in an
                ' overwritten one.
                If stRowsTotal > 0 Then
                    'copy values to table
                    pRow.Value(dairy_idx) = pdairy(stRowsTotal)
                    ' Reach field names differ from the scenario column names here: INTENSIV,
                    ' HILL, HIGH and PAST_OTH_A feed SBINTEN, SBHILL, SBHIGH and OTHER_ANIM, and
                    ' LC_EXOTIC and LC_NATIVE below feed PLANT_FOR and NAT_FOR.
                    pRow.Value(sbintens_idx) = pintensiv(stRowsTotal)
                    pRow.Value(sbhill_idx) = phill(stRowsTotal)
                    pRow.Value(sbhigh_idx) = phigh(stRowsTotal)
                    pRow.Value(deer_idx) = pdeer(stRowsTotal)
                    pRow.Value(other_anim_idx) = ppast_oth_a(stRowsTotal)
                    pRow.Value(maize_idx) = pmaize(stRowsTotal)
                    pRow.Value(onions_idx) = ponions(stRowsTotal)
                    pRow.Value(potatoes_idx) = ppotatoes(stRowsTotal)
                    pRow.Value(kiwifruit_idx) = pkiwifruit(stRowsTotal)
                    pRow.Value(apples_idx) = papples(stRowsTotal)
                    pRow.Value(grapes_idx) = pgrapes(stRowsTotal)
                    pRow.Value(plantation_for_idx) = plc_exotic(stRowsTotal)
                    pRow.Value(natural_for_idx) = plc_native(stRowsTotal)
                    pRow.Value(scrub_idx) = plc_scrub(stRowsTotal)
                    pRow.Value(urban_idx) = plc_urban(stRowsTotal)
                    ' TUSSOCK receives the seven-column sum built in the read loop rather than any
                    ' single reach field.
                    pRow.Value(tussock_idx) = py_tuss(stRowsTotal)
                    pRow.Value(ungr_past_idx) = pungr_past(stRowsTotal)
                    pRow.Value(imp_loadN_idx) = Imp_loadN(stRowsTotal)
                    pRow.Value(imp_loadP_idx) = Imp_loadP(stRowsTotal)

                    ' Every matched row is reset to the same presets, so overwriting a scenario
                    ' replaces any stocking-rate or percentage values already stored in it.
                    pRow.Value(SRdairy_idx) = 100
                    pRow.Value(SRsheep_idx) = 100
                    pRow.Value(SRbeef_idx) = 100
                    pRow.Value(SRdeer_idx) = 100
                    pRow.Value(pcTND_idx) = 100
                    pRow.Value(pcTPD_idx) = 100
                    pRow.Value(pcECD_idx) = 100
                    pRow.Value(pcTNI_idx) = 100
                    pRow.Value(pcTPI_idx) = 100
                    pRow.Value(pcECI_idx) = 100
                    pRow.Value(pcTNH_idx) = 100
                    pRow.Value(pcTPH_idx) = 100
                    pRow.Value(pcECH_idx) = 100
                    pRow.Value(pcTNHi_idx) = 100
                    pRow.Value(pcTPHi_idx) = 100
                    pRow.Value(pcECHi_idx) = 100
                    pRow.Value(pcTNDe_idx) = 100
                    pRow.Value(pcTPDe_idx) = 100
                    pRow.Value(pcECDe_idx) = 100
                    pRow.Value(pcSdD_idx) = 100
                    pRow.Value(pcSdI_idx) = 100
                    pRow.Value(pcSdH_idx) = 100
                    pRow.Value(pcSdHi_idx) = 100
                    pRow.Value(pcSdDe_idx) = 100
                    ' The four Fr columns get the fixed values 0, 2.6, 0 and 0 instead of 100;
                    ' changing them changes the starting state of every new or overwritten
                    ' scenario.
                    pRow.Value(pcTNFr_idx) = 0
                    pRow.Value(pcTPFr_idx) = 2.6
                    pRow.Value(pcECFr_idx) = 0
                    pRow.Value(pcSdFr_idx) = 0
                    ' The two summary values come from the same matched slot as the land use, so
                    ' the whole row describes one reach.
                    pRow.Value(Sumr_TNR_idx) = Sumr_TNR(stRowsTotal)
                    pRow.Value(Sumr_TPR_idx) = Sumr_TPR(stRowsTotal)
                End If
                pUpdateCursor.UpdateRow(pRow)
                pRow = pUpdateCursor.NextRow
            End While
            ' Flush commits the cursor's pending row updates before the cursor is released.
            pUpdateCursor.Flush()
            ReleaseCursor(pUpdateCursor)
            pUpdateCursor = Nothing

            ' Add_StdTable receives the opened scenario table only after every row has been
            ' written; the success message follows it.
            Add_StdTable(SceneTable)
            MsgBox("Scenario table Created & Updated")
            m_application.StatusBar.ProgressBar.Hide()
            ' The edge cursor is not released explicitly; GC.Collect lets the runtime reclaim it
            ' and the other COM wrappers before control returns to Create_table.
            GC.Collect()
            pEdgeFeature = Nothing
            Exit Sub

' g_abort is set here, as in the missing-table path above, so Create_table stops after an update
' error.
Err_Handler:
            MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Updating Table")
            g_abort = True
            ' pUpdateCursor is still Nothing when the error came before the update cursor was
            ' opened, and is passed as it stands.
            ReleaseCursor(pUpdateCursor)
            ' Shows pHYDSEQ(nReaches). During the read loop this is the HYDSEQ of the reach being read,
            ' or 0 if reading HYDSEQ itself failed. After the sort it is whatever the sort left in
            ' the last slot.
            MsgBox(Str(pHYDSEQ(nReaches)))

            ' The progress bar is hidden on this path as on the success path, so a failed update
            ' does not leave it showing.
            m_application.StatusBar.ProgressBar.Hide()

    End Sub

End Class
