Imports System.Text

Namespace EnumWindows
''' <summary>
''' A window as the engine lists it: its handle, class, title and direct child windows.
''' </summary>
Public Class ApiWindow
    Public hWnd As Integer = 0
    Public ClassName As String = ""
    Public MainWindowTitle As String = ""

    Public ReadOnly Property Children() As ApiWindow()
        Get
            Return New WindowsEnumerator().GetChildWindows(hWnd)
        End Get
    End Property
End Class

''' <summary>
''' Lists child windows and identifies a window; handles come as whole numbers (the Template
''' Creator hands them in as decimal text).
''' </summary>
Public Class WindowsEnumerator
    Public Function GetChildWindows(ByVal hWnd As Integer) As ApiWindow()
        Dim Parent As New IntPtr(hWnd)
        Dim Found As New List(Of ApiWindow)
        User32.EnumChildWindows(Parent, Function(Child As IntPtr, lParam As IntPtr)
                                            If User32.GetParent(Child) = Parent Then Found.Add(GetWindowIdentification(Child.ToInt32()))
                                            Return True
                                        End Function, IntPtr.Zero)
        Return Found.ToArray()
    End Function

    Public Function GetWindowIdentification(ByVal hWnd As Integer) As ApiWindow
        Dim Window As New ApiWindow()
        Window.hWnd = hWnd
        Window.ClassName = Win32.ClassOf(New IntPtr(hWnd))
        Window.MainWindowTitle = Win32.TextOf(New IntPtr(hWnd))
        Return Window
    End Function
End Class

Friend Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean

Friend Structure POINTAPI
    Public X As Integer
    Public Y As Integer
End Structure

Friend Structure RECT
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
End Structure

''' <summary>
''' Message and style numbers of user32, and the reads the engine makes through it.
''' </summary>
Friend Module Win32
    Public Const WM_SETTEXT As Integer = &HC
    Public Const WM_GETTEXT As Integer = &HD
    Public Const WM_GETTEXTLENGTH As Integer = &HE
    Public Const BM_CLICK As Integer = &HF5
    Public Const GWL_STYLE As Integer = -16
    Public Const ES_PASSWORD As Integer = &H20

    Public Function ClassOf(ByVal hWnd As IntPtr) As String
        Dim Name As New StringBuilder(256)
        User32.GetClassName(hWnd, Name, Name.Capacity)
        Return Name.ToString()
    End Function

    Public Function TextOf(ByVal hWnd As IntPtr) As String
        Dim Text As New StringBuilder(User32.SendMessage(hWnd, WM_GETTEXTLENGTH, 0, 0) + 1)
        User32.SendMessage(hWnd, WM_GETTEXT, Text.Capacity, Text)
        Return Text.ToString()
    End Function
End Module
End Namespace
