Imports Microsoft.VisualBasic.ControlChars
Imports System.Security.Principal
Imports Microsoft.Win32
Namespace GalveVo

Module SSOMod
    Public StopAll As Boolean = False
    Public QuestionActive As Boolean = False
    Public WndProcLock As Boolean = False 'to keep message thread/main thread(form handle) from being called when it should not
    Public ProcessWINDOWACTIVATEDLock As Boolean = False 'only allow one thread to call ProcessWINDOWACTIVATED at a time
    ''' <summary>
    ''' Shared across the whole process and held as plain strings until overwritten.
    ''' </summary>
    Public LastCardPassword As String = ""
    Public LastCardUser As String = ""

End Module
End Namespace
