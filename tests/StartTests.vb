''' <summary>
''' Starts the program in two ways and checks how long it lives. In the first test LaunchApp.Main
''' runs in-process, while a helper thread waits for the hub form, records its button texts and
''' clicks Exit. In the second, the program starts as separate processes, and a second launch must
''' end within 15 seconds while the first keeps running.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartShowsHubAndExitEndsProgram()
        Dim Hub As Form = Nothing, Texts As String() = Nothing
        Dim Clicker As New Threading.Thread(Sub()
                                                Hub = UI.WaitForForm(Of GalveVo.PopupForm)()
                                                ' Invoke runs on the hub's own thread and waits for
                                                ' it, so Texts is filled before Main returns and the
                                                ' assertions read it.
                                                Hub.Invoke(Sub()
                                                               Texts = Hub.Controls.OfType(Of Button).Select(Function(b) b.Text).ToArray()
                                                               UI.FindButton(Hub, "Exit").PerformClick()
                                                           End Sub)
                                            End Sub)
        Clicker.IsBackground = True
        Clicker.Start()
        UI.Run(AddressOf GalveVo.LaunchApp.Main)
        Assert.Contains("Exit", Texts)
        Assert.True(Hub.IsDisposed OrElse Not Hub.Visible)
        Assert.True(GalveVo.ProjectCache.StopCardThreadRunning, "the card watcher is told to stop")
    End Sub

    <Fact>
    Public Sub SecondCopyExitsAtOnce()
        Dim First As Process = UI.StartProgram()
        Try
            Threading.Thread.Sleep(4000)
            Assert.False(First.HasExited, "the first copy should keep running")
            Dim Second As Process = UI.StartProgram()
            Assert.True(Second.WaitForExit(15000), "the second copy should exit at once")
        Finally
            If Not First.HasExited Then First.Kill()
        End Try
    End Sub
End Class
