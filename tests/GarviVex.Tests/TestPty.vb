Imports System.Runtime.InteropServices

''' <summary>
''' Test helper: a pseudo-terminal whose far end is linked as a COM name in the boards' folder, so a
''' test reads the exact bytes the program writes and writes the bytes a board would send.
''' </summary>
Public Class TestPty
    Implements IDisposable

    <StructLayout(LayoutKind.Sequential)>
    Private Structure PollFd
        Public Fd As Integer
        Public Events As Short
        Public Revents As Short
    End Structure

    <DllImport("libc")> Private Shared Function posix_openpt(Flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function grantpt(Fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function unlockpt(Fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function ptsname(Fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function cfmakeraw(Termios() As Byte) As Integer
    End Function
    <DllImport("libc")> Private Shared Function tcgetattr(Fd As Integer, Termios() As Byte) As Integer
    End Function
    <DllImport("libc")> Private Shared Function tcsetattr(Fd As Integer, Actions As Integer, Termios() As Byte) As Integer
    End Function
    <DllImport("libc")> Private Shared Function poll(<[In], Out> Fds() As PollFd, Count As UInteger, Timeout As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function read(Fd As Integer, Buffer() As Byte, Count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function write(Fd As Integer, Buffer() As Byte, Count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function close(Fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function symlink(Target As String, LinkPath As String) As Integer
    End Function

    Private ReadOnly Master As Integer
    Private ReadOnly LinkPath As String

    Public Sub New(ComPort As String)
        IO.Directory.CreateDirectory(BoardStandIns.Folder)
        Environment.CurrentDirectory = BoardStandIns.Folder
        Master = posix_openpt(&H102)
        grantpt(Master)
        unlockpt(Master)
        Dim Termios(63) As Byte
        tcgetattr(Master, Termios)
        cfmakeraw(Termios)
        tcsetattr(Master, 0, Termios)
        LinkPath = IO.Path.Combine(BoardStandIns.Folder, ComPort)
        IO.File.Delete(LinkPath)
        symlink(Marshal.PtrToStringAnsi(ptsname(Master)), LinkPath)
    End Sub

    ''' <summary>Reads until Count bytes came or TimeoutMs passed without any.</summary>
    Public Function ReadBytes(Count As Integer, Optional TimeoutMs As Integer = 1000) As Byte()
        Dim Received As New List(Of Byte)
        Dim Buffer(Count - 1) As Byte
        While Received.Count < Count
            Dim Fds() As PollFd = {New PollFd With {.Fd = Master, .Events = 1}}
            If poll(Fds, 1, TimeoutMs) <= 0 OrElse (Fds(0).Revents And 1) = 0 Then Exit While
            Dim Got As Integer = read(Master, Buffer, New IntPtr(Count - Received.Count)).ToInt32()
            If Got <= 0 Then Exit While
            Received.AddRange(Buffer.Take(Got))
        End While
        Return Received.ToArray()
    End Function

    Public Sub WriteBytes(Data() As Byte)
        write(Master, Data, New IntPtr(Data.Length))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        close(Master)
        IO.File.Delete(LinkPath)
    End Sub
End Class
