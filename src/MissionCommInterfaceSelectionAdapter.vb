' Drives one serial-attached adapter over a command/reply protocol. Commands go out through the
' VcpInterface object, and replies come back into ProcessAdapterReceiveBuffer, which stores them
' in Config and sets per-command success flags. Connect must be called first: it starts a 500 ms
' poll that asks for the config until one is parsed, and for status after that. Blocking helpers
' wait by looping with Application.DoEvents until the receive handler sets the flag they watch.
' Firmware checking compares a string built from the config with a hex file read on a background
' worker. When the device reports bootloader mode, CheckForFirmwareUpdate programs the flash page
' by page instead.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class MissionCommInterfaceSelectionAdapter
    Public Const PROJECT_ID As Byte = &HA6
    Public Const MISSION_COMM_INTERFACE_SELECTION_ADAPTER_TYPE As Integer = &H2
    ''' <summary>
    ''' Holds the low three bits of the reported project flags once a config or bootloader reply is
    ''' parsed. It stays -1 until then, and GetAdapterType returns -1 if its config request times
    ''' out.
    ''' </summary>
    Private AdapterType As SByte = -1

    ''' <summary>
    ''' The sequential Pack 1 layouts let Marshal.SizeOf give exact byte counts. This two-byte form
    ''' is the short answer to CMD_GET_CONFIG, and its size (2 bytes, 4 received characters) is how
    ''' the receive handler recognises that case.
    ''' </summary>
    <Serializable>
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Public Structure sProjectInfo
        Dim ProjectId As Byte
        Dim Flags As Byte
    End Structure

    ''' <summary>
    ''' FirmwareDateCode holds the year in bits 0–11, the month in bits 12–15 and the day in bits
    ''' 16–20, as CheckForFirmwareUpdate unpacks it. The structure is 6 bytes.
    ''' </summary>
    <Serializable>
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Public Structure sProjectInfoWithFirmwareDateCode
        Dim ProjectId As Byte
        Dim Flags As Byte
        Dim FirmwareDateCode As UInt32
    End Structure

    ''' <summary>
    ''' Nested in sConfig: 17 bytes of IP configuration plus two 6-byte arrays, 29 bytes in all. The
    ''' SizeConst values are what make Marshal.SizeOf count the arrays inline.
    ''' </summary>
    <Serializable>
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Public Structure sNetworkInformation
        Dim IpConfiguration As sIpConfiguration
        <MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst:=6)> Dim WifiMacAddress() As Byte
        <MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst:=6)> Dim BluetoothMacAddress() As Byte
    End Structure

    <Serializable>
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Public Structure sIpConfiguration
        Dim IpFlags As Byte
        <MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst:=4)> Dim IpAddress() As Byte
        <MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst:=4)> Dim SubnetMask() As Byte
        <MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst:=4)> Dim Gateway() As Byte
        <MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst:=4)> Dim Dns() As Byte
    End Structure

    <Serializable>
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Public Structure sStatus
        Dim InterfaceConfiguration As SByte
    End Structure


    <Serializable>
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Public Structure sWifiInfo
        Dim Flags As Byte
        Dim Rssi As SByte
        <MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst:=33)> Dim ConnectedSsid() As Byte
    End Structure

    <Serializable>
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Public Structure sHsv
        Dim Hue As Byte
        Dim Saturation As Byte
        Dim Value As Byte
    End Structure

    ''' <summary>
    ''' The full reply to CMD_GET_CONFIG is 6 + 29 + 35 + 32 + 3 + 1 = 106 bytes, so it arrives as
    ''' 212 characters. Adding or resizing any field changes the length the receive handler accepts.
    ''' </summary>
    <Serializable>
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Public Structure sConfig
        Dim ProjectId As sProjectInfoWithFirmwareDateCode
        Dim NetworkConfiguration As sNetworkInformation
        Dim WifiInfo As sWifiInfo
        <MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst:=32)> Dim DeviceAlias() As Byte
        Dim UnitIdColor As sHsv
        Dim Status As sStatus
    End Structure

    <Serializable>
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Public Structure sNewAlias
        <MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst:=32)> Dim NewAlias() As Byte
    End Structure

    ''' <summary>
    ''' Members without a value follow the one before them. So CMD_PROGRAM_PAGE is &amp;H21,
    ''' CMD_EXIT_LOADER &amp;H22, CMD_GET_STATUS &amp;H31, and so on through
    ''' CMD_SET_TO_ETHERNET_INTERFACE at &amp;H34, with CMD_AUDIO_IDENTIFY at &amp;H40.
    ''' </summary>
    Private Enum sInstruction As Integer
        CMD_ENTER_LOADER = &H20
        CMD_PROGRAM_PAGE
        CMD_EXIT_LOADER
        CMD_PREPARE_SECTORS = &H25
        CMD_GET_CONFIG = &H30
        CMD_GET_STATUS
        CMD_DISCONNECT_INTERFACES
        CMD_SET_TO_SERIAL_INTERFACE
        CMD_SET_TO_ETHERNET_INTERFACE
        CMD_SET_ALIAS = &H3F
        CMD_AUDIO_IDENTIFY
    End Enum
#Region " Supporting Structure Types"
    ''' <summary>
    ''' FlashSize (&amp;H20000, 131072 bytes) sizes the buffer the hex file is parsed into. Buffer
    ''' index 0 stands for device address ProcessFlashStartAddressOffset, and FirmwareStringAddress
    ''' is an index into that buffer, not a device address.
    ''' </summary>
    Private FlashSize As Integer = &H20000
    Private ProcessFlashStartAddressOffset As Integer = STM32_STARTING_FLASH_ADDRESS
    Private NewApplicationCodeAddress As Integer = Stm32F0NewApplicationCodeAddress
    Private FirmwareStringAddress As Integer = &HA000

    <Serializable>
    <StructLayoutAttribute(LayoutKind.Sequential, Pack:=1)> Public Structure sFlashReadPacket
        Dim Address As UInt32
        <MarshalAsAttribute(UnmanagedType.ByValArray, SizeConst:=64)> Dim Buffer() As Byte
    End Structure

#End Region

#Region "Events"
    Public Event DeviceConnected(ByRef sender As MissionCommInterfaceSelectionAdapter)
    Public Event DeviceDisconnected(ByRef sender As MissionCommInterfaceSelectionAdapter)
    Public Event ConfigUpdateReceived(ByRef ConfigUpdate As sConfig)
    Public Event StatusUpdateReceived(ByRef StatusUpdate As sStatus)
    Public Event FirmwareUpdateEventStatus(UpdateEvent As String, UpdateProgresBarValue As Integer)
    Public Event FirmwareUpdateAvailable()
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Each success flag is set by ProcessAdapterReceiveBuffer when the matching acknowledgement
    ''' arrives. It is passed by reference to SendBinaryCommandWithRetry, which clears it before
    ''' sending and waits for it.
    ''' </summary>
    Dim PrepareFlashCommandSuccess As Boolean = False
    Private WithEvents PollStatusTimer As Timers.Timer
    Dim ProgramPageCommandSuccess As Boolean = False
    Dim ExitBootloaderCommandSuccess As Boolean = False
    ''' <summary>
    ''' Raised by the retry timer, and consumed by the send loop each time it resends.
    ''' </summary>
    Dim RetrySerialCommunicationAction As Boolean = False
    ''' <summary>
    ''' Set by CloseComm and cleared by Connect. While set, it ends any blocking retry wait and the
    ''' programming loop.
    ''' </summary>
    Dim ForcedClose As Boolean = False
    Dim FirmwareUpdateInProgress As Boolean = False
    Dim FirmwareUpdateExists As Boolean = False
    ''' <summary>
    ''' Counts server checks started on this connection. Connect resets it, so at most one check
    ''' runs per connection.
    ''' </summary>
    Dim FirmwareCheckIndex As SByte = 0
    Private WithEvents MessageRetryTimer As Timers.Timer
    Private WithEvents VcpInterface As SelveniaAccessorySerialInterface
    Private WithEvents FirmwareUpdateCheckBackgroundWorker As System.ComponentModel.BackgroundWorker
#End Region

#Region "Properties and Public Variables"
    ''' <summary>
    ''' Overwritten by each parsed config reply. Status replies write only Config.Status.
    ''' </summary>
    Public Config As sConfig
#End Region

#Region "Private Variables"
    Private ConfigReceived As Boolean = False
#End Region
#Region "Public Functions"
    ''' <summary>
    ''' With a cached config, returns its alias at once. Otherwise it sends one request and waits up
    ''' to 51 rounds of a 5 ms sleep plus DoEvents, about a quarter second, for the receive handler
    ''' to set ConfigReceived; it returns an empty string on timeout. PollFromScratch forces a new
    ''' request even when a config is cached.
    ''' </summary>
    Public Function GetDeviceAlias(Optional PollFromScratch As Boolean = False) As String
        Dim ReturnString As String = ""
        If PollFromScratch Then
            ConfigReceived = False
        End If

        If Not ConfigReceived Then
            'Request the config
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
            For timeout As Integer = 0 To 50
                System.Threading.Thread.Sleep(5)
                Application.DoEvents()
                If ConfigReceived Then
                    ReturnString = VariousGlobalFunctionsAndSuch.BytestoSanitizedString(Config.DeviceAlias)
                    Exit For
                End If
            Next
        Else
            ReturnString = VariousGlobalFunctionsAndSuch.BytestoSanitizedString(Config.DeviceAlias)
        End If
        Return ReturnString
    End Function


    ''' <summary>
    ''' Clears ConfigReceived first so an older reply cannot count, then waits the same roughly 255
    ''' ms. Returns 0 if the reply arrives and -1 on timeout.
    ''' </summary>
    Private Function RefreshConfig() As SByte
        Dim ReturnValue As SByte = -1

        ConfigReceived = False
        'Request the config
        VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
        For timeout As Integer = 0 To 50
            System.Threading.Thread.Sleep(5)
            Application.DoEvents()
            If ConfigReceived Then
                ReturnValue = 0 'It succeeded
                Exit For
            End If
        Next

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Requests the config only when none is cached; on timeout, AdapterType keeps its previous
    ''' value.
    ''' </summary>
    Public Function GetAdapterType() As SByte
        If Not ConfigReceived Then
            RefreshConfig()
        End If

        Return AdapterType
    End Function

    ''' <summary>
    ''' Parses the server's hex file for these ids into a FlashSize buffer, then reads 12 bytes from
    ''' index FirmwareStringAddress as characters. Any exception yields twelve '0' characters, so
    ''' the comparison still gets a 12-character string. An empty string comes back only when
    ''' FlashSize is 0.
    ''' </summary>
    Private Function GetFirmwareVersionFromServer(ProjectId As Byte, ProjectSubId As Byte, Revision As Byte) As String
        Dim ReturnFirmwareString As String = ""
        Dim HexFileContents() As Byte
        Dim LoopIndex As Integer

        If FlashSize = 0 Then
            Return ReturnFirmwareString
        End If

        ReDim HexFileContents(0 To FlashSize - 1)

        Try
            VariousGlobalFunctionsAndSuch.GetHexFileAndParseToBuffer(ProjectId, ProjectSubId, Revision, HexFileContents, ProcessFlashStartAddressOffset)
            For LoopIndex = 0 To 11
                ReturnFirmwareString = ReturnFirmwareString & Chr(HexFileContents(LoopIndex + FirmwareStringAddress))
            Next
        Catch
            ReturnFirmwareString = "000000000000"
        End Try

        Return ReturnFirmwareString
    End Function

    ''' <summary>
    ''' Runs on the worker's thread. The argument is the 12-character string from
    ''' CheckForFirmwareUpdate: characters 0–7 are the date, 8–9 the project id in hex, 10 the sub
    ''' id and 11 the revision. For example, a trailing "A621" gives project &amp;HA6, sub 2,
    ''' revision 1. Those ids select the server file whose embedded string is compared with the
    ''' device's string.
    ''' </summary>
    Private Sub FirmwareCheckBackgroundWorker_WorkerDoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles FirmwareUpdateCheckBackgroundWorker.DoWork
        Dim UpdateAvailable As Boolean = False
        Dim ServerFirmware As String = e.Argument
        Dim ProjectId As Byte
        Dim SubProjectId As Byte
        Dim ProjectRevision As Byte

        ProjectId = CByte("&h" & ServerFirmware.Substring(8, 2))
        SubProjectId = CByte("&h" & ServerFirmware.Substring(10, 1))
        ProjectRevision = CByte("&h" & ServerFirmware.Substring(11, 1))

        If VariousGlobalFunctionsAndSuch.CompareFirmwareToServerVersion(GetFirmwareVersionFromServer(ProjectId, SubProjectId, ProjectRevision), ServerFirmware) Then
            UpdateAvailable = True
        End If

        e.Result = UpdateAvailable
    End Sub

    ''' <summary>
    ''' Runs when the worker finishes. It stores the result and raises FirmwareUpdateAvailable only
    ''' when an update was found.
    ''' </summary>
    Private Sub FirmwareCheckBackgroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles FirmwareUpdateCheckBackgroundWorker.RunWorkerCompleted
        Dim Result As Boolean = e.Result

        FirmwareUpdateExists = Result
        If FirmwareUpdateExists Then
            RaiseEvent FirmwareUpdateAvailable()
        End If
    End Sub
    ''' <summary>
    ''' Allows one check per connection. FirmwareCheckIndex is counted up before the length test, so
    ''' even a string shorter than 12 characters uses up the attempt until Connect resets it. The
    ''' worker is created in Connect, which must run first.
    ''' </summary>
    Private Sub CheckServerForFirmwareUpdate(FirmwareVersionString As String)
        'Check to see if this request has already been made
        If FirmwareCheckIndex > 0 Then
            Exit Sub
        End If

        If Not FirmwareUpdateCheckBackgroundWorker.IsBusy Then
            FirmwareCheckIndex += 1
            If Not (FirmwareVersionString.Length < 12) Then
                FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation = True
                FirmwareUpdateCheckBackgroundWorker.RunWorkerAsync(FirmwareVersionString)
            Else
                FirmwareUpdateExists = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Reuses or creates the timer and arms it at 1500 ms. Timers.Timer repeats by default, so it
    ''' raises the retry flag every interval until it is disabled.
    ''' </summary>
    Private Sub EnableMessageRetryTimer()
        If IsNothing(MessageRetryTimer) Then
            MessageRetryTimer = New Timers.Timer
        End If

        MessageRetryTimer.Interval = 1500
        MessageRetryTimer.Enabled = True
    End Sub


    Private Sub MessageRetryTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MessageRetryTimer.Elapsed
        ' Tells SendBinaryCommandWithRetry to send its command again.
        RetrySerialCommunicationAction = True
    End Sub

    ''' <summary>
    ''' Blocks the caller until FlagToCompareWith becomes True. The first pass sends at once because
    ''' RetrySerialCommunicationAction starts True; after that, the command is resent only when the
    ''' retry timer fires, every 1500 ms. The flag must be a field that ProcessAdapterReceiveBuffer
    ''' sets, since that and ForcedClose are the only things that end the wait. If the port is
    ''' already closed, it returns without sending.
    ''' </summary>
    Private Sub SendBinaryCommandWithRetry(Command As Byte, ByRef Data As Object, Size As UInt32, ByRef FlagToCompareWith As Boolean)
        If ForcedClose Then
            Exit Sub
        End If
        RetrySerialCommunicationAction = True
        ' Cleared here so an acknowledgement left over from an earlier command cannot end this
        ' wait early.
        FlagToCompareWith = False
        EnableMessageRetryTimer()
        Do Until FlagToCompareWith
            If RetrySerialCommunicationAction Then
                RetrySerialCommunicationAction = False
                VcpInterface.SendBinaryCommand(Command, Data, Size)
            End If
            Application.DoEvents()
            If ForcedClose Then
                FlagToCompareWith = True
            End If
        Loop
        'Disable the retry timer
        If MessageRetryTimer IsNot Nothing Then MessageRetryTimer.Enabled = False

        'Clear the timer
        MessageRetryTimer = Nothing
    End Sub

    ''' <summary>
    ''' Programs the application area of a device that is already in bootloader mode. The steps run
    ''' in order: parse the hex file, prepare the sectors (blocking until acknowledged), send each
    ''' page with retry, then exit the loader. FirmwareUpdateInProgress blocks reentry and pauses
    ''' the status poll until the end.
    ''' </summary>
    Private Sub ApplicationFirmwareUpdateFromServer(ProjectId As Byte, ProjectSubId As Byte, Revision As Byte)
        If FirmwareUpdateInProgress Then
            Exit Sub
        End If

        FirmwareUpdateInProgress = True

        Dim ProgressPercentage As Integer = 0
        Dim HexFileContents() As Byte
        'Get the file from the server
        RaiseEvent FirmwareUpdateEventStatus("Serial Download: Preparing File...", ProgressPercentage)
        ReDim HexFileContents(0 To FlashSize - 1)

        Try
            VariousGlobalFunctionsAndSuch.GetHexFileAndParseToBuffer(ProjectId, ProjectSubId, Revision, HexFileContents, ProcessFlashStartAddressOffset)
        Catch
            ' A failed download ends the update here. The board stays in its bootloader, and
            ' polling and a later update can go on.
            FirmwareUpdateInProgress = False
            Exit Sub
        End Try
        'Prepare the flash sectors
        BootloaderPrepareFlashSectors()

        ' The range in device addresses runs from flash start plus NewApplicationCodeAddress up to
        ' flash start plus FlashSize. Flash below the application start is not written.
        Dim CurrentWriteFlashPacket As New sFlashReadPacket With {.Buffer = New Byte(0 To PACKET_SIZE - 1) {}}
        Dim BytesToWriteInThisPacket As UInt32 = PACKET_SIZE
        Dim AddressToWriteFrom As UInt32 = ProcessFlashStartAddressOffset + NewApplicationCodeAddress
        Dim EndOfAddressRange As UInt32 = ProcessFlashStartAddressOffset + FlashSize

        ' A close of the port (ForcedClose) ends programming.
        Do Until AddressToWriteFrom >= EndOfAddressRange Or ForcedClose

            'Copy the first 64 bytes (maybe less) from HexFileContents into the CurrentWriteFlashPacket
            CurrentWriteFlashPacket.Address = AddressToWriteFrom
            ' Clamps the last packet to what remains. For example, with 40 bytes left and a larger
            ' full size, 40 bytes are copied.
            If (EndOfAddressRange - AddressToWriteFrom) < BytesToWriteInThisPacket Then
                BytesToWriteInThisPacket = (EndOfAddressRange - AddressToWriteFrom)
            End If
            ' The buffer index is the device address minus the flash start, matching how the hex
            ' file was parsed into HexFileContents.
            Buffer.BlockCopy(HexFileContents, CurrentWriteFlashPacket.Address - ProcessFlashStartAddressOffset, CurrentWriteFlashPacket.Buffer, 0, BytesToWriteInThisPacket)

            ' Packets that are all &HFF are not sent, because erased flash already reads &HFF; the
            ' address still advances.
            If Not VariousGlobalFunctionsAndSuch.IsAnAllFFFirmwarePacket(CurrentWriteFlashPacket.Buffer, BytesToWriteInThisPacket) Then
                'Construct and send the packet to the device
                'Check the packet for complication characters, if present, change the size of the bytes to write
                If VariousGlobalFunctionsAndSuch.ChecksumComplicationCharactersPresent(sInstruction.CMD_PROGRAM_PAGE, CurrentWriteFlashPacket, (Marshal.SizeOf(CurrentWriteFlashPacket.Address) + BytesToWriteInThisPacket)) Then
                    ' When the encoded packet would contain characters the protocol treats
                    ' specially, the size is halved (64 becomes 32). The same address is then
                    ' retried on the next pass, with nothing sent and the address unchanged.
                    BytesToWriteInThisPacket /= 2
                Else

                    ' Blocks until the device acknowledges this page. Only then does the address
                    ' advance and the size return to full.
                    SendBinaryCommandWithRetry(sInstruction.CMD_PROGRAM_PAGE, CurrentWriteFlashPacket, (Marshal.SizeOf(CurrentWriteFlashPacket.Address) + BytesToWriteInThisPacket), ProgramPageCommandSuccess)
                    'Increment the AddressToWriteFrom by the number of bytes written in the previous packet
                    AddressToWriteFrom += BytesToWriteInThisPacket
                    BytesToWriteInThisPacket = PACKET_SIZE
                End If
            Else
                'If it was all FFs, then we just skip sending it.  It is already erased.
                AddressToWriteFrom += BytesToWriteInThisPacket
                BytesToWriteInThisPacket = PACKET_SIZE
            End If

            'Tell the user where the firmware update is at
            ProgressPercentage = ((AddressToWriteFrom - ProcessFlashStartAddressOffset) / (EndOfAddressRange - ProcessFlashStartAddressOffset)) * 100
            ' The percentage is measured from the flash start, not the application start, so it
            ' begins above 0 when NewApplicationCodeAddress is nonzero. An address at the midpoint
            ' of flash reports 50.
            RaiseEvent FirmwareUpdateEventStatus("Address: 0x" & AddressToWriteFrom.ToString("X8", VariousGlobalFunctionsAndSuch.ci), ProgressPercentage)
            ' Lets the UI handle the progress event, and lets a CloseComm set ForcedClose, which
            ' the loop condition then sees.
            Application.DoEvents()
            'End of loop, move on to the next address
        Loop

        'End the firmware update
        If Not ForcedClose Then ExitBootloader()
        ' Cleared both after normal completion and after a forced close, so polling resumes and a
        ' later update can start.
        FirmwareUpdateInProgress = False
    End Sub

    ''' <summary>
    ''' Handles each message decoded by VcpInterface. Data arrives as ASCII hex, two characters per
    ''' byte, which is why lengths are compared with twice the structure size. Acknowledgements only
    ''' set the flags that the blocking waits watch.
    ''' </summary>
    Private Sub ProcessAdapterReceiveBuffer(ByVal Command As Byte, ByRef ReceiveBuffer() As Byte, MessageLength As UInt16) Handles VcpInterface.IxtetroStyleUnitMessageReceived
        Select Case Command
            Case sInstruction.CMD_PROGRAM_PAGE
                ProgramPageCommandSuccess = True
            Case sInstruction.CMD_PREPARE_SECTORS
                PrepareFlashCommandSuccess = True
            Case sInstruction.CMD_EXIT_LOADER
                ExitBootloaderCommandSuccess = True
            Case sInstruction.CMD_GET_CONFIG

                ' 212 characters means a full 106-byte config. 4 characters means the two-byte
                ' project info that the bootloader answers with.
                If MessageLength = (2 * Marshal.SizeOf(GetType(sConfig))) Then
                    ' The first two characters are read as a hex byte and must equal PROJECT_ID
                    ' (&HA6). Otherwise the reply is ignored and ConfigReceived stays False.
                    If (CByte(String.Format("&h{0:X1}{1:X1}", Chr(ReceiveBuffer(0)), Chr(ReceiveBuffer(1)))) <> PROJECT_ID) Then
                        'This cannot be handled by this object. This should not show up here, however.
                        Exit Sub
                    End If

                    VariousGlobalFunctionsAndSuch.ParseStructureData(ReceiveBuffer, Config, Marshal.SizeOf(GetType(sConfig)))
                    ' The low three flag bits are the adapter type; CheckForFirmwareUpdate reads
                    ' the same bits as the sub-project id.
                    AdapterType = (Config.ProjectId.Flags And &H7)

                    ConfigReceived = True
                    RaiseEvent ConfigUpdateReceived(Config)
                ElseIf MessageLength = (2 * Marshal.SizeOf(GetType(sProjectInfo))) Then 'The device is still in bootloader mode
                    If (CByte(String.Format("&h{0:X1}{1:X1}", Chr(ReceiveBuffer(0)), Chr(ReceiveBuffer(1)))) <> PROJECT_ID) Then
                        'This cannot be handled by this object. This should not show up here, however.
                        Exit Sub
                    End If

                    ' Config is zeroed first so fields the bootloader does not send, such as
                    ' FirmwareDateCode and the alias, don't keep values from an earlier reply.
                    VariousGlobalFunctionsAndSuch.InitializeStructureWithValue(Config, 0, Marshal.SizeOf(GetType(sConfig)))
                    VariousGlobalFunctionsAndSuch.ParseStructureData(ReceiveBuffer, Config.ProjectId, Marshal.SizeOf(GetType(sProjectInfo)))
                    AdapterType = (Config.ProjectId.Flags And &H7)
                    ConfigReceived = True
                    ' Bit 6 of the flags marks bootloader mode; for example, flags &H42 mean
                    ' bootloading with type 2. The event invites the caller to run
                    ' CheckForFirmwareUpdate, which will then program the device.
                    Dim Bootloading As Boolean = (((Config.ProjectId.Flags >> 6) And &H1) > 0)

                    If Bootloading Then
                        'Fire the "Update Available Event"
                        RaiseEvent FirmwareUpdateAvailable()
                    End If

                End If
            Case sInstruction.CMD_GET_STATUS
                If MessageLength = (2 * Marshal.SizeOf(GetType(sStatus))) Then

                    ' Only Config.Status changes; the rest of Config keeps the last full config.
                    VariousGlobalFunctionsAndSuch.ParseStructureData(ReceiveBuffer, Config.Status, Marshal.SizeOf(GetType(sStatus)))

                    RaiseEvent StatusUpdateReceived(Config.Status)

                End If
            Case sInstruction.CMD_SET_ALIAS
                ' An alias acknowledgement triggers a config re-read so Config.DeviceAlias catches
                ' up. ConfigReceived is not cleared, so GetDeviceAlias can return the previous
                ' alias until that reply arrives.
                VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
        End Select
    End Sub

    ''' <summary>
    ''' These commands are sent once with no payload and without waiting. A reply with this code is
    ''' not matched by any case in ProcessAdapterReceiveBuffer.
    ''' </summary>
    Public Sub DisconnectCommInterfaces()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_DISCONNECT_INTERFACES, Nothing, 0)
    End Sub

    Public Sub SerialInterfaceFocus()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_TO_SERIAL_INTERFACE, Nothing, 0)
    End Sub

    Public Sub EthernetInterfaceFocus()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_TO_ETHERNET_INTERFACE, Nothing, 0)
    End Sub
    ''' <summary>
    ''' Reads Config, so it needs a parsed reply first. Flag bits 0–2 give the sub id and bits 3–5
    ''' the revision. In bootloader mode it programs the device synchronously; otherwise it builds
    ''' the version string and starts the background server check.
    ''' </summary>
    Public Sub CheckForFirmwareUpdate()
        Dim ProjectId As Byte
        Dim SubProjectID As Byte
        Dim ProjectRevision As Byte
        Dim FirmwareCompleteString As String

        ProjectId = Config.ProjectId.ProjectId
        SubProjectID = (Config.ProjectId.Flags) And &H7
        ProjectRevision = ((Config.ProjectId.Flags >> 3) And &H7)

        'Get the firmware revision
        If ((Config.ProjectId.Flags >> 6) And &H1) > 0 Then
            'Update
            ApplicationFirmwareUpdateFromServer(ProjectId, SubProjectID, ProjectRevision)
        Else
            'Not Bootloading
            'Construct the string to pass to the server
            Dim Year As UInt16 = (Config.ProjectId.FirmwareDateCode And &HFFF)
            Dim Month As Byte = (Config.ProjectId.FirmwareDateCode >> 12 And &HF)
            Dim Day As Byte = (Config.ProjectId.FirmwareDateCode >> 16 And &H1F)
            ' The string is a four-digit year, two-digit month and day, two hex digits of project
            ' id, and one hex digit each for sub id and revision, 12 characters in all. This
            ' matches the substrings DoWork reads, and each single-digit field fits because it is
            ' masked to 3 bits.
            FirmwareCompleteString = Year.ToString("d4", VariousGlobalFunctionsAndSuch.ci) & Month.ToString("d2", VariousGlobalFunctionsAndSuch.ci) & Day.ToString("d2", VariousGlobalFunctionsAndSuch.ci) & ProjectId.ToString("X2", VariousGlobalFunctionsAndSuch.ci) & SubProjectID.ToString("X1", VariousGlobalFunctionsAndSuch.ci) & ProjectRevision.ToString("X1", VariousGlobalFunctionsAndSuch.ci)
            CheckServerForFirmwareUpdate(FirmwareCompleteString)

        End If
    End Sub

    Public Function GetAdapterVcpPortName() As String
        Return VcpInterface.GetPortName()
    End Function

    Public Function IsConnected() As Boolean
        ' VcpInterface is Nothing after CloseComm or a failed Connect, so it is tested first.
        Return VcpInterface IsNot Nothing AndAlso VcpInterface.IsConnected()
    End Function

    ''' <summary>
    ''' Reuses the existing worker and interface objects and cancels any pending check. On success
    ''' it starts the 500 ms poll timer; on failure it drops VcpInterface and returns False. Either
    ''' way, the check allowance and the config cache are reset, so the next poll asks for a fresh
    ''' config.
    ''' </summary>
    Public Function Connect(ComPort As String) As Boolean
        Dim bResult As Boolean = False
        ForcedClose = False

        If IsNothing(FirmwareUpdateCheckBackgroundWorker) Then
            FirmwareUpdateCheckBackgroundWorker = New System.ComponentModel.BackgroundWorker
        End If

        If FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation Then
            FirmwareUpdateCheckBackgroundWorker.CancelAsync()
        End If

        If VcpInterface Is Nothing Then
            VcpInterface = New SelveniaAccessorySerialInterface
        End If

        Try
            VcpInterface.Connect(ComPort)
            bResult = True

            If PollStatusTimer Is Nothing Then
                PollStatusTimer = New Timers.Timer()
            End If

            PollStatusTimer.Interval = 500
            PollStatusTimer.Enabled = True
        Catch ex As Exception
            VcpInterface = Nothing
        End Try

        FirmwareCheckIndex = 0
        ConfigReceived = False
        Return bResult
    End Function

    Public Sub Identify()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_AUDIO_IDENTIFY, Nothing, 0)
    End Sub
    ''' <summary>
    ''' Copies up to 32 characters, one byte each from Asc, into a zeroed 32-byte array, so shorter
    ''' names leave trailing zeros. The device's acknowledgement makes the receive handler re-read
    ''' the config.
    ''' </summary>
    Public Sub SetAlias(NewAliasString As String)
        Dim NewAlias As IfAdapterInterfaceClass.sNewAlias

        ReDim NewAlias.NewAlias(0 To 31)

        If NewAliasString.Length > NewAlias.NewAlias.Length Then
            'Truncate it to the max string length
            NewAliasString = NewAliasString.Substring(0, NewAlias.NewAlias.Length)
        End If

        Dim LoopIndex As Short = 0
        For Each Character As String In NewAliasString
            NewAlias.NewAlias(LoopIndex) = Asc(Character)
            LoopIndex += 1
        Next

        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_ALIAS, NewAlias, Marshal.SizeOf(NewAlias))
    End Sub


    Public Sub EnterBootloader()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_ENTER_LOADER, Nothing, 0)
    End Sub
#End Region
#Region "Private Members/Functions"
    ''' <summary>
    ''' Sent once without retry, and only after programming ends without a forced close.
    ''' </summary>
    Private Sub ExitBootloader()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_EXIT_LOADER, Nothing, 0)
    End Sub
    ''' <summary>
    ''' Blocks until CMD_PREPARE_SECTORS is acknowledged or the port is closed.
    ''' </summary>
    Private Sub BootloaderPrepareFlashSectors()
        SendBinaryCommandWithRetry(sInstruction.CMD_PREPARE_SECTORS, Nothing, 0, PrepareFlashCommandSuccess)
    End Sub


    ''' <summary>
    ''' Cancels the worker, closes the port and stops the poll timer before dropping the objects.
    ''' Close errors are swallowed so the rest of the cleanup runs. ForcedClose, set near the end,
    ''' makes a retry wait or programming loop still on the call stack stop on its next pass.
    ''' </summary>
    Public Sub CloseComm()
        If Not IsNothing(FirmwareUpdateCheckBackgroundWorker) Then
            If FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation Then
                FirmwareUpdateCheckBackgroundWorker.CancelAsync()
            End If
        End If

        'Check and see if the device is connected.  If so, disconnect it from the device.
        If VcpInterface IsNot Nothing AndAlso VcpInterface.IsConnected Then
            Try
                VcpInterface.Close()
            Catch ex As Exception
                'Probaby placed in a weird state, so we do not want to leave this hanging
            End Try
        End If

        If PollStatusTimer IsNot Nothing Then
            PollStatusTimer.Enabled = False
        End If
        PollStatusTimer = Nothing
        MessageRetryTimer = Nothing
        VcpInterface = Nothing
        FirmwareUpdateCheckBackgroundWorker = Nothing

        ForcedClose = True
        RaiseEvent DeviceDisconnected(Me)
    End Sub

    ''' <summary>
    ''' Fires every 500 ms after Connect and is skipped during programming so poll commands don't
    ''' mix with page packets. Until a config has been parsed it keeps requesting one; after that it
    ''' requests only status.
    ''' </summary>
    Private Sub PollStatusTimerTick(Sender As Object, e As EventArgs) Handles PollStatusTimer.Elapsed
        If FirmwareUpdateInProgress Then
            Exit Sub
        End If

        If Not ConfigReceived Then
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
            Exit Sub
        Else
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_STATUS, Nothing, 0)
        End If
    End Sub
#End Region

End Class
