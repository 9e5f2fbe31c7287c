<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs form code on its own single-threaded apartment thread, as the program does.
''' </summary>
Module UI
    ''' <summary>
    ''' Sets up the data folders as the program does at its start.
    ''' </summary>
    Sub New()
        GalveVo.PlainHelper.PrepVirtual()
    End Sub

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
        Return DirectCast(WaitForForm(Function(f) TypeOf f Is T, TimeoutMs), T)
    End Function

    ''' <summary>
    ''' Waits until a shown open form matches and returns it.
    ''' </summary>
    Public Function WaitForForm(ByVal Match As Func(Of Form, Boolean), Optional ByVal TimeoutMs As Integer = 20000) As Form
        Dim Watch = Stopwatch.StartNew()
        Do While Watch.ElapsedMilliseconds < TimeoutMs
            For Each Open As Form In Application.OpenForms.Cast(Of Form).ToArray()
                If Open.Visible AndAlso Match(Open) Then Return Open
            Next
            Threading.Thread.Sleep(100)
        Loop
        Throw New TimeoutException("the form was not shown")
    End Function

    Public Function FindButton(ByVal Owner As Control, ByVal Text As String) As Button
        Return Owner.Controls.OfType(Of Button)().First(Function(b) b.Text = Text)
    End Function

    ''' <summary>
    ''' Starts the built program the way the README does: the runtime named rdplauncher.
    ''' </summary>
    Public Function StartProgram(Optional ByVal Cards As String = "") As Process
        Dim Output As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        Dim Folder As String = IO.Path.Combine(Output, "..", "..", "..", "..", "src", "bin", IO.Path.GetFileName(IO.Path.GetDirectoryName(Output)), IO.Path.GetFileName(Output))
        Dim Info As New ProcessStartInfo(IO.Path.Combine(Folder, "rdplauncher"), """" & IO.Path.Combine(Folder, "rdplauncher.exe") & """")
        Info.UseShellExecute = False
        If Cards <> "" Then Info.EnvironmentVariables("SELRAVIO_CARDS") = Cards
        Return Process.Start(Info)
    End Function

    ''' <summary>
    ''' Waits until the mstsc stand-in's log, past Offset, holds Text; returns that part.
    ''' </summary>
    Public Function WaitForClient(ByVal Offset As Long, ByVal Text As String, Optional ByVal TimeoutMs As Integer = 20000) As String
        Dim Watch = Stopwatch.StartNew()
        Do
            Dim Log As String = ClientLog()
            Dim Part As String = Log.Substring(CInt(Math.Min(Offset, Log.Length)))
            If Part.Contains(Text) OrElse Watch.ElapsedMilliseconds > TimeoutMs Then Return Part
            Threading.Thread.Sleep(200)
        Loop
    End Function

    Public Function ClientLog() As String
        Dim Log As String = IO.Path.Combine(IO.Path.GetTempPath(), "mstsc.log")
        If Not IO.File.Exists(Log) Then Return ""
        Return IO.File.ReadAllText(Log)
    End Function

    Public Sub SetCspValue(ByVal Name As String, ByVal Value As String)
        Using Key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Selravio\CSP")
            If Value Is Nothing Then Key.DeleteValue(Name, False) Else Key.SetValue(Name, Value)
        End Using
        Microsoft.Win32.Registry.CurrentUser.Flush()
    End Sub

    Public Function GetCspValue(ByVal Name As String) As Object
        Using Key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP")
            If Key Is Nothing Then Return Nothing
            Return Key.GetValue(Name)
        End Using
    End Function
End Module
