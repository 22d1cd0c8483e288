' Builds a scenario table in the file geodatabase that holds the map's "catchment" layer, then
' fills it with starting values for each reach. Create_table takes the scenario name from the
' form's TextBox2. It defines and creates the table with indexes on NZREACH and HYDSEQ, then
' inserts one zeroed row per catchment feature that carries only that feature's NZREACH and
' HYDSEQ. It then calls Upd_table, which reads land-use and load attributes from the "HydroEdge"
' layer into arrays, sorts them by HYDSEQ and writes them into the matching scenario rows with
' fixed scaling defaults. Both methods share m_application, m_frm and the globals g_sceneName and
' g_abort, and both report progress on the status bar.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.esriSystem
Imports System.IO
Imports System.Windows.Forms


''' <summary>
''' Holds the application reference and the calling menu form. Create_table is the only public entry
''' point and it drives Upd_table, which relies on Create_table having already set m_application.
''' </summary>
Public Class clsCreate

    ''' <summary>
    ''' Assigned at the start of Create_table and read again by Upd_table, so it stays Nothing until
    ''' Create_table has run once.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' Supplies the scenario name from TextBox2 and the ComboBox1 that is refreshed after a
    ''' successful run.
    ''' </summary>
    Private m_frm As CluesMenu

    ''' <summary>
    ''' With Option Strict Off, the passed Form is converted to CluesMenu at this assignment, so a
    ''' form of any other type fails here with a cast error.
    ''' </summary>
    Public Sub New(ByRef p_form As Form)
        m_frm = p_form
    End Sub

    ''' <summary>
    ''' Runs the whole scenario set-up: it finds the catchment layer's workspace, creates the table
    ''' if it is absent, seeds it with one row per catchment feature, then hands over to Upd_table.
    ''' On success the combo box is refreshed and the name box cleared. After a trapped failure, a
    ''' No answer or a failed update, g_abort is left True for the caller.
    ''' </summary>
    Public Sub Create_table()

        m_application = My.ArcMap.Application

        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document

        Dim pMap As IMap
        pMap = pMxDoc.FocusMap

        Dim pAV As IActiveView
        pAV = pMap

        ' Errors raised from here on jump to L0; the document and map lookups above sit outside
        ' the handler.
        On Error GoTo L0

        ' g_sceneName is global, and Upd_table reads TextBox2 again, so the box must keep the same
        ' text until Upd_table has run; it is cleared only after that call.
        g_sceneName = m_frm.TextBox2.Text
        Dim scenario As String
        scenario = g_sceneName

        ' Reset for this run so that a True left by an earlier failure does not stop the steps
        ' below.
        g_abort = False

        Dim sPath As String
        Dim sCatchLayerName As String


        Dim pGeoDs As IDataset
        Dim y As Integer
        Dim pCatchmentLayer As ILayer

        sCatchLayerName = "catchment"

        ' Matches the layer name exactly and takes the first match. If no layer is named
        ' "catchment", pCatchmentLayer stays Nothing and reading its workspace below raises an
        ' error that is handled at L0.
        For y = 0 To pMap.LayerCount - 1
            If pMap.Layer(y).Name = sCatchLayerName Then
                pCatchmentLayer = pMap.Layer(y)
                Exit For
            End If
        Next


        pGeoDs = pCatchmentLayer
        Dim pWorkspace As IWorkspace
        pWorkspace = pGeoDs.Workspace

        ' The table is created in, and later opened from, this workspace path, so the catchment
        ' layer decides where every scenario table is stored.
        sPath = pWorkspace.PathName

        ' The bar runs from 0 to 100: it reaches 10 after the field list is built, 15 after the
        ' indexes, and moves between 15 and 90 while rows are copied.
        Dim pStepProgressor As IStepProgressor = m_application.StatusBar.ProgressBar
        pStepProgressor.Message = "Creating Scenario..."
        pStepProgressor.MaxRange = 100
        pStepProgressor.MinRange = 0
        pStepProgressor.StepValue = 10
        pStepProgressor.Position = 0
        pStepProgressor.Show()


        Dim pTable As ITable
        pTable = Nothing

        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pFeatureLayer As IFeatureLayer
        Dim pDisRel As IDisplayRelationshipClass

        Dim bScenarioTableExists As Boolean
        ' The branch below depends on this result: False creates and seeds a new table, while True
        ' asks whether to continue with the existing one.
        bScenarioTableExists = CheckGdbTableExists(sPath, scenario)

        Dim pFull_Path As String
        pFull_Path = sPath & "\" & scenario

        If bScenarioTableExists = False Then

            'define the fields for the new table
            Dim pFieldEdit As IFieldEdit
            ' Every column below repeats one pattern: a new Field object, its type and name, an
            ' optional alias for display, then AddField, so each AddField receives its own object.
            ' Code in this class finds columns by Name and never by alias, so renaming a Name
            ' breaks the FindField lookups that use it.
            pFieldEdit = New Field
            ' The OID column is added first, with NZREACH and HYDSEQ next, which is why the
            ' seeding loop below starts zeroing at position 3.
            pFieldEdit.Type = esriFieldType.esriFieldTypeOID
            pFieldEdit.Name = "OID"

            Dim pFieldsEdit As IFieldsEdit
            pFieldsEdit = New fields
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "NZREACH"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
            pFieldEdit.Name = "HYDSEQ"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "NLOAD"
            pFieldEdit.AliasName = "N load(t/y)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "PLOAD"
            pFieldEdit.AliasName = "P load(t/y)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "OVRNLOSS"
            pFieldEdit.AliasName = "N leach(kg)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "OVRPLOSS"
            pFieldEdit.AliasName = "P leach(kg)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "NYIELD"
            pFieldEdit.AliasName = "N cum.yield(kg/ha/y)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "PYIELD"
            pFieldEdit.AliasName = "P cum.yield(kg/ha/y)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "NCYIELD"
            pFieldEdit.AliasName = "N gen.yield(kg/ha/y)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "PCYIELD"
            pFieldEdit.AliasName = "P gen.yield(kg/ha/y)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "SED"
            pFieldEdit.AliasName = "Sediment load(kt/y)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "SEDYIELD"
            pFieldEdit.AliasName = "Sed. gen.yield(t/ha/y)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "NCONC"
            pFieldEdit.AliasName = "N conc.(mg/m3)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "PCONC"
            pFieldEdit.AliasName = "P conc.(mg/m3)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "ECOLI"
            pFieldEdit.AliasName = "peta E.coli per year"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "ECOLIYLD"
            pFieldEdit.AliasName = "E.coli gen.yield(peta/ha/y)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "OUTPUT"
            pFieldEdit.AliasName = "Revenue($)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "FTE"
            pFieldEdit.AliasName = "Total_FTE"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "OF_FTE"
            pFieldEdit.AliasName = "OnFarmFTE"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "FWE"
            pFieldEdit.AliasName = "Expenses($)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "CFS"
            pFieldEdit.AliasName = "Cash_surplus($)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "GDP"
            pFieldEdit.AliasName = "Total_GDP($)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "Foss_Fuel"
            pFieldEdit.AliasName = "Fossil_Fuel(J)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "Oth_Enrgy"
            pFieldEdit.AliasName = "Tot_Energy_use(J)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "Energy"
            pFieldEdit.AliasName = "Farm_Energy(J)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "Protein"
            pFieldEdit.AliasName = "Farm_Protein(kg protein)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "D_GHG"
            pFieldEdit.AliasName = "Direct_GHG(CO2 equiv kg)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "T_GHG"
            pFieldEdit.AliasName = "Total_GHG(CO2 equiv kg)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "Transp"
            pFieldEdit.AliasName = "Transport($)"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "RatesTx"
            pFieldEdit.AliasName = "Local_gov_rev($)"
            pFieldsEdit.AddField(pFieldEdit)

            ' DAIRY through UNGR_PAST, together with Imp_loadN and Imp_loadP, carry no alias and
            ' are filled by Upd_table from HydroEdge attributes, some of them under different
            ' source names, such as INTENSIV going into SBINTEN.
            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "DAIRY"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "SBINTEN"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "SBHILL"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "SBHIGH"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "DEER"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "OTHER_ANIM"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "MAIZE"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "ONIONS"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "POTATOES"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "KIWIFRUIT"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "APPLES"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "GRAPES"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "PLANT_FOR"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "NAT_FOR"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "SCRUB"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "URBAN"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "OTHER"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "TUSSOCK"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "UNGR_PAST"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "Irrig"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "srDairyX"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "srSheepX"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "srBeefX"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "srDeerX"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "Imp_loadN"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "Imp_loadP"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
            pFieldEdit.Name = "STRTREACH"
            pFieldsEdit.AddField(pFieldEdit)

            'Fields for STD Table
            pFieldEdit = New Field
            ' Upd_table sets these four columns to 100 on every matched row.
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "SRdairy"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "SRsheep"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "SRbeef"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "SRdeer"
            pFieldsEdit.AddField(pFieldEdit)


            ' The pc columns are Single, unlike the Double columns above. They come in groups of
            ' four that share a suffix, one group per land-use class, and Upd_table gives each
            ' group its starting values.
            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTND"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTPD"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcECD"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcSdD"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTNI"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTPI"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcECI"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcSdI"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTNH"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTPH"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcECH"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcSdH"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTNHi"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTPHi"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcECHi"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcSdHi"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTNDe"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTPDe"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcECDe"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcSdDe"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTNFr"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcTPFr"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcECFr"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeSingle
            pFieldEdit.Name = "pcSdFr"
            pFieldsEdit.AddField(pFieldEdit)

            ' Upd_table copies these straight from the HydroEdge fields of the same names.
            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "Sumr_TNR"
            pFieldsEdit.AddField(pFieldEdit)

            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "Sumr_TPR"
            pFieldsEdit.AddField(pFieldEdit)

            m_application.StatusBar.ProgressBar.Position = 10

            'create the database table with these new fields
            Dim pFields As IFields
            pFields = pFieldsEdit
            Dim pUidCLSID As UID
            ' Passing Nothing for both class IDs and an empty configuration keyword lets the
            ' geodatabase use its default table behaviour and storage.
            pUidCLSID = Nothing

            'Set workspace 
            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pGdbWorkspace As IWorkspace
            Dim pFWorkspace As IFeatureWorkspace
            ' The workspace is opened again through a file geodatabase factory using the catchment
            ' path, so the catchment layer has to be stored in a file geodatabase for CreateTable
            ' to succeed.
            pWorkspaceFact = New FileGDBWorkspaceFactory
            pGdbWorkspace = pWorkspaceFact.OpenFromFile(sPath, 0)

            pFWorkspace = pGdbWorkspace
            ' The scenario text becomes the table name; a name the geodatabase rejects raises an
            ' error that lands in L0.
            pTable = pFWorkspace.CreateTable(scenario, pFields, pUidCLSID, pUidCLSID, "")

            'Add index for the catchment number
            pFieldsEdit = New fields
            ' AddIndex takes its own Fields collection describing the indexed column, so a
            ' one-field set matching the table's NZREACH name and type is built just for the
            ' index.
            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
            pFieldEdit.Name = "NZREACH"
            pFieldsEdit.AddField(pFieldEdit)
            pFields = pFieldsEdit

            Dim pIndexC As IIndex
            pIndexC = New Index
            Dim pIndexEditC As IIndexEdit
            pIndexEditC = pIndexC
            With pIndexEditC
                .Fields = pFields
                .name = "NZREACH"
                .IsAscending = True
            End With

            pTable.AddIndex(pIndexC)

            ' The same steps repeat for HYDSEQ, which Upd_table later reads on every row to find
            ' the matching HydroEdge values.
            pFieldsEdit = New fields
            pFieldEdit = New Field
            pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
            pFieldEdit.Name = "HYDSEQ"
            pFieldsEdit.AddField(pFieldEdit)
            pFields = pFieldsEdit

            'Add index for the hydseq
            Dim pIndexH As IIndex
            pIndexH = New Index
            Dim pIndexEditH As IIndexEdit
            pIndexEditH = pIndexH
            With pIndexEditH
                .Fields = pFields
                .name = "HYDSEQ"
                .IsAscending = True
            End With

            pTable.AddIndex(pIndexH)

            m_application.StatusBar.ProgressBar.Position = 15


            'Let toggle the relationship off to process the displayed layer that doesn't include the relationship
            Dim sLayerName As String
            Dim iLayerNumber As Short
            Dim bWaterwayRelateToggled As Boolean

            sLayerName = "catchment"
            bWaterwayRelateToggled = False
            ' GetLayerByNumber supplies the position of the named layer in the map; the two
            ' interface variables below both refer to that one layer.
            iLayerNumber = GetLayerByNumber(pMap, sLayerName)

            pGeoFeatureLayer = pMap.Layer(iLayerNumber)
            pFeatureLayer = pMap.Layer(iLayerNumber)
            pDisRel = pFeatureLayer

            ' Only a relationship that is currently displayed is removed, and the flag records
            ' that it was. Once it is removed, the layer's rows carry only their own fields.
            If Not pDisRel.RelationshipClass Is Nothing Then
                pDisRel.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
                bWaterwayRelateToggled = True
            End If

            Dim pTab As ITable
            ' Treating the layer as a table lets a plain table cursor read its rows.
            pTab = pGeoFeatureLayer

            Dim lRowCount As Integer
            Dim pCursor As ICursor

            'Get the count of rows
            lRowCount = pTab.RowCount(Nothing)

            'Create a cursor to the iterate over the table
            pCursor = pTab.Search(Nothing, True)

            Dim pInsCursor As ICursor
            ' The search above uses a recycling cursor, which works here because each row's two
            ' values are copied before NextRow reuses the object. The insert cursor collects rows
            ' in a buffer until the Flush after the loop.
            pInsCursor = pTable.Insert(True)

            'Get the first row
            Dim pRow As IRow
            pRow = pCursor.NextRow

            Dim c As Integer
            Dim lPercentComplete As Short
            Dim r As Short
            Dim pRowBuffer As IRowBuffer

            'Loop through all the rows, updating the fields with the values 
            c = 0

            Do While Not pRow Is Nothing

                ' Copying fills the 15 to 90 stretch of the bar. With 200 rows, c = 40 gives
                ' Int(40 / 200 * 75) = 15, a multiple of 5, so the bar moves to 30; a value not
                ' divisible by 5 leaves the bar where it was.
                lPercentComplete = Int(c / lRowCount * 75)
                If lPercentComplete Mod 5 = 0 Then
                    m_application.StatusBar.ProgressBar.Position = lPercentComplete + 15
                End If

                c = c + 1

                'Create the row buffer
                pRowBuffer = pTable.CreateRowBuffer

                ' A fresh buffer is taken for every row. Every column from position 3 onward is
                ' set to 0 so no new row starts with nulls, and only NZREACH and HYDSEQ get real
                ' values.
                With pRowBuffer
                    'Set everything to zero
                    For r = 3 To pRowBuffer.fields.FieldCount - 1
                        .Value(r) = 0
                    Next r

                    Dim iOIDidx As Short
                    Dim iFindex As Short

                    'copy from the from the layer table to the new scenerio param table 
                    iOIDidx = pRow.Fields.FindField("NZREACH")
                    ' Source and target positions are looked up by name on each row. If the name
                    ' is missing on either side, FindField returns -1 and the assignment fails
                    ' into L0.
                    iFindex = pTable.Fields.FindField("NZREACH")
                    .Value(iFindex) = pRow.Value(iOIDidx)

                    'copy from the from the layer table to the new scenerio param table 
                    iOIDidx = pRow.Fields.FindField("HYDSEQ")
                    iFindex = pTable.Fields.FindField("HYDSEQ")
                    .Value(iFindex) = pRow.Value(iOIDidx)

                End With

                ' Queues the row in the insert buffer; nothing reaches the table until Flush.
                pInsCursor.InsertRow(pRowBuffer)
                pRow = pCursor.NextRow

            Loop

            ' Flushing writes the buffered rows before Upd_table opens the table. ReleaseComObject
            ' then frees both cursors straight away rather than at some later garbage collection.
            pInsCursor.Flush()
            pCursor.Flush()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pInsCursor)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pInsCursor = Nothing
            pCursor = Nothing

        Else
            Dim Response As DialogResult
            ' When the table already exists, no schema or rows are touched here. No stops with
            ' g_abort True; Yes skips creation and lets Upd_table rewrite the values in the
            ' existing rows.
            Response = MessageBox.Show("Table exists, YES to overwrite, NO to cancel", " ", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If (Response = DialogResult.No) Then
                g_abort = True
                m_application.StatusBar.ProgressBar.Hide()
                Exit Sub
            Else
                g_abort = False
            End If


        End If

        ' Reached either after the table was created and seeded, or after a Yes answer for an
        ' existing table.
        m_application.StatusBar.ProgressBar.Hide()

        'tidy up
        GC.Collect()
        pGeoFeatureLayer = Nothing
        pFeatureLayer = Nothing
        pDisRel = Nothing

        If g_abort = True Then Exit Sub

        ' Upd_table sets g_abort True when it fails, and the check after the call leaves the name
        ' box and combo box as they were so the user can retry.
        Upd_table()
        If g_abort = True Then Exit Sub


        'Tidy up comboBox
        LoopTables("catchment", m_frm.ComboBox1)
        ' Because the name is cleared only here, after LoopTables has refreshed ComboBox1, a
        ' failed run keeps the scenario name the user typed.
        m_frm.TextBox2.Text = ""
        g_abort = False

        Exit Sub

L0:

        ' Any trapped error in the steps above shows its description, hides the bar and leaves
        ' g_abort True. A table created before the error stays in the geodatabase.
        MsgBox(Err.Description, CType(MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, MsgBoxStyle), "Error Creating Table")

        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True

    End Sub

    ''' <summary>
    ''' Fills the scenario table from the HydroEdge layer. Each HydroEdge feature with NZREACH above
    ''' 0 is read once into parallel arrays, and the HYDSEQ array is sorted with an index array
    ''' alongside it. Every scenario row then looks up its own HYDSEQ by binary search to find which
    ''' feature's values to copy. Only Create_table calls this method, and it sets m_application
    ''' first.
    ''' </summary>
    Private Sub Upd_table()

        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document

        Dim pMap As IMap
        pMap = pMxDoc.FocusMap

        Dim pAV As IActiveView
        pAV = pMap

        ' Parallel arrays indexed by fetch order: slot k holds the k-th HydroEdge feature read,
        ' counting from 1, so slot 0 is never filled. Each array covers indexes 0 to 95000, so a
        ' selection of more than 95000 features goes out of range and the error lands in L0.
        Dim Dairy_1(95000) As Double
        Dim Deer_2(95000) As Double
        Dim Intensiv_3(95000) As Double
        Dim Hill_4(95000) As Double
        Dim High_5(95000) As Double
        Dim Past_oth_a_6(95000) As Double
        Dim Past_ung_7(95000) As Double
        Dim HYDSEQ(95000) As Integer
        Dim IdxSC(95000) As Integer
        Dim Imp_LoadN(95000) As Double
        Dim Imp_LoadP(95000) As Double
        Dim Maize_14(95000) As Double
        Dim Onions_15(95000) As Double
        Dim Potatoes_16(95000) As Double
        Dim Kiwifr_17(95000) As Double
        Dim Apples_18(95000) As Double
        Dim Grapes_19(95000) As Double
        Dim Exotic_8(95000) As Double
        Dim Native_9(95000) As Double
        Dim Scrub_10(95000) As Double
        Dim Urban_11(95000) As Double
        Dim tRough_12(95000) As Double
        ' These scalars are reused for every feature; they only feed the tussock total and are not
        ' kept per feature.
        Dim T_Dairy, T_Deer, T_Intens, T_Hill, T_High, T_Ungrazed, T_Oth As Double
        Dim Sumr_TNRS(95000) As Double
        Dim Sumr_TPRS(95000) As Double


        On Error GoTo L0

        Dim pSet As ISet = New SetClass
        Dim sCurScen As String
        Dim pMemRelFact As IMemoryRelationshipClassFactory = New MemoryRelationshipClassFactory
        ' Reads TextBox2 again instead of taking a parameter, relying on Create_table not having
        ' cleared it yet.
        g_sceneName = m_frm.TextBox2.Text
        sCurScen = g_sceneName

        Dim sPath As String
        Dim sCatchLayerName As String


        Dim pGeoDs As IDataset
        Dim pWorkspace As IWorkspace
        Dim i As Integer
        Dim pCatchmentLayer As ILayer

        sCatchLayerName = "catchment"

        ' Uses the same catchment lookup as Create_table, so the scenario table is opened from the
        ' workspace where it was created.
        For i = 0 To pMap.LayerCount - 1
            If pMap.Layer(i).Name = sCatchLayerName Then
                pCatchmentLayer = pMap.Layer(i)
                Exit For
            End If
        Next


        pGeoDs = pCatchmentLayer
        pWorkspace = pGeoDs.Workspace

        sPath = pWorkspace.PathName

        Dim pTable As ITable
        pTable = Nothing

        Dim pWorkspaceFact As IWorkspaceFactory
        Dim pGdbWorkspace As IWorkspace
        Dim pFWorkspace As IFeatureWorkspace
        pWorkspaceFact = New FileGDBWorkspaceFactory
        pGdbWorkspace = pWorkspaceFact.OpenFromFile(sPath, 0)

        pFWorkspace = pGdbWorkspace
        pTable = pFWorkspace.OpenTable(sCurScen)

        ' Stops with g_abort True when no table comes back; Create_table checks that flag after
        ' the call.
        If pTable Is Nothing Then
            MsgBox("Scenario does not exist..create one")
            g_abort = True
            Exit Sub
        End If

        'Initialise progress bar
        Dim pStepProgressor As IStepProgressor = m_application.StatusBar.ProgressBar
        pStepProgressor.Message = "Fetching data for update..."
        pStepProgressor.MaxRange = 100
        pStepProgressor.MinRange = 0
        pStepProgressor.StepValue = 10
        pStepProgressor.Position = 0
        pStepProgressor.Show()

        'Let toggle the relationship off to process the displayed layer that doesn't include the relationship
        Dim sLayerName As String
        Dim iLayerNumber As Short

        ' Values come from the HydroEdge layer, not from the catchment layer that supplied the
        ' scenario rows; the two are linked only through HYDSEQ.
        sLayerName = "HydroEdge"

        iLayerNumber = GetLayerByNumber(pMap, sLayerName)

        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pFeatureLayer As IFeatureLayer
        pGeoFeatureLayer = pMap.Layer(iLayerNumber)
        pFeatureLayer = pMap.Layer(iLayerNumber)
        Dim pDisRel As IDisplayRelationshipClass
        pDisRel = pFeatureLayer
        ' Unlike Create_table, this removes the displayed relationship without first checking
        ' whether one is set.
        pDisRel.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)

        Dim lRowCount As Integer
        Dim pQueryFilt As IQueryFilter

        Dim pFeatClass As IFeatureClass
        pFeatClass = pFeatureLayer.FeatureClass

        lRowCount = pFeatClass.FeatureCount(Nothing)

        pQueryFilt = New QueryFilter
        ' Features with an NZREACH of 0 or below are left out of the arrays, so a scenario row
        ' whose HYDSEQ appears only on such features finds no source values.
        pQueryFilt.WhereClause = "NZREACH > 0"

        Dim pSelSet As ISelectionSet
        Dim pRowCursor As ICursor
        pRowCursor = Nothing

        pSelSet = pFeatClass.Select(pQueryFilt, esriSelectionType.esriSelectionTypeSnapshot, esriSelectionOption.esriSelectionOptionNormal, Nothing)
        pSelSet.Search(pQueryFilt, False, pRowCursor)

        ' Replaces the whole-class count so that the progress bar below measures only the selected
        ' features.
        lRowCount = pSelSet.Count

        Dim iRow As Integer
        Dim lPercent As Short
        Dim pFeature As IFeature

        'Get the first row
        pFeature = pRowCursor.NextRow
        iRow = 0

        Do While Not pFeature Is Nothing

            iRow = iRow + 1
            ' With 400 selected features, the 20th gives Int(20 / 400 * 100) = 5 and moves the bar
            ' to 5. The 21st gives 5.25, which truncates to 5, so the bar is set to the same value
            ' again.
            lPercent = Int(iRow / lRowCount * 100)
            If lPercent Mod 5 = 0 Then
                m_application.StatusBar.ProgressBar.Position = lPercent
            End If

            ' Records each value's fetch position so that it survives the reordering done by the
            ' sort below.
            IdxSC(iRow) = iRow
            ' Each source field is found by name on every feature. A missing name returns -1 and
            ' the read fails into L0, as does a null value that cannot convert into the numeric
            ' array.
            HYDSEQ(iRow) = pFeature.Value(pFeature.Fields.FindField("HYDSEQ"))
            Dairy_1(iRow) = pFeature.Value(pFeature.Fields.FindField("DAIRY"))
            Intensiv_3(iRow) = pFeature.Value(pFeature.Fields.FindField("INTENSIV"))
            Hill_4(iRow) = pFeature.Value(pFeature.Fields.FindField("HILL"))
            High_5(iRow) = pFeature.Value(pFeature.Fields.FindField("HIGH"))
            Deer_2(iRow) = pFeature.Value(pFeature.Fields.FindField("DEER"))
            Past_oth_a_6(iRow) = pFeature.Value(pFeature.Fields.FindField("PAST_OTH_A"))
            Maize_14(iRow) = pFeature.Value(pFeature.Fields.FindField("MAIZE"))
            Onions_15(iRow) = pFeature.Value(pFeature.Fields.FindField("ONIONS"))
            Potatoes_16(iRow) = pFeature.Value(pFeature.Fields.FindField("POTATOES"))
            Kiwifr_17(iRow) = pFeature.Value(pFeature.Fields.FindField("KIWIFRUIT"))
            Apples_18(iRow) = pFeature.Value(pFeature.Fields.FindField("APPLES"))
            Grapes_19(iRow) = pFeature.Value(pFeature.Fields.FindField("GRAPES"))
            Exotic_8(iRow) = pFeature.Value(pFeature.Fields.FindField("LC_EXOTIC"))
            Native_9(iRow) = pFeature.Value(pFeature.Fields.FindField("LC_NATIVE"))
            Scrub_10(iRow) = pFeature.Value(pFeature.Fields.FindField("LC_SCRUB"))
            Urban_11(iRow) = pFeature.Value(pFeature.Fields.FindField("LC_URBAN"))
            ' The seven TUSS_ columns are summed into one tussock total per feature. For example,
            ' 1.5, 0, 2, 0.5, 0, 0 and 1 give 5, which later goes into the scenario's TUSSOCK
            ' column.
            T_Dairy = pFeature.Value(pFeature.Fields.FindField("TUSS_DAIRY"))
            T_Deer = pFeature.Value(pFeature.Fields.FindField("TUSS_DEER"))
            T_Intens = pFeature.Value(pFeature.Fields.FindField("TUSS_INT"))
            T_Hill = pFeature.Value(pFeature.Fields.FindField("TUSS_HILL"))
            T_High = pFeature.Value(pFeature.Fields.FindField("TUSS_HIGH"))
            T_Ungrazed = pFeature.Value(pFeature.Fields.FindField("TUSS_UNGR"))
            T_Oth = pFeature.Value(pFeature.Fields.FindField("TUSS_OTH_A"))
            ' PAST_UNGR is kept separately and later written to UNGR_PAST, while the tussock total
            ' goes to TUSSOCK.
            tRough_12(iRow) = pFeature.Value(pFeature.Fields.FindField("PAST_UNGR"))
            Imp_LoadN(iRow) = pFeature.Value(pFeature.Fields.FindField("Imp_loadN"))
            Imp_LoadP(iRow) = pFeature.Value(pFeature.Fields.FindField("Imp_loadP"))
            Sumr_TNRS(iRow) = pFeature.Value(pFeature.Fields.FindField("Sumr_TNR"))
            Sumr_TPRS(iRow) = pFeature.Value(pFeature.Fields.FindField("Sumr_TPR"))


            'Total tussock on farm
            Past_ung_7(iRow) = T_Dairy + T_Deer + T_Intens + T_Hill + T_High + T_Ungrazed + T_Oth
            pFeature = pRowCursor.NextRow

        Loop

        pFeature = Nothing

        'Create array for sorting
        Dim bAscending As Boolean
        bAscending = True
        ' iRow now equals the number of features read and marks how much of each array is in use.
        ' The lookup below expects HYDSEQ to be in ascending order after this call, with IdxSC
        ' reordered alongside it.
        SortOIDsByVal(HYDSEQ, IdxSC, iRow, bAscending)

        Dim pQfilter As IQueryFilter
        pQfilter = New QueryFilter
        ' The non-negative OID condition covers the table's rows, and the same filter drives both
        ' the row count used for progress and the update cursor.
        pQfilter.WhereClause = "OID >= 0"

        Dim pCursorUpdTable As ICursor
        lRowCount = pTable.RowCount(pQfilter)

        'Create an update cursor to the table
        pCursorUpdTable = pTable.Update(pQfilter, False)

        ' These variables hold column positions in the scenario table, found once before the loop
        ' so each row is written by index. The update cursor opened above does not recycle, so
        ' each fetched row is its own object.
        Dim P, U, W, X, Y, Z1, Z2, Z3, Z4, Z5, Z6, Z7, Z8, AI, AJ, AL, AM, AN, AO, AP, AQ, A1, A2, A3, A4 As Integer
        Dim I1, J1, T, V As Integer
        Dim BS, BU, BV, BW, BX, BY, BZ, CA, CB, CC, CD, CE, CF, CG, CH, CI, CJ, CK, CL, CM, CN, CO As Integer

        V = pCursorUpdTable.Fields.FindField("DAIRY")
        W = pCursorUpdTable.Fields.FindField("SBINTEN")
        U = pCursorUpdTable.Fields.FindField("SBHILL")
        X = pCursorUpdTable.Fields.FindField("SBHIGH")
        T = pCursorUpdTable.Fields.FindField("DEER")
        Y = pCursorUpdTable.Fields.FindField("OTHER_ANIM")

        Z2 = pCursorUpdTable.Fields.FindField("MAIZE")
        Z3 = pCursorUpdTable.Fields.FindField("ONIONS")
        Z1 = pCursorUpdTable.Fields.FindField("POTATOES")
        Z4 = pCursorUpdTable.Fields.FindField("KIWIFRUIT")
        Z5 = pCursorUpdTable.Fields.FindField("APPLES")
        Z7 = pCursorUpdTable.Fields.FindField("GRAPES")

        Z8 = pCursorUpdTable.Fields.FindField("PLANT_FOR")
        Z6 = pCursorUpdTable.Fields.FindField("NAT_FOR")
        AI = pCursorUpdTable.Fields.FindField("SCRUB")
        AM = pCursorUpdTable.Fields.FindField("URBAN")
        AL = pCursorUpdTable.Fields.FindField("TUSSOCK")
        AN = pCursorUpdTable.Fields.FindField("UNGR_PAST")

        AJ = pCursorUpdTable.Fields.FindField("Imp_loadN")
        AO = pCursorUpdTable.Fields.FindField("Imp_loadP")

        ' P points at HYDSEQ, the key each scenario row uses for its lookup.
        P = pCursorUpdTable.Fields.FindField("HYDSEQ")

        A1 = pCursorUpdTable.Fields.FindField("SRdairy")
        A2 = pCursorUpdTable.Fields.FindField("SRsheep")
        A3 = pCursorUpdTable.Fields.FindField("SRbeef")
        A4 = pCursorUpdTable.Fields.FindField("SRdeer")

        BS = pCursorUpdTable.Fields.FindField("pcTND")
        BV = pCursorUpdTable.Fields.FindField("pcTPD")
        BU = pCursorUpdTable.Fields.FindField("pcECD")
        CI = pCursorUpdTable.Fields.FindField("pcSdD")

        I1 = pCursorUpdTable.Fields.FindField("pcTNI")
        BW = pCursorUpdTable.Fields.FindField("pcTPI")
        J1 = pCursorUpdTable.Fields.FindField("pcECI")
        CJ = pCursorUpdTable.Fields.FindField("pcSdI")

        BY = pCursorUpdTable.Fields.FindField("pcTNH")
        BX = pCursorUpdTable.Fields.FindField("pcTPH")
        BZ = pCursorUpdTable.Fields.FindField("pcECH")
        CH = pCursorUpdTable.Fields.FindField("pcSdH")

        CF = pCursorUpdTable.Fields.FindField("pcTNHi")
        CA = pCursorUpdTable.Fields.FindField("pcTPHi")
        CC = pCursorUpdTable.Fields.FindField("pcECHi")
        CK = pCursorUpdTable.Fields.FindField("pcSdHi")

        CB = pCursorUpdTable.Fields.FindField("pcTNDe")
        CE = pCursorUpdTable.Fields.FindField("pcTPDe")
        CD = pCursorUpdTable.Fields.FindField("pcECDe")
        CG = pCursorUpdTable.Fields.FindField("pcSdDe")

        CL = pCursorUpdTable.Fields.FindField("pcTNFr")
        CM = pCursorUpdTable.Fields.FindField("pcTPFr")
        CN = pCursorUpdTable.Fields.FindField("pcECFr")
        CO = pCursorUpdTable.Fields.FindField("pcSdFr")

        AP = pCursorUpdTable.Fields.FindField("Sumr_TNR")
        AQ = pCursorUpdTable.Fields.FindField("Sumr_TPR")

        'Initialise progress bar
        Dim pStepProgressor1 As IStepProgressor = m_application.StatusBar.ProgressBar
        ' The bar is reset for the write pass, which runs again from 0 to 100.
        pStepProgressor1.Message = "Updating Scenario..."
        pStepProgressor1.MaxRange = 100
        pStepProgressor1.MinRange = 0
        pStepProgressor1.StepValue = 10
        pStepProgressor1.Position = 0
        pStepProgressor1.Show()

        Dim iIdx As Integer

        Dim pTRow As IRow
        pTRow = pCursorUpdTable.NextRow

        Dim k As Integer
        Dim iHydseq As Integer
        Dim iOrigIDx As Integer

        'Loop through all the table rows, updating/calculating the fields 
        k = 0

        Do While Not pTRow Is Nothing

            k = k + 1

            lPercent = Int(k / lRowCount * 100)
            If lPercent Mod 5 = 0 Then
                m_application.StatusBar.ProgressBar.Position = lPercent
            End If

            ' The scenario row's HYDSEQ, which Create_table copied from the catchment layer, is
            ' the search key.
            iHydseq = pTRow.Value(P)

            'Do the sort original index look up
            iIdx = BinarySearch(HYDSEQ, iHydseq, iRow)
            ' The sorted position is mapped back to a fetch slot. Suppose features were read with
            ' HYDSEQ 30, 10 and 20 into slots 1 to 3, so IdxSC held 1, 2, 3. After the sort,
            ' HYDSEQ reads 10, 20, 30 and IdxSC reads 2, 3, 1. A row with HYDSEQ 20 is found at
            ' position 2, IdxSC(2) is 3, and the values from slot 3 are written.
            iOrigIDx = IdxSC(iIdx)


            ' The fetch loop never sets slot 0 of IdxSC, so a lookup that lands there yields 0 and
            ' this row's values are left as they were; the row still passes through UpdateRow
            ' below.
            If iOrigIDx > 0 Then
                ' Source and target names differ in places: INTENSIV, HILL and HIGH go to SBINTEN,
                ' SBHILL and SBHIGH; PAST_OTH_A goes to OTHER_ANIM; LC_EXOTIC goes to PLANT_FOR;
                ' and LC_NATIVE goes to NAT_FOR.
                pTRow.Value(V) = Dairy_1(iOrigIDx)
                pTRow.Value(W) = Intensiv_3(iOrigIDx)
                pTRow.Value(U) = Hill_4(iOrigIDx)
                pTRow.Value(X) = High_5(iOrigIDx)
                pTRow.Value(T) = Deer_2(iOrigIDx)
                pTRow.Value(Y) = Past_oth_a_6(iOrigIDx)

                pTRow.Value(Z2) = Maize_14(iOrigIDx)
                pTRow.Value(Z3) = Onions_15(iOrigIDx)
                pTRow.Value(Z1) = Potatoes_16(iOrigIDx)
                pTRow.Value(Z4) = Kiwifr_17(iOrigIDx)
                pTRow.Value(Z5) = Apples_18(iOrigIDx)
                pTRow.Value(Z7) = Grapes_19(iOrigIDx)

                pTRow.Value(Z8) = Exotic_8(iOrigIDx)
                pTRow.Value(Z6) = Native_9(iOrigIDx)
                pTRow.Value(AI) = Scrub_10(iOrigIDx)
                pTRow.Value(AM) = Urban_11(iOrigIDx)
                pTRow.Value(AL) = Past_ung_7(iOrigIDx)
                pTRow.Value(AN) = tRough_12(iOrigIDx)

                pTRow.Value(AJ) = Imp_LoadN(iOrigIDx)
                pTRow.Value(AO) = Imp_LoadP(iOrigIDx)

                'Stocking rate scaling fields
                pTRow.Value(A1) = 100
                pTRow.Value(A2) = 100
                pTRow.Value(A3) = 100
                pTRow.Value(A4) = 100


                'Dairy scaling fields
                pTRow.Value(BS) = 100
                ' Each land-use group's four pc columns start at 100, as the four SR columns do,
                ' so dairy, intensive, hill, high and deer all begin from the same value.
                pTRow.Value(BV) = 100
                pTRow.Value(BU) = 100
                pTRow.Value(CI) = 100

                'Intensive Pasture scaling fields
                pTRow.Value(I1) = 100
                pTRow.Value(BW) = 100
                pTRow.Value(J1) = 100
                pTRow.Value(CJ) = 100

                'Hill Country scaling fields
                pTRow.Value(BY) = 100
                pTRow.Value(BX) = 100
                pTRow.Value(BZ) = 100
                pTRow.Value(CH) = 100

                'High Country scaling fields
                pTRow.Value(CF) = 100
                pTRow.Value(CA) = 100
                pTRow.Value(CC) = 100
                pTRow.Value(CK) = 100

                'Deer Country scaling fields
                pTRow.Value(CB) = 100
                pTRow.Value(CE) = 100
                pTRow.Value(CD) = 100
                pTRow.Value(CG) = 100

                'Forestry scaling fields
                pTRow.Value(CL) = 0
                ' The forestry group is set differently from the other groups: pcTPFr gets 2.6 and
                ' its other three columns get 0.
                pTRow.Value(CM) = 2.6
                pTRow.Value(CN) = 0
                pTRow.Value(CO) = 0


                'Summary fields
                pTRow.Value(AP) = Sumr_TNRS(iOrigIDx)
                pTRow.Value(AQ) = Sumr_TPRS(iOrigIDx)

            End If

            ' Every row is written back through UpdateRow, including rows the guard skipped.
            pCursorUpdTable.UpdateRow(pTRow)
            pTRow = pCursorUpdTable.NextRow

        Loop

        ' Add_StdTable receives the table only after the update cursor has been flushed.
        pCursorUpdTable.Flush()

        Add_StdTable(pTable)

        ' Reaching this message means both the create-or-reuse step and the update pass finished
        ' without a trapped error.
        MsgBox("Scenario table Created & Updated")
        m_application.StatusBar.ProgressBar.Hide()

        GC.Collect()
        pFeature = Nothing

        Exit Sub

L0:

        ' Any trapped error shows its description, hides the bar and sets g_abort so that
        ' Create_table skips its tidy-up. Rows already updated before the error are not rolled
        ' back by this code.
        MsgBox(Err.Description, CType(MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, MsgBoxStyle), "Error Updating Table")

        ' Also shows the HYDSEQ stored at slot iRow, the last slot the fetch loop reached.
        MsgBox(Str(HYDSEQ(iRow)))
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True

    End Sub

End Class
