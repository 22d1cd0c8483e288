' Downloads the text at the configured calibration URL and writes it to WEBURL.csv in the current
' directory, replacing any earlier file. The writer is opened before the request, so a failed
' request leaves an empty file. The exception still reaches the caller, because the nested Finally
' blocks close the response and the file without catching it.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Output
Imports System.IO
Imports System.Net
Imports Microsoft.VisualBasic
Imports System.Math
Public Module webreadPrivate

    Private m_application As IApplication
    Public Sub urlread()
        Dim filename As String
        Dim LineRead As String
        Dim myWebRequest As WebRequest
        Dim myWebResponse As WebResponse
        Dim sw As IO.StreamWriter
        Dim sr As IO.StreamReader
        m_application = My.ArcMap.Application
        filename = Environment.CurrentDirectory + "\" + "WEBURL.csv"
        sw = New IO.StreamWriter(filename)
        Try
            myWebRequest = WebRequest.Create(My.Settings.CalibrationUrl)
            myWebResponse = myWebRequest.GetResponse
            Try
                sr = New IO.StreamReader(myWebResponse.GetResponseStream)
                LineRead = sr.ReadToEnd
                ' WriteLine adds a line break after the whole body.
                sw.WriteLine(LineRead)
            Finally
                ' Closing the response also closes its stream, which the reader reads from.
                myWebResponse.Close()
            End Try
        Finally
            sw.Close()
        End Try
    End Sub
End Module
