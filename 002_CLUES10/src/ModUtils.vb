' Helpers for an ArcMap add-in that export the map view to image files, load rasters and
' shapefiles, look up layers and tables, trace a utility network from a clicked edge flag, and
' write land-use load tables from .dat files into the catchment layer's file geodatabase.
' Module-level state ties these steps together. CreateEdgeFlag and clearTraces store the Utility
' Network Analysis extension in m_pUtilityNetworkAnalysisExt, both trace-setup functions read it,
' and CreateEdgeFlag leaves its trace output in m_pResultJunctions and m_pResultEdges. The three
' Create_sourcetable methods each rebuild a table, join it to HydroEdge while filling it, then
' pass it to Add_StdTable. SaveImage hands the image name to ExportActiveView2 through
' g_ImageName, and ExportActiveViewP wraps its export in a font-smoothing toggle.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.EditorExt

Module ModUtils
    ''' <summary>
    ''' CreateEdgeFlag replaces this on every call with a new green square marker, and gives it to
    ''' the edge flag display it creates.
    ''' </summary>
    Dim m_pFlagSymbol As ESRI.ArcGIS.Display.ISimpleMarkerSymbol 'Symbol for placement and display of edge flag
    ''' <summary>
    ''' CreateEdgeFlag refreshes this from the extension's current network on each call. Its Network
    ''' property validates the nearest-edge EID and translates it into feature IDs.
    ''' </summary>
    Dim m_pGeometricNetwork As IGeometricNetwork
    ''' <summary>
    ''' GetNearestEdge in CreateEdgeFlag writes the EID of the edge nearest the clicked point here.
    ''' It is tested with IsValidElement before any use.
    ''' </summary>
    Dim m_lEID As Integer
    Dim m_pPoint As IPoint
    Dim m_pGeometry As IGeometry

    ''' <summary>
    ''' Win32 call that reads or writes a system-wide setting. For the font-smoothing actions the
    ''' state travels through pvParam, and the Boolean result only tells whether the call succeeded.
    ''' The three font-smoothing helpers below store that result in lResult and never test it.
    ''' </summary>
    Private Declare Auto Function SystemParametersInfo Lib "user32" Alias _
        "SystemParametersInfo" (ByVal uiAction As UInteger, ByVal uiParam As UInteger,
                                ByRef pvParam As UInteger, ByVal fWinIni As UInteger) As Boolean
    ''' <summary>
    ''' Blocks the calling thread for the given number of milliseconds. When called from ArcMap's UI
    ''' thread, the window cannot repaint until it returns.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Int32)

    ''' <summary>
    ''' Win32 action codes passed as uiAction: the first reads the font-smoothing flag, the second
    ''' sets it.
    ''' </summary>
    Public Const SPI_GETFONTSMOOTHING = 74
    Public Const SPI_SETFONTSMOOTHING = 75
    ''' <summary>
    ''' Tells SystemParametersInfo to write the change into the user profile. A smoothing change
    ''' made here therefore lasts beyond the current session until it is set back.
    ''' </summary>
    Public Const SPIF_UPDATEINIFILE = &H1

    Public g_cEdgeFlags As New Collection
    Public g_cJunctionFlags As New Collection
    Public g_dTolX As Double
    Public g_dTolY As Double
    Public g_bStartFlagManagement As Boolean
    Public g_dProximity As Double
    Public MouseDown As Boolean
    ''' <summary>
    ''' Set by CreateEdgeFlag and clearTraces through FindExtensionByCLSID. Both trace-setup
    ''' functions cast it to several network-analysis interfaces, so one of those two methods must
    ''' run before either setup is called.
    ''' </summary>
    Public m_pUtilityNetworkAnalysisExt As IUtilityNetworkAnalysisExt
    ''' <summary>
    ''' Trace output written by CreateEdgeFlag. After a completed trace it is never Nothing, because
    ''' an empty enumerator bound to the network replaces a missing result.
    ''' </summary>
    Public m_pResultJunctions As IEnumNetEID
    Public m_pResultEdges As IEnumNetEID
    ''' <summary>
    ''' Set when the module is first used, so the members that read it without assigning it work
    ''' before LoopTables, Get_Estuary, GetFeatureLayer, AddShapeFile or a Create_sourcetable method
    ''' has run; those assign it again.
    ''' </summary>
    Private m_application As IApplication = My.ArcMap.Application

    ''' <summary>
    ''' Passes the file name to ExportActiveView2 through the global g_ImageName, so the global must
    ''' be set before that call. ExportActiveView2 has no error handler, so its run-time errors come
    ''' to L0 here.
    ''' </summary>
    Public Sub SaveImage(ByVal fname As String)
        'called from MAIN_ in mod_Master
        'export current map view to either jpg or to tif container

        On Error GoTo L0

        g_ImageName = fname
        ExportActiveView2()
        Exit Sub

L0:
        ' Reports only a generic message; the error text itself is not shown.
        MsgBox("Unexpected Error in SaveImage" & vbLf & vbLf & vbLf)
    End Sub

    Public Sub dotrace2()

        'never called, never used

    End Sub

    ''' <summary>
    ''' Exports the document's active view through PrintAndExport in the format named by
    ''' ExportFormat. The name is matched against the listed codes, and anything else falls back to
    ''' EMF. fname must come without an extension, because the extension is taken from the
    ''' exporter's filter. lResampleRatio only reaches exporters that implement
    ''' IOutputRasterSettings.
    ''' </summary>
    Public Sub ExportActiveViewP(ExportFormat As String,
                                 iOutputResolution As Long,
                                 lResampleRatio As Long,
                                 bClipToGraphicsExtent As Boolean,
                                 fname As String)
        'This procedure takes in an input file type, resolution, resample ratio and graphic
        'extent value and exports the current view to a file
        'format is determined in export switch 
        'bug noted in that native exports of esri cannot handle central mapsurrounds, dialog positions, scale text positions, or layout graphics
        'only map export is a front end onto a simple raster image export that does not handle text

        Dim bSmoothing As Boolean

        'Disable Font smoothing to improve appearance of text and lines
        ' in output file for some formats
        If GetFontSmoothing() Then
            ' Smoothing is turned off only when it was on. bSmoothing records that, so the Finally
            ' block switches it back on only in that case.
            bSmoothing = True
            DisableFontSmoothing()
            ' Reads the setting again to confirm the change took. If smoothing is still on, the
            ' method leaves before the Try block, and nothing needs restoring because the setting
            ' never changed.
            If GetFontSmoothing() Then
                MsgBox("Cannot Disable Font Smoothing.  Exiting.")
                Exit Sub
            End If
        End If

        ' Try/Finally makes sure font smoothing is switched back on even when the export throws.
        Try
        ' ActiveView is the page layout in layout view and the map in data view, so the output
        ' matches what the user is looking at.
        Dim pActiveView As IActiveView = My.ArcMap.Document.ActiveView
        Dim pExport As IExport

        'Configure the export object based on the output format selected in the combo box.
        Select Case ExportFormat
            ' Each code maps to one exporter class; EPS is written by the PostScript exporter.
            Case "PDF" : pExport = New ExportPDF
            Case "EMF" : pExport = New ExportEMF
            Case "BMP" : pExport = New ExportBMP
            Case "EPS" : pExport = New ExportPS
            Case "SVG" : pExport = New ExportSVG
            Case "GIF" : pExport = New ExportGIF
            Case "TIF" : pExport = New ExportTIFF
            Case "JPEG" : pExport = New ExportJPEG
            Case "PNG" : pExport = New ExportPNG
            Case "AI" : pExport = New ExportAI
            ' Unknown codes are rewritten to EMF so the export still runs; the message only
            ' informs the user.
            Case Else
                MessageBox.Show("Unrecognized output format, defaulting to EMF")
                ExportFormat = "EMF"
                pExport = New ExportEMF
        End Select

        Dim pPrintAndExport As IPrintAndExport
        ' PrintAndExport starts, draws and finishes the export in one Export call. That is why no
        ' StartExporting/FinishExporting pair appears here, unlike in ExportActiveView2.
        pPrintAndExport = New PrintAndExport

        'Set the export property here such as anti-aliasing and transparent color.
        If TypeOf pExport Is IOutputRasterSettings Then
            Dim pExportRasterSettings As IOutputRasterSettings
            pExportRasterSettings = pExport
            pExportRasterSettings.ResampleRatio = lResampleRatio
        End If

        ' Generate the file path to output the view
        Dim sFilePath As String
        sFilePath = fname

        ' Filter is a pipe-separated description and pattern. The code takes the second part and
        ' drops its first two characters to get the extension. For example, a pattern of '*.pdf'
        ' yields 'pdf', and the file becomes fname.pdf.
        pExport.ExportFileName = sFilePath & "." & Right(Split(pExport.Filter, "|")(1), Len(Split(pExport.Filter, "|")(1)) - 2)

        'Export the view
        pPrintAndExport.Export(pActiveView, pExport, iOutputResolution, bClipToGraphicsExtent, Nothing)
        ' Builds the same extension again so the message names the exact file that was written.
        MessageBox.Show("Finished Exporting " & sFilePath & "." & Right(Split(pExport.Filter, "|")(1), Len(Split(pExport.Filter, "|")(1)) - 2) & ".", "Export Active View Sample")

        ' Cleanup the output file
        pExport.Cleanup()

        Finally
        'Reset the font smoothing setting
        If bSmoothing = True Then
            ' Restores smoothing with SPIF_UPDATEINIFILE, which also sets the user's saved setting
            ' back to on.
            EnableFontSmoothing()
            bSmoothing = False
        End If
        End Try
    End Sub


    ''' <summary>
    ''' Asks Windows whether font smoothing is on. The flag is written into ret through the ByRef
    ''' parameter, and any nonzero value counts as on. A failed call leaves ret at 0, which reads as
    ''' off.
    ''' </summary>
    Public Function GetFontSmoothing() As Boolean
        Dim ret As Integer
        Dim b As Boolean

        'Determine Font Smoothing Status
        Dim lResult As Boolean = SystemParametersInfo(SPI_GETFONTSMOOTHING, 0, ret, 0)

        If ret > 0 Then
            b = True
        Else
            b = False
        End If

        Return b
    End Function

    ''' <summary>
    ''' Turns font smoothing on for the whole system (uiParam 1 is the new state) and saves it to
    ''' the user profile. It affects every application, not only ArcMap.
    ''' </summary>
    Public Sub EnableFontSmoothing()
        Dim ret As Integer
        'Enable fontsmoothing
        Dim lResult As Boolean = SystemParametersInfo(SPI_SETFONTSMOOTHING, 1, ret, SPIF_UPDATEINIFILE)
    End Sub

    ''' <summary>
    ''' Same call as EnableFontSmoothing with uiParam 0. The Boolean result is not tested here,
    ''' which is why ExportActiveViewP calls GetFontSmoothing afterwards to confirm the change.
    ''' </summary>
    Public Sub DisableFontSmoothing()
        Dim ret As Integer
        'Disable fontsmoothing
        Dim lResult As Boolean = SystemParametersInfo(SPI_SETFONTSMOOTHING, 0, ret, SPIF_UPDATEINIFILE)
    End Sub

    ''' <summary>
    ''' Converts a pixel count to map units using only the horizontal scale: map width per device
    ''' pixel times the count. Example: a device frame from 0 to 800 pixels showing 4000 map units
    ''' gives 5 units per pixel, so 3 pixels become 15. CreateEdgeFlag uses this to turn the
    ''' extension's pixel snap tolerance into the map-unit tolerance that PointToEID expects.
    ''' </summary>
    Public Function Pixels2MapUnits(ByRef lPixelDistance As Integer, ByRef pActiveView As IActiveView) As Double

        'This function converts a pixel distance (integer Y direction) to map units on
        'the fly
        Dim pDisplayTransformation As ESRI.ArcGIS.Display.IDisplayTransformation
        ' The display transformation links device pixels to map coordinates at the current zoom.
        ' Zooming in or out therefore changes the result for the same pixel count.
        pDisplayTransformation = pActiveView.ScreenDisplay.DisplayTransformation

        Dim DeviceFrame As tagRECT

        DeviceFrame = pDisplayTransformation.DeviceFrame
        ' Width of the drawing area in device pixels. Because the division below is Double
        ' division, a width of 0 gives an infinite or undefined scale rather than an error.
        Dim ltmpWidthPixels As Integer = DeviceFrame.right - DeviceFrame.left

        Dim dblMapUnits As Double = pDisplayTransformation.VisibleBounds.Width / ltmpWidthPixels

        Pixels2MapUnits = CDbl(lPixelDistance) * dblMapUnits

    End Function

    ''' <summary>
    ''' Builds a TraceFlowSolver that copies the current Utility Network Analysis settings. These
    ''' are the element and selection barriers, disabled layers, junction and edge weight filters,
    ''' the extension's edge and junction flags as origins, and the indeterminate-flow option.
    ''' Everything is read from m_pUtilityNetworkAnalysisExt, so that field must already hold the
    ''' extension. CreateEdgeFlag sets it and adds its flag before calling here. There is no error
    ''' handler, so failures pass to the caller's handler.
    ''' </summary>
    Function UTIL_coreTraceSetup2() As ITraceFlowSolverGEN

        'exported from network analyst tool 
        'returns solver
        Dim pNetExt As INetworkAnalysisExt = m_pUtilityNetworkAnalysisExt
        ' CurrentNetwork is the geometric network chosen in the extension, and its logical Network
        ' is what the solver traverses.
        Dim pNetwork As INetwork = pNetExt.CurrentNetwork.Network

        Dim pSchema As INetSchema
        Dim pTraceFlowSolver As ITraceFlowSolverGEN = New TraceFlowSolver
        Dim pNetSolver As INetSolver = pTraceFlowSolver

        pNetSolver.SourceNetwork = pNetwork

        'Configure edge/junction barriers
        Dim pNetExtBarriers As INetworkAnalysisExtBarriers = m_pUtilityNetworkAnalysisExt
        Dim pJunctionBarriers As INetElementBarriers = New NetElementBarriers
        Dim pEdgeBarriers As INetElementBarriers = New NetElementBarriers
        ' The extension supplies its current junction and edge barriers through these calls, and
        ' the same objects are handed to the solver below.
        pNetExtBarriers.CreateElementBarriers(pJunctionBarriers, pEdgeBarriers)
        Dim pSelectSetBarriers As ISelectionSetBarriers = New SelectionSetBarriers
        pNetExtBarriers.CreateSelectionBarriers(pSelectSetBarriers)

        pNetSolver.ElementBarriers(esriElementType.esriETJunction) = pJunctionBarriers
        pNetSolver.ElementBarriers(esriElementType.esriETEdge) = pEdgeBarriers
        pNetSolver.SelectionSetBarriers = pSelectSetBarriers

        'Disable feature classes that are not traversable (typically line feature classes)
        Dim j As Integer
        Dim pFeatureLayer As IFeatureLayer
        ' A layer marked disabled in the extension has its whole feature class excluded from the
        ' trace, by class ID.
        For j = 0 To pNetExt.FeatureLayerCount - 1
            pFeatureLayer = pNetExt.FeatureLayer(j)
            If pNetExtBarriers.GetDisabledLayer(pFeatureLayer) Then
                pNetSolver.DisableElementClass(pFeatureLayer.FeatureClass.FeatureClassID)
            End If
        Next

        'Configure Weight
        Dim pNetExtWeights As INetworkAnalysisExtWeightFilter
        pNetExtWeights = m_pUtilityNetworkAnalysisExt
        Dim pSolverWeights As INetSolverWeightsGEN
        pSolverWeights = pNetSolver
        pSchema = pNetwork

        Dim lCount As Integer
        Dim weight As INetWeight
        Dim i As Integer

        'Configure Weight filter for junctions
        lCount = pNetExtWeights.FilterRangeCount(esriElementType.esriETJunction)
        If lCount > 0 Then

            weight = pSchema.WeightByName(pNetExtWeights.JunctionWeightFilterName)
            pSolverWeights.JunctionFilterWeight = weight

            Dim filterType As esriWeightFilterType
            Dim bInclusive As Boolean
            ' The filter type and inclusive flag are copied unchanged from the extension to the
            ' solver.
            pNetExtWeights.GetFilterType(esriElementType.esriETJunction, filterType, bInclusive)
            pSolverWeights.SetFilterType(esriElementType.esriETJunction, filterType, bInclusive)

            ' Both arrays are sized to exactly lCount. GetFilterRange fills one from/to pair per
            ' index, and the GEN interface takes the whole arrays in a single SetFilterRanges
            ' call.
            Dim vFrom(0 To lCount - 1) As Object
            Dim vTo(0 To lCount - 1) As Object
            For i = 0 To lCount - 1
                pNetExtWeights.GetFilterRange(esriElementType.esriETJunction, i, vFrom(i), vTo(i))
            Next
            pSolverWeights.SetFilterRanges(esriElementType.esriETJunction, vFrom, vTo)
        End If

        'Configure Weight filter for edges
        lCount = pNetExtWeights.FilterRangeCount(esriElementType.esriETEdge)
        If lCount > 0 Then
            Dim weight1 As INetWeight
            Dim weight2 As INetWeight
            weight1 = pSchema.WeightByName(pNetExtWeights.FromToEdgeWeightFilterName)
            pSolverWeights.FromToEdgeFilterWeight = weight1
            weight2 = pSchema.WeightByName(pNetExtWeights.ToFromEdgeWeightFilterName)
            pSolverWeights.ToFromEdgeFilterWeight = weight2

            Dim filterType As esriWeightFilterType
            Dim bInclusive As Boolean
            pNetExtWeights.GetFilterType(esriElementType.esriETEdge, filterType, bInclusive)
            pSolverWeights.SetFilterType(esriElementType.esriETEdge, filterType, bInclusive)

            Dim vFrom(0 To lCount - 1) As Object
            Dim vTo(0 To lCount - 1) As Object
            For i = 0 To lCount - 1
                pNetExtWeights.GetFilterRange(esriElementType.esriETEdge, i, vFrom(i), vTo(i))
            Next
            pSolverWeights.SetFilterRanges(esriElementType.esriETEdge, vFrom, vTo)
        End If

        'Configure Flows and Flow Endpoints
        Dim pNetExtFlags As INetworkAnalysisExtFlags
        pNetExtFlags = m_pUtilityNetworkAnalysisExt

        'Edges:
        Dim numEdgeFlags As Integer
        ' With no edge flags this block is skipped and the solver gets no edge origins, so it
        ' starts only from junction flags, if there are any.
        numEdgeFlags = pNetExtFlags.EdgeFlagCount
        If numEdgeFlags > 0 Then
            Dim pEdgeOrigins(0 To numEdgeFlags - 1) As IEdgeFlag
            Dim pEdgeFlag As IEdgeFlagDisplay
            Dim pFlagDisplay As IFlagDisplay
            Dim pNewEdgeFlag As IEdgeFlag
            Dim pNetFlag As INetFlag

            ' Each display flag becomes a new solver EdgeFlag. It carries the same feature class,
            ' feature and sub IDs, plus a position along the edge taken from Percentage.
            For i = 0 To numEdgeFlags - 1
                pEdgeFlag = pNetExtFlags.EdgeFlag(i)
                pFlagDisplay = pEdgeFlag
                pNewEdgeFlag = New EdgeFlag
                ' Percentage is a Double on the display flag and Position is a Single, so the
                ' value is narrowed before it is assigned.
                pNewEdgeFlag.Position = Convert.ToSingle(pEdgeFlag.Percentage)
                pNetFlag = pNewEdgeFlag
                pNetFlag.UserClassID = pFlagDisplay.FeatureClassID
                pNetFlag.UserID = pFlagDisplay.FID
                pNetFlag.UserSubID = pFlagDisplay.SubID
                pEdgeOrigins(i) = pNewEdgeFlag
            Next
            ' Passes all edge origins to the solver in one call with the whole array.
            pTraceFlowSolver.PutEdgeOrigins(pEdgeOrigins)
        End If

        'Junctions:
        Dim numJunctionFlags As Integer
        numJunctionFlags = pNetExtFlags.JunctionFlagCount
        ' Junction flags carry no position; the three IDs alone identify the junction feature.
        If numJunctionFlags > 0 Then
            Dim pJunctionOrigins(0 To numJunctionFlags - 1) As ESRI.ArcGIS.NetworkAnalysis.IJunctionFlag
            Dim pFlagDisplay As IFlagDisplay
            Dim pNewJunctionFlag As ESRI.ArcGIS.NetworkAnalysis.IJunctionFlag
            Dim pNetFlag As INetFlag

            For i = 0 To numJunctionFlags - 1
                pFlagDisplay = pNetExtFlags.JunctionFlag(i)
                pNewJunctionFlag = New JunctionFlag
                pNetFlag = pNewJunctionFlag
                pNetFlag.UserClassID = pFlagDisplay.FeatureClassID
                pNetFlag.UserID = pFlagDisplay.FID
                pNetFlag.UserSubID = pFlagDisplay.SubID
                pJunctionOrigins(i) = pNewJunctionFlag
            Next
            pTraceFlowSolver.PutJunctionOrigins(pJunctionOrigins)
        End If
        Dim pTraceTasks As ITraceTasks
        pTraceTasks = m_pUtilityNetworkAnalysisExt
        ' Copies the extension's setting for whether the trace passes through edges whose flow
        ' direction is indeterminate.
        pTraceFlowSolver.TraceIndeterminateFlow = (pTraceTasks.TraceIndeterminateFlow)
        ' The returned solver has its origins and filters set but has not run yet. The caller
        ' chooses FindFlowElements or FindFlowEndElements.
        UTIL_coreTraceSetup2 = pTraceFlowSolver

    End Function

    ''' <summary>
    ''' Performs the same setup as UTIL_coreTraceSetup2, but sets filter ranges through
    ''' INetSolverWeights, which takes a count plus the first element of each range array. Unlike
    ''' the GEN version it traps errors: any failure shows a message and returns Nothing, so callers
    ''' must test the result.
    ''' </summary>
    Public Function UTIL_CoreTraceSetup() As ITraceFlowSolverGEN

        On Error GoTo L0
        'Purpose:
        '   This function handles the core setup of the Trace Solver object
        '   Settings on the Utility Network Analysis environment that configure the
        '    Trace Solver are used in this function.

        'From barriers
        Dim pEdgeBarriers As INetElementBarriers
        pEdgeBarriers = New NetElementBarriers
        Dim pJunctionBarriers As INetElementBarriers
        pJunctionBarriers = New NetElementBarriers
        Dim pSelectSetBarriers As ISelectionSetBarriers
        pSelectSetBarriers = New SelectionSetBarriers
        Dim pUNExt As INetworkAnalysisExt
        pUNExt = m_pUtilityNetworkAnalysisExt
        Dim pUNBarriers As INetworkAnalysisExtBarriers
        Dim pUNFlags As INetworkAnalysisExtFlags

        'TraceSolver Object
        Dim pNetwork As IUtilityNetwork
        ' The network is assigned to an IUtilityNetwork variable. If the current network does not
        ' support that interface, the assignment raises and control goes to L0.
        pNetwork = pUNExt.CurrentNetwork.Network
        Dim pNetSolver As INetSolver
        pNetSolver = New TraceFlowSolver
        pNetSolver.SourceNetwork = pNetwork
        pUNBarriers = m_pUtilityNetworkAnalysisExt

        'Retrieve barriers from Utility Network Analysis Environment
        pUNBarriers.CreateElementBarriers(pJunctionBarriers, pEdgeBarriers)
        pUNBarriers.CreateSelectionBarriers(pSelectSetBarriers)
        pNetSolver.ElementBarriers(esriElementType.esriETEdge) = pEdgeBarriers
        pNetSolver.ElementBarriers(esriElementType.esriETJunction) = pJunctionBarriers
        pNetSolver.SelectionSetBarriers = pSelectSetBarriers

        'Disable feature classes that are not traversable (typically line feature classes)
        Dim i As Integer
        Dim pFeatureLayer As IFeatureLayer
        For i = 0 To pUNExt.FeatureLayerCount - 1
            pFeatureLayer = pUNExt.FeatureLayer(i)
            If pUNBarriers.GetDisabledLayer(pFeatureLayer) Then
                pNetSolver.DisableElementClass(pFeatureLayer.FeatureClass.FeatureClassID)
            End If
        Next

        'Retreive Weight Filters from Utility Network Analysis Environment
        Dim pWeightsFilter As INetworkAnalysisExtWeightFilter
        pWeightsFilter = m_pUtilityNetworkAnalysisExt
        Dim pSolverWeights As INetSolverWeights
        pSolverWeights = pNetSolver
        Dim pSchema As INetSchema
        ' The utility network object also implements INetSchema, which turns weight names into
        ' INetWeight objects.
        pSchema = pNetwork
        Dim pWeight As INetWeight
        Dim numFilters As Integer
        Dim ranges1() As Object
        Dim ranges2() As Object
        Dim wType As esriWeightFilterType
        Dim inclusive As Boolean

        ' Inside the With block, the dot-prefixed calls go to pWeightsFilter.
        With pWeightsFilter

            'Junction weight
            numFilters = pWeightsFilter.FilterRangeCount(esriElementType.esriETJunction)
            If numFilters > 0 Then
                pWeight = pSchema.WeightByName(.JunctionWeightFilterName)
                .GetFilterType(esriElementType.esriETJunction, wType, inclusive)
                pSolverWeights.JunctionFilterWeight = pWeight
                pSolverWeights.SetFilterType(esriElementType.esriETJunction, wType, inclusive)
                ' ReDim sizes the range arrays for the junction filters. The edge block resizes
                ' them again, which discards the junction values after they have already been
                ' handed to the solver.
                ReDim ranges1(0 To numFilters - 1)
                ReDim ranges2(0 To numFilters - 1)
                For i = 0 To numFilters - 1
                    .GetFilterRange(esriElementType.esriETJunction, i, ranges1(i), ranges2(i))
                Next i
                ' Passes numFilters together with the first element of each array, which is the
                ' argument form this interface's SetFilterRanges takes.
                pSolverWeights.SetFilterRanges(esriElementType.esriETJunction, numFilters, ranges1(0), ranges2(0))
            End If

            'Edge weight
            numFilters = pWeightsFilter.FilterRangeCount(esriElementType.esriETEdge)
            If numFilters > 0 Then
                .GetFilterType(esriElementType.esriETEdge, wType, inclusive)
                pWeight = pSchema.WeightByName(.FromToEdgeWeightFilterName)
                pSolverWeights.FromToEdgeFilterWeight = pWeight
                pWeight = pSchema.WeightByName(.ToFromEdgeWeightFilterName)
                pSolverWeights.ToFromEdgeFilterWeight = pWeight
                ReDim ranges1(0 To numFilters - 1)
                ReDim ranges2(0 To numFilters - 1)
                For i = 0 To numFilters - 1
                    .GetFilterRange(esriElementType.esriETEdge, i, ranges1(i), ranges2(i))
                Next i
                pSolverWeights.SetFilterType(esriElementType.esriETEdge, wType, inclusive)
                pSolverWeights.SetFilterRanges(esriElementType.esriETEdge, numFilters, ranges1(0), ranges2(0))
            End If
        End With

        ' The solver created as INetSolver is the same object used here through
        ' ITraceFlowSolverGEN to set origins and the flow option.
        Dim pTraceFlowSolver As ITraceFlowSolverGEN
        pTraceFlowSolver = pNetSolver
        pUNFlags = m_pUtilityNetworkAnalysisExt


        'Retreive Flows and Flow Endpoints from Utility Network Analysis Environment

        'Edge Flows
        Dim numEdgeFlags As Integer
        numEdgeFlags = pUNFlags.EdgeFlagCount
        ' Edge flags become solver origins the same way as in UTIL_coreTraceSetup2; with no flags
        ' the block is skipped.
        If numEdgeFlags <> 0 Then

            Dim pEdgeFlags(0 To numEdgeFlags - 1) As IEdgeFlag
            Dim pFlag As IFlagDisplay
            Dim pEdgeFlag As IEdgeFlagDisplay
            Dim pNwFlag As INetFlag

            For i = 0 To (numEdgeFlags - 1)
                pFlag = pUNFlags.EdgeFlag(i)
                pEdgeFlag = pFlag
                pNwFlag = New EdgeFlag
                ' Position belongs to IEdgeFlag and the IDs belong to INetFlag, so the same new
                ' object is used through both interfaces.
                CType(pNwFlag, IEdgeFlag).Position = CSng(pEdgeFlag.Percentage)
                pNwFlag.UserClassID = pFlag.FeatureClassID
                pNwFlag.UserID = pFlag.FID
                pNwFlag.UserSubID = pFlag.SubID
                pEdgeFlags(i) = pNwFlag
            Next i

            pTraceFlowSolver.PutEdgeOrigins(pEdgeFlags)
        End If


        'Junction flows
        Dim numJunctionFlags As Integer
        numJunctionFlags = pUNFlags.JunctionFlagCount
        If numJunctionFlags <> 0 Then

            Dim pJunctionFlags(0 To numJunctionFlags - 1) As IJunctionFlag
            Dim pNwFlag As INetFlag
            Dim pFlag As IFlagDisplay
            For i = 0 To (numJunctionFlags - 1)
                pFlag = pUNFlags.JunctionFlag(i)
                pNwFlag = New JunctionFlag
                pNwFlag.UserClassID = pFlag.FeatureClassID
                pNwFlag.UserID = pFlag.FID
                pNwFlag.UserSubID = pFlag.SubID
                pJunctionFlags(i) = pNwFlag
            Next

            pTraceFlowSolver.PutJunctionOrigins(pJunctionFlags)

        End If

        'Set trace direction
        Dim pTraceTasks As ITraceTasks
        pTraceTasks = m_pUtilityNetworkAnalysisExt
        pTraceFlowSolver.TraceIndeterminateFlow = (pTraceTasks.TraceIndeterminateFlow)

        UTIL_CoreTraceSetup = pTraceFlowSolver

        Exit Function

' Reached on any error during setup. The function result is then Nothing, which callers must
' check.
L0:
        MsgBox("Unexpected error: Make sure you have selected a network, with a network flag")

    End Function


    ''' <summary>
    ''' Matches names without regard to case. A layer inside a group layer has no map index of its
    ''' own, so the group's index is returned. Returns 0 when nothing matches, which is the same
    ''' value as a match on the first top-level layer.
    ''' </summary>
    Public Function GetLayerByNumber(ByRef pMap As IMap, ByRef sLayerName As String) As Integer

        On Error GoTo L0

        Dim i As Integer
        Dim j As Integer

        Dim pGeoLayer As ICompositeLayer

        ' At each index the top-level layer is tested first. For a group layer, only its direct
        ' children are tested next, so layers nested more deeply are not found.
        For i = 0 To pMap.LayerCount - 1
            If UCase(pMap.Layer(i).Name) = UCase(sLayerName) Then
                Return i
            End If

            'If group layer then drill down
            If TypeOf pMap.Layer(i) Is ESRI.ArcGIS.Carto.IGroupLayer Then
                pGeoLayer = pMap.Layer(i)
                For j = 0 To pGeoLayer.Count - 1
                    If UCase(pGeoLayer.Layer(j).Name) = UCase(sLayerName) Then Return i
                Next
            End If
        Next i
        ' Reached only when nothing matched; the function result is still its default value 0.
        GC.Collect()
        pGeoLayer = Nothing
        Exit Function
L0:
        MsgBox("GetLayerbyNumber - " & Err.Description)
        pGeoLayer = Nothing

    End Function

    ''' <summary>
    ''' Fills the combo box with the names of the tables in the workspace of the layer named
    ''' strName. It skips estuaryreach_info4 and any name ending in _Nsource, _Psource or
    ''' _Sedsource, the suffixes the Create_sourcetable methods give their output. If no top-level
    ''' layer has exactly that name, pLayer stays Nothing, the cast below raises, and L0 reports it.
    ''' </summary>
    Public Sub LoopTables(ByRef strName As String, ByRef m_cbo4 As System.Windows.Forms.ComboBox)

        'builds combobox of tables in workspace (used to be inwards and outwards tables)
        'not called
        On Error GoTo L0


        m_application = My.ArcMap.ThisApplication
        Dim pMapDoc As IMxDocument
        Dim pMap As IMap
        Dim pActiveView As IActiveView

        pMapDoc = m_application.Document
        pMap = pMapDoc.FocusMap
        pActiveView = pMap

        Dim pLayer As ILayer = Nothing
        Dim pFeatLayer As IFeatureLayer

        Dim pEnumDataset As IEnumDataset
        Dim pDataset As IDataset
        Dim k As Integer

        'Find a feature layer in the active view
        For k = 0 To pMap.LayerCount - 1
            If pMap.Layer(k).Name = strName Then
                pLayer = pMap.Layer(k)
                Exit For
            End If
        Next k

        ' The layer's dataset gives its workspace. Only datasets of table type are enumerated, so
        ' feature classes are left out of the list.
        pEnumDataset = CType(pLayer, IDataset).Workspace.Datasets(esriDatasetType.esriDTTable)

        pDataset = pEnumDataset.Next

        ' Cleared first, so repeated calls replace the list rather than add to it.
        m_cbo4.Items.Clear()

        Do Until pDataset Is Nothing
            ' The pattern '*_Nsource' matches any name ending in that suffix; for example
            ' 'Scene1_Nsource' is left out.
            If pDataset.Name <> "estuaryreach_info4" And Not pDataset.Name Like "*_Nsource" And Not pDataset.Name Like "*_Psource" And Not pDataset.Name Like "*_Sedsource" Then
                m_cbo4.Items.Add(pDataset.Name)
            End If
            pDataset = pEnumDataset.Next
        Loop
        GC.Collect()

        pLayer = Nothing
        pMap = Nothing
        pEnumDataset = Nothing
        pDataset = Nothing

        Exit Sub

L0:
        MsgBox("In LoopTables - " & Err.Description)
    End Sub


    ''' <summary>
    ''' Adds to the combo box the est_name of every feature in the layer named strName whose est__
    ''' value is at least 0. The combo box is not cleared first, so each call appends to what it
    ''' already holds. The global g_estuary ends up holding the last name added.
    ''' </summary>
    Public Sub Get_Estuary(ByRef strName As String, ByRef m_cbo6 As System.Windows.Forms.ComboBox)

        'not called
        'builds combobox of estuaries in workspace
        On Error GoTo L0


        m_application = My.ArcMap.ThisApplication
        Dim pMapDoc As IMxDocument
        Dim pMap As IMap
        Dim pActiveView As IActiveView

        pMapDoc = m_application.Document
        pMap = pMapDoc.FocusMap
        pActiveView = pMap

        Dim pLayer As ILayer = Nothing
        Dim k As Integer

        'Find a feature layer in the active view
        For k = 0 To pMap.LayerCount - 1
            If pMap.Layer(k).Name = strName Then
                pLayer = pMap.Layer(k)
                Exit For
            End If
        Next k



        Dim pFeatureClass As IFeatureClass
        pFeatureClass = CType(pLayer, IFeatureLayer).FeatureClass

        Dim pQueryFilter As IQueryFilter
        pQueryFilter = New QueryFilter
        pQueryFilter.WhereClause = "est__ >= 0"

        Dim pCursor As ICursor
        pCursor = Nothing

        Dim pSelectionSet As ISelectionSet
        ' An ID-set selection stores only object IDs. The Search below fetches the full rows,
        ' applying the same filter again.
        pSelectionSet = pFeatureClass.Select(pQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
        pSelectionSet.Search(pQueryFilter, False, pCursor)

        Dim selected_count As Integer
        selected_count = pSelectionSet.Count

        Dim pFeature As IFeature
        'Runs through selection set and adds each estuary name
        pFeature = pCursor.NextRow()
        Do Until pFeature Is Nothing


            ' FindField returns -1 when est_name is missing, and Value(-1) then raises, sending
            ' control to L0.
            g_estuary = pFeature.Value(pFeature.Fields.FindField("est_name"))
            m_cbo6.Items.Add(g_estuary)
            pFeature = pCursor.NextRow()
        Loop

        pFeature = Nothing
        GC.Collect()


        pLayer = Nothing
        pMap = Nothing

        Exit Sub

L0:
        MsgBox("In get_estuary - " & Err.Description)
    End Sub

    ''' <summary>
    ''' Binary search over a sorted array that can be ascending or descending. The direction is
    ''' inferred by comparing element LBound+1 with element lastEl. Element LBound is never
    ''' examined, and a match returns its index, while an absent value returns LBound. Example: arr
    ''' = {x, 2, 5, 9, 14}, search 9, lastEl 4. Middle 2 holds 5 &lt; 9, so start becomes 3. Middle
    ''' 3 holds 9, so 3 is returned.
    ''' </summary>
    Public Function BinarySearch(ByRef arr() As Integer, ByRef search As Integer, ByRef lastEl As Integer) As Integer

        'finds the _relative_ position of a value within an array
        If IsNothing(lastEl) = True Then
            lastEl = UBound(arr)
        End If
        Dim start As Integer = LBound(arr) + 1
        Dim last As Integer = lastEl
        ' True when the values fall from start to last. The Xor below then reverses each
        ' comparison, so the same halving works on descending data.
        Dim inverse As Boolean = (arr(start) > arr(last))
        Dim index As Integer = start - 1
        Do
            ' Integer division picks the lower middle; for example start 3 and last 4 give 3.
            Dim medium As Integer = (start + last) \ 2
            If arr(medium) = search Then
                index = medium
                Exit Do
            End If
            If (arr(medium) < search) Xor inverse Then
                start = medium + 1
            Else
                last = medium - 1
            End If
        Loop While start <= last
        Return index

    End Function


    ''' <summary>
    ''' Returns the first top-level layer whose name equals LayerName, cast to IFeatureLayer, or
    ''' Nothing when none matches. Layers inside groups are not searched. A matching layer of
    ''' another kind makes CType raise to the caller, since there is no handler here.
    ''' </summary>
    Public Function GetFeatureLayer(ByRef LayerName As String) As IFeatureLayer

        'not called
        GetFeatureLayer = Nothing 'In case not found

        ' Refreshes the module's application reference before the document is read.
        m_application = My.ArcMap.ThisApplication
        Dim pMap As IMap
        pMap = CType(m_application.Document, IMxDocument).FocusMap
        Dim i As Integer

        For i = 0 To pMap.LayerCount - 1
            If pMap.Layer(i).Name = LayerName Then
                GetFeatureLayer = CType(pMap.Layer(i), IFeatureLayer)
                Exit For
            End If
        Next

        Return GetFeatureLayer
    End Function


''' <summary>
''' Same horizontal-scale rule as Pixels2MapUnits, but for a Double pixel count, so fractions
''' convert too: 2.5 pixels at 5 map units per pixel give 12.5. On an error it shows a message and
''' returns 0.
''' </summary>
Public Function ConvertPixelsToMapUnits(ByRef pActiveView As IActiveView, ByRef pixelUnits As Double) As Double

    On Error GoTo L0

    'Obtain the bounds of the pixel
    Dim convertFactor As Short = (pActiveView.ScreenDisplay.DisplayTransformation.DeviceFrame.right _
     - pActiveView.ScreenDisplay.DisplayTransformation.DeviceFrame.left)
    Dim pVisibleBounds As IEnvelope = pActiveView.ScreenDisplay.DisplayTransformation.VisibleBounds
    Dim pixelExtent As Double = pVisibleBounds.Width / convertFactor
    Return (pixelUnits * pixelExtent)

L0:
    MsgBox("Error in ConvertPixelsToMapUnits - " & Err.Description)

End Function

''' <summary>
''' Replaces every occurrence of from_str with to_str, scanning left to right without rescanning
''' inserted text. So "aa" with "a" replaced by "aa" gives "aaaa". Example: "a-b-c" with "-"
''' replaced by "+" appends "a+" and then "b+", then appends the leftover "c", giving "a+b+c". An
''' empty txt returns Nothing, because new_txt starts as Nothing and the loop never runs.
''' </summary>
Public Function ReplaceText(ByVal txt As String, ByVal from_str As String, ByVal to_str As String) As String

    'replace sub-strings in a string 
    ' Find from_str in txt replacing with to_str.
    ' Loop to replace multiple instances.
    Dim pos As Short
    Dim new_txt As String
    Dim from_len As Short

    new_txt = Nothing
    from_len = Len(from_str)

    Do While Len(txt) > 0
        ' See if from_str is in this text.
        pos = InStr(txt, from_str)

        ' If from_str is not in txt, add the
        ' text to new_txt and remove it from
        ' txt.
        If pos = 0 Then
            new_txt = new_txt & txt
            txt = ""


            ' from_str is in txt. Copy the text
            ' before from_str, add to_str, and
            ' remove that text from txt.
        Else
            new_txt = new_txt & Left$(txt, pos - 1) & _
                    to_str
            ' Mid starting at pos + from_len drops the matched text. With "a-b-c", pos 2 and
            ' length 1, what remains is "b-c".
            txt = Mid$(txt, pos + from_len)
        End If
    Loop

    ' Return the result.
    ReplaceText = new_txt

End Function

''' <summary>
''' Switches the table of contents to the contents view with the given name, and does nothing if
''' that view is already current. An unknown name only produces a warning message, so callers such
''' as Add_StdTable carry on either way.
''' </summary>
Public Sub ChangeArcMapTOC_ContentsView(ByRef newContentsViewName As String)
    'changes the contents view in the arcmap TOC display (as can now have more than one).  Usually Display, List, Source or S/C
    'for use with changing tocs in code
    Dim bExists As Boolean
    On Error GoTo L0
    ' Uses the module's m_application, which this method never reassigns, so it depends on the
    ' reference set when the module started or by an earlier method.
    Dim pMxDocument As IMxDocument = CType(m_application.Document, IMxDocument)

    'check if not current contents view

    If pMxDocument.CurrentContentsView.Name = newContentsViewName Then Exit Sub

    'check if named contents view exists - if so, set
    Dim lContentsViewIndex As Short
    Dim pContentsView As IContentsView = Nothing
    ' The loop stops at the first match and leaves pContentsView on it. Without a match, bExists
    ' stays False and the method leaves before switching.
    For lContentsViewIndex = 0 To pMxDocument.ContentsViewCount - 1
        pContentsView = pMxDocument.ContentsView(lContentsViewIndex)
        If pContentsView.Name = newContentsViewName Then
            bExists = True
            Exit For
        End If
    Next

    If Not bExists Then
        MsgBox("Contents view '" & newContentsViewName & "' does not exist", MsgBoxStyle.Exclamation, "Could not change contents view")
        Exit Sub
    End If

    'set new contents view
    pMxDocument.CurrentContentsView = pContentsView
    Exit Sub

L0:
    MsgBox(Err.Description, MsgBoxStyle.Exclamation, "Could not change contents view")
End Sub


    ''' <summary>
    ''' Loads a raster file, given by full path, into the focus map as a new raster layer placed
    ''' just below the top layer. The path is split into a folder, opened as a raster workspace, and
    ''' a file name, opened as a dataset in that workspace.
    ''' </summary>
    Public Sub LoadImage(ByVal ImageName As String)
        'part of the GIS imaging
        'imports tif image into project
        On Error GoTo L0

        Dim pMap As IMap
        Dim pActiveView As IActiveView
        pMap = CType(m_application.Document, IMxDocument).FocusMap
        pActiveView = pMap

        Dim datasetName As String = Nothing
        Dim rpath As String = Nothing
        Dim i As Integer

        ' Scans backwards so the split happens at the last backslash: 'D:\maps\out.tif' gives
        ' rpath 'D:\maps' and datasetName 'out.tif'. With no backslash both stay Nothing, and
        ' opening the workspace then fails.
        For i = Len(ImageName) To 1 Step -1
            If Mid(ImageName, i, 1) = "\" Then
                datasetName = Mid(ImageName, i + 1, Len(ImageName))
                rpath = Mid(ImageName, 1, i - 1)
                Exit For
            End If
        Next

        Dim rasterWorkspace As IRasterWorkspace2
        ' OpenRasterWorkspace returns Nothing on failure. The OpenRasterDataset call on Nothing
        ' then raises, and L0 reports it.
        rasterWorkspace = OpenRasterWorkspace(rpath)

        Dim rasterDataset As IRasterDataset
        rasterDataset = rasterWorkspace.OpenRasterDataset(datasetName)
        If rasterDataset Is Nothing Then
            MsgBox("Image file not found")
            Exit Sub
        End If

        Dim rasterLayer As IRasterLayer
        rasterLayer = New RasterLayer
        rasterLayer.CreateFromDataset(rasterDataset)

        ' Add the layer to the map and move it to position 1
        pMap.AddLayer(rasterLayer)
        ' Index 0 is the top of the map's layer list, so moving to index 1 puts the image in
        ' second place.
        pMap.MoveLayer(rasterLayer, 1)
        m_application.StatusBar.Message(0) = "Image loaded"
        Exit Sub

L0:
        MsgBox("Unexpected Error in LoadImage" & vbLf & vbLf & vbLf)
    End Sub

    ''' <summary>
    ''' Writes the focus map, not the layout, to a 300-dpi TIFF named by g_ImageName. It scales the
    ''' view's screen-sized export frame by 300/96 to get the output pixel size, then opens a device
    ''' context with StartExporting. It draws the map into that context with Output, then finishes
    ''' and cleans up. There is no error handler, so errors go to the caller's handler; SaveImage
    ''' provides one.
    ''' </summary>
    Public Sub ExportActiveView2()
        'image export
        Dim pExportActiveView As IActiveView
        pExportActiveView = CType(CType(m_application.Document, IMxDocument).FocusMap, ESRI.ArcGIS.Carto.IActiveView)

        'Create an ExportTIFF COM object and QI for the IExport interface
        Dim pExport As IExport
        pExport = New ExportTIFF

        Dim ExportFrame As tagRECT
        Dim pExportFrame As IEnvelope
        Dim ScreenResolution, PPI As Short
        Dim hDC As Integer
        Dim resamplingRatio, LW As Integer
        Dim pPixelBounds As IEnvelope
        Dim pExportGT As IExportTIFF
        Dim pExportWF As IWorldFileSettings
        Dim outPutImageName As String = g_ImageName


        ' A name without '.tif' gets '.' plus the last three characters of the exporter's filter.
        ' outPutImageName follows the same name so the final message shows the file that was
        ' written.
        If IsNothing(g_ImageName) = True Or IsDBNull(g_ImageName) = True Then
            MsgBox("Enter a file name")
            Exit Sub
        ElseIf InStr(g_ImageName, ".tif") = 0 Then
            pExport.ExportFileName = g_ImageName & "." & Right(pExport.Filter, 3)
            outPutImageName = g_ImageName & "." & Right(pExport.Filter, 3)
        Else
            pExport.ExportFileName = g_ImageName
        End If

        'the screen resolution in dpi
        'and the desired pixel resolution
        ScreenResolution = 96
        PPI = 300
        pExport.Resolution = PPI

        ExportFrame.left = 0
        ExportFrame.top = 0
        ' The frame is scaled from screen to output resolution: an 800 x 600 pixel view times
        ' 300/96 = 3.125 gives 2500 x 1875 output pixels. '/' gives a Double ratio even though
        ' both operands are Short, so the factor is not cut down to 3.
        ExportFrame.right = (pExportActiveView.ExportFrame.right * (PPI / ScreenResolution))
        ExportFrame.bottom = (pExportActiveView.ExportFrame.bottom * (PPI / ScreenResolution))

        ' PixelBounds takes an envelope, so the same rectangle is copied into one.
        pExportFrame = New Envelope
        pExportFrame.PutCoords(ExportFrame.left, ExportFrame.top, ExportFrame.right, ExportFrame.bottom)

        pPixelBounds = pExportFrame
        pExport.PixelBounds = pPixelBounds

        'Call the pExport StartExporting method to begin outputing the graphics
        Dim hDCPrn As Integer
        pExportGT = pExport
        pExportWF = pExport

        'set geoTiff properties and worldfile if this is a map
        If TypeOf pExportActiveView Is IMap Then
            pExportGT.GeoTiff = True
            pExportWF.MapExtent = pExportActiveView.Extent
        End If
        ' StartExporting returns the device-context handle that Output draws into. FinishExporting
        ' must follow Output for the file to be written, and Cleanup then releases the exporter.
        hDCPrn = pExport.StartExporting

        pExportActiveView.Output(hDCPrn, pExport.Resolution, ExportFrame, Nothing, Nothing)

        'Finish the export operation
        pExport.FinishExporting()

        'Cleanup the export object
        pExport.Cleanup()

        MessageBox.Show("Finished Exporting " & outPutImageName)
        GC.Collect()
        pExportGT = Nothing
        pExportWF = Nothing
    End Sub

    ''' <summary>
    ''' Adds pTable to the focus map as a standalone table, stores it in the global g_pStTab, binds
    ''' a TableWindow to it and switches the table of contents to the 'Source' view. The
    ''' Create_sourcetable methods call it last, after their rows are flushed. Only errors after the
    ''' On Error line show the message; the document lookups before it pass their errors to the
    ''' caller.
    ''' </summary>
    Public Sub Add_StdTable(ByRef pTable As ITable)
        'begins standalone table window (which is like a standard table + now in layerout view)
        Dim pMapDocument As IMxDocument
        pMapDocument = CType(m_application.Document, IMxDocument)
        Dim pMap As IMap
        pMap = pMapDocument.FocusMap
        Dim pActiveView As IActiveView
        pActiveView = pMap

        On Error GoTo L0
        'Create the standalone table
        Dim pStandaloneTable As IStandaloneTable
        pStandaloneTable = New StandaloneTable
        pStandaloneTable.Table = pTable

        'Assign the new table to the document - modifies the underlying MXD file
        Dim pStdTabCol2 As IStandaloneTableCollection
        ' The focus map also implements IStandaloneTableCollection, so this cast lets the table be
        ' added to that map.
        pStdTabCol2 = pMap
        pStdTabCol2.AddStandaloneTable(pStandaloneTable)
        g_pStTab = pTable

        'Assign the new table to a table window
        Dim pTableWin As ITableWindow2
        pTableWin = New TableWindow
        pTableWin.StandaloneTable = pStandaloneTable
        pTableWin.Application = m_application
        ' UpdateContents refreshes the table of contents so the new table is listed before the
        ' view switch.
        pMapDocument.UpdateContents()

        ChangeArcMapTOC_ContentsView("Source")

        GC.Collect()
        pStandaloneTable = Nothing
        Exit Sub
L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, 0, "CLUES Add_StdTable")

    End Sub
    ''' <summary>
    ''' Sorts SortArray(1..numRows) in place and applies every swap to PointArray too, so PointArray
    ''' ends in the order of the sorted values; index 0 is never touched. It is a shell sort:
    ''' elements ArrAddCnt apart are compared bubble-fashion, with the gap starting at numRows \ 2
    ''' and halving down to 1. Ascending = False multiplies both sides of each comparison by -1,
    ''' which reverses the order.
    ''' </summary>
    Public Sub SortOIDsByVal(ByRef SortArray() As Integer, ByRef PointArray() As Integer, ByRef numRows As Integer, ByRef Ascending As Boolean)

        'sort of bubble function

        'SortArray is the values to be sorted
        'PointLow and PointHigh are arrays that are sorted along
        'with the SortArray. It is useful if you want to sort something
        'else according to the values in the SortArray. This is very
        'useful in Access
        'Make sure to Dim and fill SortArray and PointArray with
        '1 based arrays or add one to the code with "- 1" after "ArrCnt"

        Dim TmpVar, FirstNum, LastingNum, ArrAddCnt, ArrCnt As Integer
        Dim ChangeOrder, Ascd As Short

        If Ascending Then
            Ascd = 1
        Else
            Ascd = -1
        End If
        ' Example: numRows 5 gives gaps 2 and then 1. With gap 2, the pairs compared are 1-3, 2-4
        ' and 3-5.
        ArrAddCnt = numRows \ 2


        Do While ArrAddCnt > 0
            LastingNum = numRows - ArrAddCnt
            Do       'Bubble Sort Routine
                ChangeOrder = 0
                ' Runs up to LastingNum so that ArrCnt + ArrAddCnt never goes past numRows.
                For ArrCnt = 1 To LastingNum
                    If SortArray(ArrCnt) * Ascd > SortArray(ArrCnt + ArrAddCnt) * Ascd Then
                        Swap(SortArray(ArrCnt), SortArray(ArrCnt + ArrAddCnt))
                        Swap(PointArray(ArrCnt), PointArray(ArrCnt + ArrAddCnt))
                        ' Remembers the position of the last swap. No pair beyond it changed, so
                        ' the next pass can stop sooner.
                        ChangeOrder = ArrCnt
                    End If
                Next
                ' A last swap at position 3 with gap 1 gives LastingNum 2, so the next pass
                ' compares only pairs 1-2 and 2-3. When no swap happens, ChangeOrder stays 0 and
                ' the gap is halved.
                LastingNum = ChangeOrder - ArrAddCnt
            Loop Until ChangeOrder = 0  'End of Bubble Sort Routine
            ArrAddCnt = ArrAddCnt \ 2
        Loop
    End Sub
    ''' <summary>
    ''' Exchanges two values through Object parameters. Integer array elements passed here are
    ''' copied into temporary values and written back when the call returns, which is how the arrays
    ''' in SortOIDsByVal are changed.
    ''' </summary>
    Private Sub Swap(ByRef Var1 As Object, ByRef Var2 As Object)

        'swaps two values

        Dim TmpVar As Object
        TmpVar = Var1
        Var1 = Var2
        Var2 = TmpVar
    End Sub
    ''' <summary>
    ''' Creates a feature in pFeatureClass with the given shape. It sets grid_code to the new FID
    ''' plus one, writes the global g_landUse into Landuse, puts 100 in the percentage field chosen
    ''' from g_landUse, and stores the feature.
    ''' </summary>
    Public Sub CreateFeature(ByRef pFeatureClass As IFeatureClass, ByRef pGeometry As IGeometry)

        'not called, never used
        'creates a new feature from a geometry
        Dim pFeature As IFeature

        pFeature = pFeatureClass.CreateFeature

        pFeature.Shape = pGeometry

        Dim EMR_fieldLU As Short
        Dim LU_fieldLU As Short
        Dim FID_field As Short
        Dim O_fieldLU As Short
        Dim LC_fieldN As Short
        Dim ID_fieldN As Short
        Dim LC_fieldP As Short
        Dim ID_fieldP As Short

        Dim SB_field As Short
        Dim D_field As Short
        Dim SBI_field As Short
        Dim S_field As Short
        Dim MZ_field As Short
        Dim SBG_field As Short
        Dim OA_field As Short
        Dim tissdg_field As Short
        Dim M_field As Short
        Dim O_field As Short
        Dim p_field As Short
        Dim kf_field As Short
        Dim A_field As Short
        Dim grapes_field As Short
        Dim other_field As Short

        ' FindField returns -1 for any name the class lacks. A missing percentage field is then
        ' skipped by the lPercIndex > 0 test, but a missing FID, grid_code or Landuse field makes
        ' the Value calls below raise.
        EMR_fieldLU = pFeatureClass.Fields.FindField("grid_code")
        LU_fieldLU = pFeatureClass.Fields.FindField("Landuse")
        FID_field = pFeatureClass.Fields.FindField("FID")
        LC_fieldN = pFeatureClass.Fields.FindField("LC_NATIVE")
        LC_fieldP = pFeatureClass.Fields.FindField("LC_EXOTIC")
        ID_fieldN = pFeatureClass.Fields.FindField("LC_SCRUB")
        ID_fieldP = pFeatureClass.Fields.FindField("LC_WATER")
        O_fieldLU = pFeatureClass.Fields.FindField("LC_URBAN")
        SB_field = pFeatureClass.Fields.FindField("DAIRY")
        D_field = pFeatureClass.Fields.FindField("DEER")
        SBI_field = pFeatureClass.Fields.FindField("INTENSIV")
        S_field = pFeatureClass.Fields.FindField("HILL")
        MZ_field = pFeatureClass.Fields.FindField("HIGH")
        SBG_field = pFeatureClass.Fields.FindField("PAST_UNGR")
        OA_field = pFeatureClass.Fields.FindField("PAST_OTH_A")
        tissdg_field = pFeatureClass.Fields.FindField("TUSS_DAIRY")
        M_field = pFeatureClass.Fields.FindField("MAIZE")
        O_field = pFeatureClass.Fields.FindField("ONIONS")
        p_field = pFeatureClass.Fields.FindField("POTATOES")
        kf_field = pFeatureClass.Fields.FindField("KIWIFRUIT")
        A_field = pFeatureClass.Fields.FindField("APPLES")
        grapes_field = pFeatureClass.Fields.FindField("GRAPES")
        other_field = pFeatureClass.Fields.FindField("other")

        Dim lPercIndex As Short

        'changed in phase 2 because of recoding in 2009
        'replaced everything after plant_for

        If UCase(g_landUse) = "DAIRY" Then
            lPercIndex = SB_field

        ElseIf UCase(g_landUse) = "SBINTEN" Then
            lPercIndex = SBI_field

        ElseIf UCase(g_landUse) = "SBHILL" Then
            lPercIndex = S_field

        ElseIf UCase(g_landUse) = "SBHIGH" Then
            lPercIndex = MZ_field

        ElseIf UCase(g_landUse) = "DEER" Then
            lPercIndex = D_field

        ElseIf UCase(g_landUse) = "OTHER_ANIM" Then
            lPercIndex = OA_field

        ElseIf UCase(g_landUse) = "MAIZE" Then
            lPercIndex = M_field

        ElseIf UCase(g_landUse) = "ONIONS" Then
            lPercIndex = O_field

        ElseIf UCase(g_landUse) = "POTATOES" Then
            lPercIndex = p_field

        ElseIf UCase(g_landUse) = "KIWIFRUIT" Then
            lPercIndex = kf_field

        ElseIf UCase(g_landUse) = "APPLES" Then
            lPercIndex = A_field

        ElseIf UCase(g_landUse) = "GRAPES" Then
            lPercIndex = grapes_field

        ElseIf UCase(g_landUse) = "PLANT_FOR" Then
            lPercIndex = LC_fieldP

        ElseIf UCase(g_landUse) = "NAT_FOR" Then
            lPercIndex = LC_fieldN

        ElseIf UCase(g_landUse) = "SCRUB" Then
            lPercIndex = ID_fieldN

        ElseIf UCase(g_landUse) = "URBAN" Then
            lPercIndex = O_fieldLU

        ElseIf UCase(g_landUse) = "OTHER" Then
            lPercIndex = other_field

        End If

        Dim FID_value As Short
        ' The object ID is assigned when CreateFeature runs, so it can be read here before Store.
        FID_value = pFeature.Value(FID_field)

        pFeature.Value(EMR_fieldLU) = FID_value + 1

        pFeature.Value(LU_fieldLU) = g_landUse
        ' Skips both a missing field (-1) and an unmatched code (0). Field index 0 itself is
        ' therefore never written here.
        If lPercIndex > 0 Then pFeature.Value(lPercIndex) = 100.0
        pFeature.Store()

    End Sub
    ''' <summary>
    ''' Shows the hourglass cursor, then writes the numbers 0 to 10000 to the status bar one after
    ''' another. The delay lasts as long as those 10001 updates take.
    ''' </summary>
    Public Sub WaitCurs()

        'for timer
        'changes cursor to hour glass ie egg timer type thing
        'not called
        Dim pCursor As IMouseCursor
        pCursor = New MouseCursor

        pCursor.SetCursor(2) 'crHourglass  : hour glass
        Dim i As Short
        For i = 0 To 10000
            m_application.StatusBar.Message(0) = Str(i)
        Next
    End Sub

    ''' <summary>
    ''' Opens the shapefile called name in folder sDir and returns its feature class. It returns
    ''' Nothing without a message if sDir is not a shapefile workspace, and shows a message and
    ''' returns Nothing if opening fails.
    ''' </summary>
    Public Function OpenShapeFile(ByRef sDir As String, ByRef name As String) As IFeatureClass

        'open a shapefile in the workspace
        On Error GoTo L0

        OpenShapeFile = Nothing

        Dim pWorkspaceFactory As IWorkspaceFactory
        pWorkspaceFactory = New ShapefileWorkspaceFactory

        If Not pWorkspaceFactory.IsWorkspace(sDir) Then
            Exit Function
        End If

        Dim pPropertySet As IPropertySet
        pPropertySet = New PropertySet
        ' For a shapefile workspace, the DATABASE property is the folder that holds the
        ' shapefiles.
        pPropertySet.SetProperty("DATABASE", sDir)

        Dim pWorkspace As IWorkspace
        pWorkspace = pWorkspaceFactory.Open(pPropertySet, 0)

        Dim pFeatureWorkspace As IFeatureWorkspace

        pFeatureWorkspace = pWorkspace

        Dim pFeatureClass As IFeatureClass
        pFeatureClass = pFeatureWorkspace.OpenFeatureClass(name)

        Return pFeatureClass

L0:
        MsgBox("Unexpected error:" & vbCrLf & Err.Description, 0, "CLUES OpenShaspefile")

    End Function

    ''' <summary>
    ''' Opens the shapefile name in folder Path and adds it to the focus map as a new feature layer
    ''' named after the class alias. There is no error handler, so a bad folder or name raises to
    ''' the caller.
    ''' </summary>
    Public Sub AddShapeFile(ByRef Path As String, ByRef name As String)

        'adds shapefile to workspace
        m_application = My.ArcMap.ThisApplication

        Dim pWSF As IWorkspaceFactory
        pWSF = New ShapefileWorkspaceFactory
        Dim pFWS As IFeatureWorkspace
        pFWS = pWSF.OpenFromFile(Path, 0)
        Dim pFLayer As IFeatureLayer
        pFLayer = New FeatureLayer
        pFLayer.FeatureClass = pFWS.OpenFeatureClass(name)
        pFLayer.Name = pFLayer.FeatureClass.AliasName
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        pMxDoc.FocusMap.AddLayer(pFLayer)
        pMxDoc.UpdateContents()
    End Sub

    ''' <summary>
    ''' Opens raster sName in folder sDir. Any failure, including a workspace that could not be
    ''' opened, returns Nothing instead of raising.
    ''' </summary>
    Public Function OpenRasterDataset(ByRef sDir As String, ByRef sName As String) As IRasterDataset
        'opens a tiff file into a a workspace
        On Error GoTo L0

        OpenRasterDataset = OpenRasterWorkspace(sDir).OpenRasterDataset(sName)
        Exit Function

L0:
        OpenRasterDataset = Nothing

    End Function

    ''' <summary>
    ''' Opens sDir with the raster workspace factory and returns the workspace, or Nothing on any
    ''' error, without a message. LoadImage uses the same object through IRasterWorkspace2.
    ''' </summary>
    Public Function OpenRasterWorkspace(ByRef sDir As String) As IRasterWorkspace
        On Error GoTo L0

        Dim pRWSF As IWorkspaceFactory
        Dim pRWS As IRasterWorkspace
        pRWSF = New RasterWorkspaceFactory

        OpenRasterWorkspace = pRWSF.OpenFromFile(sDir, 0)

        Exit Function

L0:
        OpenRasterWorkspace = Nothing

    End Function

    ''' <summary>
    ''' Returns a cursor over the rows of table that match whereClause. Recycling is off, so each
    ''' fetched row is a separate object that stays valid after the next fetch.
    ''' </summary>
    Public Function PerformAttributeQuery(ByVal table As ITable, ByVal whereClause As String) As ICursor
        'not called, never used
        Dim filter As IQueryFilter = New QueryFilter
        filter.WhereClause = whereClause
        PerformAttributeQuery = table.Search(filter, False)

    End Function

    ''' <summary>
    ''' Places an edge flag on the network edge nearest the global point g_pInputPt, traces from
    ''' every flag the extension holds, and shows the result as a map selection. The order matters.
    ''' The extension is stored in m_pUtilityNetworkAnalysisExt first, then the flag is added to the
    ''' extension. Only after that is UTIL_coreTraceSetup2 called, because it reads both the field
    ''' and the extension's flag list.
    ''' </summary>
    Public Sub CreateEdgeFlag()

        'Purpose:
        '   Create an edge flag near the provided mouse location.  This will be used to denote the trace
        '   origin in a trace or a network analysis using a flag.  Flags are created initially for display
        '   purposes - not for the network.  The network analyst must resolve the flag to the nearest
        '   junction or edge element using a network search tolerance before finding flow/trace.

        Dim i As Integer
        Dim map As IMap

        Dim pUtilityNetworkAnalysisExt As IUtilityNetworkAnalysisExt = Nothing
        Dim pNetworkAnalysisExt As INetworkAnalysisExt
        Dim pNetworkAnalysisExtFlags As INetworkAnalysisExtFlags
        Dim pSolver As ITraceFlowSolverGEN

        Dim pResultEdges As IEnumNetEID
        pResultEdges = New EnumNetEIDArray
        Dim pResultJunctions As IEnumNetEID
        pResultJunctions = New EnumNetEIDArray
        Dim pFlowElements As esriFlowElements
        Dim pTraceEndPoints As Boolean

        Dim pInputPoint As IPoint
        Dim pNetFlag As INetFlag
        Dim dPercentAlong As Double

        Dim lEdgeUserClassID As Integer
        Dim lEdgeUserID As Integer
        Dim lEdgeUserSubID As Integer

        Dim pPointToEID As IPointToEID
        Dim pNewEdgeFlag As EdgeFlag
        Dim pGeom As IPoint

        Dim pDoc As IMxDocument
        Dim pActiveView As IActiveView
        Dim pFeatureClass As IFeatureClass
        Dim pUID As ESRI.ArcGIS.esriSystem.IUID = New UID
        ' A display flag object is created here. It is replaced by pTmpEdgeFlagDisplay once the
        ' nearest edge is known.
        Dim pEdgeFlagDisplay As IEdgeFlagDisplay = New EdgeFlagDisplay
        Dim pFlagDisplay As IFlagDisplay = pEdgeFlagDisplay
        Dim color As IRgbColor
        Dim pFlagSymbol As ISimpleMarkerSymbol

        On Error GoTo L0

        'Obtain the focus map
        map = CType(m_application.Document, IMxDocument).FocusMap

        Dim lTolerance As Integer

        'Obtain Utility Network Analysis extension
        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"

        ' FindExtensionByCLSID returns Nothing when the extension is not loaded, and the test
        ' below catches that.
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)
        pUtilityNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt

        If pUtilityNetworkAnalysisExt Is Nothing Then
            MsgBox("no network")
            Exit Sub
        End If

        'Obtain Network Analyst extension
        pNetworkAnalysisExt = pUtilityNetworkAnalysisExt

        ' NetworkCount 0 means no geometric network is loaded in the map, so there is nothing to
        ' flag.
        If pNetworkAnalysisExt.NetworkCount = 0 Then
            MsgBox("no network")
            Exit Sub
        End If

        'Locate the first network edge layer
        Dim j As Integer
        ' Stops at the first layer whose class is a simple or complex edge, leaving that class in
        ' pFeatureClass.
        For j = 0 To pNetworkAnalysisExt.FeatureLayerCount - 1
            pFeatureClass = pNetworkAnalysisExt.FeatureLayer(j).FeatureClass
            If pFeatureClass.FeatureType = esriFeatureType.esriFTComplexEdge Or _
                pFeatureClass.FeatureType = esriFeatureType.esriFTSimpleEdge Then
                Exit For
            End If
        Next j


        'Contruct an edge-end flag display
        pActiveView = My.ArcMap.Document.ActiveView

        'green marker symbol for the flag
        color = New RgbColor
        ' A pure green (0, 255, 0) square marker of size 7 with no outline. It is kept in
        ' m_pFlagSymbol and given to the flag display below.
        color.Red = 0
        color.Green = 255
        color.Blue = 0

        Dim SMS As New SimpleMarkerSymbol
        SMS.Color = color
        SMS.Outline = False
        SMS.Size = 7
        SMS.Style = esriSimpleMarkerStyle.esriSMSSquare

        m_pFlagSymbol = SMS

        pNetworkAnalysisExt = pUtilityNetworkAnalysisExt
        pNetworkAnalysisExtFlags = pNetworkAnalysisExt
        ' CurrentNetwork is the network selected in the extension. It is Nothing when none is
        ' current, and the check below reports that.
        m_pGeometricNetwork = pNetworkAnalysisExt.CurrentNetwork
        lTolerance = pNetworkAnalysisExt.SnapTolerance

        If m_pGeometricNetwork Is Nothing Then
            MsgBox("There is no current geometric network.")
            Exit Sub
        End If

        'Must find the nearest edge EID in order to determine an inbound EID using the point
        pInputPoint = g_pInputPt
        pActiveView = My.ArcMap.Document.ActiveView

        ' PointToEID needs the geometric network, the map and a tolerance before GetNearestEdge
        ' can search.
        pPointToEID = New PointToEID
        pPointToEID.GeometricNetwork = m_pGeometricNetwork
        pPointToEID.SourceMap = map
        ' The extension's snap tolerance is in pixels, so it is converted to map units at the
        ' current zoom. How far in map units a click may be from an edge therefore depends on the
        ' zoom level.
        pPointToEID.SnapTolerance = Pixels2MapUnits(pNetworkAnalysisExt.SnapTolerance, pActiveView)

        pGeom = Nothing
        ' Fills m_lEID with the nearest edge's EID, pGeom with the point snapped onto that edge,
        ' and dPercentAlong with the relative position along it.
        pPointToEID.GetNearestEdge(pInputPoint, m_lEID, pGeom, dPercentAlong)

        Dim pNetElements As INetElements
        pNetElements = m_pGeometricNetwork.Network
        ' When no edge lies within the tolerance, the EID is not a valid edge. The method then
        ' beeps, reports it on the status bar, and adds no flag and runs no trace.
        If pNetElements.IsValidElement(m_lEID, esriElementType.esriETEdge) = False Then

            Beep()
            m_application.StatusBar.Message(0) = "No edge feature found at this location"
            Exit Sub
        End If

        ' Translates the EID into the feature class ID, feature ID and sub-ID that the flag
        ' display needs.
        pNetElements.QueryIDs(m_lEID, esriElementType.esriETEdge, lEdgeUserClassID, lEdgeUserID, lEdgeUserSubID)

        'As an indicator, setup the flag using multiple display information
        Dim pTmpEdgeFlagDisplay As New EdgeFlagDisplay

        ' The display flag carries the edge's IDs, the snapped point as its geometry and the green
        ' symbol.
        pTmpEdgeFlagDisplay.FeatureClassID = lEdgeUserClassID
        pTmpEdgeFlagDisplay.FID = lEdgeUserID
        pTmpEdgeFlagDisplay.SubID = lEdgeUserSubID
        pTmpEdgeFlagDisplay.Geometry = pGeom
        pTmpEdgeFlagDisplay.Symbol = m_pFlagSymbol

        pEdgeFlagDisplay = pTmpEdgeFlagDisplay
        ' Percentage is set through IEdgeFlagDisplay; UTIL_coreTraceSetup2 later copies it into
        ' the solver flag's Position.
        pEdgeFlagDisplay.Percentage = dPercentAlong

        ' The flag is kept on the extension, so later calls trace from it as well as from their
        ' own flag. clearTraces removes it together with the other flags.
        pNetworkAnalysisExtFlags.AddEdgeFlag(pEdgeFlagDisplay)

        'After creating the flag, refresh the display to show the added flag
        pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

        Dim pTraceFlowSolver As ITraceFlowSolverGEN
        ' Any error inside the setup function has no handler there and ends in L0 here.
        pTraceFlowSolver = UTIL_coreTraceSetup2()

        If pTraceFlowSolver Is Nothing Then

            MsgBox("No Network present")
            Exit Sub
        End If

        'Flow End vs Flow Elements
        Dim pTraceTasks As ITraceTasks
        pTraceTasks = pUtilityNetworkAnalysisExt

        ' TraceEnds chooses between finding only the end elements of the flow and finding every
        ' element along it. TraceFlowElements chooses whether junctions, edges or both are
        ' returned.
        pTraceEndPoints = pTraceTasks.TraceEnds
        pFlowElements = pTraceTasks.TraceFlowElements

        If pTraceEndPoints Then
            ' esriFMConnected finds everything connected to the origins, regardless of flow
            ' direction.
            pTraceFlowSolver.FindFlowEndElements(esriFlowMethod.esriFMConnected, _
                                                 pFlowElements, pResultJunctions, pResultEdges)
        Else
            pTraceFlowSolver.FindFlowElements(esriFlowMethod.esriFMConnected, pFlowElements, _
                                              pResultJunctions, pResultEdges)
        End If

        pNetworkAnalysisExt = pUtilityNetworkAnalysisExt


        ' When the solver returns no junctions, an empty enumerator bound to the network and
        ' element type is used instead. CreateSelection therefore always receives two enumerators.
        If pResultJunctions Is Nothing Then
            Dim pResultEIDs As IEnumNetEIDBuilder
            pResultEIDs = New EnumNetEIDArray
            pResultEIDs.Network = pNetworkAnalysisExt.CurrentNetwork.Network
            pResultEIDs.ElementType = esriElementType.esriETJunction
            m_pResultJunctions = CType(pResultEIDs, IEnumNetEID)
        Else
            m_pResultJunctions = pResultJunctions
        End If

        ' Same substitution for edges: an empty edge enumerator stands in for a missing result.
        If pResultEdges Is Nothing Then
            Dim pResultEIDs As IEnumNetEIDBuilder
            pResultEIDs = New EnumNetEIDArray
            pResultEIDs.Network = pNetworkAnalysisExt.CurrentNetwork.Network
            pResultEIDs.ElementType = esriElementType.esriETEdge
            m_pResultEdges = CType(pResultEIDs, IEnumNetEID)
        Else
            m_pResultEdges = pResultEdges
        End If


        'Although the selection is set, the get elements routine has already been called
        'Refresh the trace results and output to a selection set
        Dim pNetworkAnalysisExtResults As INetworkAnalysisExtResults
        pNetworkAnalysisExtResults = pUtilityNetworkAnalysisExt
        ' Old results are cleared first. ResultsAsSelection makes CreateSelection select the found
        ' features in their layers rather than draw them separately.
        pNetworkAnalysisExtResults.ClearResults()
        pNetworkAnalysisExtResults.ResultsAsSelection = True

        ' Converts the junction and edge EIDs back into features and selects them, which
        ' clearTraces later clears with the map selection.
        pNetworkAnalysisExtResults.CreateSelection(m_pResultJunctions, m_pResultEdges)

        map = Nothing
        pNetworkAnalysisExt = Nothing
        pNetworkAnalysisExtFlags = Nothing
        pInputPoint = Nothing
        pNetElements = Nothing
        pActiveView = Nothing
        pEdgeFlagDisplay = Nothing
        GC.Collect()

        Exit Sub

L0:
        MsgBox("Error in CreateEdgeFlag" & vbCrLf & Err.Description, 0, "CLUES")
    End Sub

    ''' <summary>
    ''' Fetches the extension again and stores it in m_pUtilityNetworkAnalysisExt, then clears its
    ''' barriers, flags and results. It also clears the map selection holding the last trace result
    ''' and refreshes the view. When the extension is missing it only shows a message.
    ''' </summary>
    Public Sub clearTraces()

        'utility tool on tollbar
        'clears the trace flags, barriers and results

        Dim pUtilityNetworkAnalysisExt As IUtilityNetworkAnalysisExt
        Dim pNetworkAnalysisExt As INetworkAnalysisExt
        Dim pNetworkAnalysisExtResults As INetworkAnalysisExtResults
        Dim pNetworkAnalysisExtFlags As INetworkAnalysisExtFlags
        Dim map As IMap
        Dim pUID As ESRI.ArcGIS.esriSystem.IUID = New UID

        On Error GoTo L0
        'Utility network analysis extension
        'Network analyst: network analysis extension functionality
        Dim pMapDoc As IMxDocument = m_application.Document
        map = pMapDoc.FocusMap

        pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"

        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(pUID)

        If m_pUtilityNetworkAnalysisExt Is Nothing Then
            MsgBox("no network")
            Exit Sub
        End If

        pNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt
        pNetworkAnalysisExtResults = pNetworkAnalysisExt
        pNetworkAnalysisExtFlags = pNetworkAnalysisExt
        ' Barriers, flags and results are kept separately on the extension, and each has its own
        ' clear call.
        CType(pNetworkAnalysisExt, INetworkAnalysisExtBarriers).ClearBarriers()
        pNetworkAnalysisExtFlags.ClearFlags()
        pNetworkAnalysisExtResults.ClearResults()
        ' CreateEdgeFlag showed the trace results as a selection, so clearing the results alone
        ' would leave those features selected.
        map.ClearSelection()
        pMapDoc.ActiveView.Refresh()

        GC.Collect()

        Exit Sub

L0:
        MsgBox("Error in ClearTraces" & vbCrLf & Err.Description, 0, "CLUES")
    End Sub

    ''' <summary>
    ''' Rebuilds the table &lt;g_sceneName&gt;_Nsource in the file geodatabase holding the
    ''' 'catchment' layer and fills it with one row per record of sparrown.dat. Each record is a
    ''' HYDSEQ followed by 48 numbers read as load/area pairs. The row's NZREACH comes from the
    ''' HydroEdge feature with that HYDSEQ. While rows are written the table is joined to HydroEdge
    ''' on NZREACH; afterwards the join is removed and the table goes to Add_StdTable. g_abort ends
    ''' False on success and True after an error.
    ''' </summary>
    Public Sub Create_sourcetableN()

        'creates source table for nitrogen loads
        m_application = My.ArcMap.Application

        Dim pMap As IMap
        Dim pActiveView As IActiveView

        pMap = CType(m_application.Document, IMxDocument).FocusMap
        pActiveView = pMap


        ' Errors before this line, such as a missing document, are not handled here and go to the
        ' caller.
        On Error GoTo L0

        Dim fname As String = g_sceneName & "_Nsource"
        g_abort = False

        ' The catchment layer must be a top-level layer with exactly this name. Otherwise pLayer
        ' stays Nothing, the cast below raises, and L0 reports it.
        Dim strLayerName As String = "catchment"
        Dim pLayer As ILayer
        pLayer = Nothing
        Dim hj As Integer = 0

        For hj = 0 To pMap.LayerCount - 1
            If pMap.Layer(hj).Name = strLayerName Then
                pLayer = pMap.Layer(hj)
                Exit For
            End If
        Next

        Dim gbgdb As String
        ' PathName of the catchment layer's workspace gives the geodatabase folder. It is reopened
        ' below with the file geodatabase factory, so the catchment data must live in a file
        ' geodatabase.
        gbgdb = CType(pLayer, IDataset).Workspace.PathName

        Dim pStepProg As ESRI.ArcGIS.esriSystem.IStepProgressor

        ' Progress runs from 0 to 100. It moves to 10 once the schema is built and to 15 before
        ' the file is read, and is hidden at the end or in L0.
        pStepProg = m_application.StatusBar.ProgressBar
        pStepProg.Message = "Creating Source Table...N"
        pStepProg.MaxRange = 100
        pStepProg.MinRange = 0
        pStepProg.StepValue = 10
        pStepProg.Position = 0
        pStepProg.Show()

        Dim pOutTable As ITable = Nothing
        Dim pOutTableName As String = gbgdb & "\" & fname

        Dim pFieldsEdit As IFieldEdit = Nothing
        pFieldsEdit = New Field
        ' The fill loop below addresses fields by position, not by name. Any new field must
        ' therefore keep the load, area and yield triplet pattern after the first three fields.
        pFieldsEdit.Type = esriFieldType.esriFieldTypeOID
        pFieldsEdit.Name = "OID"

        'create the fields and insert into the fieldsCollection
        Dim pFieldsTableTableCollection As IFieldsEdit
        pFieldsTableTableCollection = New Fields
        pFieldsTableTableCollection.AddField(pFieldsEdit)

        Dim pFieldEdit As IFieldEdit = Nothing

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        ' NZREACH is the join key to HydroEdge; HYDSEQ is the key that the .dat file provides.
        pFieldEdit.Name = "NZREACH"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
        pFieldEdit.Name = "HYDSEQ"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "natFor" 'Landuse 1
        pFieldEdit.AliasName = "native forest(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "natA"
        pFieldEdit.AliasName = "native forest area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "natYield"
        pFieldEdit.AliasName = "native forest yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "exoFor" 'Landuse 2
        pFieldEdit.AliasName = "exotic forest(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "exoA"
        pFieldEdit.AliasName = "exotic forest area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "exoYield"
        pFieldEdit.AliasName = "exotic forest yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "scrub" 'Landuse 3
        pFieldEdit.AliasName = "scrub(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "scrubA" 'Landuse 3
        pFieldEdit.AliasName = "scrub area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "scrubYield" 'Landuse 3
        pFieldEdit.AliasName = "scrub yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "urban" 'Landuse 4
        pFieldEdit.AliasName = "urban(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "urbanA"
        pFieldEdit.AliasName = "urban area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "urbanYield"
        pFieldEdit.AliasName = "urban yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "dairy" 'Landuse 5
        pFieldEdit.AliasName = "dairy(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "dairyA"
        pFieldEdit.AliasName = "dairy area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "dairyYield"
        pFieldEdit.AliasName = "dairy yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "deer" 'Landuse 6
        pFieldEdit.AliasName = "deer(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "deerA"
        pFieldEdit.AliasName = "deer area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "deerYield"
        pFieldEdit.AliasName = "deer yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbi" 'Landuse 7
        pFieldEdit.AliasName = "sbi(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbiA"
        pFieldEdit.AliasName = "sbi area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbiYield"
        pFieldEdit.AliasName = "sbi yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbh" 'Landuse 8
        pFieldEdit.AliasName = "sbhill(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbhA"
        pFieldEdit.AliasName = "sbhill area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbhYield"
        pFieldEdit.AliasName = "sbhill yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbhi" 'Landuse 9
        pFieldEdit.AliasName = "sbhigh(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbhiA"
        pFieldEdit.AliasName = "sbhigh area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbhiYield"
        pFieldEdit.AliasName = "sbhigh yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "othPast" 'Landuse 10+11
        pFieldEdit.AliasName = "otherPast(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "othPastA"
        pFieldEdit.AliasName = "otherPast area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "othPastYield"
        pFieldEdit.AliasName = "otherPast yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "tuss" 'Landuse 12
        pFieldEdit.AliasName = "tussock(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "tussA"
        pFieldEdit.AliasName = "tussock area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "tussYield"
        pFieldEdit.AliasName = "tussock yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "othnonPa" 'Landuse 13
        pFieldEdit.AliasName = "othernonPast(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "othnonPaA"
        pFieldEdit.AliasName = "othernonPast area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "othnonPaYield"
        pFieldEdit.AliasName = "othernonPast yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        ' The R-prefixed block starts at field index 39 (3 + 12 × 3), so its first triplet takes
        ' loadArea(24) and loadArea(25).
        pFieldEdit.Name = "RnatFor" 'Landuse 1
        pFieldEdit.AliasName = "Rnative forest(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RnatA"
        pFieldEdit.AliasName = "Rnative forest area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RnatYield"
        pFieldEdit.AliasName = "Rnative forest yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RexoFor" 'Landuse 2
        pFieldEdit.AliasName = "Rexotic forest(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RexoA"
        pFieldEdit.AliasName = "Rexotic forest area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RexoYield"
        pFieldEdit.AliasName = "Rexotic forest yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rscrub" 'Landuse 3
        pFieldEdit.AliasName = "Rscrub(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RscrubA"
        pFieldEdit.AliasName = "Rscrub area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RscrubYield"
        pFieldEdit.AliasName = "Rscrub yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rurban" 'Landuse 4
        pFieldEdit.AliasName = "Rurban(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RurbanA"
        pFieldEdit.AliasName = "Rurban area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RurbanYield"
        pFieldEdit.AliasName = "Rurban yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rdairy" 'Landuse 5
        pFieldEdit.AliasName = "Rdairy(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RdairyA"
        pFieldEdit.AliasName = "Rdairy area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RdairyYield"
        pFieldEdit.AliasName = "Rdairy yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rdeer" 'Landuse 6
        pFieldEdit.AliasName = "Rdeer(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RdeerA"
        pFieldEdit.AliasName = "Rdeer area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RdeerYield"
        pFieldEdit.AliasName = "Rdeer yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rsbi" 'Landuse 7
        pFieldEdit.AliasName = "Rsbi(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RsbiA"
        pFieldEdit.AliasName = "Rsbi area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RsbiYield"
        pFieldEdit.AliasName = "Rsbi yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rsbh" 'Landuse 8
        pFieldEdit.AliasName = "Rsbhill(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RsbhA"
        pFieldEdit.AliasName = "Rsbhill area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RsbhYield"
        pFieldEdit.AliasName = "Rsbhill yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rsbhi" 'Landuse 9
        pFieldEdit.AliasName = "Rsbhigh(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RsbhiA"
        pFieldEdit.AliasName = "Rsbhigh area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RsbhiYield"
        pFieldEdit.AliasName = "Rsbhigh yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RothPast" 'Landuse 10+11
        pFieldEdit.AliasName = "RotherPast(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RothPastA"
        pFieldEdit.AliasName = "RotherPast area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RothPastYield"
        pFieldEdit.AliasName = "RotherPast yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rtuss" 'Landuse 12
        pFieldEdit.AliasName = "Rtussock(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RtussA"
        pFieldEdit.AliasName = "tussock area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RtussYield"
        pFieldEdit.AliasName = "Rtussock yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RothnonPa" 'Landuse 13
        pFieldEdit.AliasName = "RothernonPast(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RothnonPaA"
        pFieldEdit.AliasName = "RothernonPast area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RothnonPaYield"
        pFieldEdit.AliasName = "RothernonPast yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        m_application.StatusBar.ProgressBar.Position = 10

        Dim pFieldsTable As IFields
        Dim pOIDs As IArray
        Dim m As String = ""
        pFieldsTable = pFieldsTableTableCollection

        Dim pFW As IFeatureWorkspace

        ' A file geodatabase factory is used, so gbgdb must be the path of a file geodatabase.
        Dim pWF As New FileGDBWorkspaceFactory

        pFW = pWF.OpenFromFile(gbgdb, 0)

        ' An existing table with this name is deleted so CreateTable never meets a name clash.
        ' Earlier results for the same scene are therefore replaced.
        If CheckGdbTableExists(gbgdb, fname) Then
            pOutTable = pFW.OpenTable(fname)
            If Not pOutTable Is Nothing Then
                CType(pOutTable, IDataset).Delete()
            End If
        End If

        ' m is an empty configuration keyword, so the geodatabase's default storage settings are
        ' used.
        pOutTable = pFW.CreateTable(fname, pFieldsTable, Nothing, Nothing, m)

        Dim pIndexFieldsTableTableCollection As IFieldsEdit
        pIndexFieldsTableTableCollection = New Fields()

        'index field on nzreach
        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "NZREACH"
        pIndexFieldsTableTableCollection.AddField(pFieldEdit)
        pFieldsTable = pIndexFieldsTableTableCollection

        ' Two single-field ascending indexes are built, one on NZREACH for the join and one on
        ' HYDSEQ. Each needs its own Fields collection and Index object.
        Dim pIndex1 As IIndex
        pIndex1 = New Index

        With pIndex1
            CType(pIndex1, IIndexEdit).Fields = pFieldsTable
            CType(pIndex1, IIndexEdit).Name = "NZREACH"
            CType(pIndex1, IIndexEdit).IsAscending = True
            pOutTable.AddIndex(pIndex1)
        End With

        pIndexFieldsTableTableCollection = New Fields()

        'index field on hydseq
        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
        pFieldEdit.Name = "HYDSEQ"
        pIndexFieldsTableTableCollection.AddField(pFieldEdit)
        pFieldsTable = pIndexFieldsTableTableCollection

        pIndex1 = New Index
        With pIndex1
            CType(pIndex1, IIndexEdit).Fields = pFieldsTable
            CType(pIndex1, IIndexEdit).Name = "HYDSEQ"
            CType(pIndex1, IIndexEdit).IsAscending = True
            pOutTable.AddIndex(pIndex1)
        End With

        Dim pInsertCursor As ICursor 'inserts records to geodatabase table
        ' Insert(True) gives a buffering cursor. Rows are written in batches and are only certain
        ' to be in the table after the Flush below.
        pInsertCursor = pOutTable.Insert(True)

        m_application.StatusBar.ProgressBar.Position = 15

        'open source data for sparrow
        Dim datFile As String = String.Concat(Environment.CurrentDirectory, "\") & "sparrown.dat"

        ' sparrown.dat is read from the process's current directory, not the geodatabase folder.
        ' FileOpen raises if file number 1 is already open.
        FileOpen(1, datFile, OpenMode.Input)
        ' Processes the file one line at a time until the end
        ' of file is reached.
        Dim loadArea(0 To 47) As Double
        Dim row, c As Integer
        Dim j As Short
        Dim rowBuffer As IRowBuffer
        Dim hydSeq As Long

        Dim pTableCursor As ICursor

        Dim pQueryFilter As IQueryFilter

        'retrieve the SPARROW output data
        Dim pMemoryRelClass As IRelationshipClass = Nothing
        Dim pMemRelClassFact As IMemoryRelationshipClassFactory = New MemoryRelationshipClassFactory

        Dim strEdgeLayerName As String = "HydroEdge"
        Dim Layerint As Short
        ' GetLayerByNumber returns 0 when nothing matches, so the name is checked again here. A
        ' HydroEdge layer inside a group also fails this check, because the returned index then
        ' belongs to the group.
        Layerint = GetLayerByNumber(pMap, strEdgeLayerName)
        If UCase(pMap.Layer(Layerint).Name) <> UCase(strEdgeLayerName) Then Err.Raise(5, , "HydroEdge layer not found in the map")
        Dim HydroEdgeLayer As IFeatureLayer = pMap.Layer(Layerint)
        Dim pEdgeClass As IFeatureClass = HydroEdgeLayer.FeatureClass
        ' An in-memory one-to-many relationship from HydroEdge.NZREACH to the new table's NZREACH;
        ' nothing about it is written to the geodatabase.
        pMemoryRelClass = pMemRelClassFact.Open("EDGE_join", pEdgeClass, "NZREACH", CType(pOutTable, IObjectClass), "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToMany)

        Dim pDispRelClass As IDisplayRelationshipClass = HydroEdgeLayer
        ' Removes any existing join first, then applies the new one as a left outer join, so every
        ' HydroEdge feature keeps its place whether or not a source row matches it.
        pDispRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        pDispRelClass.DisplayRelationshipClass(pMemoryRelClass, esriJoinType.esriLeftOuterJoin)

        ' Input reads delimited values one after another, so EOF is tested only before each
        ' record's HYDSEQ. A record with too few values fails partway through, or shifts every
        ' later record.
        Do While Not EOF(1) ' Check for end of file.

            ' A new row buffer for each record, so no values carry over from the previous record.
            rowBuffer = pOutTable.CreateRowBuffer

            Input(1, hydSeq)

            For c = 0 To 47
                Input(1, loadArea(c))
            Next c

            Dim iteratorB As Integer
            iteratorB = 0
            Dim fieldIdx As Short
            fieldIdx = 0

            With rowBuffer

                ' Fields 0 to 2 are OID, NZREACH and HYDSEQ. From index 3 the fields come in
                ' triplets of load, area and yield, in the order they were added above. This table
                ' has 75 fields, so j runs 3, 6, … 72: that is 24 triplets, which read the 48
                ' values loadArea(0..47), two per triplet.
                For j = 3 To rowBuffer.Fields.FieldCount - 3 Step 3
                    .Value(j) = loadArea(iteratorB)
                    .Value(j + 1) = loadArea(iteratorB + 1)

                    ' Yield is load divided by area, or 0 when the area is 0 or negative: load 120
                    ' on area 40 gives 3, and load 120 on area 0 gives 0.
                    If loadArea(iteratorB + 1) > 0 Then
                        .Value(j + 2) = loadArea(iteratorB) / loadArea(iteratorB + 1)
                    Else
                        .Value(j + 2) = 0
                    End If

                    iteratorB = iteratorB + 2
                Next

                'get the spatial row for the area value
                pQueryFilter = New QueryFilter
                ' Str adds a leading space to non-negative numbers, so hydSeq 1234 gives 'HYDSEQ =
                ' 1234', which the query still accepts.
                pQueryFilter.WhereClause = "HYDSEQ = " & Str(hydSeq)
                pTableCursor = pEdgeClass.Search(pQueryFilter, False)
                ' Takes the first HydroEdge feature with this HYDSEQ. If none matches, NextRow
                ' returns Nothing, the Value call raises, and L0 ends the whole load.
                Dim nzReach As Integer = pTableCursor.NextRow().Value(pTableCursor.FindField("NZREACH"))
                fieldIdx = pOutTable.Fields.FindField("NZREACH")
                .Value(fieldIdx) = nzReach

                'set the reach number
                fieldIdx = pOutTable.Fields.FindField("HYDSEQ")
                .Value(fieldIdx) = hydSeq

            End With

            pInsertCursor.InsertRow(rowBuffer)
        Loop

        FileClose(1)

        ' Flush writes any rows the insert cursor is still holding, so the table is complete
        ' before it is shown.
        pInsertCursor.Flush()

        'finished processing the output tables
        pDispRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        ' Called only after Flush and the removal of the join, so the table shown already holds
        ' every row and HydroEdge is back to its own fields.
        Add_StdTable(pOutTable) ' add_table

        m_application.StatusBar.ProgressBar.Hide()

        GC.Collect()

        pMemoryRelClass = Nothing

        rowBuffer = Nothing
        pQueryFilter = Nothing
        pTableCursor = Nothing
        pInsertCursor = Nothing
        pDispRelClass = Nothing
        g_abort = False
        Exit Sub

L0:
        ' The handler shows the error, hides the progress bar, sets g_abort to True, closes file
        ' 1, and removes the join if one was made.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Creating Source Table N")
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True
        FileClose(1)
        ' pDispRelClass is still Nothing when the error came before the join was set up, so the
        ' unjoin is skipped in that case.
        If Not pDispRelClass Is Nothing Then pDispRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)

    End Sub '''''''''''''''end creating source table Nitrogen

    ''' <summary>
    ''' Same steps as Create_sourcetableN, writing &lt;g_sceneName&gt;_Psource from sparrowP.dat.
    ''' The schema has six land-use groups plus their six R-prefixed counterparts, 39 fields in all.
    ''' The loop below therefore fills j = 3, 6, … 36.
    ''' </summary>
    Public Sub Create_sourcetableP()

        'creates source table for phosphorus loads
        m_application = My.ArcMap.Application

        Dim pMap As IMap
        Dim pActiveView As IActiveView

        pMap = CType(m_application.Document, IMxDocument).FocusMap
        pActiveView = pMap

        On Error GoTo L0

        Dim fname As String = g_sceneName & "_Psource"
        g_abort = False

        Dim strLayerName As String = "catchment"
        Dim pLayer As ILayer
        pLayer = Nothing
        Dim hj As Integer = 0

        For hj = 0 To pMap.LayerCount - 1
            If pMap.Layer(hj).Name = strLayerName Then
                pLayer = pMap.Layer(hj)
                Exit For
            End If
        Next

        Dim gbgdb As String
        gbgdb = CType(pLayer, IDataset).Workspace.PathName

        Dim pStepProg As ESRI.ArcGIS.esriSystem.IStepProgressor

        pStepProg = m_application.StatusBar.ProgressBar
        pStepProg.Message = "Creating Source Table...P"
        pStepProg.MaxRange = 100
        pStepProg.MinRange = 0
        pStepProg.StepValue = 10
        pStepProg.Position = 0
        pStepProg.Show()

        Dim pOutTable As ITable = Nothing
        Dim pOutTableName As String = gbgdb & "\" & fname

        Dim pFieldsEdit As IFieldEdit = Nothing
        pFieldsEdit = New Field
        pFieldsEdit.Type = esriFieldType.esriFieldTypeOID
        pFieldsEdit.Name = "OID"

        'create the fields and insert into the fieldsCollection
        Dim pFieldsTableTableCollection As IFieldsEdit
        pFieldsTableTableCollection = New Fields
        pFieldsTableTableCollection.AddField(pFieldsEdit)

        Dim pFieldEdit As IFieldEdit = Nothing

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "NZREACH"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
        pFieldEdit.Name = "HYDSEQ"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Trees" 'Landuse 1+2 in broadbentbay  'Landuse 11+12 in Pauatahanui
        pFieldEdit.AliasName = "forest&scrub(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "TreesA"
        pFieldEdit.AliasName = "forest&scrub area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "TreesYield"
        pFieldEdit.AliasName = "forest&scrub yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "othNonPa" 'Landuse 7+8 in broadbentbay  'Landuse 17 in Pauatahanui
        pFieldEdit.AliasName = "othernonPast(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "othNonPaA"
        pFieldEdit.AliasName = "othernonPast area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "othNonPaYield"
        pFieldEdit.AliasName = "othernonPast yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "dairy" 'Landuse 6+10 in broadbentbay  'Landuse 1 Pauatahanui
        pFieldEdit.AliasName = "dairy(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "dairyA"
        pFieldEdit.AliasName = "dairy area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "dairyYield"
        pFieldEdit.AliasName = "dairy yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbi" 'Landuse 2 in Pauatahanui
        pFieldEdit.AliasName = "sbi(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbiA"
        pFieldEdit.AliasName = "sbi area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbiYield"
        pFieldEdit.AliasName = "sbi yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbh" 'Landuse 3 in Pauatahanui
        pFieldEdit.AliasName = "sbhill(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbhA"
        pFieldEdit.AliasName = "sbhill area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "sbhYield"
        pFieldEdit.AliasName = "sbhill yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "deer" 'Landuse 4 in Pauatahanui
        pFieldEdit.AliasName = "deer(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "deerA"
        pFieldEdit.AliasName = "deer area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "deerYield"
        pFieldEdit.AliasName = "deer yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        ' The R-prefixed triplets start at field index 21 (3 + 6 × 3) and take loadArea(12)
        ' onward, in the same group order as the first six.
        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RTrees" 'Landuse 1+2 in broadbent  'landuse 11+12 Pauatahanui
        pFieldEdit.AliasName = "Rforest&scrub(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RTreesA"
        pFieldEdit.AliasName = "Rforest&scrub area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RTreesYield"
        pFieldEdit.AliasName = "Rforest&scrub yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RothNonPa" 'Landuse 7+8  in broadbent 'Landuse 17 in Pauatahanui

        pFieldEdit.AliasName = "RothernonPast(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RothNonPaA"
        pFieldEdit.AliasName = "RothernonPast area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RothNonPaYield"
        pFieldEdit.AliasName = "RothernonPast yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rdairy" 'Landuse 5+10  in broadbent  'Landuse 1 in pauatahanui

        pFieldEdit.AliasName = "Rdairy(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RdairyA"
        pFieldEdit.AliasName = "Rdairy area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RdairyYield"
        pFieldEdit.AliasName = "Rdairy yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rsbi" 'Landuse 2 in Pauatahanui
        pFieldEdit.AliasName = "Rsbi(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RsbiA"
        pFieldEdit.AliasName = "Rsbi area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RsbiYield"
        pFieldEdit.AliasName = "Rsbi yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rsbh" 'Landuse 3 in Pauatahanui
        pFieldEdit.AliasName = "Rsbhill(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RsbhA"
        pFieldEdit.AliasName = "Rsbhill area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RsbhYield"
        pFieldEdit.AliasName = "sbhill yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Rdeer" 'Landuse 4 in Pauatahanui
        pFieldEdit.AliasName = "Rdeer(kg/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RdeerA"
        pFieldEdit.AliasName = "deer area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RdeerYield"
        pFieldEdit.AliasName = "Rdeer yield(kg/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        m_application.StatusBar.ProgressBar.Position = 10

        Dim pFieldsTable As IFields
        Dim pOIDs As IArray
        Dim m As String = ""
        pFieldsTable = pFieldsTableTableCollection

        Dim pFW As IFeatureWorkspace

        Dim pWF As New FileGDBWorkspaceFactory

        pFW = pWF.OpenFromFile(gbgdb, 0)

        ' As in the N table, an existing table with this name is deleted before it is created
        ' again, so earlier results for the scene are replaced.
        If CheckGdbTableExists(gbgdb, fname) Then
            pOutTable = pFW.OpenTable(fname)
            If Not pOutTable Is Nothing Then
                CType(pOutTable, IDataset).Delete()
            End If
        End If

        pOutTable = pFW.CreateTable(fname, pFieldsTable, Nothing, Nothing, m)

        Dim pIndexFieldsTableTableCollection As IFieldsEdit
        pIndexFieldsTableTableCollection = New Fields()

        'index field on nzreach
        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "NZREACH"
        pIndexFieldsTableTableCollection.AddField(pFieldEdit)
        pFieldsTable = pIndexFieldsTableTableCollection

        Dim pIndex1 As IIndex
        pIndex1 = New Index

        With pIndex1
            CType(pIndex1, IIndexEdit).Fields = pFieldsTable
            CType(pIndex1, IIndexEdit).Name = "NZREACH"
            CType(pIndex1, IIndexEdit).IsAscending = True
            pOutTable.AddIndex(pIndex1)
        End With

        pIndexFieldsTableTableCollection = New Fields()

        'index field on hydseq
        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
        pFieldEdit.Name = "HYDSEQ"
        pIndexFieldsTableTableCollection.AddField(pFieldEdit)
        pFieldsTable = pIndexFieldsTableTableCollection

        pIndex1 = New Index
        With pIndex1
            CType(pIndex1, IIndexEdit).Fields = pFieldsTable
            CType(pIndex1, IIndexEdit).Name = "HYDSEQ"
            CType(pIndex1, IIndexEdit).IsAscending = True
            pOutTable.AddIndex(pIndex1)
        End With

        Dim pInsertCursor As ICursor 'inserts records to geodatabase table
        pInsertCursor = pOutTable.Insert(True)

        m_application.StatusBar.ProgressBar.Position = 15

        'open source data for sparrow
        Dim datFile As String = String.Concat(Environment.CurrentDirectory, "\") & "sparrowP.dat"

        ' sparrowP.dat is read from the process's current directory with file number 1, which must
        ' not already be open.
        FileOpen(1, datFile, OpenMode.Input)
        ' Processes the file one line at a time until the end
        ' of file is reached.
        Dim loadArea(0 To 47) As Double
        Dim row, c As Integer
        Dim j As Short
        Dim rowBuffer As IRowBuffer
        Dim hydSeq As Long

        Dim pTableCursor As ICursor

        Dim pQueryFilter As IQueryFilter

        'retrieve the SPARROW output data
        Dim pMemoryRelClass As IRelationshipClass = Nothing
        Dim pMemRelClassFact As IMemoryRelationshipClassFactory = New MemoryRelationshipClassFactory

        Dim strEdgeLayerName As String = "HydroEdge"
        Dim Layerint As Short
        Layerint = GetLayerByNumber(pMap, strEdgeLayerName)
        If UCase(pMap.Layer(Layerint).Name) <> UCase(strEdgeLayerName) Then Err.Raise(5, , "HydroEdge layer not found in the map")
        Dim HydroEdgeLayer As IFeatureLayer = pMap.Layer(Layerint)
        Dim pEdgeClass As IFeatureClass = HydroEdgeLayer.FeatureClass
        pMemoryRelClass = pMemRelClassFact.Open("EDGE_join", pEdgeClass, "NZREACH", CType(pOutTable, IObjectClass), "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToMany)

        Dim pDispRelClass As IDisplayRelationshipClass = HydroEdgeLayer
        pDispRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        pDispRelClass.DisplayRelationshipClass(pMemoryRelClass, esriJoinType.esriLeftOuterJoin)

        Do While Not EOF(1) ' Check for end of file.

            rowBuffer = pOutTable.CreateRowBuffer

            Input(1, hydSeq)

            ' Each record holds 24 values, two for each of the 12 triplets. loadArea keeps 48
            ' slots, but only 0..23 are filled here.
            For c = 0 To 23
                Input(1, loadArea(c))
            Next c

            Dim iteratorB As Integer
            iteratorB = 0
            Dim fieldIdx As Short
            fieldIdx = 0

            With rowBuffer

                ' With 39 fields the last j is 36, the final triplet. iteratorB then ends at 24,
                ' just past loadArea(23), the last value read.
                For j = 3 To rowBuffer.Fields.FieldCount - 3 Step 3
                    .Value(j) = loadArea(iteratorB)
                    .Value(j + 1) = loadArea(iteratorB + 1)

                    ' Same yield rule as the N table: load over area, or 0 when the area is not
                    ' positive.
                    If loadArea(iteratorB + 1) > 0 Then
                        .Value(j + 2) = loadArea(iteratorB) / loadArea(iteratorB + 1)
                    Else
                        .Value(j + 2) = 0
                    End If

                    iteratorB = iteratorB + 2
                Next

                'get the spatial row for the area value
                pQueryFilter = New QueryFilter
                pQueryFilter.WhereClause = "HYDSEQ = " & Str(hydSeq)
                pTableCursor = pEdgeClass.Search(pQueryFilter, False)
                ' Same lookup as the N table: the first HydroEdge feature with this HYDSEQ
                ' supplies NZREACH, and having none raises into L0.
                Dim nzReach As Integer = pTableCursor.NextRow().Value(pTableCursor.FindField("NZREACH"))
                fieldIdx = pOutTable.Fields.FindField("NZREACH")
                .Value(fieldIdx) = nzReach

                'set the reach number
                fieldIdx = pOutTable.Fields.FindField("HYDSEQ")
                .Value(fieldIdx) = hydSeq

            End With

            pInsertCursor.InsertRow(rowBuffer)
        Loop

        FileClose(1)

        pInsertCursor.Flush()

        'finished with table inserts so disconnect from HydroEdge layer
        pDispRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)

        Add_StdTable(pOutTable) ' add_table

        m_application.StatusBar.ProgressBar.Hide()

        GC.Collect()

        'memory release
        pMemoryRelClass = Nothing
        rowBuffer = Nothing
        pQueryFilter = Nothing
        pTableCursor = Nothing
        pInsertCursor = Nothing
        pDispRelClass = Nothing
        g_abort = False
        Exit Sub

L0:
        ' Same cleanup as the N table: message, progress bar hidden, g_abort set True, file 1
        ' closed, and the join removed when one exists.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Creating Source TableP")
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True
        FileClose(1)
        If Not pDispRelClass Is Nothing Then pDispRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)

    End Sub

    ''' <summary>
    ''' Same steps as Create_sourcetableN for sediment, writing &lt;g_sceneName&gt;_Sedsource from
    ''' sparrowS.dat. Loads are in tonnes per year here, so yields are in t/ha/y. Four groups
    ''' (Trees, Past, Tuss, Other) and their R-prefixed counterparts make 8 triplets and 27 fields.
    ''' </summary>
    Public Sub Create_sourcetableSed()

        'creates source table output for sediment loads  
        m_application = My.ArcMap.Application

        Dim pMap As IMap
        Dim pActiveView As IActiveView

        pMap = CType(m_application.Document, IMxDocument).FocusMap
        pActiveView = pMap

        On Error GoTo L0

        Dim fname As String = g_sceneName & "_Sedsource"
        g_abort = False

        Dim strLayerName As String = "catchment"
        Dim pLayer As ILayer
        pLayer = Nothing
        Dim hj As Integer = 0

        For hj = 0 To pMap.LayerCount - 1
            If pMap.Layer(hj).Name = strLayerName Then
                pLayer = pMap.Layer(hj)
                Exit For
            End If
        Next

        Dim gbgdb As String
        gbgdb = CType(pLayer, IDataset).Workspace.PathName

        Dim pStepProg As ESRI.ArcGIS.esriSystem.IStepProgressor

        pStepProg = m_application.StatusBar.ProgressBar
        pStepProg.Message = "Creating Source Table...Sed"
        pStepProg.MaxRange = 100
        pStepProg.MinRange = 0
        pStepProg.StepValue = 10
        pStepProg.Position = 0
        pStepProg.Show()

        Dim pOutTable As ITable = Nothing
        Dim pOutTableName As String = gbgdb & "\" & fname

        Dim pFieldsEdit As IFieldEdit = Nothing
        pFieldsEdit = New Field
        pFieldsEdit.Type = esriFieldType.esriFieldTypeOID
        pFieldsEdit.Name = "OID"

        'create the fields and insert into the fieldsCollection
        Dim pFieldsTableTableCollection As IFieldsEdit
        pFieldsTableTableCollection = New Fields
        pFieldsTableTableCollection.AddField(pFieldsEdit)

        Dim pFieldEdit As IFieldEdit = Nothing

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "NZREACH"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field

        pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
        pFieldEdit.Name = "HYDSEQ"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Trees" 'Landuse 1+2 in broadbentbay
        pFieldEdit.AliasName = "forest&scrub(t/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "TreesA"
        pFieldEdit.AliasName = "forest&scrub area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "TreesYield"
        pFieldEdit.AliasName = "forest&scrub yield(t/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Past"  'Landuse 10 in pauatahanui
        pFieldEdit.AliasName = "Pasture(t/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "PastA"
        pFieldEdit.AliasName = "Pasture area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "PastYield"
        pFieldEdit.AliasName = "Pasture yield(t/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Tuss"  ''Landuse 12
        pFieldEdit.AliasName = "Tussock(t/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "TussA"
        pFieldEdit.AliasName = "Tussock area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "TussYield"
        pFieldEdit.AliasName = "Tussock yield(t/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "Other"
        pFieldEdit.AliasName = "Other(t/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "OtherA"
        pFieldEdit.AliasName = "Other area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "OtherYield"
        pFieldEdit.AliasName = "Other yield(t/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        ' The R-prefixed triplets start at field index 15 (3 + 4 × 3) and take loadArea(8) onward,
        ' in the same group order.
        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RTrees" 'Landuse 1+2 in pauatahanui
        pFieldEdit.AliasName = "Rforest&scrub(t/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RTreesA"
        pFieldEdit.AliasName = "Rforest&scrub area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RTreesYield"
        pFieldEdit.AliasName = "Rforest&scrub yield(t/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RPast" ''Landuse 10 in pauatahanui
        pFieldEdit.AliasName = "RPasture(t/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RPastA"
        pFieldEdit.AliasName = "RPasture area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RPastYield"
        pFieldEdit.AliasName = "RPasture yield(t/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RTuss"  ''Landuse 12 in pauatahanui
        pFieldEdit.AliasName = "RTussock(t/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RTussA"
        pFieldEdit.AliasName = "RTussock area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "RTussYield"
        pFieldEdit.AliasName = "RTussock yield(t/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "ROther"
        pFieldEdit.AliasName = "ROther(t/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "ROtherA"
        pFieldEdit.AliasName = "ROther area(ha)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "ROtherYield"
        pFieldEdit.AliasName = "ROther yield(t/ha/y)"
        pFieldsTableTableCollection.AddField(pFieldEdit)

        m_application.StatusBar.ProgressBar.Position = 10

        Dim pFieldsTable As IFields
        Dim pOIDs As IArray
        Dim m As String = ""
        pFieldsTable = pFieldsTableTableCollection

        Dim pFW As IFeatureWorkspace

        Dim pWF As New FileGDBWorkspaceFactory

        pFW = pWF.OpenFromFile(gbgdb, 0)

        ' An existing table with this name is deleted before it is created again, so earlier
        ' sediment results for the scene are replaced.
        If CheckGdbTableExists(gbgdb, fname) Then
            pOutTable = pFW.OpenTable(fname)
            If Not pOutTable Is Nothing Then
                CType(pOutTable, IDataset).Delete()
            End If
        End If

        pOutTable = pFW.CreateTable(fname, pFieldsTable, Nothing, Nothing, m)

        Dim pIndexFieldsTableTableCollection As IFieldsEdit
        pIndexFieldsTableTableCollection = New Fields()

        'index field on nzreach
        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeDouble
        pFieldEdit.Name = "NZREACH"
        pIndexFieldsTableTableCollection.AddField(pFieldEdit)
        pFieldsTable = pIndexFieldsTableTableCollection

        Dim pIndex1 As IIndex
        pIndex1 = New Index

        With pIndex1
            CType(pIndex1, IIndexEdit).Fields = pFieldsTable
            CType(pIndex1, IIndexEdit).Name = "NZREACH"
            CType(pIndex1, IIndexEdit).IsAscending = True
            pOutTable.AddIndex(pIndex1)
        End With

        pIndexFieldsTableTableCollection = New Fields()

        'index field on hydseq
        pFieldEdit = New Field
        pFieldEdit.Type = esriFieldType.esriFieldTypeInteger
        pFieldEdit.Name = "HYDSEQ"
        pIndexFieldsTableTableCollection.AddField(pFieldEdit)
        pFieldsTable = pIndexFieldsTableTableCollection

        pIndex1 = New Index
        With pIndex1
            CType(pIndex1, IIndexEdit).Fields = pFieldsTable
            CType(pIndex1, IIndexEdit).Name = "HYDSEQ"
            CType(pIndex1, IIndexEdit).IsAscending = True
            pOutTable.AddIndex(pIndex1)
        End With

        Dim pInsertCursor As ICursor 'inserts records to geodatabase table

        pInsertCursor = pOutTable.Insert(True)

        m_application.StatusBar.ProgressBar.Position = 15

        'open source data for sparrow
        Dim datFile As String = String.Concat(Environment.CurrentDirectory, "\") & "sparrowS.dat"

        ' sparrowS.dat is read from the process's current directory with file number 1, which must
        ' not already be open.
        FileOpen(1, datFile, OpenMode.Input)

        Dim loadArea(0 To 47) As Double
        Dim row, c As Integer
        Dim j As Short
        Dim rowBuffer As IRowBuffer
        Dim hydSeq As Long

        Dim pTableCursor As ICursor

        Dim pQueryFilter As IQueryFilter

        'retrieve the SPARROW output data
        Dim pMemoryRelClass As IRelationshipClass = Nothing
        Dim pMemRelClassFact As IMemoryRelationshipClassFactory = New MemoryRelationshipClassFactory

        Dim strEdgeLayerName As String = "HydroEdge"
        Dim Layerint As Short
        Layerint = GetLayerByNumber(pMap, strEdgeLayerName)
        If UCase(pMap.Layer(Layerint).Name) <> UCase(strEdgeLayerName) Then Err.Raise(5, , "HydroEdge layer not found in the map")
        Dim HydroEdgeLayer As IFeatureLayer = pMap.Layer(Layerint)
        Dim pEdgeClass As IFeatureClass = HydroEdgeLayer.FeatureClass
        pMemoryRelClass = pMemRelClassFact.Open("EDGE_join", pEdgeClass, "NZREACH", CType(pOutTable, IObjectClass), "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToMany)

        Dim pDispRelClass As IDisplayRelationshipClass = HydroEdgeLayer
        pDispRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        pDispRelClass.DisplayRelationshipClass(pMemoryRelClass, esriJoinType.esriLeftOuterJoin)

        Do While Not EOF(1) ' Check for end of file.

            rowBuffer = pOutTable.CreateRowBuffer

            Input(1, hydSeq)

            ' Sixteen values per record, one load/area pair for each of the 8 triplets, filling
            ' loadArea(0) to loadArea(15).
            For c = 0 To 15
                Input(1, loadArea(c))
            Next c

            Dim iteratorB As Integer
            iteratorB = 0

            Dim fieldIdx As Short
            fieldIdx = 0


            With rowBuffer


                ' With 27 fields j runs 3, 6, … 24, eight passes that use loadArea 0 to 15. A
                ' record with a different number of values would shift every record after it.
                For j = 3 To rowBuffer.Fields.FieldCount - 3 Step 3
                    .Value(j) = loadArea(iteratorB)
                    .Value(j + 1) = loadArea(iteratorB + 1)

                    ' Yield is load over area, or 0 when the area is not positive: 6 t on 2 ha
                    ' gives 3 t/ha/y.
                    If loadArea(iteratorB + 1) > 0 Then
                        .Value(j + 2) = loadArea(iteratorB) / loadArea(iteratorB + 1)
                    Else
                        .Value(j + 2) = 0
                    End If

                    iteratorB = iteratorB + 2
                Next

                'get the spatial row for the area value
                pQueryFilter = New QueryFilter
                pQueryFilter.WhereClause = "HYDSEQ = " & Str(hydSeq)
                pTableCursor = pEdgeClass.Search(pQueryFilter, False)

                ' The first HydroEdge feature with this HYDSEQ supplies NZREACH. Having none makes
                ' NextRow return Nothing, and the Value call raises into L0.
                Dim nzReach As Integer = pTableCursor.NextRow().Value(pTableCursor.FindField("NZREACH"))

                fieldIdx = pOutTable.Fields.FindField("NZREACH")

                .Value(fieldIdx) = nzReach

                'set the reach number
                fieldIdx = pOutTable.Fields.FindField("HYDSEQ")
                .Value(fieldIdx) = hydSeq

            End With

            pInsertCursor.InsertRow(rowBuffer)
        Loop

        FileClose(1)

        pInsertCursor.Flush()

        'finished with table inserts so disconnect from HydroEdge layer
        pDispRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)

        Add_StdTable(pOutTable) ' add_table

        m_application.StatusBar.ProgressBar.Hide()

        GC.Collect()

        'memory release
        pMemoryRelClass = Nothing
        rowBuffer = Nothing
        pQueryFilter = Nothing
        pTableCursor = Nothing
        pInsertCursor = Nothing
        pDispRelClass = Nothing
        g_abort = False
        Exit Sub

L0:
        ' Same cleanup as the other loaders: message, progress bar hidden, g_abort set True, file
        ' 1 closed, and the join removed when one exists.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Creating Source Table Sed")
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True
        FileClose(1)
        If Not pDispRelClass Is Nothing Then pDispRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)

    End Sub

    ''' <summary>
    ''' Builds an in-memory one-to-many relationship from targetTable.fromField to joinTable.toField
    ''' and opens a RelQueryTable over it. The result is a joined virtual table; nothing is written
    ''' to either source table.
    ''' </summary>
    Public Function CreateRelQueryTable(ByVal targetTable As ITable, ByVal joinTable As ITable, ByVal fromField As String, ByVal toField As String) As ITable
        'joins two tables together



        Dim memoryRelFact As IMemoryRelationshipClassFactory = New MemoryRelationshipClassFactory

        Dim relClass As IRelationshipClass

        relClass = memoryRelFact.Open("MemRelClass", targetTable, fromField,
                                          joinTable, toField, "forward", "backward",
                                          esriRelCardinality.esriRelCardinalityOneToMany)


        Dim relQueryTableFact As IRelQueryTableFactory
        relQueryTableFact = New RelQueryTableFactory

        ' True joins forward, from the target table to the join table. No query filter or
        ' selection set is passed, and the empty column string leaves the column choice to the
        ' factory's default.
        CreateRelQueryTable = relQueryTableFact.Open(relClass, True, Nothing, Nothing, "", False, False)

    End Function

    ''' <summary>
    ''' Reports whether sTable can be opened in the file geodatabase at sWorkspace. Because of On
    ''' Error Resume Next, any failure leaves pTable as Nothing and yields False: a missing folder,
    ''' a folder that is not a geodatabase, or a missing table. The Create_sourcetable methods use
    ''' it to decide whether to delete a table before creating it again.
    ''' </summary>
    Public Function CheckGdbTableExists(ByRef sWorkspace As String, ByRef sTable As String) As Boolean

        'check for no existing fgdb table
        On Error Resume Next
        Dim pFWF As IWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        Dim pFWS As IWorkspace = pFWF.OpenFromFile(sWorkspace, 0)
        Dim pFWS2 As IFeatureWorkspace = pFWS
        Dim pTable As ITable = pFWS2.OpenTable(sTable)

        If pTable Is Nothing Then
            CheckGdbTableExists = False
        Else
            CheckGdbTableExists = True
        End If

    End Function
End Module
