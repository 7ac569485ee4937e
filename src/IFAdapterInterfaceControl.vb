' A Windows Forms user control that monitors and drives one IF adapter over a serial port. The
' constructor connects and sets the control's initial look. The interface's StatusUpdateReceived
' event only sets a flag, and a 500 ms UI timer then repaints three colored indicators and the
' title from the cached Config.Status. User double-clicks, trackbar scrolls and attenuation
' choices are sent back through the same interface object, and ControlIsInitialized keeps the
' controls' own initial syncing from being echoed to the device. Firmware progress is the one
' event that writes a control directly, marshalled with Invoke, and PrepareForDismissal closes the
' port and drops both the timer and the interface.
Imports System.Windows.Forms.Control
Imports System.Threading

Public Class IFAdapterInterfaceControl

    ''' <summary>
    ''' Raised with this control as sender after the Update Firmware menu item is used while the
    ''' device is already in its bootloader, so the owner can react to the update.
    ''' </summary>
    Public Event AdapterWasUpdated(ByRef sender As IFAdapterInterfaceControl)

    ''' <summary>
    ''' RGB components of the indicator colors. Each of the three outputs (IF, 10 MHz, 50 MHz) has
    ''' an enabled and a disabled shade, chosen from the status flag bits in
    ''' UpdateControlLabelsWithStatus and reset to the disabled shade by the constructor and
    ''' PrepareForDismissal.
    ''' </summary>
    Private IfEnabledStatusRedValue As Byte = 0
    Private IfEnabledStatusGreenValue As Byte = 255
    Private IfEnabledStatusBlueValue As Byte = 30
    Private IfDisabledStatusRedValue As Byte = 75
    Private IfDisabledStatusGreenValue As Byte = 82
    Private IfDisabledStatusBlueValue As Byte = 76

    Private TenMHzReferenceEnabledStatusRedValue As Byte = 0
    Private TenMHzReferenceEnabledStatusGreenValue As Byte = 115
    Private TenMHzReferenceEnabledStatusBlueValue As Byte = 255
    Private TenMHzReferenceDisabledStatusRedValue As Byte = 0
    Private TenMHzReferenceDisabledStatusGreenValue As Byte = 37
    Private TenMHzReferenceDisabledStatusBlueValue As Byte = 82

    Private FiftyMHzReferenceEnabledStatusRedValue As Byte = 156
    Private FiftyMHzReferenceEnabledStatusGreenValue As Byte = 71
    Private FiftyMHzReferenceEnabledStatusBlueValue As Byte = 6
    Private FiftyMHzReferenceDisabledStatusRedValue As Byte = 50
    Private FiftyMHzReferenceDisabledStatusGreenValue As Byte = 23
    Private FiftyMHzReferenceDisabledStatusBlueValue As Byte = 2

    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so the tick handler can write controls
    ''' without Invoke. Declared WithEvents, so setting it to Nothing also detaches the Tick
    ''' handler.
    ''' </summary>
    Private WithEvents UpdateLabelsAndControlsTimer As New Windows.Forms.Timer
    ''' <summary>
    ''' WithEvents binds the Handles clauses below, and setting it to Nothing in PrepareForDismissal
    ''' detaches them.
    ''' </summary>
    Private WithEvents AdapterInterface As New IfAdapterInterfaceClass
    ''' <summary>
    ''' Zero-based slot index supplied by the owner. Titles show it plus one, so index 0 is labelled
    ''' "1:".
    ''' </summary>
    Private MyId As Byte = 0

    ''' <summary>
    ''' Set by the interface's FirmwareUpdateAvailable event and never cleared here. The timer title
    ''' and the context menu both read it.
    ''' </summary>
    Private FirmwareUpdateAvailableFlag As Boolean = False
    Private HaveAlreadyCheckedForFirmwareUpdate As Boolean = False
    ''' <summary>
    ''' Gates outgoing commands: while False, trackbar scrolls and attenuation changes only update
    ''' the UI. It is False during construction, during the first status sync and after dismissal.
    ''' </summary>
    Private ControlIsInitialized As Boolean = False
    ''' <summary>
    ''' True until the first status has been copied into the trackbar and attenuation selector.
    ''' Later statuses only repaint the indicators, so the user's control positions aren't
    ''' overwritten on every tick.
    ''' </summary>
    Private IsFirstRun As Boolean = True
    ''' <summary>
    ''' Set on the first StatusUpdateReceived and never reset, so from then on each tick repaints
    ''' from the cached status.
    ''' </summary>
    Private StatusUpdateReceivedFlag As Boolean = False
    Private IsAttenuatorAdapter As Boolean = False
    ''' <summary>
    ''' Builds the UI in its disconnected look, then connects only when a port name is given. A
    ''' Nothing port skips both the connected and the disconnected title, leaving the designer's
    ''' text. The timer still starts, but its tick does nothing until a status event sets
    ''' StatusUpdateReceivedFlag.
    ''' </summary>
    Public Sub New(Index As Byte, CommPort As String)

        InitializeComponent()
        MyId = Index
        ' Set while ControlIsInitialized is still False, so the SelectedItemChanged handler
        ' doesn't send an attenuation.
        OutputSettingDomainUpDown.SelectedIndex = 0

        IfStatusSplitContainer.Panel1.BackColor = Color.FromArgb(IfDisabledStatusRedValue, IfDisabledStatusGreenValue, IfDisabledStatusBlueValue)
        ReferenceTypeSplitContainer.Panel1.BackColor = Color.FromArgb(TenMHzReferenceDisabledStatusRedValue, TenMHzReferenceDisabledStatusGreenValue, TenMHzReferenceDisabledStatusBlueValue)
        ReferenceTypeSplitContainer.Panel2.BackColor = Color.FromArgb(FiftyMHzReferenceDisabledStatusRedValue, FiftyMHzReferenceDisabledStatusGreenValue, FiftyMHzReferenceDisabledStatusBlueValue)
        IfStatusSplitContainer.Panel1.ForeColor = IfStatusSplitContainer.Panel1.BackColor
        ReferenceTypeSplitContainer.Panel1.ForeColor = IfStatusSplitContainer.Panel1.BackColor
        ReferenceTypeSplitContainer.Panel2.ForeColor = IfStatusSplitContainer.Panel1.BackColor

        ' Both second panels start hidden and are shown only for the adapter variant matched
        ' below.
        IfStatusSplitContainer.Panel2Collapsed = True
        ReferenceTypeSplitContainer.Panel2Collapsed = True


        If Not IsNothing(CommPort) Then
            If AdapterInterface.Connect(CommPort) Then

                ' Retrieve the device alias.
                Dim DeviceAlias As String = AdapterInterface.GetDeviceAlias(False)
                ' MyId is zero-based. For example, index 0, alias "Bench" and port COM3 give "1:
                ' Bench [COM3]".
                DeviceMonitorAndControlGroupBox.Text = $"{MyId + 1}: {DeviceAlias} [{CommPort}]"

                ' Show that the device is connected
                DeviceMonitorAndControlGroupBox.Font = New Font(DeviceMonitorAndControlGroupBox.Font, FontStyle.Underline)
                ' ControlLight on the status panel marks a live connection. ControlDarkDark, used
                ' for a failed connect and after dismissal, marks none.
                AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlLight)
                AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlLight)

                Dim ReportedAdapterType As SByte = AdapterInterface.GetAdapterType()

                If ReportedAdapterType = IfAdapterInterfaceClass.IF_ATTENUATOR_ADAPTER_TYPE Then
                    IsAttenuatorAdapter = True
                End If

                ' Takes bits 3 to 5 of the project flags. For example, Flags = &H20 (binary 0010
                ' 0000) shifted right by 3 is 4, and And 7 keeps the 4.
                Dim AdapterSubRevision As Byte = (AdapterInterface.Config.ProjectId.Flags >> 3) And 7

                ' The 50 MHz panel is shown only when both the reported type and the sub-revision
                ' equal 4.
                If ReportedAdapterType = IfAdapterInterfaceClass.IF_ADAPTER_TYPE And AdapterSubRevision = 4 Then
                    ' If the attached device is IF, open all status outputs
                    IfStatusSplitContainer.Panel2Collapsed = False
                    ReferenceTypeSplitContainer.Panel2Collapsed = False
                End If
            Else
                DeviceMonitorAndControlGroupBox.Text = $"{MyId + 1}: [Disconnected]"
                AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
                AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
            End If
        End If

        ' Each tick repaints from AdapterInterface.Config rather than from event arguments.
        UpdateLabelsAndControlsTimer.Interval = 500
        UpdateLabelsAndControlsTimer.Enabled = True

        ' Set last so that nothing assigned above sends a command to the device.
        ControlIsInitialized = True

    End Sub

    Public Function IsConnected() As Boolean
        Return AdapterInterface.IsConnected()
    End Function

    ''' <summary>
    ''' After this call AdapterInterface is Nothing. The handlers of the user's actions check for
    ''' that and do nothing, and ControlIsInitialized keeps the trackbar and output from sending.
    ''' </summary>
    Public Sub PrepareForDismissal()
        ' The timer is disabled before it is released, so no further tick reads AdapterInterface
        ' once it is Nothing.
        AdapterInterface.CloseComm()
        UpdateLabelsAndControlsTimer.Enabled = False
        UpdateLabelsAndControlsTimer = Nothing
        AdapterInterface = Nothing
        ControlIsInitialized = False

        ' Gives the same disconnected look as a failed connect in the constructor, then resets the
        ' indicators to their disabled shades.
        DeviceMonitorAndControlGroupBox.Text = $"{MyId + 1}: [Disconnected]"
        AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)

        IfStatusSplitContainer.Panel1.BackColor = Color.FromArgb(IfDisabledStatusRedValue, IfDisabledStatusGreenValue, IfDisabledStatusBlueValue)
        IfStatusSplitContainer.Panel1.ForeColor = IfStatusSplitContainer.Panel1.BackColor

        ReferenceTypeSplitContainer.Panel1.BackColor = Color.FromArgb(TenMHzReferenceDisabledStatusRedValue, TenMHzReferenceDisabledStatusGreenValue, TenMHzReferenceDisabledStatusBlueValue)
        ReferenceTypeSplitContainer.Panel1.ForeColor = IfStatusSplitContainer.Panel1.BackColor
        ReferenceTypeSplitContainer.Panel2.BackColor = Color.FromArgb(FiftyMHzReferenceDisabledStatusRedValue, FiftyMHzReferenceDisabledStatusGreenValue, FiftyMHzReferenceDisabledStatusBlueValue)
        ReferenceTypeSplitContainer.Panel2.ForeColor = IfStatusSplitContainer.Panel1.BackColor

    End Sub

    ''' <summary>
    ''' Only records the flag. The timer adds the notice to the title, and the context menu shows
    ''' the update item.
    ''' </summary>
    Public Sub FirmwareUpdateAvailable() Handles AdapterInterface.FirmwareUpdateAvailable
        FirmwareUpdateAvailableFlag = True
    End Sub

    ''' <summary>
    ''' After dismissal this returns "Unknown" without touching the interface. In bootloader mode it
    ''' shows "BOOTLOADER" instead of asking for a version.
    ''' </summary>
    Private Function GetFirmwareVersionDisplayString() As String
        If IsNothing(AdapterInterface) Then
            Return "Unknown"
        End If
        If AdapterInterface.IsInBootloader() Then
            Return "BOOTLOADER"
        Else
            Return AdapterInterface.GetFirmwareVersionString()
        End If
    End Function

    ''' <summary>
    ''' Stays idle until the first status arrives. The title is rebuilt each tick from the cached
    ''' alias and port, and it is assigned only when it differs, so an unchanged title isn't
    ''' rewritten twice a second.
    ''' </summary>
    Private Sub UpdateLabelsAndControlsTimerTickHandler(Sender As Object, e As EventArgs) Handles UpdateLabelsAndControlsTimer.Tick

        If StatusUpdateReceivedFlag Then

            Dim NewDeviceMonitorAndControlGroupBoxText As String
            If FirmwareUpdateAvailableFlag Then
                NewDeviceMonitorAndControlGroupBoxText = $"{MyId + 1}:{VariousGlobalFunctionsAndSuch.BytestoSanitizedString(AdapterInterface.Config.DeviceAlias)} [{AdapterInterface.GetAdapterVcpPortName()}] - Firmware Update Available"
            Else
                NewDeviceMonitorAndControlGroupBoxText = $"{MyId + 1}:{VariousGlobalFunctionsAndSuch.BytestoSanitizedString(AdapterInterface.Config.DeviceAlias)} [{AdapterInterface.GetAdapterVcpPortName()}]"
            End If

            If NewDeviceMonitorAndControlGroupBoxText <> DeviceMonitorAndControlGroupBox.Text Then
                DeviceMonitorAndControlGroupBox.Text = NewDeviceMonitorAndControlGroupBoxText
            End If

            UpdateControlLabelsWithStatus(AdapterInterface.Config.Status)

        End If

    End Sub

    ''' <summary>
    ''' Copies the cached status into the controls. On the first call only, it seeds the frequency
    ''' trackbar and attenuation selector with ControlIsInitialized held False, so those writes
    ''' don't echo commands back. On every call it recolors the three indicators from flag bits 0, 1
    ''' and 3.
    ''' </summary>
    Private Sub UpdateControlLabelsWithStatus(ByRef StatusUpdate As IfAdapterInterfaceClass.sStatus)

        If IsFirstRun Then
            ControlIsInitialized = False
            If Not IsAttenuatorAdapter Then
                ' IFFrequency is in Hz and the trackbar counts in 10 MHz steps. For example,
                ' 1,500,000,000 / 10,000,000 = 150. The TrackBar throws for values outside 90 to
                ' 210 (0.90 to 2.10 GHz), so those are held at the nearer end.
                FrequencySelectTrackbar.Value = Math.Max(FrequencySelectTrackbar.Minimum, Math.Min(FrequencySelectTrackbar.Maximum, CInt(StatusUpdate.IFFrequency / 10000000)))
                ' Uses the raw frequency, not the clamped trackbar value. For example,
                ' 1,500,000,000 / 1,000,000,000 formatted as 0.00 reads "Frequency: 1.50GHz".
                FrequencySelectGroupBox.Text = $"Frequency: {AdapterInterface.Config.Status.IFFrequency / 1000000000:0.00}GHz"
            Else
                ' For attenuator adapters the frequency group is disabled and the trackbar keeps
                ' its designed position.
                If FrequencySelectGroupBox.Enabled Then
                    FrequencySelectGroupBox.Enabled = False
                End If
            End If

            ' Maps attenuation to a selector index in steps of 25. CInt rounds to the nearest
            ' whole number (ties to even), so 100 gives 4 and 38 gives 2 (from 1.52).
            Dim CurrentStepAttenuationSelectionWithin25StepRange As Integer = CInt(StatusUpdate.StepAttenuation / 25)
            ' There are 128 entries, and indexes from that count up fall back to index 0.
            If CurrentStepAttenuationSelectionWithin25StepRange >= OutputSettingDomainUpDown.Items.Count Then
                CurrentStepAttenuationSelectionWithin25StepRange = 0
            End If

            OutputSettingDomainUpDown.SelectedIndex = CurrentStepAttenuationSelectionWithin25StepRange
            ' Re-enabled only after both controls are set. From here on, user changes are sent to
            ' the device.
            ControlIsInitialized = True
            IsFirstRun = False
        End If


        ' Bit 0 (&H1) drives the IF indicator, bit 1 (&H2) the 10 MHz one and bit 3 (&H8) the 50
        ' MHz one. The same masks decide the double-click toggles and tooltips below.
        If (StatusUpdate.Flags And &H1) > 0 Then
            IfStatusSplitContainer.Panel1.BackColor = Color.FromArgb(IfEnabledStatusRedValue, IfEnabledStatusGreenValue, IfEnabledStatusBlueValue)
            IfStatusSplitContainer.Panel1.ForeColor = IfStatusSplitContainer.Panel1.BackColor
        Else
            IfStatusSplitContainer.Panel1.BackColor = Color.FromArgb(IfDisabledStatusRedValue, IfDisabledStatusGreenValue, IfDisabledStatusBlueValue)
            IfStatusSplitContainer.Panel1.ForeColor = IfStatusSplitContainer.Panel1.BackColor
        End If

        If (StatusUpdate.Flags And &H2) > 0 Then
            ReferenceTypeSplitContainer.Panel1.BackColor = Color.FromArgb(TenMHzReferenceEnabledStatusRedValue, TenMHzReferenceEnabledStatusGreenValue, TenMHzReferenceEnabledStatusBlueValue)
            ReferenceTypeSplitContainer.Panel1.ForeColor = IfStatusSplitContainer.Panel1.BackColor
        Else
            ReferenceTypeSplitContainer.Panel1.BackColor = Color.FromArgb(TenMHzReferenceDisabledStatusRedValue, TenMHzReferenceDisabledStatusGreenValue, TenMHzReferenceDisabledStatusBlueValue)
            ReferenceTypeSplitContainer.Panel1.ForeColor = IfStatusSplitContainer.Panel1.BackColor
        End If

        If (StatusUpdate.Flags And &H8) > 0 Then
            ReferenceTypeSplitContainer.Panel2.BackColor = Color.FromArgb(FiftyMHzReferenceEnabledStatusRedValue, FiftyMHzReferenceEnabledStatusGreenValue, FiftyMHzReferenceEnabledStatusBlueValue)
            ReferenceTypeSplitContainer.Panel2.ForeColor = IfStatusSplitContainer.Panel1.BackColor
        Else
            ReferenceTypeSplitContainer.Panel2.BackColor = Color.FromArgb(FiftyMHzReferenceDisabledStatusRedValue, FiftyMHzReferenceDisabledStatusGreenValue, FiftyMHzReferenceDisabledStatusBlueValue)
            ReferenceTypeSplitContainer.Panel2.ForeColor = IfStatusSplitContainer.Panel1.BackColor
        End If

    End Sub

    ''' <summary>
    ''' Only sets a flag and leaves the repaint to the timer. The check flag is set before the call,
    ''' so a firmware check is requested just once, on the first status.
    ''' </summary>
    Private Sub StatusUpdateReceived() Handles AdapterInterface.StatusUpdateReceived

        StatusUpdateReceivedFlag = True


        If Not HaveAlreadyCheckedForFirmwareUpdate Then

            HaveAlreadyCheckedForFirmwareUpdate = True
            AdapterInterface.CheckForFirmwareUpdate()

        End If

    End Sub

    ''' <summary>
    ''' The label shows Value / 100 GHz even before initialization, so 150 reads "1.50GHz". The
    ''' value sent is Value × 10,000,000, so 150 sends 1,500,000,000, the same scale as the
    ''' IFFrequency read on the first status.
    ''' </summary>
    Private Sub FrequencySelectTrackbar_Scroll(sender As Object, e As EventArgs) Handles FrequencySelectTrackbar.Scroll
        Dim Trackbar As TrackBar = CType(sender, TrackBar)

        FrequencySelectGroupBox.Text = $"Frequency: {Trackbar.Value / 100:0.00}GHz"
        If ControlIsInitialized Then
            AdapterInterface.SetVcoFrequencyInMHz(CDec(Trackbar.Value * 10000000.0))
        End If
    End Sub

    ''' <summary>
    ''' Asks the adapter to identify itself. Ignored after dismissal.
    ''' </summary>
    Private Sub AdapterStatusColorsSplitContainer_Panel1_DoubleClick(sender As Object, e As EventArgs) Handles AdapterStatusColorsSplitContainer.Panel1.DoubleClick
        If IsNothing(AdapterInterface) Then Exit Sub
        AdapterInterface.Identify()
    End Sub

    ''' <summary>
    ''' Toggles from the cached status, not the panel color. The panel changes only when a later
    ''' status reports the new state and the timer repaints.
    ''' </summary>
    Private Sub IfStatusSplitContainer_Panel1_DoubleClick(sender As Object, e As EventArgs) Handles IfStatusSplitContainer.Panel1.DoubleClick
        If IsNothing(AdapterInterface) Then Exit Sub
        If (AdapterInterface.Config.Status.Flags And &H1) > 0 Then
            AdapterInterface.IfDisable()
        Else
            AdapterInterface.IfEnable()
        End If
    End Sub

    Private Sub ReferenceTypeSplitContainer_Panel1_DoubleClick(sender As Object, e As EventArgs) Handles ReferenceTypeSplitContainer.Panel1.DoubleClick
        If IsNothing(AdapterInterface) Then Exit Sub
        If (AdapterInterface.Config.Status.Flags And &H2) > 0 Then
            AdapterInterface.TenMHzDisable()
        Else
            AdapterInterface.TenMHzEnable()
        End If
    End Sub

    Private Sub ReferenceTypeSplitContainer_Panel2_DoubleClick(sender As Object, e As EventArgs) Handles ReferenceTypeSplitContainer.Panel2.DoubleClick
        If IsNothing(AdapterInterface) Then Exit Sub

        If (AdapterInterface.Config.Status.Flags And &H8) > 0 Then
            AdapterInterface.FiftyMHzDisable()
        Else
            AdapterInterface.FiftyMHzEnable()
        End If
    End Sub

    ''' <summary>
    ''' Items are read as numbers and subtracted from 8, so item "3" sends 5 and item "0" sends 8.
    ''' Skipped while ControlIsInitialized is False, which covers the constructor, the first status
    ''' sync and dismissal.
    ''' </summary>
    Private Sub OutputSettingDomainUpDown_SelectedItemChanged(sender As Object, e As EventArgs) Handles OutputSettingDomainUpDown.SelectedItemChanged
        If ControlIsInitialized Then
            Dim Domainupdown As DomainUpDown = CType(sender, DomainUpDown)

            Dim NewAttenuation As Decimal = 8 - CDec(Domainupdown.SelectedItem)

            AdapterInterface.SetAttenuation(NewAttenuation)
        End If
    End Sub

    ''' <summary>
    ''' InputBox returns an empty string on Cancel or an empty entry, and either exits quietly. A
    ''' single space is rejected with a message.
    ''' </summary>
    Private Sub SetAliasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetAliasToolStripMenuItem.Click
        If IsNothing(AdapterInterface) Then Exit Sub
        Dim CurrentlySetAlias As String = VariousGlobalFunctionsAndSuch.BytestoSanitizedString(AdapterInterface.Config.DeviceAlias)

        Dim CurrentDeviceNewAliasFromDialogueBox As String = InputBox("Set Unit Alias", "Unit Alias", CurrentlySetAlias, -1, -1)
        If CurrentDeviceNewAliasFromDialogueBox = " " Then
            MessageBox.Show("Please enter valid alias")
            Exit Sub
        End If
        If CurrentDeviceNewAliasFromDialogueBox = "" Then
            Exit Sub
        End If

        AdapterInterface.SetAlias(CurrentDeviceNewAliasFromDialogueBox)

    End Sub

    ''' <summary>
    ''' Rebuilt each time the menu opens. The Update Firmware item appears only after the interface
    ''' has reported an update, and the version text is read fresh.
    ''' </summary>
    Private Sub AdapterConfigurationMenuStrip_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles AdapterConfigurationMenuStrip.Opening
        If FirmwareUpdateAvailableFlag Then
            UpdateFirmwareToolStripMenuItem.Visible = True
        Else
            UpdateFirmwareToolStripMenuItem.Visible = False
        End If

        FirmwareVersionToolStripMenuItem.Text = $"Firmware: {GetFirmwareVersionDisplayString()}"

    End Sub

    ''' <summary>
    ''' Writes the progress percent into the title on the UI thread, so 42 gives "Firmware Update -
    ''' 42%". The comparison is repeated because the caller's check ran before marshalling.
    ''' </summary>
    Private Sub SetFirmwareUpdateControlsTextAndValue(ByVal UpdateEvent As String, ByVal UpdateProgresBarValue As Integer)
        Dim NewText As String = $"Firmware Update - {UpdateProgresBarValue}%"
        If DeviceMonitorAndControlGroupBox.Text <> NewText Then
            DeviceMonitorAndControlGroupBox.Text = NewText
        End If

    End Sub

    ''' <summary>
    ''' Matches SetFirmwareUpdateControlsTextAndValue so that it can be passed to Control.Invoke.
    ''' </summary>
    Delegate Sub SetFirmwareUpdateControlsTextAndValueDelegate(ByVal UpdateEvent As String, ByVal UpdateProgresBarValue As Integer)

    ''' <summary>
    ''' Handles progress that may arrive off the UI thread. When InvokeRequired is true, Me.Invoke
    ''' runs the setter on the UI thread and blocks until it returns. Nothing is done when the title
    ''' already shows that percent.
    ''' </summary>
    Public Sub FirmwareUpdateEventStatus(ByVal UpdateEvent As String, ByVal UpdateProgresBarValue As Integer) Handles AdapterInterface.FirmwareUpdateEventStatus
        Dim NewText As String = $"Firmware Update - {UpdateProgresBarValue}%"
        If DeviceMonitorAndControlGroupBox.Text <> NewText Then

            If DeviceMonitorAndControlGroupBox.InvokeRequired Then
                Dim d As New SetFirmwareUpdateControlsTextAndValueDelegate(AddressOf SetFirmwareUpdateControlsTextAndValue)
                Me.Invoke(d, New Object() {UpdateEvent, UpdateProgresBarValue})
            Else
                SetFirmwareUpdateControlsTextAndValue(UpdateEvent, UpdateProgresBarValue)
            End If

        End If


    End Sub

    ''' <summary>
    ''' The timer is stopped first so its periodic title doesn't overwrite the progress text, and
    ''' nothing here restarts it. In bootloader mode the interface's update check runs and
    ''' AdapterWasUpdated is raised. Otherwise the device is told to enter its bootloader.
    ''' </summary>
    Private Sub UpdateFirmwareToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateFirmwareToolStripMenuItem.Click
        If IsNothing(AdapterInterface) Then Exit Sub
        UpdateLabelsAndControlsTimer.Enabled = False
        If AdapterInterface.IsInBootloader() Then
            AdapterInterface.CheckForFirmwareUpdate()
            RaiseEvent AdapterWasUpdated(Me)
        Else
            AdapterInterface.EnterBootloader()
        End If

    End Sub

    ''' <summary>
    ''' The tooltip follows the cached status at hover time, so it can differ from the panel color
    ''' until the next tick.
    ''' </summary>
    Private Sub IfStatusSplitContainerPanel1MouseHoverHandler(sender As Object, e As EventArgs) Handles IfStatusSplitContainer.Panel1.MouseHover
        If IsNothing(AdapterInterface) Then Exit Sub
        Dim TargetPanel As SplitterPanel = CType(sender, SplitterPanel)

        If (AdapterInterface.Config.Status.Flags And &H1) > 0 Then
            SettingsToolTip.ToolTipTitle = "IF Output:"
            SettingsToolTip.SetToolTip(TargetPanel, $"     Enabled{vbLf}{vbLf}{"[Double Click to Change Setting]"}")
        Else
            SettingsToolTip.ToolTipTitle = "IF Output:"
            SettingsToolTip.SetToolTip(TargetPanel, $"     Disabled{vbLf}{vbLf}{"[Double Click to Change Setting]"}")
        End If
    End Sub
    Private Sub ReferenceTypeSplitContainerPanel1MouseHoverHandler(sender As Object, e As EventArgs) Handles ReferenceTypeSplitContainer.Panel1.MouseHover
        If IsNothing(AdapterInterface) Then Exit Sub
        Dim TargetPanel As SplitterPanel = CType(sender, SplitterPanel)

        ' (Flags >> 1) And 1 tests the same bit as the &H2 mask used elsewhere. Likewise (Flags >>
        ' 3) And 1 below matches &H8.
        If ((AdapterInterface.Config.Status.Flags >> 1) And &H1) > 0 Then
            SettingsToolTip.ToolTipTitle = "10MHz Output:"
            SettingsToolTip.SetToolTip(TargetPanel, $"     Enabled{vbLf}{vbLf}{"[Double Click to Change Setting]"}")
        Else
            SettingsToolTip.ToolTipTitle = "10MHz Output:"
            SettingsToolTip.SetToolTip(TargetPanel, $"     Disabled{vbLf}{vbLf}{"[Double Click to Change Setting]"}")
        End If
    End Sub

    Private Sub ReferenceTypeSplitContainerPanel2MouseHoverHandler(sender As Object, e As EventArgs) Handles ReferenceTypeSplitContainer.Panel2.MouseHover
        If IsNothing(AdapterInterface) Then Exit Sub
        Dim TargetPanel As SplitterPanel = CType(sender, SplitterPanel)

        If ((AdapterInterface.Config.Status.Flags >> 3) And &H1) > 0 Then
            SettingsToolTip.ToolTipTitle = "50MHz Output:"
            SettingsToolTip.SetToolTip(TargetPanel, $"     Enabled{vbLf}{vbLf}{"[Double Click to Change Setting]"}")
        Else
            SettingsToolTip.ToolTipTitle = "50MHz Output:"
            SettingsToolTip.SetToolTip(TargetPanel, $"     Disabled{vbLf}{vbLf}{"[Double Click to Change Setting]"}")
        End If
    End Sub
    ''' <summary>
    ''' Needs no interface, so it has no Nothing check and still shows after dismissal.
    ''' </summary>
    Private Sub AdapterStatusColorsSplitContainerPanel1MouseHoverHandler(sender As Object, e As EventArgs) Handles AdapterStatusColorsSplitContainer.Panel1.MouseHover
        Dim TargetPanel As SplitterPanel = CType(sender, SplitterPanel)

        SettingsToolTip.ToolTipTitle = ""
        SettingsToolTip.SetToolTip(TargetPanel, "Double Click to Identify Adapter")
    End Sub

    ''' <summary>
    ''' Returns the zero-based index passed to the constructor.
    ''' </summary>
    Public Function GetId() As Byte
        Return MyId
    End Function
End Class
