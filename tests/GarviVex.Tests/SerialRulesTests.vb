Imports System.Text

Public Class SerialRulesTests
    ''' <summary>
    ''' Every message the link raises, as two hex digits of the command, a colon and the payload
    ''' text. Appends are made under a lock.
    ''' </summary>
    Private ReadOnly Received As New List(Of String)

    Private Sub OnMessage(Command As Byte, ByRef ReceiveBuffer() As Byte, Length As UShort)
        SyncLock Received
            Received.Add(Command.ToString("X2") & ":" & Encoding.ASCII.GetString(ReceiveBuffer, 0, Length))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds a frame: start byte, command byte, payload as ASCII hex, 3, then the XOR of all the
    ''' bytes before it. For command &amp;H30 with no payload that is 2, &amp;H30, 3 and 2 Xor
    ''' &amp;H30 Xor 3, which equals &amp;H31.
    ''' </summary>
    Public Shared Function Framed(Start As Byte, Command As Byte, HexPayload As String) As List(Of Byte)
        Dim Frame As New List(Of Byte) From {Start, Command}
        Frame.AddRange(Encoding.ASCII.GetBytes(HexPayload))
        Frame.Add(3)
        Frame.Add(Frame.Aggregate(CByte(0), Function(Sum, Value) Sum Xor Value))
        Return Frame
    End Function

    <Fact>
    Public Sub ACommandGoesOutAsStxCommandHexPayloadEtxAndXor()
        Using Pty As New TestPty("COM71")
            Dim Link As New GarviVex.SelveniaAccessorySerialInterface
            Link.Connect("COM71")
            ' 1200000000 is &H47868C00. Its 4 bytes, sent low byte first as hex text, make
            ' "008C8647", so the frame is 1 + 1 + 8 + 1 + 1 = 12 bytes.
            Link.SendBinaryCommand(&H36, CUInt(1200000000), 4)
            Assert.Equal(Framed(2, &H36, "008C8647").ToArray(), Pty.ReadBytes(12))
            Link.SendBinaryCommand(&H30, Nothing, 0)
            Assert.Equal(New Byte() {2, &H30, 3, 2 Xor &H30 Xor 3}, Pty.ReadBytes(4))
            ' Command &H80 shows that a command byte with the high bit set is sent unchanged.
            Link.SendBinaryCommand(&H80, Nothing, 0)
            Assert.Equal(New Byte() {2, &H80, 3, 2 Xor &H80 Xor 3}, Pty.ReadBytes(4))
            Link.Close()
        End Using
    End Sub

    <Fact>
    Public Sub TheParserDropsBytesBeforeTheAckAndAFrameWithABadChecksum()
        Using Pty As New TestPty("COM72")
            Dim Link As New GarviVex.SelveniaAccessorySerialInterface
            AddHandler Link.IxtetroStyleUnitMessageReceived, AddressOf OnMessage
            Link.Connect("COM72")
            Dim Bad = Framed(6, &H31, "0A")
            ' Flipping the lowest bit of the checksum makes the first frame invalid without
            ' changing its length.
            Bad(Bad.Count - 1) = CByte(Bad(Bad.Count - 1) Xor 1)
            ' The stream is the text "noise", then the bad frame, then a good one. Only the good
            ' one may come through.
            Dim Stream As New List(Of Byte)(Encoding.ASCII.GetBytes("noise"))
            Stream.AddRange(Bad)
            Stream.AddRange(Framed(6, &H31, "0B"))
            Pty.WriteBytes(Stream.ToArray())
            Assert.True(WaitFor(Function() Received.Count > 0))
            ' The pause gives any frame that is wrongly accepted time to show up before the exact
            ' list is compared.
            Threading.Thread.Sleep(100)
            Assert.Equal({"31:0B"}, Received)
            Link.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ABurstLongerThanTheReceiveRingArrivesWhole()
        Using Pty As New TestPty("COM75")
            Dim Link As New GarviVex.SelveniaAccessorySerialInterface
            AddHandler Link.IxtetroStyleUnitMessageReceived, AddressOf OnMessage
            Link.Connect("COM75")
            ' Each payload is a four-digit hex index followed by 26 zeros, making a 34-byte frame.
            ' The 300 frames add up to 10200 bytes, written at once.
            Dim Payloads = Enumerable.Range(0, 300).Select(Function(Index) Index.ToString("X4") & New String("0"c, 26)).ToList()
            Pty.WriteBytes(Payloads.SelectMany(Function(Payload) Framed(6, &H31, Payload)).ToArray())
            Assert.True(WaitFor(Function() Received.Count >= Payloads.Count, 20000), Received.Count & " of " & Payloads.Count)
            ' The list must match exactly and in order, so a lost, repeated or reordered frame
            ' fails the test.
            Assert.Equal(Payloads.Select(Function(Payload) "31:" & Payload), Received)
            Link.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ParseStructureDataReadsBackWhatRawSerializeWrote()
        ' The marshalled size limits every serialize, hex and parse step below, so all of them
        ' cover the same bytes.
        Dim Size As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(GarviVex.MiniWaveguideSwitchController.sConfig))
        Dim Config As New GarviVex.MiniWaveguideSwitchController.sConfig
        GarviVex.VariousGlobalFunctionsAndSuch.InitializeStructureWithValue(Config, 0, Size)
        Config.ProjectId.ProjectId = &HA6
        Config.ProjectId.Flags = &H49
        Config.ProjectId.FirmwareDateCode = &H1A12345UI
        Config.DeviceAlias(0) = AscW("Z"c)
        Config.Status.DriveVoltageSense = &HBEEF
        Config.Status.SwitchCount = 123456789

        Dim Hex As String = GarviVex.VariousGlobalFunctionsAndSuch.BinaryToHexAscii(GarviVex.VariousGlobalFunctionsAndSuch.RawSerialize(Config), Size)
        ' ProjectId &HA6, Flags &H49 and date code &H1A12345 stored low byte first (45 23 A1 01)
        ' make the expected opening "A6494523A101".
        Assert.StartsWith("A6494523A101", Hex)
        Dim Back As New GarviVex.MiniWaveguideSwitchController.sConfig
        GarviVex.VariousGlobalFunctionsAndSuch.ParseStructureData(Encoding.ASCII.GetBytes(Hex), Back, Size)
        ' Re-serializing the parsed structure must give identical hex, which covers every field,
        ' not just those checked below.
        Assert.Equal(Hex, GarviVex.VariousGlobalFunctionsAndSuch.BinaryToHexAscii(GarviVex.VariousGlobalFunctionsAndSuch.RawSerialize(Back), Size))
        Assert.Equal(123456789UI, Back.Status.SwitchCount)
        Assert.Equal(&HBEEFUS, Back.Status.DriveVoltageSense)
        Assert.Equal("Z", GarviVex.VariousGlobalFunctionsAndSuch.BytestoSanitizedString(Back.DeviceAlias))
    End Sub
End Class
