' Finds out what adapter sits on a serial port: Connect opens a SelveniaAccessorySerialInterface
' on that port, and the getters send a CMD_GET_CONFIG request and wait for the reply. The reply
' arrives through the interface's message event on its timer thread, where
' ProcessAdapterReceiveBuffer stores the project info, the adapter type and, when present, the
' alias, then sets ProjectInfoReceived. The waiting loops poll that flag every 5 ms while pumping
' Windows Forms messages. Connect clears every cached value, and CloseComm drops the interface so
' the next Connect builds a new one.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Public Class SelveniaDiscovery

    Private Enum sInstruction
        ''' <summary>
        ''' Command byte for the configuration request, sent with no data and matched again on the
        ''' reply.
        ''' </summary>
        CMD_GET_CONFIG = &H30
    End Enum

    ''' <summary>
    ''' Pack 1 keeps this at exactly 2 bytes with no padding.
    ''' </summary>
    <Serializable, StructLayout(LayoutKind.Sequential, Pack:=1)> Private Structure sProjectInfo
        Dim ProjectId As Byte
        Dim Flags As Byte
    End Structure

    Private Structure sResponseWithAlias
        ''' <summary>
        ''' 70 + 32 = 102 bytes in all, so the alias starts at byte offset 70 of this layout.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=70)> Public Reserved() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public DeviceAlias() As Byte
    End Structure

    Private AdapterType As SByte = -1

    Private ProjectInfo As sProjectInfo
    Private ProjectInfoReceived As Boolean = False
    Private DeviceAlias As String = Nothing
    Private WithEvents VcpInterface As SelveniaAccessorySerialInterface

    Private Sub ProcessAdapterReceiveBuffer(Command As Byte, ByRef ReceiveBuffer() As Byte, MessageLength As UInt16) Handles VcpInterface.IxtetroStyleUnitMessageReceived
        Select Case Command
            Case sInstruction.CMD_GET_CONFIG
                ' Each structure byte needs two message bytes, the same ratio SendBinaryCommand
                ' uses for outgoing hex data: the 2-byte sProjectInfo needs at least 4 and the
                ' 102-byte alias layout at least 204. A shorter reply is ignored and leaves
                ' ProjectInfoReceived False.
                If MessageLength >= 2 * Marshal.SizeOf(GetType(sProjectInfo)) Then
                    InitializeStructureWithValue(ProjectInfo, 0, Marshal.SizeOf(GetType(sProjectInfo)))
                    ParseStructureData(ReceiveBuffer, ProjectInfo, Marshal.SizeOf(GetType(sProjectInfo)))
                    ' Only the low three bits of Flags are kept, giving 0 to 7; Flags &H2D gives
                    ' 5.
                    AdapterType = ProjectInfo.Flags And &H7
                    If MessageLength >= 2 * Marshal.SizeOf(GetType(sResponseWithAlias)) Then
                        Dim tempResp As New sResponseWithAlias
                        InitializeStructureWithValue(tempResp, 0, Marshal.SizeOf(GetType(sResponseWithAlias)))
                        ParseStructureData(ReceiveBuffer, tempResp, Marshal.SizeOf(GetType(sResponseWithAlias)))
                        DeviceAlias = BytestoSanitizedString(tempResp.DeviceAlias)
                    End If
                    ' Set last, after the fields are written, because the waiting loops read the
                    ' fields as soon as they see it.
                    ProjectInfoReceived = True
                End If
        End Select
    End Sub

    Private Function RefreshConfig() As SByte
        Dim TempResult As SByte = -1
        ProjectInfoReceived = False
        VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
        ' 0 To 50 is 51 rounds of a 5 ms sleep, so a missing reply is given up after roughly 255
        ' ms plus message pumping; the result is 0 on reply and -1 on timeout.
        For LoopCounter As Integer = 0 To 50
            System.Threading.Thread.Sleep(5)
            Application.DoEvents()
            If ProjectInfoReceived Then
                TempResult = 0
                Exit For
            End If
        Next
        Return TempResult
    End Function

    ''' <summary>
    ''' Returns "" if no reply arrives in time, and Nothing if the reply had no alias block. Once
    ''' the alias is not Nothing it is cached, and later calls send nothing until the next Connect.
    ''' </summary>
    Public Function GetAlias() As String
        Dim devAlias As String = ""

        If IsNothing(DeviceAlias) Then
            ProjectInfoReceived = False
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
            For LoopCounter As Integer = 0 To 50
                System.Threading.Thread.Sleep(5)
                Application.DoEvents()
                If ProjectInfoReceived Then
                    devAlias = DeviceAlias
                    Exit For
                End If
            Next
        Else
            devAlias = DeviceAlias
        End If

        Return devAlias
    End Function

    Public Function GetProjectId() As Byte
        ' The result of RefreshConfig is not checked, so on timeout this returns what Connect left
        ' in ProjectInfo, and GetAdapterType returns -1.
        If Not ProjectInfoReceived Then
            RefreshConfig()
        End If

        Return ProjectInfo.ProjectId
    End Function

    Public Function GetAdapterType() As SByte

        If Not ProjectInfoReceived Then
            RefreshConfig()
        End If

        Return AdapterType
    End Function

    ''' <summary>
    ''' Requires a prior successful Connect, since VcpInterface is Nothing otherwise.
    ''' </summary>
    Public Function GetAdapterVcpPortName() As String
        Return VcpInterface.GetPortName
    End Function

    Public Function IsConnected() As Boolean
        Return VcpInterface IsNot Nothing AndAlso VcpInterface.IsConnected
    End Function

    Public Function Connect(ComPort As String) As Boolean
        Dim TempReturn As Boolean = False
        If VcpInterface Is Nothing Then
            VcpInterface = New SelveniaAccessorySerialInterface
        End If
        Try
            VcpInterface.Connect(ComPort)
            TempReturn = True

            ' Reached whenever VcpInterface.Connect did not throw; an already open port also gets
            ' here, so the result is True and the cached config is still cleared.
            ProjectInfoReceived = False
            InitializeStructureWithValue(ProjectInfo, 0, Marshal.SizeOf(GetType(sProjectInfo)))
            AdapterType = -1
            DeviceAlias = Nothing
        Catch ex As Exception
            ' Dropping the interface also unhooks its WithEvents handler.
            VcpInterface = Nothing
        End Try

        Return TempReturn
    End Function

    Public Sub CloseComm()
        If VcpInterface IsNot Nothing AndAlso VcpInterface.IsConnected Then
            Try
                VcpInterface.Close()
            Catch ex As Exception

            End Try
        End If
        ' The reference is dropped even when the port was not open.
        VcpInterface = Nothing
    End Sub
End Class
