' Holds program-wide state as public module fields: ArcMap document and map handles, layer and
' field names, scenario flags, numeric factors and percentages, and estuary inputs. It also
' declares two native imports, one that sets the Windows DLL search directory and one overlay
' routine. Module fields live for the whole process and can be reached from anywhere in the
' project, so a value set in one place stays visible to every later reader until it is reassigned.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.geoprocessor
Imports ESRI.ArcGIS.AnalysisTools
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Module modGlobals

    Public g_pMxDoc As IMxDocument
    Public g_pMap As IMap
    Public menuopen As Boolean
    Public g_path As String
    Public g_strEdgeLyr As String
    Public g_strShapeLengthFld As String
    Public g_strEdgeLDSFld As String
    Public g_strPointLyr As String
    Public g_strPIDfld As String
    Public g_strPDSIDfld As String
    Public g_strLineName As String
    Public g_strNetName As String
    Public g_strFlowDirFld As String
    Public g_blnUseFDfld As Boolean
    Public g_OptEFD As Short
    Public g_Iscene As Short
    Public g_pConv As Double
    Public g_red3 As Double
    Public g_red1 As Double
    Public g_red2 As Double
    Public g_red4 As Double
    Public g_red5 As Double
    Public g_red6 As Double
    Public g_blnCancel As Boolean
    ''' <summary>
    ''' In VB.NET a trailing As clause types every name in the list, so all seven of these are
    ''' Boolean and start as False; the same rule makes the grouped Doubles, Strings and Singles
    ''' below share their declared type.
    ''' </summary>
    Public g_ok, g_flag3, g_flag1, g_flag2, g_flag4, g_flag5, g_flag6 As Boolean
    ''' <summary>
    ''' These four arrays are declared without bounds, so they stay Nothing until some code ReDims
    ''' or assigns them; indexing them before that throws.
    ''' </summary>
    Public g_Lyrs() As String
    Public g_Lyrs2() As String
    Public g_Flds() As String
    Public g_Params() As String
    Public g_abort As Boolean
    Public g_landUse As String
    Public g_startHydseq As Integer
    Public g_Load0, g_Load1, g_Load2 As Double
    Public g_scCreate As Boolean
    Public g_ImageName As String
    Public g_CurMap As String
    Public g_catlayer As String
    Public g_userluse As String
    Public g_my_landuse As Boolean
    Public g_fast As Boolean
    Public g_pCompNotify As ICompletionNotify
    Public g_geomLayer As String
    Public g_streamLayer As String
    Public g_pStTab As ITable
    Public g_ChartType As String
    Public g_DispTyp As String
    Public g_NPtyp As String
    Public g_ProcType As Short
    Public g_pMouseCursor As IMouseCursor
    Public Nleach_lyr As ILayer
    Public g_selected As Integer
    Public g_sceneName, g_currMod As String
    Public g_adairy, g_asheep, g_abeef, g_adeer As Double
    Public g_pcdairy, g_pcsheep, g_pcbeef, g_pcdeer As Double
    ''' <summary>
    ''' A Single holds about seven significant digits, unlike the Double fields above it.
    ''' </summary>
    Public g_sfharvest As Single
    ' percentage impact values
    Public g_pcTND, g_pcTPD, g_pcECD, g_pcSdD As Single
    ''' <summary>
    ''' Each of these lines declares four Singles that follow the same TN, TP, EC and Sd naming
    ''' pattern, differing only in suffix.
    ''' </summary>
    Public g_pcTNI, g_pcTPI, g_pcECI, g_pcSdI As Single
    Public g_pcTNH, g_pcTPH, g_pcECH, g_pcSdH As Single
    Public g_pcTNHi, g_pcTPHi, g_pcECHi, g_pcSdHi As Single
    Public g_pcTNDe, g_pcTPDe, g_pcECDe, g_pcSdDe As Single
    Public g_pcTNFr, g_pcTPFr, g_pcECFr, g_pcSdFr As Single
    Public miti_first As Boolean
    Public g_importfile As String
    Public g_useCSV As Boolean
    Public g_reset_fac As Boolean
    Public g_overseer As Boolean
    Public g_identify As Boolean
    Public g_estinfo As Boolean
    Public g_estuary As String
    Public g_estno As Integer
    Public g_Qflw As Double
    Public g_Lo As Double
    Public g_prism As Double
    Public g_frac As Double
    Public g_mask As Boolean

    ''' <summary>
    ''' These hold COM object references, so whatever was last assigned stays alive and shared until
    ''' the field is overwritten or cleared.
    ''' </summary>
    Public g_pInputPt As IPoint
    Public sFeature As IFeature

    ''' <summary>
    ''' Adds a folder to the Windows DLL search path for later native loads; the Declare marshals
    ''' the path as an ANSI string and returns zero on failure.
    ''' </summary>
    Public Declare Function SetDllDirectoryA Lib "kernel32" (ByVal lpPathName As String) As Integer
    ''' <summary>
    ''' The string goes to native code as a bare character pointer, so the caller must pass its
    ''' length explicitly in the second argument.
    ''' </summary>
    Public Declare Sub sOverlay Lib "soverlay.dll" (ByVal inFile As String, ByVal inFile_len As Integer)

End Module
