' Signals the card thread to stop before exiting, and shows one modal popup at a time, exiting the
' application when it closes with Abort.
Namespace GalveVo
Module OtherMethods

  Dim PF As PopupForm

  Public Sub ExitApplication()
    On Error Resume Next
    StopCardThreadRunning = True
    Err.Clear()
    Application.Exit()
  End Sub

  Public Sub ShowDialog()
    On Error Resume Next
    If PF Is Nothing = False Then
      ' An undisposed popup is already showing, so this returns without opening a second one.
      If PF.IsDisposed = False Then Exit Sub
    End If

    Dim Exit0 As Boolean = False

    PF = New PopupForm
    PF.ShowDialog()
    Exit0 = PF.DialogResult = DialogResult.Abort
    PF.Dispose()
    PF = Nothing
    Err.Clear()
    If Exit0 = True Then
      Application.Exit()
    End If


  End Sub

End Module
End Namespace
