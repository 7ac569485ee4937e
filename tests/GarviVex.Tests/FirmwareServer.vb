''' <summary>
''' Test helper: the firmware server stand-in, Python's static file server serving stubs/firmware
''' (or another folder) on the address the tests' config names, keeping its request log.
''' </summary>
Public Class FirmwareServer
    Implements IDisposable

    Private ReadOnly Server As Process
    Private ReadOnly Log As New List(Of String)

    Public Sub New(Optional Folder As String = Nothing)
        ' Host and port both come from the FirmwareServer app setting, so the server listens where
        ' that setting points.
        Dim Address As New Uri(Configuration.ConfigurationManager.AppSettings("FirmwareServer"))
        Dim Info As New ProcessStartInfo("python3", $"-m http.server {Address.Port} --bind {Address.Host} --directory ""{If(Folder, IO.Path.Combine(RepositoryRoot, "stubs", "firmware"))}""") With {
            .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        Server = Process.Start(Info)
        ' Python's http.server writes its request log to standard error, which is why standard
        ' error, not standard output, fills Log.
        CollectLines(Server.StandardError, Log)
        ' Start-up is done once a TCP connect succeeds; a refused connection raises
        ' SocketException and is tried again.
        Assert.True(WaitFor(Function()
                                Try
                                    Using Client As New Net.Sockets.TcpClient(Address.Host, Address.Port)
                                        Return True
                                    End Using
                                Catch ex As Net.Sockets.SocketException
                                    Return False
                                End Try
                            End Function), "firmware server did not start")
    End Sub

    Public Function Requests(File As String) As Integer
        SyncLock Log
            ' File is a path under /Firmware/, such as "Project7F/Project7F12.hex", so any folder
            ' served must hold a Firmware subfolder.
            Return Log.Where(Function(Line) Line.Contains("GET /Firmware/" & File)).Count()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
    End Sub
End Class
