''' <summary>
''' Starts the program's first windows: checks that the splash screen and main form load their
''' images, and that an empty port list gives the titled main window with no board panels.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub SplashScreenAndMainFormLoadTheirResources()
        Using Splash As New GarviVex.SelveniaCircuitsSplashScreen
            Assert.NotNull(Splash.TableLayoutPanel.BackgroundImage)
        End Using
        Using Main As New GarviVex.MainForm
            Assert.NotNull(Main.Icon)
        End Using
    End Sub

    <Fact>
    Public Sub StartWithNoPortsShowsTitleAndNoPanel()
        ' Calling SetPorts with no arguments writes an empty port list.
        SetPorts()
        Using Running As New RunningMainForm
            Dim Main = Running.Main
            Assert.Equal("SelveniaCircuits - 20260810", Main.Text)
            Assert.Empty(Main.MainControlPanel.Controls)
        End Using
    End Sub
End Class
