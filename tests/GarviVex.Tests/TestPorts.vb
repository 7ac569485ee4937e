''' <summary>
''' Test helper: writes the port list that the SetupAPI stand-in (stubs/setupapi.c) reads, and pumps
''' the message loop while a test waits for the program; also where the helper processes' output
''' is collected.
''' </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestPorts
    Public Const BoardHardwareId As String = "USB\VID_0483&PID_5740\00000001"
    Public Const ForeignHardwareId As String = "USB\VID_1A86&PID_7523\00000002"
    Public ReadOnly RepositoryRoot As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))

    Public Sub SetPorts(ParamArray Lines() As String)
        Dim PortsFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "garvivex-ports-" & Process.GetCurrentProcess().Id & ".txt")
        IO.File.WriteAllLines(PortsFile, Lines)
        Environment.SetEnvironmentVariable("SETUPAPI_PORTS_FILE", PortsFile)
    End Sub

    ''' <summary>Lists the ports as the company's boards.</summary>
    Public Sub ListBoards(ParamArray ComPorts() As String)
        SetPorts(ComPorts.Select(Function(ComPort) PortLine(ComPort, BoardHardwareId)).ToArray())
    End Sub

    ''' <summary>
    ''' Keeps each line a helper process writes. A thread of its own: Mono's asynchronous reads
    ''' would hold a thread-pool thread per process.
    ''' </summary>
    Public Sub CollectLines(Source As IO.StreamReader, Lines As List(Of String))
        Dim Reader As New Threading.Thread(Sub()
                                               Dim Line As String = Source.ReadLine()
                                               While Line IsNot Nothing
                                                   SyncLock Lines : Lines.Add(Line) : End SyncLock
                                                   Line = Source.ReadLine()
                                               End While
                                           End Sub) With {.IsBackground = True}
        Reader.Start()
    End Sub

    Public Function PortLine(ComPort As String, HardwareId As String) As String
        Return "USB Serial Device (" & ComPort & ")" & vbTab & HardwareId
    End Function

    Public Function WaitFor(Condition As Func(Of Boolean), Optional TimeoutMs As Integer = 5000) As Boolean
        Dim Watch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If Condition() Then Return True
            Threading.Thread.Sleep(10)
        Loop While Watch.ElapsedMilliseconds < TimeoutMs
        Return Condition()
    End Function
End Module

Public Module FormMessages
    ''' <summary>Hands the form the WM_DEVICECHANGE / DBT_DEVNODES_CHANGED message Windows would send.</summary>
    Public Sub SendDeviceChange(Target As Form)
        Dim Message As Message = Message.Create(Target.Handle, &H219, New IntPtr(7), IntPtr.Zero)
        GetType(Form).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Target, {Message})
    End Sub

    Public Function UnitControls(Main As GarviVex.MainForm) As List(Of Control)
        Return Main.MainControlPanel.Controls.Cast(Of Control)().Select(Function(UnitPanel) UnitPanel.Controls(0)).ToList()
    End Function
End Module

''' <summary>The main window as the program shows it; disposing it closes it, as its user would.</summary>
Public Class RunningMainForm
    Implements IDisposable
    Public ReadOnly Main As New GarviVex.MainForm

    Public Sub New()
        Main.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Main.IsDisposed Then Main.Close()
        Main.Dispose()
    End Sub
End Class
