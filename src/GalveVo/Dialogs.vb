Namespace GalveVo
''' <summary>
''' Set-up file dialogs for the .rdp screens.
''' </summary>
Module Dialogs
    ''' <summary>
    ''' Only the title is translated; the filter is used as given. The caller shows the dialog and
    ''' disposes it.
    ''' </summary>
    Public Function GetOpenFileDialog(ByVal Title As String, ByVal Multiselect As Boolean, ByVal Filter As String) As OpenFileDialog
        Dim Dialog As New OpenFileDialog()
        Dialog.Title = PlainHelper.Translate(Title)
        Dialog.Multiselect = Multiselect
        Dialog.Filter = Filter
        Return Dialog
    End Function

    ''' <summary>
    ''' DefaultExt is added when the user types a file name without an extension.
    ''' </summary>
    Public Function GetSaveFileDialog(ByVal Title As String, ByVal Filter As String, ByVal DefaultExt As String) As SaveFileDialog
        Dim Dialog As New SaveFileDialog()
        Dialog.Title = PlainHelper.Translate(Title)
        Dialog.Filter = Filter
        Dialog.DefaultExt = DefaultExt
        Return Dialog
    End Function
End Module
End Namespace
