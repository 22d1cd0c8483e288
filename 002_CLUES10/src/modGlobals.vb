' Holds the add-in's shared state as public module-level fields: the current map document and map,
' layer and field names, option flags, numeric settings and chosen features. Any code in the
' project can read and write these fields, and values persist between commands until overwritten.
' The module also declares two native entry points and two helpers for walking geodatabase data.
' One helper releases a COM cursor at once, and the other positions a feature enumerator on its
' first complex edge.
Imports System
Module modGlobals
    ''' <summary>
    ''' Win32 call that adds a directory to the native DLL search path, so the library imports below
    ''' can be found there. It returns nonzero on success and zero on failure.
    ''' </summary>
    Public Declare Function SetDllDirectoryA Lib "kernel32" (ByVal lpPathName As String) As Integer
    ''' <summary>
    ''' The string's length travels as a separate argument, so callers must pass a value that
    ''' matches the string they send.
    ''' </summary>
    Public Declare Sub sOverlay Lib "soverlay.dll" (ByVal inFile As String, ByVal inFile_len As Integer)
    Public g_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument    'Current ArcMap document
    Public g_pMap As ESRI.ArcGIS.Carto.IMap                'Reference to the map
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
    Public g_ok As Boolean
    Public g_flag3 As Boolean
    Public g_flag1 As Boolean
    Public g_flag2 As Boolean
    Public g_flag4 As Boolean
    Public g_flag5 As Boolean
    Public g_flag6 As Boolean
    ''' <summary>
    ''' These arrays stay Nothing until some code assigns or ReDims them, so indexing them earlier
    ''' throws.
    ''' </summary>
    Public g_Lyrs() As String
    Public g_Lyrs2() As String
    Public g_Flds() As String
    Public g_Params() As String
    Public g_abort As Boolean
    Public g_landUse As String
    Public g_startHydseq As Integer
    Public g_Load0 As Double
    Public g_Load1 As Double
    Public g_Load2 As Double
    Public g_scCreate As Boolean
    Public g_ImageName As String
    Public g_CurMap As String
    Public g_catlayer As String
    Public g_userluse As String
    Public g_my_landuse As Boolean
    Public g_fast As Boolean
    Public g_pCompNotify As ESRI.ArcGIS.SystemUI.ICompletionNotify
    Public g_geomLayer As String
    Public g_streamLayer As String
    Public g_pStTab As ESRI.ArcGIS.Geodatabase.ITable
    Public g_ChartType As String
    Public g_DispTyp As String
    Public g_NPtyp As String
    Public g_ProcType As Short
    Public g_pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
    Public Nleach_lyr As ESRI.ArcGIS.Carto.ILayer
    Public g_selected As Integer
    Public g_sceneName As String
    Public g_currMod As String
    Public g_adairy As Double
    Public g_asheep As Double
    Public g_abeef As Double
    Public g_adeer As Double
    Public g_pcdairy As Double
    Public g_pcsheep As Double
    Public g_pcbeef As Double
    Public g_pcdeer As Double
    Public g_sfharvest As Single
    Public g_pcTND As Single
    Public g_pcTPD As Single
    Public g_pcECD As Single
    Public g_pcSdD As Single
    Public g_pcTNI As Single
    Public g_pcTPI As Single
    Public g_pcECI As Single
    Public g_pcSdI As Single
    Public g_pcTNH As Single
    Public g_pcTPH As Single
    Public g_pcECH As Single
    Public g_pcSdH As Single
    Public g_pcTNHi As Single
    Public g_pcTPHi As Single
    Public g_pcECHi As Single
    Public g_pcSdHi As Single
    Public g_pcTNDe As Single
    Public g_pcTPDe As Single
    Public g_pcECDe As Single
    Public g_pcSdDe As Single
    Public g_pcTNFr As Single
    Public g_pcTPFr As Single
    Public g_pcECFr As Single
    Public g_pcSdFr As Single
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
    Public g_pInputPt As ESRI.ArcGIS.Geometry.IPoint
    Public sFeature As ESRI.ArcGIS.Geodatabase.IFeature

    ''' <summary>
    ''' Frees a geodatabase cursor at once, so it holds no table lock until garbage collection. A
    ''' cursor written in .NET is no COM object and is left to the collector.
    ''' </summary>
    Public Sub ReleaseCursor(ByVal pCursor As Object)
        ' The Nothing test runs first, so a null cursor is ignored. The IsComObject test keeps
        ' ReleaseComObject from throwing on a managed object. After release the wrapper must not
        ' be used again.
        If pCursor IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
    End Sub

    ''' <summary>
    ''' Moves a selection's enumerator to its first complex edge, whose class then gives the field
    ''' indexes. With no complex edge selected it starts over and gives the first feature.
    ''' </summary>
    Public Function FirstComplexEdge(ByVal pEnumFeature As ESRI.ArcGIS.Geodatabase.IEnumFeature) As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature = pEnumFeature.Next
        ' Next returns Nothing past the last feature, which ends the loop when no complex edge
        ' remains.
        Do While Not pFeature Is Nothing AndAlso pFeature.FeatureType <> ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTComplexEdge
            pFeature = pEnumFeature.Next
        Loop
        ' Example: for a selection of junction J1 and simple edge E, the loop runs off the end, so
        ' Reset rewinds and J1 is returned. For an empty selection, Next gives Nothing again and
        ' the function returns Nothing.
        If pFeature Is Nothing Then
            pEnumFeature.Reset()
            pFeature = pEnumFeature.Next
        End If
        ' The enumerator is left just after the returned feature, so the caller's next call to
        ' Next continues from there. For example, with selection [junction, edge A, edge B], where
        ' A and B are complex edges, A is returned and Next then yields B.
        Return pFeature
    End Function

End Module
