''' <summary>
''' Shows and drives one relay adapter on a serial port. The constructor connects and labels the
''' group box, and adapter events only set flags (update received, firmware update available). A 250
''' ms timer reads those flags and the adapter's Config to refresh the title and the status color.
''' Firmware progress events may arrive off the UI thread and are marshalled through Invoke.
''' PrepareForDismissal closes the port and releases the timer and the interface, after which the
''' menu handlers return early. The context menu shows the firmware item only when the flag is set;
''' clicking it either rechecks and raises AdapterWasUpdated or enters the bootloader, depending on
''' a ProjectId flag bit.
''' </summary>
Public Class RelayController26
    ''' <summary>
    ''' Raised, with the control itself passed ByRef, only from the firmware menu handler, and only
    ''' when ProjectId bit 6 is set, after the refresh timer has been stopped.
    ''' </summary>
    Public Event AdapterWasUpdated(ByRef sender As RelayController26)

    Private WithEvents UpdateLabelsAndControlsTimer As New Timer
    ''' <summary>
    ''' Created when the fields initialize, before the constructor body runs, so it exists even when
    ''' CommPort is Nothing and Connect is never called.
    ''' </summary>
    Private WithEvents AdapterInterface As New SelveniaRelay26Interface

    ' ************************************************************************************************
    ' ************************************************************************************************
    Private MyId As Byte = &H00
    ''' <summary>
    ''' Set only by the adapter's FirmwareUpdateAvailable event and read by the timer title and the
    ''' menu opening; nothing shown ever clears it.
    ''' </summary>
    Private FirmwareUpdateAvailableFlag As Boolean = False

    ''' <summary>
    ''' Ensures CheckForFirmwareUpdate is requested only once, on the first config update.
    ''' </summary>
    Private HaveAlreadyCheckedForFirmwareUpdate As Boolean = False

    ''' <summary>
    ''' Gate for the refresh timer, set by both status and config events and never reset, so after
    ''' the first update every tick refreshes.
    ''' </summary>
    Private AdapterStatusUpdateReceived As Boolean = False
    Private ControlIsInitialized As Boolean = False

    ' ************************************************************************************************
    ' ************************************************************************************************
    Private IsFirstRun As Boolean = True

    ' ************************************************************************************************
    ' ************************************************************************************************
    ' ************************************************************************************************
    ' *                                                                                              *
    ' *  Set Up And Shut Down                                                                        *
    ' *                                                                                              *
    ' ************************************************************************************************
    ' ************************************************************************************************
    Public Sub New(ByVal Index As Byte, ByVal CommPort As String) '  on Construction

        ' This call is required by the designer.
        InitializeComponent()

        ' *******************************************************************************
        ' *******************************************************************************
        MyId = Index

        ' Add any initialization after the InitializeComponent() call.
        If IsNothing(CommPort) = False Then
            ' If CommPort is Nothing, neither branch runs and the group box keeps its designer
            ' text and colors.
            If AdapterInterface.Connect(CommPort) = True Then

                Dim MyAlias As String = AdapterInterface.GetDeviceAlias(False)

                ' Example: Index 2, alias "Pump", port "COM5" gives "3: Pump [COM5]", and the
                ' underlined font marks a live connection.
                DeviceMonitorAndControlGroupBox.Text = String.Format("{0}: {1} [{2}]", MyId + 1, MyAlias, CommPort)
                DeviceMonitorAndControlGroupBox.Font = New Font(DeviceMonitorAndControlGroupBox.Font, FontStyle.Underline)
                AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlLight)
                AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlLight)

            Else
                ' Failed connection: grey-dark panel and no alias, the same look
                ' PrepareForDismissal leaves behind.
                DeviceMonitorAndControlGroupBox.Text = String.Format("{0}: [Disconnected]", MyId + 1)
                AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
                AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)

            End If
        End If

        ' *******************************************************************************
        ' *******************************************************************************

        SummaryLabel.Text = ""
        ' The timer starts even when disconnected, but its handler exits until an adapter event
        ' sets AdapterStatusUpdateReceived.
        UpdateLabelsAndControlsTimer.Interval = 250
        UpdateLabelsAndControlsTimer.Enabled = True
        ControlIsInitialized = True
    End Sub

    Public Function IsConnected() As Boolean
        Return AdapterInterface.IsConnected()
    End Function

    Public Sub PrepareForDismissal()
        ' The port is closed while AdapterInterface is still referenced, and the timer is disabled
        ' before it is released, so no Tick runs against a Nothing interface.
        AdapterInterface.CloseComm()
        UpdateLabelsAndControlsTimer.Enabled = False
        UpdateLabelsAndControlsTimer = Nothing
        ' Setting a WithEvents field to Nothing detaches its Handles handlers, so no further
        ' adapter events reach this control. After this call, IsConnected must not run, because it
        ' dereferences AdapterInterface, and the menu handlers do nothing.
        AdapterInterface = Nothing

        ' Restores the disconnected look so a dismissed control matches one that never connected.
        DeviceMonitorAndControlGroupBox.Text = String.Format("{0}: [Disconnected]", MyId + 1)
        AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlDarkDark)
        AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlDarkDark)

    End Sub

    ''' <summary>
    ''' Only records the flag; the title suffix appears on the next timer tick and the menu item on
    ''' the next menu opening.
    ''' </summary>
    Public Sub FirmwareUpdateAvailable() Handles AdapterInterface.FirmwareUpdateAvailable
        FirmwareUpdateAvailableFlag = True
    End Sub

    ' ************************************************************************************************
    ' ************************************************************************************************
    ' ************************************************************************************************
    ' *                                                                                              *
    ' * User Controll Refresh Code Block                                                             *
    ' *   - Guaranteed to run in the context the main UI thread                                      *
    ' *                                                                                              *
    ' ************************************************************************************************
    ' ************************************************************************************************
    Private Sub UpdateLabelsAndControlsTimerTickHandler(ByVal Sender As Object, ByVal e As System.EventArgs) Handles UpdateLabelsAndControlsTimer.Tick

        ' *******************************************************************************
        ' *  Reentrancy Lockout                                                         *
        ' *******************************************************************************
        Static Lockout As Boolean = False
        ' A Static local in an instance method keeps its value per instance across calls, so a
        ' tick arriving while one is still running returns at once.
        If Lockout = True Then Exit Sub

        ' *******************************************************************************
        ' *  Check for Valid Status Update Received                                         *
        ' *******************************************************************************
        If AdapterStatusUpdateReceived = False Then Exit Sub

        ' Taken only after the update check, so ticks skipped before any update never leave the
        ' lock held.
        Lockout = True

        ' *******************************************************************************
        ' *******************************************************************************
        If IsFirstRun = True Then
            ControlIsInitialized = False

            ControlIsInitialized = True
            IsFirstRun = False
        End If

        ' *******************************************************************************
        ' *  Update Monitor Window Text                                                 *
        ' *******************************************************************************
        Dim MyString As String
        ' The title is rebuilt from the sanitized Config.DeviceAlias and the VCP port name.
        ' Example: "2:Pump [COM5] - Firmware Update Available". There is no space after the colon,
        ' unlike the constructor's "{0}: {1}", so the first tick always rewrites the connect-time
        ' text.
        If FirmwareUpdateAvailableFlag = True Then
            MyString = String.Format("{0}:{1} [{2}] - Firmware Update Available", MyId + 1, VariousGlobalFunctionsAndSuch.BytestoSanitizedString(AdapterInterface.Config.DeviceAlias), AdapterInterface.GetAdapterVcpPortName)
        Else
            MyString = String.Format("{0}:{1} [{2}]", MyId + 1, VariousGlobalFunctionsAndSuch.BytestoSanitizedString(AdapterInterface.Config.DeviceAlias), AdapterInterface.GetAdapterVcpPortName)
        End If

        ' Compared before assigning, so an unchanged title is not set again every 250 ms.
        If DeviceMonitorAndControlGroupBox.Text <> MyString Then
            DeviceMonitorAndControlGroupBox.Text = MyString
        End If

        ' *******************************************************************************
        ' *  Update Monitor And Control Background Color Based on Status                *
        ' *******************************************************************************
        If (AdapterInterface.Config.Status.Flags >> 3 And &H1) > 0 Then
            ' Set the Background Color to red
            If AdapterStatusColorsSplitContainer.Panel1.BackColor <> Color.Red Then
                ' The shift binds tighter than And, so this tests bit 3. Flags &H08 gives (8 >> 3)
                ' And 1 = 1 and the panel turns red; &H07 gives 0. Only BackColor changes, and
                ' ForeColor stays ControlLight.
                AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.Red
            End If
        Else
            ' Resets both colors whenever the background is anything but ControlLight, which also
            ' clears red once bit 3 drops.
            If AdapterStatusColorsSplitContainer.Panel1.BackColor <> Color.FromKnownColor(KnownColor.ControlLight) Then
                AdapterStatusColorsSplitContainer.Panel1.ForeColor = Color.FromKnownColor(KnownColor.ControlLight)
                AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.FromKnownColor(KnownColor.ControlLight)
            End If
        End If

        ' *******************************************************************************
        ' *  Reentrancy Lockout                                                         *
        ' *******************************************************************************
        Lockout = False

    End Sub

    ' ************************************************************************************************
    ' ************************************************************************************************
    ' ************************************************************************************************
    ' *                                                                                              *
    ' *                                                                                              *
    ' *                                                                                              *
    ' ************************************************************************************************
    ' ************************************************************************************************
    Private Sub StatusUpdateReceived(ByRef StatusUpdate As SelveniaRelay26Interface.sStatus) Handles AdapterInterface.StatusUpdateReceived
        ' The status payload is ignored; the timer reads AdapterInterface.Config directly.
        AdapterStatusUpdateReceived = True
    End Sub

    ' ************************************************************************************************
    ' ************************************************************************************************
    ' ************************************************************************************************
    ' *                                                                                              *
    ' *                                                                                              *
    ' *                                                                                              *
    ' ************************************************************************************************
    ' ************************************************************************************************
    Private Sub ConfigUpdateReceived(ByRef ConfigUpdate As SelveniaRelay26Interface.sConfig) Handles AdapterInterface.ConfigUpdateReceived
        ' A config update also unlocks the timer, so the title can appear even before any status
        ' update.
        AdapterStatusUpdateReceived = True

        If HaveAlreadyCheckedForFirmwareUpdate = False Then
            HaveAlreadyCheckedForFirmwareUpdate = True
            ' A result comes back through the FirmwareUpdateAvailable event, which sets the flag
            ' read by the timer and the menu.
            AdapterInterface.CheckForFirmwareUpdate()
        End If
    End Sub

    ' ************************************************************************************************
    ' ************************************************************************************************
    ' ************************************************************************************************
    ' *                                                                                              *
    ' * Setup Tab Interactive Code                                                                   *
    ' *                                                                                              *
    ' ************************************************************************************************
    ' ************************************************************************************************
    ' Menu Item Click Events
    Private Sub SetAliasToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SetAliasToolStripMenuItem.Click
        ' After PrepareForDismissal, AdapterInterface is Nothing and this menu does nothing.
        If IsNothing(AdapterInterface) Then Exit Sub
        Dim ExistingName As String = VariousGlobalFunctionsAndSuch.BytestoSanitizedString(AdapterInterface.Config.DeviceAlias)

        ' InputBox returns "" on Cancel, and the current sanitized alias is offered as the
        ' default.
        Dim MyString As String = InputBox("Set Unit Alias", "Unit Alias", ExistingName)

        ' Only a single space is rejected; "" (Cancel or a cleared box) silently does nothing, and
        ' any other text, including several spaces, goes to SetAlias.
        If MyString = " " Then
            MessageBox.Show("Please enter valid alias")
        ElseIf MyString = "" Then
        Else
            ' The title shows the new alias once the timer reads it back from Config.DeviceAlias.
            AdapterInterface.SetAlias(MyString)
        End If

    End Sub

    ' Context Menu Opening Events 
    Private Sub AdapterConfigurationMenuStrip_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles AdapterConfigurationMenuStrip.Opening
        ' Visibility is recomputed on every opening, so the item appears as soon as the adapter
        ' reports an update.
        If FirmwareUpdateAvailableFlag = True Then
            UpdateFirmwareToolStripMenuItem.Visible = True
        Else
            UpdateFirmwareToolStripMenuItem.Visible = False
        End If
    End Sub

    ' ************************************************************************************************
    ' ************************************************************************************************
    ' ************************************************************************************************
    ' *                                                                                              *
    ' *                                                                                              *
    ' *                                                                                              *
    ' ************************************************************************************************
    ' ************************************************************************************************
    Delegate Sub SetFirmwareUpdateControlsTextAndValueDelegate(ByVal UpdateEvent As String, ByVal UpdateProgresBarValue As Integer)
    ''' <summary>
    ''' Always runs on the UI thread, either called directly or through Invoke. UpdateEvent is
    ''' accepted but not used; only the percentage reaches the group box text.
    ''' </summary>
    Private Sub SetFirmwareUpdateControlsTextAndValue(ByVal UpdateEvent As String, ByVal UpdateProgresBarValue As Integer)
        ' Example: a value of 42 gives "Firmware Update - 42%".
        Dim MyString As String = String.Format("Firmware Update - {0}%", UpdateProgresBarValue)

        ' *******************************************************************************
        ' *  Update Group and Progress Bar Label                                                       *
        ' *******************************************************************************
        If DeviceMonitorAndControlGroupBox.Text <> MyString Then
            DeviceMonitorAndControlGroupBox.Text = MyString
        End If
    End Sub
    ''' <summary>
    ''' This handler can be raised from a non-UI thread, so it either calls the setter directly or
    ''' marshals it via InvokeRequired and Invoke.
    ''' </summary>
    Private Sub FirmwareUpdateEventStatus(ByVal UpdateEvent As String, ByVal UpdateProgresBarValue As Integer) Handles AdapterInterface.FirmwareUpdateEventStatus
        ' A repeat of the same percentage returns here without marshalling to the UI thread.
        Dim MyString As String = String.Format("Firmware Update - {0}%", UpdateProgresBarValue)

        ' *******************************************************************************
        ' *******************************************************************************
        If DeviceMonitorAndControlGroupBox.Text = MyString Then Exit Sub

        ' *******************************************************************************
        ' *******************************************************************************
        If DeviceMonitorAndControlGroupBox.InvokeRequired Then
            Dim MyDelegate As New SetFirmwareUpdateControlsTextAndValueDelegate(AddressOf SetFirmwareUpdateControlsTextAndValue)
            ' Invoke blocks the calling thread until the UI thread has run
            ' SetFirmwareUpdateControlsTextAndValue.
            Invoke(MyDelegate, UpdateEvent, UpdateProgresBarValue)
        Else
            SetFirmwareUpdateControlsTextAndValue(UpdateEvent, UpdateProgresBarValue)
        End If
    End Sub
    Private Sub UpdateFirmwareToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateFirmwareToolStripMenuItem.Click
        If IsNothing(AdapterInterface) Then Exit Sub

        ' Stopped so the next tick does not replace the firmware progress text with the alias
        ' title.
        UpdateLabelsAndControlsTimer.Enabled = False
        ' Shift binds tighter than And, so this tests bit 6, and a nonzero result counts as True.
        ' Flags &H40 gives 1, so it rechecks and raises AdapterWasUpdated; &H3F gives 0, so the
        ' adapter enters the bootloader.
        If AdapterInterface.Config.ProjectId.Flags >> 6 And &H01 Then
            AdapterInterface.CheckForFirmwareUpdate()
            RaiseEvent AdapterWasUpdated(Me)
        Else
            AdapterInterface.EnterBootloader()
        End If

    End Sub

    ' ************************************************************************************************
    ' ************************************************************************************************
    ' ************************************************************************************************
    ' *                                                                                              *
    ' * Get Id                                                                                       *
    ' *                                                                                              *
    ' ************************************************************************************************
    ' ************************************************************************************************
    Public Function GetId() As Byte
        ' Returns the zero-based Index passed to the constructor, one less than the number shown
        ' in the title.
        Return MyId
    End Function
End Class
