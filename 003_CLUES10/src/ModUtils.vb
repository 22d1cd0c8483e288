Imports System.Drawing.Printing
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.EditorExt

Module ModUtils
    ''' <summary>
    ''' Win32 call used both to read and to change the system font-smoothing setting. pvParam is
    ''' ByRef so the read call can return the current flag through it, while the set calls pass the
    ''' new state in uiParam.
    ''' </summary>
    Private Declare Auto Function SystemParametersInfo Lib "user32" (ByVal uiAction As UInt32, ByVal uiParam As UInt32, ByRef pvParam As UInt32, _
                                         ByVal fWinIni As UInt32) As Boolean
    Public Const SPI_GETFONTSMOOTHING As Integer = 74
    Public Const SPI_SETFONTSMOOTHING As Integer = 75
    ''' <summary>
    ''' Passed as fWinIni by the two set routines, so the changed font-smoothing state is written to
    ''' the user profile and not only applied to the running session.
    ''' </summary>
    Public Const SPIF_UPDATEINIFILE As Integer = 1
    Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    ''' <summary>
    ''' Green square marker that CreateEdgeFlag builds on each call and assigns as the symbol of the
    ''' edge flag it adds.
    ''' </summary>
    Dim m_pFlagSymbol As ISimpleMarkerSymbol
    ''' <summary>
    ''' Current geometric network of the extension, read again by CreateEdgeFlag on each call before
    ''' the click point is snapped to an edge.
    ''' </summary>
    Dim m_pGeometricNetwork As IGeometricNetwork
    ''' <summary>
    ''' Edge element ID filled by GetNearestEdge in CreateEdgeFlag. It is checked with
    ''' IsValidElement before any flag is built from it.
    ''' </summary>
    Dim m_lEID As Int32
    Dim m_pPoint As IPoint
    Dim m_pGeometry As IGeometry
    Public g_dTolX As Double
    Public g_dTolY As Double
    Public g_bStartFlagManagement As Boolean
    Public g_cEdgeFlags As New Collection
    Public g_cJunctionFlags As New Collection
    Public g_dProximity As Double

    Public MouseDown As Boolean
    ''' <summary>
    ''' Shared extension reference. CreateEdgeFlag and clearTraces look it up by ProgID and store it
    ''' here, and both trace-setup functions read it, so one of those two must have run before a
    ''' trace setup is called; otherwise the first member access on it fails.
    ''' </summary>
    Public m_pUtilityNetworkAnalysisExt As IUtilityNetworkAnalysisExt

    ''' <summary>
    ''' Junction and edge results of the last CreateEdgeFlag trace. When the solver hands back
    ''' Nothing for either set, an empty EnumNetEIDArray bound to the network is stored instead, so
    ''' after a completed trace neither field is Nothing.
    ''' </summary>
    Public m_pResultJunctions As IEnumNetEID
    Public m_pResultEdges As IEnumNetEID
    ''' <summary>
    ''' Application reference shared by most routines. Only some of them assign it from My.ArcMap;
    ''' the rest read whatever an earlier call left here.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' Exports the focus map as a TIFF at fname by way of the global image name that
    ''' ExportActiveView2 reads.
    ''' </summary>
    Public Sub SaveImage(ByVal fname As String)
        Dim iOutputResolution As Long = 0
        Dim lResampleRatio As Long
        On Error GoTo ErrHandler
        ' ExportActiveView2 takes its file name from g_ImageName rather than from a parameter, so
        ' the global must be set before the call.
        g_ImageName = fname
        ExportActiveView2()
        Exit Sub

' ExportActiveView2 has no handler of its own, so any error raised while it exports also ends here
' with this generic message.
ErrHandler:
        MsgBox("Unexpected Error in SaveImage" & vbLf & vbLf & vbLf)
        Exit Sub
    End Sub
    Public Sub dotrace2()


    End Sub
    ''' <summary>
    ''' Exports the document's active view in a named format at the given resolution. Font smoothing
    ''' is turned off system-wide for the export and turned back on in Finally, but only when it was
    ''' on at the start.
    ''' </summary>
    Public Sub ExportActiveViewP(ByVal ExportFormat As String, ByVal iOutputResolution As Long, _
                                   ByVal lResampleRatio As Long, ByVal bClipToGraphicsExtent As Boolean, ByVal fname As String)
        Dim bFontSmoothing As Boolean
        ' Smoothing is switched off and then read back. If the system still reports it on, the
        ' routine stops before any export is attempted.
        If GetFontSmoothing() Then
            bFontSmoothing = True
            DisableFontSmoothing()
            If GetFontSmoothing() Then
                MsgBox("Cannot Disable Font Smoothing.  Exiting.")
                Exit Sub
            End If
        End If

        Try
        Dim pActiveView As IActiveView
        ' The document's active view is used here, which in layout view is the page layout;
        ' ExportActiveView2, by contrast, always draws the focus map.
        pActiveView = My.ArcMap.Document.ActiveView

        Dim pExport As ESRI.ArcGIS.Output.IExport
        ' Only the listed keys are recognised. Any other value shows a message, overwrites
        ' ExportFormat with EMF and uses the EMF exporter.
        Select Case ExportFormat
            Case "PDF"
                pExport = New ESRI.ArcGIS.Output.ExportPDF
            Case "EMF"
                pExport = New ESRI.ArcGIS.Output.ExportEMF
            Case "BMP"
                pExport = New ESRI.ArcGIS.Output.ExportBMP
            Case "EPS"
                pExport = New ESRI.ArcGIS.Output.ExportPS
            Case "SVG"
                pExport = New ESRI.ArcGIS.Output.ExportSVG
            Case "GIF"
                pExport = New ESRI.ArcGIS.Output.ExportGIF
            Case "TIF"
                pExport = New ESRI.ArcGIS.Output.ExportTIFF
            Case "JPEG"
                pExport = New ESRI.ArcGIS.Output.ExportJPEG
            Case "PNG"
                pExport = New ESRI.ArcGIS.Output.ExportPNG
            Case "AI"
                pExport = New ESRI.ArcGIS.Output.ExportAI
            Case Else
                MessageBox.Show("Unrecognized output format, defaulting to EMF")
                ExportFormat = "EMF"
                pExport = New ESRI.ArcGIS.Output.ExportEMF
        End Select

        Dim pPrintAndExport As IPrintAndExport
        pPrintAndExport = New PrintAndExport

        ' The resample ratio is applied only when the exporter implements IOutputRasterSettings;
        ' for any other exporter the value is not used.
        If TypeOf pExport Is ESRI.ArcGIS.Display.IOutputRasterSettings Then
            Dim pOutputRasterSettings As ESRI.ArcGIS.Display.IOutputRasterSettings
            pOutputRasterSettings = pExport
            pOutputRasterSettings.ResampleRatio = lResampleRatio
        End If

        Dim sBaseFileName As String
        sBaseFileName = fname
        ' The extension comes from the exporter's Filter string: the second '|'-separated part
        ' with its first two characters removed. Example: a filter 'PDF (*.pdf)|*.pdf' yields
        ' '*.pdf', minus two characters 'pdf', so fname 'C:\out\map' becomes 'C:\out\map.pdf'. The
        ' same expression is rebuilt for the finish message.
        pExport.ExportFileName = sBaseFileName & "." & _
               Microsoft.VisualBasic.Right(Split(pExport.Filter, "|")(1), _
                                           Len(Split(pExport.Filter, "|")(1)) - 2)
        ' Renders the view through IPrintAndExport with the caller's resolution and
        ' clip-to-graphics flag; no cancel tracker is passed.
        pPrintAndExport.Export(pActiveView, pExport, iOutputResolution, bClipToGraphicsExtent, Nothing)
        MessageBox.Show("Finished Exporting " & sBaseFileName & "." & _
               Microsoft.VisualBasic.Right(Split(pExport.Filter, "|")(1), _
                                           Len(Split(pExport.Filter, "|")(1)) - 2) & ".", "Export Active View Sample")
        ' Cleanup runs only after a successful export, because an exception jumps straight to
        ' Finally.
        pExport.Cleanup()
        Finally
        ' Runs whether the export finished or threw, so smoothing that this routine turned off is
        ' always turned back on. There is no Catch, so the exception itself still reaches the
        ' caller.
        If bFontSmoothing Then
            EnableFontSmoothing()
            bFontSmoothing = False
        End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the system font-smoothing flag into Size through pvParam and treats any value above
    ''' zero as on. The Boolean result of the call is not examined; if the call fails, Size stays 0
    ''' and the function returns False.
    ''' </summary>
    Public Function GetFontSmoothing() As Boolean
        Dim bResult As Boolean
        Dim Size As Integer = 0
        bResult = SystemParametersInfo(SPI_GETFONTSMOOTHING, 0, Size, 0)

        If Size > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Turns font smoothing on by passing 1 as uiParam and saves it to the user profile. The ByRef
    ''' declaration needs a variable for pvParam even though only uiParam carries the new state.
    ''' </summary>
    Public Sub EnableFontSmoothing()
        Dim bResult As Boolean
        Dim pvParam As Integer = 0
        bResult = SystemParametersInfo(SPI_SETFONTSMOOTHING, 1, pvParam, _
      SPIF_UPDATEINIFILE)
    End Sub

    ''' <summary>
    ''' Counterpart of EnableFontSmoothing with uiParam 0. ExportActiveViewP calls GetFontSmoothing
    ''' again afterwards to confirm that the change took effect.
    ''' </summary>
    Public Sub DisableFontSmoothing()
        Dim bResult As Boolean
        Dim pvParam As Integer = 0
        bResult = SystemParametersInfo(SPI_SETFONTSMOOTHING, 0, pvParam, _
             SPIF_UPDATEINIFILE)

    End Sub

    ''' <summary>
    ''' Converts a pixel distance to map units from the ratio of the visible map width to the
    ''' device-frame width. Example: a frame 1000 pixels wide showing 5000 map units gives 5 units
    ''' per pixel, so 3 pixels become 15 map units.
    ''' </summary>
    Public Function Pixels2MapUnits(ByRef lPixelDistance As Integer, ByRef pActiveView As IActiveView) As Double
        Dim pDisplayTransformation As IDisplayTransformation
        Dim dMapUnitsPerPixel As Double
        Dim lPixelWidth As Integer

        pDisplayTransformation = pActiveView.ScreenDisplay.DisplayTransformation
        lPixelWidth = pDisplayTransformation.DeviceFrame.right - _
                      pDisplayTransformation.DeviceFrame.left
        ' Floating-point division: with a zero-width device frame the result is Infinity or NaN
        ' instead of an error.
        dMapUnitsPerPixel = pDisplayTransformation.VisibleBounds.Width / _
                            lPixelWidth
        Pixels2MapUnits = lPixelDistance * dMapUnitsPerPixel
    End Function

    ''' <summary>
    ''' Builds a TraceFlowSolver on the extension's current network and copies into it, in order:
    ''' element and selection barriers, disabled layer classes, junction and edge weight filters,
    ''' edge and junction flags, and the indeterminate-flow setting. It has no error handler, so any
    ''' failure reaches the caller, and it uses the GEN weight interface, which takes whole arrays.
    ''' </summary>
    Function UTIL_coreTraceSetup2() As ITraceFlowSolverGEN

        Dim pUtilityNetworkAnalysisExt As INetworkAnalysisExt
        ' Reads the shared extension field, which must already hold the extension; CreateEdgeFlag
        ' sets it just before calling this function.
        pUtilityNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt
        Dim pNetwork As INetwork
        pNetwork = pUtilityNetworkAnalysisExt.CurrentNetwork.Network
        Dim pNetSolverGEN As ITraceFlowSolverGEN
        ' The one solver object is used below through INetSolver, INetSolverWeightsGEN and
        ' ITraceFlowSolverGEN. Each assignment to another interface variable is a cast of the same
        ' COM object, so settings made through one are seen through the others.
        pNetSolverGEN = New TraceFlowSolver
        Dim pNetSolver As INetSolver
        pNetSolver = pNetSolverGEN
        pNetSolver.SourceNetwork = pNetwork

        Dim pNetworkAnalysisExtBarriers As INetworkAnalysisExtBarriers
        pNetworkAnalysisExtBarriers = m_pUtilityNetworkAnalysisExt
        Dim pJunctionBarriers As INetElementBarriers
        pJunctionBarriers = New NetElementBarriers
        Dim pEdgeBarriers As INetElementBarriers
        pEdgeBarriers = New NetElementBarriers
        ' The extension fills the two new barrier containers with the junction and edge barriers
        ' the user has placed; each container is then attached to the solver for its element type.
        pNetworkAnalysisExtBarriers.CreateElementBarriers(pJunctionBarriers, pEdgeBarriers)
        Dim pSelBarriers As ISelectionSetBarriers
        pSelBarriers = New SelectionSetBarriers
        pNetworkAnalysisExtBarriers.CreateSelectionBarriers(pSelBarriers)

        pNetSolver.ElementBarriers(esriElementType.esriETJunction) = pJunctionBarriers
        pNetSolver.ElementBarriers(esriElementType.esriETEdge) = pEdgeBarriers
        pNetSolver.SelectionSetBarriers = pSelBarriers

        Dim lFeatLayerLoop As Integer
        ' Every layer the user has disabled in the extension has its whole feature class excluded
        ' from the trace by class ID.
        For lFeatLayerLoop = 0 To pUtilityNetworkAnalysisExt.FeatureLayerCount - 1
            Dim pFeatLay As IFeatureLayer
            pFeatLay = pUtilityNetworkAnalysisExt.FeatureLayer(lFeatLayerLoop)
            If pNetworkAnalysisExtBarriers.GetDisabledLayer(pFeatLay) Then
                pNetSolver.DisableElementClass(pFeatLay.FeatureClass.FeatureClassID)
            End If
        Next lFeatLayerLoop

        'This gets the weight filters from the UI
        Dim pNetWFilter As INetworkAnalysisExtWeightFilter
        pNetWFilter = m_pUtilityNetworkAnalysisExt
        Dim pNetSolverWeightsGEN As INetSolverWeightsGEN
        pNetSolverWeightsGEN = pNetSolver
        Dim pNetSchema As INetSchema
        pNetSchema = pNetwork
        Dim lEdgeCount As Integer
        ' lEdgeCount first holds the number of junction filter ranges; zero means no junction
        ' weight filter is set, and the block is skipped.
        lEdgeCount = pNetWFilter.FilterRangeCount(esriElementType.esriETJunction)
        If lEdgeCount > 0 Then
            Dim pWeight As INetWeight
            pWeight = pNetSchema.WeightByName(pNetWFilter.JunctionWeightFilterName)
            pNetSolverWeightsGEN.JunctionFilterWeight = pWeight
            Dim pType As esriWeightFilterType
            Dim bUseLimit As Boolean
            pNetWFilter.GetFilterType(esriElementType.esriETJunction, pType, bUseLimit)
            pNetSolverWeightsGEN.SetFilterType(esriElementType.esriETJunction, pType, bUseLimit)

            Dim vFromValues() As Object
            ' Both arrays are sized to the range count and filled pairwise, index n holding the
            ' bounds of range n. Example: ranges 0 to 10 and 20 to 30 give vFromValues {0, 20} and
            ' vToValues {10, 30}.
            ReDim vFromValues(lEdgeCount - 1)
            Dim vToValues() As Object
            ReDim vToValues(lEdgeCount - 1)
            Dim lEdgeIdx As Integer
            For lEdgeIdx = 0 To lEdgeCount - 1
                pNetWFilter.GetFilterRange(esriElementType.esriETJunction, lEdgeIdx, vFromValues(lEdgeIdx), vToValues(lEdgeIdx))
            Next lEdgeIdx
            pNetSolverWeightsGEN.SetFilterRanges(esriElementType.esriETJunction, vFromValues, vToValues)
        End If

        ' Edge filters need two weights, one for each digitized direction, both looked up by name
        ' in the network schema.
        lEdgeCount = pNetWFilter.FilterRangeCount(esriElementType.esriETEdge)
        If lEdgeCount > 0 Then
            Dim pWeight As INetWeight
            pWeight = pNetSchema.WeightByName(pNetWFilter.FromToEdgeWeightFilterName)
            pNetSolverWeightsGEN.FromToEdgeFilterWeight = pWeight
            pWeight = pNetSchema.WeightByName(pNetWFilter.ToFromEdgeWeightFilterName)
            pNetSolverWeightsGEN.ToFromEdgeFilterWeight = pWeight
            Dim pType As esriWeightFilterType
            Dim bUseLimit As Boolean
            pNetWFilter.GetFilterType(esriElementType.esriETEdge, pType, bUseLimit)
            pNetSolverWeightsGEN.SetFilterType(esriElementType.esriETEdge, pType, bUseLimit)

            Dim vFromValues() As Object
            ReDim vFromValues(lEdgeCount - 1)
            Dim vToValues() As Object
            ReDim vToValues(lEdgeCount - 1)
            Dim lEdgeIdx As Integer
            For lEdgeIdx = 0 To lEdgeCount - 1
                pNetWFilter.GetFilterRange(esriElementType.esriETEdge, lEdgeIdx, vFromValues(lEdgeIdx), vToValues(lEdgeIdx))
            Next lEdgeIdx
            pNetSolverWeightsGEN.SetFilterRanges(esriElementType.esriETEdge, vFromValues, vToValues)
        End If

        Dim pFlagExt As INetworkAnalysisExtFlags
        pFlagExt = m_pUtilityNetworkAnalysisExt

        Dim lCount As Integer
        ' Each display edge flag is rebuilt as a solver EdgeFlag with the same class, feature and
        ' sub IDs and its position along the edge; the display's Double percentage is narrowed to
        ' Single.
        lCount = pFlagExt.EdgeFlagCount
        If lCount > 0 Then
            ' Arrays are built only for a positive count, so a trace with no edge flags passes no
            ' edge origins at all.
            Dim barray(lCount - 1) As IEdgeFlag
            Dim i As Integer
            For i = 0 To lCount - 1
                Dim pFlag As IEdgeFlagDisplay
                pFlag = pFlagExt.EdgeFlag(i)
                Dim pRawFlag As IFlagDisplay
                pRawFlag = pFlag
                Dim pEdgeFlag As IEdgeFlag
                pEdgeFlag = New EdgeFlag
                pEdgeFlag.Position = Convert.ToSingle(pFlag.Percentage)
                Dim pNetFlag As INetFlag
                pNetFlag = pEdgeFlag
                pNetFlag.UserClassID = pRawFlag.FeatureClassID
                pNetFlag.UserID = pRawFlag.FID
                pNetFlag.UserSubID = pRawFlag.SubID
                barray(i) = pEdgeFlag
            Next i
            pNetSolverGEN.PutEdgeOrigins(barray)
        End If

        ' Junction flags are rebuilt the same way but carry only the three IDs, with no position.
        lCount = pFlagExt.JunctionFlagCount
        If lCount > 0 Then
            Dim barray(lCount - 1) As IJunctionFlag
            Dim i As Integer
            For i = 0 To lCount - 1
                Dim pFlag As IJunctionFlagDisplay
                pFlag = pFlagExt.JunctionFlag(i)
                Dim pRawFlag As IFlagDisplay
                pRawFlag = pFlag
                Dim pJunctionFlag As IJunctionFlag
                pJunctionFlag = New JunctionFlag
                Dim pNetFlag As INetFlag
                pNetFlag = pJunctionFlag
                pNetFlag.UserClassID = pRawFlag.FeatureClassID
                pNetFlag.UserID = pRawFlag.FID
                pNetFlag.UserSubID = pRawFlag.SubID
                barray(i) = pJunctionFlag
            Next i
            pNetSolverGEN.PutJunctionOrigins(barray)
        End If

        Dim pTraceTasks As ITraceTasks
        pTraceTasks = m_pUtilityNetworkAnalysisExt
        ' Copies the extension's indeterminate-flow choice so this solver treats undetermined flow
        ' direction the same way the extension does.
        pNetSolverGEN.TraceIndeterminateFlow = pTraceTasks.TraceIndeterminateFlow

        UTIL_coreTraceSetup2 = pNetSolverGEN

    End Function


    ''' <summary>
    ''' Builds the same solver setup as UTIL_coreTraceSetup2, but sets weights through
    ''' INetSolverWeights, whose SetFilterRanges takes a count plus the first element of each array.
    ''' On any error it shows a message and returns Nothing, since the result is assigned only on
    ''' the last step.
    ''' </summary>
    Function UTIL_CoreTraceSetup() As ITraceFlowSolverGEN
        'Adopted from 11.1.2 of ArcMap CoreHelp guide
        On Error GoTo ErrHandler
        Dim pEdgeBarriers As INetElementBarriers
        pEdgeBarriers = New NetElementBarriers
        Dim pJunctionBarriers As INetElementBarriers
        pJunctionBarriers = New NetElementBarriers
        Dim pSelBarriers As ISelectionSetBarriers
        pSelBarriers = New SelectionSetBarriers

        'This gets various networking objects from the UI
        Dim pUtilityNetworkAnalysisExt4 As INetworkAnalysisExt
        pUtilityNetworkAnalysisExt4 = m_pUtilityNetworkAnalysisExt
        Dim pGeometricNetwork As IGeometricNetwork
        ' CurrentNetwork is the geometric network; its Network property gives the logical network
        ' the solver traces over.
        pGeometricNetwork = pUtilityNetworkAnalysisExt4.CurrentNetwork
        Dim pUtilityNetwork As IUtilityNetwork
        pUtilityNetwork = pGeometricNetwork.Network
        Dim pTraceFlowSolverGEN As ITraceFlowSolverGEN
        Dim pNetSolver As INetSolver
        pNetSolver = New TraceFlowSolver
        pNetSolver.SourceNetwork = pUtilityNetwork

        'This updates the barriers from the UI
        Dim pUtilityNetworkAnalysisExt6 As INetworkAnalysisExtBarriers
        pUtilityNetworkAnalysisExt6 = m_pUtilityNetworkAnalysisExt
        ' Barriers are read from the extension into the fresh containers and attached per element
        ' type, edge first here, then the selection-set barriers.
        pUtilityNetworkAnalysisExt6.CreateElementBarriers(pJunctionBarriers, pEdgeBarriers)
        pUtilityNetworkAnalysisExt6.CreateSelectionBarriers(pSelBarriers)
        pNetSolver.ElementBarriers(esriElementType.esriETEdge) = pEdgeBarriers
        pNetSolver.ElementBarriers(esriElementType.esriETJunction) = pJunctionBarriers
        pNetSolver.SelectionSetBarriers = pSelBarriers

        Dim i As Integer
        Dim lCount As Integer
        Dim pWeight As INetWeight
        Dim pType As esriWeightFilterType
        Dim bUseLimit As Boolean
        Dim vFromValues() As Object
        Dim vToValues() As Object

        'This gets the enabled/disabled layers from the UI
        Dim lFeatLayerCount As Integer
        ' The same disabled-layer rule as in UTIL_coreTraceSetup2: every disabled layer's feature
        ' class is excluded by class ID.
        lFeatLayerCount = pUtilityNetworkAnalysisExt4.FeatureLayerCount
        For i = 0 To lFeatLayerCount - 1
            Dim pFeatLay As IFeatureLayer
            pFeatLay = pUtilityNetworkAnalysisExt4.FeatureLayer(i)
            If pUtilityNetworkAnalysisExt6.GetDisabledLayer(pFeatLay) Then
                pNetSolver.DisableElementClass(pFeatLay.FeatureClass.FeatureClassID)
            End If
        Next

        'This gets the weight filters from the UI
        Dim pNetWFilter As INetworkAnalysisExtWeightFilter
        pNetWFilter = m_pUtilityNetworkAnalysisExt
        Dim pNetSolverWeights As INetSolverWeights
        pNetSolverWeights = pNetSolver
        Dim pNetSchema As INetSchema
        pNetSchema = pUtilityNetwork
        ' For each element type the range count is read first; zero means no filter of that type,
        ' and nothing is set on the solver for it.
        With pNetWFilter
            lCount = pNetWFilter.FilterRangeCount(esriElementType.esriETJunction)
            If lCount > 0 Then
                pWeight = pNetSchema.WeightByName(.JunctionWeightFilterName)
                .GetFilterType(esriElementType.esriETJunction, pType, bUseLimit)
                pNetSolverWeights.JunctionFilterWeight = pWeight
                pNetSolverWeights.SetFilterType(esriElementType.esriETJunction, pType, bUseLimit)

                ReDim vFromValues(lCount - 1)
                ReDim vToValues(lCount - 1)
                For i = 0 To lCount - 1
                    .GetFilterRange(esriElementType.esriETJunction, i, vFromValues(i), vToValues(i))
                Next i
                ' This interface receives the range count and the first element of each array, not
                ' the arrays themselves.
                pNetSolverWeights.SetFilterRanges(esriElementType.esriETJunction, lCount, vFromValues(0), vToValues(0))
            End If
            lCount = pNetWFilter.FilterRangeCount(esriElementType.esriETEdge)
            If lCount > 0 Then
                .GetFilterType(esriElementType.esriETEdge, pType, bUseLimit)
                ' Edge weights are set for both digitized directions before the ranges are read
                ' and the filter type is applied.
                pWeight = pNetSchema.WeightByName(.FromToEdgeWeightFilterName)
                pNetSolverWeights.FromToEdgeFilterWeight = pWeight
                pWeight = pNetSchema.WeightByName(.ToFromEdgeWeightFilterName)
                pNetSolverWeights.ToFromEdgeFilterWeight = pWeight

                ReDim vFromValues(lCount - 1)
                ReDim vToValues(lCount - 1)
                For i = 0 To lCount - 1
                    .GetFilterRange(esriElementType.esriETEdge, i, vFromValues(i), vToValues(i))
                Next i

                pNetSolverWeights.SetFilterType(esriElementType.esriETEdge, pType, bUseLimit)
                pNetSolverWeights.SetFilterRanges(esriElementType.esriETEdge, lCount, vFromValues(0), vToValues(0))
            End If
        End With

        'This gets input locations from UI (this is the tricky bit
        pTraceFlowSolverGEN = pNetSolver
        Dim pFlagExt As INetworkAnalysisExtFlags
        pFlagExt = m_pUtilityNetworkAnalysisExt

        'Do edge flags first
        lCount = pFlagExt.EdgeFlagCount
        Dim pFlag As IFlagDisplay
        Dim pEdgeFlag As IEdgeFlagDisplay
        Dim pNetFlag As INetFlag
        Dim pRawEdgeFlag As IEdgeFlag
        Dim barray() As IEdgeFlag
        ' A zero count skips the whole block, so with no edge flags PutEdgeOrigins is never
        ' called.
        If lCount <> 0 Then
            ReDim barray(0 To lCount - 1)
            For i = 0 To lCount - 1
                pFlag = pFlagExt.EdgeFlag(i)
                pEdgeFlag = pFlag
                ' The new EdgeFlag is held as INetFlag for the IDs and as IEdgeFlag for the
                ' position; both variables refer to the same object, which is what goes into the
                ' array.
                pNetFlag = New EdgeFlag
                pRawEdgeFlag = pNetFlag
                pRawEdgeFlag.Position = CType(pEdgeFlag.Percentage, Single)
                pNetFlag.UserClassID = pFlag.FeatureClassID
                pNetFlag.UserID = pFlag.FID
                pNetFlag.UserSubID = pFlag.SubID
                barray(i) = pNetFlag
            Next
            pTraceFlowSolverGEN.PutEdgeOrigins(barray)
        End If

        'Now repeat for junction flags
        Dim barray2() As IJunctionFlag
        Dim pJunctionFlag As INetFlag

        lCount = pFlagExt.JunctionFlagCount
        If lCount <> 0 Then
            ReDim barray2(0 To lCount - 1)
            For i = 0 To lCount - 1
                pFlag = pFlagExt.JunctionFlag(i)
                ' Each junction flag is created as INetFlag for the IDs and cast to IJunctionFlag
                ' when stored, since PutJunctionOrigins takes that type.
                pJunctionFlag = New JunctionFlag

                pJunctionFlag.UserClassID = pFlag.FeatureClassID
                pJunctionFlag.UserID = pFlag.FID
                pJunctionFlag.UserSubID = pFlag.SubID

                barray2(i) = CType(pJunctionFlag, IJunctionFlag)
            Next
            pTraceFlowSolverGEN.PutJunctionOrigins(barray2)
        End If
        Dim pTraceTasks As ITraceTasks
        pTraceTasks = m_pUtilityNetworkAnalysisExt
        ' Copies the indeterminate-flow setting as the final step, after which the configured
        ' solver is returned.
        pTraceFlowSolverGEN.TraceIndeterminateFlow = pTraceTasks.TraceIndeterminateFlow

        UTIL_CoreTraceSetup = pTraceFlowSolverGEN

        Exit Function
' Any failure above, such as no current network or the extension field not yet set, ends here; the
' function then returns Nothing because its result was never assigned.
ErrHandler:
        MsgBox("Unexpected error: Make sure you have selected a network, with a network flag")

    End Function
    'To return layer handle from number
    Public Function GetLayerByNumber(ByRef pMap As IMap, ByRef sLayerName As String) As Integer

        ' Names are compared ignoring case, and one level of group layers is checked. A top-level
        ' match returns its map index. A match inside a group returns the group's map index, as
        ' the layer has none of its own. When nothing matches, 0 is returned, the same as for
        ' the first layer.
        On Error GoTo ErrHandler2
        Dim pCmp As ICompositeLayer
        Dim iComLay As Integer

        Dim i As Integer
        For i = 0 To pMap.LayerCount - 1
            If UCase(pMap.Layer(i).Name) = UCase(sLayerName) Then
                GetLayerByNumber = i
                Exit Function
            End If
            If (TypeOf pMap.Layer(i) Is IGroupLayer) Then
                pCmp = pMap.Layer(i)
                For iComLay = 0 To pCmp.Count - 1
                    If UCase(pCmp.Layer(iComLay).Name) = UCase(sLayerName) Then
                        GetLayerByNumber = i
                        Exit Function
                    End If
                Next
            End If
        Next i
        ' A forced collection runs after a search that found no match, before the default result
        ' is returned.
        System.GC.Collect()
        pCmp = Nothing
        Exit Function

' On error the message is shown and the function still returns 0, which callers cannot tell apart
' from a match at index 0; the Create_sourcetable routines therefore compare the layer name again
' themselves.
ErrHandler2:
        MsgBox("GetLayerbyNumber - " & Err.Description)
        pCmp = Nothing
        Exit Function

    End Function

    ''' <summary>
    ''' Fills a combo box with the names of the standalone tables in the workspace behind the named
    ''' layer. It skips 'estuaryreach_info4' and any table ending in _Nsource, _Psource or
    ''' _Sedsource, the suffixes the Create_sourcetable routines give their output tables.
    ''' </summary>
    Public Sub LoopTables(ByRef strName As String, ByRef m_cbo4 As System.Windows.Forms.ComboBox)
        On Error GoTo ErrHandler3
        Dim pLayer As ILayer
        m_application = My.ArcMap.ThisApplication
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        Dim pMap As IMap
        Dim pActiveView As IActiveView
        pMap = pMxDoc.FocusMap
        pActiveView = pMap
        pLayer = Nothing


        Dim i As Integer
        ' Only top-level layers are searched, with an exact name match. If nothing matches, pLayer
        ' stays Nothing and the Workspace read below raises, ending in the error message.
        For i = 0 To pMap.LayerCount - 1
            If pMap.Layer(i).Name = strName Then
                pLayer = pMap.Layer(i)
                Exit For
            End If
        Next

        Dim pDataSet As IDataset
        ' Casting the layer to IDataset gives the data behind it, so the workspace listed is the
        ' one holding that layer's data.
        pDataSet = pLayer
        Dim pWorkspace As IWorkspace
        pWorkspace = pDataSet.Workspace

        Dim pEnumDataset As IEnumDataset
        Dim pDs As IDataset
        ' Only datasets of table type are enumerated, so feature classes in the same workspace are
        ' not offered.
        pEnumDataset = pWorkspace.Datasets(esriDatasetType.esriDTTable)
        pDs = pEnumDataset.Next

        ' The box is cleared before it is filled, so repeated calls do not pile up duplicate
        ' names.
        m_cbo4.Items.Clear()
        While Not pDs Is Nothing
            If pDs.Name = "estuaryreach_info4" Or pDs.Name Like "*_Nsource" Or pDs.Name Like "*_Psource" Or pDs.Name Like "*_Sedsource" Then

            Else : m_cbo4.Items.Add(pDs.Name)
            End If
            pDs = pEnumDataset.Next
        End While
        System.GC.Collect()
        pWorkspace = Nothing
        pDataSet = Nothing
        pLayer = Nothing
        pMap = Nothing
        pMxDoc = Nothing
        pEnumDataset = Nothing
        pDs = Nothing

        Exit Sub
ErrHandler3:
        MsgBox("In LoopTables - " & Err.Description)

    End Sub

    ''' <summary>
    ''' Adds the est_name of every feature in the named layer whose est__ value is zero or more to a
    ''' combo box, and leaves the last name read in g_estuary. Unlike LoopTables it does not clear
    ''' the box first, so each call appends.
    ''' </summary>
    Public Sub Get_Estuary(ByRef strName As String, ByRef m_cbo6 As System.Windows.Forms.ComboBox)
        On Error GoTo ErrHandler4
        Dim pLayer As ILayer
        m_application = My.ArcMap.ThisApplication
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        Dim pMap As IMap
        Dim pActiveView As IActiveView
        pMap = pMxDoc.FocusMap
        pActiveView = pMap
        pLayer = Nothing


        Dim i As Integer
        For i = 0 To pMap.LayerCount - 1
            If pMap.Layer(i).Name = strName Then
                pLayer = pMap.Layer(i)
                Exit For
            End If
        Next
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        ' The named layer must exist and be a feature layer; otherwise this cast or the
        ' FeatureClass read fails and the handler shows the error.
        pFeatureLayer = pLayer
        pFeatureClass = pFeatureLayer.FeatureClass

        Dim pQFilter As IQueryFilter
        pQFilter = New QueryFilter
        pQFilter.WhereClause = "est__ >= 0"

        Dim pCursor As ICursor
        pCursor = Nothing
        Dim pSelectionSet As ISelectionSet
        ' The filter is used twice: once to build a selection set of object IDs, and again in the
        ' Search on that set, which returns a non-recycling cursor over the same rows.
        pSelectionSet = pFeatureClass.Select(pQFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
        pSelectionSet.Search(pQFilter, False, pCursor)

        Dim interResult As Integer
        interResult = pSelectionSet.Count
        Dim pFeature As IFeature
        pFeature = pCursor.NextRow
        While (Not pFeature Is Nothing)
            ' The field index is looked up for each row. After the loop g_estuary holds the last
            ' name read, or its earlier value if no row matched.
            g_estuary = pFeature.Value(pFeature.Fields.FindField("est_name"))
            m_cbo6.Items.Add(g_estuary)
            pFeature = pCursor.NextRow
        End While

        pFeature = Nothing
        System.GC.Collect()
        pLayer = Nothing
        pMap = Nothing
        pMxDoc = Nothing
        Exit Sub
ErrHandler4:
        MsgBox("In get_estuary - " & Err.Description)
    End Sub

    ''' <summary>
    ''' Searches arr for search between index LBound+1 and lastEl, treating the element at LBound as
    ''' outside the range, and works for either sort order. It returns the index of a match, or the
    ''' index just before the range when the value is absent.
    ''' </summary>
    Public Function BinarySearch(ByRef arr() As Integer, ByRef search As Integer, ByRef lastEl As Integer) As Integer
        'Optional parameter Length of the array
        If (IsNothing(lastEl)) Then
            lastEl = UBound(arr)
        End If

        Dim mid As Integer
        Dim low As Integer = LBound(arr) + 1
        Dim high As Integer = lastEl
        ' True when the range is in descending order; the Xor below then reverses the direction of
        ' each step. Example: arr {_, 9, 7, 5, 3}, search 3: low 1, high 4, ascend True; mid 2
        ' holds 7, (7 < 3) Xor True is True, so low becomes 3; mid 3 holds 5, so low becomes 4;
        ' mid 4 holds 3 and 4 is returned.
        Dim ascend As Boolean = arr(low) > arr(high)
        ' Default result when the loop ends with low past high without a match.
        BinarySearch = low - 1

        Do

            ' Integer division picks the lower middle. Example: low 3 and high 4 give mid 3.
            mid = (low + high) \ 2
            If (arr(mid) = search) Then
                BinarySearch = mid
                Exit Do
            ElseIf ((arr(mid) < search) Xor ascend) Then
                low = mid + 1
            Else
                high = mid - 1
            End If
        Loop Until low > high

    End Function


    ''' <summary>
    ''' Returns the first top-level layer whose name matches exactly, as a feature layer, or Nothing
    ''' when none matches. Unlike GetLayerByNumber, group layers are not searched and the comparison
    ''' is case-sensitive.
    ''' </summary>
    Public Function GetFeatureLayer(ByRef LayerName As String) As IFeatureLayer
        Dim pMap As IMap
        Dim pLayer As ILayer
        Dim m As Integer
        Dim pFeatureLayer As IFeatureLayer = Nothing
        m_application = My.ArcMap.ThisApplication
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document

        pMap = pMxDoc.FocusMap
        For m = 0 To pMap.LayerCount - 1
            If pMap.Layer(m).Name = LayerName Then
                ' A matching layer that is not a feature layer makes this cast fail, and with no
                ' handler the exception reaches the caller.
                pFeatureLayer = pMap.Layer(m)
                Exit For
            End If
        Next m
        GetFeatureLayer = pFeatureLayer
    End Function

    ''' <summary>
    ''' The same pixel-to-map-unit calculation as Pixels2MapUnits, but taking a Double pixel count.
    ''' Its handler shows a message and returns 0.
    ''' </summary>
    Public Function ConvertPixelsToMapUnits(ByRef pActiveView As IActiveView, ByRef pixelUnits As Double) As Double
        On Error GoTo ErrHandler
        Dim realWorldDisplayWidth As Double
        Dim pixelExtent As Short
        Dim sizeOfOnePixel As Double

        pixelExtent = pActiveView.ScreenDisplay.DisplayTransformation.DeviceFrame.right - pActiveView.ScreenDisplay.DisplayTransformation.DeviceFrame.left
        realWorldDisplayWidth = pActiveView.ScreenDisplay.DisplayTransformation.VisibleBounds.Width
        ' Map units per pixel. Example: a visible width of 2000 over 400 pixels gives 5, so 2.5
        ' pixels convert to 12.5 map units.
        sizeOfOnePixel = realWorldDisplayWidth / pixelExtent
        ConvertPixelsToMapUnits = pixelUnits * sizeOfOnePixel

        Exit Function
ErrHandler:
        MsgBox("Error in ConvertPixelsToMapUnits - " & Err.Description)
    End Function

    ''' <summary>
    ''' Replaces every occurrence of from_str in txt with to_str by cutting the text at each match
    ''' from left to right. Matches never overlap, and inserted text is never searched again.
    ''' Example: 'a-b-c' with '-' replaced by '+' builds 'a+', then 'a+b+', then 'a+b+c'. An empty
    ''' txt returns Nothing, because the loop never runs.
    ''' </summary>
    Function ReplaceText(ByVal txt As String, _
        ByVal from_str As String, ByVal to_str As String) As String
        Dim pos As Short
        Dim out_str As String
        Dim from_len As Short

        out_str = Nothing
        from_len = Len(from_str)

        ' Look for from_str in the string.
        Do While Len(txt) > 0
            ' See if from_str is in the string.
            pos = InStr(txt, from_str)
            If pos = 0 Then
                ' from_str is not in the string. Add the
                ' remaining text to the result string and quit.
                out_str = out_str & txt
                txt = ""
            Else
                ' Add the text before the match to the result
                ' string. Skip past the matching characters in
                ' the source string.
                out_str = out_str & Left$(txt, pos - 1) _
                    & to_str
                ' Mid$ from pos + from_len drops the matched characters, so the next search starts
                ' in the remaining source text and not in the output.
                txt = Mid$(txt, pos + from_len)
            End If
        Loop

        ReplaceText = out_str
    End Function

    Public Sub ChangeArcMapTOC_ContentsView(ByRef newContentsViewName As String)
        Dim m_pMxDoc As IMxDocument
        Dim pContentsView As IContentsView
        Dim cvIndex As Short
        Dim cvExists As Boolean

        On Error GoTo ChangeError

        ' Reads m_application without assigning it, so an earlier routine must have set it; if
        ' not, the failure goes to ChangeError.
        m_pMxDoc = m_application.Document

        '// Do not set the contents view if it is already current
        If m_pMxDoc.CurrentContentsView.Name = newContentsViewName Then Exit Sub

        '// Check to see if the contents view is valid before performing a change (most likely this is not needed
        '// but is here as a safeguard against users typing in text into the combo box).
        pContentsView = Nothing
        ' On a match pContentsView is left holding that view, and it is assigned below.
        For cvIndex = 0 To m_pMxDoc.ContentsViewCount - 1
            pContentsView = m_pMxDoc.ContentsView(cvIndex)
            If pContentsView.Name = newContentsViewName Then
                cvExists = True
                Exit For
            End If
        Next cvIndex

        If cvExists = False Then
            MsgBox("Contents view '" & newContentsViewName & "' does not exist", MsgBoxStyle.Exclamation, "Could not change contents view")
            Exit Sub
        End If

        m_pMxDoc.CurrentContentsView = pContentsView
Bye:
        Exit Sub

ChangeError:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation, "Could not change contents view")
        ' Resume Bye clears the error state and leaves through the common exit label.
        Resume Bye
    End Sub
    ''' <summary>
    ''' Adds a raster file as a layer to the focus map. The full path is split at its last backslash
    ''' into a folder and a file name, and the new layer is moved to index 1.
    ''' </summary>
    Public Sub LoadImage(ByVal ImageName As String)
        On Error GoTo ErrHandler
        Dim pMap As IMap
        Dim pRstWorkspace As ESRI.ArcGIS.Geodatabase.IRasterWorkspace2

        Dim sRstName As String = ""
        Dim sDir As String = ""

        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document

        pMap = pMxDoc.FocusMap
        Dim pActiveView As IActiveView
        pActiveView = pMap
        Dim pLayer As ILayer
        pLayer = Nothing

        Dim i As Integer
        Dim k As Integer
        k = Len(ImageName)
        ' Scans from the end so the split happens at the last backslash. Example:
        ' 'C:\data\img.tif' gives sDir 'C:\data' and sRstName 'img.tif'. With no backslash, both
        ' names stay empty.
        For i = k To 1 Step -1
            If Mid$(ImageName, i, 1) = "\" Then
                sRstName = Mid(ImageName, i + 1, Len(ImageName))
                sDir = Mid(ImageName, 1, i - 1)
                Exit For
            End If
        Next

        '//
        '// Raster layer
        pRstWorkspace = OpenRasterWorkspace(sDir)
        Dim pRasterDataSet As IRasterDataset
        Dim pRasterLayer As IRasterLayer

        pRasterDataSet = pRstWorkspace.OpenRasterDataset(sRstName)

        ' When the dataset comes back Nothing, the user is told and no layer is added.
        If pRasterDataSet Is Nothing Then
            MsgBox("Image file not found")
            Exit Sub
        End If
        pRasterLayer = New RasterLayer
        pRasterLayer.CreateFromDataset(pRasterDataSet)

        pMap.AddLayer(CType(pRasterLayer, ILayer))
        ' The layer is moved to index 1, the second position in the map's layer list.
        pMap.MoveLayer(CType(pRasterLayer, ILayer), 1)
        m_application.StatusBar.Message(0) = "Image loaded"


        Exit Sub
ErrHandler:
        MsgBox("Unexpected Error in LoadImage" & vbLf & vbLf & vbLf)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Writes the focus map, never the layout, to a TIFF named by g_ImageName at resolution 300.
    ''' The pixel bounds are the export frame scaled by 300/96, and the output is a GeoTIFF with the
    ''' map extent as its world-file extent.
    ''' </summary>
    Public Sub ExportActiveView2()

        Dim exporter As ESRI.ArcGIS.Output.IExport
        Dim pMxDoc As IMxDocument
        Dim pFrameExtent As tagRECT
        Dim pPixelBoundsEnv As IEnvelope
        pMxDoc = m_application.Document
        Dim pActivView As IActiveView
        pActivView = pMxDoc.FocusMap
        exporter = New ESRI.ArcGIS.Output.ExportTIFF
        Dim sNewGifName As String

        sNewGifName = g_ImageName
        ' A name already containing '.tif' anywhere is used as given. Otherwise the last three
        ' characters of the exporter's Filter are appended as the extension; for a filter ending
        ' '*.tif', 'C:\out\map' becomes 'C:\out\map.tif'.
        If IsNothing(g_ImageName) Or IsDBNull(g_ImageName) Then
            MsgBox("Enter a file name")
            Exit Sub
        ElseIf InStr(g_ImageName, ".tif") = 0 Then
            exporter.ExportFileName = g_ImageName & "." & Microsoft.VisualBasic.Right(exporter.Filter, 3)
            sNewGifName = g_ImageName & "." & Microsoft.VisualBasic.Right(exporter.Filter, 3)
        Else
            exporter.ExportFileName = g_ImageName
        End If
        Dim j As Short
        Dim i As Short
        i = 96
        j = 300
        exporter.Resolution = j

        With pFrameExtent
            .left = 0
            .top = 0
            ' The export frame is scaled by j / i. Example: a frame 800 wide and 600 high becomes
            ' 800 × 300 / 96 = 2500 by 1875 pixels, so the same view is drawn with more pixels.
            .right = pActivView.ExportFrame.right * (j / i)
            .bottom = pActivView.ExportFrame.bottom * (j / i)
        End With
        pPixelBoundsEnv = New Envelope
        pPixelBoundsEnv.PutCoords(pFrameExtent.left, pFrameExtent.top, pFrameExtent.right, pFrameExtent.bottom)

        exporter.PixelBounds = pPixelBoundsEnv
        Dim pTiff As ESRI.ArcGIS.Output.IExportTIFF
        Dim pTifSettings As ESRI.ArcGIS.Output.IWorldFileSettings
        pTiff = exporter
        pTifSettings = exporter

        ' The view here is always the focus map, which is an IMap, so the GeoTIFF flag and the
        ' world-file extent are always set.
        If TypeOf pActivView Is IMap Then
            pTiff.GeoTiff = True
            pTifSettings.MapExtent = pActivView.Extent
        End If
        Dim hdc As Integer
        ' StartExporting returns the device context to draw into, Output renders the view into it
        ' over pFrameExtent, and FinishExporting completes the file; the order matters.
        hdc = exporter.StartExporting
        pActivView.Output(hdc, CInt(exporter.Resolution), pFrameExtent, Nothing, Nothing)
        exporter.FinishExporting()
        ' Cleanup releases the exporter after the file is finished. There is no handler in this
        ' routine, so a failure above skips it and goes to the caller.
        exporter.Cleanup()
        MessageBox.Show("Finished Exporting " & sNewGifName)
        System.GC.Collect()
        pTiff = Nothing
        pTifSettings = Nothing

        Exit Sub
    End Sub

    ''' <summary>
    ''' Wraps pTable as a standalone table in the focus map, keeps it in g_pStTab, creates a table
    ''' window object tied to the application, refreshes the table of contents and switches it to
    ''' the 'Source' view.
    ''' </summary>
    Public Sub Add_StdTable(ByRef pTable As ITable)

        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        Dim pMap As IMap
        pMap = pMxDoc.FocusMap
        Dim m_pMap As IMap
        m_pMap = pMap
        Dim pActiveView As IActiveView
        pActiveView = pMap

        ' The handler starts only after the document and map are read, so a failure in those first
        ' lines goes to the caller instead.
        On Error GoTo errHandler1
        Dim pStandaloneTable As IStandaloneTable
        pStandaloneTable = New StandaloneTable
        pStandaloneTable.Table = pTable

        Dim pSTabCollection As IStandaloneTableCollection
        pSTabCollection = pMap
        ' Adding to the map's standalone table collection is what makes the table appear in the
        ' table of contents after UpdateContents.
        pSTabCollection.AddStandaloneTable(pStandaloneTable)

        g_pStTab = pTable

        Dim pTableWindow As ITableWindow2
        pTableWindow = New TableWindow

        pTableWindow.StandaloneTable = pStandaloneTable
        pTableWindow.Application = m_application

        pMxDoc.UpdateContents()
        Dim sView As String = "Source"
        ' ChangeArcMapTOC_ContentsView handles its own failures, including a missing 'Source'
        ' view, with a message box, so this call does not reach errHandler1.
        ChangeArcMapTOC_ContentsView(sView)


        System.GC.Collect()
        pTableWindow = Nothing
        pStandaloneTable = Nothing
        pTableWindow = Nothing
        pSTabCollection = Nothing
        pMxDoc = Nothing
        pMap = Nothing
        pActiveView = Nothing

        Exit Sub
errHandler1:
        MsgBox("Unexpected error:" & vbCr & vbLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES Add_StdTable")

    End Sub
    ''' <summary>
    ''' Shell sort of SortArray positions 1 to numRows, moving PointArray in step so each value
    ''' keeps its partner; position 0 is never touched. Ascending True sorts small to large, and
    ''' False reverses the order by multiplying both sides of every comparison by -1.
    ''' </summary>
    Public Sub SortOIDsByVal(ByRef SortArray() As Integer, ByRef PointArray() As Integer, ByRef numRows As Integer, ByRef Ascending As Boolean)
        Dim Pointer As Integer
        Dim Change As Integer

        Dim Limit As Integer
        Dim Down As Short
        Dim Shift As Integer
        'Ascending is true, Descending is false

        If Ascending = True Then
            Down = 1
        Else
            Down = -1
        End If

        ' The gap starts at half the count and halves after each pass until it reaches 0. Example:
        ' numRows 10 gives gaps 5, 2, 1.
        Shift = numRows \ 2


        Do While Shift > 0
            ' Pairs (Pointer, Pointer + Shift) are compared for Pointer 1 to Limit, so the highest
            ' index read is numRows; both arrays must reach index numRows.
            Limit = numRows - Shift
            Do
                Change = 0
                For Pointer = 1 To Limit

                    ' Multiplying by Down reverses the comparison for descending order. Example:
                    ' with Down -1, values 3 and 8 compare as -3 > -8, so they are swapped and 8
                    ' comes first.
                    If SortArray(Pointer) * Down > SortArray(Pointer + Shift) * Down Then
                        Swap(SortArray(Pointer), SortArray(Pointer + Shift))
                        Swap(PointArray(Pointer), PointArray(Pointer + Shift))
                        Change = Pointer
                    End If

                Next Pointer
                ' Change holds the last position swapped, so the next pass only needs to reach
                ' Change - Shift. A pass with no swap leaves Change 0, which ends the work for
                ' this gap.
                Limit = Change - Shift

            Loop While Change
            Shift = Shift \ 2
        Loop
    End Sub
    ''' <summary>
    ''' Exchanges two values through Object parameters. Integer array elements passed ByRef are
    ''' converted in and written back after the call, so the arrays see the swap.
    ''' </summary>
    Private Sub Swap(ByRef Var1 As Object, ByRef Var2 As Object)
        Dim TempVar As Object
        TempVar = Var1
        Var1 = Var2
        Var2 = TempVar
    End Sub

    ''' <summary>
    ''' Creates a feature in pFeatureClass with the given geometry and fills it from g_landUse: the
    ''' Landuse text, grid_code set to the new FID plus one, and 100 in the field chosen by the
    ''' land-use code. All values are saved by one Store.
    ''' </summary>
    Public Sub CreateFeature(ByRef pFeatureClass As IFeatureClass, ByRef pGeometry As IGeometry)


        Dim pFeature As IFeature
        pFeature = pFeatureClass.CreateFeature
        pFeature.Shape = pGeometry

        Dim lFIDIndex As Int16
        Dim lGridCodeIndex As Int16
        Dim lLulookupIndex As Int16
        Dim lfIndex As Int16

        ' FindField returns -1 for a missing field. lPercIndex is written only when it is above 0,
        ' so a missing percentage field is skipped.
        lFIDIndex = pFeatureClass.Fields.FindField("grid_code")
        lLulookupIndex = pFeatureClass.Fields.FindField("Landuse")
        lfIndex = pFeatureClass.Fields.FindField("FID")
        Dim lPercIndex As Int16

        Dim lLUField As Int16
        lLUField = pFeatureClass.Fields.FindField("LC_NATIVE")
        Dim lExotField As Int16
        lExotField = pFeatureClass.Fields.FindField("LC_EXOTIC")
        Dim lScrubField As Int16
        lScrubField = pFeatureClass.Fields.FindField("LC_SCRUB")
        Dim lWaterField As Int16
        lWaterField = pFeatureClass.Fields.FindField("LC_WATER")
        Dim lUrbanField As Int16
        lUrbanField = pFeatureClass.Fields.FindField("LC_URBAN")
        Dim lDairyField As Int16
        lDairyField = pFeatureClass.Fields.FindField("DAIRY")
        Dim lDeerField As Int16
        lDeerField = pFeatureClass.Fields.FindField("DEER")
        Dim lIntensiveField As Int16
        lIntensiveField = pFeatureClass.Fields.FindField("INTENSIV")
        Dim lHillField As Int16
        lHillField = pFeatureClass.Fields.FindField("HILL")
        Dim lHighField As Int16
        lHighField = pFeatureClass.Fields.FindField("HIGH")
        Dim lPastUngrField As Int16
        lPastUngrField = pFeatureClass.Fields.FindField("PAST_UNGR")
        Dim lPastOthAField As Int16
        lPastOthAField = pFeatureClass.Fields.FindField("PAST_OTH_A")
        Dim lTussDairyField As Int16
        lTussDairyField = pFeatureClass.Fields.FindField("TUSS_DAIRY")
        Dim lMaizeField As Int16
        lMaizeField = pFeatureClass.Fields.FindField("MAIZE")
        Dim lOnionsField As Int16
        lOnionsField = pFeatureClass.Fields.FindField("ONIONS")
        Dim lPotatoesField As Int16
        lPotatoesField = pFeatureClass.Fields.FindField("POTATOES")
        Dim lKiwifruitField As Int16
        lKiwifruitField = pFeatureClass.Fields.FindField("KIWIFRUIT")
        Dim lApplesField As Int16
        lApplesField = pFeatureClass.Fields.FindField("APPLES")
        Dim lGrapesField As Int16
        lGrapesField = pFeatureClass.Fields.FindField("GRAPES")
        Dim lOtherField As Int16
        lOtherField = pFeatureClass.Fields.FindField("other")

        Dim lLUType As Int16

        ' g_landUse is compared in upper case, so its case does not matter. Example: 'kiwifruit'
        ' selects the KIWIFRUIT field, which then receives 100.0. An unrecognised value leaves
        ' lPercIndex at 0, and no percentage is written.
        If UCase(g_landUse) = "DAIRY" Then
            lLUType = 1
            lPercIndex = lDairyField
        ElseIf UCase(g_landUse) = "SBINTEN" Then
            lLUType = 2
            lPercIndex = lIntensiveField
        ElseIf UCase(g_landUse) = "SBHILL" Then
            lLUType = 3
            lPercIndex = lHillField
        ElseIf UCase(g_landUse) = "SBHIGH" Then
            lLUType = 4
            lPercIndex = lHighField
        ElseIf UCase(g_landUse) = "DEER" Then
            lLUType = 5
            lPercIndex = lDeerField
        ElseIf UCase(g_landUse) = "OTHER_ANIM" Then
            lLUType = 6
            lPercIndex = lPastOthAField
        ElseIf UCase(g_landUse) = "MAIZE" Then
            lLUType = 7
            lPercIndex = lMaizeField
        ElseIf UCase(g_landUse) = "ONIONS" Then
            lLUType = 8
            lPercIndex = lOnionsField
        ElseIf UCase(g_landUse) = "POTATOES" Then
            lLUType = 9
            lPercIndex = lPotatoesField
        ElseIf UCase(g_landUse) = "KIWIFRUIT" Then
            lLUType = 10
            lPercIndex = lKiwifruitField
        ElseIf UCase(g_landUse) = "APPLES" Then
            lLUType = 11
            lPercIndex = lApplesField
        ElseIf UCase(g_landUse) = "GRAPES" Then
            lLUType = 12
            lPercIndex = lGrapesField

        ElseIf UCase(g_landUse) = "PLANT_FOR" Then
            lLUType = 13
            lPercIndex = lExotField

        ElseIf UCase(g_landUse) = "NAT_FOR" Then
            lLUType = 14
            lPercIndex = lLUField
        ElseIf UCase(g_landUse) = "SCRUB" Then
            lLUType = 15
            lPercIndex = lScrubField
        ElseIf UCase(g_landUse) = "URBAN" Then
            lLUType = 16
            lPercIndex = lUrbanField
        ElseIf UCase(g_landUse) = "OTHER" Then
            lLUType = 17
            lPercIndex = lOtherField
        Else : lLUType = 1
        End If

        'modify fid here
        Dim ifid As Short
        ' The FID read from the new feature is held as Short and then increased by one. Example:
        ' FID 41 writes 42 into grid_code.
        ifid = pFeature.Value(lfIndex)
        pFeature.Value(lFIDIndex) = ifid + 1
        pFeature.Value(lLulookupIndex) = g_landUse
        If lPercIndex > 0 Then pFeature.Value(lPercIndex) = 100.0
        ' Store commits the shape and every attribute set above in one write; nothing is saved
        ' before it.
        pFeature.Store()


    End Sub
    ''' <summary>
    ''' Sets the mouse cursor, then writes the numbers 0 to 10000 to the status bar one after
    ''' another, so the call lasts as long as 10001 status updates take.
    ''' </summary>
    Public Sub WaitCurs()
        Dim a As Short
        Dim pMouseCursor As IMouseCursor
        pMouseCursor = New MouseCursor
        pMouseCursor.SetCursor(2)
        For a = 0 To 10000
            m_application.StatusBar.Message(0) = Str(a)
        Next a
    End Sub
    ''' <summary>
    ''' Returns the named feature class from a shapefile folder. It returns Nothing when sDir is not
    ''' a shapefile workspace, or after a message box when opening fails.
    ''' </summary>
    Public Function OpenShapeFile(ByRef sDir As String, ByRef name As String) As IFeatureClass
        'Opens a shapefile in the directory dir with the name name.
        On Error GoTo ErrHandler
        Dim pFeatureClass As IFeatureClass = Nothing
        '// Open a shapefile workspace.
        Dim pWorkspaceFactory As IWorkspaceFactory

        pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
        If pWorkspaceFactory.IsWorkspace(sDir) Then
            Dim pPropertySet As IPropertySet
            pPropertySet = New PropertySet()
            ' The DATABASE property carries the folder path that the shapefile factory opens as
            ' the workspace.
            pPropertySet.SetProperty("DATABASE", sDir)

            Dim pFeatureWorkspace As IFeatureWorkspace
            pFeatureWorkspace = pWorkspaceFactory.Open(pPropertySet, 0)

            '// Open the feature class.
            Dim pOpenedClass As IFeatureClass
            pOpenedClass = pFeatureWorkspace.OpenFeatureClass(name)
            Return pOpenedClass
        Else
            Return pFeatureClass
        End If
        Exit Function
ErrHandler:
        MsgBox("Unexpected error:" & vbCr & vbLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES OpenShaspefile")
        Return pFeatureClass

    End Function
    ''' <summary>
    ''' Opens a shapefile from a folder, wraps it in a new feature layer named after the class's
    ''' alias, adds it to the focus map and refreshes the table of contents. With no handler, a bad
    ''' folder or file name raises to the caller.
    ''' </summary>
    Public Sub AddShapeFile(ByRef Path As String, ByRef name As String)
        'Adds a shapefile called name from Path= directory.
        m_application = My.ArcMap.ThisApplication

        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pFeatureLayer As IFeatureLayer


        pWorkspaceFactory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
        pFeatureWorkspace = pWorkspaceFactory.OpenFromFile(Path, 0)


        pFeatureLayer = New FeatureLayer
        pFeatureLayer.FeatureClass = pFeatureWorkspace.OpenFeatureClass(name)
        ' The layer takes the feature class's alias as its name, and GetFeatureLayer and
        ' GetLayerByNumber later search by that name.
        pFeatureLayer.Name = pFeatureLayer.FeatureClass.AliasName

        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        Dim pMap As IMap
        pMap = pMxDoc.FocusMap
        pMap.AddLayer(pFeatureLayer)
        pMxDoc.UpdateContents()

    End Sub

    ''' <summary>
    ''' Opens a raster dataset by name from a folder. Any failure, including a folder that does not
    ''' open, ends silently with Nothing returned.
    ''' </summary>
    Public Function OpenRasterDataset(ByRef sDir As String, ByRef sName As String) As IRasterDataset
        On Error GoTo ErrHandler
        Dim pRasWorkspace As IRasterWorkspace
        pRasWorkspace = OpenRasterWorkspace(sDir)
        '//
        '// Raster dataset
        OpenRasterDataset = pRasWorkspace.OpenRasterDataset(sName)

        Exit Function
ErrHandler:

    End Function
    ''' <summary>
    ''' Opens a folder as a raster workspace. Errors are swallowed and Nothing is returned, so every
    ''' caller must allow for Nothing.
    ''' </summary>
    Public Function OpenRasterWorkspace(ByRef sDir As String) As IRasterWorkspace
        On Error GoTo ErrHandler
        Dim pWorkspaceF As IWorkspaceFactory
        Dim pRasWorkspace As IRasterWorkspace


        pWorkspaceF = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
        OpenRasterWorkspace = pWorkspaceF.OpenFromFile(sDir, 0)

        Exit Function
ErrHandler:
    End Function
    ''' <summary>
    ''' Returns a non-recycling cursor over the rows of table that satisfy whereClause, so each row
    ''' fetched is a separate object and can be kept. The clause is passed to the data source
    ''' unchanged.
    ''' </summary>
    Public Function PerformAttributeQuery(ByVal table As ITable, ByVal whereClause As String) As ICursor
        Dim pQFilter As IQueryFilter
        pQFilter = New QueryFilter

        pQFilter.WhereClause = whereClause
        PerformAttributeQuery = table.Search(pQFilter, False)
    End Function
    ''' <summary>
    ''' Places an edge flag on the network edge nearest g_pInputPt and immediately runs a connected
    ''' trace from all current flags, showing the result as a map selection. It finds the extension,
    ''' checks for a network, snaps the point within the snap tolerance converted to map units, adds
    ''' a green square flag, builds a solver with UTIL_coreTraceSetup2, traces, then replaces any
    ''' previous results.
    ''' </summary>
    Public Sub CreateEdgeFlag()
        Dim pMap As IMap
        Dim pNetworkAnalysisExt As INetworkAnalysisExt
        Dim pNetworkAnalysisExtFlags As INetworkAnalysisExtFlags
        Dim pNetworkAnalysisExtResults As INetworkAnalysisExtResults 'used for clear result
        Dim pTraceFlowSolverGEN As ITraceFlowSolverGEN
        Dim pResultEdges As IEnumNetEID = New EnumNetEIDArray
        Dim pResultJunctions As IEnumNetEID = New EnumNetEIDArray
        Dim pTraceTasks As ITraceTasks
        Dim traceFlowElements As esriFlowElements
        Dim pEnumNetBuilder As IEnumNetEIDBuilder

        Dim bTraceEnds As Boolean
        Dim bCanDisplay As Boolean
        Dim m_pNetElements As INetElements
        Dim lUserClassID As Integer
        Dim lUserID As Integer
        Dim lUserSubID As Integer

        Dim m_pActiveView As IActiveView

        Dim m_pPoint As IPoint
        Dim dPctAlong As Double
        Dim pGeometry As IGeometry = Nothing
        Dim m_pUID As UID
        m_pUID = New UID()
        Dim g_utilityNetworkAnalysisExt As IUtilityNetworkAnalysisExt = Nothing

        Dim pEdgeFlagDisplay As IEdgeFlagDisplay = New EdgeFlagDisplay
        Dim pFlag As IFlagDisplay
        'Cast to IFlagDisplay so we can get the layer ID, feature ID, sub ID
        pFlag = pEdgeFlagDisplay

        On Error GoTo errHandler1
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document

        pMap = pMxDoc.FocusMap
        Dim m_pMap As IMap
        m_pMap = pMap

        With m_pUID
            ' The extension is found by its ProgID and stored in the shared field, which
            ' UTIL_coreTraceSetup2 reads later in this routine.
            .Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        End With
        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(m_pUID)
        g_utilityNetworkAnalysisExt = m_pUtilityNetworkAnalysisExt

        If (g_utilityNetworkAnalysisExt Is Nothing) Then
            MsgBox("no network")
            Exit Sub
        End If
        pNetworkAnalysisExt = g_utilityNetworkAnalysisExt

        Dim ilayer As Integer
        ' A NetworkCount of 0 means no geometric network is loaded in the extension, so no flag
        ' can be placed.
        ilayer = pNetworkAnalysisExt.NetworkCount

        If ilayer = 0 Then
            MsgBox("no network")
            Exit Sub
        End If

        Dim lLayerNum As Integer
        Dim pFeatureClass As IFeatureClass
        For lLayerNum = 0 To pNetworkAnalysisExt.FeatureLayerCount - 1
            pFeatureClass = pNetworkAnalysisExt.FeatureLayer(lLayerNum).FeatureClass
            If pFeatureClass.FeatureType = esriFeatureType.esriFTComplexEdge Or pFeatureClass.FeatureType = esriFeatureType.esriFTSimpleEdge Then
                Exit For
            End If
        Next
        m_pActiveView = My.ArcMap.Document.ActiveView

        Dim pColor As RgbColor
        pColor = New RgbColor
        ' Pure green (0, 255, 0), drawn below as a size 7 square marker without outline and kept
        ' in m_pFlagSymbol.
        With pColor
            .Red = 0
            .Green = 255
            .Blue = 0
        End With

        Dim pMarkerSymbol As SimpleMarkerSymbol
        pMarkerSymbol = New SimpleMarkerSymbol
        With pMarkerSymbol
            .Color = pColor
            .Outline = False
            .Size = 7
            .Style = ESRI.ArcGIS.Display.esriSimpleMarkerStyle.esriSMSSquare
        End With
        m_pFlagSymbol = pMarkerSymbol

        pNetworkAnalysisExt = g_utilityNetworkAnalysisExt
        pNetworkAnalysisExtFlags = pNetworkAnalysisExt
        ' The extension's current network is tested for Nothing below; a map with several networks
        ' uses whichever one the extension has made current.
        m_pGeometricNetwork = pNetworkAnalysisExt.CurrentNetwork
        Dim m_iSnapTol As Integer
        m_iSnapTol = pNetworkAnalysisExt.SnapTolerance
        'Test if current geometric network is valid
        If m_pGeometricNetwork Is Nothing Then
            MsgBox("There is no current geometric network.")
            Exit Sub
        End If
        ' The click point comes from g_pInputPt, so the calling tool must have set it before this
        ' routine runs.
        m_pPoint = g_pInputPt
        m_pActiveView = My.ArcMap.Document.ActiveView

        Dim m_pPointToEID As IPointToEID
        m_pPointToEID = New PointToEID
        Dim m_pNewPoint As IPoint
        With m_pPointToEID
            .GeometricNetwork = m_pGeometricNetwork
            .SourceMap = pMap
            ' The extension's snap tolerance is treated as pixels and converted with
            ' Pixels2MapUnits. Example: 5 pixels at 2.5 map units per pixel gives a tolerance of
            ' 12.5 map units.
            .SnapTolerance = Pixels2MapUnits(pNetworkAnalysisExt.SnapTolerance, m_pActiveView)
        End With

        m_pNewPoint = Nothing


        ' Fills the nearest edge's EID, the snapped point on that edge and the position along it,
        ' which becomes the flag's Percentage.
        m_pPointToEID.GetNearestEdge(m_pPoint, m_lEID, m_pNewPoint, dPctAlong)

        m_pNetElements = m_pGeometricNetwork.Network

        If Not m_pNetElements.IsValidElement(m_lEID, esriElementType.esriETEdge) Then
            Beep()
            m_application.StatusBar.Message(0) = "No edge feature found at this location"
            Exit Sub
        End If

        ' QueryIDs turns the logical edge EID back into the feature class ID, feature ID and sub
        ' ID that a flag display needs.
        m_pNetElements.QueryIDs(m_lEID, esriElementType.esriETEdge, lUserClassID, lUserID, lUserSubID)

        ' A fresh EdgeFlagDisplay replaces the one created at declaration; the IFlagDisplay
        ' properties and the percentage below are set on this same object.
        pFlag = New EdgeFlagDisplay
        With pFlag
            .FeatureClassID = lUserClassID
            .FID = lUserID
            .SubID = lUserSubID
            .Geometry = m_pNewPoint
            .Symbol = m_pFlagSymbol
        End With

        pEdgeFlagDisplay = pFlag
        pEdgeFlagDisplay.Percentage = dPctAlong
        ' Flags accumulate in the extension: this one joins any flags already placed, and the
        ' trace below starts from all of them.
        pNetworkAnalysisExtFlags.AddEdgeFlag(pEdgeFlagDisplay)

        ' Only the graphics draw phase is redrawn, so the new flag appears without a full map
        ' redraw.
        m_pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

        'then trace
        pTraceFlowSolverGEN = UTIL_coreTraceSetup2()

        ' UTIL_coreTraceSetup2 has no handler of its own, so its failures jump to errHandler1;
        ' this check covers only a Nothing return.
        If pTraceFlowSolverGEN Is Nothing Then
            MsgBox("No Network present")
            Exit Sub
        End If
        pTraceTasks = g_utilityNetworkAnalysisExt
        bTraceEnds = pTraceTasks.TraceEnds
        traceFlowElements = pTraceTasks.TraceFlowElements
        ' The extension's TraceEnds setting chooses between returning only the elements at the
        ' ends of the connected flow and returning every element reached; TraceFlowElements
        ' decides whether edges, junctions or both come back.
        If bTraceEnds Then
            pTraceFlowSolverGEN.FindFlowEndElements(esriFlowMethod.esriFMConnected, traceFlowElements, pResultJunctions, pResultEdges)
        Else
            pTraceFlowSolverGEN.FindFlowElements(esriFlowMethod.esriFMConnected, traceFlowElements, pResultJunctions, pResultEdges)
        End If

        pNetworkAnalysisExt = g_utilityNetworkAnalysisExt
        ' An empty EnumNetEIDArray of the right element type is used in place of a Nothing result,
        ' so CreateSelection always receives two enumerations.
        If pResultJunctions Is Nothing = True Then
            pEnumNetBuilder = New EnumNetEIDArray
            pEnumNetBuilder.Network = pNetworkAnalysisExt.CurrentNetwork.Network
            pEnumNetBuilder.ElementType = esriElementType.esriETJunction
            m_pResultJunctions = pEnumNetBuilder
        Else : m_pResultJunctions = pResultJunctions
        End If
        If pResultEdges Is Nothing = True Then
            pEnumNetBuilder = New EnumNetEIDArray
            pEnumNetBuilder.Network = pNetworkAnalysisExt.CurrentNetwork.Network
            pEnumNetBuilder.ElementType = esriElementType.esriETEdge
            m_pResultEdges = pEnumNetBuilder
        Else : m_pResultEdges = pResultEdges
        End If

        'select them
        pNetworkAnalysisExtResults = g_utilityNetworkAnalysisExt
        ' Earlier results are cleared first, and the new ones are shown as a feature selection
        ' instead of drawn graphics.
        pNetworkAnalysisExtResults.ClearResults()
        pNetworkAnalysisExtResults.ResultsAsSelection = True
        bCanDisplay = pNetworkAnalysisExtResults.ResultsAsSelection
        pNetworkAnalysisExtResults.CreateSelection(m_pResultJunctions, m_pResultEdges)

        pMap = Nothing
        pNetworkAnalysisExt = Nothing
        pNetworkAnalysisExtFlags = Nothing
        m_pPoint = Nothing
        m_pPointToEID = Nothing
        pGeometry = Nothing
        m_pNetElements = Nothing
        m_pActiveView = Nothing
        pFlag = Nothing
        pEdgeFlagDisplay = Nothing
        System.GC.Collect()


        Exit Sub
' Any error from the extension lookup onward, including one raised during the trace setup, ends
' here with the error text.
errHandler1:
        MsgBox("Error in CreateEdgeFlag" & vbCr & vbLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")

    End Sub
    ''' <summary>
    ''' Resets the extension completely: barriers, all flags, trace results and the whole map
    ''' selection, then redraws the view. It also refreshes m_pUtilityNetworkAnalysisExt, just as
    ''' CreateEdgeFlag does.
    ''' </summary>
    Public Sub clearTraces()
        'Right now this isn't very precise, and will turn off any other flags/results/selections
        Dim pNAExt As INetworkAnalysisExt
        Dim pNAExtResults As INetworkAnalysisExtResults 'used for clear result
        Dim pNAExtFlags As INetworkAnalysisExtFlags
        Dim pNAExtBarriers As INetworkAnalysisExtBarriers
        Dim g_uNA As IUtilityNetworkAnalysisExt = Nothing
        Dim m_pUID As UID
        Dim m_pActiveView As IActiveView
        Dim pMap As IMap
        Dim pDoc As IMxDocument

        m_pUID = New UID()

        On Error GoTo errHandler1
        pDoc = m_application.Document
        pMap = pDoc.FocusMap

        ' Get UtilityNetworkAnalysis extension
        With m_pUID
            .Value = "esriEditorExt.UtilityNetworkAnalysisExt"
        End With

        m_pUtilityNetworkAnalysisExt = m_application.FindExtensionByCLSID(m_pUID)
        g_uNA = m_pUtilityNetworkAnalysisExt
        If (g_uNA Is Nothing) Then
            MsgBox("no network")
            Exit Sub
        End If
        pNAExt = m_pUtilityNetworkAnalysisExt
        pNAExtResults = pNAExt
        pNAExtFlags = pNAExt
        pNAExtBarriers = pNAExt

        ' Barriers go first, then flags and results, so nothing from the previous trace remains in
        ' the extension.
        pNAExtBarriers.ClearBarriers()

        'Clears flags, traces and selection
        pNAExtFlags.ClearFlags()
        pNAExtResults.ClearResults()

        ' Clears every selection in the focus map, including selections made by other tools,
        ' because trace results are held as a selection.
        pMap.ClearSelection()
        m_pActiveView = pDoc.ActiveView
        ' A full Refresh, unlike the partial graphics refresh in CreateEdgeFlag, so removed flags
        ' and cleared selections disappear from the view.
        m_pActiveView.Refresh()
        System.GC.Collect()

        Exit Sub
errHandler1:
        MsgBox("Error in ClearTraces" & vbCr & vbLf & Err.Description, MsgBoxStyle.OkOnly, "CLUES")

    End Sub
    ''' <summary>
    ''' Rebuilds the table named g_sceneName plus _Nsource in the file geodatabase holding the
    ''' catchment layer. Any existing table is deleted; the new one has OID, NZREACH, HYDSEQ and 24
    ''' triples of load, area and yield fields, both key fields indexed. Each record of sparrown.dat
    ''' becomes a row whose NZREACH is looked up on HydroEdge by HYDSEQ, and the table is then added
    ''' to the map.
    ''' </summary>
    Public Sub Create_sourcetableN()
        'Create table with NZREACH as the primary key
        Dim strMsg, resultMsg As String

        Dim numID As Long

        Dim i As Integer
        m_application = My.ArcMap.Application
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        Dim pMap As IMap
        pMap = pMxDoc.FocusMap
        Dim m_pMap As IMap
        m_pMap = pMap
        Dim pActiveView As IActiveView
        pActiveView = pMap
        Dim m_pActiveView As IActiveView
        m_pActiveView = pActiveView
        InitializeTOC()

        INIT_GLOBALS()
        Dim pMouseCursor As IMouseCursor
        pMouseCursor = New MouseCursor
        pMouseCursor.SetCursor(2)

        ' The handler starts here; failures in the setup calls above go to the caller instead of
        ' ErrHandler1.
        On Error GoTo ErrHandler1
        Dim sSourceTable, sNewLayerName As String
        ' The _Nsource suffix is one of those LoopTables leaves out of its table list.
        sSourceTable = g_sceneName & "_Nsource"
        g_abort = False

        sNewLayerName = "catchment"

        Dim pLayer As ILayer
        pLayer = Nothing

        Dim k As Integer
        ' The catchment layer is found only to learn the geodatabase path. If it is missing,
        ' pDataSet is Nothing and the Workspace read raises into the handler.
        For k = 0 To pMap.LayerCount - 1
            If pMap.Layer(k).Name = sNewLayerName Then
                pLayer = pMap.Layer(k)
                Exit For
            End If
        Next


        Dim pDataSet As IDataset
        pDataSet = pLayer
        Dim pWorkspace As IWorkspace
        pWorkspace = pDataSet.Workspace
        Dim sPath As String
        sPath = pWorkspace.PathName

        ' Progress is set to 10 once the fields are built and to 15 before reading; it is not
        ' advanced per record.
        With m_application.StatusBar.ProgressBar
            .Message = "Creating Source Table...N"
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 10
            .Position = 0
            .Show()
        End With

        Dim pTab2 As ITable
        pTab2 = Nothing

        Dim sTableName As String
        sTableName = sPath & "\" & sSourceTable

        ' Field 0 is the OID, with NZREACH and HYDSEQ at 1 and 2. The insert loop relies on the
        ' first load field being at index 3 and on every later field coming in load, area, yield
        ' triples, so new fields must keep that order.
        Dim pField As IFieldEdit
        pField = New Field
        pField.Type = esriFieldType.esriFieldTypeOID
        pField.Name = "OID"
        Dim pFlds2 As IFieldsEdit
        pFlds2 = New Fields
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "NZREACH"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeInteger
            .Name = "HYDSEQ"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "natFor"
            .AliasName = "native forest(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "natA"
            .AliasName = "native forest area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "natYield"
            .AliasName = "native forest yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "exoFor"
            .AliasName = "exotic forest(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "exoA"
            .AliasName = "exotic forest area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "exoYield"
            .AliasName = "exotic forest yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "scrub"
            .AliasName = "scrub(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "scrubA"
            .AliasName = "scrub area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "scrubYield"
            .AliasName = "scrub yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "urban"
            .AliasName = "urban(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "urbanA"
            .AliasName = "urban area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "urbanYield"
            .AliasName = "urban yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "dairy"
            .AliasName = "dairy(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "dairyA"
            .AliasName = "dairy area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "dairyYield"
            .AliasName = "dairy yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "deer"
            .AliasName = "deer(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "deerA"
            .AliasName = "deer area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "deerYield"
            .AliasName = "deer yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbi"
            .AliasName = "sbi(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbiA"
            .AliasName = "sbi area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbiYield"
            .AliasName = "sbi yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbh"
            .AliasName = "sbhill(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbhA"
            .AliasName = "sbhill area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbhYield"
            .AliasName = "sbhill yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbhi"
            .AliasName = "sbhigh(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbhiA"
            .AliasName = "sbhigh area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbhiYield"
            .AliasName = "sbhigh yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "othPast"
            .AliasName = "otherPast(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "othPastA"
            .AliasName = "otherPast area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "othPastYield"
            .AliasName = "otherPast yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "tuss"
            .AliasName = "tussock(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "tussA"
            .AliasName = "tussock area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "tussYield"
            .AliasName = "tussock yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "othnonPa"
            .AliasName = "othernonPast(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "othnonPaA"
            .AliasName = "othernonPast area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "othnonPaYield"
            .AliasName = "othernonPast yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RnatFor"
            .AliasName = "Rnative forest(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RnatA"
            .AliasName = "Rnative forest area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RnatYield"
            .AliasName = "Rnative forest yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RexoFor"
            .AliasName = "Rexotic forest(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RexoA"
            .AliasName = "Rexotic forest area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RexoYield"
            .AliasName = "Rexotic forest yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rscrub"
            .AliasName = "Rscrub(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RscrubA"
            .AliasName = "Rscrub area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RscrubYield"
            .AliasName = "Rscrub yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rurban"
            .AliasName = "Rurban(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RurbanA"
            .AliasName = "Rurban area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RurbanYield"
            .AliasName = "Rurban yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rdairy"
            .AliasName = "Rdairy(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RdairyA"
            .AliasName = "Rdairy area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RdairyYield"
            .AliasName = "Rdairy yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rdeer"
            .AliasName = "Rdeer(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RdeerA"
            .AliasName = "Rdeer area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RdeerYield"
            .AliasName = "Rdeer yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rsbi"
            .AliasName = "Rsbi(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RsbiA"
            .AliasName = "Rsbi area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RsbiYield"
            .AliasName = "Rsbi yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rsbh"
            .AliasName = "Rsbhill(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RsbhA"
            .AliasName = "Rsbhill area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RsbhYield"
            .AliasName = "Rsbhill yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rsbhi"
            .AliasName = "Rsbhigh(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RsbhiA"
            .AliasName = "Rsbhigh area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RsbhiYield"
            .AliasName = "Rsbhigh yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RothPast"
            .AliasName = "RotherPast(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RothPastA"
            .AliasName = "RotherPast area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RothPastYield"
            .AliasName = "RotherPast yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rtuss"
            .AliasName = "Rtussock(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RtussA"
            .AliasName = "tussock area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RtussYield"
            .AliasName = "Rtussock yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RothnonPa"
            .AliasName = "RothernonPast(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RothnonPaA"
            .AliasName = "RothernonPast area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RothnonPaYield"
            .AliasName = "RothernonPast yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        m_application.StatusBar.ProgressBar.Position = 10

        Dim pFields As IFields

        pFields = pFlds2
        Dim sCLSID, sCLSEXT As String
        sCLSID = ""
        sCLSEXT = ""


        Dim pWorkspaceF As IWorkspaceFactory
        Dim pWorkspace1 As IWorkspace
        Dim pFeatureWorkspace As IFeatureWorkspace
        ' The same folder path is opened as a file geodatabase, so the catchment layer must live
        ' in one.
        pWorkspaceF = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        pWorkspace1 = pWorkspaceF.OpenFromFile(sPath, 0)
        pFeatureWorkspace = pWorkspace1

        ' An existing table of the same name is deleted before CreateTable, so each run replaces
        ' the previous output with all its rows.
        If CheckGdbTableExists(sPath, sSourceTable) = True Then
            pTab2 = pFeatureWorkspace.OpenTable(sSourceTable)
            If Not pTab2 Is Nothing Then
                pDataSet = pTab2
                pDataSet.Delete()
            End If
        End If
        pTab2 = pFeatureWorkspace.CreateTable(sSourceTable, pFields, Nothing, Nothing, sCLSEXT)

        'Can't add 2 indices on the same field apparently.
        pFlds2 = New Fields
        pField = New Field
        pField.Type = esriFieldType.esriFieldTypeDouble
        pField.Name = "NZREACH"
        pFlds2.AddField(pField)

        pFields = pFlds2

        Dim pTabIndex As Index
        ' Two separate single-field ascending indexes, one on NZREACH and one on HYDSEQ, added
        ' after the table exists.
        pTabIndex = New Index
        Dim pTabIndexEd As IIndexEdit
        pTabIndexEd = pTabIndex
        With pTabIndexEd
            .Fields = pFields
            .Name = "NZREACH"
            .IsAscending = True
        End With
        pTab2.AddIndex(pTabIndex)

        pFlds2 = New Fields
        pField = New Field
        pField.Type = esriFieldType.esriFieldTypeInteger
        pField.Name = "HYDSEQ"
        pFlds2.AddField(pField)

        pFields = pFlds2

        pTabIndex = New Index
        pTabIndexEd = pTabIndex
        With pTabIndexEd
            .Fields = pFields
            .Name = "HYDSEQ"
            .IsAscending = True
        End With
        pTab2.AddIndex(pTabIndex)
        Dim pCursor As ICursor
        Dim pFeatCursor As IFeatureCursor
        ' Insert(True) gives a buffering insert cursor; rows may be held until the Flush after the
        ' loop.
        pCursor = pTab2.Insert(True)

        m_application.StatusBar.ProgressBar.Position = 15

        Dim sInputPath, sPathName As String
        ' The input file is looked for in the process's current directory, not beside the
        ' geodatabase.
        sPathName = System.Environment.CurrentDirectory & "\"

        sInputPath = sPathName & "sparrown.dat"

        ' File number 1 is fixed; the handler closes it as well, so a failure after this point
        ' does not leave it open.
        FileOpen(1, sInputPath, OpenMode.Input)


        Dim m_numRows As Integer
        m_numRows = pTab2.RowCount(Nothing) 'This returns the # of rows that could be drawn.

        InitBars(m_numRows) 'Takes the maximum number of rows that could possibly be selected (either the # selected or # on screen)

        Dim ID As Long
        Dim r As Integer
        Dim dAreas(0 To 47) As Double
        Dim strAreaCalc As String
        r = 0

        Dim pQFilter As IQueryFilter

        Dim pJoinRel As IRelationshipClass

        Dim NZREACHincell As Integer

        Dim pRow As IRow
        Dim pFieldinx As Int16
        Dim pFieldcount As Int16

        Dim pOutRowBuffer As IRowBuffer


        Dim pRel As IRelationshipClass

        Dim pRelFact As IMemoryRelationshipClassFactory
        pRelFact = New MemoryRelationshipClassFactory


        Dim sAnoName As String
        Dim iAnoLayer As Int16
        Dim pFCursor As ICursor

        sAnoName = "HydroEdge"
        iAnoLayer = GetLayerByNumber(pMap, sAnoName)
        ' GetLayerByNumber returns 0 both for a miss and for a match inside a group layer, so the
        ' name at that index is checked again. If HydroEdge is not a top-level layer, error 5 is
        ' raised into the handler.
        If UCase(pMap.Layer(iAnoLayer).Name) <> UCase(sAnoName) Then Err.Raise(5, , "HydroEdge layer not found in the map")
        Dim pFeatureL As IFeatureLayer
        pFeatureL = pMap.Layer(iAnoLayer)
        Dim pFeatClass As IFeatureClass
        pFeatClass = pFeatureL.FeatureClass

        ' In-memory one-to-one relationship from HydroEdge to the new table on NZREACH, shown on
        ' the layer as a left outer join while rows are inserted.
        pRel = pRelFact.Open("EDGE_join", pFeatClass, "NZREACH", pTab2, "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

        Dim pDTRel As IDisplayRelationshipClass

        pDTRel = pFeatureL

        ' Passing Nothing first removes any joins already on the layer, so only this join is
        ' present.
        pDTRel.DisplayRelationshipClass(Nothing, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)
        pDTRel.DisplayRelationshipClass(pRel, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)


        ' Each record is an ID followed by 48 numbers, read one at a time with Input, so values
        ' may be separated by commas or line breaks. A record cut short raises at end of file and
        ' goes to the handler.
        Do Until EOF(1)

            ' A new row buffer is made for each record, so values from one record never carry into
            ' the next.
            pOutRowBuffer = pTab2.CreateRowBuffer

            Input(1, ID)              'Read ID

            For r = 0 To 47
                Input(1, dAreas(r))    'Place areas in array
            Next r

            With pOutRowBuffer

                Dim iPellets As Int32
                Dim iNewID As Int16
                Dim Index As Integer

                Index = 0
                ' Fills field triples from value pairs: at field i the load dAreas(n), at i + 1
                ' the area dAreas(n + 1), and at i + 2 load divided by area, or 0 when the area is
                ' not positive. Example: pair 12.5 and 50 gives 12.5, 50 and 0.25. With 75 fields,
                ' i runs 3, 6, ..., 72 and uses all 48 values.
                For iNewID = 3 To pOutRowBuffer.Fields.FieldCount - 3 Step 3
                    .Value(iNewID) = dAreas(Index)
                    .Value(iNewID + 1) = dAreas(Index + 1)
                    If dAreas(Index + 1) > 0 Then
                        .Value(iNewID + 2) = dAreas(Index) / dAreas(Index + 1)
                    Else : .Value(iNewID + 2) = 0
                    End If
                    Index = Index + 2
                Next

                Dim ipNz As Integer
                Dim QfNZ As IQueryFilter
                QfNZ = New QueryFilter
                ' Finds the HydroEdge feature whose HYDSEQ equals the record ID and takes its
                ' NZREACH; only the first match is used. With no match pFea is Nothing, the next
                ' line raises, and the run stops in the handler.
                QfNZ.WhereClause = "HYDSEQ = " & Str(ID)
                Dim pNzCurs As ICursor
                pNzCurs = pFeatClass.Search(QfNZ, False)
                Dim pFea As IRow
                pFea = pNzCurs.NextRow
                ipNz = pFea.Value(pNzCurs.FindField("NZREACH"))

                .Value(pTab2.Fields.FindField("NZREACH")) = ipNz
                .Value(pTab2.Fields.FindField("HYDSEQ")) = ID
            End With
            pCursor.InsertRow(pOutRowBuffer)


        Loop
        ' The data file is closed once every record has been read; the rows are then flushed to
        ' the table.
        FileClose(1)

        pCursor.Flush()
        ' The join is removed again after the flush, leaving HydroEdge without joins, since any
        ' earlier ones were removed at the start.
        pDTRel.DisplayRelationshipClass(Nothing, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)
        ' Adds the new table to the map and switches the table of contents to the 'Source' view.
        Add_StdTable(pTab2)

        m_application.StatusBar.ProgressBar.Hide()

        System.GC.Collect()
        pJoinRel = Nothing
        pOutRowBuffer = Nothing
        pQFilter = Nothing
        pFCursor = Nothing
        pFeatCursor = Nothing
        pCursor = Nothing
        pFeatCursor = Nothing
        pDTRel = Nothing
        pFeatureL = Nothing
        pFeatClass = Nothing
        g_abort = False

        Exit Sub
' Reports the error, hides the progress bar, sets g_abort True, closes the data file and removes
' the join if it had been made.
ErrHandler1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Creating Source Table N")
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True
        FileClose(1)
        If Not pDTRel Is Nothing Then pDTRel.DisplayRelationshipClass(Nothing, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)


    End Sub
    ''' <summary>
    ''' The same procedure as Create_sourcetableN for the table g_sceneName plus _Psource, read from
    ''' sparrowP.dat. It has 12 load, area and yield triples, so each record is an ID followed by 24
    ''' numbers.
    ''' </summary>
    Public Sub Create_sourcetableP()
        'Create table with NZREACH as the primary key
        Dim strMsg, resultMsg As String

        Dim numID As Long

        Dim i As Integer
        m_application = My.ArcMap.Application
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        Dim pMap As IMap
        pMap = pMxDoc.FocusMap
        Dim m_pMap As IMap
        m_pMap = pMap
        Dim pActiveView As IActiveView
        pActiveView = pMap
        Dim m_pActiveView As IActiveView
        m_pActiveView = pActiveView
        InitializeTOC()

        INIT_GLOBALS()
        Dim pMouseCursor As IMouseCursor
        pMouseCursor = New MouseCursor
        pMouseCursor.SetCursor(2)

        On Error GoTo ErrHandler1
        Dim sSourceTable, sNewLayerName As String
        ' The _Psource suffix is one of those LoopTables skips.
        sSourceTable = g_sceneName & "_Psource"

        g_abort = False
        sNewLayerName = "catchment"

        Dim pLayer As ILayer
        pLayer = Nothing

        Dim k As Integer
        For k = 0 To pMap.LayerCount - 1
            If pMap.Layer(k).Name = sNewLayerName Then
                pLayer = pMap.Layer(k)
                Exit For
            End If
        Next


        Dim pDataSet As IDataset
        pDataSet = pLayer
        Dim pWorkspace As IWorkspace
        pWorkspace = pDataSet.Workspace
        Dim sPath As String
        sPath = pWorkspace.PathName

        With m_application.StatusBar.ProgressBar
            .Message = "Creating Source Table...P"
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 10
            .Position = 0
            .Show()
        End With

        Dim pTab2 As ITable
        pTab2 = Nothing

        Dim sTableName As String
        sTableName = sPath & "\" & sSourceTable

        ' The same fixed layout: OID, NZREACH and HYDSEQ at 0 to 2, then six groups and their R
        ' counterparts as triples, 39 fields in all.
        Dim pField As IFieldEdit
        pField = New Field
        pField.Type = esriFieldType.esriFieldTypeOID
        pField.Name = "OID"
        Dim pFlds2 As IFieldsEdit
        pFlds2 = New Fields
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "NZREACH"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeInteger
            .Name = "HYDSEQ"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Trees"
            .AliasName = "forest&scrub(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "TreesA"
            .AliasName = "forest&scrub area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "TreesYield"
            .AliasName = "forest&scrub yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "othNonPa"
            .AliasName = "othernonPast(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "othNonPaA"
            .AliasName = "othernonPast area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "othNonPaYield"
            .AliasName = "othernonPast yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "dairy"
            .AliasName = "dairy(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "dairyA"
            .AliasName = "dairy area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "dairyYield"
            .AliasName = "dairy yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbi"
            .AliasName = "sbi(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbiA"
            .AliasName = "sbi area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbiYield"
            .AliasName = "sbi yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbh"
            .AliasName = "sbhill(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbhA"
            .AliasName = "sbhill area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "sbhYield"
            .AliasName = "sbhill yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "deer"
            .AliasName = "deer(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "deerA"
            .AliasName = "deer area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "deerYield"
            .AliasName = "deer yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)
        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RTrees"
            .AliasName = "Rforest&scrub(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RTreesA"
            .AliasName = "Rforest&scrub area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RTreesYield"
            .AliasName = "Rforest&scrub yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RothNonPa"
            .AliasName = "RothernonPast(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RothNonPaA"
            .AliasName = "RothernonPast area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RothNonPaYield"
            .AliasName = "RothernonPast yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)



        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rdairy"
            .AliasName = "Rdairy(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RdairyA"
            .AliasName = "Rdairy area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RdairyYield"
            .AliasName = "Rdairy yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rsbi"
            .AliasName = "Rsbi(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RsbiA"
            .AliasName = "Rsbi area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RsbiYield"
            .AliasName = "Rsbi yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rsbh"
            .AliasName = "Rsbhill(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RsbhA"
            .AliasName = "Rsbhill area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RsbhYield"
            .AliasName = "sbhill yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Rdeer"
            .AliasName = "Rdeer(kg/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RdeerA"
            .AliasName = "deer area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RdeerYield"
            .AliasName = "Rdeer yield(kg/ha/y)"
        End With
        pFlds2.AddField(pField)

        m_application.StatusBar.ProgressBar.Position = 10

        Dim pFields As IFields

        pFields = pFlds2
        Dim sCLSID, sCLSEXT As String
        sCLSID = ""
        sCLSEXT = ""


        Dim pWorkspaceF As IWorkspaceFactory
        Dim pWorkspace1 As IWorkspace
        Dim pFeatureWorkspace As IFeatureWorkspace
        pWorkspaceF = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        pWorkspace1 = pWorkspaceF.OpenFromFile(sPath, 0)
        pFeatureWorkspace = pWorkspace1

        ' Any previous _Psource table is deleted before the new one is created.
        If CheckGdbTableExists(sPath, sSourceTable) = True Then
            pTab2 = pFeatureWorkspace.OpenTable(sSourceTable)
            If Not pTab2 Is Nothing Then
                pDataSet = pTab2
                pDataSet.Delete()
            End If
        End If
        pTab2 = pFeatureWorkspace.CreateTable(sSourceTable, pFields, Nothing, Nothing, sCLSEXT)

        'Can't add 2 indices on the same field apparently.
        pFlds2 = New Fields
        pField = New Field
        pField.Type = esriFieldType.esriFieldTypeDouble
        pField.Name = "NZREACH"
        pFlds2.AddField(pField)

        pFields = pFlds2

        Dim pTabIndex As Index
        pTabIndex = New Index
        Dim pTabIndexEd As IIndexEdit
        pTabIndexEd = pTabIndex
        With pTabIndexEd
            .Fields = pFields
            .Name = "NZREACH"
            .IsAscending = True
        End With
        pTab2.AddIndex(pTabIndex)

        pFlds2 = New Fields
        pField = New Field
        pField.Type = esriFieldType.esriFieldTypeInteger
        pField.Name = "HYDSEQ"
        pFlds2.AddField(pField)

        pFields = pFlds2

        pTabIndex = New Index
        pTabIndexEd = pTabIndex
        With pTabIndexEd
            .Fields = pFields
            .Name = "HYDSEQ"
            .IsAscending = True
        End With
        pTab2.AddIndex(pTabIndex)
        Dim pCursor As ICursor
        Dim pFeatCursor As IFeatureCursor
        pCursor = pTab2.Insert(True)

        m_application.StatusBar.ProgressBar.Position = 15

        Dim sInputPath, sPathName As String
        sPathName = System.Environment.CurrentDirectory & "\"

        sInputPath = sPathName & "sparrowP.dat"

        FileOpen(1, sInputPath, OpenMode.Input)


        Dim m_numRows As Integer
        m_numRows = pTab2.RowCount(Nothing) 'This returns the # of rows that could be drawn.

        InitBars(m_numRows) 'Takes the maximum number of rows that could possibly be selected (either the # selected or # on screen)

        Dim ID As Long
        Dim r As Integer
        Dim dAreas(0 To 47) As Double
        Dim strAreaCalc As String
        r = 0

        Dim pQFilter As IQueryFilter

        Dim pJoinRel As IRelationshipClass

        Dim NZREACHincell As Integer

        Dim pRow As IRow
        Dim pFieldinx As Int16
        Dim pFieldcount As Int16

        Dim pOutRowBuffer As IRowBuffer


        Dim pRel As IRelationshipClass

        Dim pRelFact As IMemoryRelationshipClassFactory
        pRelFact = New MemoryRelationshipClassFactory

        Dim sAnoName As String
        Dim iAnoLayer As Int16
        Dim pFCursor As ICursor

        sAnoName = "HydroEdge"
        iAnoLayer = GetLayerByNumber(pMap, sAnoName)
        ' The same top-level check on the HydroEdge layer as in Create_sourcetableN; a layer found
        ' only inside a group fails it.
        If UCase(pMap.Layer(iAnoLayer).Name) <> UCase(sAnoName) Then Err.Raise(5, , "HydroEdge layer not found in the map")
        Dim pFeatureL As IFeatureLayer
        pFeatureL = pMap.Layer(iAnoLayer)
        Dim pFeatClass As IFeatureClass
        pFeatClass = pFeatureL.FeatureClass

        pRel = pRelFact.Open("EDGE_join", pFeatClass, "NZREACH", pTab2, "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

        Dim pDTRel As IDisplayRelationshipClass

        pDTRel = pFeatureL

        pDTRel.DisplayRelationshipClass(Nothing, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)
        pDTRel.DisplayRelationshipClass(pRel, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)


        Do Until EOF(1)

            pOutRowBuffer = pTab2.CreateRowBuffer

            Input(1, ID)              'Read ID

            ' Reads 24 values into the 48-slot array. With 39 fields the triple loop runs for i =
            ' 3 to 36 and uses dAreas(0) to dAreas(23).
            For r = 0 To 23
                Input(1, dAreas(r))    'Place areas in array
            Next r

            With pOutRowBuffer

                Dim iPellets As Int32
                Dim iNewID As Int16
                Dim Index As Integer

                Index = 0
                ' Example: a pair 4 and 0 gives load 4, area 0 and yield 0, because the division
                ' is done only for a positive area.
                For iNewID = 3 To pOutRowBuffer.Fields.FieldCount - 3 Step 3
                    .Value(iNewID) = dAreas(Index)
                    .Value(iNewID + 1) = dAreas(Index + 1)
                    If dAreas(Index + 1) > 0 Then
                        .Value(iNewID + 2) = dAreas(Index) / dAreas(Index + 1)
                    Else : .Value(iNewID + 2) = 0
                    End If
                    Index = Index + 2
                Next

                Dim ipNz As Integer
                Dim QfNZ As IQueryFilter
                QfNZ = New QueryFilter
                ' As in the N routine, a record with no HydroEdge match for its HYDSEQ stops the
                ' run in the handler.
                QfNZ.WhereClause = "HYDSEQ = " & Str(ID)
                Dim pNzCurs As ICursor
                pNzCurs = pFeatClass.Search(QfNZ, False)
                Dim pFea As IRow
                pFea = pNzCurs.NextRow
                ipNz = pFea.Value(pNzCurs.FindField("NZREACH"))

                .Value(pTab2.Fields.FindField("NZREACH")) = ipNz
                .Value(pTab2.Fields.FindField("HYDSEQ")) = ID
            End With
            pCursor.InsertRow(pOutRowBuffer)


        Loop
        FileClose(1)

        pCursor.Flush()
        pDTRel.DisplayRelationshipClass(Nothing, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)
        Add_StdTable(pTab2)

        m_application.StatusBar.ProgressBar.Hide()

        System.GC.Collect()
        pJoinRel = Nothing
        pOutRowBuffer = Nothing
        pQFilter = Nothing
        pFCursor = Nothing
        pFeatCursor = Nothing
        pCursor = Nothing
        pFeatCursor = Nothing
        pDTRel = Nothing
        pFeatureL = Nothing
        pFeatClass = Nothing
        g_abort = False

        Exit Sub
' The cleanup here matches Create_sourcetableN: progress bar hidden, g_abort True, file closed,
' join removed.
ErrHandler1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Creating Source TableP")
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True
        FileClose(1)
        If Not pDTRel Is Nothing Then pDTRel.DisplayRelationshipClass(Nothing, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)

    End Sub
    ''' <summary>
    ''' The same procedure for the table g_sceneName plus _Sedsource, read from sparrowS.dat. It has
    ''' 8 load, area and yield triples whose aliases use tonnes, so each record is an ID followed by
    ''' 16 numbers.
    ''' </summary>
    Public Sub Create_sourcetableSed()
        'Create table with NZREACH as the primary key
        Dim strMsg, resultMsg As String

        Dim numID As Long

        Dim i As Integer
        m_application = My.ArcMap.Application
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        Dim pMap As IMap
        pMap = pMxDoc.FocusMap
        Dim m_pMap As IMap
        m_pMap = pMap
        Dim pActiveView As IActiveView
        pActiveView = pMap
        Dim m_pActiveView As IActiveView
        m_pActiveView = pActiveView
        InitializeTOC()

        INIT_GLOBALS()
        Dim pMouseCursor As IMouseCursor
        pMouseCursor = New MouseCursor
        pMouseCursor.SetCursor(2)

        On Error GoTo ErrHandler1
        Dim sSourceTable, sNewLayerName As String
        sSourceTable = g_sceneName & "_Sedsource"

        g_abort = False
        sNewLayerName = "catchment"

        Dim pLayer As ILayer
        pLayer = Nothing

        Dim k As Integer
        For k = 0 To pMap.LayerCount - 1
            If pMap.Layer(k).Name = sNewLayerName Then
                pLayer = pMap.Layer(k)
                Exit For
            End If
        Next


        Dim pDataSet As IDataset
        pDataSet = pLayer
        Dim pWorkspace As IWorkspace
        pWorkspace = pDataSet.Workspace
        Dim sPath As String
        sPath = pWorkspace.PathName

        With m_application.StatusBar.ProgressBar
            .Message = "Creating Source Table...Sed"
            .MaxRange = 100
            .MinRange = 0
            .StepValue = 10
            .Position = 0
            .Show()
        End With

        Dim pTab2 As ITable
        pTab2 = Nothing

        Dim sTableName As String
        sTableName = sPath & "\" & sSourceTable

        ' OID, NZREACH and HYDSEQ come first, then four groups and their R counterparts as
        ' triples, 27 fields in all.
        Dim pField As IFieldEdit
        pField = New Field
        pField.Type = esriFieldType.esriFieldTypeOID
        pField.Name = "OID"
        Dim pFlds2 As IFieldsEdit
        pFlds2 = New Fields
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "NZREACH"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeInteger
            .Name = "HYDSEQ"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Trees"
            .AliasName = "forest&scrub(t/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "TreesA"
            .AliasName = "forest&scrub area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "TreesYield"
            .AliasName = "forest&scrub yield(t/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Past"
            .AliasName = "Pasture(t/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "PastA"
            .AliasName = "Pasture area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "PastYield"
            .AliasName = "Pasture yield(t/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Tuss"
            .AliasName = "Tussock(t/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "TussA"
            .AliasName = "Tussock area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "TussYield"
            .AliasName = "Tussock yield(t/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "Other"
            .AliasName = "Other(t/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "OtherA"
            .AliasName = "Other area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "OtherYield"
            .AliasName = "Other yield(t/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RTrees"
            .AliasName = "Rforest&scrub(t/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RTreesA"
            .AliasName = "Rforest&scrub area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RTreesYield"
            .AliasName = "Rforest&scrub yield(t/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RPast"
            .AliasName = "RPasture(t/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RPastA"
            .AliasName = "RPasture area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RPastYield"
            .AliasName = "RPasture yield(t/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RTuss"
            .AliasName = "RTussock(t/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RTussA"
            .AliasName = "RTussock area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "RTussYield"
            .AliasName = "RTussock yield(t/ha/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "ROther"
            .AliasName = "ROther(t/y)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "ROtherA"
            .AliasName = "ROther area(ha)"
        End With
        pFlds2.AddField(pField)

        pField = New Field
        With pField
            .Type = esriFieldType.esriFieldTypeDouble
            .Name = "ROtherYield"
            .AliasName = "ROther yield(t/ha/y)"
        End With
        pFlds2.AddField(pField)

        m_application.StatusBar.ProgressBar.Position = 10

        Dim pFields As IFields

        pFields = pFlds2
        Dim sCLSID, sCLSEXT As String
        sCLSID = ""
        sCLSEXT = ""


        Dim pWorkspaceF As IWorkspaceFactory
        Dim pWorkspace1 As IWorkspace
        Dim pFeatureWorkspace As IFeatureWorkspace
        pWorkspaceF = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        pWorkspace1 = pWorkspaceF.OpenFromFile(sPath, 0)
        pFeatureWorkspace = pWorkspace1

        ' An existing _Sedsource table is deleted first, so each run starts from an empty table.
        If CheckGdbTableExists(sPath, sSourceTable) = True Then
            pTab2 = pFeatureWorkspace.OpenTable(sSourceTable)
            If Not pTab2 Is Nothing Then
                pDataSet = pTab2
                pDataSet.Delete()
            End If
        End If
        pTab2 = pFeatureWorkspace.CreateTable(sSourceTable, pFields, Nothing, Nothing, sCLSEXT)

        'Can't add 2 indices on the same field apparently.
        pFlds2 = New Fields
        pField = New Field
        pField.Type = esriFieldType.esriFieldTypeDouble
        pField.Name = "NZREACH"
        pFlds2.AddField(pField)

        pFields = pFlds2

        Dim pTabIndex As Index
        pTabIndex = New Index
        Dim pTabIndexEd As IIndexEdit
        pTabIndexEd = pTabIndex
        With pTabIndexEd
            .Fields = pFields
            .Name = "NZREACH"
            .IsAscending = True
        End With
        pTab2.AddIndex(pTabIndex)

        pFlds2 = New Fields
        pField = New Field
        pField.Type = esriFieldType.esriFieldTypeInteger
        pField.Name = "HYDSEQ"
        pFlds2.AddField(pField)

        pFields = pFlds2

        pTabIndex = New Index
        pTabIndexEd = pTabIndex
        With pTabIndexEd
            .Fields = pFields
            .Name = "HYDSEQ"
            .IsAscending = True
        End With
        pTab2.AddIndex(pTabIndex)
        Dim pCursor As ICursor
        Dim pFeatCursor As IFeatureCursor
        pCursor = pTab2.Insert(True)

        m_application.StatusBar.ProgressBar.Position = 15

        Dim sInputPath, sPathName As String
        sPathName = System.Environment.CurrentDirectory & "\"

        sInputPath = sPathName & "sparrowS.dat"

        FileOpen(1, sInputPath, OpenMode.Input)


        Dim m_numRows As Integer
        m_numRows = pTab2.RowCount(Nothing) 'This returns the # of rows that could be drawn.

        InitBars(m_numRows) 'Takes the maximum number of rows that could possibly be selected (either the # selected or # on screen)

        Dim ID As Long
        Dim r As Integer
        Dim dAreas(0 To 47) As Double
        Dim strAreaCalc As String
        r = 0



        Dim pQFilter As IQueryFilter

        Dim pJoinRel As IRelationshipClass

        Dim NZREACHincell As Integer

        Dim pRow As IRow
        Dim pFieldinx As Int16
        Dim pFieldcount As Int16

        Dim pOutRowBuffer As IRowBuffer


        Dim pRel As IRelationshipClass

        Dim pRelFact As IMemoryRelationshipClassFactory
        pRelFact = New MemoryRelationshipClassFactory

        Dim sAnoName As String
        Dim iAnoLayer As Int16
        Dim pFCursor As ICursor

        sAnoName = "HydroEdge"
        iAnoLayer = GetLayerByNumber(pMap, sAnoName)
        If UCase(pMap.Layer(iAnoLayer).Name) <> UCase(sAnoName) Then Err.Raise(5, , "HydroEdge layer not found in the map")
        Dim pFeatureL As IFeatureLayer
        pFeatureL = pMap.Layer(iAnoLayer)
        Dim pFeatClass As IFeatureClass
        pFeatClass = pFeatureL.FeatureClass

        pRel = pRelFact.Open("EDGE_join", pFeatClass, "NZREACH", pTab2, "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

        Dim pDTRel As IDisplayRelationshipClass

        pDTRel = pFeatureL

        pDTRel.DisplayRelationshipClass(Nothing, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)
        pDTRel.DisplayRelationshipClass(pRel, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)


        Do Until EOF(1)

            pOutRowBuffer = pTab2.CreateRowBuffer

            Input(1, ID)              'Read ID

            ' Reads 16 values. With 27 fields the triple loop runs for i = 3 to 24 and uses
            ' dAreas(0) to dAreas(15). Example: 6 and 3 give a load of 6, an area of 3 and a yield
            ' of 2.
            For r = 0 To 15
                Input(1, dAreas(r))    'Place areas in array
            Next r

            With pOutRowBuffer

                Dim iPellets As Int32
                Dim iNewID As Int16
                Dim Index As Integer

                Index = 0
                For iNewID = 3 To pOutRowBuffer.Fields.FieldCount - 3 Step 3
                    .Value(iNewID) = dAreas(Index)
                    .Value(iNewID + 1) = dAreas(Index + 1)
                    If dAreas(Index + 1) > 0 Then
                        .Value(iNewID + 2) = dAreas(Index) / dAreas(Index + 1)
                    Else : .Value(iNewID + 2) = 0
                    End If
                    Index = Index + 2
                Next

                Dim ipNz As Integer
                Dim QfNZ As IQueryFilter
                QfNZ = New QueryFilter
                ' The record ID is matched against HydroEdge's HYDSEQ, and the first feature found
                ' supplies NZREACH.
                QfNZ.WhereClause = "HYDSEQ = " & Str(ID)
                Dim pNzCurs As ICursor
                pNzCurs = pFeatClass.Search(QfNZ, False)
                Dim pFea As IRow
                pFea = pNzCurs.NextRow
                ipNz = pFea.Value(pNzCurs.FindField("NZREACH"))

                .Value(pTab2.Fields.FindField("NZREACH")) = ipNz
                .Value(pTab2.Fields.FindField("HYDSEQ")) = ID
            End With
            pCursor.InsertRow(pOutRowBuffer)


        Loop
        FileClose(1)

        pCursor.Flush()
        pDTRel.DisplayRelationshipClass(Nothing, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)
        Add_StdTable(pTab2)

        m_application.StatusBar.ProgressBar.Hide()

        System.GC.Collect()
        pJoinRel = Nothing
        pOutRowBuffer = Nothing
        pQFilter = Nothing
        pFCursor = Nothing
        pFeatCursor = Nothing
        pCursor = Nothing
        pFeatCursor = Nothing
        pDTRel = Nothing
        pFeatureL = Nothing
        pFeatClass = Nothing
        g_abort = False

        Exit Sub
ErrHandler1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error Creating Source Table Sed")
        m_application.StatusBar.ProgressBar.Hide()
        g_abort = True
        FileClose(1)
        If Not pDTRel Is Nothing Then pDTRel.DisplayRelationshipClass(Nothing, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)


    End Sub
    ''' <summary>
    ''' Joins targetTable to joinTable in memory, one to one on fromField equal to toField, and
    ''' returns the result as a single table.
    ''' </summary>
    Public Function CreateRelQueryTable(ByVal targetTable As ITable, ByVal joinTable As ITable, ByVal fromField As String, ByVal toField As String) As ITable
        'Create a queryTable from two tables
        Dim pMemoryRelFact As IMemoryRelationshipClassFactory
        pMemoryRelFact = New MemoryRelationshipClassFactory
        Dim pmemRelClass As IRelationshipClass
        pmemRelClass = pMemoryRelFact.Open("MemRelClass", targetTable, fromField, joinTable, toField, "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

        Dim pRelQueryTableFact As IRelQueryTableFactory
        pRelQueryTableFact = New RelQueryTableFactory
        Dim pQueryTable As ITable
        ' joinForward True makes targetTable the source side; no query filter or selection set
        ' limits the rows, and an empty column list keeps all fields.
        pQueryTable = pRelQueryTableFact.Open(pmemRelClass, True, Nothing, Nothing, "", False, False)
        CreateRelQueryTable = pQueryTable

    End Function
    ''' <summary>
    ''' Opens sWorkspace as a file geodatabase and tries to open sTable. Any failure, from a bad
    ''' path to a missing table, leaves pTable Nothing and gives False.
    ''' </summary>
    Public Function CheckGdbTableExists(ByRef sWorkspace As String, ByRef sTable As String) As Boolean
        'Minimal function: If nothing returned on openTable, check context to see if it's OK to return False.
        On Error Resume Next
        Dim pWorkspaceA As IWorkspaceFactory
        Dim pWorkspace1 As IWorkspace
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pTable As ITable
        pWorkspaceA = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory
        pWorkspace1 = pWorkspaceA.OpenFromFile(sWorkspace, 0)
        pFeatureWorkspace = pWorkspace1

        ' Under On Error Resume Next a failed open leaves pTable Nothing, and that is all the test
        ' below checks.
        pTable = pFeatureWorkspace.OpenTable(sTable)
        If pTable Is Nothing Then
            CheckGdbTableExists = False
        Else : CheckGdbTableExists = True
        End If

    End Function

End Module
