' Shows one result field of a scenario table on an ArcMap map by joining that table to the
' catchment and streams layers. The join is made in memory on NZREACH, and a class-breaks renderer
' loaded from a .lyr file is applied. PlotMap reads shared globals for the scenario name
' (g_sceneName), the quantity (g_NPtyp) and line or polygon display (g_DispTyp), and sets g_CurMap
' to a title. For each quantity it calls plot_layer, which hides one layer and restyles the other.
' The owning form's radio buttons are kept in step when a quantity forces a display type.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile

''' <summary>
''' Builds one map view per PlotMap call; it keeps no state between calls apart from the form
''' reference.
''' </summary>
Public Class Plot
    Private m_application As IApplication

    ''' <summary>
    ''' Its RadioButton1 and RadioButton2 are set by PlotMap for quantities tied to one display
    ''' type.
    ''' </summary>
    Private m_frm As CluesMenu

    ''' <summary>
    ''' The form is stored in a CluesMenu field, so it must be a CluesMenu.
    ''' </summary>
    Public Sub New(ByRef p_form As Form)
        m_frm = p_form
    End Sub

    Public Sub PlotMap()

        Dim pMxDoc As IMxDocument
        Dim pMap As IMap
        Dim pGxLayer As IGxLayer
        Dim pGxFile As IGxFile
        Dim layer1 As String
        Dim layer2 As String
        Dim layer3 As String
        Dim lf As String
        Dim LayerNumber As Integer
        Dim pLayerGroup As ILayerGroup
        Dim pLayer As ILayer
        Dim pGeoLayer As IGeoFeatureLayer
        Dim lGeoLayer As IGeoFeatureLayer
        Dim pClassRend As IClassBreaksRenderer
        Dim pLayerDef As String
        Dim pUID As New UID
        ' The scenario name is also the name of the table opened from the catchment workspace and
        ' the prefix of the joined field names.
        Dim Name As String = g_sceneName
        Dim i As Integer
        Dim pFeatLayer As IFeatureLayer

        Dim ds As IDataset
        Dim pWS2 As IWorkspace2

        Dim Divisor As Double
        Dim pRelQueryTable As IRelQueryTable
        Dim pRelClass As IRelationshipClass
        Dim pDataset As IDataset

        Dim pFWS As IFeatureWorkspace
        Dim strJoin As String
        Dim pWS As IWorkspace

        Dim pTable As ITable

        Dim layerName As String
        Dim ws As IWorkspace
        Dim strArr() As String
        Dim pRelFact As IMemoryRelationshipClassFactory
        Dim pDisplayRelClass As IDisplayRelationshipClass

        Dim pDestObjectClass As IObjectClass


        ' Any runtime error here or in plot_layer, which has no handler of its own, jumps to L0
        ' and ends with a message box.
        On Error GoTo L0


        m_application = My.ArcMap.Application

        pMxDoc = m_application.Document
        pMap = pMxDoc.FocusMap


        pGxFile = New GxLayerClass
        layerName = "catchment"
        ' If no layer is named catchment, pLayer stays Nothing, and the workspace lookup below
        ' raises an error that is handled at L0.
        For i = 0 To (pMap.LayerCount - 1)
            If (pMap.Layer(i).Name = layerName) Then
                pLayer = pMap.Layer(i)
                Exit For
            End If
        Next

        ds = pLayer
        pWS2 = ds.Workspace
        ds = pLayer

        If (pWS2 Is Nothing) Then
            MsgBox("cannot find workspace")
            Return
        Else
            pFWS = pWS2
        End If
        ' The scenario table must live in the same workspace as the catchment layer's data.
        pTable = pFWS.OpenTable(Name)

        If (pTable Is Nothing) Then
            MsgBox("Scenario does not exist..create one")
            Return
        End If

        pRelFact = New MemoryRelationshipClassFactory
        pGxFile = New GxLayerClass

        LayerNumber = GetLayerByNumber(pMap, layerName)
        pFeatLayer = pMap.Layer(LayerNumber)
        pDestObjectClass = pFeatLayer.FeatureClass

        ' Joins each catchment feature to the scenario row with the same NZREACH value, one to
        ' one.
        pRelClass = pRelFact.Open("cat_join", pDestObjectClass, "NZREACH", pTable, "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)
        pDisplayRelClass = pFeatLayer

        ' Removing any existing join first makes repeated calls replace the join rather than stack
        ' joins.
        pDisplayRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        ' A left outer join keeps features that have no matching scenario row, with empty joined
        ' fields.
        pDisplayRelClass.DisplayRelationshipClass(pRelClass, esriJoinType.esriLeftOuterJoin)

        ' Same join for the streams layer, so either layer can be rendered by scenario fields.
        layerName = "streams"
        LayerNumber = GetLayerByNumber(pMap, layerName)
        pFeatLayer = pMap.Layer(LayerNumber)
        pDestObjectClass = pFeatLayer.FeatureClass

        pRelClass = pRelFact.Open("stream_join", pDestObjectClass, "NZREACH", pTable, "NZREACH", "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)
        pDisplayRelClass = pFeatLayer
        pDisplayRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        pDisplayRelClass.DisplayRelationshipClass(pRelClass, esriJoinType.esriLeftOuterJoin)



        ' For each quantity, "line" display hides catchment and renders streams from a
        ' streams*.lyr file; any other value does the reverse with a catchment*.lyr file. The
        ' field argument names the scenario column to classify.
        If g_NPtyp = "nload" Then

            If g_DispTyp = "line" Then
                layer1 = "catchment"
                layer2 = "streams"
                layer3 = "streamsN.lyr"
                lf = "NLOAD"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            Else
                layer1 = "streams"
                layer2 = "catchment"
                layer3 = "catchmentN.lyr"
                lf = "NLOAD"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            End If

            g_CurMap = "N load - " & g_sceneName


        ElseIf g_NPtyp = "pload" Then
            If g_DispTyp = "line" Then
                layer1 = "catchment"
                layer2 = "streams"
                layer3 = "streamsP.lyr"
                lf = "PLOAD"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            Else
                layer1 = "streams"
                layer2 = "catchment"
                layer3 = "catchmentP.lyr"
                lf = "PLOAD"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            End If
            g_CurMap = "P load - " & g_sceneName

        ElseIf g_NPtyp = "nconc" Then
            If g_DispTyp = "line" Then
                layer1 = "catchment"
                layer2 = "streams"
                layer3 = "streamsCN.lyr"
                lf = "NCONC"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            Else
                layer1 = "streams"
                layer2 = "catchment"
                layer3 = "catchmentCN.lyr"
                lf = "NCONC"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            End If
            g_CurMap = "N concentration - " & g_sceneName

        ElseIf g_NPtyp = "pconc" Then
            If g_DispTyp = "line" Then
                layer1 = "catchment"
                layer2 = "streams"
                layer3 = "streamsCP.lyr"
                lf = "PCONC"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            Else
                layer1 = "streams"
                layer2 = "catchment"
                layer3 = "catchmentCP.lyr"
                lf = "PCONC"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            End If
            g_CurMap = "P concentration - " & g_sceneName

        ElseIf g_NPtyp = "sedload" Then
            If g_DispTyp = "line" Then
                layer1 = "catchment"
                layer2 = "streams"
                layer3 = "streamSed.lyr"
                lf = "SED"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            Else
                layer1 = "streams"
                layer2 = "catchment"
                layer3 = "catSed.lyr"
                lf = "SED"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            End If
            g_CurMap = "Sediment load - " & g_sceneName

        ElseIf g_NPtyp = "ecoli" Then
            If g_DispTyp = "line" Then
                layer1 = "catchment"
                layer2 = "streams"
                layer3 = "streamsE.lyr"
                lf = "ECOLI"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            Else
                layer1 = "streams"
                layer2 = "catchment"
                layer3 = "catchmentE.lyr"
                lf = "ECOLI"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            End If
            g_CurMap = "E.coli load - " & g_sceneName

        ElseIf g_NPtyp = "ecoliyld" Then
            If g_DispTyp = "line" Then
                layer1 = "catchment"
                layer2 = "streams"
                layer3 = "streamsEy.lyr"
                lf = "ECOLIYLD"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            Else
                layer1 = "streams"
                layer2 = "catchment"
                layer3 = "catchmentEy.lyr"
                lf = "ECOLIYLD"
                plot_layer(pMap, layer1, layer2, layer3, lf)
            End If
            g_CurMap = "generated E.coli yield - " & g_sceneName

        ElseIf g_NPtyp = "nyield" Then
            ' Cumulative yields are shown only on streams, so the display type and radio button
            ' are forced to line.
            g_DispTyp = "line"
            m_frm.RadioButton1.Checked = True
            layer1 = "catchment"
            layer2 = "streams"
            layer3 = "streamsNy.lyr"
            lf = "NYIELD"
            plot_layer(pMap, layer1, layer2, layer3, lf)
            g_CurMap = "cumulative N yield - " & g_sceneName

        ElseIf g_NPtyp = "pyield" Then
            g_DispTyp = "line"
            m_frm.RadioButton1.Checked = True
            layer1 = "catchment"
            layer2 = "streams"
            layer3 = "streamsPy.lyr"
            lf = "PYIELD"
            plot_layer(pMap, layer1, layer2, layer3, lf)
            g_CurMap = "cumulative P yield - " & g_sceneName

        ElseIf g_NPtyp = "genNyield" Then
            ' Generated yields are shown only on catchments, so polygon display is forced.
            g_DispTyp = "poly"
            m_frm.RadioButton2.Checked = True
            layer1 = "streams"
            layer2 = "catchment"
            layer3 = "catchmentgNy.lyr"
            lf = "NCYIELD"
            plot_layer(pMap, layer1, layer2, layer3, lf)
            g_CurMap = "generated N yield - " & g_sceneName

        ElseIf g_NPtyp = "genPyield" Then
            g_DispTyp = "poly"
            m_frm.RadioButton2.Checked = True
            layer1 = "streams"
            layer2 = "catchment"
            layer3 = "catchmentgPy.lyr"
            lf = "PCYIELD"
            plot_layer(pMap, layer1, layer2, layer3, lf)
            g_CurMap = "generated P yield - " & g_sceneName

        ElseIf g_NPtyp = "genSedyield" Then
            g_DispTyp = "poly"
            m_frm.RadioButton2.Checked = True
            layer1 = "streams"
            layer2 = "catchment"
            layer3 = "catchmentSedy.lyr"
            lf = "SEDYIELD"
            plot_layer(pMap, layer1, layer2, layer3, lf)
            g_CurMap = "generated sediment yield - " & g_sceneName

        ElseIf g_NPtyp = "nrisk" Then
            ' For nrisk the joins are set up but no layer is restyled, and the method returns
            ' before the view refresh.
            g_CurMap = "Total Nitrogen leach risk"
            pUID = Nothing
            Return
        End If

        ' Any other g_NPtyp value also reaches this point, with the joins updated and no renderer
        ' changed.
        pMxDoc.ActiveView.Refresh()
        pMxDoc.UpdateContents()
        GC.Collect()
        Exit Sub

L0:
        MsgBox(("Error in PlotMap" & vbCrLf + Err.Description), MsgBoxStyle.OkOnly, "CLUES")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Hides layer1 with its legend groups, then copies the renderer from the .lyr file named by
    ''' layer3 onto layer2 and points it at the joined scenario field. The ByRef arguments are only
    ''' read.
    ''' </summary>
    Private Sub plot_layer(ByRef pMap As IMap, ByRef layer1 As String, ByRef layer2 As String, ByRef layer3 As String, ByRef field1 As String)
        Dim pGxFile As IGxFile
        Dim pGxLayer As IGxLayer
        Dim pGeoLayer As IGeoFeatureLayer
        Dim lGeoLayer As IGeoFeatureLayer
        Dim pClassRend As IClassBreaksRenderer
        Dim sGxFile As String
        Dim pLayer As ILayer
        Dim LayerNumber As Integer
        Dim pLegendGroup As ILegendGroup
        Dim pLegendInfo As ILegendInfo
        Dim numLegendGroup As Short
        Dim cnt As Short
        Dim pUID As New UID

        pGxFile = New GxLayerClass

        'loop and turn all group layers off
        pLayer = GetFeatureLayer(layer1)
        pLegendGroup = New LegendGroupClass
        ' Legend groups are hidden one by one as well as the layer.
        pLegendInfo = pLayer
        numLegendGroup = pLegendInfo.LegendGroupCount
        For cnt = 0 To numLegendGroup - 1
            pLegendGroup = pLegendInfo.LegendGroup(cnt)
            pLegendGroup.Visible = False
        Next
        pLayer.Visible = False

        LayerNumber = GetLayerByNumber(pMap, layer2)
        pGeoLayer = pMap.Layer(LayerNumber)

        ' The .lyr file is looked up in the process's current directory, so it depends on the
        ' working directory at call time.
        sGxFile = CurDir() & "\" & layer3
        pGxFile = New GxLayerClass
        pGxFile.Path = sGxFile
        pGxLayer = pGxFile

        lGeoLayer = pGxLayer.Layer
        ' Only the renderer is taken from the file layer; the map layer keeps its own data source
        ' and joins.
        pGeoLayer.Renderer = lGeoLayer.Renderer
        ' The cast requires the .lyr file to hold a class-breaks renderer; any other renderer type
        ' raises an error.
        pClassRend = pGeoLayer.Renderer
        ' Joined fields are qualified by the table name; e.g. scenario "base" and NLOAD give
        ' "base.NLOAD".
        pClassRend.Field = g_sceneName & "." & field1
        pGeoLayer.Visible = True

    End Sub
End Class
