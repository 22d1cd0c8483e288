' An ArcMap tool that identifies the feature under a map click and shows it in an identifyDlg
' form. A click stores the map point in the shared g_pInputPt, makes sure a live dialog is shown,
' and then calls Ident. Ident picks the target layer from the shared g_estInfo flag: catchment
' when False, estuary when True. GetClosestFeature gathers that layer's features inside a small
' square around the point and returns one, preferring points over lines over polygons.
' PopulateGridFromFeature hands that feature to the dialog's Loadform.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Public Class Addin_identify
    Inherits ESRI.ArcGIS.Desktop.AddIns.Tool

    Private m_application As IApplication
    ''' <summary>
    ''' One dialog is created with the tool and reused across clicks. It is replaced only after it
    ''' has been disposed.
    ''' </summary>
    Private m_identifyDlg As identifyDlg = New identifyDlg

    Public Sub New()
        Me.m_application = My.ArcMap.Application

    End Sub

    Protected Overrides Sub OnActivate()
        Me.Cursor = Cursors.Cross
    End Sub

    Protected Overrides Sub OnUpdate()
        Me.Enabled = Not My.ArcMap.Application Is Nothing
    End Sub

    Protected Overrides Sub OnMouseDown(arg As ESRI.ArcGIS.Desktop.AddIns.Tool.MouseEventArgs)
        MyBase.OnMouseDown(arg)

        ' Get active view from ArcMap
        Dim activeView As IActiveView = My.ArcMap.Document.ActiveView

        Dim pMxApp As IMxApplication = m_application
        g_pInputPt = pMxApp.Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y)

        ' A disposed form cannot be shown again, so a new identifyDlg is created in that case.
        ' Otherwise the existing window is shown and reused.
        If Not m_identifyDlg.IsDisposed Then
            m_identifyDlg.Show()
        ElseIf m_identifyDlg.IsDisposed Then
            m_identifyDlg.Close()
            m_identifyDlg = New identifyDlg
            m_identifyDlg.Show()
        End If

        Call Ident()

    End Sub

    Private Sub Ident()
        Dim pSelected As Collection = Nothing
        Dim pFeatureClosest As IFeature = Nothing
        Dim idButton As Integer

        ' idButton is 1 when g_estInfo is False and 3 when it is True. GetClosestFeature only
        ' tests whether it is below 3 to choose between catchment and estuary.
        If Not g_estInfo Then idButton = 1 Else idButton = 3
        Call GetClosestFeature(g_pInputPt, pSelected, pFeatureClosest, idButton)

        ' When nothing lies in the search square, Loadform is not called and the dialog keeps
        ' whatever it showed before.
        If pFeatureClosest Is Nothing Then Exit Sub

        Dim pDoc As IMxDocument
        pDoc = m_application.Document
        Call PopulateGridFromFeature(pFeatureClosest)

    End Sub

    ''' <summary>
    ''' Results come back through the ByRef pSelected (every feature identified in the target layer)
    ''' and pFeatureClosest. On any error a message box is shown and the sub ends.
    ''' </summary>
    Private Sub GetClosestFeature(ByRef pSearchPt As IPoint, ByRef pSelected As Collection, ByRef pFeatureClosest As IFeature, ByVal idbutton As Integer)
        'this function returns the feature closest to the input mouse pointer

        On Error GoTo errHandler


        Dim dGeometryDistance As Double
        Dim pProximityOp As IProximityOperator
        Dim pFeatGeometry As IGeometry
        Dim pFeature As IFeature
        Dim lTolerance As Double
        Dim lCount As Integer
        lTolerance = 4

        'this function determines the feature closest to the input point (whuich may have been altered by the user

        'find the closest site to the input point
        Dim pFeatureClosestPoint As IFeature = Nothing
        Dim pFeatureClosestLine As IFeature = Nothing
        Dim pFeatureClosestPoly As IFeature = Nothing
        Dim dClosestPoint, dClosestLine, dClosestPoly, dClosest As Double


        Dim pEnv As IEnvelope
        pEnv = pSearchPt.Envelope
        Dim pActiveView As IActiveView
        ' The focus map is assigned to an IActiveView, which works because the map object also
        ' implements that interface.
        pActiveView = GetMap()

        lTolerance = ConvertPixelsToMapUnits(pActiveView, lTolerance)    ' use lTolerance pixels to each side of pSearchPt as search area
        ' Width and height both take the converted tolerance, and the envelope is then centred on
        ' the point. The square therefore reaches half the tolerance to each side of the click.
        pEnv.Width = lTolerance
        pEnv.Height = lTolerance
        pEnv.CenterAt(pSearchPt)

        'Run identify operation on active layer
        Dim pID2 As ESRI.ArcGIS.Carto.IIdentify2
        Dim pArray As ESRI.ArcGIS.esriSystem.IArray
        Dim pFeatureIdentifyObj As ESRI.ArcGIS.Carto.IFeatureIdentifyObj
        Dim pRowIdentifyObject As ESRI.ArcGIS.Carto.IRowIdentifyObject
        Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass
        pSelected = New Collection
        pUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
        Dim pEnumLayer As IEnumLayer
        ' The True argument makes the enumeration recurse into group layers, so a target layer
        ' inside a group is still found.
        pEnumLayer = GetMap.Layers(pUID, True)
        Dim pLayer As ILayer
        Dim pGeoFLayer As IGeoFeatureLayer
        pEnumLayer.Reset()
        pLayer = pEnumLayer.Next

        Dim layerName As String
        If idbutton < 3 Then
            layerName = "catchment"
        Else : layerName = "estuary"
        End If

        Dim i As Integer
        Do Until pLayer Is Nothing
            pGeoFLayer = pLayer
            ' Every layer with this exact name is searched, so two layers with the same name both
            ' add features to the one collection.
            If pGeoFLayer.Name = layerName Then
                'identify features in the layer that intesect the search area
                pID2 = pGeoFLayer
                ' Identify returns Nothing when nothing intersects the envelope, hence the check
                ' before reading the array.
                pArray = pID2.Identify(pEnv, Nothing)
                'add valid selected features to a collection
                If Not (pArray Is Nothing) Then
                    For i = 0 To pArray.Count - 1
                        ' Only feature results are collected; other identify objects in the array
                        ' are skipped.
                        If TypeOf pArray.Element(i) Is IFeatureIdentifyObj Then
                            pFeatureIdentifyObj = pArray.Element(i)
                            pRowIdentifyObject = pFeatureIdentifyObj
                            pFeat = pRowIdentifyObject.Row
                            pSelected.Add(pFeat)
                        End If
                    Next
                    pArray.RemoveAll()
                End If
            End If
            pLayer = pEnumLayer.Next
        Loop
        'end of find nearest point part of move tool
        '------------------------------------------------
        If pSelected.Count = 0 Then
            Exit Sub
        End If

        'for each of the selected features, check if the feature is closest and if so return it

        dClosestPoint = -1
        dClosestLine = -1
        dClosestPoly = -1
        dClosest = -1
        'test for any select features or points to the input point
        pProximityOp = pSearchPt
        For lCount = 1 To pSelected.Count
            pFeature = pSelected(lCount)
            pFeatGeometry = pFeature.Shape
            ' ReturnDistance is 0 for a geometry that touches or encloses the point, so a polygon
            ' containing the click scores 0.
            dGeometryDistance = pProximityOp.ReturnDistance(pFeatGeometry)
            ' Distances are tracked separately for points, lines and polygons. Multipoints and
            ' other geometry types match no case and are ignored.
            Select Case pFeatGeometry.GeometryType
                Case esriGeometryType.esriGeometryPoint
                    ' On the first feature of a type, the best-so-far is set one unit above its
                    ' distance, so the next test always accepts it. For example, distance 3.2 sets
                    ' 4.2, then 3.2 < 4.2 stores that feature.
                    If dClosestPoint < 0 Then
                        dClosestPoint = dGeometryDistance + 1
                    End If
                    If dGeometryDistance < dClosestPoint Then
                        dClosestPoint = dGeometryDistance
                        pFeatureClosestPoint = pFeature
                    End If
                Case esriGeometryType.esriGeometryPolyline
                    If dClosestLine < 0 Then
                        dClosestLine = dGeometryDistance + 1
                    End If
                    If dGeometryDistance < dClosestLine Then
                        dClosestLine = dGeometryDistance
                        pFeatureClosestLine = pFeature
                    End If
                Case esriGeometryType.esriGeometryPolygon
                    If dClosestPoly < 0 Then
                        dClosestPoly = dGeometryDistance + 1
                    End If
                    If dGeometryDistance < dClosestPoly Then
                        dClosestPoly = dGeometryDistance
                        pFeatureClosestPoly = pFeature
                    End If
            End Select
        Next
        'now use the polygon encolsing our point as the feature to manipulate
        If Not (pFeatureClosestPoint Is Nothing) Then
            pFeatureClosest = pFeatureClosestPoint
        ElseIf Not (pFeatureClosestLine Is Nothing) Then
            pFeatureClosest = pFeatureClosestLine
        ElseIf Not (pFeatureClosestPoly Is Nothing) Then
            pFeatureClosest = pFeatureClosestPoly
        End If

        Exit Sub

        '*******************************************************************
        ' Error Clean-Up Code
        '*******************************************************************
errHandler:

        MsgBox("Error in Getclosestfeature" & vbCrLf & Err.Description, , "CLUES")

    End Sub

    'this function returns a pointer to the current Map
    '----------------------------------------------------------
    Private Function GetMap() As ESRI.ArcGIS.Carto.IMap
        'returns a pointer to the active Map document in Arcmap

        On Error GoTo errHandler

        Dim pMxDoc As IMxDocument
        Dim pMap As IMap

        pMxDoc = m_application.Document
        pMap = pMxDoc.FocusMap
        Return pMap

' Return leaves before this label on success, so the handler runs only on error. The function then
' returns Nothing after the message.
errHandler:
        MsgBox("Error in Getmap" & vbCrLf & Err.Description, , "CLUES")

    End Function

    ''' <summary>
    ''' The feature is forwarded to the dialog's Loadform, which fills the dialog. An error raised
    ''' there is caught here and reported in a message box.
    ''' </summary>
    Private Sub PopulateGridFromFeature(ByRef pFeature As IFeature)

        On Error GoTo errHandler

        'Populate Grid from features in Seidb (estuary) file
        '------------------------------------------
        '
        Dim pMxDoc As IMxDocument
        pMxDoc = m_application.Document
        Dim pMap As IMap
        pMap = pMxDoc.FocusMap

        Call m_identifyDlg.Loadform(pFeature)

        Exit Sub

errHandler:

        MsgBox("Error in PopulateGrid" & vbCrLf & Err.Description, , "CLUES")
    End Sub


End Class
