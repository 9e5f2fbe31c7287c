' Stand-in for the user32 calls of the window engine (src/EnumWindows/User32.vb), which are not to
' be had where Windows is not. Its desktop is this program's own open forms: top-level windows are
' Application.OpenForms, children their controls, text is Control.Text, the class is "Button" or
' "Edit" where the engine tests for those, else the control's type name, and every window belongs
' to this process.
Imports System.Text

Namespace EnumWindows
Friend Module User32
    Private Function Find(ByVal hWnd As IntPtr) As Control
        If hWnd = IntPtr.Zero Then Return Nothing
        Return Control.FromHandle(hWnd)
    End Function

    Private Function TopWindows() As Form()
        Dim Forms As New List(Of Form)
        Try
            For Each Open As Form In Application.OpenForms
                If Open.IsHandleCreated AndAlso Not Open.IsDisposed Then Forms.Add(Open)
            Next
        Catch ex As InvalidOperationException
            ' The list changed while it was read; what was read stands.
        End Try
        Dim Active As Form = ForegroundForm(Forms)
        If Active IsNot Nothing AndAlso Forms.Remove(Active) Then Forms.Insert(0, Active)
        Return Forms.ToArray()
    End Function

    ''' <summary>
    ''' Form.ActiveForm, or, where that is Nothing (Mono without a window manager), the open
    ''' top-level form that contains the keyboard focus.
    ''' </summary>
    Private Function ForegroundForm(ByVal Forms As IEnumerable(Of Form)) As Form
        Return If(Form.ActiveForm, Forms.FirstOrDefault(Function(f) f.TopLevel AndAlso f.ContainsFocus))
    End Function

    ''' <summary>
    ''' Runs on the window's own thread, as a message sent to it would.
    ''' </summary>
    Private Function OnWindowThread(Of T)(ByVal Window As Control, ByVal Work As Func(Of T)) As T
        If Window.InvokeRequired Then Return DirectCast(Window.Invoke(Work), T)
        Return Work()
    End Function

    Function EnumWindows(ByVal Callback As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
        For Each Top As Form In TopWindows()
            If Not Callback(Top.Handle, lParam) Then Exit For
        Next
        ' This stub gives True even when the callback stopped the walk early, whereas user32's
        ' EnumWindows then returns zero.
        Return True
    End Function

    ''' <summary>
    ''' Every descendant, as Windows enumerates them.
    ''' </summary>
    Function EnumChildWindows(ByVal hWndParent As IntPtr, ByVal Callback As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
        Dim Parent As Control = Find(hWndParent)
        If Parent Is Nothing Then Return False
        Dim Pending As New Queue(Of Control)(Parent.Controls.Cast(Of Control)())
        Do While Pending.Count > 0
            Dim Child As Control = Pending.Dequeue()
            If Not Child.IsHandleCreated Then Continue Do
            If Not Callback(Child.Handle, lParam) Then Exit Do
            For Each Grandchild As Control In Child.Controls
                Pending.Enqueue(Grandchild)
            Next
        Loop
        Return True
    End Function

    Function GetClassName(ByVal hWnd As IntPtr, ByVal ClassName As StringBuilder, ByVal MaxCount As Integer) As Integer
        Dim Window As Control = Find(hWnd)
        ClassName.Length = 0
        If Window Is Nothing Then Return 0
        Dim Name As String = Window.GetType().Name
        If TypeOf Window Is Button Then Name = "Button"
        If TypeOf Window Is TextBox Then Name = "Edit"
        ClassName.Append(Left(Name, MaxCount - 1))
        Return ClassName.Length
    End Function

    Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef ProcessId As Integer) As Integer
        If Find(hWnd) Is Nothing Then
            ProcessId = 0
            Return 0
        End If
        ProcessId = Process.GetCurrentProcess().Id
        ' This stub returns a fixed 1 for every known window instead of the creating thread's
        ' identifier that user32 returns; only ProcessId carries a real value.
        Return 1
    End Function

    Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
        Dim Window As Control = Find(hWnd)
        Return Window IsNot Nothing AndAlso Window.Visible
    End Function

    Function IsWindowEnabled(ByVal hWnd As IntPtr) As Boolean
        Dim Window As Control = Find(hWnd)
        Return Window IsNot Nothing AndAlso Window.Enabled
    End Function

    Function GetForegroundWindow() As IntPtr
        Dim Active As Form = ForegroundForm(TopWindows())
        If Active Is Nothing OrElse Not Active.IsHandleCreated Then Return IntPtr.Zero
        Return Active.Handle
    End Function

    ''' <summary>
    ''' The deepest visible control at the screen point.
    ''' </summary>
    Function WindowFromPoint(ByVal Point As POINTAPI) As IntPtr
        Dim Screen As New Point(Point.X, Point.Y)
        For Each Top As Form In TopWindows()
            If Not (Top.Visible AndAlso Top.Bounds.Contains(Screen)) Then Continue For
            Dim Deepest As Control = Top
            Do
                Dim Child As Control = Deepest.GetChildAtPoint(Deepest.PointToClient(Screen), GetChildAtPointSkip.Invisible)
                If Child Is Nothing Then Exit Do
                Deepest = Child
            Loop
            Return Deepest.Handle
        Next
        Return IntPtr.Zero
    End Function

    Function GetCursorPos(ByRef Point As POINTAPI) As Boolean
        Point.X = Cursor.Position.X
        Point.Y = Cursor.Position.Y
        Return True
    End Function

    Function GetParent(ByVal hWnd As IntPtr) As IntPtr
        Dim Window As Control = Find(hWnd)
        If Window Is Nothing OrElse Window.Parent Is Nothing Then Return IntPtr.Zero
        Return Window.Parent.Handle
    End Function

    Function GetWindowRect(ByVal hWnd As IntPtr, ByRef Rect As RECT) As Boolean
        Dim Window As Control = Find(hWnd)
        If Window Is Nothing Then Return False
        Dim Bounds As Rectangle = Window.Bounds
        If Window.Parent IsNot Nothing Then Bounds = Window.Parent.RectangleToScreen(Window.Bounds)
        Rect.Left = Bounds.Left
        Rect.Top = Bounds.Top
        Rect.Right = Bounds.Right
        Rect.Bottom = Bounds.Bottom
        Return True
    End Function

    Function GetWindowLong(ByVal hWnd As IntPtr, ByVal Index As Integer) As Integer
        Dim Field As TextBox = TryCast(Find(hWnd), TextBox)
        ' Only the ES_PASSWORD bit of a masked TextBox is reported here: any other index, and
        ' every other style bit, reads as 0, whereas user32 returns the window's whole style.
        If Index <> Win32.GWL_STYLE OrElse Field Is Nothing Then Return 0
        If Field.PasswordChar <> ChrW(0) OrElse Field.UseSystemPasswordChar Then Return Win32.ES_PASSWORD
        Return 0
    End Function

    Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As StringBuilder) As Integer
        Dim Window As Control = Find(hWnd)
        If Window Is Nothing OrElse Msg <> Win32.WM_GETTEXT Then Return 0
        Dim Text As String = OnWindowThread(Window, Function() Window.Text)
        lParam.Length = 0
        lParam.Append(Left(Text, Math.Max(0, wParam - 1)))
        Return lParam.Length
    End Function

    Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
        Dim Window As Control = Find(hWnd)
        If Window Is Nothing OrElse Msg <> Win32.WM_SETTEXT Then Return 0
        OnWindowThread(Window, Function()
                                   Window.Text = lParam
                                   Return True
                               End Function)
        Return 1
    End Function

    Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Dim Window As Control = Find(hWnd)
        If Window Is Nothing Then Return 0
        ' In this stub just these two messages act; any other message is dropped and answers 0,
        ' where user32 would deliver it to the window's procedure.
        Select Case Msg
            Case Win32.WM_GETTEXTLENGTH
                Return OnWindowThread(Window, Function() Window.Text.Length)
            Case Win32.BM_CLICK
                Dim Clickable As Button = TryCast(Window, Button)
                If Clickable IsNot Nothing Then
                    OnWindowThread(Window, Function()
                                               Clickable.PerformClick()
                                               Return True
                                           End Function)
                End If
        End Select
        Return 0
    End Function
End Module
End Namespace
