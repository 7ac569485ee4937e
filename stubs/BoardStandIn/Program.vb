''' <summary>
''' Board stand-in: not a real board, a console program that plays one of the company's USB boards
''' so that GarviVex can be run and tested without hardware. One board a process. It makes a
''' pseudo-terminal pair, links the host's end to the given COM name in the working directory,
''' parses the host's frames (STX, command, hex payload, ETX, XOR) and answers as the board would
''' (ACK, command, hex payload, ETX, XOR), using the adapter classes' own structure layouts.
''' Its bootloader: CMD_ENTER_LOADER resets it (the link closes and comes back under the same name),
''' it keeps the pages the program writes, and CMD_EXIT_LOADER resets it into its application with
''' the date code of the version string written at 0x0800A000.
''' Usage: BoardStandIn if|attenuator|relay|switch|comm COMn alias YYYYMMDD [--subrevision=N]
'''        [--fault] [--bootloader]
'''        (--fault: the switch's low drive voltage, the relay controller's fault bit;
'''         --bootloader: starts in the bootloader)
''' </summary>
Imports System.Runtime.InteropServices

''' <summary>
''' Builds the board's config bytes from the layouts of the adapter classes' structures, using
''' Marshal offsets so each status field lands where the host expects it, then serves one
''' pseudo-terminal link until the process ends. Serve polls that link and feeds each byte to
''' Receive. Receive checks the XOR, decodes the hex payload and hands the frame to Execute. Execute
''' sends commands to the bootloader handler while bit 0x40 of Config(1) is set, and otherwise to
''' the application handler. A reset closes and relinks the port and raises Link, so Serve drops any
''' partial frame. The sector-preparation command only replies; it erases no flash.
''' </summary>
Public Module Program
    Private Const STX As Byte = 2, ETX As Byte = 3, ACK As Byte = 6
    Public Const POLLIN As Short = 1, POLLHUP As Short = 16

    <StructLayout(LayoutKind.Sequential)>
    Public Structure PollFd
        Public Fd As Integer
        Public Events As Short
        Public Revents As Short
    End Structure

    <DllImport("libc", SetLastError:=True)> Private Function posix_openpt(Flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function grantpt(Fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function unlockpt(Fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function ptsname(Fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Function cfmakeraw(Termios() As Byte) As Integer
    End Function
    <DllImport("libc")> Private Function tcgetattr(Fd As Integer, Termios() As Byte) As Integer
    End Function
    <DllImport("libc")> Private Function tcsetattr(Fd As Integer, Actions As Integer, Termios() As Byte) As Integer
    End Function
    <DllImport("libc")> Public Function poll(<[In], Out> Fds() As PollFd, Count As UInteger, Timeout As Integer) As Integer
    End Function
    <DllImport("libc")> Public Function read(Fd As Integer, Buffer() As Byte, Count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Public Function write(Fd As Integer, Buffer() As Byte, Count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Public Function close(Fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function symlink(Target As String, LinkPath As String) As Integer
    End Function
    <DllImport("libc")> Private Function unlink(Path As String) As Integer
    End Function

    Private Kind As String
    Private PortName As String
    Private Master As Integer = -1
    Private ConfigType As Type
    Private StatusType As Type
    ''' <summary>The board's config structure, byte for byte as CMD_GET_CONFIG sends it.</summary>
    Private Config() As Byte
    Private Const FLASH_START As UInteger = &H8000000UI
    Private Const VERSION_ADDRESS As UInteger = &H800A000UI
    Private ReadOnly Flash(&H20000 - 1) As Byte
    Private Link As Integer = 0

    Sub Main(Args() As String)
        Kind = Args(0).ToLowerInvariant()
        PortName = Args(1)
        Dim SubRevision As Integer = If(Kind = "if", 4, 0)
        For Each Arg In Args.Skip(4)
            If Arg.StartsWith("--subrevision=") Then SubRevision = CInt(Arg.Substring(14))
        Next

        Dim ProjectId As Byte = &HA6
        Dim AdapterType As Byte
        Select Case Kind
            Case "if", "attenuator"
                ProjectId = &HA7
                AdapterType = If(Kind = "if", 4, 5)
                ConfigType = GetType(GarviVex.IfAdapterInterfaceClass.sConfig)
                StatusType = GetType(GarviVex.IfAdapterInterfaceClass.sStatus)
            Case "relay"
                AdapterType = 0
                ConfigType = GetType(GarviVex.SelveniaRelay26Interface.sConfig)
                StatusType = GetType(GarviVex.SelveniaRelay26Interface.sStatus)
            Case "switch"
                AdapterType = 1
                ConfigType = GetType(GarviVex.MiniWaveguideSwitchController.sConfig)
                StatusType = GetType(GarviVex.MiniWaveguideSwitchController.sStatus)
            Case "comm"
                AdapterType = 2
                ConfigType = GetType(GarviVex.MissionCommInterfaceSelectionAdapter.sConfig)
                StatusType = GetType(GarviVex.MissionCommInterfaceSelectionAdapter.sStatus)
            Case Else
                Console.Error.WriteLine("unknown kind " & Kind)
                Environment.Exit(2)
        End Select

        Config = New Byte(Marshal.SizeOf(ConfigType) - 1) {}
        Config(0) = ProjectId
        Config(1) = CByte(AdapterType Or (SubRevision << 3))
        SetDateCode(Args(3))
        SetAlias(Text.Encoding.ASCII.GetBytes(Args(2)))
        Select Case Kind
            Case "if", "attenuator"
                SetStatusField("IFFrequency", BitConverter.GetBytes(CUInt(1500000000)))
            Case "relay"
                If Args.Contains("--fault") Then SetStatusFlag(3, True)
            Case "switch"
                Dim LowVoltage As Boolean = Args.Contains("--fault")
                SetStatusField("Flags", {CByte(If(LowVoltage, &HA, &H2))})
                SetStatusField("DriveVoltageSense", BitConverter.GetBytes(CUShort(If(LowVoltage, 45, 120))))
                SetStatusField("AutomaticSwitchInterval", BitConverter.GetBytes(CUInt(60)))
        End Select

        For Index = 0 To Flash.Length - 1
            Flash(Index) = &HFF
        Next
        If Args.Contains("--bootloader") Then Config(1) = CByte(Config(1) Or &H40)
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() unlink(PortName)
        OpenLink()
        Serve()
    End Sub

    ''' <summary>Year in bits 0-11, month in bits 12-15, day in bits 16-20.</summary>
    Private Sub SetDateCode(YearMonthDay As String)
        Dim DateCode As UInteger = CUInt(YearMonthDay.Substring(0, 4)) Or (CUInt(YearMonthDay.Substring(4, 2)) << 12) Or (CUInt(YearMonthDay.Substring(6, 2)) << 16)
        Array.Copy(BitConverter.GetBytes(DateCode), 0, Config, 2, 4)
    End Sub

    Private Sub SetAlias(NewAlias() As Byte)
        Dim AliasOffset As Integer = Marshal.OffsetOf(ConfigType, "DeviceAlias").ToInt32()
        Array.Clear(Config, AliasOffset, 32)
        Array.Copy(NewAlias, 0, Config, AliasOffset, Math.Min(32, NewAlias.Length))
    End Sub

    Private Function StatusFieldOffset(Field As String) As Integer
        Return Marshal.OffsetOf(ConfigType, "Status").ToInt32() + Marshal.OffsetOf(StatusType, Field).ToInt32()
    End Function

    Private Sub SetStatusField(Field As String, Value() As Byte)
        Array.Copy(Value, 0, Config, StatusFieldOffset(Field), Value.Length)
    End Sub

    Private Function StatusBytes() As Byte()
        Dim Size As Integer = Marshal.SizeOf(StatusType)
        Return Config.Skip(Marshal.OffsetOf(ConfigType, "Status").ToInt32()).Take(Size).ToArray()
    End Function

    Private Sub SetStatusFlag(Bit As Integer, IsSet As Boolean)
        Dim Offset As Integer = StatusFieldOffset("Flags")
        Config(Offset) = CByte(If(IsSet, Config(Offset) Or (1 << Bit), Config(Offset) And Not (1 << Bit)))
    End Sub

    ''' <summary>A raw pseudo-terminal pair whose far end is linked as LinkPath; returns the near end.</summary>
    Public Function OpenPseudoTerminal(LinkPath As String) As Integer
        Dim Near As Integer = posix_openpt(&H102) ' O_RDWR Or O_NOCTTY
        grantpt(Near)
        unlockpt(Near)
        Dim Termios(63) As Byte
        tcgetattr(Near, Termios)
        cfmakeraw(Termios)
        tcsetattr(Near, 0, Termios)
        unlink(LinkPath)
        symlink(Marshal.PtrToStringAnsi(ptsname(Near)), LinkPath)
        Return Near
    End Function

    Private Sub OpenLink()
        Master = OpenPseudoTerminal(PortName)
        Console.WriteLine($"{Kind} board on {PortName}" & If(InBootloader(), " (bootloader)", ""))
        Link += 1
    End Sub

    Private Function InBootloader() As Boolean
        Return (Config(1) And &H40) <> 0
    End Function

    ''' <summary>A reset re-enumerates the board: its link closes and comes back under the same name.</summary>
    Private Sub Reset(ToBootloader As Boolean)
        Config(1) = CByte(If(ToBootloader, Config(1) Or &H40, Config(1) And Not &H40))
        close(Master)
        unlink(PortName)
        Threading.Thread.Sleep(300)
        OpenLink()
    End Sub

    Private Sub Serve()
        Dim Frame As New List(Of Byte)
        Dim LinkOpen As Boolean = False
        Dim Buffer(4095) As Byte
        Dim ServedLink As Integer = Link
        Do
            If ServedLink <> Link Then
                ServedLink = Link
                LinkOpen = False
                Frame.Clear()
            End If
            Dim Fds() As PollFd = {New PollFd With {.Fd = Master, .Events = POLLIN}}
            poll(Fds, 1, 100)
            If (Fds(0).Revents And POLLIN) <> 0 Then
                Dim Count As Integer = read(Master, Buffer, New IntPtr(Buffer.Length)).ToInt32()
                If Count > 0 Then
                    If Not LinkOpen Then Console.WriteLine("link opened")
                    LinkOpen = True
                    For Index = 0 To Count - 1
                        Receive(Buffer(Index), Frame)
                    Next
                    Continue Do
                End If
            End If
            If (Fds(0).Revents And POLLHUP) <> 0 Then
                If LinkOpen Then Console.WriteLine("link closed")
                LinkOpen = False
                Frame.Clear()
                Threading.Thread.Sleep(20)
            End If
        Loop
    End Sub

    ''' <summary>Collects one frame: STX, command, hex payload, ETX, then the XOR of all before it.</summary>
    Private Sub Receive(Value As Byte, Frame As List(Of Byte))
        If Frame.Count = 0 AndAlso Value <> STX Then Exit Sub
        Frame.Add(Value)
        If Frame.Count >= 4 AndAlso Frame(Frame.Count - 2) = ETX Then
            Dim CheckSum As Byte = 0
            For Index = 0 To Frame.Count - 2
                CheckSum = CheckSum Xor Frame(Index)
            Next
            If CheckSum = Value Then
                Dim HexPayload As String = Text.Encoding.ASCII.GetString(Frame.ToArray(), 2, Frame.Count - 4)
                Dim Payload(HexPayload.Length \ 2 - 1) As Byte
                For Index = 0 To Payload.Length - 1
                    Payload(Index) = Convert.ToByte(HexPayload.Substring(Index * 2, 2), 16)
                Next
                Execute(Frame(1), Payload)
            End If
            Frame.Clear()
        ElseIf Frame.Count > 2000 Then
            Frame.Clear()
        End If
    End Sub

    Private Sub Execute(Command As Byte, Payload() As Byte)
        If InBootloader() Then
            ExecuteLoaderCommand(Command, Payload)
            Return
        End If
        Select Case Command
            Case &H20
                Console.WriteLine("enter bootloader")
                Reset(True)
                Return
            Case &H30
                Reply(Command, Config)
                Return
            Case &H31
                Reply(Command, StatusBytes())
                Return
            Case &H3F
                SetAlias(Payload.TakeWhile(Function(Value) Value <> 0).ToArray())
                Console.WriteLine("alias " & Text.Encoding.ASCII.GetString(Payload).TrimEnd(ChrW(0)))
            Case &H40
                Console.WriteLine("identify")
            Case Else
                If Not ExecuteKindCommand(Command, Payload) Then Return
        End Select
        Reply(Command, {0})
    End Sub

    ''' <summary>The bootloader: project id and flags only, sector preparation, pages, exit.</summary>
    Private Sub ExecuteLoaderCommand(Command As Byte, Payload() As Byte)
        Select Case Command
            Case &H30
                Reply(Command, {Config(0), Config(1)})
            Case &H25
                Console.WriteLine("prepare sectors")
                Reply(Command, {0})
            Case &H21
                Dim Address As UInteger = BitConverter.ToUInt32(Payload, 0)
                Array.Copy(Payload, 4, Flash, CInt(Address - FLASH_START), Payload.Length - 4)
                Console.WriteLine($"program {Address:X8} {Payload.Length - 4}")
                Reply(Command, {0})
            Case &H22
                Reply(Command, {0})
                Dim Version As String = Text.Encoding.ASCII.GetString(Flash, CInt(VERSION_ADDRESS - FLASH_START), 12)
                Using Hash = Security.Cryptography.SHA256.Create()
                    Console.WriteLine("application flash sha256 " & BitConverter.ToString(Hash.ComputeHash(Flash, &H9800, Flash.Length - &H9800)).Replace("-", ""))
                End Using
                Console.WriteLine("application " & Version)
                SetDateCode(Version)
                Reset(False)
        End Select
    End Sub

    ''' <summary>The set commands of each kind; False for a command the kind does not know.</summary>
    Private Function ExecuteKindCommand(Command As Byte, Payload() As Byte) As Boolean
        Select Case Kind & ":" & Command.ToString("X2")
            Case "if:33", "attenuator:33"
                SetStatusFlag(0, Payload(0) <> 0)
            Case "if:34", "attenuator:34"
                SetStatusFlag(1, Payload(0) <> 0)
            Case "if:35", "attenuator:35"
                SetStatusFlag(3, Payload(0) <> 0)
            Case "if:36", "attenuator:36"
                SetStatusField("IFFrequency", Payload.Take(4).ToArray())
            Case "if:37", "attenuator:37"
                SetStatusField("StepAttenuation", Payload.Take(2).ToArray())
            Case "switch:33", "switch:34"
                Dim Position As Integer = If(Command = &H33, 1, 2)
                SetStatusFlag(1, Position = 1)
                SetStatusFlag(2, Position = 2)
                Dim Count As UInteger = BitConverter.ToUInt32(Config, StatusFieldOffset("SwitchCount")) + 1UI
                SetStatusField("SwitchCount", BitConverter.GetBytes(Count))
            Case "switch:43"
                SetStatusField("AutomaticSwitchInterval", Payload.Take(4).ToArray())
            Case "switch:44"
                SetStatusFlag(0, Payload(0) <> 0)
            Case "comm:32", "comm:33", "comm:34"
                SetStatusField("InterfaceConfiguration", {CByte(Command - &H32)})
            Case Else
                Return False
        End Select
        Console.WriteLine($"command {Command:X2} {BitConverter.ToString(Payload)}")
        Return True
    End Function

    Private Sub Reply(Command As Byte, Payload() As Byte)
        Dim Frame As New List(Of Byte) From {ACK, Command}
        Frame.AddRange(Text.Encoding.ASCII.GetBytes(String.Concat(Payload.Select(Function(Value) Value.ToString("X2")))))
        Frame.Add(ETX)
        Dim CheckSum As Byte = 0
        For Each Value In Frame
            CheckSum = CheckSum Xor Value
        Next
        Frame.Add(CheckSum)
        write(Master, Frame.ToArray(), New IntPtr(Frame.Count))
    End Sub
End Module
