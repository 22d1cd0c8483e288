' Switches the ArcMap focus map to show one result of a chosen scenario. PlotMap finds the
' catchment and streams layers, opens the scenario table named by ModGlobals.g_sceneName from the
' catchment layer's workspace, and joins it to both layers on NZREACH with in-memory relationship
' classes. It then reads the result type in g_NPtyp and the display type in g_DispTyp to pick
' which layer to show, which .lyr file supplies the symbology and which joined field is
' classified. plot_layer hides the other layer and applies that renderer. The chosen title goes to
' g_CurMap, and some result types also update the menu form's radio buttons.
Imports System.Math
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry


Public Class Plot

    Private m_application As IApplication
    ''' <summary>
    ''' Menu form whose RadioButton1 and RadioButton2 are ticked when a result type forces line or
    ''' polygon display.
    ''' </summary>
    Private m_frm As CluesMenu
    'Implementation
    Public Sub New(ByRef p_form As Form)
        ' The form passed in must be a CluesMenu; any other form makes this cast raise an error.
        m_frm = CType(p_form, CluesMenu)
    End Sub

    Public Sub PlotMap()
        ' Any failure below, including a missing layer or table, jumps to errorhandler and is
        ' reported in one message box.
        On Error GoTo errorhandler
        m_application = My.ArcMap.Application


        Dim pgxFile As IGxFile     'catalog Interface
        Dim pUID As UIDClass

        Dim pDoc As IMxDocument
        Dim pMap As IMap
        Dim pFeatureLayer As IFeatureLayer

        Dim strLayer1, strLayer2, strFile, strField As String
        Dim i As Integer

        Dim sceneName As String
        Dim pLayer As ILayer = Nothing
        Dim srchlayer As String

        '*********join table to layer*********************
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace2
        Dim ptable As ITable
        Dim pMemRelFact As IMemoryRelationshipClassFactory
        Dim pRelClass As IRelationshipClass
        Dim pFeatureClass As IFeatureClass
        Dim pDispRC As IDisplayRelationshipClass

        sceneName = ModGlobals.g_sceneName
        'select the correct layer

        srchlayer = "catchment"

        pDoc = m_application.Document
        pMap = pDoc.FocusMap

        ' If no layer is called catchment, pLayer stays Nothing and the Workspace access below
        ' raises an error that goes to errorhandler.
        For i = 0 To pMap.LayerCount - 1
            If pMap.Layer(i).Name = srchlayer Then
                pLayer = pMap.Layer(i)
                Exit For
            End If
        Next
        ' The scenario table has to live in the same workspace as the catchment layer's data.
        pWorkspace = DirectCast(pLayer, IDataset).Workspace
        pDataset = CType(pLayer, IDataset)
        If pWorkspace Is Nothing Then
            MsgBox("cannot find workspace")
            Return
        End If

        'Open the table
        ptable = ((CType(pWorkspace, IFeatureWorkspace)).OpenTable((sceneName)))
        ' The table name is the scenario name itself; if opening it yields nothing, the user is
        ' told and no layer is changed.
        If ptable Is Nothing Then
            MsgBox("Scenario does not exist..create one")
            Return
        End If

        pMemRelFact = New MemoryRelationshipClassFactory
        pgxFile = New GxLayer
        pUID = New UID

        ' The join key NZREACH must exist both in this feature class and in the scenario table.
        i = GetLayerByNumber(pMap, srchlayer)
        pFeatureLayer = CType(pMap.Layer(i), IFeatureLayer)
        pFeatureClass = pFeatureLayer.FeatureClass

        'join the layer
        pRelClass = pMemRelFact.Open("cat_join", pFeatureClass, "NZREACH", CType(ptable, IObjectClass), "NZREACH", _
            "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

        ' Passing Nothing first removes any join left from a previous plot. Then the new
        ' one-to-one left outer join is applied, so every catchment is kept; where the table has
        ' no matching NZREACH row, its joined fields are null.
        pDispRC = CType(pFeatureLayer, IDisplayRelationshipClass)
        pDispRC.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        pDispRC.DisplayRelationshipClass(pRelClass, esriJoinType.esriLeftOuterJoin)
        '************************************************

        srchlayer = "streams"
        ' The streams layer gets its own join from the same table, so either layer can be
        ' classified by the scenario's fields.
        i = GetLayerByNumber(pMap, srchlayer)
        Dim stream As IFeatureLayer
        stream = CType(pMap.Layer(i), IFeatureLayer)
        pFeatureClass = stream.FeatureClass

        'join the layer
        pRelClass = pMemRelFact.Open("stream_join", pFeatureClass, "NZREACH", CType(ptable, IObjectClass), "NZREACH", _
            "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)

        pDispRC = CType(stream, IDisplayRelationshipClass)
        pDispRC.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
        pDispRC.DisplayRelationshipClass(pRelClass, esriJoinType.esriLeftOuterJoin)
        '**************************************************

        'load the layer files

        If g_NPtyp = "nload" Then
            ' For each result type, line display shows streams and hides catchments; any other
            ' g_DispTyp shows catchments and hides streams. The .lyr file and field differ per
            ' type and per layer. Example: nload with line plots streamsN.lyr on streams,
            ' classified by NLOAD.
            If ModGlobals.g_DispTyp = "line" Then
                strLayer1 = "catchment"
                strLayer2 = "streams"
                strFile = "streamsN.lyr"
                strField = "NLOAD"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            Else
                strLayer1 = "streams"
                strLayer2 = "catchment"
                strFile = "catchmentN.lyr"
                strField = "NLOAD"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            End If

            ' The title joins the result type and the scenario name, e.g. "N load - " followed by
            ' the scenario.
            ModGlobals.g_CurMap = "N load - " & g_sceneName
        ElseIf g_NPtyp = "pload" Then
            If ModGlobals.g_DispTyp = "line" Then
                strLayer1 = "catchment"
                strLayer2 = "streams"
                strFile = "streamsP.lyr"
                strField = "PLOAD"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            Else
                strLayer1 = "streams"
                strLayer2 = "catchment"
                strFile = "catchmentP.lyr"
                strField = "PLOAD"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            End If

            ModGlobals.g_CurMap = "P load - " & g_sceneName

        ElseIf g_NPtyp = "nconc" Then
            If ModGlobals.g_DispTyp = "line" Then
                strLayer1 = "catchment"
                strLayer2 = "streams"
                strFile = "streamsCN.lyr"
                strField = "NCONC"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            Else
                strLayer1 = "streams"
                strLayer2 = "catchment"
                strFile = "catchmentCN.lyr"
                strField = "NCONC"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            End If

            ModGlobals.g_CurMap = "N concentration - " & g_sceneName

        ElseIf g_NPtyp = "pconc" Then
            If ModGlobals.g_DispTyp = "line" Then
                strLayer1 = "catchment"
                strLayer2 = "streams"
                strFile = "streamsCP.lyr"
                strField = "PCONC"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            Else
                strLayer1 = "streams"
                strLayer2 = "catchment"
                strFile = "catchmentCP.lyr"
                strField = "PCONC"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            End If

            ModGlobals.g_CurMap = "P concentration - " & g_sceneName

        ElseIf g_NPtyp = "sedload" Then
            If ModGlobals.g_DispTyp = "line" Then
                strLayer1 = "catchment"
                strLayer2 = "streams"
                strFile = "streamSed.lyr"
                strField = "SED"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            Else
                strLayer1 = "streams"
                strLayer2 = "catchment"
                strFile = "catSed.lyr"
                strField = "SED"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            End If

            ModGlobals.g_CurMap = "Sediment load - " & g_sceneName
        ElseIf g_NPtyp = "ecoli" Then
            If ModGlobals.g_DispTyp = "line" Then
                strLayer1 = "catchment"
                strLayer2 = "streams"
                strFile = "streamsE.lyr"
                strField = "ECOLI"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            Else
                strLayer1 = "streams"
                strLayer2 = "catchment"
                strFile = "catchmentE.lyr"
                strField = "ECOLI"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            End If

            ModGlobals.g_CurMap = "E.coli load - " & g_sceneName
        ElseIf g_NPtyp = "ecoliyld" Then
            If ModGlobals.g_DispTyp = "line" Then
                strLayer1 = "catchment"
                strLayer2 = "streams"
                strFile = "streamsEy.lyr"
                strField = "ECOLIYLD"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            Else
                strLayer1 = "streams"
                strLayer2 = "catchment"
                strFile = "catchmentEy.lyr"
                strField = "ECOLIYLD"
                plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            End If

            ModGlobals.g_CurMap = "generated E.coli yield - " & g_sceneName
        ElseIf g_NPtyp = "nyield" Then
            ' Cumulative yields are drawn only on streams, so line display is forced and the
            ' menu's first radio button is ticked to match.
            ModGlobals.g_DispTyp = "line"
            m_frm.RadioButton1.Checked = True
            strLayer1 = "catchment"
            strLayer2 = "streams"
            strFile = "streamsNy.lyr"
            strField = "NYIELD"
            plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            ModGlobals.g_CurMap = "cumulative N yield - " & g_sceneName
        ElseIf g_NPtyp = "pyield" Then
            ModGlobals.g_DispTyp = "line"
            m_frm.RadioButton1.Checked = True
            strLayer1 = "catchment"
            strLayer2 = "streams"
            strFile = "streamsPy.lyr"
            strField = "PYIELD"
            plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            ModGlobals.g_CurMap = "cumulative P yield - " & g_sceneName
        ElseIf g_NPtyp = "genNyield" Then
            ' Generated yields are drawn only on catchments, so polygon display is forced and the
            ' second radio button is ticked to match.
            ModGlobals.g_DispTyp = "poly"
            m_frm.RadioButton2.Checked = True
            strLayer1 = "streams"
            strLayer2 = "catchment"
            strFile = "catchmentgNy.lyr"
            strField = "NCYIELD"
            plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            ModGlobals.g_CurMap = "generated N yield - " & g_sceneName
        ElseIf g_NPtyp = "genPyield" Then
            ModGlobals.g_DispTyp = "poly"
            m_frm.RadioButton2.Checked = True
            strLayer1 = "streams"
            strLayer2 = "catchment"
            strFile = "catchmentgPy.lyr"
            strField = "PCYIELD"
            plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            ModGlobals.g_CurMap = "generated P yield - " & g_sceneName
        ElseIf g_NPtyp = "genSedyield" Then
            ModGlobals.g_DispTyp = "poly"
            m_frm.RadioButton2.Checked = True
            strLayer1 = "streams"
            strLayer2 = "catchment"
            strFile = "catchmentSedy.lyr"
            strField = "SEDYIELD"
            plot_layer(pMap, strLayer1, strLayer2, strFile, strField)
            ModGlobals.g_CurMap = "generated sediment yield - " & g_sceneName
        ElseIf g_NPtyp = "nrisk" Then
            ' nrisk only sets the title and returns before the refresh, leaving the layers as they
            ' were after the joins.
            ModGlobals.g_CurMap = "Total Nitrogen leach risk"
            Return
        End If

        ' Reached for every other value, including an unrecognised g_NPtyp, which changes no
        ' renderer; the view redraws with the new joins and the table of contents picks up the
        ' changed legend.
        pDoc.ActiveView.Refresh()
        pDoc.UpdateContents()
        'Clean up
        GC.Collect()
        ' Returning here keeps the normal path from falling into the error message.
        Return

errorhandler:
        MsgBox("Error in PlotMap" & vbCrLf & Err.Description, , "CLUES")
    End Sub
    ''' <summary>
    ''' layer1 is hidden, and layer2 is shown with the renderer from the .lyr file named by layer3,
    ''' classified on the joined field field1; the ByRef arguments are only read.
    ''' </summary>
    Private Sub plot_layer(ByRef pMap As IMap, ByRef layer1 As String, ByRef layer2 As String, ByRef layer3 As String, ByRef field1 As String)
        Dim pgxFile As IGxFile     'catalog Interface
        Dim pUID As UIDClass
        Dim pGeoFlayer As IGeoFeatureLayer
        Dim pGeoFlayer2 As IGeoFeatureLayer
        Dim pLayer As ILayer
        Dim strLayer1, strLayer2, strFile, strField As String
        Dim strfilepath As String
        Dim pFeatureLayer As IFeatureLayer
        Dim pLegendGroup As ILegendGroup
        Dim pLegendInfo As ILegendInfo
        Dim i, i0 As Short

        pgxFile = New GxLayer
        pUID = New UID


        'Clear the previous layer
        strLayer1 = layer1
        pFeatureLayer = ModUtils.GetFeatureLayer(strLayer1)
        pLegendGroup = New LegendGroup

        pLegendInfo = CType(pFeatureLayer, ILegendInfo)
        ' Each legend group is hidden so the layer's classes vanish from the table of contents,
        ' and the layer itself is hidden below.
        For i = 0 To pLegendInfo.LegendGroupCount - 1
            pLegendInfo.LegendGroup(i).Visible = False
        Next i

        pFeatureLayer.Visible = False

        'plot the new layer
        strLayer2 = layer2
        ' The layer to show is taken from pMap by index and cast to IGeoFeatureLayer so its
        ' renderer can be replaced.
        i0 = GetLayerByNumber(pMap, strLayer2)
        pGeoFlayer = CType(pMap.Layer(i0), IGeoFeatureLayer)

        strFile = ""

        ' The .lyr file is read from the data folder the menu started in, whatever the current
        ' directory is now.
        strfilepath = g_path & "\" & layer3

        ' GxLayer opens the .lyr file from disk; only its renderer is used, and the loaded layer
        ' is not added to the map.
        pgxFile = New GxLayerClass
        pgxFile.Path = strfilepath
        pGeoFlayer2 = CType(CType(pgxFile, IGxLayer).Layer, IGeoFeatureLayer)

        ' The .lyr file must hold a class breaks renderer, or the cast on the next line fails and
        ' the error reaches PlotMap's handler.
        pGeoFlayer.Renderer = pGeoFlayer2.Renderer
        ' After the join, field names are qualified by the joined table's name, so the field is
        ' written as scenario.field; e.g. a scenario table named base and NLOAD give base.NLOAD.
        ' The breaks come from the .lyr file, while the values come from the current scenario.
        CType(pGeoFlayer.Renderer, IClassBreaksRenderer).Field = g_sceneName & "." & field1
        pGeoFlayer.Visible = True

    End Sub

End Class
