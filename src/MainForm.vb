' Keeps a vertical stack of unit controls on the form, one per recognised serial adapter found on
' the COM ports, in step with hardware being plugged and unplugged. Device-change messages and
' AdapterWasUpdated events from the unit controls both enable CommPortScanTimer. Its tick first
' removes units whose IsConnected is false, then rescans the ports to add new ones, so slots and
' unit numbers are freed before the search reuses them. Each unit sits in one of four fixed
' 16-slot arrays, where Nothing marks a free slot, and inside a Panel named "UnitPanel" plus its
' Id; that name is the only link between an array entry and its panel when the unit is removed.
Imports System.Runtime.InteropServices.ComTypes
Imports System.IO.Ports

Public Class MainForm
    ''' <summary>
    ''' Appended to the window title in MainForm_Load.
    ''' </summary>
    Public Const GuiVersion As String = " - 20260810"
    ''' <summary>
    ''' Gives each of the four arrays 16 slots (indices 0 to 15) and caps how many adapters a single
    ''' scan pass records, counted across all types together.
    ''' </summary>
    Private Const MAX_NUMBER_OF_UNITS As Byte = 16
    ''' <summary>
    ''' Used as a one-shot delay: WndProc and the AdapterWasUpdated handlers enable it, and the tick
    ''' handler disables it before pruning and rescanning. Its 1500 ms interval is set at the end of
    ''' MainForm_Load.
    ''' </summary>
    Private WithEvents CommPortScanTimer As New Timer
    ''' <summary>
    ''' One slot array per control type. A Nothing entry is free; the search fills the lowest free
    ''' index, and pruning and form closing set entries back to Nothing.
    ''' </summary>
    Private IfAdapterControlInterfaces(MAX_NUMBER_OF_UNITS - 1) As IFAdapterInterfaceControl
    Private MiniWaveguideSwitchControlInterfaces(MAX_NUMBER_OF_UNITS - 1) As MiniWaveguideSwitchControl
    Private MissionCommInterfaceSelectControlInterfaces(MAX_NUMBER_OF_UNITS - 1) As MissionCommInterfaceSelectControl
    Private RelayController26Interfaces(MAX_NUMBER_OF_UNITS - 1) As RelayController26

    ''' <summary>
    ''' Reacts to device arrival and removal so that units appear or vanish without a manual search;
    ''' every message, handled or not, still reaches MyBase.WndProc at the end.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        If m.Msg = VariousGlobalFunctionsAndSuch.WM_DEVICECHANGE Then
            'Device changed

            If m.WParam = New IntPtr(VariousGlobalFunctionsAndSuch.DBT_DEVNODES_CHANGED) Then

                ' Blocks the UI thread for half a second, then toggles Enabled off and on, which
                ' restarts the countdown. A burst of DBT_DEVNODES_CHANGED messages therefore leads
                ' to one tick about 1500 ms after the last message instead of one scan per
                ' message.
                System.Threading.Thread.Sleep(500)
                CommPortScanTimer.Enabled = False
                CommPortScanTimer.Enabled = True


            End If

        End If

        MyBase.WndProc(m)
    End Sub

    Private Sub SearchAndInitializeUnitInterfaceCommPorts()
        ' GetPorts yields a line-feed separated list. Each piece goes to ReturnComPortFromString,
        ' and pieces that give Nothing are skipped below.
        Dim CommPortsString As String = VariousGlobalFunctionsAndSuch.GetPorts
        Dim CommPortsStringArray() As String = CommPortsString.Split(ControlChars.Lf)
        Dim CounterToMax16Units As Integer = 0
        ' The first pass only records (port, project, adapter type) for recognised adapters.
        ' Controls are built in a second pass, after the probe connection on each port has been
        ' closed.
        Dim SelveniaCircuitPortNotes As New List(Of (ComPortString As String, ProjectId As Byte, AdapterType As SByte))

        Dim ProjectId As Byte
        Dim AdapterType As SByte

        ' A single probe object serves every port: Connect, read both identifiers, then CloseComm
        ' before moving on to the next port.
        Dim Scanner As New SelveniaDiscovery

        For Each Port In CommPortsStringArray


            Dim CommPort As String = VariousGlobalFunctionsAndSuch.ReturnComPortFromString(Port)

            If Not IsNothing(CommPort) Then
                'COM port can be allocated so query the com port

                If (VariousGlobalFunctionsAndSuch.IsSelveniaCircuitSerialInterface(CommPort)) Then


                    ' A port that fails Connect is skipped without notice and is tried again on
                    ' the next scan.
                    If Scanner.Connect(CommPort) Then
                        ' Successfully connected to a serial interface
                        ProjectId = Scanner.GetProjectId
                        AdapterType = Scanner.GetAdapterType


                        ' Only the listed project and adapter pairs are recorded; any other
                        ' combination is ignored. Each accepted pair counts toward the 16-entry
                        ' cap, and pairs beyond the cap are dropped for this pass.
                        Select Case (ProjectId)
                            ' Both IF adapter types are accepted. In the second pass both map to
                            ' the same IFAdapterInterfaceControl class.
                            Case IfAdapterInterfaceClass.PROJECT_ID

                                If AdapterType = IfAdapterInterfaceClass.IF_ADAPTER_TYPE Then
                                    'LML VCO On Demod
                                    If CounterToMax16Units < MAX_NUMBER_OF_UNITS Then
                                        SelveniaCircuitPortNotes.Add((CommPort, ProjectId, AdapterType))
                                        CounterToMax16Units += 1
                                    End If
                                ElseIf AdapterType = IfAdapterInterfaceClass.IF_ATTENUATOR_ADAPTER_TYPE Then
                                    'LML VCO On Mod
                                    If CounterToMax16Units < MAX_NUMBER_OF_UNITS Then
                                        SelveniaCircuitPortNotes.Add((CommPort, ProjectId, AdapterType))
                                        CounterToMax16Units += 1
                                    End If
                                End If
                            ' The relay, mini waveguide switch and mission comm boards share this
                            ' project id and are told apart only by AdapterType.
                            Case SelveniaRelay26Interface.PROJECT_ID

                                If AdapterType = SelveniaRelay26Interface.ADAPTER_TYPE Then
                                    'Relay Controller 26
                                    If CounterToMax16Units < MAX_NUMBER_OF_UNITS Then
                                        SelveniaCircuitPortNotes.Add((CommPort, ProjectId, AdapterType))
                                        CounterToMax16Units += 1
                                    End If
                                ElseIf AdapterType = MiniWaveguideSwitchController.MINI_ADAPTER_TYPE Then
                                    'SPDT Controller (Mini Waveguide Switch Control)

                                    If CounterToMax16Units < MAX_NUMBER_OF_UNITS Then
                                        SelveniaCircuitPortNotes.Add((CommPort, ProjectId, AdapterType))
                                        CounterToMax16Units += 1
                                    End If
                                ElseIf AdapterType = MissionCommInterfaceSelectionAdapter.MISSION_COMM_INTERFACE_SELECTION_ADAPTER_TYPE Then
                                    'Mission Comm Select Board
                                    If CounterToMax16Units < MAX_NUMBER_OF_UNITS Then
                                        SelveniaCircuitPortNotes.Add((CommPort, ProjectId, AdapterType))
                                        CounterToMax16Units += 1
                                    End If
                                End If

                        End Select


                        ' Disconnect from the port so that we can connect to it again when we start initializing units

                        Scanner.CloseComm()

                    End If
                End If 'Serial instrument type check
            End If 'commport sting is it there (could still be free)

        Next
        Scanner = Nothing


        ' Counts the units already on the form across all four arrays; the total seeds the
        ' numbering of new units. Example: units 0, 1 and 2 exist and unit 0 has been pruned. Two
        ' remain, so ControlCounter is 2. UnitPanel2 is already taken, so the next new unit
        ' becomes 3.
        Dim CountOfInit As Integer = IfAdapterControlInterfaces.Count - 1
        Dim CallCounter As Integer
        ' Width and height come only from the first control created in this call. If nothing is
        ' created they stay 0 and fall back to the defaults near the end.
        Dim FormWidth As Integer = 0
        Dim FormHeight As Integer = 0
        Dim ControlCounter As Integer = 0

        For CallCounter = 0 To CountOfInit

            If Not IsNothing(IfAdapterControlInterfaces(CallCounter)) Then
                ControlCounter += 1
            End If


        Next

        CountOfInit = MiniWaveguideSwitchControlInterfaces.Count - 1

        For CallCounter = 0 To CountOfInit
            If Not IsNothing(MiniWaveguideSwitchControlInterfaces(CallCounter)) Then
                ControlCounter += 1
            End If
        Next

        CountOfInit = MissionCommInterfaceSelectControlInterfaces.Count - 1

        For CallCounter = 0 To CountOfInit
            If Not IsNothing(MissionCommInterfaceSelectControlInterfaces(CallCounter)) Then
                ControlCounter += 1
            End If
        Next


        CountOfInit = RelayController26Interfaces.Count - 1
        For CallCounter = 0 To CountOfInit
            If Not IsNothing(RelayController26Interfaces(CallCounter)) Then
                ControlCounter += 1
            End If

        Next

        ' When the scan recorded no adapter, nothing is built, but the form size is still
        ' recomputed below.
        If SelveniaCircuitPortNotes.Count > 0 Then
            ' New units are numbered from the count of controls already held in all four arrays,
            ' skipping any number a unit on the form still holds. That number becomes both the
            ' constructor Id and the panel name "UnitPanel" & number, which pruning looks up later.
            Dim UnitNumber As Byte = ControlCounter
            Dim I As Integer
            Dim AdapterCounter As Integer
            For I = 0 To SelveniaCircuitPortNotes.Count - 1
                While MainControlPanel.Controls.ContainsKey("UnitPanel" & UnitNumber)
                    UnitNumber += 1
                End While
                ProjectId = SelveniaCircuitPortNotes(I).ProjectId
                AdapterType = SelveniaCircuitPortNotes(I).AdapterType

                Select Case (ProjectId)
                    Case IfAdapterInterfaceClass.PROJECT_ID

                        ' Takes the lowest free slot. If all 16 slots are in use, the loop ends
                        ' without creating anything, the note is dropped and UnitNumber is not
                        ' advanced.
                        For AdapterCounter = 0 To IfAdapterControlInterfaces.Count - 1

                            If IsNothing(IfAdapterControlInterfaces(AdapterCounter)) Then
                                ' The control receives the unit number and port name. The handler
                                ' re-enables the scan timer whenever the control raises
                                ' AdapterWasUpdated.
                                IfAdapterControlInterfaces(AdapterCounter) = New IFAdapterInterfaceControl(UnitNumber, SelveniaCircuitPortNotes(I).ComPortString)
                                AddHandler IfAdapterControlInterfaces(AdapterCounter).AdapterWasUpdated, AddressOf AdapterWasUpdated


                                Dim UnitPanel As New Panel
                                With UnitPanel
                                    .Name = "UnitPanel" & UnitNumber
                                    ' The panel is 16 px narrower than the control and takes its
                                    ' height; the control is then docked to fill the panel, so it
                                    ' shrinks to the panel width. Location is the height
                                    ' multiplied by the number of children already in
                                    ' MainControlPanel, which places the panel in the next row.
                                    ' With two 158 px panels present, the new one sits at y = 316.
                                    .Size = New Size(IfAdapterControlInterfaces(AdapterCounter).Size.Width - 16, IfAdapterControlInterfaces(AdapterCounter).Size.Height)
                                    .Location = New Size(0, IfAdapterControlInterfaces(AdapterCounter).Size.Height * MainControlPanel.Controls.Count)

                                End With
                                IfAdapterControlInterfaces(AdapterCounter).Dock = DockStyle.Fill
                                UnitPanel.Controls.Add(IfAdapterControlInterfaces(AdapterCounter))
                                MainControlPanel.Controls.Add(UnitPanel)

                                ' Only the first control built in this call sets the sizes used
                                ' for the form; later ones, even of other types, leave them
                                ' unchanged.
                                If FormWidth = 0 Then
                                    FormWidth = IfAdapterControlInterfaces(AdapterCounter).Size.Width
                                End If

                                If FormHeight = 0 Then
                                    FormHeight = IfAdapterControlInterfaces(AdapterCounter).Size.Height
                                End If

                                ' Advanced so the next note starts from the following number; the
                                ' While loop above still skips any number already in use.
                                UnitNumber += 1

                                ' Leaving after the first free slot makes one note fill exactly
                                ' one slot.
                                Exit For

                            End If
                        Next
                    ' Unlike the IF branch, AdapterType chooses which of three control classes to
                    ' create. Each branch otherwise repeats the same slot, panel and sizing steps.
                    Case SelveniaRelay26Interface.PROJECT_ID
                        Select Case (AdapterType)
                            Case SelveniaRelay26Interface.ADAPTER_TYPE
                                'Relay Controller 26

                                For AdapterCounter = 0 To RelayController26Interfaces.Count - 1

                                    If IsNothing(RelayController26Interfaces(AdapterCounter)) Then
                                        RelayController26Interfaces(AdapterCounter) = New RelayController26(UnitNumber, SelveniaCircuitPortNotes(I).ComPortString)
                                        AddHandler RelayController26Interfaces(AdapterCounter).AdapterWasUpdated, AddressOf AdapterWasUpdated


                                        Dim UnitPanel As New Panel
                                        With UnitPanel
                                            .Name = "UnitPanel" & UnitNumber
                                            .Size = New Size(RelayController26Interfaces(AdapterCounter).Size.Width - 16, RelayController26Interfaces(AdapterCounter).Size.Height)
                                            .Location = New Size(0, RelayController26Interfaces(AdapterCounter).Size.Height * MainControlPanel.Controls.Count)

                                        End With
                                        RelayController26Interfaces(AdapterCounter).Dock = DockStyle.Fill
                                        UnitPanel.Controls.Add(RelayController26Interfaces(AdapterCounter))
                                        MainControlPanel.Controls.Add(UnitPanel)

                                        If FormWidth = 0 Then
                                            FormWidth = RelayController26Interfaces(AdapterCounter).Size.Width
                                        End If

                                        If FormHeight = 0 Then
                                            FormHeight = RelayController26Interfaces(AdapterCounter).Size.Height
                                        End If

                                        UnitNumber += 1
                                        Exit For

                                    End If
                                Next

                            Case MiniWaveguideSwitchController.MINI_ADAPTER_TYPE
                                'SPDT Controller (Mini Waveguide Switch Control)

                                For AdapterCounter = 0 To MiniWaveguideSwitchControlInterfaces.Count - 1

                                    If IsNothing(MiniWaveguideSwitchControlInterfaces(AdapterCounter)) Then
                                        MiniWaveguideSwitchControlInterfaces(AdapterCounter) = New MiniWaveguideSwitchControl(UnitNumber, SelveniaCircuitPortNotes(I).ComPortString)
                                        AddHandler MiniWaveguideSwitchControlInterfaces(AdapterCounter).AdapterWasUpdated, AddressOf AdapterWasUpdated


                                        Dim UnitPanel As New Panel
                                        With UnitPanel
                                            .Name = "UnitPanel" & UnitNumber
                                            .Size = New Size(MiniWaveguideSwitchControlInterfaces(AdapterCounter).Size.Width - 16, MiniWaveguideSwitchControlInterfaces(AdapterCounter).Size.Height)
                                            .Location = New Size(0, MiniWaveguideSwitchControlInterfaces(AdapterCounter).Size.Height * MainControlPanel.Controls.Count)

                                        End With
                                        MiniWaveguideSwitchControlInterfaces(AdapterCounter).Dock = DockStyle.Fill
                                        UnitPanel.Controls.Add(MiniWaveguideSwitchControlInterfaces(AdapterCounter))
                                        MainControlPanel.Controls.Add(UnitPanel)

                                        If FormWidth = 0 Then
                                            FormWidth = MiniWaveguideSwitchControlInterfaces(AdapterCounter).Size.Width
                                        End If

                                        If FormHeight = 0 Then
                                            FormHeight = MiniWaveguideSwitchControlInterfaces(AdapterCounter).Size.Height
                                        End If

                                        UnitNumber += 1
                                        Exit For

                                    End If
                                Next
                            Case MissionCommInterfaceSelectionAdapter.MISSION_COMM_INTERFACE_SELECTION_ADAPTER_TYPE
                                'Mission Comm Select Board

                                For AdapterCounter = 0 To MissionCommInterfaceSelectControlInterfaces.Count - 1

                                    If IsNothing(MissionCommInterfaceSelectControlInterfaces(AdapterCounter)) Then
                                        MissionCommInterfaceSelectControlInterfaces(AdapterCounter) = New MissionCommInterfaceSelectControl(UnitNumber, SelveniaCircuitPortNotes(I).ComPortString)
                                        AddHandler MissionCommInterfaceSelectControlInterfaces(AdapterCounter).AdapterWasUpdated, AddressOf AdapterWasUpdated


                                        Dim UnitPanel As New Panel
                                        With UnitPanel
                                            .Name = "UnitPanel" & UnitNumber
                                            .Size = New Size(MissionCommInterfaceSelectControlInterfaces(AdapterCounter).Size.Width - 16, MissionCommInterfaceSelectControlInterfaces(AdapterCounter).Size.Height)
                                            .Location = New Size(0, MissionCommInterfaceSelectControlInterfaces(AdapterCounter).Size.Height * MainControlPanel.Controls.Count)

                                        End With
                                        MissionCommInterfaceSelectControlInterfaces(AdapterCounter).Dock = DockStyle.Fill
                                        UnitPanel.Controls.Add(MissionCommInterfaceSelectControlInterfaces(AdapterCounter))
                                        MainControlPanel.Controls.Add(UnitPanel)

                                        If FormWidth = 0 Then
                                            FormWidth = MissionCommInterfaceSelectControlInterfaces(AdapterCounter).Size.Width
                                        End If

                                        If FormHeight = 0 Then
                                            FormHeight = MissionCommInterfaceSelectControlInterfaces(AdapterCounter).Size.Height
                                        End If

                                        UnitNumber += 1
                                        Exit For

                                    End If
                                Next
                        End Select

                End Select

            Next


        End If


        'Do the count and resize to width accoring to the first control that is found - and follow up with dimesions of the main form based upon the other objects
        ControlCounter = 0

        ' The recount covers units kept from earlier scans as well as new ones, while FormHeight
        ' comes only from this call's first new control or from the 158 default.
        For CallCounter = 0 To IfAdapterControlInterfaces.Count - 1

            If Not IsNothing(IfAdapterControlInterfaces(CallCounter)) Then
                ControlCounter += 1


            End If
        Next

        For CallCounter = 0 To MiniWaveguideSwitchControlInterfaces.Count - 1

            If Not IsNothing(MiniWaveguideSwitchControlInterfaces(CallCounter)) Then
                ControlCounter += 1
            End If
        Next

        For CallCounter = 0 To MissionCommInterfaceSelectControlInterfaces.Count - 1

            If Not IsNothing(MissionCommInterfaceSelectControlInterfaces(CallCounter)) Then
                ControlCounter += 1
            End If
        Next

        For CallCounter = 0 To RelayController26Interfaces.Count - 1

            If Not IsNothing(RelayController26Interfaces(CallCounter)) Then
                ControlCounter += 1
            End If
        Next

        ' These defaults apply when this call created no control, for example a rescan that found
        ' nothing new.
        If (FormWidth = 0) Then
            FormWidth = 321
        End If

        If (FormHeight = 0) Then
            FormHeight = 158
        End If

        ' Adds 24 px of width and 90 px of height for space outside the stacked rows. Example:
        ' three units, width 321 and height 158, give a form of 345 by 3 × 158 + 90 = 564.
        Me.Size = New Size(FormWidth + 24, (ControlCounter * FormHeight) + 90)
    End Sub

    ''' <summary>
    ''' Each overload only re-enables the scan timer, so a unit that raises the event leads to a
    ''' prune and a rescan once the interval has elapsed.
    ''' </summary>
    Private Sub AdapterWasUpdated(ByRef sender As RelayController26)
        CommPortScanTimer.Enabled = True

    End Sub

    Private Sub AdapterWasUpdated(ByRef sender As IFAdapterInterfaceControl)
        CommPortScanTimer.Enabled = True

    End Sub

    Private Sub AdapterWasUpdated(ByRef sender As MiniWaveguideSwitchControl)
        CommPortScanTimer.Enabled = True

    End Sub

    Private Sub AdapterWasUpdated(ByRef sender As MissionCommInterfaceSelectControl)
        CommPortScanTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' Removes each unit whose IsConnected is false, then moves the remaining panels up to close
    ''' the gaps. The Id is read before the slot is cleared, because it is the only way to find the
    ''' matching "UnitPanel" &amp; Id panel.
    ''' </summary>
    Private Sub PruneDisconnectedAdapterControlsFromForm()
        Dim Count As Integer
        Dim CallCounter As Integer
        Dim UnitNumber As Byte
        'Check each existing UnitControls 

        Dim CountOfInit As Integer = IfAdapterControlInterfaces.Count - 1
        For CallCounter = 0 To CountOfInit
            If Not IsNothing(IfAdapterControlInterfaces(CallCounter)) Then


                ' PrepareForDismissal runs while the slot still holds the control. The slot is
                ' then set to Nothing, so the next search can reuse it.
                If Not IfAdapterControlInterfaces(CallCounter).IsConnected Then

                    UnitNumber = IfAdapterControlInterfaces(CallCounter).GetId
                    IfAdapterControlInterfaces(CallCounter).PrepareForDismissal()
                    IfAdapterControlInterfaces(CallCounter) = Nothing
                    Me.SuspendLayout()
                    ' Find also searches nested controls, and the first match is taken. The panel
                    ' name must match the Id given at construction for this lookup to find the
                    ' panel.
                    Dim ControlToRemove As Panel = Me.MainControlPanel.Controls.Find("UnitPanel" & UnitNumber, True)(0)
                    ' Detaches the unit control whose Name matches before its panel is disposed.
                    If ControlToRemove.Controls.Count > 0 Then

                        For Count = 0 To ControlToRemove.Controls.Count - 1
                            If ControlToRemove.Controls.Item(Count).Name = "IFAdapterInterfaceControl" Then
                                ControlToRemove.Controls.Remove(ControlToRemove.Controls.Item(Count))
                            End If
                        Next

                    End If
                    ' The panel is removed and disposed while layout is suspended, so the form
                    ' lays itself out once when ResumeLayout runs.
                    MainControlPanel.Controls.Remove(ControlToRemove)
                    ControlToRemove.Dispose()

                    Me.ResumeLayout()
                Else
                End If

            End If


        Next

        ' The mini waveguide switch units go through the same removal steps; only the child name
        ' compared differs.
        CountOfInit = MiniWaveguideSwitchControlInterfaces.Count - 1

        For CallCounter = 0 To CountOfInit
            If Not IsNothing(MiniWaveguideSwitchControlInterfaces(CallCounter)) Then


                If Not MiniWaveguideSwitchControlInterfaces(CallCounter).IsConnected Then

                    UnitNumber = MiniWaveguideSwitchControlInterfaces(CallCounter).GetId
                    MiniWaveguideSwitchControlInterfaces(CallCounter).PrepareForDismissal()
                    MiniWaveguideSwitchControlInterfaces(CallCounter) = Nothing
                    Me.SuspendLayout()
                    Dim ControlToRemove As Panel = Me.MainControlPanel.Controls.Find("UnitPanel" & UnitNumber, True)(0)

                    If ControlToRemove.Controls.Count > 0 Then

                        For Count = 0 To ControlToRemove.Controls.Count - 1
                            If ControlToRemove.Controls.Item(Count).Name = "MiniWaveguideSwitchControl" Then
                                ControlToRemove.Controls.Remove(ControlToRemove.Controls.Item(Count))
                            End If
                        Next

                    End If
                    MainControlPanel.Controls.Remove(ControlToRemove)
                    ControlToRemove.Dispose()
                    Me.ResumeLayout()
                Else
                End If

            End If


        Next


        ' Same removal steps for the mission comm select units.
        CountOfInit = MissionCommInterfaceSelectControlInterfaces.Count - 1

        For CallCounter = 0 To CountOfInit
            If Not IsNothing(MissionCommInterfaceSelectControlInterfaces(CallCounter)) Then


                If Not MissionCommInterfaceSelectControlInterfaces(CallCounter).IsConnected Then


                    UnitNumber = MissionCommInterfaceSelectControlInterfaces(CallCounter).GetId
                    MissionCommInterfaceSelectControlInterfaces(CallCounter).PrepareForDismissal()
                    MissionCommInterfaceSelectControlInterfaces(CallCounter) = Nothing
                    Me.SuspendLayout()
                    Dim ControlToRemove As Panel = Me.MainControlPanel.Controls.Find("UnitPanel" & UnitNumber, True)(0)

                    If ControlToRemove.Controls.Count > 0 Then

                        For Count = 0 To ControlToRemove.Controls.Count - 1
                            If ControlToRemove.Controls.Item(Count).Name = "MissionCommInterfaceSelectControl" Then
                                ControlToRemove.Controls.Remove(ControlToRemove.Controls.Item(Count))
                            End If
                        Next

                    End If
                    MainControlPanel.Controls.Remove(ControlToRemove)
                    ControlToRemove.Dispose()
                    Me.ResumeLayout()


                Else
                End If

            End If


        Next


        ' Same removal steps for the relay units.
        CountOfInit = RelayController26Interfaces.Count - 1
        For CallCounter = 0 To CountOfInit
            If Not IsNothing(RelayController26Interfaces(CallCounter)) Then


                If Not RelayController26Interfaces(CallCounter).IsConnected Then


                    UnitNumber = RelayController26Interfaces(CallCounter).GetId
                    RelayController26Interfaces(CallCounter).PrepareForDismissal()
                    RelayController26Interfaces(CallCounter) = Nothing
                    Me.SuspendLayout()
                    Dim ControlToRemove As Panel = Me.MainControlPanel.Controls.Find("UnitPanel" & UnitNumber, True)(0)

                    If ControlToRemove.Controls.Count > 0 Then

                        For Count = 0 To ControlToRemove.Controls.Count - 1
                            If ControlToRemove.Controls.Item(Count).Name = "RelayController26InterfaceSelectControl" Then
                                ControlToRemove.Controls.Remove(ControlToRemove.Controls.Item(Count))
                            End If
                        Next

                    End If
                    MainControlPanel.Controls.Remove(ControlToRemove)
                    ControlToRemove.Dispose()
                    Me.ResumeLayout()

                End If

            End If


        Next

        ' Restacks panels by their index in MainControlPanel.Controls. After the middle one of
        ' three 158 px rows is removed, the panel now at index 1 moves from y = 316 to y = 158.
        ' Only children whose name contains "unitpanel" are moved, but the index counts every
        ' child.
        If MainControlPanel.Controls.Count > 0 Then

            For Count = 0 To MainControlPanel.Controls.Count - 1

                If MainControlPanel.Controls.Item(Count).Name.ToLower.Contains("unitpanel") Then

                    If MainControlPanel.Controls.Item(Count).Location <> New Point(0, MainControlPanel.Controls.Item(Count).Size.Height * Count) Then
                        MainControlPanel.Controls.Item(Count).Location() = New Point(0, MainControlPanel.Controls.Item(Count).Size.Height * Count)
                    End If

                End If


            Next

        End If
    End Sub

    ''' <summary>
    ''' Shows the splash screen, builds the first set of units and sets the timer interval. The
    ''' timer is not started here; only device changes or unit events start it.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        SelveniaCircuitsSplashScreen.Opacity = 0

        SelveniaCircuitsSplashScreen.Show()
        SelveniaCircuitsSplashScreen.Update()

        Dim I As Integer

        For I = 0 To 150 Step 2
            SelveniaCircuitsSplashScreen.Opacity = I * 0.01
            System.Threading.Thread.Sleep(5)
        Next

        System.Threading.Thread.Sleep(1500)
        SelveniaCircuitsSplashScreen.Close()


        Me.Visible = True

        Me.Text = Me.Text & GuiVersion
        ' The whole size is set again at the end of SearchAndInitializeUnitInterfaceCommPorts from
        ' the units it finds.
        Me.Size = New Size(700, Me.Size.Height) 'Leave enough room for two wide default controls
        ' Pruning finds nothing on first load, since every array starts empty; the search then
        ' fills them.
        PruneDisconnectedAdapterControlsFromForm()
        SearchAndInitializeUnitInterfaceCommPorts()
        ' Set after the first search, so each later tick fires 1.5 s after the timer is enabled.
        CommPortScanTimer.Interval = 1500
    End Sub

    ''' <summary>
    ''' Manual rescan without pruning: existing units stay and only newly found adapters are added.
    ''' </summary>
    Private Sub SearchToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SearchToolStripMenuItem.Click

        SearchAndInitializeUnitInterfaceCommPorts()

    End Sub

    ''' <summary>
    ''' Disables the timer first, so one enable gives one prune-then-search pass. Pruning runs first
    ''' so that freed slots and unit numbers are available to any adapter that reappears.
    ''' </summary>
    Private Sub UpdateLabelsAndControlsTimerTickHandler(ByVal Sender As Object, ByVal e As EventArgs) Handles CommPortScanTimer.Tick

        Dim TimerSender As Timer = CType(Sender, Timer)
        TimerSender.Enabled = False
        PruneDisconnectedAdapterControlsFromForm()
        SearchAndInitializeUnitInterfaceCommPorts()
    End Sub

    ''' <summary>
    ''' Dismisses every live unit in all four arrays and empties their slots. It then pumps messages
    ''' 11 times with 10 ms sleeps, about 110 ms in total, so that pending messages are processed
    ''' before the form closes.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Dim CallCounter As Integer
        Dim CountOfInit As Integer = IfAdapterControlInterfaces.Count - 1
        For CallCounter = 0 To CountOfInit

            If Not IsNothing(IfAdapterControlInterfaces(CallCounter)) Then
                IfAdapterControlInterfaces(CallCounter).PrepareForDismissal()
                IfAdapterControlInterfaces(CallCounter) = Nothing
            End If

        Next

        CountOfInit = MiniWaveguideSwitchControlInterfaces.Count - 1

        For CallCounter = 0 To CountOfInit
            If Not IsNothing(MiniWaveguideSwitchControlInterfaces(CallCounter)) Then


                MiniWaveguideSwitchControlInterfaces(CallCounter).PrepareForDismissal()
                MiniWaveguideSwitchControlInterfaces(CallCounter) = Nothing


            End If
        Next


        CountOfInit = MissionCommInterfaceSelectControlInterfaces.Count - 1

        For CallCounter = 0 To CountOfInit
            If Not IsNothing(MissionCommInterfaceSelectControlInterfaces(CallCounter)) Then


                MissionCommInterfaceSelectControlInterfaces(CallCounter).PrepareForDismissal()
                MissionCommInterfaceSelectControlInterfaces(CallCounter) = Nothing


            End If
        Next

        CountOfInit = RelayController26Interfaces.Count - 1
        For CallCounter = 0 To CountOfInit
            If Not IsNothing(RelayController26Interfaces(CallCounter)) Then


                RelayController26Interfaces(CallCounter).PrepareForDismissal()
                RelayController26Interfaces(CallCounter) = Nothing


            End If

        Next


        For CallCounter = 0 To 10
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()

        Next




        ' components is disposed here only when the form is already disposing.
        If Me.Disposing = True Then
            If Not (IsNothing(components)) Then
                components.Dispose()
            End If

        End If
    End Sub


End Class
