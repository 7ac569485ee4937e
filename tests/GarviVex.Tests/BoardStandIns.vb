''' <summary>
''' Test helper: runs board stand-ins (stubs/BoardStandIn) in a scratch folder that is also the
''' test's working directory, so the program opens their COM links there, and keeps each one's
''' console lines.
''' </summary>
Public Class BoardStandIns
    Implements IDisposable

    ''' <summary>
    ''' The folder name carries the test process id, and the field is shared, so every BoardStandIns
    ''' in one test run uses the same folder. Boards from different runs therefore never share a
    ''' link name.
    ''' </summary>
    Public Shared ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "garvivex-boards-" & Process.GetCurrentProcess().Id)
    Private ReadOnly Boards As New Dictionary(Of String, Process)
    Private ReadOnly Output As New Dictionary(Of String, List(Of String))

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        ' This changes the working directory of the whole test process, not just this helper, so
        ' the program under test sees it too.
        Environment.CurrentDirectory = Folder
    End Sub

    Public Sub Start(Kind As String, ComPort As String, DeviceAlias As String, Optional DateCode As String = "20260101", Optional Extra As String = "")
        Dim StandIn As String = IO.Path.Combine(RepositoryRoot, "stubs", "BoardStandIn", "bin", "Debug", "net48", "BoardStandIn.exe")
        Dim Info As New ProcessStartInfo("mono", $"""{StandIn}"" {Kind} {ComPort} {DeviceAlias} {DateCode} {Extra}") With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim Lines As New List(Of String)
        Dim Board As Process = Process.Start(Info)
        CollectLines(Board.StandardOutput, Lines)
        ' Boards and output are keyed by port name, so starting a second board on the same port
        ' replaces the first one in both dictionaries.
        Boards(ComPort) = Board
        Output(ComPort) = Lines
        Assert.True(WaitFor(Function() Said(ComPort, " board on ")), "stand-in on " & ComPort & " did not start")
    End Sub

    Public Function Said(ComPort As String, Text As String) As Boolean
        ' Throws KeyNotFoundException for a port on which no board was started.
        SyncLock Output(ComPort)
            Return Output(ComPort).Any(Function(Line) Line.Contains(Text))
        End SyncLock
    End Function

    Public Function Lines(ComPort As String, Start As String) As List(Of String)
        SyncLock Output(ComPort)
            ' Returns a new list filtered by prefix, so the caller can walk it while more lines
            ' arrive.
            Return Output(ComPort).Where(Function(Line) Line.StartsWith(Start)).ToList()
        End SyncLock
    End Function

    Public Sub StopBoard(ComPort As String)
        Boards(ComPort).Kill()
        Boards(ComPort).WaitForExit()
        ' A killed process gets no chance to run its own unlink on exit, so the link file is
        ' deleted here. The program then finds the port gone.
        IO.File.Delete(IO.Path.Combine(Folder, ComPort))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Board In Boards.Values
            ' Boards already stopped through StopBoard have exited and are skipped.
            If Not Board.HasExited Then Board.Kill()
        Next
    End Sub
End Class
