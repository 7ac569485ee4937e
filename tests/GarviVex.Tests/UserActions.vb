''' <summary>
''' Test helper: does what the user does with the mouse (double-click, drag a trackbar, open a
''' context menu) through the controls' own event methods, and answers the program's modal
''' dialogs (InputBox, MessageBox) as the user would, keeping what each one said.
''' </summary>
Public Module UserActions
    Private Sub CallProtected(Target As Object, Name As String, Argument As EventArgs)
        Dim Method = Target.GetType().GetMethod(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {Argument.GetType()}, Nothing)
        Method.Invoke(Target, {Argument})
    End Sub

    Public Sub DoubleClick(Target As Control)
        CallProtected(Target, "OnDoubleClick", EventArgs.Empty)
    End Sub

    Public Sub Drag(Bar As TrackBar, Value As Integer)
        Bar.Value = Value
        CallProtected(Bar, "OnScroll", EventArgs.Empty)
    End Sub

    Public Sub OpenMenu(Menu As ContextMenuStrip)
        CallProtected(Menu, "OnOpening", New ComponentModel.CancelEventArgs())
    End Sub

    ''' <summary>Shows the board's panel in the main window and waits for its first update.</summary>
    Public Function ShowPanelFor(Boards As BoardStandIns, Kind As String, ComPort As String, DeviceAlias As String, Optional Extra As String = "", Optional DateCode As String = "20260101") As RunningMainForm
        Boards.Start(Kind, ComPort, DeviceAlias, DateCode, Extra)
        ListBoards(ComPort)
        Dim Running As New RunningMainForm
        Assert.True(WaitFor(Function() Title(Running).StartsWith($"1:{DeviceAlias} [{ComPort}]"), 10000), "panel title: " & Title(Running))
        Return Running
    End Function

    Public Function Panel(Running As RunningMainForm) As Control
        Return UnitControls(Running.Main)(0)
    End Function

    Public Function Title(Running As RunningMainForm) As String
        Dim Units = UnitControls(Running.Main)
        Return If(Units.Count = 0, "", Units(0).Controls(0).Text)
    End Function
End Module

Public Class DialogAnswers
    Implements IDisposable
    ''' <summary>Replies for the input boxes in turn; Nothing presses Cancel.</summary>
    Private ReadOnly Replies As Queue(Of String)
    ''' <summary>The text of every message box shown.</summary>
    Public ReadOnly Messages As New List(Of String)
    Private WithEvents Ticker As New Windows.Forms.Timer With {.Interval = 50}

    Public Sub New(ParamArray InputReplies() As String)
        Replies = New Queue(Of String)(InputReplies)
        Ticker.Start()
    End Sub

    Private Sub Answer() Handles Ticker.Tick
        For Each Dialog In Application.OpenForms.Cast(Of Form)().Where(Function(Open) Open.Modal).ToList()
            Dim Box = Dialog.Controls.OfType(Of TextBox)().FirstOrDefault()
            If Box Is Nothing Then
                Messages.Add(CStr(Dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Dialog)))
                Dialog.Close()
            Else
                Dim Reply As String = Replies.Dequeue()
                If Reply Is Nothing Then
                    CType(Dialog.CancelButton, Button).PerformClick()
                Else
                    Box.Text = Reply
                    CType(Dialog.AcceptButton, Button).PerformClick()
                End If
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Stop()
    End Sub
End Class
