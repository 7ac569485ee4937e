Imports System.ComponentModel

Public Class MiniWaveguideSwitchControl

    ''' <summary>
    ''' Ticks run on the UI thread every 250 ms once enabled in the constructor.
    ''' </summary>
    Private WithEvents UpdateLabelsAndControlsTimer As New Timer
    ''' <summary>
    ''' Handlers for this controller's events only set flags or call back into it. Only firmware
    ''' progress writes to a control, and that path marshals to the UI thread.
    ''' </summary>
    Private WithEvents AdapterInterface As New MiniWaveguideSwitchController
    Private MyId As Byte = 0
    Private FirmwareUpdateAvailableFlag As Boolean = False
    Private HaveAlreadyCheckedForFirmwareUpdate As Boolean = False
    Private AdapterStatusUpdateReceived As Boolean = False
    Private ControlIsInitialized As Boolean = False
    Private IsFirstRun As Boolean = True

    ''' <summary>
    ''' The RGB triples are for the two position panels. The disabled ones match the designer
    ''' colours.
    ''' </summary>
    Private Position1EnabledStatusRedValue As Byte = 0
    Private Position1EnabledStatusGreenValue As Byte = 255
    Private Position1EnabledStatusBlueValue As Byte = 30

    Private Position1DisabledStatusRedValue As Byte = 75
    Private Position1DisabledStatusGreenValue As Byte = 82
    Private Position1DisabledStatusBlueValue As Byte = 76

    Private Position2EnabledStatusRedValue As Byte = 0
    Private Position2EnabledStatusGreenValue As Byte = 115
    Private Position2EnabledStatusBlueValue As Byte = 255

    Private Position2DisabledStatusRedValue As Byte = 0
    Private Position2DisabledStatusGreenValue As Byte = 37
    Private Position2DisabledStatusBlueValue As Byte = 82

    ''' <summary>
    ''' Index is zero-based and shown plus one, so index 0 appears as "1: ...".
    ''' </summary>
    Public Sub New(Index As Byte, CommPort As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        ' Set a local value to the "zero" based index
        MyId = Index

        WaveguideSwitchPositionSplitContainer.Panel1.ForeColor = WaveguideSwitchPositionSplitContainer.Panel1.BackColor
        WaveguideSwitchPositionSplitContainer.Panel2.ForeColor = WaveguideSwitchPositionSplitContainer.Panel2.BackColor

        ' With no port name, nothing connects and the designer title and dark status colour stay.
        ' The timer still starts, but ticks return early until a status or config update arrives.
        If IsNothing(CommPort) = False Then

            If AdapterInterface.Connect(CommPort) Then
                Dim alias_ As String = AdapterInterface.GetDeviceAlias(False)

                ' Override unit number and comms port text
                DeviceMonitorAndControlGroupBox.Text = String.Format("{0}: {1} [{2}]", MyId + 1, alias_, CommPort)
                DeviceMonitorAndControlGroupBox.Font = New Font(DeviceMonitorAndControlGroupBox.Font, FontStyle.Underline)

                ' Override status color for active state on connect
                AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlLight)
                AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlLight)
            Else
                ' Override unit number and comms port text
                DeviceMonitorAndControlGroupBox.Text = String.Format("{0}: [Disconnected]", MyId + 1)
                AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
                AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
            End If

        End If

        SummaryLabel.Text = ""

        ' Set interval update value
        UpdateLabelsAndControlsTimer.Interval = 250

        ' Enable timer control to force update labels to current condition
        UpdateLabelsAndControlsTimer.Enabled = True

        ' Set last so CheckedChanged ignores any checkbox change made during construction.
        ControlIsInitialized = True

    End Sub

    Public Function IsConnected() As Boolean
        Return AdapterInterface.IsConnected()
    End Function

    ''' <summary>
    ''' The comm port is closed before the reference is dropped. Setting the WithEvents fields to
    ''' Nothing detaches their Handles handlers, so no further ticks or adapter events reach this
    ''' control. The handlers of the user's actions then do nothing.
    ''' </summary>
    Public Sub PrepareForDismissal()

        ' Disconnect and disable comms
        AdapterInterface.CloseComm()

        ' Disable timer to stop label update function
        UpdateLabelsAndControlsTimer.Enabled = False

        ' clean up main handler
        UpdateLabelsAndControlsTimer = Nothing

        ' clean up device i.e. stop firmware update delegate
        AdapterInterface = Nothing
        ControlIsInitialized = False

        ' Reset Device ID and connection indicator
        DeviceMonitorAndControlGroupBox.Text = String.Format("{0}: [Disconnected]", MyId + 1)

        AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)

        WaveguideSwitchPositionSplitContainer.Panel1.BackColor = Color.FromArgb(Position1DisabledStatusRedValue,
                                                                                Position1DisabledStatusGreenValue,
                                                                                Position1DisabledStatusBlueValue)
        WaveguideSwitchPositionSplitContainer.Panel1.ForeColor = WaveguideSwitchPositionSplitContainer.Panel1.BackColor

        WaveguideSwitchPositionSplitContainer.Panel2.BackColor = Color.FromArgb(Position2DisabledStatusRedValue,
                                                                                Position2DisabledStatusGreenValue,
                                                                                Position2DisabledStatusBlueValue)
        WaveguideSwitchPositionSplitContainer.Panel2.ForeColor = WaveguideSwitchPositionSplitContainer.Panel2.BackColor

    End Sub

    Public Sub FirmwareUpdateAvailable() Handles AdapterInterface.FirmwareUpdateAvailable
        FirmwareUpdateAvailableFlag = True
    End Sub

    Private Sub UpdateLabelsAndControlsTimerTickHandler(Sender As Object, e As EventArgs) Handles UpdateLabelsAndControlsTimer.Tick

        ' Static locals in an instance method persist per control instance across ticks.
        ' TicksAwaitingAutoSwitch counts ticks spent waiting for the device to confirm
        ' auto-switching.
        Static TicksAwaitingAutoSwitch As Byte = 0
        Static LastTickWasFinished As Boolean = False
        Dim AutoSwitchMode As Boolean = False

        ' Calling this sub routine can likely come back and override 100% of our label updates.
        ' Lets see what happens when we test just suppressing it all together

        ' It would be better to simply suppress any further action while we are opening this
        ' routine anyway until it is finished

        If LastTickWasFinished = True Then
            Exit Sub

        ElseIf AdapterStatusUpdateReceived = False Then
            ' If we haven't received a configuration update, bail now since the only thing
            ' that we have to display as the IF center frequency is the requency set point
            ' which will be garbage
            Exit Sub

        End If

        ' This flag means a tick is in progress, not that one finished. It is cleared only on the
        ' handler's last line. While it is set, every tick returns at once, so an exception after
        ' this point leaves all later ticks skipped.
        LastTickWasFinished = True

        ' This is to check if we are in Auto Switching Mode or not
        If (AdapterInterface.Config.Status.Flags >> 0) And 1 Then AutoSwitchMode = True

        'Since this routine runs every 250 mSec, we can dictate the rates at which we update certain items displayed to the operator

        ' Only need to update control states once until we know whats up
        If IsFirstRun = True Then

            ' Clearing ControlIsInitialized makes CheckedChanged ignore this programmatic change,
            ' so syncing the box to the device does not send a command back to it.
            ControlIsInitialized = False

            If AutoSwitchMode = True Then
                AutoSwitchControlEnableCheckBox.Checked = True
            Else
                AutoSwitchControlEnableCheckBox.Checked = False
            End If

            ' This causes the switch count to be written every 250mSec*(4+1) = 1.25 seconds or so
            ' If we do it every tick should be fine (255 count vs 4 max count of a byte timer)
            TicksAwaitingAutoSwitch = 0
            ControlIsInitialized = True

            ' Clear this flag since when we reset the controls after a firmware upgrade dismissal and not need to 
            ' overwrite and dialog box contents on code happenstance after an update of this type was detected
            ' and the control was recreated in the form (we don't want to say update available again).
            IsFirstRun = False

        End If

        Dim NewDeviceMonitorAndControlGroupBoxText As String

        ' Update labels if they need updating if they don't need updating leave them alone so the mouse pointer text selection isn't toast
        If FirmwareUpdateAvailableFlag Then
            NewDeviceMonitorAndControlGroupBoxText = String.Format("{0}:{1} [{2}] - Firmware Update Available",
                                           MyId + 1,
                                           BytestoSanitizedString(AdapterInterface.Config.DeviceAlias),
                                           AdapterInterface.GetAdapterVcpPortName)
        Else
            NewDeviceMonitorAndControlGroupBoxText = String.Format("{0}:{1} [{2}]",
                                           MyId + 1,
                                           BytestoSanitizedString(AdapterInterface.Config.DeviceAlias),
                                           AdapterInterface.GetAdapterVcpPortName)
        End If

        ' Text is compared before it is set, so an unchanged title is not rewritten. The tick's
        ' "{0}:{1}" form has no space after the colon, unlike the constructor's, so the first tick
        ' always replaces the constructor's title.
        If DeviceMonitorAndControlGroupBox.Text <> NewDeviceMonitorAndControlGroupBoxText Then

            DeviceMonitorAndControlGroupBox.Text = NewDeviceMonitorAndControlGroupBoxText

        End If

        ' Display Drive Voltage Value on all states
        Dim LocalDriveVoltageValue = String.Format("{0:0.0}V",
                                                   CDec(AdapterInterface.Config.Status.DriveVoltageSense / 10))

        If DriveVoltageValue.Text <> LocalDriveVoltageValue Then
            DriveVoltageValue.Text = LocalDriveVoltageValue
        End If

        ' Update status color to low voltage if appropriate due to bypass being inadvertently attached
        If (AdapterInterface.Config.Status.Flags >> 3) And 1 Then

            ' If Low Voltage Fault, show fault
            If AdapterStatusColorsSplitContainer.Panel1.BackColor <> Color.Red Then
                ' Only BackColor turns red. The restore branch below resets both colours, so the
                ' fault clears on the next good tick.
                AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.Red
            End If

        Else
            ' We have a normal situation that we can light up the voltage status back up again

            ' Check to see if an error condition nows needs to be exited as being false
            If AdapterStatusColorsSplitContainer.Panel1.BackColor <> Color.FromKnownColor(KnownColor.ControlLight) Then

                ' At this stage, Status is good, Ok, don't display Red
                AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlLight)
                AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlLight)

            End If

        End If

        ' Get Timespan value of next switch
        Dim NextAutoSwitchTimeSpan = TimeSpan.FromTicks(CLng(AdapterInterface.Config.Status.AutomaticSwitchInterval) * TimeSpan.TicksPerSecond)
        ' The {0:g} format is applied to a string, so the output is TimeSpan's constant form. For
        ' example, 90 seconds shows "00:01:30" and 86400 shows "1.00:00:00". TimeSpan.Parse reads
        ' that form back.
        Dim LocalSwitchIntervalValue As String = String.Format("{0:g}", NextAutoSwitchTimeSpan.ToString())

        ' Update label only if display value is not the same as the interval value
        If SwitchIntervalValue.Text <> LocalSwitchIntervalValue Then

            ' Update value
            SwitchIntervalValue.Text = LocalSwitchIntervalValue
            SwitchIntervalValue.Font = New Font(SwitchIntervalValue.Font, FontStyle.Underline)

        End If

        ' Default is auto switching is no, so reset
        Dim LocalNaSelectGroupBoxString As String = ""
        Dim SummaryLabelString As String
        Dim LocalUtilityGroupBoxString As String

        ' Check to see if auto switching is enabled
        If AutoSwitchMode = False Then

            LocalUtilityGroupBoxString = "Auto Switch: Disabled"

            SummaryLabelString = String.Format("Switch Count:{0}",
                                               AdapterInterface.Config.Status.SwitchCount)

            If AutoSwitchControlEnableCheckBox.Checked = True Then

                ' Force to false after 1 second
                If TicksAwaitingAutoSwitch < 4 Then

                    ' Do nothing if < 4*250, i.e. 1000mSec,
                    ' then disable the auto switch enable checkbox value
                    TicksAwaitingAutoSwitch += 1

                Else

                    ' The box stays checked while the device still reports auto mode off.
                    ' TicksAwaitingAutoSwitch resets to 0 whenever auto mode is on. The guard stops
                    ' the uncheck from sending EnableAutomaticSwitchFunction(False).
                    ControlIsInitialized = False
                    AutoSwitchControlEnableCheckBox.Checked = False
                    ControlIsInitialized = True

                End If

            End If

        Else

            ' Update if needed
            LocalUtilityGroupBoxString = String.Format("Switch Count:{0}",
                                                       AdapterInterface.Config.Status.SwitchCount)

            Dim LocalStateDuration = TimeSpan.FromTicks(CLng(AdapterInterface.Config.Status.SwitchToggleUtilityTimeSinceLastToggle) * TimeSpan.TicksPerSecond)

            ' Run time is count times interval, in seconds. For example, 12 switches at 300 s each
            ' is 3600 s, shown as "01:00:00".
            Dim LocalRunTime = TimeSpan.FromTicks(CLng(AdapterInterface.Config.Status.AutomaticSwitchCount * AdapterInterface.Config.Status.AutomaticSwitchInterval) * TimeSpan.TicksPerSecond)

            ' Update stuff
            LocalNaSelectGroupBoxString = String.Format("Auto-Switch Run-Time: {0:g}",
                                                           LocalRunTime.ToString())

            ' Text to show in the status field creating, in this case, TRUE since we know we ARE auto toggling
            SummaryLabelString = String.Format("State Duration: {0:g}...will switch at {1:g}",
                                               LocalStateDuration.ToString(),
                                               NextAutoSwitchTimeSpan.ToString())

            ' Auto mode is confirmed, so the wait for confirmation starts over.
            TicksAwaitingAutoSwitch = 0

        End If

        ' Update labels and buttons if they need updating if they don't need updating leave them alone so the mouse pointer text selection isn't toast
        ' Check to see if Waveguide Switch Switch is in position one
        If (AdapterInterface.Config.Status.Flags >> 1) And 1 Then

            ' The designer colours of the position panels equal the disabled values, so the first
            ' tick changes a panel only when its position is reported.
            If WaveguideSwitchPositionSplitContainer.Panel1.BackColor <> Color.FromArgb(Position1EnabledStatusRedValue,
                                                                                         Position1EnabledStatusGreenValue,
                                                                                         Position1EnabledStatusBlueValue) Then

                WaveguideSwitchPositionSplitContainer.Panel1.BackColor = Color.FromArgb(Position1EnabledStatusRedValue,
                                                                                        Position1EnabledStatusGreenValue,
                                                                                        Position1EnabledStatusBlueValue)

                WaveguideSwitchPositionSplitContainer.Panel1.ForeColor = WaveguideSwitchPositionSplitContainer.Panel1.BackColor

            End If

        Else

            If WaveguideSwitchPositionSplitContainer.Panel1.BackColor <> Color.FromArgb(Position1DisabledStatusRedValue,
                                                                                         Position1DisabledStatusGreenValue,
                                                                                         Position1DisabledStatusBlueValue) Then

                WaveguideSwitchPositionSplitContainer.Panel1.BackColor = Color.FromArgb(Position1DisabledStatusRedValue,
                                                                                        Position1DisabledStatusGreenValue,
                                                                                        Position1DisabledStatusBlueValue)

                WaveguideSwitchPositionSplitContainer.Panel1.ForeColor = WaveguideSwitchPositionSplitContainer.Panel1.BackColor

            End If

        End If

        ' Check to see if Waveguide Switch Switch is in position two
        If (AdapterInterface.Config.Status.Flags >> 2) And 1 Then

            If WaveguideSwitchPositionSplitContainer.Panel2.BackColor <> Color.FromArgb(Position2EnabledStatusRedValue,
                                                                                         Position2EnabledStatusGreenValue,
                                                                                         Position2EnabledStatusBlueValue) Then

                WaveguideSwitchPositionSplitContainer.Panel2.BackColor = Color.FromArgb(Position2EnabledStatusRedValue,
                                                                                        Position2EnabledStatusGreenValue,
                                                                                        Position2EnabledStatusBlueValue)

                WaveguideSwitchPositionSplitContainer.Panel2.ForeColor = WaveguideSwitchPositionSplitContainer.Panel2.BackColor

            End If

        Else

            If WaveguideSwitchPositionSplitContainer.Panel2.BackColor <> Color.FromArgb(Position2DisabledStatusRedValue,
                                                                                         Position2DisabledStatusGreenValue,
                                                                                         Position2DisabledStatusBlueValue) Then

                WaveguideSwitchPositionSplitContainer.Panel2.BackColor = Color.FromArgb(Position2DisabledStatusRedValue,
                                                                                        Position2DisabledStatusGreenValue,
                                                                                        Position2DisabledStatusBlueValue)

                WaveguideSwitchPositionSplitContainer.Panel2.ForeColor = WaveguideSwitchPositionSplitContainer.Panel2.BackColor

            End If

        End If

        ' Update Summary Label
        If SummaryLabel.Text <> SummaryLabelString Then SummaryLabel.Text = SummaryLabelString

        If UtilityGroupBox.Text <> LocalUtilityGroupBoxString Then UtilityGroupBox.Text = LocalUtilityGroupBoxString

        ' Update Select NA Group Box
        If NaSelectGroupBox.Text <> LocalNaSelectGroupBoxString Then NaSelectGroupBox.Text = LocalNaSelectGroupBoxString

        ' Done...let another event in now...
        LastTickWasFinished = False

    End Sub

    Private Sub StatusUpdateReceived(ByRef StatusUpdate As MiniWaveguideSwitchController.sStatus) Handles AdapterInterface.StatusUpdateReceived

        ' Either a status or a config update unblocks the tick.
        AdapterStatusUpdateReceived = True

    End Sub

    Private Sub ConfigUpdateReceived(ByRef ConfigUpdate As MiniWaveguideSwitchController.sConfig) Handles AdapterInterface.ConfigUpdateReceived

        AdapterStatusUpdateReceived = True

        ' The firmware check runs once per control instance, on the first config update.
        If HaveAlreadyCheckedForFirmwareUpdate = False Then
            HaveAlreadyCheckedForFirmwareUpdate = True
            AdapterInterface.CheckForFirmwareUpdate()
        End If

    End Sub

    Private Sub AdapterStatusColorsSplitContainer_Panel1_DoubleClick(sender As Object, e As EventArgs) Handles AdapterStatusColorsSplitContainer.Panel1.DoubleClick
        If IsNothing(AdapterInterface) Then Exit Sub
        AdapterInterface.Identify()
    End Sub

    Private Sub SetAliasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetAliasToolStripMenuItem.Click
        If IsNothing(AdapterInterface) Then Exit Sub

        Dim OldAliasString = BytestoSanitizedString(AdapterInterface.Config.DeviceAlias)
        Dim LocalAliasString As String

        LocalAliasString = InputBox("Set Unit Alias", "Unit Alias", OldAliasString)

        ' Only a single space is rejected. An empty result means Cancel or an empty OK, and any
        ' other text goes to SetAlias as entered.
        If LocalAliasString = " " Then
            MessageBox.Show("Please enter valid alias")
        ElseIf LocalAliasString = "" Then
            ' Cancel clicked, do nothing
        Else
            AdapterInterface.SetAlias(LocalAliasString)
        End If

    End Sub

    Private Sub AdapterConfigurationMenuStrip_Opening(sender As Object, e As CancelEventArgs) Handles AdapterConfigurationMenuStrip.Opening
        If FirmwareUpdateAvailableFlag Then
            UpdateFirmwareToolStripMenuItem.Visible = True
        Else
            UpdateFirmwareToolStripMenuItem.Visible = False
        End If
    End Sub

    Delegate Sub SetFirmwareUpdateControlsTextAndValueDelegate(UpdateEvent As String, UpdateProgresBarValue As Integer)

    Private Sub SetFirmwareUpdateControlsTextAndValue(UpdateEvent As String, UpdateProgresBarValue As Integer)
        ' Only the percentage reaches the title, so 42 gives "Firmware Update - 42%".
        Dim TheFormattedFirmwareUpdateString As String = String.Format("Firmware Update - {0}%", UpdateProgresBarValue)
        If DeviceMonitorAndControlGroupBox.Text <> TheFormattedFirmwareUpdateString Then DeviceMonitorAndControlGroupBox.Text = TheFormattedFirmwareUpdateString
    End Sub

    Private Sub FirmwareUpdateEventStatus(UpdateEvent As String, UpdateProgresBarValue As Integer) Handles AdapterInterface.FirmwareUpdateEventStatus

        Dim TheFormattedFirmwareUpdateString As String = String.Format("Firmware Update - {0}%", UpdateProgresBarValue)

        If DeviceMonitorAndControlGroupBox.Text = TheFormattedFirmwareUpdateString Then
            'Do nothing, exit now
        Else
            ' Progress events can arrive off the UI thread. Invoke runs the update on the UI
            ' thread and blocks until it is done.
            If DeviceMonitorAndControlGroupBox.InvokeRequired Then
                Dim x = New SetFirmwareUpdateControlsTextAndValueDelegate(AddressOf SetFirmwareUpdateControlsTextAndValue)
                Me.Invoke(x, New Object() {UpdateEvent, UpdateProgresBarValue})
            Else
                SetFirmwareUpdateControlsTextAndValue(UpdateEvent, UpdateProgresBarValue)
            End If
        End If

    End Sub

    Private Sub UpdateFirmwareToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateFirmwareToolStripMenuItem.Click
        If IsNothing(AdapterInterface) Then Exit Sub

        ' First, disable the update label since we want to keep the text constant through the update process
        UpdateLabelsAndControlsTimer.Enabled = False

        ' When bit 6 of ProjectId.Flags is set, no bootloader command is sent here. The firmware
        ' check is rerun and the owner is told through AdapterWasUpdated.
        If (AdapterInterface.Config.ProjectId.Flags >> 6) And 1 Then

            ' If the device runs a bootloader, only send enter bootloader command if device is actually
            ' running the bootloader, otherwise enter normal mode if in bootloader mode and it
            ' defaulted into it..
            AdapterInterface.CheckForFirmwareUpdate()

            ' Raise the dismissal event
            RaiseEvent AdapterWasUpdated(Me)

        Else

            AdapterInterface.EnterBootloader()

        End If

    End Sub

    Private Sub AdapterStatusColorsSplitContainerPanel1MouseHoverHandler(sender As Object, e As EventArgs) Handles AdapterStatusColorsSplitContainer.Panel1.MouseHover
        If IsNothing(AdapterInterface) Then Exit Sub

        Dim TargetPanel = CType(sender, SplitterPanel)

        ' Update Status based tooltop if the lest expected occures
        SettingsToolTip.ToolTipTitle = ""

        ' With a fault, the tooltip shows the identify hint, a blank line, then "Low Voltage
        ' Fault".
        If (AdapterInterface.Config.Status.Flags >> 3) And 1 Then
            ' If Low Voltage Fault, show fault
            SettingsToolTip.SetToolTip(TargetPanel, String.Format("{1}{0}{0}{2}",
                                                           vbNewLine,
                                                           "Double Click to Identify Adapter",
                                                           "Low Voltage Fault"))
        Else

            SettingsToolTip.SetToolTip(TargetPanel, "Double Click to Identify Adapter")
        End If

    End Sub

    Private Sub Position1Button_Click(sender As Object, e As EventArgs) Handles Position1Button.Click, Position2Button.Click
        If IsNothing(AdapterInterface) Then Exit Sub

        Dim LocalButton = CType(sender, Button)

        ' Tag holds the designer string "1" or "0", and it compares equal to the number 1 only for
        ' Position2Button. Any other button sets position 1.
        If LocalButton.Tag = 1 Then
            AdapterInterface.SetToPosition2()
        Else
            AdapterInterface.SetToPosition1()
        End If

    End Sub

    Private Sub AutoSwitchControlEnableCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles AutoSwitchControlEnableCheckBox.CheckedChanged

        ' This returns early while the tick or constructor sets the box, so only operator clicks
        ' reach the device.
        If ControlIsInitialized = False Then Exit Sub

        Dim sndr = CType(sender, CheckBox)

        If sndr.Checked = True Then
            AdapterInterface.EnableAutomaticSwitchFunction(True)
        Else
            AdapterInterface.EnableAutomaticSwitchFunction(False)
        End If

    End Sub

    Private Sub SwitchIntervalValue_DoubleClick(sender As Object, e As EventArgs) Handles SwitchIntervalValue.DoubleClick

        If ControlIsInitialized = False Then Exit Sub

        ' If we are firmware updating, don't do anything
        If IsFirstRun = True Then
            ' IsFirstRun stays True until a tick has run with a received update, so interval edits
            ' wait until the device state is known.
            Exit Sub
        ElseIf AdapterInterface.IsConnected = False Then
            Exit Sub
        End If

        ' The interval cannot be edited while the device reports auto-switching on.
        If (AdapterInterface.Config.Status.Flags >> 0) And 1 Then
            MessageBox.Show("Can't adjust time while auto-switching is enabled", "Switch Interval Error")
            Exit Sub
        End If

        ' Get Timespan value of next switch
        Dim TempInterval As TimeSpan = TimeSpan.FromTicks(CLng(AdapterInterface.Config.Status.AutomaticSwitchInterval) * TimeSpan.TicksPerSecond)
        Dim LocalString As String = String.Format("{0:g}", TempInterval.ToString())

        Dim UserEntry = InputBox("Switch Interval [hh:mm:ss]", "Switch Interval", LocalString)

        ' InputBox returns "" on Cancel, so an empty entry sends nothing.
        If UserEntry.Length > 0 Then

            ' Validate input here and send value, otherwise don;t send value if it is invalid, "equal/less than" zero
            Try

                ' I can create a timespan from the input as "Global.System.TimeSpan.Parse()
                ' Value is in Seconds
                Dim TempTimeSpan As TimeSpan = TimeSpan.Parse(UserEntry)
                ' CUInt rounds half to even and throws OverflowException on negatives. For
                ' example, "00:00:00.5" gives 0 and is rejected, and "-00:00:10" lands in the
                ' OverflowException branch. A bare number parses as days, so "90" gives 7,776,000
                ' seconds.
                Dim TempNumberOfSeconds As UInteger = CUInt(TempTimeSpan.TotalSeconds)

                If TempNumberOfSeconds > 0 Then
                    AdapterInterface.SetSwitchInterval(TempNumberOfSeconds)
                Else
                    MessageBox.Show("An input field is out of range [hh:mm:ss] with a time greater than zero.", "Switch Interval Out of Range Error")
                End If

            Catch ex As FormatException

                MessageBox.Show("Interval is not in correct format [hh:mm:ss].", "Switch Interval Input Error")

            Catch ex As OverflowException

                MessageBox.Show("An input field is out of range [hh:mm:ss].", "Switch Interval Out of Range Error")

            Catch ex As Exception

            End Try

        End If

    End Sub

    Public Function GetId() As Byte
        Return MyId
    End Function

    ''' <summary>
    ''' This is raised from the firmware menu path with this control as sender.
    ''' </summary>
    Public Event AdapterWasUpdated(ByRef sender As MiniWaveguideSwitchControl)

End Class
