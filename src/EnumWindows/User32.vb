Imports System.Text

Namespace EnumWindows
''' <summary>
''' The user32 calls of the window engine. Where Windows is not, the build compiles the stand-in
''' stubs/User32.vb instead.
''' </summary>
Friend Module User32
    ''' <summary>
    ''' Calls the callback once for each top-level window until the callback returns False.
    ''' </summary>
    Declare Function EnumWindows Lib "user32" (ByVal Callback As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    Declare Function EnumChildWindows Lib "user32" (ByVal hWndParent As IntPtr, ByVal Callback As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    ''' <summary>
    ''' Auto picks the ANSI or Unicode entry point for the platform. The StringBuilder is filled
    ''' with at most MaxCount characters.
    ''' </summary>
    Declare Auto Function GetClassName Lib "user32" (ByVal hWnd As IntPtr, ByVal ClassName As StringBuilder, ByVal MaxCount As Integer) As Integer
    ''' <summary>
    ''' Returns the thread ID and writes the process ID through the ByRef argument.
    ''' </summary>
    Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As IntPtr, ByRef ProcessId As Integer) As Integer
    Declare Function IsWindowVisible Lib "user32" (ByVal hWnd As IntPtr) As Boolean
    Declare Function IsWindowEnabled Lib "user32" (ByVal hWnd As IntPtr) As Boolean
    Declare Function GetForegroundWindow Lib "user32" () As IntPtr
    ''' <summary>
    ''' The POINTAPI structure is passed by value, as the point itself.
    ''' </summary>
    Declare Function WindowFromPoint Lib "user32" (ByVal Point As POINTAPI) As IntPtr
    Declare Function GetCursorPos Lib "user32" (ByRef Point As POINTAPI) As Boolean
    Declare Function GetParent Lib "user32" (ByVal hWnd As IntPtr) As IntPtr
    Declare Function GetWindowRect Lib "user32" (ByVal hWnd As IntPtr, ByRef Rect As RECT) As Boolean
    Declare Auto Function GetWindowLong Lib "user32" (ByVal hWnd As IntPtr, ByVal Index As Integer) As Integer
    ''' <summary>
    ''' There are three overloads: StringBuilder for a buffer the window fills (WM_GETTEXT), String
    ''' for text sent in (WM_SETTEXT), and Integer for messages that carry no text.
    ''' </summary>
    Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As StringBuilder) As Integer
    Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
    Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
End Module
End Namespace
