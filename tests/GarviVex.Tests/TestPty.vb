''' <summary>
''' Test helper: a pseudo-terminal (made as the board stand-in makes its own) whose far end is
''' linked as a COM name in the boards' folder, so a test reads the exact bytes the program writes
''' and writes the bytes a board would send.
''' </summary>
Public Class TestPty
    Implements IDisposable

    Private ReadOnly Master As Integer
    Private ReadOnly LinkPath As String

    Public Sub New(ComPort As String)
        IO.Directory.CreateDirectory(BoardStandIns.Folder)
        Environment.CurrentDirectory = BoardStandIns.Folder
        LinkPath = IO.Path.Combine(BoardStandIns.Folder, ComPort)
        Master = BoardStandIn.OpenPseudoTerminal(LinkPath)
    End Sub

    ''' <summary>Reads until Count bytes came or TimeoutMs passed without any.</summary>
    Public Function ReadBytes(Count As Integer, Optional TimeoutMs As Integer = 1000) As Byte()
        Dim Received As New List(Of Byte)
        Dim Buffer(Count - 1) As Byte
        While Received.Count < Count
            Dim Fds() As BoardStandIn.PollFd = {New BoardStandIn.PollFd With {.Fd = Master, .Events = BoardStandIn.POLLIN}}
            If BoardStandIn.poll(Fds, 1, TimeoutMs) <= 0 OrElse (Fds(0).Revents And BoardStandIn.POLLIN) = 0 Then Exit While
            Dim Got As Integer = BoardStandIn.read(Master, Buffer, New IntPtr(Count - Received.Count)).ToInt32()
            If Got <= 0 Then Exit While
            Received.AddRange(Buffer.Take(Got))
        End While
        Return Received.ToArray()
    End Function

    Public Sub WriteBytes(Data() As Byte)
        BoardStandIn.write(Master, Data, New IntPtr(Data.Length))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        BoardStandIn.close(Master)
        IO.File.Delete(LinkPath)
    End Sub
End Class
