Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Buffer
Imports System.ComponentModel

''' <summary>
''' Front end for the mini waveguide switch. Commands go out through VcpInterface, and replies come
''' back through ProcessAdapterReceiveBuffer, which sets flags and raises events.
''' </summary>
Public Class MiniWaveguideSwitchController

    '// Class definitions for functional components of the Mini 5GHz Waveguide Switch Accessory to the Selvenia Aplication.
    '// This is a calling class to all the functional components of the mini adapter, and is intended to be compatible
    '// with  the IFP5.xx series applications written in VB.NET. This class is intended to be used as an input/output
    '// interface for that application.

    Private AdapterType As SByte = -1

    '// Define the event caller for an interrupt status change.
    Public Event DeviceConnected(ByRef sender As MiniWaveguideSwitchController)
    Public Event DeviceDisconnected(ByRef sender As MiniWaveguideSwitchController)
    Public Event ConfigUpdateReceived(ByRef ConfigUpdate As sConfig)
    Public Event StatusUpdateReceived(ByRef StatusUpdate As sStatus)
    ''' <summary>
    ''' This is compared with the first two characters of every config reply, and replies from any
    ''' other project are dropped.
    ''' </summary>
    Public Const PROJECT_ID As Byte = &HA6
    Public Const MINI_ADAPTER_TYPE As Integer = &H1
    Public Event FirmwareUpdateEventStatus(ByVal UpdateEvent As String, ByVal UpdateProgresBarValue As Integer)
    Public Event FirmwareUpdateAvailable()

    ''' <summary>
    ''' The flash image is 128 KiB (&amp;H20000 = 131072 bytes). Buffer offsets equal the flash
    ''' address minus ProcessFlashStartAddressOffset.
    ''' </summary>
    Private FlashSize As Integer = &H20000
    Private ProcessFlashStartAddressOffset As Integer = STM32_STARTING_FLASH_ADDRESS
    ''' <summary>
    ''' Programming starts at this offset, so the first &amp;H9800 bytes of the image are never
    ''' written.
    ''' </summary>
    Private NewApplicationCodeAddress As Integer = Stm32F0NewApplicationCodeAddress
    ''' <summary>
    ''' Twelve characters of the image's version string start at this offset.
    ''' </summary>
    Private FirmwareStringAddress As Integer = &HA000
    Private PrepareFlashCommandSuccess As Boolean = False
    Private ProgramPageCommandSuccess As Boolean = False
    Private ExitBootloaderCommandSuccess As Boolean = False
    Private RetrySerialCommunicationAction As Boolean = False
    Private ForcedClose As Boolean = False
    Private FirmwareUpdateInProgress As Boolean = False
    Private FirmwareUpdateExists As Boolean = False
    Private FirmwareCheckIndex As SByte = 0

    Private Enum sInstruction As Integer
        CMD_ENTER_LOADER = &H20
        CMD_PROGRAM_PAGE = &H21
        CMD_EXIT_LOADER = &H22
        CMD_PREPARE_SECTORS = &H25
        CMD_GET_CONFIG = &H30
        CMD_GET_STATUS = &H31
        CMD_SET_POSITION1 = &H33
        CMD_SET_POSITION2 = &H34
        CMD_SET_ALIAS = &H3F
        CMD_AUDIO_IDENTIFY = &H40
        CMD_SET_AUTO_SWITCH_INTERVAL = &H43
        CMD_ENABLE_AUTO_SWITCH = &H44
    End Enum

    ''' <summary>
    ''' All of these structures are Pack=1 and sequential. Replies are accepted by comparing their
    ''' length with Marshal.SizeOf, so adding, removing or resizing a field changes which messages
    ''' get through.
    ''' </summary>
    <Serializable()>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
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

    <Serializable()>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure sNetworkInformation
        Public IpConfiguration As sIpConfiguration
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
        Public WifiMacAddress() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
        Public BluetoothMacAddress() As Byte
    End Structure

    <Serializable()>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure sWifiInfo
        Public Flags As Byte
        Public Rssi As SByte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=33)>
        Public ConnectedSsid() As Byte
    End Structure

    <Serializable()>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure sHsv
        Public Hue As Byte
        Public Saturation As Byte
        Public Value As Byte
    End Structure

    ''' <summary>
    ''' Marshalled size is 6 + 29 + 35 + 32 + 3 + 19 = 124 bytes, so a full config reply is 248
    ''' characters.
    ''' </summary>
    <Serializable()>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure sConfig
        Public ProjectId As sProjectInfoWithFirmwareDateCode
        Public NetworkConfiguration As sNetworkInformation
        Public WifiInfo As sWifiInfo
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public DeviceAlias() As Byte
        Public UnitIdColor As sHsv
        Public Status As sStatus
    End Structure

    <Serializable()>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure sFlashReadPacket
        Public Address As UInt32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public Buffer() As Byte
    End Structure

    <Serializable()>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure sProjectInfo
        Public ProjectId As Byte
        Public Flags As Byte
    End Structure
    <Serializable()>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure sProjectInfoWithFirmwareDateCode
        Public ProjectId As Byte
        Public Flags As Byte
        Public FirmwareDateCode As UInt32
    End Structure

    <Serializable()>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure sNewAlias
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public NewAlias() As Byte
    End Structure

    ''' <summary>
    ''' Marshalled size is 1 + 2 + 4 + 4 + 4 + 4 = 19 bytes, so a status reply is 38 characters.
    ''' </summary>
    <Serializable()>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure sStatus
        Public Flags As Byte
        Public DriveVoltageSense As UInt16
        Public AutomaticSwitchInterval As UInt32
        Public SwitchToggleUtilityTimeSinceLastToggle As UInt32
        Public AutomaticSwitchCount As UInt32
        Public SwitchCount As UInt32
    End Structure
    Public Config As sConfig
    Private ConfigReceived As Boolean = False
    Private WithEvents PollStatusTimer As System.Timers.Timer
    Private WithEvents MessageRetryTimer As System.Timers.Timer
    Private WithEvents VcpInterface As SelveniaAccessorySerialInterface
    Private WithEvents FirmwareUpdateCheckBackgroundWorker As BackgroundWorker

    ''' <summary>
    ''' A cached alias is returned unless PollFromScratch is set. Otherwise this waits about 51 × 5
    ''' ms for a config reply, with no resend, and returns "" if none arrives.
    ''' </summary>
    Public Function GetDeviceAlias(Optional ByVal PollFromScratch As Boolean = False) As String
        Dim AliasString As String = ""
        Dim RetryIndex As Integer = 0

        If PollFromScratch = True Then
            ConfigReceived = False
        End If

        If ConfigReceived = False Then
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
            For RetryIndex = 0 To 50
                Thread.Sleep(5)
                Application.DoEvents()
                If (ConfigReceived = True) Then
                    AliasString = BytestoSanitizedString(Config.DeviceAlias)
                    Exit For
                End If
            Next
        Else
            AliasString = BytestoSanitizedString(Config.DeviceAlias)
        End If

        Return AliasString

    End Function

    ''' <summary>
    ''' Returns 0 once a config reply arrives, or -1 after about 255 ms without one.
    ''' </summary>
    Private Function RefreshConfig() As SByte
        Dim RetryIndex As Integer = 0
        RefreshConfig = -1
        ConfigReceived = False
        VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
        For RetryIndex = 0 To 50
            Thread.Sleep(5)
            Application.DoEvents()
            If (ConfigReceived = True) Then
                'Valid ID
                RefreshConfig = 0
                Exit For
            End If
        Next
    End Function

    Public Function GetAdapterType() As SByte

        'Always poll the config here.
        RefreshConfig()
        ' If the refresh times out, this returns the last known type, which is -1 before any
        ' config has been received.
        Return AdapterType

    End Function

    Private Function GetFirmwareVersionFromServer(ByVal ProjectId As Byte, ByVal ProjectSubId As Byte, ByVal Revision As Byte) As String
        Dim FirmwareBinaryBuffer() As Byte
        Dim FirmwareVersionAsString As String = ""
        Dim ByteIndex As Integer = 0

        If (FlashSize) Then
            ReDim FirmwareBinaryBuffer(FlashSize - 1)
            Try
                GetHexFileAndParseToBuffer(ProjectId, ProjectSubId, Revision, FirmwareBinaryBuffer, ProcessFlashStartAddressOffset)
                ' The twelve characters at FirmwareStringAddress are compared with the local
                ' 12-character version string.
                For ByteIndex = 0 To 11
                    FirmwareVersionAsString = FirmwareVersionAsString + Chr((FirmwareBinaryBuffer(ByteIndex + FirmwareStringAddress)))
                Next
            Catch
                ' Twelve zeros are returned on any download or parse failure.
                FirmwareVersionAsString = "000000000000"
            End Try
        End If

        Return FirmwareVersionAsString

    End Function

    Private Sub FirmwareCheckBackgroundWorker_WorkerDoWork(sender As Object, e As DoWorkEventArgs) Handles FirmwareUpdateCheckBackgroundWorker.DoWork
        Dim FirmwareUpdateAvaiableFromServer As Boolean = False
        Dim FirmwareVersionAsString As String = e.Argument
        ' These offsets match the layout built in CheckForFirmwareUpdate. Characters 8 and 9 are
        ' the project ID, 10 is the sub ID and 11 is the revision, all parsed as hex.
        Dim requestedFirmwareVersionProjectId As Byte = CByte("&h" + FirmwareVersionAsString.Substring(8, 2))
        Dim requestedFirmwareVersionProjectSubId As Byte = CByte("&h" + FirmwareVersionAsString.Substring(10, 1))
        Dim requestedFirmwareVersionProjectRev As Byte = CByte("&h" + FirmwareVersionAsString.Substring(11, 1))

        If CompareFirmwareToServerVersion(GetFirmwareVersionFromServer(requestedFirmwareVersionProjectId, requestedFirmwareVersionProjectSubId, requestedFirmwareVersionProjectRev), FirmwareVersionAsString) Then
            FirmwareUpdateAvaiableFromServer = True
        End If

        e.Result = FirmwareUpdateAvaiableFromServer

    End Sub

    Private Sub FirmwareCheckBackgroundWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles FirmwareUpdateCheckBackgroundWorker.RunWorkerCompleted
        'Receive flag to indiciate if a firmware update is available on the server.
        Dim result As Boolean = e.Result

        'set this as a memory variable for access later
        FirmwareUpdateExists = result

        'fire the updatestatus event if an update is available over the internet.
        If FirmwareUpdateExists Then
            RaiseEvent FirmwareUpdateAvailable()
        End If

    End Sub

    Private Sub CheckServerForFirmwareUpdate(ByVal FirmwareVersionString As String)

        'Only check once
        If FirmwareCheckIndex > 0 Then Exit Sub

        'Run background thread to check server for firmware update, then fire event as needed.
        If (FirmwareUpdateCheckBackgroundWorker.IsBusy <> True) Then
            ' The count rises even when the string is too short, so a bad string also uses up the
            ' single check. Connect resets it.
            FirmwareCheckIndex += 1
            If FirmwareVersionString.Length < 12 Then
                FirmwareUpdateExists = False
            Else
                ' Start the asychronous operation.
                FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation = True
                FirmwareUpdateCheckBackgroundWorker.RunWorkerAsync(FirmwareVersionString)
            End If
        End If
    End Sub

    Private Sub EnableMessageRetryTimer()
        If (IsNothing(MessageRetryTimer) = True) Then
            MessageRetryTimer = New System.Timers.Timer()
        End If

        MessageRetryTimer.Interval = 1500
        MessageRetryTimer.Enabled = True
    End Sub

    Private Sub MessageRetryTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MessageRetryTimer.Elapsed
        ' Tells SendBinaryCommandWithRetry to send its command again.
        RetrySerialCommunicationAction = True
    End Sub

    ''' <summary>
    ''' Blocks the caller and pumps messages until the receive handler sets FlagToCompareWith. That
    ''' flag is one of the Success fields passed by reference. The command goes out on the first
    ''' pass, and again only when RetrySerialCommunicationAction is set back to True.
    ''' </summary>
    Private Sub SendBinaryCommandWithRetry(ByVal Command As Byte, ByRef Data As Object, ByVal Size As UInt32, ByRef FlagToCompareWith As Boolean)
        ' After CloseComm this stays True until the next Connect, so nothing is sent in between.
        If ForcedClose = True Then
            Exit Sub
        End If

        RetrySerialCommunicationAction = True
        FlagToCompareWith = False
        EnableMessageRetryTimer()
        While FlagToCompareWith = False

            If RetrySerialCommunicationAction Then
                RetrySerialCommunicationAction = False
                VcpInterface.SendBinaryCommand(Command, Data, Size)
            End If

            Application.DoEvents()

            ' CloseComm sets ForcedClose. Setting the flag ends the wait, and ForcedClose stays set.
            If ForcedClose = True Then
                FlagToCompareWith = True
            End If
        End While
        ' The timer is dropped here, so the next call builds a new one. CloseComm has already
        ' dropped it when it ended the wait.
        If IsNothing(MessageRetryTimer) = False Then MessageRetryTimer.Enabled = False
        MessageRetryTimer = Nothing
    End Sub

    ''' <summary>
    ''' Flashes the image downloaded for the given IDs, one packet at a time, and then leaves the
    ''' bootloader.
    ''' </summary>
    Private Sub ApplicationFirmwareUpdateFromServer(ByVal ProjectId As Byte, ByVal ProjectSubId As Byte, ByVal Revision As Byte)
        Dim ProgressPercentage As Integer = 0
        Dim BinaryImage() As Byte
        Dim FlashPacket As sFlashReadPacket
        Dim PacketSize As UInt32 = PACKET_SIZE
        Dim AddressIndex As UInt32
        Dim EndOfFirmware As UInt32

        'Setting a flag here to prevent the system from sending any interrupt driven status requests where it is not expected, this will get complicated fast!
        If FirmwareUpdateInProgress Then
            Exit Sub
        End If

        ' This guard also stops PollStatusTimerTick. It prevents re-entry through the DoEvents
        ' calls in the loop.
        FirmwareUpdateInProgress = True
        RaiseEvent FirmwareUpdateEventStatus("Serial Download: Preparing File...", ProgressPercentage)
        ReDim BinaryImage(FlashSize - 1)
        Try
            GetHexFileAndParseToBuffer(ProjectId, ProjectSubId, Revision, BinaryImage, ProcessFlashStartAddressOffset)
        Catch
            ' A failed download ends the update here. The board stays in its bootloader, and
            ' polling and a later update can go on.
            FirmwareUpdateInProgress = False
            Exit Sub
        End Try

        'Send a command to the bootloader to prepare to have the program written to flash
        BootloaderPrepareFlashSectors()

        'Start off with a blank packet with no data in it and variables set up before sending a command to the bootloader
        FlashPacket = New sFlashReadPacket()
        ReDim FlashPacket.Buffer(PACKET_SIZE - 1)

        ' Writing runs from &H08009800 up to, but not including, &H08020000. That is 92160 bytes,
        ' or 1440 packets of 64 bytes.
        AddressIndex = ProcessFlashStartAddressOffset + NewApplicationCodeAddress
        EndOfFirmware = ProcessFlashStartAddressOffset + FlashSize

        ' A close of the port (ForcedClose) ends writing.
        While AddressIndex < EndOfFirmware And ForcedClose = False

            FlashPacket.Address = AddressIndex

            If (EndOfFirmware - AddressIndex) < PacketSize Then
                PacketSize = EndOfFirmware - AddressIndex
            End If

            Buffer.BlockCopy(BinaryImage, FlashPacket.Address - ProcessFlashStartAddressOffset, FlashPacket.Buffer, 0, PacketSize)

            ' A full packet is sent as 4 address bytes plus 64 data bytes, 68 in all. When the
            ' payload clashes with the framing, the size halves (64, 32, 16 and so on) and the
            ' same address is tried again.
            If IsAnAllFFFirmwarePacket(FlashPacket.Buffer, PacketSize) = False Then
                'Only send a command to the bootloader when the packet isn't filled by an empty firmware image, since we just blanket-erased the chip with the erase all command when we want to start a firmware update.

                If ChecksumComplicationCharactersPresent(sInstruction.CMD_PROGRAM_PAGE, FlashPacket, Marshal.SizeOf(Of UInt32)(FlashPacket.Address) + PacketSize) Then
                    'This is interferring with the checksum of the serial protocol, reduce the packet size and try again. (Bytes 00-07 have checksum interference from the serial protocol as they are start-of-message characters)
                    PacketSize = 0.5 * PacketSize
                Else
                    'Programming Page: Send a command to the bootloader to program the current selection.
                    SendBinaryCommandWithRetry(sInstruction.CMD_PROGRAM_PAGE, FlashPacket, Marshal.SizeOf(Of UInt32)(FlashPacket.Address) + PacketSize, ProgramPageCommandSuccess)

                    AddressIndex = AddressIndex + PacketSize
                    ' The reduced size applies to one packet only.
                    PacketSize = PACKET_SIZE     'Revert the packet size back to normal operation

                End If

            Else
                'Can keep the packet in its current state as nothing was modified
                AddressIndex = AddressIndex + PacketSize
                PacketSize = PACKET_SIZE     'Revert the packet size back to normal operation

            End If

            ' Progress counts from flash start, not from the first written address. After the
            ' first packet it is &H9840 / &H20000 × 100 ≈ 29.7, which rounds to 30.
            ProgressPercentage = ((AddressIndex - ProcessFlashStartAddressOffset) / (EndOfFirmware - ProcessFlashStartAddressOffset)) * 100

            RaiseEvent FirmwareUpdateEventStatus("Address: 0x" & AddressIndex.ToString("X8", ci), ProgressPercentage)
            Application.DoEvents()

        End While

        'Exit the bootloader and reset application code
        If ForcedClose = False Then ExitBootloader()
        ' The exit command is sent once, with no wait for its reply, and not after a close.
        FirmwareUpdateInProgress = False

    End Sub

    Private Sub ProcessAdapterReceiveBuffer(ByVal Command As Byte, ByRef ReceiveBuffer() As Byte, ByVal MessageLength As UInt16) Handles VcpInterface.IxtetroStyleUnitMessageReceived

        Select Case Command

            Case sInstruction.CMD_PROGRAM_PAGE
                ProgramPageCommandSuccess = True

            Case sInstruction.CMD_PREPARE_SECTORS
                PrepareFlashCommandSuccess = True

            Case sInstruction.CMD_EXIT_LOADER
                ExitBootloaderCommandSuccess = True

            ' Payloads arrive as two hex characters per byte, so every expected length is twice
            ' the structure size. The retry timer is checked for Nothing because
            ' SendBinaryCommandWithRetry discards it when it finishes.
            Case sInstruction.CMD_GET_CONFIG
                If (IsNothing(MessageRetryTimer) = False) Then
                    MessageRetryTimer.Enabled = False
                End If

                'Expecting a config message
                If (MessageLength = (2 * (Marshal.SizeOf(GetType(sConfig))))) Then
                    'Valid Packet Size
                    'If it isn't mini, reject it
                    If (CByte(String.Format("&h{0:X1}{1:X1}", Chr(ReceiveBuffer(0)), Chr(ReceiveBuffer(1)))) <> PROJECT_ID) Then
                        ' The first two characters are the hex digits of the project ID. For
                        ' example, "A" and "6" become "&hA6", which equals PROJECT_ID.
                        Exit Sub
                    End If

                    ' AdapterType is the low three bits of the project flags.
                    ParseStructureData(ReceiveBuffer, Config, Marshal.SizeOf(GetType(sConfig)))
                    AdapterType = Config.ProjectId.Flags And 7
                    ConfigReceived = True
                    RaiseEvent ConfigUpdateReceived(Config)

                ElseIf (MessageLength = (2 * (Marshal.SizeOf(GetType(sProjectInfo))))) Then
                    'Valid Packet Size
                    'If it isn't mini, reject it
                    If (CByte(String.Format("&h{0:X1}{1:X1}", Chr(ReceiveBuffer(0)), Chr(ReceiveBuffer(1)))) <> PROJECT_ID) Then
                        Exit Sub
                    End If

                    ' A short reply carries only the project info. Config is zeroed first so that
                    ' no fields from an earlier full reply survive.
                    InitializeStructureWithValue(Config, 0, Marshal.SizeOf(GetType(sConfig)))
                    ParseStructureData(ReceiveBuffer, Config.ProjectId, Marshal.SizeOf(GetType(sProjectInfo)))
                    AdapterType = Config.ProjectId.Flags And 7
                    ConfigReceived = True

                    ' Bit 6 of the project flags reports that an update is wanted.
                    ' CheckForFirmwareUpdate tests the same bit to flash straight away.
                    If ((Config.ProjectId.Flags >> 6) And 1) > 0 Then
                        RaiseEvent FirmwareUpdateAvailable()
                    End If

                End If

            ' A status reply of the wrong length is dropped, and a config request is sent in its
            ' place.
            Case sInstruction.CMD_GET_STATUS
                'Expecting a status message

                If MessageLength = (2 * (Marshal.SizeOf(GetType(sStatus)))) Then
                    'Valid Packet Size
                    ParseStructureData(ReceiveBuffer, Config.Status, Marshal.SizeOf(GetType(sStatus)))
                    RaiseEvent StatusUpdateReceived(Config.Status)

                Else
                    'Some other messages packet, invalid, request the Config
                    VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
                    'Intentionally drop the message entirely
                    Exit Sub
                End If

            ' The alias acknowledgement asks for the config again so the new alias is shown.
            Case sInstruction.CMD_SET_ALIAS
                VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)

        End Select

    End Sub

    Public Sub SetToPosition1()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_POSITION1, Nothing, 0)
    End Sub
    Public Sub SetToPosition2()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_POSITION2, Nothing, 0)
    End Sub
    Public Sub EnableAutomaticSwitchFunction(ByVal IsEnabled As Boolean)
        Dim IsEnabledByte As Byte
        If IsEnabled Then
            IsEnabledByte = &H1
            VcpInterface.SendBinaryCommand(sInstruction.CMD_ENABLE_AUTO_SWITCH, IsEnabledByte, Marshal.SizeOf(IsEnabledByte))
        Else
            IsEnabledByte = &H0
            VcpInterface.SendBinaryCommand(sInstruction.CMD_ENABLE_AUTO_SWITCH, IsEnabledByte, Marshal.SizeOf(IsEnabledByte))
        End If
    End Sub
    Public Sub SetSwitchInterval(ByVal SwitchInterval As UInt32)
        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_AUTO_SWITCH_INTERVAL, SwitchInterval, Marshal.SizeOf(SwitchInterval))
    End Sub

    ''' <summary>
    ''' If flag bit 6 is set, the unit is flashed at once. Otherwise a background check against the
    ''' server starts.
    ''' </summary>
    Public Sub CheckForFirmwareUpdate()
        Dim requestedFirmwareVersionProjectId As Byte = Config.ProjectId.ProjectId
        ' The sub ID is flag bits 0 to 2, and the revision is bits 3 to 5.
        Dim requestedFirmwareVersionProjectSubId As Byte = Config.ProjectId.Flags And &H7
        Dim requestedFirmwareVersionProjectRev As Byte = (Config.ProjectId.Flags >> &H3) And &H7

        If ((Config.ProjectId.Flags >> 6) And 1) > 0 Then
            ApplicationFirmwareUpdateFromServer(requestedFirmwareVersionProjectId, requestedFirmwareVersionProjectSubId, requestedFirmwareVersionProjectRev)
        Else
            'Now Get the firmware revision from the local file system
            Dim FirmwareYear As UInt16 = Config.ProjectId.FirmwareDateCode And &HFFF
            ' FirmwareDateCode packs three fields: bits 0 to 11, bits 12 to 15, and bits 16 to 20.
            Dim FirmwareMonth As Byte = (Config.ProjectId.FirmwareDateCode >> 12) And &HF
            Dim FirmwareDay As Byte = (Config.ProjectId.FirmwareDateCode >> 16) And &H1F

            ' The result is always 12 characters: 4 + 2 + 2 digits, then two hex digits of project
            ' ID, then one each of sub ID and revision. For example, fields 2118, 5 and 3 with IDs
            ' &HA6, 1 and 2 give "21180503A612".
            Dim FirmwareVersionString As String = FirmwareYear.ToString("d4", ci) + FirmwareMonth.ToString("d2", ci) + FirmwareDay.ToString("d2", ci) + requestedFirmwareVersionProjectId.ToString("X2", ci) + requestedFirmwareVersionProjectSubId.ToString("X1", ci) + requestedFirmwareVersionProjectRev.ToString("X1", ci)

            'See if we need to update from a firmware server on the internet
            CheckServerForFirmwareUpdate(FirmwareVersionString)
        End If
    End Sub

    ''' <summary>
    ''' Runs every 500 ms on a thread-pool thread. It asks for the config until one arrives, then
    ''' asks for status.
    ''' </summary>
    Private Sub PollStatusTimerTick(Sender As Object, e As EventArgs) Handles PollStatusTimer.Elapsed

        'Prevent polling while firmware update is in progress
        If FirmwareUpdateInProgress Then
            Exit Sub
        End If

        'Expended to also call for the configuration if the configuration has not yet been received from the I/F Adapter.
        If (ConfigReceived = False) Then
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
        Else
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_STATUS, Nothing, 0)
        End If

    End Sub

    Public Function GetAdapterVcpPortName() As String
        Return VcpInterface.GetPortName
    End Function

    Public Function IsConnected() As Boolean
        Return (VcpInterface IsNot Nothing AndAlso VcpInterface.IsConnected)
    End Function

    Public Function Connect(ByVal ComPort As String) As Boolean
        Dim success As Boolean = False

        ForcedClose = False

        If IsNothing(FirmwareUpdateCheckBackgroundWorker) Then
            'add a firmware download manager for the server checks.
            FirmwareUpdateCheckBackgroundWorker = New BackgroundWorker
        End If

        ' CancelAsync throws unless WorkerSupportsCancellation is True, and that is set only when
        ' a check is started.
        If FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation Then
            FirmwareUpdateCheckBackgroundWorker.CancelAsync()
        End If

        If (VcpInterface Is Nothing) Then
            VcpInterface = New SelveniaAccessorySerialInterface
        End If

        Try
            VcpInterface.Connect(ComPort)

            success = True

            If (PollStatusTimer Is Nothing) Then
                PollStatusTimer = New System.Timers.Timer()
            End If

            PollStatusTimer.Interval = 500
            PollStatusTimer.Enabled = True

        Catch ex As Exception
            ' On failure the polling timer is not started and False is returned. Any call on
            ' VcpInterface then fails until the next successful Connect.
            VcpInterface = Nothing
        End Try

        ' Each connection gets its own firmware check and a fresh config request.
        FirmwareCheckIndex = 0
        ConfigReceived = False


        Return success

    End Function

    Public Sub Identify()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_AUDIO_IDENTIFY, Nothing, 0)
    End Sub

    Public Sub SetAlias(ByVal NewAliasString As String)
        Dim NewAliasData As IfAdapterInterfaceClass.sNewAlias
        ' The alias is always 32 bytes. Longer text is cut to its first 32 characters, and shorter
        ' text leaves the rest as zeros.
        ReDim NewAliasData.NewAlias(31)

        If (NewAliasString.Length > NewAliasData.NewAlias.Length) Then
            NewAliasString = NewAliasString.Substring(0, NewAliasData.NewAlias.Length)
        End If

        Dim Index As Short = 0
        For Each CurrentCharacter As String In NewAliasString
            NewAliasData.NewAlias(Index) = Asc(CurrentCharacter)
            Index += 1
        Next

        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_ALIAS, NewAliasData, Marshal.SizeOf(NewAliasData))

    End Sub

    Public Sub EnterBootloader()

        VcpInterface.SendBinaryCommand(sInstruction.CMD_ENTER_LOADER, Nothing, 0)

    End Sub

    Private Sub ExitBootloader()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_EXIT_LOADER, Nothing, 0)
    End Sub

    Private Sub BootloaderPrepareFlashSectors()

        SendBinaryCommandWithRetry(sInstruction.CMD_PREPARE_SECTORS, Nothing, 0, PrepareFlashCommandSuccess)

    End Sub

    Public Sub CloseComm()

        'shut down background worker if used
        If IsNothing(FirmwareUpdateCheckBackgroundWorker) = False Then
            If FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation Then
                FirmwareUpdateCheckBackgroundWorker.CancelAsync()
            End If
        End If

        If (VcpInterface IsNot Nothing AndAlso VcpInterface.IsConnected) Then
            Try
                VcpInterface.Close()
            Catch ex As Exception
            End Try

        End If

        ' The timer is disabled first, because setting it to Nothing does not stop it from firing.
        If IsNothing(PollStatusTimer) = False Then PollStatusTimer.Enabled = False
        PollStatusTimer = Nothing
        MessageRetryTimer = Nothing
        VcpInterface = Nothing
        FirmwareUpdateCheckBackgroundWorker = Nothing
        ' This ends any SendBinaryCommandWithRetry that is still waiting, such as one in the
        ' middle of a flash.
        ForcedClose = True
        RaiseEvent DeviceDisconnected(Me)

    End Sub

End Class
