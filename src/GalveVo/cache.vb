' A string-keyed cache of text values with time stamps, shared by every caller of the module.
' Writes go through the CacheValue setter, which records when an entry was first added and last
' changed. Reads go through the CacheValue getter, which hands back the value unless it is older
' than the requested age; an expired entry is removed and an empty string is returned. DecrValue
' reads with a maximum age taken from the registry.
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.Win32

Namespace GalveVo
Module Cache
    Public ONLYWithCardCredentials As Boolean = False 'do not use any other credentials when launching RDP sessions; do not return any results in GetRDPCreds and other functions
    Public AbortRDPStart As Boolean = False

    Public RDPStartTriggerCards As Integer = 0

    Private Structure times
        Public CreationTime As DateTime 'time the item was first added to the cache
        Public ChangeTime As DateTime   'time the item was last changed
    End Structure
    Private Structure DictItemINT
        Public Value As Integer
        Public TimeStamp As times
    End Structure
    Private Structure DictItemSTR
        Public Value As String
        Public TimeStamp As times
    End Structure
    ''' <summary>
    ''' One entry per key, holding the value and its time stamps; it is never cleared, and entries
    ''' leave it only on expiry or when they are replaced.
    ''' </summary>
    Dim dictSTrKeySTRVal As New Generic.Dictionary(Of String, DictItemSTR)


    Private MaxDecryptionCacheAgeCache As Integer = 0
    ''' <summary>
    ''' Returns the largest of four registry settings in seconds, with minutes multiplied by 60.
    ''' Example: a minutes value of 2 and a seconds value of 30 give 120. Missing keys count as 0,
    ''' so all missing gives the floor of 15.
    ''' </summary>
    Private ReadOnly Property MaxDecryptionCacheAge() As Integer
        Get
            On Error Resume Next
            ' Every result is at least 15, so after the first read the stored value is returned
            ' and later registry changes are ignored.
            If MaxDecryptionCacheAgeCache > 14 Then Return MaxDecryptionCacheAgeCache 'cache is permanent; cannot be reduced, once it is established
            Err.Clear()
            ' A missing subkey makes OpenSubKey return Nothing, so GetValue raises an error; the
            ' next line catches this and turns it into an empty value.
            Dim x As String = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", False).GetValue("MaxDecryptionCacheAge_Minutes")
            If Err.Number <> 0 Then x = "" : Err.Clear()
            Dim w As String = Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", False).GetValue("MaxDecryptionCacheAge_Minutes")
            If Err.Number <> 0 Then w = "" : Err.Clear()

            Dim y As String = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\CSP", False).GetValue("MaxDecryptionCacheAge_Seconds")
            If Err.Number <> 0 Then y = "" : Err.Clear()
            Dim z As String = Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP", False).GetValue("MaxDecryptionCacheAge_Seconds")
            If Err.Number <> 0 Then z = "" : Err.Clear()

            If Trim(x) = "" Then x = "0"
            If Trim(w) = "" Then w = "0"
            If Trim(y) = "" Then y = "0"
            If Trim(z) = "" Then z = "0"

            Dim aMIN As Integer = CInt(x)
            Dim bMIN As Integer = CInt(w)
            Dim aSEC As Integer = CInt(y)
            Dim bSEC As Integer = CInt(z)

            If aMIN > bMIN Then bMIN = aMIN
            If bMIN > aMIN Then aMIN = bMIN

            If aSEC > bSEC Then bSEC = aSEC
            If bSEC > aSEC Then aSEC = bSEC

            If (aMIN * 60) > bSEC Then bSEC = (aMIN * 60)
            If (bMIN * 60) > bSEC Then bSEC = (bMIN * 60)

            If bSEC > aSEC Then aSEC = bSEC

            ' The floor of 15 also guarantees that the check above hits on every later read.
            If aSEC < 15 Then aSEC = 15
            MaxDecryptionCacheAgeCache = aSEC

            Return aSEC
        End Get
    End Property


    Property DecrValue(ByVal Key As String) As String
        Get
            On Error Resume Next
            ' -99 asks CacheValue to use the registry age.
            Return CacheValue(Key, -99) 'ok to change decrypted value (if need be), otherwise you lose track of which key belongs to which (encrypted) value
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            MakeKey(value, Key)
            CacheValue(Key) = value
        End Set
    End Property
    ''' <summary>
    ''' Key is ByRef, so the caller's key can change. A blank key with a value such as "abc|xyz"
    ''' becomes "abc"; a non-blank key is kept.
    ''' </summary>
    Private Sub MakeKey(InputVal As String, ByRef Key As String)
        On Error Resume Next
        If Trim(InputVal) <> "" And Trim(Key) = "" Then
            If InStr(InputVal, "|") > 0 Then
                Dim x() As String = Split(InputVal, "|")
                Key = x(0)
            End If
        End If
        Err.Clear()
    End Sub
    Property CacheValue(ByVal Key As String, Optional ByVal maxAgeSeconds As Long = 0, Optional ByVal UseCreationTime As Boolean = True) As String
        Get
            On Error Resume Next
            ' A missing key raises an error that is skipped, so x keeps its default and its
            ' Nothing value gives an empty result.
            Dim x As DictItemSTR = dictSTrKeySTRVal.Item(Key)
            Dim ret As String = x.Value
            Dim res As String = ""
            Dim cachetime As Integer = 0

            If maxAgeSeconds = -99 Then maxAgeSeconds = MaxDecryptionCacheAge 'use default
            Dim CheckTimeStamp As Date
            Dim CacheAge As TimeSpan

            If ret Is Nothing Or Trim(ret) = "" Or Trim(Key) = "" Then 'fix bug; sometimes value was nothing
            ElseIf Trim(ret) <> "" Then

                ' A zero or negative age means the entry never expires.
                If maxAgeSeconds < 1 Then
                    res = ret
                ElseIf x.TimeStamp.CreationTime = CheckTimeStamp Then
                    res = ret ' values loaded through propertyset have no timestamp; never expire (unless maxage changes)
                Else
                    ' Age is measured from the first add, or from the last change when that is
                    ' requested and one exists.
                    If UseCreationTime Then 'time that object was first added
                        CacheAge = Now - x.TimeStamp.CreationTime
                        cachetime = Math.Abs(DateDiff(DateInterval.Second, x.TimeStamp.CreationTime, Now))
                    ElseIf x.TimeStamp.ChangeTime <> CheckTimeStamp Then
                        CacheAge = Now - x.TimeStamp.ChangeTime
                        cachetime = Math.Abs(DateDiff(DateInterval.Second, x.TimeStamp.ChangeTime, Now))
                    Else
                        CacheAge = Now - x.TimeStamp.CreationTime
                        cachetime = Math.Abs(DateDiff(DateInterval.Second, x.TimeStamp.CreationTime, Now))
                    End If

                    ' Example: with an age of 120, an entry added 130 seconds ago returns "" and
                    ' is dropped, so the next read misses.
                    If cachetime > maxAgeSeconds Then
                        res = "" ' Registry should be rechecked
                        dictSTrKeySTRVal.Remove(Key)
                    Else
                        res = ret
                    End If

                End If
            End If

            Err.Clear()
            Return res
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            MakeKey(value, Key)
            ' The existing entry is fetched so that its creation time survives an update.
            Dim x As DictItemSTR = dictSTrKeySTRVal.Item(Key)
            Dim DoNOTCACHE As Boolean = False
            ' Values with either not-found marker are not stored, and any entry already held for
            ' the key stays unchanged.
            If Not DoNOTCACHE Then If InStr(LCase(Trim(value)), "@@!passnotfound!@@") > 0 Then DoNOTCACHE = True
            If Not DoNOTCACHE Then If InStr(LCase(Trim(value)), "!@@passnotfound@@!") > 0 Then DoNOTCACHE = True
            If Not DoNOTCACHE Then
                If x.Value Is Nothing Or dictSTrKeySTRVal.Count = 0 Then
                    x.TimeStamp.CreationTime = Now 'set cache time
                Else
                    x.TimeStamp.ChangeTime = Now
                    ' The entry is removed so that Add does not fail on a duplicate key; it is
                    ' re-added with its original creation time.
                    dictSTrKeySTRVal.Remove(Key) 'already in cache
                End If
                x.Value = value
                dictSTrKeySTRVal.Add(Key, x)
            End If
            Err.Clear()
        End Set
    End Property
End Module
End Namespace
