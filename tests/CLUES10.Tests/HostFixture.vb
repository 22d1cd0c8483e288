Imports System.Threading
Imports ArcMapHost

''' <summary>
''' Starts the program once for all tests, as a user would: the host on a copy of the sample data,
''' with its window, on a thread of its own that runs the window's messages. Test bodies run on that
''' thread through Run. Message boxes and dialogs that open meanwhile are answered by Dialogs.
''' </summary>
Public Class HostFixture
    Implements IDisposable

    Public ReadOnly DataFolder As String
    Public ReadOnly Stubs As String
    Public Host As Host
    Public Form As HostForm
    Private ReadOnly ui As Thread

    Public Sub New()
        Dim source = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(source, "stubs", "data"))
            source = Path.GetDirectoryName(source.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Stubs = Path.Combine(source, "stubs")
        DataFolder = Path.Combine(Path.GetTempPath(), "clues-tests-" & Guid.NewGuid().ToString("N"))
        CopyFolder(Path.Combine(source, "stubs", "data"), DataFolder)

        Dim ready As New ManualResetEventSlim()
        Dim failure As Exception = Nothing
        ui = New Thread(Sub()
                            Try
                                Host = Host.Open(Path.Combine(DataFolder, "clues.map"))
                                Form = New HostForm(Host)
                                Dialogs.Start()
                                AddHandler Form.Shown, Sub() ready.Set()
                                Application.Run(Form)
                            Catch ex As Exception
                                failure = ex
                                ready.Set()
                            End Try
                        End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ready.Wait()
        If failure IsNot Nothing Then Throw failure
    End Sub

    Private Shared Sub CopyFolder(from As String, target As String)
        Directory.CreateDirectory(target)
        For Each f In Directory.GetFiles(from)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d In Directory.GetDirectories(from)
            CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>
    ''' Runs a test body on the window's thread and passes on what it throws; a message box the body
    ''' did not expect (one that reports an error) fails it.
    ''' </summary>
    Public Sub Run(body As Action, Optional expectMessages As Boolean = False)
        Dim failure As Exception = Nothing
        Form.Invoke(Sub()
                        Try
                            Dialogs.Messages.Clear()
                            body()
                            If Not expectMessages AndAlso Dialogs.Messages.Any() Then Throw New Exception("Message shown: " & String.Join(" | ", Dialogs.Messages))
                        Catch ex As Exception
                            failure = ex
                        End Try
                    End Sub)
        If failure IsNot Nothing Then Throw New Exception(failure.ToString(), failure)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Invoke(Sub() Form.Close())
        Try
            Directory.Delete(DataFolder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of HostFixture)
End Class
