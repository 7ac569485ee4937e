Imports System.Runtime.InteropServices

Public Class IfAdapterInterfaceClass
    Public Const PROJECT_ID As Byte = &HA7
    Public Const IF_ADAPTER_TYPE As Integer = &H4
    Public Const IF_ATTENUATOR_ADAPTER_TYPE As Integer = &H5

    Public Event DeviceConnected(ByRef sender As IfAdapterInterfaceClass)
    Public Event DeviceDisconnected(ByRef sender As IfAdapterInterfaceClass)
    Public Event StatusUpdateReceived()
    Public Event FirmwareUpdateEventStatus(UpdateEvent As String, UpdateProgresBarValue As Integer)
    Public Event FirmwareUpdateAvailable()

    Private Enum sInstruction
        CMD_ENTER_LOADER = &H20
        CMD_PROGRAM_PAGE = &H21
        CMD_EXIT_LOADER = &H22
        CMD_PREPARE_SECTORS = &H25
        CMD_GET_CONFIG = &H30
        CMD_GET_STATUS = &H31
        CMD_SET_IF_ENABLE_SETTING = &H33
        CMD_SET_10MHz_ENABLE_SETTING = &H34
        CMD_SET_50MHz_ENABLE_SETTING = &H35
        CMD_SET_FREQUENCY = &H36
        CMD_SET_RF_ATTENUATION = &H37
        CMD_SET_ALIAS = &H3F
        CMD_AUDIO_IDENTIFY = &H40
    End Enum

    Dim AdapterType As SByte = -1
    Private FlashSize As Integer = &H20000 'Size of of the flash page in bytes. This will depend on the target Processor type.
    Private ProcessFlashStartAddressOffset As Integer = STM32_STARTING_FLASH_ADDRESS 'Start address of internal flash (0x08000000), for STM32F407VG
    Private NewApplicationCodeAddress As Integer = Stm32F0NewApplicationCodeAddress 'Jump address from end of preloaded bootloader code (at address 0 of flash page) to new application code
    Private FirmwareStringAddress As Integer = &HA000

    Private PrepareFlashCommandSuccess As Boolean = False
    Private ProgramPageCommandSuccess As Boolean = False
    Private ExitBootloaderCommandSuccess As Boolean = False

    Private RetrySerialCommunicationAction As Boolean = False
    Private ForcedClose As Boolean = False
    Private FirmwareUpdateInProgress As Boolean = False
    Private FirmwareUpdateExists As Boolean = False
    Private FirmwareCheckIndex As SByte = 0

    Private ConfigReceived As Boolean = False
    '' " P R O P E R T I E S

    Public Config As sConfig

    Private WithEvents PollStatusTimer As Timers.Timer
    Private WithEvents MessageRetryTimer As Timers.Timer
    Private WithEvents VcpInterface As SelveniaAccessorySerialInterface
    Private WithEvents FirmwareUpdateCheckBackgroundWorker As System.ComponentModel.BackgroundWorker

    '' " F U N C T I O N S 
    ''-----------------------------------------------------------------------------
    '' S E R V E R   C O M M A N D S
    ''----------------------------------------------------------------------------

    ''-----------------------------------------------------------------------------
    '' Function: GetDeviceAlias
    ''-----------------------------------------------------------------------------
    '''<Summary>
    ''' Get ASCII alias string of connected device
    '''</Summary>
    Public Function GetDeviceAlias(Optional PollFromScratch As Boolean = False) As String

        Dim AliasCheck As String = ""

        ' Forces a new request even when a config is cached.
        If PollFromScratch Then
            ConfigReceived = False
        End If

        '' If we've already stored the serial number, just send it back
        If ConfigReceived = False Then
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
            ' This waits about 51 x 5 ms plus event processing, and DoEvents keeps the UI
            ' responsive meanwhile. If no config arrives, an empty string is returned.
            For index As Integer = 0 To 50
                System.Threading.Thread.Sleep(5)
                Application.DoEvents()
                If ConfigReceived = True Then
                    AliasCheck = BytestoSanitizedString(Config.DeviceAlias)
                    Exit For
                End If
            Next

        Else
            AliasCheck = BytestoSanitizedString(Config.DeviceAlias)
        End If

        Return AliasCheck
    End Function

    Private Function RefreshConfig() As SByte

        Dim PollSuccess As SByte = -1

        ConfigReceived = False
        VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
        ' Returns 0 when the config arrived within the wait, and -1 otherwise.
        For index As Integer = 0 To 50
            System.Threading.Thread.Sleep(5)
            Application.DoEvents()
            If ConfigReceived = True Then
                PollSuccess = 0
                Exit For
            End If
        Next

        Return PollSuccess
    End Function

    ''~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    '' Get the firmware version currently resident in this device. This is accessed via
    '' flash inside the connected serial device, not from a hex file.
    '' Version string is: DateCode (YYYYMMDD), ProjectId (2 chars), RevisionId (1 char)
    Private Function GetFirmwareVersionFromServer(ProjectId As Byte, ProjectSubId As Byte, Revision As Byte) As String

        Dim FirmwareBinaryBuffer() As Byte = {}
        Dim VersionString As String = ""

        ' With no flash size there is nothing to parse, so an empty string is returned.
        If Not FlashSize = 0 Then ReDim FirmwareBinaryBuffer(FlashSize - 1) Else Return VersionString

        Try
            Call GetHexFileAndParseToBuffer(ProjectId, ProjectSubId, Revision, FirmwareBinaryBuffer, ProcessFlashStartAddressOffset) 'Parse a complete target flash binary reference file previously compiled
            For index = 0 To 11
                ' The version is the 12 bytes at offset 0xA000 of the parsed image, one character
                ' per byte.
                VersionString &= Chr(FirmwareBinaryBuffer(index + FirmwareStringAddress))
            Next index
        Catch
            ' Any failure in fetching or parsing yields twelve zeros instead of an exception.
            VersionString = "000000000000"
        End Try

        Return VersionString
    End Function

    Private Sub FirmwareCheckBackgroundWorker_WorkerDoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) _
                                                               Handles FirmwareUpdateCheckBackgroundWorker.DoWork
        Dim UpdateAvailable As Boolean = False

        Dim TempString As String
        TempString = e.Argument
        Dim ProjId As Byte
        Dim SubProjId As Byte
        Dim Rev As Byte

        ' Characters 8-9 are the project id, and characters 10 and 11 are the two single hex
        ' digits of GetFirmwareVersionString.
        ProjId = CByte("&h" + TempString.Substring(8, 2))
        SubProjId = CByte("&h" + TempString.Substring(10, 1))
        Rev = CByte("&h" + TempString.Substring(11, 1))

        ' This runs on a worker thread, so the result goes to RunWorkerCompleted, which raises the
        ' event.
        If CompareFirmwareToServerVersion(GetFirmwareVersionFromServer(ProjId, SubProjId, Rev), TempString) Then
            UpdateAvailable = True
        End If

        e.Result = UpdateAvailable

    End Sub

    Public Function GetAdapterType() As SByte
        ' The type stays -1 until a config with a matching project id has been received.
        If Not ConfigReceived Then RefreshConfig()
        GetAdapterType = AdapterType
    End Function

    Private Sub FirmwareCheckBackgroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) _
                                                                    Handles FirmwareUpdateCheckBackgroundWorker.RunWorkerCompleted
        Dim WorkerResult As Boolean

        WorkerResult = e.Result
        FirmwareUpdateExists = WorkerResult

        If FirmwareUpdateExists Then
            '' Raise device update available event
            RaiseEvent FirmwareUpdateAvailable()
        End If

    End Sub

    Private Sub CheckServerForFirmwareUpdate(ByVal FirmwareVersionString As String)

        ' Only one check runs per connection: the counter is raised before the worker starts, and
        ' only Connect resets it.
        If FirmwareCheckIndex > 0 Then Exit Sub

        If Me.FirmwareUpdateCheckBackgroundWorker.IsBusy <> True Then
            FirmwareCheckIndex += 1
            ' Shorter strings would make the Substring calls in the worker throw, so they are
            ' treated as no update.
            If FirmwareVersionString.Length >= 12 Then
                Me.FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation = True
                Me.FirmwareUpdateCheckBackgroundWorker.RunWorkerAsync(FirmwareVersionString)
            Else
                FirmwareUpdateExists = False
            End If
        End If

    End Sub

    ''=======================================================================
    ''-----------------------------------------------------------------------
    'Private Command to handle retry
    Private Sub EnableMessageRetryTimer()
        If IsNothing(MessageRetryTimer) Then MessageRetryTimer = New Timers.Timer
        MessageRetryTimer.Interval = 1500
        MessageRetryTimer.Enabled = True
    End Sub

    ''==========================================================================
    'Sends command with retry capability
    Private Sub SendBinaryCommandWithRetry(Command As Byte, ByRef Data As Object, Size As UInt32, ByRef FlagToCompareWith As Boolean)

        If ForcedClose Then Exit Sub

        RetrySerialCommunicationAction = True
        ' The flag is cleared before sending so an acknowledgement left over from an earlier
        ' command cannot end this wait. It is a field passed ByRef, so the receive handler's write
        ' is seen by this loop.
        FlagToCompareWith = False
        EnableMessageRetryTimer()
        ' There is no timeout: the loop ends only on the matching reply or when CloseComm sets
        ' ForcedClose. The command goes out on the first pass and again whenever
        ' RetrySerialCommunicationAction becomes True.
        While FlagToCompareWith = False   'Wait in app loop
            'Retry 
            If RetrySerialCommunicationAction Then
                RetrySerialCommunicationAction = False
                VcpInterface.SendBinaryCommand(Command, Data, Size)
            End If
            Application.DoEvents()
            'If ForcedClose set the FlagToCompareWith variable to exit loop
            If ForcedClose Then
                FlagToCompareWith = True
            End If
        End While
        ' CloseComm drops the retry timer when it ends the wait.
        If Not IsNothing(MessageRetryTimer) Then MessageRetryTimer.Enabled = False
        MessageRetryTimer = Nothing
    End Sub

    Private Sub MessageRetryTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MessageRetryTimer.Elapsed
        ' Tells SendBinaryCommandWithRetry to send its command again.
        RetrySerialCommunicationAction = True
    End Sub

    Private Sub ApplicationFirmwareUpdateFromServer(ProjectId As Byte, ProjectSubId As Byte, Revision As Byte)

        If FirmwareUpdateInProgress Then Exit Sub 'If local variable FirmwareUpdateInProgress is set true, return program
        ' This is set before any command is sent. That stops the status timer from polling, and a
        ' re-entrant call through DoEvents returns at once. It is cleared after ExitBootloader,
        ' or when the download fails.
        FirmwareUpdateInProgress = True 'Set variable true to indicate that we're in the middle of a firmware update so we dont try re-entrant updates.

        Dim ProgressValue As Integer = 0
        '' Update progress update on form

        RaiseEvent FirmwareUpdateEventStatus("Serial Download: Preparing File...", ProgressValue) 'Alert the client class of a bootloader session starting, and send a reset value of 0 to ProgressBar
        Dim FirmwareBinaryBuffer() As Byte = {}
        ReDim FirmwareBinaryBuffer(FlashSize - 1)
        Try
            Call GetHexFileAndParseToBuffer(ProjectId, ProjectSubId, Revision, FirmwareBinaryBuffer, ProcessFlashStartAddressOffset) 'Parse a complete target flash binary reference file previously compiled
        Catch
            ' A failed download ends the update here. The board stays in its bootloader, and
            ' polling and a later update can go on.
            FirmwareUpdateInProgress = False
            Exit Sub
        End Try

        ' Sectors must be prepared and acknowledged before the first page is written, and this
        ' call blocks until then.
        BootloaderPrepareFlashSectors()
        'Prepare application data for writing to application flash section
        Dim FlashPacket As New sFlashReadPacket
        ReDim FlashPacket.Buffer(PACKET_SIZE - 1)

        Dim PacketSize As UInt32 = PACKET_SIZE
        Dim ProgramAddress As UInt32 = ProcessFlashStartAddressOffset + NewApplicationCodeAddress
        Dim EndAddress As UInt32 = ProcessFlashStartAddressOffset + FlashSize
        ' Programming runs from 0x08009800 (flash start plus NewApplicationCodeAddress) up to
        ' 0x08020000, so nothing below the application start is written. Each pass sends at most
        ' 64 bytes, and the buffer index is the address minus 0x08000000.
        ' A close of the port (ForcedClose) ends programming.
        While (ProgramAddress < EndAddress) And Not ForcedClose

            FlashPacket.Address = ProgramAddress

            ' Only the last packet can be shorter, when fewer than 64 bytes remain before
            ' EndAddress.
            If EndAddress - ProgramAddress < PacketSize Then PacketSize = EndAddress - ProgramAddress
            Buffer.BlockCopy(FirmwareBinaryBuffer, FlashPacket.Address - ProcessFlashStartAddressOffset, FlashPacket.Buffer, 0, PacketSize)

            ' Packets that are all 0xFF are not sent, but the address still moves past them.
            If Not IsAnAllFFFirmwarePacket(FlashPacket.Buffer, PacketSize) Then
                ' The payload is the 4-byte address plus the data, e.g. 68 bytes for a full
                ' packet. If the check rejects a packet, the size is halved (64, 32, 16...) and
                ' the same address is tried again on the next pass without advancing.
                If ChecksumComplicationCharactersPresent(sInstruction.CMD_PROGRAM_PAGE, FlashPacket, Marshal.SizeOf(FlashPacket.Address) + PacketSize) Then
                    '' The packet will be skipped due to reference checksum packet character value
                    PacketSize /= 2
                Else
                    '' Prepare flash packet for transmission to processor
                    SendBinaryCommandWithRetry(sInstruction.CMD_PROGRAM_PAGE, FlashPacket, Marshal.SizeOf(FlashPacket.Address) + PacketSize, ProgramPageCommandSuccess)

                    ProgramAddress += PacketSize

                    PacketSize = PACKET_SIZE                                  'restore block transfer size
                End If
            Else
                ProgramAddress += PacketSize
                PacketSize = PACKET_SIZE                                  'restore block transfer size
            End If

            ' VB "/" divides as floating point and the assignment rounds to Integer. At 0x08010000
            ' this gives 0x10000 / 0x20000 * 100 = 50. The first report is already about 30,
            ' because programming starts at offset 0x9800.
            ProgressValue = ((ProgramAddress - ProcessFlashStartAddressOffset) / (EndAddress - ProcessFlashStartAddressOffset)) * 100 'Calculate % progress
            '' Update progress update on form
            RaiseEvent FirmwareUpdateEventStatus("Address: 0x" + ProgramAddress.ToString("X8", ci), ProgressValue) 'Fire event. Update the message and value of the percentage.
            Application.DoEvents()
        End While

        ' Sent once, without waiting for an acknowledgement, unless the port was closed.
        If Not ForcedClose Then ExitBootloader()

        FirmwareUpdateInProgress = False


    End Sub

    '===========================================================================
    ''-----------------------------------------------------------------------------
    '' Function: ProcessAdapterReceiveBuffer
    ''-----------------------------------------------------------------------------
    '''<Summary>
    ''' Handle a message received from the connected adapter
    '''</Summary>
    Private Sub ProcessAdapterReceiveBuffer(Command As Byte, ByRef ReceiveBuffer() As Byte, MessageLength As UInt16) Handles VcpInterface.IxtetroStyleUnitMessageReceived
        Select Case Command

            Case sInstruction.CMD_PROGRAM_PAGE
                ProgramPageCommandSuccess = True

            Case sInstruction.CMD_PREPARE_SECTORS
                PrepareFlashCommandSuccess = True

            Case sInstruction.CMD_EXIT_LOADER
                ExitBootloaderCommandSuccess = True

            ' Replies carry each byte as two ASCII hex characters, so the expected length is twice
            ' the structure size. With Pack 1, sConfig is 120 bytes (240 characters) and
            ' sProjectInfo is 2 bytes (4 characters). The first two characters are read as the hex
            ' project id, and replies for any other project are ignored.
            Case sInstruction.CMD_GET_CONFIG

                ' Make sure data we received is the expected size for this type of message
                If (MessageLength = (2 * Marshal.SizeOf(GetType(sConfig)))) Then

                    '' Only accept the config if the project id matches
                    If CByte(String.Format("&h{0:X1}{1:X1}", Chr(ReceiveBuffer(0)), Chr(ReceiveBuffer(1)))) = PROJECT_ID Then
                        '' Parse data into our config structure
                        ParseStructureData(ReceiveBuffer, Config, Marshal.SizeOf(GetType(sConfig)))

                        '' Configure the adapter type based on the project id in the config
                        AdapterType = (Config.ProjectId.Flags And &H7)

                        ' AdapterType is the low three bits of Flags, the same bits
                        ' GetFirmwareVersionString reports as the revision.
                        ConfigReceived = True
                    End If

                ElseIf (MessageLength = (2 * Marshal.SizeOf(GetType(sProjectInfo)))) Then

                    If CByte(String.Format("&h{0:X1}{1:X1}", Chr(ReceiveBuffer(0)), Chr(ReceiveBuffer(1)))) = PROJECT_ID Then
                        ' This short reply comes from the bootloader. Config is zeroed and only
                        ' ProjectId and Flags are filled, so the alias, status and firmware date
                        ' code read back as zero.
                        InitializeStructureWithValue(Config, 0, Marshal.SizeOf(GetType(sConfig)))

                        '' If the unit is in the bootloader, we'll only actually overwrite the projectid portion of the config
                        ParseStructureData(ReceiveBuffer, Config.ProjectId, Marshal.SizeOf(GetType(sProjectInfo)))

                        '' Configure the adapter type based on the project id in the config
                        AdapterType = (Config.ProjectId.Flags And &H7)

                        ' This is set in the bootloader too, so the timer stops requesting config
                        ' and GetAdapterType can return the type.
                        ConfigReceived = True

                        '' If the unit is in the bootloader an the callers application wants to handle firmware, let them know a firmware is available
                        '' Only let the app know there is an update if it's an actual bootloader and not a power on unit reset
                        If IsInBootloader() Then RaiseEvent FirmwareUpdateAvailable()

                    End If

                End If

            ' A status reply of 15 bytes (30 characters) updates only Config.Status and leaves the
            ' rest of Config as it is.
            Case sInstruction.CMD_GET_STATUS

                ' Make sure data we received is the expected size for this type of message
                If (MessageLength = (2 * Marshal.SizeOf(GetType(sStatus)))) Then

                    ParseStructureData(ReceiveBuffer, Config.Status, Marshal.SizeOf(GetType(sStatus)))

                    '' Notify the interface the status was updated 
                    RaiseEvent StatusUpdateReceived()

                End If

            ' The alias acknowledgement triggers a config request so Config.DeviceAlias is
            ' refreshed when the reply arrives. ConfigReceived is not cleared, so GetDeviceAlias
            ' can still return the old alias until then.
            Case sInstruction.CMD_SET_ALIAS

                '' Re-read the configuration so the new alias is picked up
                VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)

        End Select

    End Sub

    ''-----------------------------------------------------------------------------
    '' Function: IsInBootloader
    ''-----------------------------------------------------------------------------
    '''<Summary>
    ''' Determine if the connected adapter is in the bootloader in actual firmware
    '' Bit 6 of the flags field which is mapped into _PROJECTINFO structure indicates
    '' if the device is in the bootloader or not
    '''</Summary>
    Public Function IsInBootloader() As Boolean

        ' Bit 6 of Flags is set while the device runs its bootloader.
        Return ((Config.ProjectId.Flags >> 6) And &H1) > 0

    End Function

    ''-----------------------------------------------------------------------------
    '' Function: GetFirmwareVersionString
    ''-----------------------------------------------------------------------------
    '''<Summary>
    ''' Get firmware version of connected unit
    '''</Summary>
    Public Function GetFirmwareVersionString() As String

        Dim AdapterProjectId As Byte = (Config.ProjectId.ProjectId)
        Dim AdapterRevision As Byte = (Config.ProjectId.Flags And &H7)
        Dim AdapterSubRevision As Byte = (Config.ProjectId.Flags >> 3) And &H7
        Dim DateCodeYear As UInt16 = (Config.ProjectId.FirmwareDateCode And &HFFF)
        Dim DateCodeMonth As Byte = (Config.ProjectId.FirmwareDateCode >> 12) And &HF
        Dim DateCodeDay As Byte = (Config.ProjectId.FirmwareDateCode >> 16) And &H1F

        ' This builds the 12-character string the firmware check parses. It is the year (4 digits,
        ' bits 0-11), month (2, bits 12-15), day (2, bits 16-20), project id (2 hex), revision (1
        ' hex, Flags bits 0-2) and sub revision (1 hex, Flags bits 3-5).
        Return DateCodeYear.ToString("d4", ci) +
             DateCodeMonth.ToString("d2", ci) +
             DateCodeDay.ToString("d2", ci) +
             AdapterProjectId.ToString("X2", ci) +
             AdapterRevision.ToString("X1", ci) +
             AdapterSubRevision.ToString("X1", ci)


    End Function


    Public Sub CheckForFirmwareUpdate()
        Dim AdapterProjectId As Byte = (Config.ProjectId.ProjectId)
        Dim AdapterRevision As Byte = (Config.ProjectId.Flags And &H7)
        Dim AdapterSubRevision As Byte = (Config.ProjectId.Flags >> 3) And &H7

        ' In the bootloader the image is flashed straight away. Otherwise only a check runs, and
        ' FirmwareUpdateAvailable is raised when the comparison reports an update.
        If IsInBootloader() Then
            ApplicationFirmwareUpdateFromServer(AdapterProjectId, AdapterRevision, AdapterSubRevision)
        Else
            CheckServerForFirmwareUpdate(GetFirmwareVersionString())
        End If

    End Sub

    Public Function GetAdapterVcpPortName() As String

        Return VcpInterface.GetPortName()

    End Function

    Public Function IsConnected() As Boolean

        Return VcpInterface IsNot Nothing AndAlso VcpInterface.IsConnected()

    End Function


    Public Function Connect(ByVal ComPort As String) As Boolean

        Dim ConnectSuccess As Boolean = False
        ForcedClose = False

        If IsNothing(FirmwareUpdateCheckBackgroundWorker) Then FirmwareUpdateCheckBackgroundWorker = New System.ComponentModel.BackgroundWorker
        If Me.FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation Then
            ' CancelAsync applies only after a check has run, because WorkerSupportsCancellation
            ' is set just before the first RunWorkerAsync.
            Me.FirmwareUpdateCheckBackgroundWorker.CancelAsync()    ' This allows a 2nd thread to check without thread lock of the GUI thread
        End If

        '' If we're not previously connected, then we'll start the serial interface
        If VcpInterface Is Nothing Then VcpInterface = New SelveniaAccessorySerialInterface

        Try
            VcpInterface.Connect(ComPort)

            ConnectSuccess = True

            '' Init status polling process
            If IsNothing(PollStatusTimer) Then PollStatusTimer = New Timers.Timer
            PollStatusTimer.Interval = 500  '.5 second status polling
            PollStatusTimer.Enabled = True

        Catch ex As Exception
            ' The interface is dropped so the next Connect builds a new one instead of reusing one
            ' that failed to open.
            VcpInterface = Nothing
        End Try

        ' These are reset on every attempt, so the first timer tick requests the config again and
        ' one firmware check may run on this connection.
        FirmwareCheckIndex = 0
        ConfigReceived = False

        Connect = ConnectSuccess

    End Function

    Public Sub CloseComm()
        If Not IsNothing(FirmwareUpdateCheckBackgroundWorker) Then
            If Me.FirmwareUpdateCheckBackgroundWorker.WorkerSupportsCancellation Then
                Me.FirmwareUpdateCheckBackgroundWorker.CancelAsync()    ' This allows a 2nd thread to check without thread lock of the GUI thread
            End If
        End If

        ''If the serial unit is still connected then close it
        If VcpInterface IsNot Nothing AndAlso VcpInterface.IsConnected Then
            Try
                VcpInterface.Close()
            Catch ex As Exception

            End Try
        End If

        '' Do a complete reinit of adapter and dispose of serial interface
        If Not IsNothing(PollStatusTimer) Then PollStatusTimer.Enabled = False
        PollStatusTimer = Nothing
        MessageRetryTimer = Nothing
        VcpInterface = Nothing
        FirmwareUpdateCheckBackgroundWorker = Nothing
        ' Releases any SendBinaryCommandWithRetry loop still waiting for an acknowledgement.
        ForcedClose = True
        RaiseEvent DeviceDisconnected(Me)
    End Sub
    '================================================================================


    ''' <summary>
    ''' Sets attenuation in 0.25 db steps.
    ''' If you offer up a step that equals 15.125, it will get rounded to 15.00
    ''' If you offer up a step that equals 15.225, it will get rounded to 15.250
    ''' </summary>
    ''' <param name="AttenuationSetting"></param>
    ''' <remarks></remarks>
    Public Sub SetAttenuation(AttenuationSetting As Decimal)
        Dim SendAttenuationSetting As UInt16

        ' This rounds to the nearest 0.25 dB with ties to even. 15.125 * 4 = 60.5 becomes 60,
        ' giving 15.00, and 15.225 * 4 = 60.9 becomes 61, giving 15.25.
        AttenuationSetting = Math.Round((AttenuationSetting * 4), MidpointRounding.ToEven) / 4
        ' The value is sent in hundredths of a dB, so 15.25 becomes 1525. Negative values, or
        ' values above 655.35, make Convert.ToUInt16 throw OverflowException.
        SendAttenuationSetting = Convert.ToUInt16((AttenuationSetting * 100))
        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_RF_ATTENUATION, SendAttenuationSetting, Marshal.SizeOf(SendAttenuationSetting))
    End Sub

    Public Sub Identify()
        VcpInterface.SendBinaryCommand(sInstruction.CMD_AUDIO_IDENTIFY, Nothing, 0)
    End Sub

    Public Sub IfEnable()
        Dim IfEnableValue As Byte = &H1

        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_IF_ENABLE_SETTING, IfEnableValue, Marshal.SizeOf(IfEnableValue))

    End Sub

    Public Sub IfDisable()
        Dim IfDisableValue As Byte = &H0

        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_IF_ENABLE_SETTING, IfDisableValue, Marshal.SizeOf(IfDisableValue))

    End Sub

    Public Sub TenMHzEnable()
        Dim EnableValue As Byte = &H1

        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_10MHz_ENABLE_SETTING, EnableValue, Marshal.SizeOf(EnableValue))

    End Sub

    Public Sub TenMHzDisable()
        Dim EnableValue As Byte = &H0

        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_10MHz_ENABLE_SETTING, EnableValue, Marshal.SizeOf(EnableValue))

    End Sub

    Public Sub FiftyMHzEnable()
        Dim EnableValue As Byte = &H1

        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_50MHz_ENABLE_SETTING, EnableValue, Marshal.SizeOf(EnableValue))

    End Sub

    Public Sub FiftyMHzDisable()
        Dim EnableValue As Byte = &H0

        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_50MHz_ENABLE_SETTING, EnableValue, Marshal.SizeOf(EnableValue))

    End Sub


    Public Sub SetVcoFrequencyInMHz(FrequencySetting As Decimal)
        Dim SendFrequencySetting As UInt32

        ' Convert.ToUInt32 rounds to the nearest whole MHz with ties to even, so 100.5 becomes
        ' 100. It throws OverflowException for negative values.
        SendFrequencySetting = Convert.ToUInt32(FrequencySetting)
        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_FREQUENCY, SendFrequencySetting, Marshal.SizeOf(SendFrequencySetting))

    End Sub

    Public Sub SetAlias(ByVal NewAliasString As String)
        Dim NewAlias As New sNewAlias
        ReDim NewAlias.NewAlias(31)

        ' The alias holds at most 32 characters. Longer input is cut, and unused bytes stay 0.
        If (NewAliasString.Length > NewAlias.NewAlias.Length) Then
            NewAliasString = NewAliasString.Substring(0, NewAlias.NewAlias.Length)
        End If
        Dim ValueCount As Short = &H0
        For Each c As String In NewAliasString
            NewAlias.NewAlias(ValueCount) = Asc(c)
            ValueCount += 1
        Next c

        '' Send new alias to adapter
        VcpInterface.SendBinaryCommand(sInstruction.CMD_SET_ALIAS, NewAlias, Marshal.SizeOf(NewAlias))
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

    ''-----------------------------------------------------------------------------
    '' Function: PollStatusTimerTick
    ''-----------------------------------------------------------------------------
    '''<Summary>
    ''' Status polling timer
    '''</Summary>
    Private Sub PollStatusTimerTick(ByVal Sender As Object, ByVal e As EventArgs) Handles PollStatusTimer.Elapsed

        ' System.Timers.Timer raises Elapsed on a thread-pool thread every 500 ms. Polling stops
        ' entirely during flashing so no other command reaches the bootloader.
        If FirmwareUpdateInProgress Then Exit Sub 'When bootloading, do not poll or send commands to processor

        ' Config is requested until one arrives, and after that only status is polled.
        If Not ConfigReceived Then
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_CONFIG, Nothing, 0)
        Else
            VcpInterface.SendBinaryCommand(sInstruction.CMD_GET_STATUS, Nothing, 0)
        End If

    End Sub

    <Serializable()> _
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure sHsv
        Dim Hue As Byte
        Dim Saturation As Byte
        Dim Value As Byte
    End Structure

    ''-----------------------------------------------------------------------------
    ''               Start of Flash Programmer Structures
    ''-----------------------------------------------------------------------------


    <Serializable()> _
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure sFlashReadPacket
        ''' <summary>
        ''' Pack 1 lays out the 4-byte address and then the 64 data bytes, 68 bytes in all, with no
        ''' padding.
        ''' </summary>
        Dim Address As UInt32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Dim Buffer() As Byte
    End Structure

    <Serializable()> _
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure sConfig

        Dim ProjectId As sProjectInfoWithFirmwareDateCode
        Dim NetworkConfiguration As sNetworkInformation
        Dim WifiInfo As sWifiInfo
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Dim DeviceAlias() As Byte
        Dim UnitIdColor As sHsv
        Dim Status As sStatus

    End Structure

    <Serializable()> _
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure sNetworkInformation
        Dim IpConfiguration As sIpConfiguration
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
        Dim WifiMacAddress() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
        Dim BluetoothMacAddress() As Byte

    End Structure

    <Serializable()> _
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure sWifiInfo
        Dim Flags As Byte
        Dim Rssi As SByte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=33)>
        Dim ConnectedSsid() As Byte
    End Structure

    <Serializable()> _
       <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure sProjectInfo
        Dim ProjectId As Byte
        Dim Flags As Byte
    End Structure

    <Serializable()> _
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure sProjectInfoWithFirmwareDateCode
        Dim ProjectId As Byte
        Dim Flags As Byte
        Dim FirmwareDateCode As UInt32
    End Structure

    <Serializable()> _
   <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure sIpConfiguration
        Dim IpFlags As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Dim IpAddress() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Dim SubnetMask() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Dim Gateway() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Dim Dns() As Byte
    End Structure

    <Serializable()> _
       <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure sStatus
        Dim Flags As Byte
        Dim TenMHzToggleInterval As UInt16
        Dim TenMHzToggleUtilityTimeSinceLastToggle As UInt16
        Dim StepAttenuation As UInt16
        Dim TenMHzToggleCount As UInt32
        Dim IFFrequency As UInt32
    End Structure

    <Serializable()> _
       <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure sNewAlias
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Dim NewAlias() As Byte 'Alias by default, now sized at 32 bytes. Bluetooth naming is based on Alias and has the unfortunate effect of changing the socket devices names at an inconvenient moment.
    End Structure

End Class
