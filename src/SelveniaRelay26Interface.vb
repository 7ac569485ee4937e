' Drives a relay board over a serial port. Once connected, it requests the board's configuration
' every 500 ms, decodes each reply into the shared Config structure and raises events for
' configuration and status updates. Replies arrive through the serial interface's message event
' and are dispatched by command code in ProcessAdapterReceiveBuffer. That handler also sets the
' success flags that the blocking retry loop waits on. A firmware check builds a twelve-character
' version string from the reported project flags and date code, then compares it with a server
' image on a background worker. Flashing parses a downloaded image into a buffer and sends it page
' by page through the bootloader commands, and polling is suspended while it runs.
Imports System.Runtime.InteropServices
Public Class SelveniaRelay26Interface

#Region "Structures"
    ''' <summary>
    ''' Every structure uses Pack 1, so fields lie back to back with no padding. Marshal.SizeOf
    ''' therefore gives the exact byte count that the receive handler compares against reply
    ''' lengths.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    <Serializable>
    Public Structure sProjectInfo
        Public ProjectId As Byte
        Public Flags As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    <Serializable>
    Public Structure sProjectInfoWithFirmwareDateCode
        Public ProjectId As Byte
        Public Flags As Byte
        Public FirmwareDateCode As UInt32
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    <Serializable>
    Public Structure sWifiInfo
        Public Flags As Byte
        Public Rssi As SByte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=33)>
        Public ConnectedSsid() As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    <Serializable>
    Public Structure sIpConfiguration
        Public IpFlags As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Public IpAddress() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Public SubnetMask() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Public Gateway() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Public Dns() As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    <Serializable>
    Public Structure sNetworkInformation
        Public IpConfiguration As sIpConfiguration
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
        Public WifiMacAddress() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
        Public BluetoothMacAddress() As Byte
    End Structure


    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    <Serializable>
    Public Structure sStatus
        Public Flags As UInt32
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    <Serializable>
    Public Structure sConfig
        Public ProjectId As sProjectInfoWithFirmwareDateCode
        Public NetworkConfiguration As sNetworkInformation
        Public WifiInfo As sWifiInfo
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public DeviceAlias() As Byte
        Public Status As sStatus
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    <Serializable>
    Public Structure sBootloaderConfig
        Public ProjectId As sProjectInfo
        Public NetworkConfiguration As sNetworkInformation
        Public WifiInfo As sWifiInfo
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public DeviceAlias() As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    <Serializable>
    Public Structure sNewAlias
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public NewAlias() As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    <Serializable>
    Public Structure sFlashReadPacket
        Public Address As UInt32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public Buffer() As Byte
    End Structure
#End Region

#Region "Definitions"
    ''' <summary>
    ''' Compared with the first decoded byte of each GET_CONFIG reply that carries data; a reply
    ''' with another project id is dropped.
    ''' </summary>
    Public Const PROJECT_ID As Byte = 166
    Public Const ADAPTER_TYPE As Integer = 0
    Public Const REVISION As Integer = 2

    ''' <summary>
    ''' Command codes sent to the board. Replies come back with the same code, which
    ''' ProcessAdapterReceiveBuffer switches on.
    ''' </summary>
    Private Enum sInstruction As Integer
        CMD_ENTER_LOADER = &H20
        CMD_PROGRAM_PAGE = &H21
        CMD_EXIT_LOADER = &H22
        CMD_PREPARE_SECTORS = &H25
        CMD_GET_CONFIG = &H30
        CMD_GET_STATUS = &H31
        CMD_SET_RELAY_DISABLE = &H35
        CMD_SET_RELAY_ENABLE = &H36
        CMD_ATOMIC_WRITE = &H37
        CMD_SET_ALIAS = &H3F
    End Enum
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Stays -1 until a configuration reply has been decoded, so GetAdapterType returns -1 if no
    ''' reply ever arrived.
    ''' </summary>
    Private AdapterType As SByte = -1
    ''' <summary>
    ''' 131072 bytes. Sizes the firmware buffer and bounds the flashing loop.
    ''' </summary>
    Private FlashSize As Integer = 128 * 1024
    ''' <summary>
    ''' Flash address that maps to index 0 of the parsed firmware buffer; it is subtracted from each
    ''' page address to find the buffer offset.
    ''' </summary>
    Private ProcessFlashStartAddressOffset As Integer = STM32_STARTING_FLASH_ADDRESS
    Private NewApplicationCodeAddress As Integer = Stm32F0NewApplicationCodeAddress
    ''' <summary>
    ''' Buffer offset (40960) where the 12-character firmware version string is read from a parsed
    ''' image.
    ''' </summary>
    Private FirmwareStringAddress As Integer = &HA000
    ''' <summary>
    ''' The prepare and program-page flags are set by ProcessAdapterReceiveBuffer when the matching
    ''' reply arrives. They are passed ByRef to SendBinaryCommandWithRetry, whose loop ends when the
    ''' flag turns True.
    ''' </summary>
    Private PrepareFlashCommandSuccess As Boolean = False
    Private ProgramPageCommandSuccess As Boolean = False
    Private ExitBootloaderCommandSuccess As Boolean = False
    ''' <summary>
    ''' Set by the retry timer and cleared whenever the command is sent, so each True value causes
    ''' exactly one send.
    ''' </summary>
    Private RetrySerialCommunicationAction As Boolean = False
    ''' <summary>
    ''' Set by CloseComm and cleared by Connect. While set, it ends any waiting retry loop and the
    ''' flashing loop.
    ''' </summary>
    Private ForcedClose As Boolean = False
    ''' <summary>
    ''' Guards against re-entering the flash routine and stops the poll timer from sending
    ''' configuration requests.
    ''' </summary>
    Private FirmwareUpdateInProgress As Boolean = False
    Private FirmwareUpdateExists As Boolean = False
    ''' <summary>
    ''' Counts server checks started since the last Connect; CheckServerForFirmwareUpdate proceeds
    ''' only while it is 0.
    ''' </summary>
    Private FirmwareCheckIndex As SByte = 0
#End Region

#Region "Public Variables"
    ''' <summary>
    ''' Shared by all reply handlers: GET_CONFIG and GET_STATUS replies overwrite it in place, and
    ''' the update events hand it out by reference.
    ''' </summary>
    Public Config As sConfig
    ''' <summary>
    ''' Set True by any accepted configuration reply or by a 2-character acknowledgement. The
    ''' blocking readers clear it, send a request and then wait for it.
    ''' </summary>
    Private ConfigReceived As Boolean = False
    Private PreviousRfPathIndex As SByte = -1
    ''' <summary>
    ''' Holds 1 to 6 when the masked status flags match one of six patterns; any other value leaves
    ''' it unchanged.
    ''' </summary>
    Private RfPathIndex As SByte = -1
#End Region

#Region "Local Instructions"
    Delegate Sub DeviceConnectedEventHandler(ByRef sender As SelveniaRelay26Interface)
    Public Event DeviceConnected As DeviceConnectedEventHandler
    Delegate Sub DeviceDisconnectedEventHandler(ByRef sender As SelveniaRelay26Interface)
    Public Event DeviceDisconnected As DeviceDisconnectedEventHandler
    Delegate Sub ConfigUpdateReceivedEventHandler(ByRef ConfigUpdate As sConfig)
    Public Event ConfigUpdateReceived As ConfigUpdateReceivedEventHandler
    Delegate Sub StatusUpdateReceivedEventHandler(ByRef StatusUpdate As sStatus)
    Public Event StatusUpdateReceived As StatusUpdateReceivedEventHandler
    Delegate Sub FirmwareUpdateEventStatusEventHandler(ByVal UpdateEvent As String, ByVal UpdateProgresBarValue As Integer)
    Public Event FirmwareUpdateEventStatus As FirmwareUpdateEventStatusEventHandler
    Delegate Sub FirmwareUpdateAvailableEventHandler()
    Public Event FirmwareUpdateAvailable As FirmwareUpdateAvailableEventHandler

    ''' <summary>
    ''' Declared WithEvents, so assigning a new instance hooks its Handles methods and setting
    ''' Nothing unhooks them.
    ''' </summary>
    Private WithEvents PollStatusTimer As Timers.Timer
    Private WithEvents MessageRetryTimer As Timers.Timer
    Private WithEvents VcpInterface As SelveniaAccessorySerialInterface
    Private WithEvents FirmwareUpdateCheckBackgroundWorker As System.ComponentModel.BackgroundWorker

#End Region

#Region "Update Routines"

#Region "Firmware Check Routines"
    ''' <summary>
    ''' Downloads and parses the server image into a FlashSize buffer and returns the 12 characters
    ''' stored at FirmwareStringAddress. Any exception yields twelve zeros instead, and a FlashSize
    ''' of 0 yields an empty string.
    ''' </summary>
    Private Function GetFirmwareVersionFromServer(ByVal ProjectId As Byte, ProjectSubId As Byte, Revision As Byte) As String
        GetFirmwareVersionFromServer = ""
        If FlashSize <> 0 Then
            Dim NewFirmware(FlashSize - 1) As Byte
            Try
                GetHexFileAndParseToBuffer(ProjectId, ProjectSubId, Revision, NewFirmware, ProcessFlashStartAddressOffset)
                ' With FirmwareStringAddress at &HA000, this reads buffer indexes 40960 to 40971.
                For FirmwareVersionChrIndex = 0 To 11
                    GetFirmwareVersionFromServer &= Chr(NewFirmware(FirmwareVersionChrIndex + FirmwareStringAddress))
                Next
            Catch
                GetFirmwareVersionFromServer = "000000000000"
            End Try
        End If
    End Function

    ''' <summary>
    ''' Runs on a worker thread. The argument is the 12-character string from
    ''' CheckForFirmwareUpdate: characters 8-9 are the project id in hex, 10 the sub id and 11 the
    ''' revision. Together these select the server image to compare against.
    ''' </summary>
    Private Sub FirmwareCheckBackgroundWorker_WorkerDoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles FirmwareUpdateCheckBackgroundWorker.DoWork
        Dim FirmwareUpdateAvailable As Boolean = False
        Dim TempFirmwareVersionString As String = e.Argument
        ' For example, a string ending "A623" gives ProjectId 166 from "A6", sub id 2 and revision
        ' 3.
        Dim ProjectId As Byte = CByte("&h" & (TempFirmwareVersionString.Substring(8, 2)))
        Dim ProjectSubId As Byte = CByte("&h" & (TempFirmwareVersionString.Substring(10, 1)))
        Dim Revision As Byte = CByte("&h" & (TempFirmwareVersionString.Substring(11, 1)))
        If CompareFirmwareToServerVersion(GetFirmwareVersionFromServer(ProjectId, ProjectSubId, Revision), TempFirmwareVersionString) Then
            FirmwareUpdateAvailable = True
        End If
        e.Result = FirmwareUpdateAvailable
    End Sub
    ''' <summary>
    ''' Stores the worker's Boolean result and raises FirmwareUpdateAvailable only when it is True.
    ''' </summary>
    Private Sub FirmwareCheckBackgroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles FirmwareUpdateCheckBackgroundWorker.RunWorkerCompleted
        FirmwareUpdateExists = e.Result
        If FirmwareUpdateExists Then
            RaiseEvent FirmwareUpdateAvailable()
        End If
    End Sub
    ''' <summary>
    ''' Allows one check per connection. The counter is bumped whenever the worker is idle, even
    ''' when the string is too short and no check runs, so any later call in the same connection
    ''' returns at once.
    ''' </summary>
    Private Sub CheckServerForFirmwareUpdate(ByVal FirmwareVersionString As String)
        If FirmwareCheckIndex > 0 Then
            Exit Sub
        End If
        If Not FirmwareUpdateCheckBackgroundWorker.IsBusy Then
            FirmwareCheckIndex += 1
            ' Strings under 12 characters cannot supply the substrings that DoWork reads.
            If Not FirmwareVersionString.Length < 12 Then
                FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation = True
                FirmwareUpdateCheckBackgroundWorker.RunWorkerAsync(FirmwareVersionString)
            Else
                FirmwareUpdateExists = False
            End If
        End If
    End Sub
#End Region

#Region "Firmware Flash Routines"
    ''' <summary>
    ''' Reuses an existing timer; every call restarts it with a 1500 ms period.
    ''' </summary>
    Private Sub EnableMessageRetryTimer()
        If IsNothing(MessageRetryTimer) Then
            MessageRetryTimer = New Timers.Timer
        End If
        MessageRetryTimer.Interval = 1500
        MessageRetryTimer.Enabled = True
    End Sub
    ''' <summary>
    ''' Blocks the caller while pumping the message loop until FlagToCompareWith, a success field
    ''' set by the receive handler, turns True. The command is sent at once and then again after
    ''' each 1500 ms timer tick. This continues until the reply arrives or CloseComm sets
    ''' ForcedClose.
    ''' </summary>
    Private Sub SendBinaryCommandWithRetry(ByVal Command As Byte, ByRef Data As Object, ByVal Size As UInt32, ByRef FlagToCompareWith As Boolean)
        If ForcedClose Then Exit Sub
        RetrySerialCommunicationAction = True
        ' Cleared first, so a success left over from an earlier command cannot end this wait
        ' before the new command is answered.
        FlagToCompareWith = False
        EnableMessageRetryTimer()
        While Not FlagToCompareWith
            If RetrySerialCommunicationAction Then
                RetrySerialCommunicationAction = False
                VcpInterface.SendBinaryCommand(Command, Data, Size)
            End If
            ' Lets queued events, including the timer's retry request, run while the loop waits.
            Application.DoEvents()
            ' A close ends the wait as if it succeeded. ForcedClose stays set, so no later
            ' command is sent.
            If ForcedClose Then
                FlagToCompareWith = True
            End If
        End While
        ' The retry timer is discarded after each call, so every command starts with a fresh 1500
        ' ms timer. A close has already discarded it.
        If Not IsNothing(MessageRetryTimer) Then MessageRetryTimer.Enabled = False
        MessageRetryTimer = Nothing
    End Sub

    Private Sub MessageRetryTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MessageRetryTimer.Elapsed
        ' Tells SendBinaryCommandWithRetry to send its command again.
        RetrySerialCommunicationAction = True
    End Sub

    ''' <summary>
    ''' Sent once with no wait; the receive handler accepts its reply but does nothing with it.
    ''' </summary>
    Public Sub EnterBootloader()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_ENTER_LOADER, Nothing, 0)
    End Sub
    Private Sub ExitBootloader()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_EXIT_LOADER, Nothing, 0)
    End Sub
    ''' <summary>
    ''' Waits until the PREPARE_SECTORS reply sets PrepareFlashCommandSuccess.
    ''' </summary>
    Private Sub BootloaderPrepareFlashSectors()
        SendBinaryCommandWithRetry(sInstruction.CMD_PREPARE_SECTORS, Nothing, 0, PrepareFlashCommandSuccess)
    End Sub

    ''' <summary>
    ''' Downloads the image for the given ids, prepares the flash and programs it page by page from
    ''' the application start address to the end of flash. Progress is reported through
    ''' FirmwareUpdateEventStatus. A second call while one is running returns at once.
    ''' </summary>
    Private Sub ApplicationFirmwareUpdateFromServer(ByVal ProjectId As Byte, ProjectSubId As Byte, Revision As Byte)
        Dim UpdateProgress As Integer = 0
        Dim BytesLeft As UInt32
        Dim BlockSize As UInt32
        Dim BaseAddress As UInt32
        Dim BlockHeader As sFlashReadPacket

        If FirmwareUpdateInProgress Then
            Exit Sub
        End If

        FirmwareUpdateInProgress = True
        RaiseEvent FirmwareUpdateEventStatus("Serial Download: Preparing File...", UpdateProgress)
        ' Index 0 corresponds to ProcessFlashStartAddressOffset.
        Dim NewFirmware(FlashSize - 1) As Byte
        Try
            GetHexFileAndParseToBuffer(ProjectId, ProjectSubId, Revision, NewFirmware, ProcessFlashStartAddressOffset) 'First parse the file into usable firmware
        Catch
            ' A failed download ends the update here. The board stays in its bootloader, and
            ' polling and a later update can go on.
            FirmwareUpdateInProgress = False
            Exit Sub
        End Try
        BootloaderPrepareFlashSectors()


        BlockHeader = New sFlashReadPacket
        BlockHeader.Buffer = New Byte(PACKET_SIZE - 1) {}              'Set each buffer to 64 bytes

        BlockSize = PACKET_SIZE
        ' Programming starts at NewApplicationCodeAddress past the flash start; the flash below
        ' that point is not written.
        BaseAddress = ProcessFlashStartAddressOffset + NewApplicationCodeAddress
        ' A close of the port (ForcedClose) ends programming.
        Do While BaseAddress < ProcessFlashStartAddressOffset + FlashSize And Not ForcedClose 'Loop until you reach the end of the new firmware file
            BlockHeader.Address = BaseAddress
            ' Near the end of flash, the last block shrinks to the bytes that remain.
            BytesLeft = ProcessFlashStartAddressOffset + FlashSize - BaseAddress

            If BytesLeft < BlockSize Then  'If the bytes left is less the max block size adjust
                BlockSize = BytesLeft
            End If
            ' The buffer offset is the page address minus the flash start, so the image buffer and
            ' the flash address space line up.
            Buffer.BlockCopy(NewFirmware, (BlockHeader.Address - ProcessFlashStartAddressOffset), BlockHeader.Buffer, 0, BlockSize)   'Copy new Flash information to the block header


            ' Blocks of only &HFF bytes are skipped without sending a command, but the address
            ' still advances.
            If Not IsAnAllFFFirmwarePacket(BlockHeader.Buffer, BlockSize) Then                       'Only write if necessary
                ' The payload length is the 4-byte address plus the block size, for example 4 + 64
                ' = 68. When the check reports a problem, the block size is halved (64, 32, 16,
                ' and so on). The same address is then tried again on the next pass, because
                ' BaseAddress is not advanced.
                If ChecksumComplicationCharactersPresent(sInstruction.CMD_PROGRAM_PAGE, BlockHeader, (Marshal.SizeOf(Of UInt32)(BlockHeader.Address) + BlockSize)) Then
                    BlockSize /= 2
                Else
                    SendBinaryCommandWithRetry(sInstruction.CMD_PROGRAM_PAGE, BlockHeader, (Marshal.SizeOf(Of UInt32)(BlockHeader.Address) + BlockSize), ProgramPageCommandSuccess)
                    BaseAddress += BlockSize  'Next block location
                    ' Each successful write restores the full block size, so a halving affects
                    ' only the block that needed it.
                    BlockSize = PACKET_SIZE
                End If
            Else
                BaseAddress += BlockSize  'Next block location
                BlockSize = PACKET_SIZE
            End If
            ' Fraction of the whole flash covered so far. For example, 32768 bytes past the flash
            ' start out of 131072 gives 25.
            UpdateProgress = (BaseAddress - ProcessFlashStartAddressOffset) / ((ProcessFlashStartAddressOffset + FlashSize) - ProcessFlashStartAddressOffset) * 100
            RaiseEvent FirmwareUpdateEventStatus("Address: 0x" & BaseAddress.ToString("X8", ci), UpdateProgress)
            Application.DoEvents()

        Loop
        ' The exit command is sent once with no retry, and not after a close. The in-progress flag
        ' is cleared after it, which lets status polling resume.
        If Not ForcedClose Then ExitBootloader()
        FirmwareUpdateInProgress = False
    End Sub
#End Region


    ''' <summary>
    ''' Handles every framed reply from the serial interface. MessageLength counts hex characters,
    ''' two per byte, so each data check compares against twice Marshal.SizeOf of the expected
    ''' structure. Data replies update Config, while short replies set the flags that the waiting
    ''' methods poll.
    ''' </summary>
    Private Sub ProcessAdapterReceiveBuffer(ByVal Command As Byte, ByRef ReceiveBuffer() As Byte, ByVal MessageLength As UShort) Handles VcpInterface.IxtetroStyleUnitMessageReceived
        Select Case Command
            Case sInstruction.CMD_GET_CONFIG
                ' 212 characters for a full 106-byte configuration.
                If (MessageLength = (2 * (Marshal.SizeOf(GetType(sConfig))))) Then        'Scale because I only put in Bytes into the buffer vs the string representation of the hex value
                    ' The first two characters are the hex digits of the project id byte; a reply
                    ' for another project is ignored and Config is left unchanged.
                    If CByte(String.Format("&h{0:X1}{1:X1}", Chr(ReceiveBuffer(0)), Chr(ReceiveBuffer(1)))) <> PROJECT_ID Then Exit Sub
                    ParseStructureData(ReceiveBuffer, Config, (Marshal.SizeOf(GetType(sConfig))))
                    AdapterType = Config.ProjectId.Flags And &H7
                    ' Only the low 26 bits are compared. A value matching none of the six patterns
                    ' leaves RfPathIndex unchanged, and the same table is repeated for status
                    ' replies below.
                    Select Case Config.Status.Flags And &H3FFFFFF
                        Case &H106AA5
                            RfPathIndex = &H1
                        Case &H20AA99
                            RfPathIndex = &H2
                        Case &H412A69
                            RfPathIndex = &H3
                        Case &H8229A9
                            RfPathIndex = &H4
                        Case &H10426A9
                            RfPathIndex = &H5
                        Case &H2081AA9
                            RfPathIndex = &H6
                    End Select
                    ConfigReceived = True
                    RaiseEvent ConfigUpdateReceived(Config)
                ElseIf (MessageLength = (2 * (Marshal.SizeOf(GetType(sProjectInfo))))) Then        'Scale because I only put in Bytes into the buffer vs the string representation of the hex value
                    If CByte(String.Format("&h{0:X1}{1:X1}", Chr(ReceiveBuffer(0)), Chr(ReceiveBuffer(1)))) <> PROJECT_ID Then Exit Sub
                    ' Config is zeroed first, so the alias, network and status fields read as
                    ' zero. Since only 2 bytes are parsed into ProjectId, its FirmwareDateCode
                    ' also stays zero.
                    InitializeStructureWithValue(Config, 0, (Marshal.SizeOf(GetType(sConfig))))
                    ParseStructureData(ReceiveBuffer, Config.ProjectId, (Marshal.SizeOf(GetType(sProjectInfo))))
                    AdapterType = Config.ProjectId.Flags And &H7
                    ConfigReceived = True
                    ' Bit 6 of the flags raises the update event at once, without any server
                    ' comparison.
                    If ((Config.ProjectId.Flags >> 6) And &H1) > 0 Then
                        RaiseEvent FirmwareUpdateAvailable()
                    End If
                ElseIf (MessageLength = 2) Then            'Committing to flash
                    ConfigReceived = True
                End If
            Case sInstruction.CMD_GET_STATUS
                ' 8 characters for the 4-byte status. Only Config.Status is replaced; the other
                ' fields keep the last full configuration.
                If (MessageLength = (2 * (Marshal.SizeOf(GetType(sStatus))))) Then        'Scale because I only put in Bytes into the buffer vs the string representation of the hex value
                    ParseStructureData(ReceiveBuffer, Config.Status, (Marshal.SizeOf(GetType(sStatus))))
                    Select Case Config.Status.Flags And &H3FFFFFF
                        Case &H106AA5
                            RfPathIndex = &H1
                        Case &H20AA99
                            RfPathIndex = &H2
                        Case &H412A69
                            RfPathIndex = &H3
                        Case &H8229A9
                            RfPathIndex = &H4
                        Case &H10426A9
                            RfPathIndex = &H5
                        Case &H2081AA9
                            RfPathIndex = &H6
                    End Select
                    RaiseEvent StatusUpdateReceived(Config.Status)
                End If
            ' These replies only set the flags that SendBinaryCommandWithRetry waits on; their
            ' data is not read.
            Case sInstruction.CMD_PROGRAM_PAGE
                ProgramPageCommandSuccess = True
            Case sInstruction.CMD_EXIT_LOADER
                ExitBootloaderCommandSuccess = True
            Case sInstruction.CMD_ENTER_LOADER

            Case sInstruction.CMD_PREPARE_SECTORS
                PrepareFlashCommandSuccess = True

            ' Acknowledged writes set ConfigReceived, so a caller waiting on it sees the
            ' acknowledgement the same way as a configuration reply.
            Case sInstruction.CMD_SET_ALIAS
                If (MessageLength = 2) Then  'Committing to flash
                    ConfigReceived = True
                End If
            Case sInstruction.CMD_SET_RELAY_DISABLE
                If (MessageLength = 2) Then  'Committing to flash
                    ConfigReceived = True
                End If
            Case sInstruction.CMD_SET_RELAY_ENABLE
                If (MessageLength = 2) Then  'Committing to flash
                    ConfigReceived = True
                End If
            Case sInstruction.CMD_ATOMIC_WRITE
                If (MessageLength = 2) Then  'Committing to flash
                    ConfigReceived = True
                End If

        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Runs every 500 ms on a timer thread once Connect succeeds. No configuration request is sent
    ''' while a firmware update is in progress.
    ''' </summary>
    Private Sub PollStatusTimerTick(ByVal Sender As Object, ByVal e As EventArgs) Handles PollStatusTimer.Elapsed
        If Not FirmwareUpdateInProgress Then
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 if a configuration reply arrived within 51 checks spaced 5 ms apart, about a
    ''' quarter second in all, and -1 otherwise.
    ''' </summary>
    Private Function RefreshConfig() As SByte
        RefreshConfig = -1
        ConfigReceived = False
        VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
        For ConfigReceiveAttemptIndex = 0 To 50
            Threading.Thread.Sleep(5)
            Application.DoEvents()
            If ConfigReceived Then
                RefreshConfig = 0
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' The result of RefreshConfig is ignored. When no reply came, the last known type is returned,
    ''' or -1 if no reply has ever been decoded.
    ''' </summary>
    Public Function GetAdapterType() As SByte
        RefreshConfig()
        Return AdapterType
    End Function

    ''' <summary>
    ''' Returns the cached alias when a reply has already been received, unless PollFromScratch
    ''' forces a new request. If the wait times out, it returns an empty string.
    ''' </summary>
    Public Function GetDeviceAlias(Optional ByVal PollFromScratch As Boolean = False) As String
        GetDeviceAlias = ""
        If PollFromScratch Then
            ConfigReceived = False
        End If
        If Not ConfigReceived Then
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
            For ConfigReceiveAttemptIndex = 0 To 50
                Threading.Thread.Sleep(5)
                Application.DoEvents()
                If ConfigReceived Then
                    GetDeviceAlias = BytestoSanitizedString(Config.DeviceAlias)
                    Exit For
                End If
            Next
        Else
            GetDeviceAlias = BytestoSanitizedString(Config.DeviceAlias)
        End If
    End Function

    ''' <summary>
    ''' Truncates the string to 32 characters and stores one byte per character via Asc; the freshly
    ''' allocated array leaves unused trailing bytes zero. The alias is sent once, without waiting
    ''' for the acknowledgement.
    ''' </summary>
    Public Sub SetAlias(ByVal NewAliasString As String)
        Dim NewAlias As New IfAdapterInterfaceClass.sNewAlias
        ReDim NewAlias.NewAlias(31)
        If NewAliasString.Length > NewAlias.NewAlias.Length Then
            NewAliasString = NewAliasString.Substring(0, NewAlias.NewAlias.Length)
        End If
        Dim Index As Int16 = 0
        For Each c In NewAliasString
            NewAlias.NewAlias(Index) = Asc(c)
            Index += 1
        Next
        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_ALIAS, NewAlias, (Marshal.SizeOf(NewAlias)))
    End Sub

    ''' <summary>
    ''' If bit 6 of the project flags is set, flashing from the server starts directly. Otherwise it
    ''' builds a 12-character version string and starts the server comparison. The string is a
    ''' 4-digit year, 2-digit month and 2-digit day, then 2 hex digits of project id, then the sub
    ''' id and revision as one hex digit each.
    ''' </summary>
    Public Sub CheckForFirmwareUpdate()
        Dim SourceFirmwareVersion As String
        Dim InstructionProjectId As Byte = Config.ProjectId.ProjectId
        Dim InstructionProjectSubId As Byte = Config.ProjectId.Flags And &H7
        Dim InstructionProjectRevision As Byte = (Config.ProjectId.Flags >> 3) And &H7
        If ((Config.ProjectId.Flags >> 6) And &H1) > 0 Then
            ApplicationFirmwareUpdateFromServer(InstructionProjectId, InstructionProjectSubId, InstructionProjectRevision)
        Else
            ' Year in bits 0-11, month in bits 12-15, day in bits 16-20.
            Dim Year As UInt16 = Config.ProjectId.FirmwareDateCode And &HFFF
            Dim Month As Byte = (Config.ProjectId.FirmwareDateCode >> 12) And &HF
            Dim Day As Byte = (Config.ProjectId.FirmwareDateCode >> 16) And &H1F
            SourceFirmwareVersion = Year.ToString("d4", ci) & Month.ToString("d2", ci) & Day.ToString("d2", ci) & InstructionProjectId.ToString("X2", ci) & InstructionProjectSubId.ToString("X1", ci) & InstructionProjectRevision.ToString("X1", ci)
            CheckServerForFirmwareUpdate(SourceFirmwareVersion)
        End If
    End Sub

    Public Function GetAdapterVcpPortName() As String
        GetAdapterVcpPortName = VcpInterface.GetPortName
    End Function

    ''' <summary>
    ''' Returns True when the port opens and the 500 ms poll timer starts; on failure the serial
    ''' interface is discarded and False is returned. It clears ForcedClose so retry loops work
    ''' again, and resets the firmware check counter and ConfigReceived for the new connection.
    ''' </summary>
    Public Function Connect(ByVal ComPort As String) As Boolean
        Connect = False
        ForcedClose = False
        If IsNothing(FirmwareUpdateCheckBackgroundWorker) Then
            FirmwareUpdateCheckBackgroundWorker = New System.ComponentModel.BackgroundWorker
        End If
        ' Cancels a check still running from a previous connection. WorkerSupportsCancellation is
        ' set only once a check has been started.
        If FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation Then
            FirmwareUpdateCheckBackgroundWorker.CancelAsync()
        End If
        If VcpInterface Is Nothing Then
            VcpInterface = New SelveniaAccessorySerialInterface
        End If

        Try
            VcpInterface.Connect(ComPort)
            Connect = True
            If PollStatusTimer Is Nothing Then
                PollStatusTimer = New Timers.Timer
            End If
            PollStatusTimer.Interval = 500
            PollStatusTimer.Enabled = True
        Catch ex As Exception
            VcpInterface = Nothing
        End Try
        FirmwareCheckIndex = 0
        ConfigReceived = False
    End Function

    Public Function IsConnected() As Boolean
        IsConnected = VcpInterface IsNot Nothing AndAlso VcpInterface.IsConnected()
    End Function

    ''' <summary>
    ''' Cancels any server check, closes the port and drops the timers and worker so their handlers
    ''' detach. It then sets ForcedClose, which ends a waiting retry loop or the flashing loop, and
    ''' raises DeviceDisconnected.
    ''' </summary>
    Public Sub CloseComm()
        If Not IsNothing(FirmwareUpdateCheckBackgroundWorker) Then
            If FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation Then
                FirmwareUpdateCheckBackgroundWorker.CancelAsync()
            End If
        End If
        If VcpInterface IsNot Nothing AndAlso VcpInterface.IsConnected Then
            Try
                VcpInterface.Close()
            Catch ex As Exception

            End Try
        End If
        If Not IsNothing(PollStatusTimer) Then PollStatusTimer.Enabled = False
        PollStatusTimer = Nothing
        MessageRetryTimer = Nothing
        VcpInterface = Nothing
        FirmwareUpdateCheckBackgroundWorker = Nothing
        ForcedClose = True
        RaiseEvent DeviceDisconnected(Me)
    End Sub

End Class
