Namespace GalveVo
Public Class MainForm

    Public Sub New()
        On Error Resume Next
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' If the icon resource fails to load, On Error Resume Next keeps the form usable.
        Me.Icon = My.Resources.RemoteMachine
        ' Add any initialization after the InitializeComponent() call.
        Err.Clear()
    End Sub


End Class
End Namespace
