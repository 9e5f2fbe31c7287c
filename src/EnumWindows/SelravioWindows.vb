Namespace EnumWindows
''' <summary>
''' The SSO window engine: fingerprints controls of other programs' windows, keeps them as XML data
''' files, watches the foreground window and fills in the stored values.
''' </summary>
Public Class SelravioWindows

    ''' <summary>
    ''' One window of a control chain: its class and its text.
    ''' </summary>
    Public Structure ItemID
        Public ClassName() As String
        Public Text() As String
    End Structure

    Public Structure ItemFingerPrint
        Public ProcessName As String
        Public Comment As String
        Public Question As String
        Public DataFilePath As String
        Public isButton As Boolean
        Public isPassword As Boolean
        Public Priority As Integer
        Public Top As Integer
        Public Left As Integer
        Public Width As Integer
        Public Height As Integer
        ''' <summary>
        ''' Index 0 is the control itself, then each parent up to the top-level window.
        ''' </summary>
        Public ItemPath() As ItemID
    End Structure

    Public Event ClickedButton(ByVal pID As Integer, ByVal hWnd As IntPtr, ByVal MainWindowHandle As Integer, ByVal Item As ItemFingerPrint)

End Class
End Namespace
