Imports Microsoft.Win32

Namespace GalveVo
''' <summary>
''' Shared helpers for the GalveVo and EnumWindows files: texts, registry, folders and small values.
''' Folders are joined with "\" like the rest of the program; under Mono, MONO_IOMAP=all maps them.
''' </summary>
Public Module PlainHelper
    Public StopWorkerThread As Boolean = False
    Public Title2Bring2Front As String = ""
    Public UserConfigPath As String = ""
    Public LesenLock As String = ""
    Private ReadOnly Random As New Random()

    ''' <summary>
    ''' The interface is English, so the text comes back unchanged.
    ''' </summary>
    Public Function Translate(ByVal text As String) As String
        Return text
    End Function

    ''' <summary>
    ''' Reads or writes a string value; Path is "HIVE\key\...\ValueName". Also32Bit: on reading, a
    ''' value missing in the key is looked up in the same key under Software\Wow6432Node.
    ''' FlushNow: a write is flushed to the hive at once, for values another process waits for.
    ''' </summary>
    Public Property RegistryRW_STR(ByVal Path As String, ByVal Also32Bit As Boolean, ByVal FlushNow As Boolean) As String
        Get
            Dim Hive As RegistryKey = Nothing, SubKey As String = "", ValueName As String = ""
            If Not SplitRegistryPath(Path, Hive, SubKey, ValueName) Then Return ""
            Dim Value As Object = Registry.GetValue(Hive.Name & "\" & SubKey, ValueName, Nothing)
            If Value Is Nothing And Also32Bit And LCase(Left(SubKey, 9)) = "software\" Then
                Value = Registry.GetValue(Hive.Name & "\Software\Wow6432Node\" & Mid(SubKey, 10), ValueName, Nothing)
            End If
            If Value Is Nothing Then Return ""
            Return CStr(Value)
        End Get
        Set(ByVal value As String)
            Dim Hive As RegistryKey = Nothing, SubKey As String = "", ValueName As String = ""
            If Not SplitRegistryPath(Path, Hive, SubKey, ValueName) Then Exit Property
            Using Key As RegistryKey = Hive.CreateSubKey(SubKey)
                Key.SetValue(ValueName, value)
            End Using
            If FlushNow Then Hive.Flush()
        End Set
    End Property

    Private Function SplitRegistryPath(ByVal Path As String, ByRef Hive As RegistryKey, ByRef SubKey As String, ByRef ValueName As String) As Boolean
        Dim Parts() As String = Split(Trim(Path), "\")
        If Parts.Length < 3 Then Return False
        Select Case UCase(Parts(0))
            Case "HKLM", "HKEY_LOCAL_MACHINE" : Hive = Registry.LocalMachine
            Case "HKCU", "HKEY_CURRENT_USER" : Hive = Registry.CurrentUser
            Case "HKCR", "HKEY_CLASSES_ROOT" : Hive = Registry.ClassesRoot
            Case "HKU", "HKEY_USERS" : Hive = Registry.Users
            Case Else : Return False
        End Select
        ValueName = Parts(Parts.Length - 1)
        SubKey = String.Join("\", Parts, 1, Parts.Length - 2)
        Return True
    End Function

    ''' <summary>
    ''' The user's own data folder, where the SSO data editor saves per user.
    ''' </summary>
    Public Function UserDataPath() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Selravio\SSO"
    End Function

    ''' <summary>
    ''' The machine-wide writable data folder.
    ''' </summary>
    Public ReadOnly Property WriteableApplicationPath() As String
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Selravio\SSO"
        End Get
    End Property

    ''' <summary>
    ''' A new temporary file path; the file itself is not created.
    ''' </summary>
    Public ReadOnly Property TempFile() As String
        Get
            Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        End Get
    End Property

    ''' <summary>
    ''' Called once before the message loop: creates the data folders.
    ''' </summary>
    Public Sub PrepVirtual()
        IO.Directory.CreateDirectory(UserDataPath())
        IO.Directory.CreateDirectory(WriteableApplicationPath)
    End Sub

    Public ReadOnly Property SecondsFromMidnight() As Integer
        Get
            Return CInt(Math.Floor(DateTime.Now.TimeOfDay.TotalSeconds))
        End Get
    End Property

    ''' <summary>
    ''' A random whole number from 1 to MaxValue.
    ''' </summary>
    Public Function RandomNumberFromTo(ByVal MaxValue As Integer) As Integer
        SyncLock Random
            Return Random.Next(1, Math.Max(1, MaxValue) + 1)
        End SyncLock
    End Function

    Public ReadOnly Property GUIDstr() As String
        Get
            Return Guid.NewGuid().ToString()
        End Get
    End Property
End Module
End Namespace
