' A user control that shows one communication adapter and passes the user's actions on to it. The
' constructor connects the adapter and starts a 250 ms timer. The adapter's events only set flags.
' Each timer tick then reads the adapter's current Config and repaints the title, the serial and
' Ethernet indicator panels and the summary label. Menu, double-click and button handlers call the
' adapter directly. After PrepareForDismissal drops the adapter, the IsNothing guards make those
' handlers return at once.
Option Explicit On

Imports System.ComponentModel
Imports GarviVex.MissionCommInterfaceSelectionAdapter

Public Class MissionCommInterfaceSelectControl

    ''' <summary>
    ''' Raised only from the firmware update menu handler, and only when bit 6 of the ProjectId
    ''' flags is set.
    ''' </summary>
    Public Event AdapterWasUpdated(ByRef sender As MissionCommInterfaceSelectControl)
    ''' <summary>
    ''' Has the same signature as SetFirmwareUpdateControlsTextAndValue, so that method can be
    ''' handed to Me.Invoke when a progress event arrives off the UI thread.
    ''' </summary>
    Public Delegate Sub SetFirmwareUpdateControlsTextAndValueDelegate(ByVal UpdateEvent As String,
                                                                      ByVal UpdateProgresBarValue As Integer)
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on the tick handler binds to it; its interval is
    ''' set and it is started in the constructor.
    ''' </summary>
    Private WithEvents UpdateLabelsAndControlsTimer As Timer = New Timer()
    ''' <summary>
    ''' Declared WithEvents so the status, config and firmware handlers below bind to it; it is
    ''' created here but only connected in the constructor.
    ''' </summary>
    Private WithEvents AdapterInterface As MissionCommInterfaceSelectionAdapter = New MissionCommInterfaceSelectionAdapter()
    ''' <summary>
    ''' Zero-based slot index; every title shows MyId + 1, so Index 0 appears as "1:".
    ''' </summary>
    Private MyId As Byte = 0 ' Default to 0
    ''' <summary>
    ''' Set by the adapter's FirmwareUpdateAvailable event and never cleared; read by the tick
    ''' handler and the menu Opening handler.
    ''' </summary>
    Private FirmwareUpdateAvailableFlag As Boolean = False
    Private HaveAlreadyCheckedForFirmwareUpdate As Boolean = False
    ''' <summary>
    ''' Stays False until the first status or config event, and until then each timer tick returns
    ''' without painting.
    ''' </summary>
    Private AdapterStatusUpdateReceived As Boolean = False
    Private ControlIsInitialized As Boolean = False
    Private IsFirstRun As Boolean = True
    ''' <summary>
    ''' Enabled colour (0,255,30) marks the selected interface; disabled colour (75,82,76) marks the
    ''' others; ForeColor is always set equal to BackColor.
    ''' </summary>
    Private EnabledStatusRedValue As Byte = 0
    Private EnabledStatusGreenValue As Byte = 255
    Private EnabledStatusBlueValue As Byte = 30
    Private DisabledStatusRedValue As Byte = 75
    Private DisabledStatusGreenValue As Byte = 82
    Private DisabledStatusBlueValue As Byte = 76

    ''' <summary>
    ''' When CommPort is Nothing no connection is tried, and the title and status panel keep their
    ''' designer values; the timer is still started.
    ''' </summary>
    Sub New(ByVal Index As Byte, ByVal CommPort As String)
        InitializeComponent()

        MyId = Index

        If IsNothing(CommPort) = False Then
            If AdapterInterface.Connect(CommPort) Then
                ' For Index 2, alias "Lab" and port "COM5" the title reads "3: Lab [COM5]" and is
                ' underlined.
                Dim AdapterAlias As String = AdapterInterface.GetDeviceAlias(False)

                ' Update TitleText: Index:Alias[CommPortName]                
                DeviceMonitorAndControlGroupBox.Text = $"{MyId + 1}: {AdapterAlias} [{CommPort}]"
                DeviceMonitorAndControlGroupBox.Font = New Font(DeviceMonitorAndControlGroupBox.Font, FontStyle.Underline)

                Me.AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlLight)
                Me.AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlLight)
            Else
                ' A failed Connect shows the slot as disconnected and paints the status panel
                ' dark.
                DeviceMonitorAndControlGroupBox.Text = $"{MyId + 1}: [Disconnected]"

                Me.AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
                Me.AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
            End If
        End If
        ' Left empty until the first tick after a status or config event writes the interface
        ' summary.
        Me.SummaryLabel.Text = ""

        ' Configure and kick the timers...        
        UpdateLabelsAndControlsTimer.Interval = 250
        ' The timer starts right away, but ticks do nothing until AdapterStatusUpdateReceived
        ' becomes True.
        UpdateLabelsAndControlsTimer.Enabled = True

        ControlIsInitialized = True

    End Sub

    Public Function IsConnected() As Boolean
        Return AdapterInterface.IsConnected
    End Function

    ''' <summary>
    ''' The comm link is closed before the references are dropped. Setting the WithEvents fields to
    ''' Nothing detaches their Handles handlers. Afterwards IsConnected must not be called, and the
    ''' handlers of the user's actions do nothing.
    ''' </summary>
    Public Sub PrepareForDismissal()
        AdapterInterface.CloseComm()

        UpdateLabelsAndControlsTimer.Enabled = False
        UpdateLabelsAndControlsTimer = Nothing
        AdapterInterface = Nothing

        ' Paints the same disconnected state as a failed connect and greys out both interface
        ' indicators.
        DeviceMonitorAndControlGroupBox.Text = $"{MyId + 1}: [Disconnected]"
        Me.AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        Me.AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)

        Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor = Color.FromArgb(DisabledStatusRedValue, DisabledStatusGreenValue, DisabledStatusBlueValue)
        Me.CommunicationInterfaceSelectedSplitContainer.Panel1.ForeColor = Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor
        Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor = Color.FromArgb(DisabledStatusRedValue, DisabledStatusGreenValue, DisabledStatusBlueValue)
        Me.CommunicationInterfaceSelectedSplitContainer.Panel2.ForeColor = Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor
    End Sub

    ''' <summary>
    ''' Only records the availability; the title suffix and the menu item appear on the next tick or
    ''' menu opening.
    ''' </summary>
    Public Sub FirmwareUpdateAvailable() Handles AdapterInterface.FirmwareUpdateAvailable
        FirmwareUpdateAvailableFlag = True
    End Sub

    ''' <summary>
    ''' Rebuilds the title from the adapter's Config on every tick, so it replaces the constructor's
    ''' text. This title has no space after the colon: slot 1, alias "Lab" and port "COM5" give
    ''' "1:Lab [COM5]".
    ''' </summary>
    Private Sub UpdateLabelsAndControlsTimerTickHandler(ByVal Sender As Object, ByVal e As EventArgs) Handles UpdateLabelsAndControlsTimer.Tick
        ' A Static local keeps its value between calls, so the flag stops a tick from running its
        ' body while an earlier tick has not yet reached the end.
        Static TimerIsLocked As Boolean = False
        Dim AdapterTitleNameString As String
        Dim InterfaceStatusText As String

        ' Check and set monitor/update "mutex"
        If TimerIsLocked = True Then
            Exit Sub
        End If
        ' If we haven't seen an update yet, just return...
        If Me.AdapterStatusUpdateReceived = False Then
            Exit Sub
        End If

        TimerIsLocked = True

        If IsFirstRun = True Then
            ControlIsInitialized = False
            ControlIsInitialized = True
            IsFirstRun = False
        End If

        If Me.FirmwareUpdateAvailableFlag = True Then
            ' With the flag set, the example becomes "1:Lab [COM5] - Firmware Update Available".
            AdapterTitleNameString = $"{MyId + 1}:{BytestoSanitizedString(AdapterInterface.Config.DeviceAlias)} [{AdapterInterface.GetAdapterVcpPortName}] - Firmware Update Available"
        Else
            AdapterTitleNameString = $"{MyId + 1}:{BytestoSanitizedString(AdapterInterface.Config.DeviceAlias)} [{AdapterInterface.GetAdapterVcpPortName}]"
        End If

        ' The group box text is only assigned when it differs, and each indicator colour below is
        ' only written when it changes.
        If DeviceMonitorAndControlGroupBox.Text <> AdapterTitleNameString Then
            DeviceMonitorAndControlGroupBox.Text = AdapterTitleNameString
        End If

        ' -----------------------------------------
        InterfaceStatusText = ""

        ' Panel1 is the serial indicator and Panel2 the Ethernet one. Any value other than 0, 1 or
        ' 2 leaves both colours unchanged and sets the summary to an empty string.
        Select Case AdapterInterface.Config.Status.InterfaceConfiguration
            Case (0) ' Disconnected
                InterfaceStatusText = "All Interfaces Disconnected"
                If Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor <> Color.FromArgb(DisabledStatusRedValue, DisabledStatusGreenValue, DisabledStatusBlueValue) Then
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor = Color.FromArgb(DisabledStatusRedValue, DisabledStatusGreenValue, DisabledStatusBlueValue)
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel1.ForeColor = Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor
                End If
                If Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor <> Color.FromArgb(DisabledStatusRedValue, DisabledStatusGreenValue, DisabledStatusBlueValue) Then
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor = Color.FromArgb(DisabledStatusRedValue, DisabledStatusGreenValue, DisabledStatusBlueValue)
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel2.ForeColor = Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor
                End If
            Case (1) ' Serial Selected
                InterfaceStatusText = "Serial Interface Selected"
                If Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor <> Color.FromArgb(EnabledStatusRedValue, EnabledStatusGreenValue, EnabledStatusBlueValue) Then
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor = Color.FromArgb(EnabledStatusRedValue, EnabledStatusGreenValue, EnabledStatusBlueValue)
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel1.ForeColor = Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor
                End If
                If Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor <> Color.FromArgb(DisabledStatusRedValue, DisabledStatusGreenValue, DisabledStatusBlueValue) Then
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor = Color.FromArgb(DisabledStatusRedValue, DisabledStatusGreenValue, DisabledStatusBlueValue)
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel2.ForeColor = Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor
                End If
            Case (2) ' Ethernet
                InterfaceStatusText = "Ethernet Interface Selected"
                If Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor <> Color.FromArgb(DisabledStatusRedValue, DisabledStatusGreenValue, DisabledStatusBlueValue) Then
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor = Color.FromArgb(DisabledStatusRedValue, DisabledStatusGreenValue, DisabledStatusBlueValue)
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel1.ForeColor = Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor
                End If
                If Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor <> Color.FromArgb(EnabledStatusRedValue, EnabledStatusGreenValue, EnabledStatusBlueValue) Then
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor = Color.FromArgb(EnabledStatusRedValue, EnabledStatusGreenValue, EnabledStatusBlueValue)
                    Me.CommunicationInterfaceSelectedSplitContainer.Panel2.ForeColor = Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor
                End If
            Case Else
        End Select
        If Me.SummaryLabel.Text <> InterfaceStatusText Then
            Me.SummaryLabel.Text = InterfaceStatusText
        End If

        TimerIsLocked = False
    End Sub

    ''' <summary>
    ''' The payload is ignored; the tick handler reads AdapterInterface.Config itself.
    ''' </summary>
    Private Sub StatusUpdateReceived(ByRef StatusUpdate As sStatus) Handles AdapterInterface.StatusUpdateReceived
        AdapterStatusUpdateReceived = True
    End Sub

    ''' <summary>
    ''' The first config event starts a single firmware check; its result arrives later through the
    ''' FirmwareUpdateAvailable handler.
    ''' </summary>
    Private Sub ConfigUpdateReceived(ByRef ConfigUpdate As sConfig) Handles AdapterInterface.ConfigUpdateReceived
        AdapterStatusUpdateReceived = True
        If HaveAlreadyCheckedForFirmwareUpdate = False Then
            HaveAlreadyCheckedForFirmwareUpdate = True
            AdapterInterface.CheckForFirmwareUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking the status panel asks the adapter to identify itself.
    ''' </summary>
    Private Sub AdapterStatusColorsSplitContainer_Panel1_DoubleClick(sender As Object, e As EventArgs) Handles AdapterStatusColorsSplitContainer.Panel1.DoubleClick
        If IsNothing(AdapterInterface) Then Exit Sub
        AdapterInterface.Identify()
    End Sub

    Private Sub SetAliasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetAliasToolStripMenuItem.Click
        If IsNothing(AdapterInterface) Then Exit Sub
        Dim NewvalInput As String

        ' The box is prefilled with the current alias. Cancel or an emptied box returns "" and
        ' changes nothing, a single space gets a warning, and any other text is sent to the
        ' adapter.
        NewvalInput = InputBox("Set Unit Alias", "Unit Alias", BytestoSanitizedString(AdapterInterface.Config.DeviceAlias))

        If NewvalInput = " " Then
            MessageBox.Show("Please enter valid alias")
        ElseIf NewvalInput = "" Then
        Else
            AdapterInterface.SetAlias(NewvalInput)
        End If
    End Sub

    ''' <summary>
    ''' The menu item appears only once the adapter has reported an available update.
    ''' </summary>
    Private Sub AdapterConfigurationMenuStrip_Opening(sender As Object, e As CancelEventArgs) Handles AdapterConfigurationMenuStrip.Opening
        If Me.FirmwareUpdateAvailableFlag = True Then
            Me.UpdateFirmwareToolStripMenuItem.Visible = True
        Else
            Me.UpdateFirmwareToolStripMenuItem.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Puts only the percentage in the title: 42 gives "Firmware Update - 42%".
    ''' </summary>
    Private Sub SetFirmwareUpdateControlsTextAndValue(ByVal UpdateEvent As String, ByVal UpdateProgresBarValue As Integer)
        Dim ProgresBarText As String = $"Firmware Update - {UpdateProgresBarValue}%"

        If DeviceMonitorAndControlGroupBox.Text <> ProgresBarText Then
            DeviceMonitorAndControlGroupBox.Text = ProgresBarText
        End If
    End Sub

    ''' <summary>
    ''' Builds the same text first and returns early when the title already shows it, so repeated
    ''' percentages are not marshalled.
    ''' </summary>
    Private Sub FirmwareUpdateEventStatus(ByVal UpdateEvent As String, ByVal UpdateProgresBarValue As Integer) Handles AdapterInterface.FirmwareUpdateEventStatus
        Dim ProgresBarText As String = $"Firmware Update - {UpdateProgresBarValue}%"

        ' See if the revised group box text has already been set...
        If DeviceMonitorAndControlGroupBox.Text = ProgresBarText Then
            ' If so, just exit sub...
            Exit Sub
        Else
            ' If this callback was generated from a separate thread, execute the update from the main thread...
            If DeviceMonitorAndControlGroupBox.InvokeRequired Then
                ' Invoke a delegated/threaded call
                Dim InvokedDelegateFunctionPointer As New SetFirmwareUpdateControlsTextAndValueDelegate(AddressOf SetFirmwareUpdateControlsTextAndValue)

                ' Me.Invoke runs the delegate on the UI thread and waits for it to finish.
                Me.Invoke(InvokedDelegateFunctionPointer, UpdateEvent, UpdateProgresBarValue)
            Else
                ' Otherwise, just invoke the block update...
                SetFirmwareUpdateControlsTextAndValue(UpdateEvent, UpdateProgresBarValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped here and not restarted, so ticks no longer replace the progress title
    ''' with the alias title.
    ''' </summary>
    Private Sub UpdateFirmwareToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateFirmwareToolStripMenuItem.Click
        If IsNothing(AdapterInterface) Then Exit Sub
        UpdateLabelsAndControlsTimer.Enabled = False
        ' Confirm we can actually perform a firmware update first...        
        If ((AdapterInterface.Config.ProjectId.Flags >> 6) And &H1) > 0 Then
            AdapterInterface.CheckForFirmwareUpdate()
            ' The event is raised straight after the check is requested, with no wait for its
            ' result.
            RaiseEvent AdapterWasUpdated(Me)
        Else
            AdapterInterface.EnterBootloader()
        End If
    End Sub

    ''' <summary>
    ''' The tooltip text is set each time the pointer hovers over the status panel.
    ''' </summary>
    Private Sub AdapterStatusColorsSplitContainerPanel1MouseHoverHandler(sender As Object, e As EventArgs) Handles AdapterStatusColorsSplitContainer.Panel1.MouseHover
        Dim SplitterContainerPanelObject As SplitterPanel = sender

        SettingsToolTip.ToolTipTitle = ""
        SettingsToolTip.SetToolTip(SplitterContainerPanelObject, "Double Click to Identify Adapter")
    End Sub

    ''' <summary>
    ''' One handler serves all three buttons and branches on each button's Tag: -1 disconnects, 0
    ''' selects serial, and any other value selects Ethernet.
    ''' </summary>
    Private Sub Position1Button_Click(sender As Object, e As EventArgs) Handles SerialInterfaceSelectButton.Click, EthernetInterfaceSelectButton.Click, DisconnectButton.Click
        If IsNothing(AdapterInterface) Then Exit Sub
        Dim SenderButton As Button

        SenderButton = sender

        If SenderButton.Tag = -1 Then
            AdapterInterface.DisconnectCommInterfaces()
        ElseIf SenderButton.Tag = 0 Then
            AdapterInterface.SerialInterfaceFocus()
        Else
            AdapterInterface.EthernetInterfaceFocus()
        End If
    End Sub

    ''' <summary>
    ''' Returns the zero-based index given to the constructor, not the displayed number.
    ''' </summary>
    Function GetId() As Byte
        Return MyId
    End Function
End Class
