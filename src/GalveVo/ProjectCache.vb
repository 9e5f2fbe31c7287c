' Holds card-reading state shared across modules; ExitApplication sets the stop flag before
' exiting.
Namespace GalveVo
Module ProjectCache


#Region "Variable Declarations..."
  Public CardThreadRunning As Boolean = False
  Public StopCardThreadRunning As Boolean = False
  ''' <summary>
  ''' An upper bound of -1 makes the list start empty rather than Nothing.
  ''' </summary>
  Public ReaderList(-1) As String
  Public InsertedCards As Integer = 0
  Public CardNumberChanged As Boolean = False
#End Region

End Module
End Namespace
