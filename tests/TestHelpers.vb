<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs form code on its own single-threaded apartment thread, as the program does.
''' </summary>
Module UI
    Public Sub Run(ByVal Work As Action, Optional ByVal TimeoutMs As Integer = 60000)
        Dim Failure As Exception = Nothing
        Dim Worker As New Threading.Thread(Sub()
                                               Try
                                                   Work()
                                               Catch ex As Exception
                                                   Failure = ex
                                               End Try
                                           End Sub)
        Worker.SetApartmentState(Threading.ApartmentState.STA)
        Worker.IsBackground = True
        Worker.Start()
        Assert.True(Worker.Join(TimeoutMs), "UI work did not finish in time")
        If Failure IsNot Nothing Then Throw New Exception("UI work failed", Failure)
    End Sub

    ''' <summary>
    ''' Waits until an open form of type T is shown and returns it.
    ''' </summary>
    Public Function WaitForForm(Of T As Form)(Optional ByVal TimeoutMs As Integer = 20000) As T
        Dim Watch = Stopwatch.StartNew()
        Do While Watch.ElapsedMilliseconds < TimeoutMs
            For Each Open As Form In Application.OpenForms.Cast(Of Form).ToArray()
                If TypeOf Open Is T AndAlso Open.Visible Then Return DirectCast(Open, T)
            Next
            Threading.Thread.Sleep(100)
        Loop
        Throw New TimeoutException("no " & GetType(T).Name & " was shown")
    End Function

    Public Function FindButton(ByVal Owner As Control, ByVal Text As String) As Button
        Return Owner.Controls.OfType(Of Button)().First(Function(b) b.Text = Text)
    End Function

    ''' <summary>
    ''' Starts the built program the way the README does: the runtime named rdplauncher.
    ''' </summary>
    Public Function StartProgram() As Process
        Dim Output As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        Dim Folder As String = IO.Path.Combine(Output, "..", "..", "..", "..", "src", "bin", IO.Path.GetFileName(IO.Path.GetDirectoryName(Output)), IO.Path.GetFileName(Output))
        Dim Info As New ProcessStartInfo(IO.Path.Combine(Folder, "rdplauncher"), """" & IO.Path.Combine(Folder, "rdplauncher.exe") & """")
        Info.UseShellExecute = False
        Return Process.Start(Info)
    End Function
End Module
