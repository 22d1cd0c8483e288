' Provides two independent helpers. urlread fetches one fixed web page and writes its entire text
' into WEBURL.csv in the process's current directory, overwriting any earlier file; nested
' Try/Finally blocks close the response and then the file even when a step throws, and the
' exception still propagates. ConvertShapefileToFeatureClass opens a shapefile folder and a file
' geodatabase through name objects and validates the source fields against the target. It then
' copies every feature into a same-named feature class that uses a cloned geometry definition with
' one 0.75 grid, reporting problems through message boxes.
Imports System
Imports System.IO
Imports System.Net
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto


Public Module webreadPrivate
    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Public Sub urlread()
        m_application = My.ArcMap.Application
        ' path for temp csv file
        Dim path As String = Environment.CurrentDirectory + "\"
        Dim filename = path + "WEBURL.csv"
        ' The writer is created before the Try, so if opening the file throws, there is nothing
        ' for the Finally to close.
        Dim tw As TextWriter = New StreamWriter(filename)
        Try

        Dim webAddress As String
        webAddress = "https://docs.example/display/HYPRO/Calibration+records"

        ' Create a request for the URL.
        Dim myHttpWebRequest As WebRequest = WebRequest.Create(webAddress)

        ' Get the response.
        Dim myHttpWebResponse As WebResponse = myHttpWebRequest.GetResponse()
        ' This inner block makes sure the response is closed before the outer Finally closes the
        ' file.
        Try

        ' Get the stream containing content returned by the server.
        Dim dataStream As Stream = myHttpWebResponse.GetResponseStream()

        ' Open the stream using a StreamReader for easy access.
        Dim reader As New StreamReader(dataStream)

        ' Read the content.
        tw.WriteLine(reader.ReadToEnd())
        Finally
            ' Closing the response also closes its stream, which the reader reads from.
            myHttpWebResponse.Close()
        End Try

        Finally
        tw.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The parameters carry no declared types. shppath is the folder that holds the shapefile, and
    ''' feat1 names both the source shapefile and the new feature class.
    ''' </summary>
    Public Sub ConvertShapefileToFeatureClass(ByVal shppath, ByVal gdbpath, ByVal feat1)

        ' Specify the path to the Shapefile’s parent folder and the filename
        Dim newShapefileName As String
        newShapefileName = shppath

        Dim sourceName As ESRI.ArcGIS.Geodatabase.IWorkspaceName
        sourceName = New ESRI.ArcGIS.Geodatabase.WorkspaceName
        sourceName.WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory"
        sourceName.PathName = newShapefileName

        Dim sourceWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        sourceWorkspace = CType(CType(sourceName, ESRI.ArcGIS.esriSystem.IName).Open, ESRI.ArcGIS.Geodatabase.IWorkspace)

        ' Specify the path to the Geodatabase and the name of the Feature Class to be created
        Dim outputFGDB As String = gdbpath
        Dim outputFeatureClassName As String = feat1

        Dim targetName As ESRI.ArcGIS.Geodatabase.IWorkspaceName
        targetName = New ESRI.ArcGIS.Geodatabase.WorkspaceName
        targetName.WorkspaceFactoryProgID = "esriDataSourcesGDB.FileGDBWorkspaceFactory"
        targetName.PathName = outputFGDB

        Dim targetWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        targetWorkspace = CType(CType(targetName, ESRI.ArcGIS.esriSystem.IName).Open, ESRI.ArcGIS.Geodatabase.IWorkspace)

        Dim sourceDatasetName As ESRI.ArcGIS.Geodatabase.IFeatureClassName
        sourceDatasetName = New ESRI.ArcGIS.Geodatabase.FeatureClassName
        Dim sourceDataName As ESRI.ArcGIS.Geodatabase.IDatasetName
        sourceDataName = CType(sourceDatasetName, ESRI.ArcGIS.Geodatabase.IDatasetName)
        ' The source and target dataset names share feat1, so the output feature class gets the
        ' same name as the input shapefile.
        sourceDataName.Name = outputFeatureClassName
        sourceDataName.WorkspaceName = sourceName

        Dim targetDatasetName As ESRI.ArcGIS.Geodatabase.IFeatureClassName
        targetDatasetName = New ESRI.ArcGIS.Geodatabase.FeatureClassName
        Dim targetDataName As ESRI.ArcGIS.Geodatabase.IDatasetName
        targetDataName = CType(targetDatasetName, ESRI.ArcGIS.Geodatabase.IDatasetName)
        targetDataName.Name = outputFeatureClassName
        targetDataName.WorkspaceName = targetName

        Dim sourceFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        sourceFeatureClass = CType(CType(sourceDatasetName, ESRI.ArcGIS.esriSystem.IName).Open, ESRI.ArcGIS.Geodatabase.IFeatureClass)

        ' Generate the FieldInfo object that the FeatureClassConversion object takes as input
        Dim fieldChecker As ESRI.ArcGIS.Geodatabase.IFieldChecker
        fieldChecker = New ESRI.ArcGIS.Geodatabase.FieldChecker
        Dim sourceFields As ESRI.ArcGIS.Geodatabase.IFields
        sourceFields = sourceFeatureClass.Fields
        Dim targetFields As ESRI.ArcGIS.Geodatabase.IFields
        targetFields = Nothing
        Dim enumFieldError As ESRI.ArcGIS.Geodatabase.IEnumFieldError
        enumFieldError = Nothing

        fieldChecker.InputWorkspace = sourceWorkspace
        fieldChecker.ValidateWorkspace = targetWorkspace
        ' Validate fills targetFields with names adjusted for the geodatabase and enumFieldError
        ' with any problems; when errors appear only a message is shown, and the conversion still
        ' runs with the adjusted fields.
        fieldChecker.Validate(sourceFields, enumFieldError, targetFields)
        If Not (enumFieldError Is Nothing) Then
            MsgBox("Errors were encountered during field validation.")
        End If

        Dim shpName As String = sourceFeatureClass.ShapeFieldName
        Dim shpFieldIdx As Integer = sourceFeatureClass.FindField(shpName)
        Dim shpField As ESRI.ArcGIS.Geodatabase.IField = sourceFields.Field(shpFieldIdx)
        Dim geomDef As ESRI.ArcGIS.Geodatabase.IGeometryDef = shpField.GeometryDef

        'Modify grid size
        Dim pCloneM As ESRI.ArcGIS.esriSystem.IClone = geomDef
        Dim pCloneD As ESRI.ArcGIS.esriSystem.IClone = pCloneM.Clone
        Dim pGeom2 As ESRI.ArcGIS.Geodatabase.IGeometryDef = pCloneD
        Dim pGeomEdit As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit = pGeom2

        pGeomEdit.GridCount = 1
        ' Sets a single spatial index grid of 0.75, measured in the units of the source spatial
        ' reference.
        pGeomEdit.GridSize(0) = 0.75

        Dim queryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        queryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
        ' An empty where clause selects every feature.
        queryFilter.WhereClause = ""

        Dim featureDataConverter As ESRI.ArcGIS.Geodatabase.IFeatureDataConverter
        featureDataConverter = New ESRI.ArcGIS.Geodatabase.FeatureDataConverter
        Dim enumInvalidObject As ESRI.ArcGIS.Geodatabase.IEnumInvalidObject
        ' Arguments: no target feature dataset, the cloned geometry definition, the validated
        ' fields, the default config keyword, a flush every 1000 features, and no parent window.
        enumInvalidObject = featureDataConverter.ConvertFeatureClass(sourceDatasetName, queryFilter, Nothing, targetDatasetName, pGeom2, targetFields, "", 1000, 0)

        Dim invalidInfo As ESRI.ArcGIS.Geodatabase.IInvalidObjectInfo
        invalidInfo = Nothing
        ' Each feature that failed to convert gets its own message box, so many failures mean many
        ' dialogs.
        enumInvalidObject.Reset()
        invalidInfo = enumInvalidObject.Next
        While Not (invalidInfo Is Nothing)
            MsgBox("Errors occurred for the following feature: " & invalidInfo.InvalidObjectID)
            invalidInfo = enumInvalidObject.Next
        End While

    End Sub

End Module
