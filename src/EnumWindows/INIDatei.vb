Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace EnumWindows
''' <summary>
''' Wraps one INI file at Pfad and serves each read and write through one of three back ends, picked
''' by flags. The first is an IniFile model kept in LastIniFileObject (UseObjectCache, written out
''' by FlushObject2Disk). The second is a StreamReader snapshot kept in LastStream
''' (UseStreamReadCache/UseStreamWriteCache, written out by DoWriteCacheFlush). The third is the
''' kernel32 private-profile functions acting on the file itself. The constructors shown leave both
''' stream flags False and object caching False, so their instances take the direct kernel32 path.
''' That path brackets each file access with WaitForLock and RemoveLockFile.
''' </summary>
<Serializable()> Public Class INIDatei
    ''' <summary>
    ''' Cross-process cache of named shared-memory blocks. It is created only when CheckEnecsys
    ''' finds the collector and DoNotUseMemCache is False, and it is handed to every IniFile this
    ''' class builds. While it is Nothing, IniFile switches its own memory-cache use off.
    ''' </summary>
    Private MemCache As Win32Cache = Nothing
    ''' <summary>
    ''' When True, WertLesen turns commas into dots in values read through the API path, and
    ''' WertSchreiben does the same to values before writing. Nothing shown sets it to True.
    ''' </summary>
    Private ReplaceCommaWithDot As Boolean = False
    ''' <summary>
    ''' Full path of the INI file. Filename is derived from it as the text after the last backslash,
    ''' so a path without a backslash leaves Filename empty.
    ''' </summary>
    Public Pfad As String = ""
    Public LastError As String = ""
    Public Filename As String = ""
    ''' <summary>
    ''' Set by every stream-cache write. DoWriteCacheFlush writes LastStream to disk only while this
    ''' is True, and FlushStream2Disk clears it once a save has been attempted.
    ''' </summary>
    Private LastStreamChanged As Boolean = False
    ''' <summary>
    ''' Set by the object-cache write and delete methods. FlushObject2Disk and Flush_Object2Disk
    ''' write LastIniFileObject to disk only while it is True.
    ''' </summary>
    Private DataChanged As Boolean = False
    ''' <summary>
    ''' Reader over the most recent serialized INI text in the stream modes. It is rewound before
    ''' each hand-out because IniFile.Load reads to the end.
    ''' </summary>
    Private LastStream As System.IO.StreamReader = Nothing
    Private UseStreamWriteCache As Boolean = False
    Private UseStreamReadCache As Boolean = False
    ''' <summary>
    ''' Re-entrancy flag for Flush_Object2Disk. While it is True a second flush returns False at
    ''' once instead of saving twice.
    ''' </summary>
    Private FlushObject2Disk_Lock As Boolean = False
    ''' <summary>
    ''' These four fields hold the last non-empty value read through the kernel32 path, together
    ''' with its lowercased, trimmed path, section and key. WertLesen serves a read from them only
    ''' while another read holds PlainHelper.LesenLock and all three names match.
    ''' </summary>
    Private LastWertLesenResult As String = ""
    Private LastWertLesenSection As String = ""
    Private LastWertLesenValue As String = ""
    Private LastWertLesenPfad As String = ""

    ''' <summary>
    ''' Upper bound, in milliseconds, for the lock-file wait in WaitForLock. That method raises it
    ''' to 2000 when it is lower.
    ''' </summary>
    Private ConstMaxLockWaitTimeMilliSEC As Long = 5000
    Public NoAutoFlush As Boolean = False
    ''' <summary>
    ''' Object-cache model of the file, declared WithEvents so its FileSaved event can be handled.
    ''' Writers fill it with Interlocked.CompareExchange, which stores a new IniFile only while the
    ''' field is Nothing, so an existing model is reused and not reloaded.
    ''' </summary>
    Private WithEvents LastIniFileObject As IniFile = Nothing
    Private UseObjectCache As Boolean = False
    ''' <summary>
    ''' Memoizes a positive CheckEnecsys result. Once it is True, later checks skip the process and
    ''' service scans.
    ''' </summary>
    Private CacheServiceRunning As Boolean = False
    Private DoNotUseMemCache As Boolean = False
    ''' <summary>
    ''' When True, WertLesen makes one kernel32 read and does not retry on a zero-length result.
    ''' Retries still happen after a raised error.
    ''' </summary>
    Public DoNotRetryWhenRead As Boolean = False
    ''' <summary>
    ''' Selects the W (UTF-16) or A (ANSI) kernel32 profile functions. It is kept in step with the
    ''' shared IniFileCache.DoForceUniCode flag. Nothing shown resets either flag to False once it
    ''' is set.
    ''' </summary>
    Public UseUniCode As Boolean = False
    ''' <summary>
    ''' Reads every "key=value" line of a section into Buffer as null-separated text and returns the
    ''' character count reported by the API. The W variant takes its size in characters, so nSize \
    ''' 2 is passed: 32768 bytes become 16384 WCHARs. On success Buffer is replaced by a copy
    ''' holding exactly the returned data. For example, a W result of 10 gives a 20-byte array. When
    ''' the result is 0, Buffer keeps its original, zero-filled content.
    ''' </summary>
    Private Function Get_PrivateProfileSectionString(ByRef Sektion As String, ByRef Buffer() As Byte, ByRef nSize As Integer, ByRef lpFileName As String, Optional ByRef ForceUnicode As String = "") As Integer
        On Error Resume Next
        Dim Result As Integer = 0
        ' Passing "1" switches this instance to Unicode for good, not just for this call.
        If ForceUnicode = "1" Then UseUniCode = True
        ' Two-way sync with the shared flag: if either this instance or
        ' IniFileCache.DoForceUniCode asks for Unicode, both end up True.
        If UseUniCode = False Then
            If IniFileCache.DoForceUniCode = True Then
                UseUniCode = True
            End If
        Else
            If IniFileCache.DoForceUniCode = False Then
                IniFileCache.DoForceUniCode = True
            End If
        End If

        If UseUniCode = False Then
            Result = GetPrivateProfileSectionStringA(Sektion, Buffer, nSize, lpFileName)
        Else
            Result = GetPrivateProfileSectionStringW(Sektion, Buffer, nSize \ 2, lpFileName)
        End If

        ' Buffer comes back from the API at full size. It is trimmed here so callers decoding it
        ' see no trailing zero bytes beyond the data.
        If Result > 0 Then
            Dim tB(-1) As Byte
            If UseUniCode = False Then
                Array.Resize(tB, Result)
                Array.Copy(Buffer, tB, Result)
            Else
                Array.Resize(tB, Result * 2)
                Array.Copy(Buffer, tB, Result * 2)
            End If
            Buffer = tB
        End If

        Err.Clear()
        Return Result
        Err.Clear()
    End Function


    ''' <summary>
    ''' Wrapper that picks GetPrivateProfileStringA or W by the same Unicode rule as the section
    ''' reader. The caller passes a space-filled buffer in lpReturnedString and takes Left(buffer,
    ''' result). If the key is missing, the API copies lpDefault, so the result is then the
    ''' default's length.
    ''' </summary>
    Private Function GetPrivateProfileString(ByRef lpApplicationName As String, ByRef lpSchlüsselName As String, ByRef lpDefault As String, ByRef lpReturnedString As String, ByRef nSize As Integer, ByRef lpFileName As String, Optional ByRef ForceUnicode As String = "") As Integer
        On Error Resume Next
        If ForceUnicode = "1" Then UseUniCode = True
        If UseUniCode = False Then
            If IniFileCache.DoForceUniCode = True Then
                UseUniCode = True
            End If
        Else
            If IniFileCache.DoForceUniCode = False Then
                IniFileCache.DoForceUniCode = True
            End If
        End If
        If UseUniCode = False Then
            Return GetPrivateProfileStringA(lpApplicationName, lpSchlüsselName, lpDefault, lpReturnedString, nSize, lpFileName)
        Else
            Return GetPrivateProfileStringW(lpApplicationName, lpSchlüsselName, lpDefault, lpReturnedString, nSize, lpFileName)
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Write wrapper with the same A/W selection. A Nothing value makes the profile API delete the
    ''' key. SchlüsselLöschen relies on that.
    ''' </summary>
    Private Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String, Optional ByRef ForceUnicode As String = "") As Integer
        On Error Resume Next
        If ForceUnicode = "1" Then UseUniCode = True
        If UseUniCode = False Then
            If IniFileCache.DoForceUniCode = True Then
                UseUniCode = True
            End If
        Else
            If IniFileCache.DoForceUniCode = False Then
                IniFileCache.DoForceUniCode = True
            End If
        End If
        If UseUniCode = False Then
            Return WritePrivateProfileStringA(lpApplicationName, lpKeyName, lpString, lpFileName)
        Else
            Return WritePrivateProfileStringW(lpApplicationName, lpKeyName, lpString, lpFileName)
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' The Declare statements below marshal String arguments by the Ansi or Unicode rule, matching
    ''' the A or W entry point each aliases.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileStringA Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpSchlüsselName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function GetPrivateProfileStringW Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpSchlüsselName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Declare Ansi Function WritePrivateProfileStringA Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function WritePrivateProfileStringW Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Points at WritePrivateProfileStringA with integer parameters, so passing 0 for key and value
    ''' hands the API null pointers. The API then removes the whole named section. This path always
    ''' uses the ANSI entry point.
    ''' </summary>
    Private Declare Ansi Function DeletePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal Section As String, ByVal NoKey As Integer, ByVal NoSetting As Integer, ByVal FileName As String) As Integer

    ''' <summary>
    ''' Fills the buffer with all section names, separated by null characters and ended by a double
    ''' null. Returns the number of characters copied.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileSectionNames Lib "kernel32" Alias "GetPrivateProfileSectionNamesA" (ByVal lpszReturnBuffer() As Byte, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Ansi Function GetPrivateProfileSectionString Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpApplicationName As String, ByVal lpszReturnBuffer() As Byte, ByVal nSize As Integer, ByVal lpFileName As String) As Integer


    ''' <summary>
    ''' The A/W pair that Get_PrivateProfileSectionString chooses between. The byte buffer receives
    ''' ANSI bytes or UTF-16 code units.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileSectionStringA Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpApplicationName As String, ByVal lpszReturnBuffer() As Byte, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function GetPrivateProfileSectionStringW Lib "kernel32" Alias "GetPrivateProfileSectionW" (ByVal lpApplicationName As String, ByVal lpszReturnBuffer() As Byte, ByVal nSize As Integer, ByVal lpFileName As String) As Integer


    ''' <summary>
    ''' Decides whether the shared-memory cache may be used, by looking for the collector. It
    ''' checks, in order: the memoized flag, whether the current process name contains the collector
    ''' name, running processes with that name, and the two named Windows services in the Running
    ''' state. As a side effect it creates MemCache when the collector is found and memory caching
    ''' is allowed, and sets it to Nothing otherwise. When DoNotUseMemCache is True it returns True
    ''' without probing or touching MemCache.
    ''' </summary>
    Private Function CheckEnecsys() As Boolean
        On Error Resume Next
        Dim IsRunning As Boolean = False
        If DoNotUseMemCache = True Then
            Return True
        End If
        CheckEnecsys = False
        If CacheServiceRunning = True Then
            CheckEnecsys = True
            Exit Function
        End If
        If IsRunning = False Then
            Dim pName As String = Process.GetCurrentProcess.ProcessName
            ' Matches case-insensitively on a substring, so any process whose name contains the
            ' collector name counts as the collector.
            If InStr(LCase(pName), LCase("EnecsysDataCollector")) > 0 Then
                IsRunning = True
                CacheServiceRunning = True
            End If
        End If
        If IsRunning = False Then
            Err.Clear()
            ' Err is cleared just before this call, so the check on Err.Number below only trusts a
            ' result that raised no error under On Error Resume Next.
            Dim ProzList() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName("EnecsysDataCollector")
            If ProzList.Length > 0 Then
                If Err.Number = 0 Then
                    IsRunning = True
                    CacheServiceRunning = True
                End If
            End If
            If IsRunning = False Then
                ' Enumerating services needs the System.ServiceProcess assembly. Any failure here
                ' is swallowed by On Error Resume Next and leaves IsRunning False.
                Dim scServices1() As System.ServiceProcess.ServiceController
                scServices1 = System.ServiceProcess.ServiceController.GetServices()
                For Each scTemp As System.ServiceProcess.ServiceController In scServices1
                    If scTemp.ServiceName = "EnecSysDataCollector.exe" Or scTemp.ServiceName = "SelravioSolarDataCollector" Then
                        If scTemp.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            IsRunning = True
                            CacheServiceRunning = True
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        Err.Clear()
        ' The return value is the memoized flag, so a positive result from an earlier call counts
        ' even when this call found nothing.
        CheckEnecsys = CacheServiceRunning
        If IsRunning = True Then
            If DoNotUseMemCache = False Then
                If MemCache Is Nothing Then
                    MemCache = New Win32Cache("Selravio.ini.Cache_")
                End If
            Else
                MemCache = Nothing
            End If
        Else
            MemCache = Nothing
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Parameterless construction runs the collector check at once. Pfad stays empty until a caller
    ''' sets it, so file methods report "Pfad zur INI-Datei fehlt" until then.
    ''' </summary>
    Public Sub New()
        On Error Resume Next
        Dim IsRunning As Boolean = False
        IsRunning = CheckEnecsys()
        If IsRunning = True Then
            If DoNotUseMemCache = False Then
                If MemCache Is Nothing Then
                    MemCache = New Win32Cache("Selravio.ini.Cache_")
                End If
            Else
                MemCache = Nothing
            End If
        Else
            MemCache = Nothing
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Main constructor. Use_ObjectCache is overwritten with False on the next lines, so
    ''' construction always runs through lNew with object caching off, and the IniFileObject
    ''' argument is not consulted.
    ''' </summary>
    Public Sub New(ByVal Pfad_der_ini As String, Optional ByVal Use_ObjectCache As Boolean = False, Optional ByVal useMemCache As Boolean = False, Optional ByRef IniFileObject As IniFile = Nothing)
        On Error Resume Next
        Dim IsRunning As Boolean = False
        UseStreamWriteCache = False
        UseStreamReadCache = False
        Use_ObjectCache = False
        ' On a fresh instance the field starts False, so this sets DoNotUseMemCache to True. lNew
        ' then skips the collector check and leaves MemCache Nothing.
        If DoNotUseMemCache = True Then
            DoNotUseMemCache = False
        Else
            DoNotUseMemCache = True
        End If
        If Use_ObjectCache = False Then
            lNew(Pfad_der_ini, Use_ObjectCache, False)
        Else
            If Use_ObjectCache = True And DoNotUseMemCache = False Then
                IsRunning = CheckEnecsys()
            Else
                IsRunning = False
            End If
            If Use_ObjectCache = False Then
                lNew(Pfad_der_ini, Use_ObjectCache, False)
                Interlocked.CompareExchange(LastIniFileObject, New IniFile(Pfad_der_ini, MemCache), Nothing)
                Interlocked.CompareExchange(IniFileObject, LastIniFileObject, Nothing)
            Else
                If IniFileObject Is Nothing Then
                    lNew(Pfad_der_ini, Use_ObjectCache, False)
                    Interlocked.CompareExchange(LastIniFileObject, New IniFile(Pfad_der_ini, MemCache), Nothing)
                Else
                    Interlocked.CompareExchange(Pfad_der_ini, "", Nothing)
                    If Pfad_der_ini <> "" Then
                        Pfad = Pfad_der_ini
                    Else
                        Interlocked.CompareExchange(Pfad, "", Nothing)
                        Pfad_der_ini = Pfad
                    End If
                    Filename = ""
                    If InStr(Pfad, "\") > 0 Then
                        Filename = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
                    End If
                    If IsRunning = True Then
                        If DoNotUseMemCache = False Then
                            If MemCache Is Nothing Then
                                MemCache = New Win32Cache("Selravio.ini.Cache_")
                            End If
                        Else
                            MemCache = Nothing
                        End If
                    Else
                        MemCache = Nothing
                    End If
                    Interlocked.CompareExchange(LastIniFileObject, IniFileObject, Nothing)
                End If
            End If
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Shared initialisation for the path constructor. It stores the path, derives Filename,
    ''' switches both stream caches off and records the object-cache flag. The collector is probed
    ''' only when object caching is requested and memory caching is allowed; otherwise MemCache is
    ''' cleared.
    ''' </summary>
    Private Sub lNew(ByVal Pfad_der_ini As String, Optional ByVal Use_ObjectCache As Boolean = False, Optional ByVal Use_StreamWriteCache As Boolean = False)
        On Error Resume Next
        Dim IsRunning As Boolean = False
        Pfad = Pfad_der_ini
        UseStreamWriteCache = False
        UseStreamReadCache = False
        UseObjectCache = Use_ObjectCache
        Filename = ""
        ' Filename is the segment after the last backslash. For example, "C:\cfg\a.ini" gives
        ' "a.ini", while "a.ini" leaves Filename empty.
        If InStr(Pfad, "\") > 0 Then
            Filename = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
        End If

        If Use_ObjectCache = True And DoNotUseMemCache = False Then
            IsRunning = CheckEnecsys()
        Else
            IsRunning = False
        End If
        If IsRunning = True Then
            If DoNotUseMemCache = False Then
                If MemCache Is Nothing Then
                    MemCache = New Win32Cache("Selravio.ini.Cache_")
                End If
            Else
                MemCache = Nothing
            End If
        Else
            MemCache = Nothing
        End If
        Err.Clear()
    End Sub

    Public Sub Add2Memcache(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, Optional ByVal CacheName As String = "")
        Try
            If MemCache Is Nothing Then
                MemCache = New Win32Cache("Selravio.ini.Cache_")
            End If
            If MemCache Is Nothing Then
                Exit Sub
            End If
            ' Clearing DoNotUseMemCache first makes CheckEnecsys actually probe, instead of
            ' returning True early.
            If CacheServiceRunning = False Then
                DoNotUseMemCache = False
                CacheServiceRunning = CheckEnecsys()
            End If
            If CacheServiceRunning = True Then
                ' A throwaway IniFile built only on the cache, used here just for its key-building
                ' Add2Memcache. It loads no file.
                With New IniFile(MemCache)
                    If CacheName = "" Then
                        CacheName = "MemCache"
                    End If
                    If sSection = "" And sKey <> "" Then
                        sSection = sKey
                    End If
                    If sKey = "" And sSection <> "" Then
                        sKey = sSection
                    End If
                    If sSection <> "" And sKey <> "" Then
                        .Add2Memcache(LCase(Trim(sSection)), LCase(Trim(sKey)), sValue, CacheName)
                    End If
                End With
            End If
        Catch ex As Exception
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Reads back what Add2Memcache stored, using the same key normalisation. It returns "" when
    ''' the collector is not found, when nothing is stored under the key, or when any cache error
    ''' occurs.
    ''' </summary>
    Public Function GetFromMemCache(ByVal sSection As String, ByVal sKey As String, Optional ByVal CacheName As String = "") As String
        Try
            If MemCache Is Nothing Then
                MemCache = New Win32Cache("Selravio.ini.Cache_")
            End If
            If MemCache Is Nothing Then
                Return ""
            End If
            If CacheServiceRunning = False Then
                DoNotUseMemCache = False
                CacheServiceRunning = CheckEnecsys()
            End If
            If CacheServiceRunning = False Then
                Return ""
            End If
            Dim tStr As String = ""
            With New IniFile(MemCache)
                GetFromMemCache = ""
                ' Equals(Nothing) on a freshly constructed object is False, so execution always
                ' continues past this check.
                If .Equals(Nothing) = True Then
                    Exit Function
                End If
                If CacheName = "" Then
                    CacheName = "MemCache"
                End If
                If sSection = "" And sKey <> "" Then
                    sSection = sKey
                End If
                If sKey = "" And sSection <> "" Then
                    sKey = sSection
                End If
                tStr = .GetFromMemCache(LCase(Trim(sSection)), LCase(Trim(sKey)), CacheName)
            End With
            Return tStr
        Catch ex As Exception
            Err.Clear()
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Gives out LastStream rewound to its start. A non-empty sFileName replaces Pfad only when
    ''' Pfad already contains a backslash. ManageIniStream acts only in a stream mode; outside those
    ''' modes LastStream is returned as it is, which may be Nothing.
    ''' </summary>
    Public Property IniStream(Optional ByVal sFileName As String = "") As StreamReader
        Get
            On Error Resume Next
            LastStreamChanged = True
            If sFileName = Nothing Then sFileName = ""
            If sFileName <> "" Then
                If InStr(Pfad, "\") > 0 Then
                    Pfad = sFileName
                    Filename = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
                End If
            End If
            ManageIniStream(LastStream)
            ' The base stream and the reader's internal buffer are both reset. Without
            ' DiscardBufferedData the reader would keep returning characters buffered from the old
            ' position.
            LastStream.BaseStream.Position = 0
            LastStream.DiscardBufferedData()
            LastStream.BaseStream.Seek(0, SeekOrigin.Begin)
            Return LastStream
            Err.Clear()
        End Get
        Set(ByVal value As StreamReader)
            On Error Resume Next
            LastStreamChanged = True
            If sFileName = Nothing Then sFileName = ""
            If sFileName <> "" Then
                If InStr(Pfad, "\") > 0 Then
                    Pfad = sFileName
                    Filename = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
                End If
            End If
            ' The value is validated and may be replaced by LastStream before it is stored. The
            ' rewind calls then run on whatever was stored, and a Nothing stream only raises
            ' errors that are swallowed.
            ManageIniStream(value)
            LastStream = value
            LastStream.BaseStream.Position = 0
            LastStream.DiscardBufferedData()
            LastStream.BaseStream.Seek(0, SeekOrigin.Begin)
            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Writes pending stream-cache changes to disk. In object mode it delegates to
    ''' FlushObject2Disk. In stream-write mode with LastStreamChanged set, it renames the current
    ''' file to ".backup", writes LastStream through FlushStream2Disk, and renames the backup back
    ''' if no file was produced. It then closes and drops LastStream. All exceptions are swallowed.
    ''' </summary>
    Public Sub DoWriteCacheFlush()
        Try
            Dim tloppfad As String = ""
            Dim tPfadFileBK As String = ""

            If UseObjectCache = True Then
                FlushObject2Disk()
                Exit Sub
            End If
            If UseStreamWriteCache = True Then
                If LastStreamChanged = True Then
                    ' tloppfad always starts empty, so it takes Pfad here, and the second line
                    ' leaves Pfad unchanged.
                    If tloppfad = "" Then tloppfad = Pfad
                    If tloppfad <> "" Then Pfad = tloppfad
                    If LastStream Is Nothing Then
                        Exit Sub
                    End If
                    If System.IO.File.Exists(tloppfad) Then
                        tPfadFileBK = tloppfad & ".backup"
                        ' File.Move refuses an existing destination, so an older backup is deleted
                        ' first.
                        If System.IO.File.Exists(tPfadFileBK) = True Then
                            System.IO.File.Delete(tPfadFileBK)
                        End If
                        System.IO.File.Move(tloppfad, tPfadFileBK)
                    End If
                    FlushStream2Disk(LastStream, tloppfad)
                    ' Backup restore: if the flush left no file at the path but a backup was made,
                    ' the previous content is moved back.
                    If tPfadFileBK <> "" Then
                        If System.IO.File.Exists(tloppfad) = False Then
                            If System.IO.File.Exists(tPfadFileBK) = True Then
                                System.IO.File.Move(tPfadFileBK, tloppfad)
                            End If
                        End If
                    End If
                    LastStream.Close()
                    LastStream = Nothing
                    LastStreamChanged = False
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Flushes pending cache changes and then returns the whole file text. When Pfad is empty or
    ''' the file does not exist, tR is never assigned and Nothing is returned.
    ''' </summary>
    Public Function FullIniFile() As String
        On Error Resume Next
        Dim tIniFull As String = ""
        Dim tR As String
        If Pfad <> "" Then
            DoWriteCacheFlush()
            If System.IO.File.Exists(Pfad) = True Then
                WaitForLock(Pfad)
                tIniFull = System.IO.File.ReadAllText(Pfad)
                tR = tIniFull
                RemoveLockFile(Pfad)
            End If
        End If
        Err.Clear()
        Return tR
    End Function
    ''' <summary>
    ''' Validates a caller-supplied reader in the stream modes and keeps LastStream in step with it.
    ''' A reader whose BaseStream or CurrentEncoding is Nothing is treated as unusable and replaced
    ''' by LastStream. That fallback is checked the same way, and whatever survives is stored back
    ''' as LastStream. Outside the stream modes the argument is left untouched.
    ''' </summary>
    Private Sub ManageIniStream(ByRef IniStream As System.IO.StreamReader)
        On Error Resume Next
        If UseStreamReadCache = True Or UseStreamWriteCache = True Then
            If IniStream Is Nothing Then
            Else
                If IniStream.BaseStream Is Nothing Then
                    IniStream = Nothing
                    LastStreamChanged = True
                End If
            End If
            If IniStream Is Nothing Then
            Else
                If IniStream.CurrentEncoding Is Nothing Then
                    IniStream = Nothing
                    LastStreamChanged = True
                End If
            End If
            If IniStream Is Nothing Then
                If LastStream Is Nothing Then
                Else
                    IniStream = LastStream
                End If
            End If
            If IniStream Is Nothing Then
            Else
                If IniStream.BaseStream Is Nothing Then
                    IniStream = Nothing
                    LastStreamChanged = True
                End If
            End If
            If IniStream Is Nothing Then
            Else
                If IniStream.CurrentEncoding Is Nothing Then
                    IniStream = Nothing
                    LastStreamChanged = True
                End If
            End If
            If IniStream Is Nothing Then
            Else
                LastStream = IniStream
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Writes a stream snapshot, or the file itself, back to disk. In object mode it delegates to
    ''' FlushObject2Disk. Otherwise it parses the given reader, or LastStream, or the file into a
    ''' fresh IniFile, deletes the target file and calls IniFile.Save on it. IniFile.Save applies
    ''' its own loaded and changed checks before anything is written. It returns the reader left in
    ''' LastStream.
    ''' </summary>
    Public Function FlushStream2Disk(Optional ByRef sFileStream As System.IO.StreamReader = Nothing, Optional ByVal sFileName As String = "") As System.IO.StreamReader
        On Error Resume Next
        If sFileStream Is Nothing And UseObjectCache = True Then
            FlushObject2Disk()
            FlushStream2Disk = LastStream
            Exit Function
        End If
        If UseObjectCache = True Then
            FlushObject2Disk()
            FlushStream2Disk = Nothing
            Exit Function
        End If
        If sFileName = "" Then sFileName = Pfad
        If sFileName <> "" Then Pfad = sFileName
        If sFileName <> "" Then
            ' On a ByRef parameter, CompareExchange fills sFileStream with LastStream only when
            ' the caller passed Nothing.
            Interlocked.CompareExchange(sFileStream, LastStream, Nothing)
            ManageIniStream(sFileStream)
            Dim tINI As IniFile = Nothing
            If sFileStream Is Nothing Then
                If sFileName <> "" Then

                    tINI = New IniFile(sFileName, MemCache)
                    LastStream = tINI.IniStream
                End If
            Else
                tINI = New IniFile(sFileStream, MemCache)
                LastStream = tINI.IniStream
            End If
            If tINI Is Nothing Then
            Else
                ' The old file is deleted first, and the save runs only if the deletion succeeded.
                ' A file that cannot be removed is therefore left untouched.
                If System.IO.File.Exists(sFileName) = True Then
                    System.IO.File.Delete(sFileName)
                End If
                If System.IO.File.Exists(sFileName) = False Then
                    tINI.Save(sFileName)
                    Pfad = sFileName
                    LastStreamChanged = False
                End If
            End If
            FlushStream2Disk = LastStream
            tINI = Nothing
        Else
            FlushStream2Disk = LastStream
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Object-cache read. It creates the shared IniFile from Pfad on first use, looks up the key,
    ''' and substitutes Standardwert when the stored value is blank. Blank section or key names
    ''' return "". An empty Pfad drops the cached model.
    ''' </summary>
    Private Function WertLesenOBJ(ByVal Sektion As String, ByVal Schlüssel As String, Optional ByVal Standardwert As String = "") As String
        On Error Resume Next
        Dim temp As String = ""
        Dim AbsIn As String = ""
        If Pfad <> "" Then
            If Trim(Sektion) <> "" And Trim(Schlüssel) <> "" Then

                Interlocked.CompareExchange(LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                If LastIniFileObject Is Nothing Then Exit Function
                temp = LastIniFileObject.GetKeyValue(Sektion, Schlüssel)
                If Trim(temp) = "" And Trim(Standardwert) <> "" Then
                    temp = Standardwert
                End If
                AbsIn = temp
            End If
        Else
            AbsIn = ""
            LastIniFileObject = Nothing
        End If
        Err.Clear()
        Return AbsIn
    End Function

    Public Function WertLesen(ByVal Sektion As String, ByVal Schlüssel As String,
                              Optional ByVal Standardwert As String = "", Optional ByVal BufferSize As Integer = 10240,
                              Optional ByRef IniStream As System.IO.StreamReader = Nothing,
                              Optional ByRef ForceUnicode As String = "") As String
        On Error Resume Next

        Dim res As Integer = 0

        ' Values longer than BufferSize characters (default 10240) are cut off, because the API
        ' copies at most that many characters minus the terminator.
        Dim Test As String = Space(BufferSize)
        Dim tempAbsIn As String = "" ' Temp-Rückgabewert über Variant, um Fehlerdialog zu verhindern
        Dim EverythingOK As Boolean = False
        Dim v As String = ""
        Dim PfadIST As Boolean = False

        If ForceUnicode = "1" Then UseUniCode = True

        tempAbsIn = Replace(tempAbsIn, "@@chr34@@", Chr(34))
        Dim AussenRueckgabe As String = ""

        If Sektion <> "" And Schlüssel <> "" Then
            If UseObjectCache = True Then
                tempAbsIn = WertLesenOBJ(Sektion, Schlüssel, Standardwert)
                Return tempAbsIn
            End If
            tempAbsIn = ""
            Err.Clear()
            ManageIniStream(IniStream)
            Err.Clear()
            ' In stream-read mode with no reader, the file is parsed fresh and the IniFile's
            ' serialized stream becomes the new cache. With a reader, that reader is parsed
            ' instead. EverythingOK records whether a usable stream came back.
            If UseStreamReadCache = True Then
                If IniStream Is Nothing Then
                    If Pfad <> "" Then
                        If System.IO.File.Exists(Pfad) = True Then
                            PfadIST = True
                            With New IniFile(Pfad, MemCache)
                                v = Trim(.GetKeyValue(Sektion, Schlüssel))
                                If v = String.Empty Or v = "" Then
                                    v = Standardwert
                                End If
                                IniStream = .IniStream
                                If IniStream Is Nothing Then
                                    v = ""
                                    EverythingOK = False
                                    IniStream = Nothing
                                    LastStream = Nothing
                                Else
                                    EverythingOK = True
                                    tempAbsIn = v
                                    LastStream = .IniStream
                                End If
                            End With
                        Else
                            PfadIST = False
                        End If
                    End If
                Else
                    With New IniFile(IniStream, MemCache)
                        v = Trim(.GetKeyValue(Sektion, Schlüssel))
                        If v = String.Empty Or v = "" Then
                            v = Standardwert
                        End If
                        IniStream = Nothing
                        Err.Clear()
                        IniStream = .IniStream
                        If IniStream Is Nothing Then
                            v = ""
                            EverythingOK = False
                            IniStream = Nothing
                            LastStream = Nothing
                        Else
                            EverythingOK = True
                            tempAbsIn = v
                            tempAbsIn = Replace(tempAbsIn, "@@chr34@@", Chr(34))
                            LastStream = .IniStream
                        End If
                    End With
                End If
            End If
            ' A stream-mode result is accepted as is. A Nothing result falls back to Standardwert
            ' when that is not blank.
            If EverythingOK = True Then
                If tempAbsIn Is Nothing Then
                    If Trim(Standardwert) <> "" Then
                        tempAbsIn = Standardwert
                    Else
                        tempAbsIn = ""
                    End If
                End If
                tempAbsIn = Replace(tempAbsIn, "@@chr34@@", Chr(34))
                AussenRueckgabe = tempAbsIn
            Else
                If Pfad <> "" Then
                    ' In ANSI mode a missing file is created empty, so later reads and writes have
                    ' a file to act on. A Unicode file is created with its byte-order mark by
                    ' WertSchreiben or Convert2UniCode instead.
                    If System.IO.File.Exists(Pfad) = False And UseUniCode = False Then
                        WaitForLock(Pfad)
                        System.IO.File.WriteAllText(Pfad, "")
                        RemoveLockFile(Pfad)
                    End If
                    If System.IO.File.Exists(Pfad) Then
                        Err.Clear()

                        ' LesenLock acts as a gate: it reads "true" while one read runs this
                        ' retrying path. A caller that finds it set takes the branch further down,
                        ' which uses the last-read values or a single unretried call.
                        If PlainHelper.LesenLock <> "true" Then
                            PlainHelper.LesenLock = "true"
                            WaitForLock(Pfad)
                            ' res is the number of characters copied. A missing key copies
                            ' Standardwert, so res is 0 only when both the value and the default
                            ' are empty, or when the call failed.
                            res = GetPrivateProfileString(Sektion, Schlüssel, Standardwert, Test, BufferSize, Pfad, ForceUnicode)
                            Dim Tries As Integer = 1
                            Dim MaxTries As Integer = 10
                            ' Retries run unless DoNotRetryWhenRead is set, but they always run
                            ' after an error. Each retry sleeps 10 ms, and at most 10 more calls
                            ' are made. For example, a missing key with default "" gives res = 0
                            ' eleven times and delays the read by at least 100 ms.
                            If DoNotRetryWhenRead = False Or Err.Number <> 0 Then
                                If res = 0 Or Err.Number <> 0 Then
                                    Tries = 1 ' wenn der Rückgabewert 0 ist, dann häufiger Versuchen!
                                    Do
                                        System.Threading.Thread.Sleep(10)
                                        Err.Clear()
                                        res = GetPrivateProfileString(Sektion, Schlüssel, Standardwert, Test, BufferSize, Pfad, ForceUnicode)
                                        ' And binds tighter than Or, so the loop exits when (res >
                                        ' 0 and no error) or when DoNotRetryWhenRead is True.
                                        If res > 0 And Err.Number = 0 Or DoNotRetryWhenRead = True Then
                                            Exit Do
                                        End If
                                        Tries += 1
                                        If Tries > MaxTries Then Exit Do
                                    Loop Until Tries > MaxTries
                                End If
                            End If
                            RemoveLockFile(Pfad)

                            ' Left(Test, res) drops the unused, space-filled part of the buffer.
                            If ReplaceCommaWithDot = True Then
                                tempAbsIn = Replace(Left(Test, res), ",", ".")
                            Else
                                tempAbsIn = Left(Test, res)
                            End If

                            If tempAbsIn Is Nothing Then
                                If Trim(Standardwert) <> "" Then
                                    tempAbsIn = Standardwert
                                Else
                                    tempAbsIn = ""
                                End If
                            End If
                            ' Only non-empty results are remembered. A later gated read of an
                            ' empty value therefore misses this cache and queries the file.
                            If tempAbsIn <> "" Then
                                LastWertLesenPfad = LCase(Trim(Pfad))
                                LastWertLesenResult = tempAbsIn
                                LastWertLesenSection = LCase(Trim(Sektion))
                                LastWertLesenValue = LCase(Trim(Schlüssel))
                            End If
                            If tempAbsIn Is Nothing Then
                                If Trim(Standardwert) <> "" Then
                                    tempAbsIn = Standardwert
                                Else
                                    tempAbsIn = ""
                                End If
                            End If
                            ' The gate is released on every exit from this branch. Under On Error
                            ' Resume Next a failed call above does not skip this line.
                            PlainHelper.LesenLock = ""
                            tempAbsIn = Replace(tempAbsIn, "@@chr34@@", Chr(34))
                            WertLesen = tempAbsIn
                            Exit Function
                        Else
                            ' Gate held elsewhere: the method first tries the last stored result
                            ' for the same path, section and key, all compared lowercased and
                            ' trimmed. Only when that does not match does it make a single API
                            ' call with no retries.
                            tempAbsIn = ""
                            EverythingOK = False
                            If LCase(Trim(LastWertLesenPfad)) = LCase(Trim(Pfad)) Then
                                If LCase(Trim(LastWertLesenValue)) = LCase(Trim(Schlüssel)) Then
                                    If LCase(Trim(LastWertLesenSection)) = LCase(Trim(Sektion)) Then
                                        tempAbsIn = LastWertLesenResult
                                        EverythingOK = True
                                    End If
                                End If
                            End If
                            If EverythingOK = False Then
                                WaitForLock(Pfad)
                                res = GetPrivateProfileString(Sektion, Schlüssel, Standardwert, Test, BufferSize, Pfad, ForceUnicode)
                                RemoveLockFile(Pfad)

                                If ReplaceCommaWithDot = True Then
                                    tempAbsIn = Replace(Left(Test, res), ",", ".")
                                Else
                                    tempAbsIn = Left(Test, res)
                                End If
                            End If

                        End If
                    End If
                End If
            End If
        End If

        ' Final normalisation shared by every branch that reaches here. It guarantees a
        ' non-Nothing string and decodes the quote placeholder once more.
        If tempAbsIn Is Nothing Then
            If Trim(Standardwert) <> "" Then
                tempAbsIn = Standardwert
            Else
                tempAbsIn = ""
            End If
        End If
        Interlocked.CompareExchange(tempAbsIn, "", Nothing)
        tempAbsIn = Replace(tempAbsIn, "@@chr34@@", Chr(34))
        If tempAbsIn Is Nothing Then tempAbsIn = ""
        Return tempAbsIn

        Err.Clear()
        Return AussenRueckgabe
    End Function


    ''' <summary>
    ''' Stream-cache write. It parses the given reader, or the file at Pfad, into an IniFile, sets
    ''' the key, and keeps the re-serialized in-memory reader as LastStream. Nothing reaches disk
    ''' until DoWriteCacheFlush or FlushStream2Disk runs.
    ''' </summary>
    Private Function WertSchreibenSTREAM(ByVal Sektion As String, ByVal Schlüssel As String, ByVal Wert As String, ByRef sFileStream As System.IO.StreamReader, Optional ByVal sFileName As String = "") As System.IO.StreamReader
        On Error Resume Next
        Dim tINI As IniFile = Nothing
        LastStreamChanged = True
        WertSchreibenSTREAM = LastStream
        If Sektion <> "" And Schlüssel <> "" Then
            LastStreamChanged = True
            If sFileName = "" Then sFileName = Pfad
            If sFileName <> "" Then Pfad = sFileName

            ManageIniStream(sFileStream)

            If sFileStream Is Nothing Then
                If sFileName <> "" Then
                    tINI = New IniFile(sFileName, MemCache)
                    LastStream = tINI.IniStream
                End If
            Else
                ' Parsing a reader through IniFile.Load closes it at the end. The result must
                ' therefore come from tINI.IniStream, not from the reader passed in.
                tINI = New IniFile(sFileStream, MemCache)
            End If
            If tINI Is Nothing Then
                LastStream = Nothing
            Else
                tINI.SetKeyValue(Sektion, Schlüssel, Wert)
                LastStream = tINI.IniStream
                WertSchreibenSTREAM = LastStream
            End If
            tINI = Nothing
        End If
        LastStreamChanged = True
        Err.Clear()

    End Function

    ''' <summary>
    ''' Object-cache write. A blank or whitespace-only value removes the key instead of storing it.
    ''' DataChanged is set so the next FlushObject2Disk writes the model out.
    ''' </summary>
    Private Sub WertSchreibenOBJ(ByVal Sektion As String, ByVal Schlüssel As String, ByVal Wert As String)
        On Error Resume Next
        If Pfad <> "" Then
            If Trim(Sektion) <> "" And Trim(Schlüssel) <> "" Then
                If LastIniFileObject Is Nothing Then
                    Interlocked.CompareExchange(LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                End If
                If LastIniFileObject Is Nothing Then
                    Exit Sub
                End If
                DataChanged = True
                If Trim(Wert) <> "" Then
                    LastIniFileObject.SetKeyValue(Sektion, Schlüssel, Wert)
                Else
                    LastIniFileObject.RemoveKey(Sektion, Schlüssel)
                End If
            End If
        Else
            LastIniFileObject = Nothing
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Shared convenience wrapper. It builds a throwaway Unicode instance with read retries off and
    ''' converts the given file in place.
    ''' </summary>
    Public Shared Sub ConvertINI2UniCode(ByVal uINIPath As String)
        On Error Resume Next
        Dim tINI As New INIDatei
        tINI.UseUniCode = True
        tINI.DoNotRetryWhenRead = True
        tINI.Convert2UniCode(uINIPath)
        tINI = Nothing
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Makes a file UTF-16 little-endian with a byte-order mark. A missing file is created holding
    ''' only the two mark bytes FF FE. An existing file that does not start with FF FE is read with
    ''' the system ANSI code page, re-encoded and written back behind the mark. A file already
    ''' starting with FF FE is left unchanged.
    ''' </summary>
    Public Sub Convert2UniCode(ByVal uINIPath As String)
        On Error Resume Next
        If uINIPath <> "" Then
            If System.IO.File.Exists(uINIPath) = False Then
                Dim tB(-1) As Byte
                Array.Resize(tB, 2)
                tB(0) = &HFF
                tB(1) = &HFE
                System.IO.File.WriteAllBytes(uINIPath, tB)
            Else
                ' Encoding.GetBytes never emits the preamble, even with byteOrderMark True, which
                ' is why FF FE is prepended by hand below. The third argument makes invalid
                ' characters throw instead of being replaced.
                Dim X As System.Text.Encoding = New System.Text.UnicodeEncoding(False, True, True)
                Dim tbx() As Byte = System.IO.File.ReadAllBytes(uINIPath)
                If tbx(0) <> &HFF Or tbx(1) <> &HFE Then
                    Dim tB() As Byte = X.GetBytes(System.IO.File.ReadAllText(uINIPath, System.Text.Encoding.Default))
                    Dim tC(-1) As Byte
                    Array.Resize(tC, tB.Length + 2)
                    tC(0) = &HFF
                    tC(1) = &HFE
                    Array.Copy(tB, 0, tC, 2, tB.Length)
                    System.IO.File.WriteAllBytes(uINIPath, tC)
                End If
            End If
        End If
    End Sub
    Public Sub WertSchreiben(ByVal Sektion As String, ByVal Schlüssel As String, ByVal Wert As String, Optional ByRef ForceUnicode As String = "")
        Dim toldwert As String = ""
        If ForceUnicode = "1" Then UseUniCode = True
        Wert = Replace(Wert, Chr(34), "@@chr34@@")
        If UseObjectCache = True Then
            WertSchreibenOBJ(Sektion, Schlüssel, Wert)
        ElseIf UseStreamWriteCache = True Then
            LastStream = WertSchreibenSTREAM(Sektion, Schlüssel, Wert, LastStream, Pfad)
        Else
            Try
                If LastStream Is Nothing Then
                Else
                    LastStream = Nothing
                End If
                ' The compare is against the encoded value, while WertLesen returns the decoded
                ' one. For example, 'a"b' is stored as 'a@@chr34@@b', reads back as 'a"b',
                ' compares unequal, and is written again on every call.
                toldwert = WertLesen(Sektion, Schlüssel, "", 1024, Nothing, ForceUnicode)
                If toldwert <> Wert Then

                    ' A missing Unicode file is seeded with the FF FE byte-order mark, so it
                    ' starts as UTF-16 before WritePrivateProfileStringW writes to it.
                    If UseUniCode = True Then
                        If Pfad <> "" Then
                            If System.IO.File.Exists(Pfad) = False Then
                                Dim tB(-1) As Byte
                                Array.Resize(tB, 2)
                                tB(0) = &HFF
                                tB(1) = &HFE
                                System.IO.File.WriteAllBytes(Pfad, tB)
                            End If
                        End If
                    Else
                        If System.IO.File.Exists(Pfad) = False Then
                            LastError = "Die Datei " & Pfad & "existiert nicht und wird neu angelegt"
                        End If
                        ' Opening in Binary mode creates a missing file. Opening with
                        ' LockReadWrite and closing at once raises an error, caught into
                        ' LastError, if another process holds the file open.
                        Dim dateiNum As Integer = FreeFile()
                        ' Comma replacement happens after the compare with the old value, so the
                        ' compare sees the value with its commas.
                        If ReplaceCommaWithDot = True Then
                            If InStr(Wert, ",") > 0 Then
                                Wert = Replace(Wert, ",", ".")
                            End If
                        End If
                        FileOpen(dateiNum, Pfad, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(dateiNum)

                    End If

                    If Pfad = "" Then
                        LastError = "Pfad zur INI-Datei fehlt"
                        Exit Sub
                    End If

                    If Pfad <> "" Then
                        ' The directory must already exist. The profile API can create the file
                        ' but not its folder, so this check stops early with a message.
                        Dim FilePath As String = System.IO.Path.GetDirectoryName(Pfad)
                        If System.IO.Directory.Exists(FilePath) = False Then
                            LastError = "Pfad zur INI-Datei existiet nicht"
                            Exit Sub
                        End If

                        WaitForLock(Pfad)
                        WritePrivateProfileString(Sektion, Schlüssel, Wert, Pfad, ForceUnicode)
                        RemoveLockFile(Pfad)
                    End If
                End If
            Catch ex As Exception
                LastError = ex.Message
            End Try
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Stream-cache key delete, built like WertSchreibenSTREAM but calling RemoveKey. The result
    ''' replaces LastStream and waits for a flush to reach disk.
    ''' </summary>
    Private Function SchlüsselLöschenSTREAM(ByVal Sektion As String, ByVal Schlüssel As String, ByRef sFileStream As System.IO.StreamReader, Optional ByVal sFileName As String = "") As System.IO.StreamReader
        On Error Resume Next
        Dim tINI As IniFile = Nothing
        LastStreamChanged = True
        SchlüsselLöschenSTREAM = LastStream

        If Sektion <> "" And Schlüssel <> "" Then
            If sFileName = "" Then sFileName = Pfad
            If sFileName <> "" Then Pfad = sFileName
            ManageIniStream(sFileStream)

            If sFileStream Is Nothing Then
                If sFileName <> "" Then
                    tINI = New IniFile(sFileName, MemCache)
                    LastStream = tINI.IniStream
                End If
            Else
                tINI = New IniFile(sFileStream, MemCache)
            End If
            If tINI Is Nothing Then
                LastStream = Nothing
            Else
                tINI.RemoveKey(Sektion, Schlüssel)
                LastStream = tINI.IniStream
                SchlüsselLöschenSTREAM = LastStream
            End If
            tINI = Nothing
        End If
        LastStreamChanged = True
        Err.Clear()

    End Function
    ''' <summary>
    ''' Object-cache key delete. It creates the shared model on first use and marks it changed for
    ''' the next FlushObject2Disk.
    ''' </summary>
    Public Sub SchlüsselLöschenOBJ(ByVal Sektion As String, ByVal Schlüssel As String)
        On Error Resume Next
        If Pfad <> "" Then
            If Trim(Sektion) <> "" And Trim(Schlüssel) <> "" Then
                Interlocked.CompareExchange(LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                If LastIniFileObject Is Nothing Then
                    Exit Sub
                End If
                DataChanged = True
                LastIniFileObject.RemoveKey(Sektion, Schlüssel)
            End If
        Else
            LastIniFileObject = Nothing
        End If
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Deletes one key. Object and stream-write modes delegate and return. Directly, the key is
    ''' removed by writing a Nothing value through the profile API, with the A/W choice made as for
    ''' writes. Errors go to LastError.
    ''' </summary>
    Public Sub SchlüsselLöschen(ByVal Sektion As String, ByVal Schlüssel As String)
        If UseObjectCache = True Then
            Try
                SchlüsselLöschenOBJ(Sektion, Schlüssel)
            Catch ex As Exception
            End Try
            Exit Sub
        Else
            If UseStreamWriteCache = True Then
                LastStream = SchlüsselLöschenSTREAM(Sektion, Schlüssel, LastStream, Pfad)
                Exit Sub
            End If
        End If
        Try
            If Pfad = "" Then
                LastError = "Pfad zur INI-Datei fehlt"
                Exit Sub
            End If

            If Pfad <> "" Then
                Dim FilePath As String = System.IO.Path.GetDirectoryName(Pfad)
                If System.IO.Directory.Exists(FilePath) = False Then
                    LastError = "Pfad zur INI-Datei existiert nicht"
                    Exit Sub
                End If

                WaitForLock(Pfad)
                WritePrivateProfileString(Sektion, Schlüssel, Nothing, Pfad)
                RemoveLockFile(Pfad)
            End If
        Catch ex As Exception
            LastError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Stream-cache section delete. It parses, removes the section, and keeps the re-serialized
    ''' text as LastStream until a flush.
    ''' </summary>
    Private Function SektionLöschenSTREAM(ByVal Sektion As String, ByRef sFileStream As System.IO.StreamReader, Optional ByVal sFileName As String = "") As System.IO.StreamReader
        On Error Resume Next
        Dim tINI As IniFile = Nothing
        SektionLöschenSTREAM = LastStream
        LastStreamChanged = True
        If Sektion <> "" Then
            If sFileName = "" Then sFileName = Pfad
            If sFileName <> "" Then Pfad = sFileName
            ManageIniStream(sFileStream)

            If sFileStream Is Nothing Then
                If sFileName <> "" Then
                    tINI = New IniFile(sFileName, MemCache)
                    LastStream = tINI.IniStream
                End If
            Else
                tINI = New IniFile(sFileStream, MemCache)
            End If
            If tINI Is Nothing Then
                LastStream = Nothing
            Else
                tINI.RemoveSection(Sektion)
                LastStream = tINI.IniStream
                SektionLöschenSTREAM = LastStream
            End If
            tINI = Nothing
        End If
        LastStreamChanged = True
        Err.Clear()
    End Function
    ''' <summary>
    ''' Object-cache section delete. It marks the model changed so FlushObject2Disk writes it.
    ''' </summary>
    Private Sub SektionLöschenObj(ByVal Sektion As String)
        On Error Resume Next
        If Pfad <> "" Then
            If Trim(Sektion) <> "" Then
                Interlocked.CompareExchange(LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                If LastIniFileObject Is Nothing Then
                    Exit Sub
                End If
                DataChanged = True
                LastIniFileObject.RemoveSection(Sektion)
            End If
        Else
            LastIniFileObject = Nothing
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Deletes a whole section. Object mode logs exceptions to the Windows event log. The direct
    ''' path requires the file to exist and uses the ANSI DeletePrivateProfileSection alias whatever
    ''' UseUniCode says. It then drops LastStream, so no cached snapshot still shows the section.
    ''' </summary>
    Public Sub SektionLöschen(ByVal Sektion As String)
        If UseObjectCache = True Then
            Try
                SektionLöschenObj(Sektion)
            Catch ex As Exception
                PlainHelperThreadSafe.WriteEventLog("Problem 1 in Sektion Loeschen: " & ex.Message, "Selravio", EventLogEntryType.Information, 0)
            End Try
            Exit Sub
        Else
            If UseStreamWriteCache = True Then
                LastStream = SektionLöschenSTREAM(Sektion, LastStream, Pfad)
                Exit Sub
            End If
        End If
        Try
            If Pfad = "" Then
                LastError = "Pfad zur INI-Datei fehlt"
                Exit Sub
            End If
            If System.IO.File.Exists(Pfad) = False Then
                LastError = "Pfad zur INI-Datei fehlt"
                Exit Sub
            End If

            If Pfad <> "" Then
                WaitForLock(Pfad)
                DeletePrivateProfileSection(Sektion, 0, 0, Pfad)
                RemoveLockFile(Pfad)
            End If

            If LastStream Is Nothing Then
            Else
                LastStream = Nothing
            End If
        Catch ex As Exception
            LastError = ex.Message
            PlainHelperThreadSafe.WriteEventLog("Problem 2 in Sektion Loeschen: " & ex.Message, "Selravio", EventLogEntryType.Information, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the INI file to Zielpfad after flushing pending cache changes. File.Copy is called
    ''' without overwrite, so an existing target raises an IOException that ends up in LastError.
    ''' </summary>
    Public Sub BackupAnlegen(ByVal Zielpfad As String)
        Dim FilePath As String
        DoWriteCacheFlush()
        Try
            If Pfad = "" Then
                LastError = "Pfad zur INI-Datei fehlt"
                Exit Sub
            End If

            If Pfad <> "" Then
                FilePath = System.IO.Path.GetDirectoryName(Pfad)
                If System.IO.Directory.Exists(FilePath) = False Then
                    LastError = "Zielordner existiert nicht"
                    Exit Sub
                End If
                WaitForLock(Pfad)
                System.IO.File.Copy(Pfad, Zielpfad)
                RemoveLockFile(Pfad)
            End If
        Catch ex As Exception
            LastError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Flushes pending cache changes and then deletes the file. A missing file only sets LastError.
    ''' </summary>
    Public Sub DateiLöschen()
        If Pfad = "" Then
            LastError = "Pfad zur INI-Datei fehlt"
            Exit Sub
        End If
        If Pfad <> "" Then DoWriteCacheFlush()
        Try
            If System.IO.File.Exists(Pfad) = False Then
                LastError = "Datei existiert nicht mehr"
                Exit Sub
            End If

            WaitForLock(Pfad)
            If System.IO.File.Exists(Pfad) = True Then
                System.IO.File.Delete(Pfad)
            End If
            RemoveLockFile(Pfad)
        Catch ex As Exception
            LastError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the full text of FileName, or of Pfad when FileName is empty, after flushing pending
    ''' cache changes. Dir returns "" when no file matches, and the result is then "". StreamReader
    ''' detects a byte-order mark and otherwise decodes as UTF-8.
    ''' </summary>
    Public Function ReadFile2String(ByVal FileName As String) As String
        On Error Resume Next
        Dim tStr As String = ""
        Dim tINI As System.IO.StreamReader
        If FileName = "" Then FileName = Pfad
        DoWriteCacheFlush()
        If FileName <> "" Then
            Err.Clear()
            If Dir(FileName) = "" Then
            Else
                If Err.Number = 0 Then
                    WaitForLock(FileName)
                    tINI = New System.IO.StreamReader(FileName)
                    tStr = tINI.ReadToEnd
                    tINI.Close()
                    tINI = Nothing
                    RemoveLockFile(FileName)
                End If
            End If
        End If
        Return tStr
        Err.Clear()
    End Function

    ''' <summary>
    ''' Object-cache section listing: the sorted section names of the shared model, or an empty
    ''' array when Pfad is empty.
    ''' </summary>
    Private Function SectionListOBJ(Optional ByVal sFileName As String = "") As String()
        On Error Resume Next
        Dim sectionList(-1) As String
        Dim ListOfSections(-1) As String
        If sFileName = "" Then sFileName = Pfad
        If Pfad = "" Then Pfad = sFileName
        Array.Resize(sectionList, 0)
        Array.Resize(ListOfSections, 0)
        If Pfad <> "" Then
            Interlocked.CompareExchange(LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
            If LastIniFileObject Is Nothing Then Exit Function
            sectionList = LastIniFileObject.SectionsARR
            If sectionList Is Nothing Then Exit Function
            ListOfSections = sectionList
        Else
            LastIniFileObject = Nothing
        End If
        Return ListOfSections
        Err.Clear()
    End Function
    ''' <summary>
    ''' Returns the section names of sFileName, defaulting to Pfad. Stream-read mode returns early
    ''' only when it found at least one section; otherwise the kernel32 listing is used. That
    ''' listing is decoded with the ANSI code page, split at null characters and sorted. A single
    ''' blank entry is reduced to an empty array.
    ''' </summary>
    Public Function SectionList(Optional ByVal sFileName As String = "", Optional ByRef IniStream As System.IO.StreamReader = Nothing) As String()
        On Error Resume Next
        Dim sectionArr(-1) As String
        Dim R As Boolean = False
        Dim ListOfSections(-1) As String
        If sFileName = "" Then sFileName = Pfad
        Array.Resize(ListOfSections, 0)
        If UseObjectCache = True Then
            sectionArr = SectionListOBJ(sFileName)
        Else
            If UseStreamReadCache = True Then
                Err.Clear()
                ManageIniStream(IniStream)
                Err.Clear()
                If IniStream Is Nothing Then
                    If Filename <> "" Then
                        If System.IO.File.Exists(sFileName) Then
                            With New IniFile(sFileName, MemCache)
                                ListOfSections = .SectionsARR
                                Err.Clear()
                                If ListOfSections.Length > 0 Then
                                    If Err.Number = 0 Then
                                        R = True
                                        IniStream = .IniStream
                                        LastStream = IniStream
                                    End If
                                End If
                            End With
                        End If
                    End If
                Else
                    With New IniFile(IniStream, MemCache)
                        ListOfSections = .SectionsARR
                        Err.Clear()
                        If ListOfSections.Length > 0 Then
                            If Err.Number = 0 Then
                                R = True
                                IniStream = .IniStream
                                LastStream = IniStream
                            End If
                        End If
                    End With
                End If
            End If
            If R = True Then Return ListOfSections
            ' Dim buf(32768) allocates 32769 bytes, and 32768 is passed as the size, so the buffer
            ' always ends in at least one zero byte.
            Dim buf(32768) As Byte
            Dim sAns As String = ""
            WaitForLock(sFileName)
            GetPrivateProfileSectionNames(buf, 32768, sFileName)
            RemoveLockFile(sFileName)
            sAns = System.Text.Encoding.Default.GetString(buf)
            ' Trimming the nulls first removes the trailing terminators and the unused zero part
            ' of the buffer before the split. For example, "A\0B\0\0\0..." becomes "A\0B", which
            ' splits to {"A","B"}.
            sectionArr = sAns.Trim(Chr(0)).Split(Chr(0))
            Err.Clear()
            If sectionArr.Length > 0 Then
                If Err.Number = 0 Then
                    Array.Sort(sectionArr)
                End If
            End If
            If sectionArr.Length = 1 Then
                If Trim(sectionArr(0)) = "" Then
                    Array.Resize(sectionArr, 0)
                End If
            End If
            If sectionArr Is Nothing Then
                Array.Resize(sectionArr, 0)
            End If
        End If
        Err.Clear()
        Return sectionArr
        Err.Clear()
    End Function

    ''' <summary>
    ''' Object-cache version of ValuePairs: "key&lt;Delimiter&gt;value" strings from the shared
    ''' model, sorted. An empty Delimiter becomes "=".
    ''' </summary>
    Private Function ValuePairsObj(ByVal Sektion As String, Optional ByVal sFileName As String = "", Optional ByVal Delimiter As String = "=") As String()
        On Error Resume Next
        Dim ValuePair(-1) As String
        Dim ReturnARRA(-1) As String
        If Delimiter = "" Then Delimiter = "="
        If sFileName = "" Then sFileName = Pfad
        If Pfad = "" Then Pfad = sFileName
        Array.Resize(ValuePair, 0)
        Array.Resize(ReturnARRA, 0)
        If Pfad <> "" Then
            If Sektion <> "" Then
                Interlocked.CompareExchange(LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                If LastIniFileObject Is Nothing Then Exit Function
                ValuePair = LastIniFileObject.ValuePairs(Sektion, Delimiter)
                If ValuePair Is Nothing Then Exit Function
                ReturnARRA = ValuePair
            End If
        Else
            LastIniFileObject = Nothing
        End If
        Return ReturnARRA
        Err.Clear()
    End Function


    ''' <summary>
    ''' Returns a section's lines as "key=value" strings. Object and stream-read modes take them
    ''' from an IniFile and join with Delimiter. The kernel32 path returns the lines as the file
    ''' holds them, so Delimiter does not apply there. When Sort is True the result is sorted with
    ''' the default string comparer.
    ''' </summary>
    Public Function ValuePairs(ByVal Sektion As String,
                               Optional ByVal sFileName As String = "", Optional ByRef IniStream As System.IO.StreamReader = Nothing,
                               Optional ByVal Delimiter As String = "=",
                               Optional ByVal Sort As Boolean = True) As String()

        On Error Resume Next
        Dim ValuePair(-1) As String
        Dim R As Boolean = False
        Dim ValuePairString(-1) As String
        Array.Resize(ValuePair, 0)
        If sFileName = "" Then sFileName = Pfad
        If UseObjectCache = True Then
            ValuePairString = ValuePairsObj(Sektion, sFileName, Delimiter)
        Else
            If UseStreamReadCache = True Then
                Err.Clear()
                ManageIniStream(IniStream)
                Err.Clear()
                If IniStream Is Nothing Then
                    If sFileName <> "" Then
                        If System.IO.File.Exists(sFileName) = True Then
                            With New IniFile(sFileName, MemCache)
                                ValuePair = .ValuePairs(Sektion, Delimiter)
                                Err.Clear()
                                If ValuePair.Length > 0 Then
                                    If Err.Number = 0 Then
                                        R = True
                                        IniStream = .IniStream
                                        LastStream = IniStream
                                    End If
                                End If
                            End With
                        End If
                    End If
                Else
                    With New IniFile(IniStream, MemCache)
                        ValuePair = .ValuePairs(Sektion, Delimiter)
                        Err.Clear()
                        If ValuePair.Length > 0 Then
                            If Err.Number = 0 Then
                                R = True
                                IniStream = .IniStream
                                LastStream = IniStream
                            End If
                        End If
                    End With
                End If
            End If
            If R = True Then
                'schnell laden
                ValuePairString = ValuePair
            Else
                Dim buf(32768) As Byte      'erstellt einen Puffer
                Dim resultARR() As String
                WaitForLock(sFileName)
                Dim Index As Integer = 0
                ' The buffer comes back trimmed to the exact data length. When the section is
                ' missing or empty, the result is 0 and buf stays all zero, which decodes and
                ' trims to a single "" that is removed below.
                Index = Get_PrivateProfileSectionString(Sektion, buf, 32768, sFileName)
                RemoveLockFile(Filename)


                ' The decoding follows the shared Unicode flag, which
                ' Get_PrivateProfileSectionString has just synced. This matches the bytes the A or
                ' W call wrote.
                If IniFileCache.DoForceUniCode = True Then
                    resultARR = System.Text.Encoding.Unicode.GetString(buf).Trim(Chr(0)).Split(Chr(0))
                Else
                    resultARR = System.Text.Encoding.Default.GetString(buf).Trim(Chr(0)).Split(Chr(0))
                End If

                ' A lone entry is dropped when it is blank or contains no "=", so a section
                ' holding only bare words yields an empty array.
                If resultARR.Length = 1 Then
                    If Trim(resultARR(0)) = "" Then
                        Array.Resize(resultARR, 0)
                    Else
                        If InStr(resultARR(0), "=") < 1 Then
                            Array.Resize(resultARR, 0)
                        End If
                    End If
                End If
                Err.Clear()
                ' After the trim the last element is never empty, so with two or more lines this
                ' filter always runs. It keeps only non-blank lines containing "=". For example,
                ' {"a=1","note","b=2"} becomes {"a=1","b=2"}.
                If resultARR.Length > 1 And resultARR(UBound(resultARR)) <> "" Then
                    If Err.Number = 0 Then
                        Dim TempResult(-1) As String
                        For I As Integer = LBound(resultARR) To UBound(resultARR)
                            Err.Clear()
                            If Trim(resultARR(I)) <> "" Then
                                If Err.Number = 0 And InStr(resultARR(I), "=") > 0 Then
                                    Array.Resize(TempResult, TempResult.Length + 1)
                                    TempResult(TempResult.Length - 1) = resultARR(I)
                                End If
                            End If
                        Next
                        resultARR = TempResult
                    End If
                End If
                ValuePairString = resultARR
            End If
        End If
        Err.Clear()
        If Sort = True Then
            Array.Sort(ValuePairString)
        End If
        Return ValuePairString
    End Function
    ''' <summary>
    ''' Object-cache key listing: the sorted key names of a section in the shared model.
    ''' </summary>
    Private Function ValueListOBJ(ByVal Sektion As String, Optional ByVal sFileName As String = "") As String()
        On Error Resume Next
        Dim ValueList(-1) As String
        Dim ReturnARRA(-1) As String
        If sFileName = "" Then sFileName = Pfad
        If Pfad = "" Then Pfad = sFileName
        Array.Resize(ValueList, 0)
        Array.Resize(ReturnARRA, 0)
        If Pfad <> "" Then
            If Trim(Sektion) <> "" Then
                Interlocked.CompareExchange(LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                If LastIniFileObject Is Nothing Then Exit Function
                ValueList = LastIniFileObject.Values(Sektion)
                If ValueList Is Nothing Then Exit Function
                ReturnARRA = ValueList
            End If
        Else
            LastIniFileObject = Nothing
        End If
        Return ReturnARRA
        Err.Clear()
    End Function
    ''' <summary>
    ''' Returns a section's key names, not their values. Object mode and stream-read mode read them
    ''' from an IniFile. Otherwise the kernel32 ValuePairs result is cut at the first "=" and
    ''' trimmed. For example, "Port = 80" becomes "Port". The result order is that of ValuePairs,
    ''' which sorts by default.
    ''' </summary>
    Public Function ValueList(ByVal Sektion As String,
                               Optional ByVal sFileName As String = "",
                               Optional ByRef IniStream As System.IO.StreamReader = Nothing
                               ) As String()
        On Error Resume Next
        Dim ValuePair(-1) As String
        Dim R As Boolean = False
        Dim ValuePairString(-1) As String
        Dim valueArr(-1) As String
        Dim I As Integer = 0

        Array.Resize(ValuePair, 0)
        Array.Resize(valueArr, 0)
        If sFileName = "" Then sFileName = Pfad

        Err.Clear()
        If UseObjectCache = True Then
            valueArr = ValueListOBJ(Sektion)
        Else
            If UseStreamReadCache = True Then
                ManageIniStream(IniStream)
                Err.Clear()
                If IniStream Is Nothing Then
                    'Neue Datei ohnen ins RAM geladen zu haben.
                    If sFileName <> "" Then
                        If System.IO.File.Exists(sFileName) = True Then
                            With New IniFile(sFileName, MemCache)
                                ValuePair = .Values(Sektion)
                                Err.Clear()
                                If ValuePair.Length > 0 Then
                                    If Err.Number = 0 Then
                                        R = True
                                        IniStream = .IniStream
                                        LastStream = IniStream
                                    End If
                                End If
                            End With
                        End If
                    End If
                Else

                    With New IniFile(IniStream, MemCache)
                        ValuePair = .Values(Sektion)
                        Err.Clear()
                        If ValuePair.Length > 0 Then
                            If Err.Number = 0 Then
                                R = True
                                IniStream = .IniStream
                                LastStream = IniStream
                            End If
                        End If
                    End With

                End If
            End If
            If R = True Then
                'schnell laden
                valueArr = ValuePair
            Else
                ' Nothing is passed as the stream so ValuePairs reads the file itself and does not
                ' touch the caller's reader.
                ValuePair = ValuePairs(Sektion, sFileName, Nothing, "=")
                If ValuePair Is Nothing Then
                Else
                    If ValuePair.Length > 0 Then
                        valueArr = ValuePair
                        For I = 0 To valueArr.Length - 1
                            valueArr(I) = Trim(valueArr(I))
                            If InStr(valueArr(I), "=") > 0 Then
                                valueArr(I) = Trim(Split(valueArr(I), "=")(0))
                            End If
                        Next I
                    End If
                End If
                If valueArr.Length = 1 Then
                    If Trim(valueArr(0)) = "" Then
                        Array.Resize(valueArr, 0)
                    End If
                End If

            End If
        End If
        Err.Clear()
        Return valueArr
        Err.Clear()
    End Function
    Private Sub CreateLockFile(ByVal tIniPath As String)
        On Error Resume Next
        Dim NolockFile As Boolean = True

        If NolockFile = False Then
            If tIniPath <> "" Then
                If System.IO.File.Exists(tIniPath) = True Then
                    If Err.Number = 0 Then
                        RemoveLockFile(tIniPath)
                        System.IO.File.WriteAllText(tIniPath & ".tlock", PlainHelper.SecondsFromMidnight)
                    End If
                End If
            End If
        End If
        Err.Clear()
    End Sub
    Private Sub RemoveLockFile(ByVal tIniPath As String)
        On Error Resume Next
        Dim NolockFile As Boolean = True

        If NolockFile = False Then
            If tIniPath <> "" Then
                If System.IO.File.Exists(tIniPath & ".tlock") = True Then
                    If Err.Number = 0 Then
                        System.IO.File.Delete(tIniPath & ".tlock")
                    End If
                End If
            End If
        End If
        Err.Clear()
    End Sub
    Private Sub WaitForLock(ByVal tIniPath As String)
        On Error Resume Next
        Dim i As Long = 0
        Dim LockTime As Long = 0
        Dim Lockfile As Boolean = True
        If Lockfile = False Then
            If tIniPath <> "" Then
                If System.IO.File.Exists(tIniPath) = True Then
                    If System.IO.File.Exists(tIniPath & ".tlock") = True Then
                        If ConstMaxLockWaitTimeMilliSEC < 2000 Then ConstMaxLockWaitTimeMilliSEC = 2000


                        For i = 1 To ConstMaxLockWaitTimeMilliSEC Step 1
                            If System.IO.File.Exists(tIniPath & ".tlock") = False Then
                                Exit For
                            Else
                                System.Threading.Thread.Sleep(PlainHelper.RandomNumberFromTo(CInt(ConstMaxLockWaitTimeMilliSEC) \ 100))
                                If System.IO.File.Exists(tIniPath & ".tlock") = False Then
                                    Exit For
                                Else
                                    Err.Clear()
                                    If LockTime = 0 Then LockTime = CLng(System.IO.File.ReadAllText(tIniPath & ".tlock"))
                                    If Err.Number <> 0 Or LockTime = 0 Then
                                        Exit For
                                        Err.Clear()
                                    Else
                                        If (Math.Abs(PlainHelper.SecondsFromMidnight - LockTime) * 1000) > ConstMaxLockWaitTimeMilliSEC Then
                                            Exit For
                                        End If
                                    End If
                                    If System.IO.File.Exists(tIniPath & ".tlock") = False Then
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            CreateLockFile(tIniPath)
        Else
            RemoveLockFile(tIniPath)
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Writes the object-cache model to disk when it has changes. It checks DataChanged up to 100
    ''' times. The first time it finds changes it runs FlushObject2DiskTHREAD once, which carries
    ''' its own retries, and leaves the loop. It returns the model, or Nothing if an exception
    ''' escapes.
    ''' </summary>
    Public Function FlushObject2Disk() As IniFile
        Try
            Dim tCounter As Integer = 0
            If Pfad <> "" Then
                Dim tData As Boolean = False
                For tCounter = 1 To 100

                    Try
                        tData = DataChanged
                    Catch ex As Exception
                        tData = False
                    End Try
                    ' When DataChanged is False the loop runs its 100 passes without sleeping or
                    ' saving. The 99 ms pause only follows an exception from the flush call.
                    If tData = True Then
                        Try
                            FlushObject2DiskTHREAD()
                            Exit For
                        Catch ex As Exception
                            System.Threading.Thread.Sleep(99)
                        End Try
                    End If
                Next
            End If
            Return LastIniFileObject
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs on the calling thread and makes up to 50 attempts at Flush_Object2Disk, 19 ms apart. It
    ''' stops at the first attempt that reports success.
    ''' </summary>
    Private Sub FlushObject2DiskTHREAD()
        Dim tCounter As Integer = 0
        Dim tSTR As String = ""
        Try
            Dim bFlush As Boolean = False
            Dim FlushIniFile As Boolean = False
            Dim FlushPath As String = ""
            Try
                If Pfad <> "" Then
                    FlushPath = Pfad
                    FlushIniFile = True
                End If
            Catch ex As Exception
            End Try
            If FlushIniFile = True Then
                For tCounter = 1 To 50
                    Try
                        bFlush = Flush_Object2Disk()
                    Catch ex As Exception
                        bFlush = False
                    End Try
                    If (bFlush = True) Then
                        Exit For
                    End If
                    System.Threading.Thread.Sleep(19)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' One save attempt for the object cache. It returns False when another flush holds
    ''' FlushObject2Disk_Lock or the save throws, and True otherwise, including when there was
    ''' nothing to save. Before saving it makes sure a non-empty ".backup" copy of the current file
    ''' exists. The save only happens for a path that contains both "\" and ":".
    ''' </summary>
    Private Function Flush_Object2Disk() As Boolean
        Dim zwSTR As String = ""
        Dim Success As Boolean = True
        If DataChanged = False Then
            Success = True
        End If
        If FlushObject2Disk_Lock = True Then
            Success = False
        End If
        If FlushObject2Disk_Lock = False And DataChanged = True Then
            FlushObject2Disk_Lock = True
            If DataChanged = True Then
                Dim BackupPath As String = ""
                If UseObjectCache = True Then
                    If Not LastIniFileObject Is Nothing Then
                        If Pfad <> "" Then
                            If InStr(Pfad, "\") > 0 And InStr(Pfad, ":") > 0 Then
                                Try
                                    BackupPath = Pfad & ".backup"
                                    ' With no backup yet, one is written only from a non-empty
                                    ' file with non-blank text, so an empty file never becomes the
                                    ' backup.
                                    If System.IO.File.Exists(BackupPath) = False Then
                                        If System.IO.File.Exists(Pfad) = True Then
                                            Dim fi As New IO.FileInfo(Pfad)
                                            If fi.Length > 0 Then
                                                If System.IO.File.Exists(BackupPath) = False Then
                                                    zwSTR = System.IO.File.ReadAllText(Pfad)
                                                    If Trim(zwSTR) <> "" Then
                                                        System.IO.File.WriteAllText(BackupPath, zwSTR)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' An existing but empty backup is replaced by a copy of
                                        ' the current file when that file has content. A non-empty
                                        ' backup is left as it is.
                                        Err.Clear()
                                        Dim fi As New IO.FileInfo(BackupPath)
                                        If fi.Length = 0 And Err.Number = 0 Then
                                            If System.IO.File.Exists(Pfad) = True Then
                                                If (New System.IO.FileInfo(Pfad)).Length > 0 Then
                                                    System.IO.File.Copy(Pfad, BackupPath, True)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' IniFile.Save applies its own loaded and changed checks
                                    ' before writing. DataChanged of this class is left as it is
                                    ' here.
                                    LastIniFileObject.Save(Pfad)
                                Catch ex As Exception
                                    Success = False
                                End Try
                            End If
                        End If
                    End If
                End If
            End If
            FlushObject2Disk_Lock = False
        End If
        Return Success
    End Function

    ''' <summary>
    ''' Case-insensitive in-memory INI model. Sections are kept in m_sections, each holding its keys
    ''' in a case-insensitive Hashtable. Files are loaded through LoadOld with retries and an
    ''' optional shortcut through the cross-process memory cache. Saves go to a temporary sibling
    ''' file that is copied over the target and then to ".backup". Because Hashtables are used,
    ''' sections and keys are written in enumeration order, not file order.
    ''' </summary>
    Public Class IniFile


        ''' <summary>
        ''' Raised by SaveOld after the new content has been copied over the target and the target
        ''' is longer than 5 bytes.
        ''' </summary>
        Public Event FileSaved(ByRef IniFileName As String)
        Private Memcache As Win32Cache = Nothing
        ''' <summary>
        ''' Set while a load or save is parsing. The parameterless Load checks it, so lookups that
        ''' trigger a lazy load during parsing do not recurse.
        ''' </summary>
        Private IsLoadingSaving As Boolean = False
        ''' <summary>
        ''' Last text pushed to the memory cache. A push is skipped when the new text matches it
        ''' case-insensitively after trimming.
        ''' </summary>
        Private LastAddedMemcache As String = ""


        ''' <summary>
        ''' Drops the one-entry section and key lookup caches. Removals and renames call this so no
        ''' cached object points at a stale entry.
        ''' </summary>
        Public Sub ClearCaches()
            Err.Clear()
            lastSection = Nothing
            lastKey = Nothing
            Err.Clear()
        End Sub
        Public Sub New()
            On Error Resume Next
            m_sections = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
            Err.Clear()
        End Sub

        Public Sub New(ByRef Mem_Cache As Win32Cache)
            On Error Resume Next
            Memcache = Mem_Cache
            m_sections = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Loads the file only when the name contains ":" and "\". For example, "C:\cfg\a.ini"
        ''' loads, while "a.ini" or "\\srv\share\a.ini" give an empty model. Memory caching is
        ''' switched off for this object when no cache was passed.
        ''' </summary>
        Public Sub New(ByVal sFileName As String, ByRef Mem_Cache As Win32Cache)
            On Error Resume Next
            Memcache = Mem_Cache
            m_sections = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
            If DoNotUseMemCache = False Then
                If Memcache Is Nothing Then
                    DoNotUseMemCache = True
                End If
            End If
            If sFileName <> "" And InStr(sFileName, ":") > 0 And InStr(sFileName, "\") > 0 Then
                Load(sFileName)
                LastFileName = sFileName
            End If
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Parses the given reader when one is passed. Load closes that reader, so the caller must
        ''' not use it afterwards.
        ''' </summary>
        Public Sub New(ByRef IniStream As System.IO.StreamReader, Optional ByRef Mem_Cache As Win32Cache = Nothing)
            On Error Resume Next
            Memcache = Mem_Cache
            m_sections = New Hashtable(StringComparer.InvariantCultureIgnoreCase)

            If IniStream Is Nothing Then

            Else
                Load(IniStream)
            End If
            Err.Clear()
        End Sub
        Private DebugSectionCount As Integer = 0
        ''' <summary>
        ''' Opens a new reader on a file, defaulting to LastFileName, decoded with the ANSI code
        ''' page. The caller owns the reader and must close it. A missing file clears LastFileName
        ''' and returns Nothing.
        ''' </summary>
        Public ReadOnly Property [IniStream](ByVal sFileName As String) As IO.StreamReader
            Get
                On Error Resume Next
                If sFileName = "" Then sFileName = LastFileName
                If sFileName = "" Then
                Else
                    If System.IO.File.Exists(sFileName) = True Then
                        Err.Clear()
                        LastFileName = sFileName
                        Return New System.IO.StreamReader(sFileName, System.Text.Encoding.Default)
                    Else
                        Err.Clear()
                        LastFileName = ""
                        Return Nothing
                    End If
                End If
                Err.Clear()
            End Get
        End Property
        Private FileLoaded As Boolean = False
        Private SaveLock As Boolean = False
        Private LoadLock As Boolean = False
        Private FolderCleanUpDone As Boolean = False
        Private DoNotUseMemCache As Boolean = False


        ''' <summary>
        ''' Parses INI text from a reader line by line. Only lines starting with "#" are comments,
        ''' so a ";" line is kept. Bracketed lines start a section. "name=value" lines add a key to
        ''' the current section. Any other line becomes a key with no value. Lines before the first
        ''' section are skipped. Unless bMerge is True, the existing sections are cleared first. The
        ''' reader is closed at the end.
        ''' </summary>
        Public Sub Load(ByRef sFileStream As System.IO.StreamReader, Optional ByVal bMerge As Boolean = False)
            On Error Resume Next
            IsLoadingSaving = True
            Dim tSectionNow As String = ""
            Dim VWert As String = ""
            Dim regexString As System.Text.RegularExpressions.Regex
            Dim regexSection As System.Text.RegularExpressions.Regex
            Dim regexKeywert As System.Text.RegularExpressions.Regex
            If sFileStream Is Nothing Then
            Else
                If bMerge = False Then RemoveAllSections()
                Dim lastSection As IniSection = Nothing
                With sFileStream
                    regexString = New System.Text.RegularExpressions.Regex("^([\s]*#.*)", System.Text.RegularExpressions.RegexOptions.Singleline + System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    ' The pattern needs at least two characters between the brackets. "[A]" fails
                    ' it and is handled by the bracket-trimming branch below, which still yields
                    ' section "A".
                    regexSection = New System.Text.RegularExpressions.Regex("^[\s]*\[[\s]*([^\[\s].*[^\s\]])[\s]*\][\s]*$", System.Text.RegularExpressions.RegexOptions.Singleline + System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    ' Group 1 is the key up to the first "=", with trailing spaces dropped, and
                    ' group 2 is everything after that "=". For example, "a = b=c" gives key "a"
                    ' and value "b=c".
                    regexKeywert = New System.Text.RegularExpressions.Regex("^\s*([^=]*[^\s])[^=]*=(.*)", System.Text.RegularExpressions.RegexOptions.Singleline + System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Dim tSec As String = ""
                    Dim reMatch As System.Text.RegularExpressions.Match
                    While .EndOfStream = False
                        DataChanged = False
                        Dim Line As String = Trim(.ReadLine)
                        Line = Replace(Line, Chr(0), "")
                        Line = Replace(Line, Chr(10), "")
                        Line = Replace(Line, Chr(13), "")
                        If Line = String.Empty Then Continue While
                        Dim Match As System.Text.RegularExpressions.Match = Nothing
                        If regexString.Match(Line).Success Then
                            Match = regexString.Match(Line)
                            If Debugging Then Trace.WriteLine(String.Format("Skipping Comment: {0}", Match.Groups(0).Value))
                            Continue While
                        ElseIf regexSection.Match(Line).Success Then
                            Match = regexSection.Match(Line)
                            If Debugging Then Trace.WriteLine(String.Format("Adding section [{0}]", Match.Groups(1).Value))
                            tSectionNow = Trim(Match.Groups(1).Value)
                            lastSection = AddSection(tSectionNow)
                        ElseIf Left$(Trim(Line), 1) = "[" And Right$(Trim(Line), 1) = "]" Then
                            reMatch = Nothing
                            tSec = ""
                            tSec = Trim(Line)
                            If tSec <> "" Then
                                If Left(tSec, 1) = "[" Then
                                    tSec = Trim(Right(tSec, Len(tSec) - 1))
                                End If
                                If Right(tSec, 1) = "]" Then
                                    tSec = Trim(Left(tSec, Len(tSec) - 1))
                                End If
                                If tSec <> "" Then
                                    If Debugging Then Trace.WriteLine(String.Format("Adding section [{0}]", tSec))
                                    tSectionNow = tSec
                                    lastSection = AddSection(tSec)
                                End If
                            End If
                        ElseIf regexKeywert.Match(Line).Success AndAlso Not lastSection Is Nothing Then
                            Match = regexKeywert.Match(Line)
                            If Debugging Then Trace.WriteLine(String.Format("Adding Key [{0}]=[{1}]", Match.Groups(1).Value, Match.Groups(2).Value))
                            Dim zwKey As String = Match.Groups(1).Value
                            VWert = Match.Groups(2).Value
                            With lastSection.AddKey(Trim(Match.Groups(1).Value))
                                .Value = Trim(Match.Groups(2).Value)
                            End With
                        Else
                            If lastSection Is Nothing Then
                                Continue While
                            End If
                            If Debugging Then Trace.WriteLine(String.Format("Adding Key [{0}]", Line))
                            ' A line with no "=" under a section becomes a key whose Value stays
                            ' Nothing. IniStream writes such keys back as the bare name, while
                            ' SaveOld omits them.
                            With lastSection.AddKey(Line)
                            End With
                        End If
                    End While
                    .BaseStream.Position = 0
                    .DiscardBufferedData()
                    .BaseStream.Seek(0, SeekOrigin.Begin)
                    .Close()
                End With
            End If
            IsLoadingSaving = False
            Err.Clear()
        End Sub
        ''' <summary>
        ''' Lazy load of LastFileName, used when a lookup finds m_sections Nothing. It is skipped
        ''' when the file is already loaded or a load or save is running, and it only loads a
        ''' non-empty file.
        ''' </summary>
        Private Sub Load()
            On Error Resume Next
            If (FileLoaded = True Or LoadLock = True Or IsLoadingSaving = True) Then Exit Sub
            LoadLock = True
            If LastFileName <> "" Then
                If System.IO.File.Exists(LastFileName) = True Then
                    Dim fi As New IO.FileInfo(LastFileName)
                    If fi.Length > 0 Then
                        If Err.Number = 0 Then
                            Me.Load(LastFileName)
                        End If
                    End If
                End If
            End If
            LoadLock = False
            Err.Clear()
        End Sub
        ''' <summary>
        ''' Loads a file with retries. It runs up to 50 rounds, each making one LoadOld call and, on
        ''' failure, a second call after 199 ms. Rounds 46 to 50 allow LoadOld to create a fresh
        ''' file from scratch. A round succeeds when LoadOld returns data and the marker key is
        ''' present. LoadOld sets that key whenever it read at least one section, so in effect the
        ''' first data-returning attempt ends the loop.
        ''' </summary>
        Public Sub Load(ByVal sFileName As String, Optional ByVal bMerge As Boolean = False)
            On Error Resume Next
            Dim i As Integer = 0
            Dim LastSecond As String = ""
            Dim loadlast As Boolean = False
            IsLoadingSaving = True
            If sFileName = "" Then sFileName = LastFileName
            For i = 1 To 50 Step 1
                If i > 45 Then
                    loadlast = True
                End If
                FileLoaded = LoadOld(sFileName, bMerge, loadlast)
                If FileLoaded = True Then
                    LastSecond = ""
                    LastSecond = GetKeyValue("Selravio", "LastSecond")
                    If LastSecond <> "" Then
                        FileLoaded = True
                        LastFileName = sFileName
                        Exit For
                    Else
                        FileLoaded = False
                    End If
                Else
                    System.Threading.Thread.Sleep(199)
                    FileLoaded = LoadOld(sFileName, bMerge, loadlast)
                    If FileLoaded = True Then
                        LastSecond = ""
                        LastSecond = GetKeyValue("Selravio", "LastSecond")
                        If LastSecond <> "" Then
                            FileLoaded = True
                            LastFileName = sFileName
                            Exit For
                        Else
                            FileLoaded = False
                        End If
                    Else
                        Err.Clear()
                    End If
                End If
            Next
            DebugSectionCount = m_sections.Count
            IsLoadingSaving = False
            Err.Clear()
        End Sub
        ''' <summary>
        ''' One load attempt. The memory cache is tried first. The file is then read if needed: a
        ''' missing or tiny file is restored from ".backup" or seeded with the marker section, then
        ''' parsed, and its text is pushed to the memory cache. It returns True when at least one
        ''' section was read, and then stamps the marker key with the current seconds. Exceptions
        ''' set a restart flag in the registry through PlainHelper and are logged.
        ''' </summary>
        Private Function LoadOld(ByVal sFileName As String, Optional ByVal bMerge As Boolean = False, Optional ByVal AllowNewFile As Boolean = False) As Boolean
            Dim ThreadNR As String = ""
            ThreadNR = CStr(System.Threading.Thread.CurrentThread.ManagedThreadId)
            Dim SaveHere As Boolean = False
            Dim HasData As Boolean = False
            Dim DataCache As String = ""
            Dim DataAsLines As String = ""
            Dim IniFileCacheY1 As String = ""
            Dim IniFileCacheY2 As String = ""
            Try
                Dim Line As String = ""
                Dim VWert As String = ""
                Dim DataARR() As String
                Dim lastSection As IniSection = Nothing
                Dim regexString As New System.Text.RegularExpressions.Regex("^([\s]*#.*)", System.Text.RegularExpressions.RegexOptions.Singleline + System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Dim regexSection As New System.Text.RegularExpressions.Regex("^[\s]*\[[\s]*([^\[\s].*[^\s\]])[\s]*\][\s]*$", System.Text.RegularExpressions.RegexOptions.Singleline + System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Dim regexKeywert As New System.Text.RegularExpressions.Regex("^\s*([^=]*[^\s])[^=]*=(.*)", System.Text.RegularExpressions.RegexOptions.Singleline + System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Dim reMatch As System.Text.RegularExpressions.Match
                Dim tSectionNow As String = ""
                Dim tSec As String = ""
                Dim Attempt As Integer = 0
                Dim SuccessDirect As Boolean = False
                If sFileName = "" Then sFileName = LastFileName

                If DoNotUseMemCache = False Then
                    ' The cache key is "<lowercased path>@=@memfile@=@cache" with '@', '=', '\'
                    ' and ':' stripped. For example, "C:\cfg\a.ini" becomes
                    ' "ccfga.inimemfilecache". A path long enough to make that exceed 100
                    ' characters fails validation, and the cache is skipped.
                    DataCache = GetFromMemCache("MemFile", "Cache", sFileName)
                Else
                    DataCache = ""
                End If
                ' Cached entries have the form "seconds|process name|lines". Both prefix fields
                ' must be non-empty and the body must contain a CRLF before it is parsed.
                ' Otherwise the file on disk is read.
                If DataCache <> "" Then
                    If InStr(DataCache, "|") > 0 Then
                        IniFileCacheY1 = Split(DataCache, "|")(0)
                        If IniFileCacheY1 <> "" Then
                            DataCache = Right(DataCache, Len(DataCache) - Len(IniFileCacheY1) - 1)
                            If InStr(DataCache, "|") > 0 Then
                                IniFileCacheY2 = Split(DataCache, "|")(0)
                                If IniFileCacheY2 <> "" Then
                                    DataCache = Right(DataCache, Len(DataCache) - Len(IniFileCacheY2) - 1)
                                    If InStr(DataCache, vbCrLf) > 0 Then
                                        DataARR = Split(DataCache, vbCrLf)
                                        If DataARR.Length > 0 Then
                                            If bMerge = False Then
                                                DebugSectionCount = 0
                                                RemoveAllSections()
                                            End If
                                            For Each Line In DataARR
                                                DataChanged = False
                                                Line = Replace(Line, Chr(0), "")
                                                Line = Replace(Line, Chr(10), "")
                                                Line = Replace(Line, Chr(13), "")
                                                If Trim(VWert) = "" Then VWert = Line
                                                If Line = String.Empty Then Continue For
                                                If regexString.Match(Line).Success Then
                                                    reMatch = regexString.Match(Line)
                                                    tSec = reMatch.Groups(0).Value
                                                    Continue For
                                                ElseIf regexSection.Match(Line).Success Then
                                                    reMatch = regexSection.Match(Line)
                                                    tSec = Trim(reMatch.Groups(1).Value)
                                                    lastSection = AddSection(tSec)
                                                ElseIf Left$(Trim(Line), 1) = "[" And Right$(Trim(Line), 1) = "]" Then
                                                    tSec = ""
                                                    tSec = Trim(Line)
                                                    If tSec <> "" Then
                                                        If Left(tSec, 1) = "[" Then
                                                            tSec = Trim(Right(tSec, Len(tSec) - 1))
                                                        End If
                                                        If Right(tSec, 1) = "]" Then
                                                            tSec = Trim(Left(tSec, Len(tSec) - 1))
                                                        End If
                                                        tSectionNow = tSec
                                                        lastSection = AddSection(tSec)
                                                    End If
                                                ElseIf regexKeywert.Match(Line).Success AndAlso Not lastSection Is Nothing Then
                                                    Dim zwkey As String = ""
                                                    Dim zwValue As String = ""
                                                    Dim PartCount As Integer = 0
                                                    ' A line with more than one "=" keeps everything
                                                    ' after the first "=" as the value. For example,
                                                    ' "url=a=b" stores key "url" with value "a=b", the
                                                    ' same as the regex would give.
                                                    PartCount = Split(Line, "=").Length
                                                    If PartCount = 2 Then
                                                        reMatch = regexKeywert.Match(Line)
                                                        zwkey = Trim(reMatch.Groups(1).Value)
                                                        zwValue = Trim(reMatch.Groups(2).Value)
                                                    Else
                                                        zwkey = Trim(Split(Line, "=")(0))
                                                        zwValue = Trim(Right(Line, Len(Line) - InStr(Line, "=")))
                                                    End If
                                                    With lastSection.AddKey(zwkey)
                                                        .Value = zwValue
                                                    End With
                                                    DataAsLines &= Line & vbCrLf
                                                ElseIf lastSection Is Nothing Then
                                                Else
                                                End If
                                            Next
                                            If m_sections.Count > 0 Then
                                                SuccessDirect = True
                                                HasData = True
                                                DataChanged = False
                                                SetKeyValue("Selravio", "LastSecond", PlainHelper.SecondsFromMidnight)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                If SuccessDirect = False Then
                    If sFileName = "" Then sFileName = LastFileName
                    If bMerge = False Then
                        DebugSectionCount = 0
                        RemoveAllSections()
                    End If
                    Line = ""

                    If System.IO.File.Exists(sFileName) = True Then
                        Dim fi As New IO.FileInfo(sFileName)
                        ' Files of 10 bytes or fewer count as damaged or new. They are restored
                        ' from ".backup" or rewritten before parsing.
                        If fi.Length > 10 Then
                            SaveHere = False
                        Else
                            SaveHere = True
                        End If
                    Else
                        SaveHere = True
                    End If

                    Dim X As System.IO.StreamReader = Nothing
                    FileExistedOnOpen = True
                    Err.Clear()

                    If SaveHere = True Then
                        'die Steuerdatei darf nicht kleiner als 10 Byte sein

                        Dim tdata As String = ""
                        ' The backup is used only when its text contains the marker section, in
                        ' any letter case, and passes the second marker check. Otherwise it is
                        ' ignored.
                        If System.IO.File.Exists(sFileName & ".backup") = True Then
                            tdata = System.IO.File.ReadAllText(sFileName & ".backup")
                            If tdata Is Nothing Then tdata = ""
                            If tdata <> "" Then
                                If InStr(LCase(tdata), LCase("[Selravio]")) > 0 Then
                                    If InStr(LCase(tdata), LCase("[LastSecond]")) <= 0 Then
                                        tdata = ""
                                    End If
                                Else
                                    tdata = ""
                                End If
                            End If
                            If tdata <> "" Then
                                System.IO.File.WriteAllText(sFileName, tdata)
                            Else
                                If AllowNewFile = True Then
                                    System.IO.File.WriteAllText(sFileName, "[Selravio]" & vbCrLf &
                                                                 "LastSecond=" & PlainHelper.SecondsFromMidnight & vbCrLf)
                                End If
                            End If

                        End If
                    End If
                    ' A file that is still missing or 10 bytes or fewer is overwritten with just
                    ' the marker section and its key, whatever AllowNewFile says.
                    If System.IO.File.Exists(sFileName) = True Then
                        Dim fi As New IO.FileInfo(sFileName)
                        If fi.Length > 10 Then
                            SaveHere = False
                        Else
                            System.IO.File.WriteAllText(sFileName, "[Selravio]" & vbCrLf &
                                                     "LastSecond=" & PlainHelper.SecondsFromMidnight & vbCrLf)
                        End If
                    Else
                        System.IO.File.WriteAllText(sFileName, "[Selravio]" & vbCrLf &
                                                 "LastSecond=" & PlainHelper.SecondsFromMidnight & vbCrLf)
                    End If
                    System.IO.File.Exists(sFileName)

                    Dim fi2 As New IO.FileInfo(sFileName)
                    If fi2.Length > 10 Then
                        ' The reader is opened with the ANSI code page, with up to 5 attempts 19
                        ' ms apart to get past short sharing conflicts.
                        For Attempt = 1 To 5
                            If X Is Nothing Then
                            Else
                                X = Nothing
                            End If
                            Err.Clear()
                            X = New System.IO.StreamReader(sFileName, System.Text.Encoding.Default)
                            If Not (X Is Nothing Or Err.Number <> 0) Then
                                Exit For
                            End If
                            System.Threading.Thread.Sleep(19)
                        Next
                        If X Is Nothing Then Exit Function
                        With X
                            While .EndOfStream = False
                                DataChanged = False
                                Line = Trim(.ReadLine)
                                Line = Replace(Line, Chr(0), "")
                                Line = Replace(Line, Chr(10), "")
                                Line = Replace(Line, Chr(13), "")
                                If Trim(VWert) = "" Then VWert = Line
                                If Line = String.Empty Then Continue While
                                VWert = ""
                                If regexString.Match(Line).Success Then
                                    reMatch = regexString.Match(Line)
                                    tSec = reMatch.Groups(0).Value
                                    Continue While
                                ElseIf regexSection.Match(Line).Success Then
                                    reMatch = regexSection.Match(Line)
                                    tSec = Trim(reMatch.Groups(1).Value)
                                    lastSection = AddSection(tSec)
                                    DataAsLines &= Line & vbCrLf
                                ElseIf Left$(Trim(Line), 1) = "[" And Right$(Trim(Line), 1) = "]" Then
                                    tSec = ""
                                    tSec = Trim(Line)
                                    If tSec <> "" Then
                                        If Left(tSec, 1) = "[" Then
                                            tSec = Trim(Right(tSec, Len(tSec) - 1))
                                        End If
                                        If Right(tSec, 1) = "]" Then
                                            tSec = Trim(Left(tSec, Len(tSec) - 1))
                                        End If
                                        tSectionNow = tSec
                                        lastSection = AddSection(tSec)
                                        DataAsLines &= Line & vbCrLf
                                    End If
                                ElseIf regexKeywert.Match(Line).Success AndAlso Not lastSection Is Nothing Then
                                    Dim zwkey As String = ""
                                    Dim zwValue As String = ""
                                    Dim PartCount As Integer = 0
                                    PartCount = Split(Line, "=").Length
                                    If PartCount = 2 Then
                                        reMatch = regexKeywert.Match(Line)
                                        zwkey = Trim(reMatch.Groups(1).Value)
                                        zwValue = Trim(reMatch.Groups(2).Value)
                                    Else
                                        zwkey = Trim(Split(Line, "=")(0))
                                        zwValue = Trim(Right(Line, Len(Line) - InStr(Line, "=")))
                                    End If
                                    With lastSection.AddKey(zwkey)
                                        .Value = zwValue
                                    End With
                                    DataAsLines &= Line & vbCrLf
                                ElseIf lastSection Is Nothing Then
                                Else
                                End If
                            End While
                            .Close()

                            ' Only section and key lines collected while parsing are pushed.
                            ' Comments, bare keys and blank lines do not go into the cached text.
                            If DoNotUseMemCache = False Then
                                If Trim(LCase(LastAddedMemcache)) = "" Or Trim(LCase(LastAddedMemcache)) <> Trim(LCase(DataAsLines)) Then
                                    Add2Memcache("MemFile", "Cache", PlainHelper.SecondsFromMidnight & "|" & Process.GetCurrentProcess.ProcessName & "|" & DataAsLines)
                                    LastAddedMemcache = DataAsLines
                                End If
                            End If
                            DebugSectionCount = m_sections.Count
                        End With
                        X = Nothing
                        Err.Clear()

                        If m_sections.Count > 0 Then
                            SetKeyValue("Selravio", "LastSecond", PlainHelper.SecondsFromMidnight)
                            HasData = True
                            DataChanged = False
                        End If
                    End If

                End If
            Catch ex As Exception
                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Solar\restart", True, True) = "1"
                PlainHelperThreadSafe.WriteEventLog4Solar("loadold: " & ex.Message, 324)
            End Try
            Err.Clear()
            Return HasData
        End Function

        Private Const Debugging As Boolean = False

        ''' <summary>
        ''' Loads lazily if needed and writes only when the model has changes. Exceptions from the
        ''' write are swallowed.
        ''' </summary>
        Public Sub Save(Optional ByVal sFileName As String = "")
            If FileLoaded = False Then Load()
            If FileLoaded = True Then
                If DataChanged = True Then


                    If sFileName = "" Then sFileName = LastFileName
                    If LastFileName = "" Then LastFileName = sFileName
                    Try
                        SaveTHREAD(sFileName)
                    Catch ex As Exception
                    End Try
                End If
            End If
        End Sub
        ''' <summary>
        ''' Guarded by SaveLock so overlapping saves on one object do not interleave. A model with
        ''' no sections is never written. It makes up to 50 rounds of two SaveOld attempts each, 199
        ''' ms apart, and stops at the first success.
        ''' </summary>
        Public Sub SaveTHREAD(Optional ByVal sFileName As String = "")
            On Error Resume Next
            If SaveLock = True Then Exit Sub
            SaveLock = True
            Dim iSaveTry As Integer = 0
            If sFileName = "" Then sFileName = LastFileName
            If LastFileName = "" Then LastFileName = sFileName
            If sFileName <> "" And FileLoaded = True And Sections.Count > 0 Then
                If LCase(Trim(sFileName)) = LCase(Trim(LastFileName)) Or DataChanged = True Then
                    For iSaveTry = 1 To 50 Step 1
                        Err.Clear()
                        If SaveOld(sFileName) = True Then
                            Exit For
                        Else
                            System.Threading.Thread.Sleep(199)
                            If SaveOld(sFileName) = True Then
                                Exit For
                            Else
                            End If
                        End If
                    Next
                End If
            End If
            SaveLock = False
            Err.Clear()


        End Sub
        Private Function SaveOld(Optional ByVal sFileName As String = "") As Boolean
            Dim DataAsLines As String = ""
            Dim tp As String = ""
            Err.Clear()
            Dim SaveSuccess As Boolean = False
            If Sections.Count = 0 Or FileLoaded = False Or DataChanged = False Then
                SaveSuccess = True
            End If
            If (Sections.Count > 0 And FileLoaded = True And DataChanged = True) Then
                If Err.Number = 0 Then
                    SetKeyValue("Selravio", "LastSecond", PlainHelper.SecondsFromMidnight)
                    'Save the file to a temp file and then copy it.
                    If sFileName = "" Then sFileName = LastFileName
                    Dim Attempt As Integer = 0

                    If DataChanged = False Then
                        SaveSuccess = True
                    Else
                        Dim tPfadFileK As String = PlainHelper.GUIDstr
                        tPfadFileK = Replace(tPfadFileK, " ", "")
                        tPfadFileK = Replace(tPfadFileK, "-", "")
                        Dim tPfadFileCopy As String = sFileName & "." & tPfadFileK
                        Try

                            ' CleanupFolder runs once per IniFile object. It removes temporary
                            ' save files from earlier runs that were not deleted.
                            CleanupFolder(tPfadFileCopy)
                            If InStr(sFileName, ":") > 0 And InStr(sFileName, "\") > 0 Then
                                Dim X As System.IO.StreamWriter = Nothing
                                For Attempt = 1 To 5 Step 1
                                    If Not X Is Nothing Then
                                        X = Nothing
                                    End If
                                    Err.Clear()
                                    X = New System.IO.StreamWriter(tPfadFileCopy, False, System.Text.Encoding.Default)
                                    If Not (X Is Nothing Or Err.Number <> 0) Then
                                        Exit For
                                    End If
                                    System.Threading.Thread.Sleep(199)
                                Next
                                If X Is Nothing Then
                                    Err.Clear()
                                    Exit Function
                                Else
                                    X.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
                                End If
                                Err.Clear()
                                For Each S As IniSection In Sections
                                    tp = ""
                                    tp = String.Format("[{0}]", S.Name)
                                    If tp <> "" Then
                                        DataAsLines &= tp & vbCrLf
                                        X.WriteLine(tp)
                                    End If
                                    For Each Key As IniSection.IniKey In S.Keys
                                        If Key.Value <> String.Empty Then
                                            tp = ""
                                            tp = String.Format("{0}={1}", Key.Name, Key.Value)
                                            If tp <> "" Then
                                                ' The pushed text collects key lines only when
                                                ' memory caching is active. Section header lines are
                                                ' always collected.
                                                If DoNotUseMemCache = False Then
                                                    DataAsLines &= tp & vbCrLf
                                                End If
                                                X.WriteLine(tp)
                                            End If
                                        End If
                                    Next
                                Next
                                X.Flush()
                                X.Close()


                                X = Nothing

                                If DoNotUseMemCache = False Then
                                    If Trim(LCase(LastAddedMemcache)) = "" Or Trim(LCase(LastAddedMemcache)) <> Trim(LCase(DataAsLines)) Then

                                        Add2Memcache("MemFile", "Cache", PlainHelper.SecondsFromMidnight & "|" & Process.GetCurrentProcess.ProcessName & "|" & DataAsLines)
                                        LastAddedMemcache = DataAsLines
                                    End If
                                End If

                                If System.IO.File.Exists(tPfadFileCopy) = True Then
                                    ' Writing to a temporary file first means the target is
                                    ' replaced by a single copy, not rewritten in place line by
                                    ' line.
                                    System.IO.File.Copy(tPfadFileCopy, sFileName, True)
                                    System.IO.File.Copy(sFileName, sFileName & ".backup", True)
                                    If System.IO.File.Exists(tPfadFileCopy) = True Then
                                        System.IO.File.Delete(tPfadFileCopy)
                                    End If
                                    If System.IO.File.Exists(sFileName) = True Then
                                        Dim fi As New IO.FileInfo(sFileName)
                                        If fi.Length > 5 Then
                                            DataChanged = False
                                            SaveSuccess = True
                                            RaiseEvent FileSaved(sFileName)
                                        End If
                                    End If
                                Else
                                    PlainHelperThreadSafe.WriteEventLog4Solar("File Does not exist :" & sFileName, 6000)
                                End If
                            End If
                        Catch ex As Exception
                            PlainHelperThreadSafe.WriteEventLog4Solar("Write exception" & ex.Message, 1000)
                            CleanupFolder(tPfadFileCopy)
                            If System.IO.File.Exists(tPfadFileCopy) = True Then
                                System.IO.File.Delete(tPfadFileCopy)
                            End If
                            SaveSuccess = False
                        End Try
                    End If
                Else
                    Err.Clear()
                End If
            Else
                Err.Clear()
            End If
            Err.Clear()
            Return SaveSuccess
        End Function
        ''' <summary>
        ''' Deletes stale temporary save files in the folder of FileInFolder, at most once per
        ''' object. A file qualifies when its path does not contain FileInFolder, its last extension
        ''' is 32 characters long, its name has more than one dot, and it was last accessed more
        ''' than 5 minutes ago. For example, "a.ini.&lt;32 characters&gt;" left 6 minutes ago is
        ''' deleted.
        ''' </summary>
        Private Sub CleanupFolder(ByRef FileInFolder As String)
            On Error Resume Next
            Dim tPfadFileCopy As String = FileInFolder
            Dim Countings As Integer = 0
            Dim Ext As String = ""
            Dim DotCount As Integer = 0
            Dim FilesCount As Long = 0

            If tPfadFileCopy = "" Then Exit Sub
            If FolderCleanUpDone = True Then Exit Sub
            If InStr(tPfadFileCopy, "\") > 0 And InStr(tPfadFileCopy, ".") > 0 Then
                Dim pfadVerz As String = ""
                Dim pfadDateiname As String = ""
                pfadDateiname = Split(tPfadFileCopy, "\")(UBound(Split(tPfadFileCopy, "\")))
                If pfadDateiname <> "" Then
                    If InStr(LCase(pfadDateiname), ".") > 0 Then
                        pfadVerz = Left(tPfadFileCopy, Len(tPfadFileCopy) - Len(pfadDateiname))
                        If System.IO.Directory.Exists(pfadVerz) = True Then
                            Dim Files() As String = System.IO.Directory.GetFiles(pfadVerz)
                            Err.Clear()
                            FilesCount = CLng(Files.Length)
                            If FilesCount > 0 Then
                                FolderCleanUpDone = True
                                If Err.Number = 0 Then
                                    For Each PF As String In Files
                                        If InStr(LCase(PF), LCase(FileInFolder)) = 0 Then
                                            Countings += 1
                                            Ext = LCase(Split(PF, ".")(UBound(Split(PF, "."))))
                                            pfadDateiname = Split(PF, "\")(UBound(Split(PF, "\")))

                                            If Ext.Length = 32 Then
                                                DotCount = Split(pfadDateiname, ".").Length - 1
                                                If DotCount > 1 Then
                                                    Dim n As New System.IO.FileInfo(PF)
                                                    Dim past As Date = n.LastAccessTime
                                                    Dim nowT = DateAndTime.Now
                                                    Dim dT As Long = Math.Abs(DateDiff(DateInterval.Minute, past, nowT))
                                                    If dT > 5 Then
                                                        System.IO.File.Delete(PF)
                                                    End If
                                                End If
                                            End If
                                            Select Case Countings
                                                Case Is > FilesCount
                                                    Exit For
                                            End Select
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Serializes the model into a new in-memory reader positioned at the start. Bare keys are
        ''' written as the name alone. The StreamWriter is left unclosed, because closing it would
        ''' also close the MemoryStream the returned reader uses.
        ''' </summary>
        Public ReadOnly Property [IniStream]() As System.IO.StreamReader
            Get
                On Error Resume Next
                Dim X As System.IO.MemoryStream
                X = New System.IO.MemoryStream()
                Dim sr As System.IO.StreamReader = Nothing
                Dim sw As New System.IO.StreamWriter(X)
                'Move to the Beginning of the stream
                sw.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)

                For Each S As IniSection In Sections
                    If Debugging Then Trace.WriteLine(String.Format("Writing Section: [{0}]", S.Name))
                    sw.WriteLine(String.Format("[{0}]", S.Name))
                    For Each Key As IniSection.IniKey In S.Keys
                        If Key.Value <> String.Empty Then
                            If Debugging Then Trace.WriteLine(String.Format("Writing Key: {0}={1}", Key.Name, Key.Value))
                            sw.WriteLine(String.Format("{0}={1}", Key.Name, Key.Value))
                        Else
                            If Debugging Then Trace.WriteLine(String.Format("Writing Key: {0}", Key.Name))
                            sw.WriteLine(String.Format("{0}", Key.Name))
                        End If
                    Next
                Next
                sw.Flush()
                sr = New System.IO.StreamReader(X)

                X.Seek(0, System.IO.SeekOrigin.Begin)
                sr.DiscardBufferedData()
                sr.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
                Return sr
                'No need to close the streams since the parent IniFile is still using the main stream
                Err.Clear()
            End Get
        End Property

        ''' <summary>
        ''' Returns the live Hashtable value collection. Enumeration order is unspecified, and the
        ''' collection reflects later additions and removals.
        ''' </summary>
        Public ReadOnly Property Sections() As System.Collections.ICollection
            Get
                On Error Resume Next
                If m_sections Is Nothing Then Load()
                Return m_sections.Values
            End Get
        End Property

        ''' <summary>
        ''' Returns "name&lt;Delimiter&gt;value" for each key in the section, trimmed and sorted
        ''' with the default string comparer. A key without a value yields "name&lt;Delimiter&gt;".
        ''' A missing or empty section name gives an empty array.
        ''' </summary>
        Public Function ValuePairs(ByVal Section As String, Optional ByVal Delimiter As String = "=") As String()
            On Error Resume Next
            Dim valueList(-1) As IniSection.IniKey
            Dim ArrOfKeys(-1) As String
            Dim Index As Integer = 0
            If m_sections Is Nothing Then Load()
            Array.Resize(valueList, 0)
            Array.Resize(ArrOfKeys, 0)
            If Section Is Nothing Then Section = ""
            If Section <> "" Then
                Dim sect As IniSection = GetSection(Section)
                If sect Is Nothing Then
                Else
                    If sect.Keys.Count > 0 Then
                        Array.Resize(valueList, sect.Keys.Count)
                        sect.m_keys.Values.CopyTo(valueList, 0)
                        Err.Clear()
                        If valueList.Length > 0 Then
                            Array.Resize(ArrOfKeys, valueList.Length)
                            For Index = LBound(valueList) To UBound(valueList)
                                ArrOfKeys(Index) = Trim(valueList(Index).GetName) & Delimiter & Trim(valueList(Index).GetValue)
                            Next
                        End If
                        Err.Clear()
                        If ArrOfKeys.Length > 0 Then
                            If Err.Number = 0 Then
                                Array.Sort(ArrOfKeys)
                            End If
                        End If
                    End If
                    sect = Nothing
                End If
            End If
            Err.Clear()
            Return ArrOfKeys
        End Function

        ''' <summary>
        ''' Returns the section's key names, sorted, despite the method's name. A missing section
        ''' gives an empty array.
        ''' </summary>
        Public Function Values(ByVal Section As String) As String()
            On Error Resume Next
            Dim valueList(-1) As String
            Array.Resize(valueList, 0)
            If m_sections Is Nothing Then Load()
            If Section Is Nothing Then Section = ""
            If Section <> "" Then
                Dim sect As IniSection = GetSection(Section)
                If sect Is Nothing Then
                Else
                    If sect.Keys.Count > 0 Then
                        Array.Resize(valueList, sect.Keys.Count)
                        sect.m_keys.Keys.CopyTo(valueList, 0)
                        Err.Clear()
                        If valueList.Length > 0 Then
                            If Err.Number = 0 Then
                                Array.Sort(valueList)
                            End If
                        End If
                    End If
                    sect = Nothing
                End If
            End If
            Err.Clear()
            Return valueList
        End Function

        Public ReadOnly Property SectionsARR() As String()
            Get
                On Error Resume Next
                Dim secs(-1) As String
                Array.Resize(secs, 0)
                Dim ind As Integer = 0

                If m_sections Is Nothing Then Load()
                If (m_sections.Count > 0) Then
                    Array.Resize(secs, m_sections.Count)
                    m_sections.Keys.CopyTo(secs, 0)
                    Array.Sort(secs)
                End If
                Err.Clear()
                Return secs
            End Get
        End Property
        ''' <summary>
        ''' Returns the existing section when the trimmed name matches case-insensitively, and
        ''' creates it otherwise. It always sets DataChanged and makes the section the cached
        ''' lastSection.
        ''' </summary>
        Public Function AddSection(ByVal sSection As String) As IniSection
            On Error Resume Next
            Dim section As IniSection = Nothing
            If m_sections Is Nothing Then Load()
            DataChanged = True
            sSection = sSection.Trim()
            If (m_sections.ContainsKey(sSection)) Then
                section = CType(m_sections(sSection), IniSection)
            Else
                section = New IniSection(Me, sSection)
                m_sections(sSection) = section
            End If

            lastSection = section
            Err.Clear()
            Return section
        End Function

        ''' <summary>
        ''' Removes the section found by name. It returns False when none exists, since the overload
        ''' receives Nothing.
        ''' </summary>
        Public Function RemoveSection(ByVal sSection As String) As Boolean
            On Error Resume Next
            If m_sections Is Nothing Then Load()
            DataChanged = True
            ClearCaches()
            sSection = sSection.Trim()
            Err.Clear()
            Return RemoveSection(GetSection(sSection))
        End Function
        Public Function RemoveSection(ByVal Section As IniSection) As Boolean

            If Not Section Is Nothing Then
                If m_sections Is Nothing Then Load()
                DataChanged = True
                Try
                    m_sections.Remove(Section.Name)
                    ClearCaches()
                    Return True
                Catch ex As Exception
                End Try
            End If
            Return False
        End Function
        ''' <summary>
        ''' Empties the model and marks it changed. Callers that load replace the whole content this
        ''' way unless they merge.
        ''' </summary>
        Public Function RemoveAllSections() As Boolean
            On Error Resume Next
            Dim Success As Boolean = False
            ClearCaches()
            DataChanged = True
            If m_sections Is Nothing Then
                m_sections = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
                Success = True
            Else
                If m_sections.Count > 0 Then
                    m_sections.Clear()
                End If
                Success = True
            End If
            Return Success
        End Function
        ''' <summary>
        ''' The fields below are one-entry lookup caches and load state. lastSection lets repeated
        ''' lookups in the same section skip the hashtable. LastFileName is the file loads and saves
        ''' fall back to. DataChanged gates every save.
        ''' </summary>
        Private lastSection As IniSection
        Private LastFileName As String = ""
        Private DataChanged As Boolean = False
        Private FileExistedOnOpen As Boolean = True
        ''' <summary>
        ''' Checks the cached section first by lowercase name, then the case-insensitive table. It
        ''' returns Nothing when no section matches.
        ''' </summary>
        Public Function GetSection(ByVal sSection As String) As IniSection
            On Error Resume Next
            sSection = sSection.Trim()
            If m_sections Is Nothing Then Load()
            If Not lastSection Is Nothing Then
                If LCase(Trim(lastSection.Name)) = LCase(Trim(sSection)) Then
                    Err.Clear()
                    Return lastSection
                End If
            End If

            If (m_sections.ContainsKey(sSection)) Then
                Err.Clear()
                Return CType(m_sections(sSection), IniSection)
            End If
            Err.Clear()
            Return Nothing
        End Function


        ''' <summary>
        ''' Returns a key's value, String.Empty when the section or key is missing, and Nothing for
        ''' a bare key that never got a value. A successful lookup refreshes both one-entry caches.
        ''' </summary>
        Public Function GetKeyValue(ByVal sSection As String, ByVal sKey As String) As String
            On Error Resume Next
            Dim section As IniSection = Nothing
            If m_sections Is Nothing Then Load()
            If section Is Nothing Then
                If lastSection Is Nothing Then

                Else
                    If LCase(lastSection.Name) = LCase(sSection) Then
                        section = lastSection
                    End If
                End If
            End If

            If section Is Nothing Then section = GetSection(sSection)

            If Not section Is Nothing Then
                Dim key As IniSection.IniKey = Nothing
                If Not lastKey Is Nothing Then
                    ' The cached key is reused only when the current section still maps that name
                    ' to the same object. A same-named key from another section is never returned.
                    If LCase(Trim(lastKey.Name)) = LCase(Trim(sKey)) And section.GetKey(sKey) Is lastKey Then
                        key = lastKey
                    Else
                        key = section.GetKey(sKey)
                    End If
                Else
                    key = section.GetKey(sKey)
                End If
                If Not key Is Nothing Then
                    lastKey = key
                    lastSection = section
                    Return key.Value
                Else
                    lastSection = section
                End If
            End If
            Err.Clear()
            Return String.Empty
        End Function
        Private lastKey As IniSection.IniKey
        ''' <summary>
        ''' Creates the section and key as needed and stores the value, with Nothing turned into "".
        ''' It always marks the model changed, even when the value is the same.
        ''' </summary>
        Public Function SetKeyValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String) As Boolean
            On Error Resume Next
            Dim section As IniSection = Nothing
            If sValue Is Nothing Then sValue = ""
            If m_sections Is Nothing Then Load()
            DataChanged = True
            If section Is Nothing Then
                If lastSection Is Nothing Then
                Else
                    If LCase(lastSection.Name) = LCase(sSection) Then
                        section = lastSection
                    End If
                End If
            End If

            If section Is Nothing Then section = GetSection(sSection)
            If section Is Nothing Then section = AddSection(sSection)

            If Not section Is Nothing Then
                Dim key As IniSection.IniKey = Nothing
                If Not lastKey Is Nothing Then
                    If LCase(Trim(lastKey.Name)) = LCase(Trim(sKey)) And section.GetKey(sKey) Is lastKey Then
                        key = lastKey
                    Else
                        key = section.AddKey(sKey)
                    End If
                Else
                    key = section.AddKey(sKey)
                End If
                If Not key Is Nothing Then
                    With key
                        .SetValue(sValue)
                    End With
                    Err.Clear()
                    lastSection = section
                    Return True
                End If
            End If
            Err.Clear()
            Return False
        End Function

        ''' <summary>
        ''' Keys are "&lt;lowercased file&gt;@=@&lt;section&gt;@=@&lt;key&gt;", with the file
        ''' defaulting to LastFileName. A blank value first overwrites the entry with "" and then
        ''' releases this process's handle to it.
        ''' </summary>
        Public Sub Add2Memcache(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, Optional ByVal sFileName As String = "")
            On Error Resume Next
            If DoNotUseMemCache = False Then
                Dim tsFileName As String = sFileName
                If Trim(Replace(tsFileName, " ", "")) = "" Then
                    tsFileName = LastFileName
                End If
                If Memcache Is Nothing Or Trim(tsFileName) = "" Then
                Else
                    If sSection <> "" Then
                        If sKey <> "" Then
                            If Trim(sValue) <> "" Then
                                Memcache.Assign(Trim(LCase(tsFileName)) & "@=@" & LCase(sSection) & "@=@" & LCase(sKey), sValue)
                                Err.Clear()
                            Else
                                Memcache.Assign(Trim(LCase(tsFileName)) & "@=@" & LCase(sSection) & "@=@" & LCase(sKey), "")
                                Memcache.Remove(Trim(LCase(tsFileName)) & "@=@" & LCase(sSection) & "@=@" & LCase(sKey))
                            End If
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Sub
        ''' <summary>
        ''' Returns "" when caching is off, no cache or file name is available, or the read fails.
        ''' Failures include the key having no mapping anywhere.
        ''' </summary>
        Public Function GetFromMemCache(ByVal sSection As String, ByVal sKey As String, Optional ByVal sFileName As String = "") As String
            On Error Resume Next
            Dim rec As String = ""
            If DoNotUseMemCache = False Then
                Dim tsFileName As String = sFileName
                If Trim(Replace(tsFileName, " ", "")) = "" Then
                    tsFileName = LastFileName
                End If
                If Memcache Is Nothing Or Trim(tsFileName) = "" Then
                Else
                    rec = Memcache.Contents(Trim(LCase(tsFileName)) & "@=@" & LCase(sSection) & "@=@" & LCase(sKey))
                    Err.Clear()
                End If
            End If
            Return rec
        End Function
        ''' <summary>
        ''' Renames through IniSection.SetName, which refuses blank names and names already used by
        ''' another section.
        ''' </summary>
        Public Function RenameSection(ByVal sSection As String, ByVal sNewSection As String) As Boolean
            On Error Resume Next
            Dim Success As Boolean = False
            If m_sections Is Nothing Then Load()
            Dim section As IniSection = GetSection(sSection)
            If Not section Is Nothing Then
                DataChanged = True
                Success = section.SetName(sNewSection)
            End If
            Err.Clear()
            ClearCaches()
            Return Success
        End Function
        ''' <summary>
        ''' Renames through IniKey.SetName. It returns False when the section or key is missing, the
        ''' new name is blank, or the name is taken.
        ''' </summary>
        Public Function RenameKey(ByVal sSection As String, ByVal sKey As String, ByVal sNewKey As String) As Boolean
            On Error Resume Next
            If sNewKey Is Nothing Then sNewKey = ""
            If m_sections Is Nothing Then Load()
            Dim section As IniSection = GetSection(sSection)
            If Not section Is Nothing Then
                DataChanged = True
                Dim key As IniSection.IniKey = section.GetKey(sKey)
                If Not key Is Nothing Then
                    Err.Clear()
                    Return key.SetName(sNewKey)
                End If
            End If
            ClearCaches()
            Err.Clear()
            Return False
        End Function

        ''' <summary>
        ''' Removes a key from a section. It returns False when the section or key does not exist.
        ''' </summary>
        Public Function RemoveKey(ByVal sSection As String, ByVal sKey As String) As Boolean
            On Error Resume Next
            If m_sections Is Nothing Then Load()
            Dim section As IniSection = GetSection(sSection)
            If Not section Is Nothing Then
                DataChanged = True
                ClearCaches()
                Err.Clear()
                Return section.RemoveKey(sKey)
            End If
            ClearCaches()
            Err.Clear()
            Return False
        End Function

        ''' <summary>
        ''' Section table keyed by trimmed name with InvariantCultureIgnoreCase comparison, so
        ''' "Main" and "MAIN" are the same section.
        ''' </summary>
        Private m_sections As Hashtable
        ''' <summary>
        ''' One section. Its keys live in a case-insensitive Hashtable that IniFile also reads
        ''' directly for listing and renaming.
        ''' </summary>
        Public Class IniSection
            Private m_pIniFile As IniFile
            Private m_sSection As String
            Public m_keys As Hashtable

            Protected Friend Sub New(ByVal parent As IniFile, ByVal sSection As String)
                On Error Resume Next
                m_pIniFile = parent
                m_sSection = sSection
                m_keys = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
                Err.Clear()
            End Sub

            Public ReadOnly Property Keys() As System.Collections.ICollection
                Get
                    On Error Resume Next
                    Return m_keys.Values
                End Get
            End Property

            Public ReadOnly Property Name() As String
                Get
                    On Error Resume Next
                    Return m_sSection
                End Get
            End Property

            ''' <summary>
            ''' Returns the existing key when the trimmed name matches case-insensitively, and
            ''' creates it otherwise. A blank name returns Nothing.
            ''' </summary>
            Public Function AddKey(ByVal sKey As String) As IniKey
                On Error Resume Next
                sKey = sKey.Trim()
                Dim key As IniKey = Nothing
                If sKey.Length = 0 Then Err.Clear() : Return key
                If (m_keys.ContainsKey(sKey)) Then
                    key = CType(m_keys(sKey), IniKey)
                Else
                    key = New IniKey(Me, sKey)
                    m_keys(sKey) = key
                End If
                Err.Clear()
                Return key
            End Function

            Public Function RemoveKey(ByVal sKey As String) As Boolean
                On Error Resume Next
                Return RemoveKey(GetKey(sKey))
            End Function

            Public Function RemoveKey(ByVal Key As IniKey) As Boolean
                If Not Key Is Nothing Then
                    Try
                        m_keys.Remove(Key.Name)
                        Return True
                    Catch ex As Exception
                        Trace.WriteLine(ex.Message)
                    End Try
                End If
                Return False
            End Function
            Public Function RemoveAllKeys() As Boolean
                On Error Resume Next
                m_keys.Clear()
                Return (m_keys.Count = 0)
            End Function
            Public Function GetKey(ByVal sKey As String) As IniKey
                On Error Resume Next
                sKey = sKey.Trim()
                If m_keys.ContainsKey(sKey) Then Err.Clear() : Return CType(m_keys(sKey), IniKey)
                Err.Clear()
                Return Nothing
            End Function

            ''' <summary>
            ''' Re-files the section under its new trimmed name. A case-only rename such as "abc" to
            ''' "ABC" is allowed, because the lookup finds this same section. The entry is then
            ''' removed and re-added with the new spelling.
            ''' </summary>
            Public Function SetName(ByVal sSection As String) As Boolean
                sSection = sSection.Trim()
                If sSection.Length = 0 Then Return False
                Dim Section As IniSection = m_pIniFile.GetSection(sSection)
                If (Not Section Is Me) AndAlso (Not Section Is Nothing) Then Return False
                Try
                    m_pIniFile.m_sections.Remove(m_sSection)
                    m_pIniFile.m_sections(sSection) = Me
                    m_sSection = sSection
                    Return True
                Catch ex As Exception
                End Try
                Return False
            End Function

            Public Function GetName() As String
                On Error Resume Next
                Return m_sSection
            End Function

            ''' <summary>
            ''' One key and its value, with a link back to its section for renaming.
            ''' </summary>
            Public Class IniKey
                Private m_sKey As String
                Private m_sValue As String
                Private m_section As IniSection

                Protected Friend Sub New(ByVal parent As IniSection, ByVal sKey As String)
                    On Error Resume Next
                    m_section = parent
                    m_sKey = sKey
                    Err.Clear()
                End Sub

                Public ReadOnly Property Name() As String
                    Get
                        On Error Resume Next
                        Return m_sKey
                    End Get
                End Property
                ''' <summary>
                ''' The property stores Nothing as given, while SetValue turns Nothing into "". Bare
                ''' keys from parsing therefore keep a Nothing value.
                ''' </summary>
                Public Property Value() As String
                    Get
                        On Error Resume Next
                        Return m_sValue
                    End Get
                    Set(ByVal value As String)
                        On Error Resume Next
                        m_sValue = value
                    End Set
                End Property
                Public Sub SetValue(ByVal sValue As String)
                    On Error Resume Next
                    If (sValue Is Nothing) Then sValue = ""
                    m_sValue = sValue
                End Sub

                Public Function GetValue() As String
                    On Error Resume Next
                    Return m_sValue
                End Function
                ''' <summary>
                ''' Re-files the key in its section under the new trimmed name. It refuses blank
                ''' names and names held by another key.
                ''' </summary>
                Public Function SetName(ByVal sKey As String) As Boolean
                    sKey = sKey.Trim()
                    If sKey.Length = 0 Then Return False
                    Dim key As IniKey = m_section.GetKey(sKey)
                    If (Not key Is Me) AndAlso (Not key Is Nothing) Then Return False
                    Try
                        m_section.m_keys.Remove(m_sKey)
                        m_section.m_keys(sKey) = Me
                        m_sKey = sKey
                        Return True
                    Catch ex As Exception
                        Trace.WriteLine(ex.Message)
                    End Try
                    Return False
                End Function

                Public Function GetName() As String
                    On Error Resume Next
                    Return m_sKey
                End Function
            End Class
        End Class
    End Class


    ''' <summary>
    ''' Constants, structures and P/Invoke declarations used by Win32Mutex and Win32Cache to create
    ''' named mutexes and page-file-backed shared memory.
    ''' </summary>
    Friend Class ApiHelper
        Friend Const PAGE_READWRITE As Integer = 4
        Friend Const SECURITY_WORLD_RID As Int32 = &H0
        Friend Const ACL_REVISION As Byte = 2
        Friend Const WRITE_DAC As Int32 = &H40000
        Friend Const WRITE_OWNER As Int32 = &H80000
        Friend Const GENERIC_ALL As Int32 = &H10000000
        Friend Const SECURITY_DESCRIPTOR_REVISION As Int32 = 1
        Friend Const SYNCHRONIZE As Int32 = &H100000
        Friend Const STANDARD_RIGHTS_REQUIRED As Int32 = &HF0000
        Friend Const MUTANT_QUERY_STATE As Int32 = &H1
        Friend Const MUTEX_ALL_ACCESS As Int32 = &H1F0001
        Friend Const MUTEX_MODIFY_STATE As Int32 = &H1
        Friend Const STATUS_ABANDONED_WAIT_0 As Int32 = &H80
        Friend Const STATUS_WAIT_0 As Int32 = &H0
        Friend Const WAIT_TIMEOUT As Int32 = &H102
        Friend Const WAIT_ABANDONED As Int32 = &H80
        Friend Const WAIT_OBJECT_0 As Int32 = &H0
        ''' <summary>
        ''' As an Int32 this is -1, the value WaitForSingleObject treats as wait forever.
        ''' </summary>
        Friend Const INFINITE As Int32 = &HFFFFFFFF


        '  ----- Security attributes --------------------
        <StructLayout(LayoutKind.Sequential)> Friend Structure ACL
            Friend AclRevision As Byte
            Friend Sbz1 As Byte
            Friend AclSize As Short
            Friend AceCount As Short
            Friend Sbz2 As Short
        End Structure

        <StructLayout(LayoutKind.Sequential)> Friend Structure ACE_HEADER
            Friend AceStructure As Byte
            Friend AceFlags As Byte
            Friend AceSize As Short
        End Structure

        <StructLayout(LayoutKind.Sequential)> Friend Structure ACCESS_ALLOWED_ACE
            Friend Header As ACE_HEADER
            Friend Mask As Int32
            Friend SidStart As Int32
        End Structure

        <StructLayout(LayoutKind.Sequential)> Friend Structure ACCESS_DENIED_ACE
            Friend Header As ACE_HEADER
            Friend Mask As Int32
            Friend SidStart As Int32
        End Structure

        <StructLayout(LayoutKind.Sequential)> Friend Structure SECURITY_DESCRIPTOR
            Friend Revision As Byte
            Friend Sbz1 As Byte
            Friend Control As Int32
            Friend Owner As Int32
            Friend Group As Int32
            Friend Sacl As ACL
            Friend Dacl As ACL
        End Structure

        <StructLayout(LayoutKind.Sequential)> Friend Structure SID_IDENTIFIER_AUTHORITY
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6, ArraySubType:=UnmanagedType.U1)> Friend Value() As Byte
        End Structure

        <StructLayout(LayoutKind.Sequential)> Friend Structure SECURITY_ATTRIBUTES
            Friend nLength As Int32
            Friend lpSecurityDescriptor As IntPtr
            Friend bInheritHandle As Int32
        End Structure


        <DllImport("advapi32.dll", ExactSpelling:=True, SetLastError:=True)> Friend Overloads Shared _
               Function InitializeSecurityDescriptor(ByRef pSecurityDescriptor As _
               SECURITY_DESCRIPTOR, ByVal dwRevision As Int32) As Int32
        End Function

        <DllImport("advapi32.dll", ExactSpelling:=True, SetLastError:=True)> Friend Overloads Shared _
        Function SetSecurityDescriptorDacl(ByRef pSecurityDescriptor As SECURITY_DESCRIPTOR, ByVal bDaclPresent As Int32, _
            ByVal pDacl As IntPtr, ByVal bDaclDefaulted As Int32) As Int32
        End Function

        <DllImport("advapi32.dll", ExactSpelling:=True, SetLastError:=True)> Friend Overloads Shared _
        Function AllocateAndInitializeSid(ByRef pIdentifierAuthority As SID_IDENTIFIER_AUTHORITY, _
            ByVal nSubAuthorityCount As Byte, ByVal nSubAuthority0 As Int32, ByVal nSubAuthority1 As Int32, _
               ByVal nSubAuthority2 As Int32, ByVal nSubAuthority3 As Int32, ByVal nSubAuthority4 As Int32, _
               ByVal nSubAuthority5 As Int32, ByVal nSubAuthority6 As Int32, ByVal nSubAuthority7 As Int32, _
               ByRef lpPSid As IntPtr) As Int32
        End Function

        <DllImport("advapi32.dll", ExactSpelling:=True, SetLastError:=True)> Friend Overloads Shared _
        Function GetLengthSid(ByRef pSid As IntPtr) As Int32
        End Function

        <DllImport("advapi32.dll", ExactSpelling:=True, SetLastError:=True)> Friend Overloads Shared _
          Function IsValidSid(ByVal pSid As IntPtr) As Int32
        End Function

        <DllImport("advapi32.dll", ExactSpelling:=True, SetLastError:=True)> Friend Overloads Shared _
          Function InitializeAcl(ByRef pAcl As Byte, ByVal nAclLength As Int32, ByVal dwAclRevision As Int32) As Int32
        End Function

        <DllImport("advapi32.dll", ExactSpelling:=True, SetLastError:=True)> Friend Overloads Shared _
       Function AddAccessDeniedAce(ByRef pAcl As Byte, ByVal dwAceRevision As Int32, _
       ByVal AccessMask As Int32, ByVal pSid As IntPtr) As Int32
        End Function

        <DllImport("advapi32.dll", ExactSpelling:=True, SetLastError:=True)> Friend Overloads Shared _
         Function AddAccessAllowedAce(ByRef pAcl As Byte, ByVal dwAceRevision As Int32, _
         ByVal AccessMask As Int32, ByVal pSid As IntPtr) As Int32
        End Function

        <DllImport("kernel32", EntryPoint:="CreateMutexA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Friend Overloads Shared _
      Function CreateMutex(ByRef lpMutexAttributes As SECURITY_ATTRIBUTES, ByVal bInitialOwner As Integer, _
                           ByVal lpName As String) As Integer
        End Function

        <DllImport("advapi32.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Friend Overloads Shared _
        Sub FreeSid(ByRef pSid As IntPtr)
        End Sub
        <DllImport("advapi32.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Friend Overloads Shared _
        Function GetSidIdentifierAuthority(ByRef pSid As IntPtr) As IntPtr
        End Function


        <DllImport("kernel32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Friend Shared _
          Function ReleaseMutex(ByVal hMutex As Integer) As Integer
        End Function
        <DllImport("kernel32", EntryPoint:="OpenMutexA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
        Friend Overloads Shared Function OpenMutex(ByVal dwDesiredAccess As Integer, _
                                                   ByVal bInheritHandle As Integer, _
                                                   ByVal lpName As String) As Integer
        End Function
        <DllImport("kernel32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
        Friend Overloads Shared Function WaitForSingleObject(ByVal hHandle As Integer, _
                                                             ByVal dwMilliseconds As Integer) As Integer
        End Function

        <DllImport("kernel32", EntryPoint:="CreateFileMappingA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Shared Function CreateFileMapping( _
        ByVal hFile As IntPtr, ByRef lpFileMappigAttributes As SECURITY_ATTRIBUTES, ByVal flProtect As Integer, ByVal dwMaximumSizeHigh As Integer, _
        ByVal dwMaximumSizeLow As Integer, ByVal lpName As String) As Integer
        End Function

        <DllImport("kernel32", EntryPoint:="OpenFileMappingA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Shared Function OpenFileMapping( _
        ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal lpName As String) As Integer
        End Function

        <DllImport("kernel32", CharSet:=CharSet.Auto, SetLastError:=True)> Public Shared Function MapViewOfFile( _
        ByVal hFileMappingObject As Integer, ByVal dwDesiredAccess As Integer, ByVal dwFileOffsetHigh As Integer, _
        ByVal dwFileOffsetLow As Integer, ByVal dwNumberOfBytesToMap As Integer) As IntPtr
        End Function

        <DllImport("kernel32")> Friend Shared Function UnmapViewOfFile(ByVal lpBaseAddress As IntPtr) As Boolean
        End Function

        <DllImport("kernel32", SetLastError:=True)> Friend Shared Function CloseHandle(ByVal hFile As IntPtr) As Boolean
        End Function

        <DllImport("kernel32")> Private Shared Function FormatMessage(ByVal dwFlags As Int32, ByVal lpSource As IntPtr, _
          ByVal dwMessageId As Int32, ByVal dwLanguageId As Int32, _
          ByVal lpBuffer As System.Text.StringBuilder, ByVal nSize As Int32, _
          ByVal Arguments As IntPtr) As Int32
        End Function

        Private Const FORMAT_MESSAGE_FROM_SYSTEM As Int32 = &H1000

        ''' <summary>
        ''' Pins the object only long enough to read its address and frees the pin before returning.
        ''' The number says where the object was at that moment.
        ''' </summary>
        Friend Shared Function VarPtr(ByVal o As Object) As Int32
            Dim h As GCHandle = GCHandle.Alloc(o, GCHandleType.Pinned)
            Dim a As IntPtr = h.AddrOfPinnedObject()
            Dim i As Int32 = a.ToInt32()
            h.Free()
            Return i
        End Function
        ''' <summary>
        ''' FormatMessage returns the number of characters written, so ToString(0, dw) drops the
        ''' unused capacity. The text usually ends with the line break the system message carries.
        ''' </summary>
        Friend Shared Function GetWin32ErrorMessage(ByVal lcError As Integer) As String
            Dim sb As New System.Text.StringBuilder(1024)
            Dim dw As Integer = FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM, IntPtr.Zero, lcError, 0, sb, 1024, IntPtr.Zero)
            Return (sb.ToString(0, dw))
        End Function
    End Class


    ''' <summary>
    ''' Named kernel mutex, shared across processes by name. Wait creates or opens it and blocks
    ''' until owned, Release gives up ownership, and Close releases the handle. Win32Cache makes a
    ''' new instance for each call.
    ''' </summary>
    Friend NotInheritable Class Win32Mutex
        Implements IDisposable
        Private mMutex As Int32 = 0
        Private mName As String = ""

        Public Sub New(ByVal lcName As String)
            mName = lcName
        End Sub

        ''' <summary>
        ''' CreateMutex opens the existing object when another process already created one with this
        ''' name, so every caller using the name contends for the same mutex.
        ''' </summary>
        Private Sub Create()
            Dim ptr As New IntPtr

            Dim sd As ApiHelper.SECURITY_DESCRIPTOR

            Dim dwErr As Int32

            '
            ' Initialize a security descriptor.
            '
            dwErr = ApiHelper.InitializeSecurityDescriptor(sd, ApiHelper.SECURITY_DESCRIPTOR_REVISION)

            If dwErr = 0 Then
                Throw New System.Exception("InitializeSecurityDescriptor failed: " & ApiHelper.GetWin32ErrorMessage(Marshal.GetLastWin32Error))
            End If

            '
            ' Leave the DACL out, so the mutex gets the default DACL of this user's token.
            '
            dwErr = ApiHelper.SetSecurityDescriptorDacl(sd, 0, IntPtr.Zero, 0)

            If dwErr = 0 Then
                Throw New System.Exception("SetSecurityDescriptorDacl failed: " & ApiHelper.GetWin32ErrorMessage(Marshal.GetLastWin32Error))
            End If

            '
            ' Create the mutex.
            '
            Dim sa As New ApiHelper.SECURITY_ATTRIBUTES
            sa.nLength = Marshal.SizeOf(sa)
            sa.bInheritHandle = 0
            ' The descriptor is pinned so its address stays valid while CreateMutex reads it, and
            ' it is unpinned right after.
            Dim gch As GCHandle = GCHandle.Alloc(sd, GCHandleType.Pinned)
            sa.lpSecurityDescriptor = gch.AddrOfPinnedObject()
            mMutex = ApiHelper.CreateMutex(sa, 0, mName)
            gch.Free()
            If mMutex = 0 Then
                Throw New System.Exception("CreateMutex failed: " & Marshal.GetLastWin32Error().ToString())
            End If
        End Sub
        ''' <summary>
        ''' Blocks without a time limit. Any result other than WAIT_OBJECT_0, including an abandoned
        ''' mutex, is turned into an exception.
        ''' </summary>
        Public Sub Wait()
            Create()
            '
            ' Wait on the mutex.
            '
            Dim dw As Integer = ApiHelper.WaitForSingleObject(mMutex, ApiHelper.INFINITE)
            Select Case dw
                Case ApiHelper.WAIT_OBJECT_0
                    Exit Sub

                Case ApiHelper.WAIT_TIMEOUT
                    Throw New System.Exception("Timed out waiting for mutex-ownership.")

                Case ApiHelper.WAIT_ABANDONED
                    Throw New System.Exception("WAIT_ABANDONED returned by WaitForSingleObject")

                Case Else
                    Throw New System.Exception("Unexpected result returned by WaitForSingleObject")
            End Select
        End Sub
        ''' <summary>
        ''' Gives up ownership but keeps the handle, so Close must still be called to close it.
        ''' </summary>
        Public Sub Release()

            If mMutex <> 0 Then
                If ApiHelper.ReleaseMutex(mMutex) = 0 Then
                    Throw New System.Exception("ReleaseMutex failed: " & Marshal.GetLastWin32Error().ToString())
                End If
                ' The handle is kept, so Close still closes it.
            End If
        End Sub
        ''' <summary>
        ''' SyncLock on the instance keeps two disposals from closing the same handle twice. Zeroing
        ''' mMutex makes later calls do nothing.
        ''' </summary>
        Private Sub Dispose(ByVal lcDisposing As Boolean)
            SyncLock Me
                '
                ' Close the mutex handle.
                '
                If mMutex <> 0 Then
                    Dim ptr As New IntPtr(mMutex)
                    ApiHelper.CloseHandle(ptr)
                    mMutex = 0
                End If
            End SyncLock
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            GC.SuppressFinalize(Me)
            Dispose(True)
        End Sub
        Public Sub Close()
            Dispose()
        End Sub
    End Class
    ''' <summary>
    ''' Cross-process key/value store. Each key gets a page-file-backed named memory mapping that
    ''' holds a 4-byte length followed by the BinaryFormatter bytes of the value, plus a named mutex
    ''' with a related name that serialises access. m_objCache keeps this instance's mapping
    ''' handles, which keep the data in place while they are open.
    ''' </summary>
    Public NotInheritable Class Win32Cache
        Implements IDisposable
        Private m_strCacheName As String = ""
        Private m_objCache As New Hashtable

        Public Sub New(ByVal lcCacheName As String)
            m_strCacheName = lcCacheName
        End Sub

        Private Sub FormatLKEY(ByRef lcKey As String)
            If (Equals(lcKey, Nothing)) OrElse (lcKey.Length = 0) Then
                Throw New ArgumentNullException("lcKey is null or empty.")
            End If
            lcKey = Trim(Replace(lcKey, "@", ""))
            lcKey = Replace(lcKey, "=", "")
            lcKey = Replace(lcKey, "\", "")
            lcKey = Trim(Replace(lcKey, ":", ""))
            lcKey = lcKey.Trim
        End Sub
        ''' <summary>
        ''' Rejects Nothing, empty and over-long keys. The trimmed copy is local, so only its length
        ''' is checked here.
        ''' </summary>
        Private Sub ValidateKey(ByVal lcKey As String)
            If (Equals(lcKey, Nothing)) OrElse (lcKey.Length = 0) Then
                Throw New ArgumentNullException("lcKey is null or empty.")
            End If
            lcKey = lcKey.Trim
            If lcKey.Length > 100 Then
                Throw New ArgumentException("lcKey is too long.")
            End If
        End Sub

        ''' <summary>
        ''' Stores a value under a key. The value is serialized, the key's mutex is taken, and any
        ''' mapping this instance made earlier for the key is released. A mapping of length plus 4
        ''' bytes is created, and the length prefix and data are written into it. Failures are
        ''' rethrown, and the view, mutex and stream are released in all cases.
        ''' </summary>
        Public Sub Assign(ByVal lcKey As String, ByVal lcData As Object)
            Dim ms As System.IO.MemoryStream = Nothing
            Dim bf As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = Nothing
            Dim m2 As Win32Mutex = Nothing
            '
            ' Ensure that the key is valid.
            '
            Dim hnd As Integer = 0
            FormatLKEY(lcKey)
            ValidateKey(lcKey)
            If Equals(lcData, Nothing) Then
                Throw New ArgumentNullException("lcData is null.")
            End If

            Dim ptr3 As IntPtr
            Try


                '
                ' Serialize the object.
                '
                ms = New System.IO.MemoryStream
                bf = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                bf.Serialize(ms, lcData)
                ms.Seek(0, IO.SeekOrigin.Begin)

                '
                ' Create the wait handle.
                '
                m2 = New Win32Mutex(GetMutexHandleName(lcKey))
                m2.Wait()
                '
                ' Variable declarations.
                '
                Dim sd As ApiHelper.SECURITY_DESCRIPTOR

                Dim dwErr As Int32
                Dim ptr2 As New IntPtr

                Dim mapName As String

                mapName = GetFileMappingName(lcKey)
                ' Remove takes the same named mutex this thread already owns. A Windows mutex
                ' counts repeated waits by its owning thread, so this does not deadlock.
                If m_objCache.ContainsKey(mapName) = True Then
                    Me.Remove(lcKey)
                End If
                '
                ' Initialize a security descriptor.
                '
                dwErr = ApiHelper.InitializeSecurityDescriptor(sd, ApiHelper.SECURITY_DESCRIPTOR_REVISION)

                If dwErr = 0 Then
                    Throw New System.Exception("InitializeSecurityDescriptor failed: " & ApiHelper.GetWin32ErrorMessage(Marshal.GetLastWin32Error))
                End If

                '
                ' Leave the DACL out, so the mapping gets the default DACL of this user's token.
                '
                dwErr = ApiHelper.SetSecurityDescriptorDacl(sd, 0, IntPtr.Zero, 0)

                If dwErr = 0 Then
                    Throw New System.Exception("SetSecurityDescriptorDacl failed: " & ApiHelper.GetWin32ErrorMessage(Marshal.GetLastWin32Error))
                End If

                '
                ' Create the file mapping.
                '
                Dim sa As New ApiHelper.SECURITY_ATTRIBUTES
                sa.nLength = Marshal.SizeOf(sa)
                sa.bInheritHandle = 0
                Dim gch As GCHandle = GCHandle.Alloc(sd, GCHandleType.Pinned)
                sa.lpSecurityDescriptor = gch.AddrOfPinnedObject()
                ' A file handle of -1 asks CreateFileMapping for memory backed by the paging file
                ' instead of a disk file.
                ptr2 = New IntPtr(-1)
                hnd = ApiHelper.CreateFileMapping(ptr2, sa, ApiHelper.PAGE_READWRITE, 0, ms.Length + 4, mapName)
                gch.Free()

                If hnd = 0 Then
                    Throw New System.IO.IOException("CreateFileMapping failed: " & ApiHelper.GetWin32ErrorMessage(Marshal.GetLastWin32Error))
                End If
                '
                ' Add the cache to the index.
                '
                m_objCache(mapName) = hnd

                '
                ' Create a view of the file and write the data.
                '
                ptr3 = ApiHelper.MapViewOfFile(hnd, Win32FileMapAccess.FILE_MAP_ALL_ACCESS, 0, 0, CInt(ms.Length) + 4)

                If ptr3.Equals(IntPtr.Zero) Then
                    Throw New System.IO.IOException("MapViewOfFile failed: " & ApiHelper.GetWin32ErrorMessage(Marshal.GetLastWin32Error))
                End If

                '
                ' Write the data.
                '
                Marshal.WriteInt32(ptr3, 0, CInt(ms.Length))
                Dim iPos As Integer = 4
                Dim buffer(1023) As Byte
                Dim len As Integer
                ' The data is copied in 1024-byte chunks until a short read. For example, 2500
                ' bytes go as 1024, 1024 and 452. An exact multiple of 1024 ends after one extra
                ' read that returns 0.
                Do
                    len = ms.Read(buffer, 0, buffer.Length)
                    If len > 0 Then
                        Marshal.Copy(buffer, 0, CType(ptr3.ToInt32 + iPos, System.IntPtr), len)
                        iPos += len
                    End If
                Loop While len = buffer.Length
            Catch exc As Exception
                ' The caller must learn that nothing was stored.
                Throw
            Finally
                If Not ptr3.Equals(IntPtr.Zero) Then
                    ApiHelper.UnmapViewOfFile(ptr3)
                End If
                If Not m2 Is Nothing Then
                    m2.Release()
                    m2.Close()
                End If
                If Not ms Is Nothing Then
                    ms.Close()
                End If
            End Try
        End Sub
        ''' <summary>
        ''' Reads a value stored by any process under the key. With the key's mutex held, it maps 4
        ''' bytes to read the size, closes them, then maps size plus 4 bytes and copies the data.
        ''' The bytes are checked with IsSerializedString and then deserialized. A stored size of 0
        ''' returns Nothing. A missing mapping throws an IOException.
        ''' </summary>
        Public Function Contents(ByVal lcKey As String) As Object
            Dim m2 As Win32Mutex = Nothing

            '
            ' Ensure that the key is valid.
            '
            FormatLKEY(lcKey)
            ValidateKey(lcKey)
            '
            ' Wait on the mutex.
            '
            m2 = New Win32Mutex(GetMutexHandleName(lcKey))

            Try
                m2.Wait()

                '
                ' Variable declarations.
                '
                Dim hnd As Integer
                Dim mapName As String

                '
                ' Get the file mapping.
                '
                mapName = GetFileMappingName(lcKey)
                hnd = ApiHelper.OpenFileMapping(Win32FileMapAccess.FILE_MAP_READ, 0, mapName)

                If hnd <= 0 Then
                    Throw New System.IO.IOException("No cache named " & lcKey & " was found: " & ApiHelper.GetWin32ErrorMessage(Marshal.GetLastWin32Error))
                End If

                '
                ' First get the size of the data stored in the mapped memory region.
                '
                Dim br As System.IO.BinaryReader = Nothing
                Dim iSizeBuf As Integer = 0
                Dim ptr2 As IntPtr

                Try
                    ptr2 = ApiHelper.MapViewOfFile(hnd, Win32FileMapAccess.FILE_MAP_READ, 0, 0, 4)

                    If ptr2.Equals(IntPtr.Zero) Then
                        Throw New System.IO.IOException("MapViewOfFailed failed: " & ApiHelper.GetWin32ErrorMessage(Marshal.GetLastWin32Error))
                    End If
                    iSizeBuf = Marshal.ReadInt32(ptr2)
                Finally
                    If Not br Is Nothing Then
                        br.Close()
                    End If
                    Dim ptr As New IntPtr(hnd)
                    ApiHelper.CloseHandle(ptr)
                    If Not ptr2.Equals(IntPtr.Zero) Then
                        ApiHelper.UnmapViewOfFile(ptr2)
                    End If
                End Try

                If iSizeBuf = 0 Then Return Nothing

                '
                ' Open the file mapping by length.
                '
                mapName = GetFileMappingName(lcKey)
                hnd = ApiHelper.OpenFileMapping(Win32FileMapAccess.FILE_MAP_READ, 0, mapName)

                If hnd <= 0 Then
                    Throw New System.IO.IOException("OpenFileMapping failed: " & ApiHelper.GetWin32ErrorMessage(Marshal.GetLastWin32Error))
                End If
                '
                ' Map a view of the file.
                '
                Try
                    ptr2 = ApiHelper.MapViewOfFile(hnd, Win32FileMapAccess.FILE_MAP_READ, 0, 0, iSizeBuf + 4)
                    If ptr2.Equals(IntPtr.Zero) Then
                        Dim err As Integer = Marshal.GetLastWin32Error()
                        Throw New System.IO.IOException(err.ToString)
                    End If
                    '
                    ' Read the data.
                    '
                    Dim buffer(iSizeBuf) As Byte
                    Dim ptr4 As New IntPtr(ptr2.ToInt32 + 4)
                    Marshal.Copy(ptr4, buffer, 0, iSizeBuf)
                    ' Data that does not have the expected shape raises SerializationException
                    ' before the BinaryFormatter reads it.
                    If Not IsSerializedString(buffer, iSizeBuf) Then
                        Throw New System.Runtime.Serialization.SerializationException("Unexpected content in cache " & lcKey & ".")
                    End If
                    '
                    ' Create a memory stream.
                    '
                    Dim ms As New System.IO.MemoryStream(buffer)

                    '
                    ' Close the stream and return the deserialized object.
                    '
                    ms.Seek(0, IO.SeekOrigin.Begin)
                    Dim o As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    Dim Deserialized As Object = o.Deserialize(ms)

                    ms.Close()
                    Return Deserialized
                Finally
                    Dim ptr As New IntPtr(hnd)
                    ApiHelper.CloseHandle(ptr)
                    If Not ptr2.Equals(IntPtr.Zero) Then
                        ApiHelper.UnmapViewOfFile(ptr2)
                    End If
                End Try
            Finally
                '
                ' Release the mutex and close the handle.
                '
                m2.Release()
                m2.Close()
            End Try

        End Function

        ''' <summary>
        ''' Closes this instance's handle for the key and forgets it. The mapping itself lasts while
        ''' any other process still holds a handle.
        ''' </summary>
        Public Sub Remove(ByVal lcKey As String)
            Dim m2 As Win32Mutex = Nothing
            FormatLKEY(lcKey)
            '
            ' Wait on the mutex.
            '
            m2 = New Win32Mutex(GetMutexHandleName(lcKey))

            Try
                m2.Wait()
                Dim filemap As String = GetFileMappingName(lcKey)
                If m_objCache.ContainsKey(filemap) Then
                    Dim hnd As Int32 = CType(m_objCache(filemap), Int32)
                    Dim ptr As New IntPtr(hnd)
                    ApiHelper.CloseHandle(ptr)
                    m_objCache.Remove(filemap)
                End If
            Finally
                m2.Release()
                m2.Close()
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            GC.SuppressFinalize(Me)
            Dispose(True)
        End Sub

        ''' <summary>
        ''' Releases every handle this instance recorded. SyncLock keeps a concurrent second
        ''' disposal from working on the same table.
        ''' </summary>
        Private Sub Dispose(ByVal lcDisposing As Boolean)
            SyncLock Me
                If (lcDisposing) AndAlso (m_objCache.Count > 0) Then
                    Dim a(m_objCache.Count - 1) As String
                    m_objCache.Keys.CopyTo(a, 0)
                    For ind As Integer = 0 To a.GetUpperBound(0)
                        Remove(a(ind))
                    Next
                End If
            End SyncLock
        End Sub
        ' Accepts only a serialization header, a single string record and the message end record.
        Private Shared Function IsSerializedString(ByVal data() As Byte, ByVal length As Integer) As Boolean
            ' The buffer must be at least 24 bytes long, with a zero first byte and the value 6 at
            ' offset 17. The string length starts 5 bytes later and is read 7 bits per byte, low
            ' bits first, with the high bit marking continuation. For example, bytes 85 01 give 5
            ' + 1*128 = 133. The string must then be followed by exactly one final byte equal to
            ' 11.
            If data Is Nothing OrElse length < 24 OrElse length > data.Length Then Return False
            If data(0) <> 0 Then Return False
            Dim pos As Integer = 17
            If data(pos) <> 6 Then Return False
            pos += 5
            Dim strLen As Integer = 0
            Dim shift As Integer = 0
            Do
                If pos >= length OrElse shift > 28 Then Return False
                Dim b As Byte = data(pos)
                pos += 1
                strLen = strLen Or (CInt(b And &H7F) << shift)
                shift += 7
                If (b And &H80) = 0 Then Exit Do
            Loop
            If strLen < 0 OrElse strLen > length - pos - 1 Then Return False
            pos += strLen
            Return data(pos) = 11 AndAlso pos + 1 = length
        End Function

        ''' <summary>
        ''' Mapping and mutex names share the cache-name prefix and formatted key and differ only by
        ''' "mmf_" or "mutex_". Without a Global\ prefix the kernel places them in the caller's
        ''' session namespace.
        ''' </summary>
        Private Function GetFileMappingName(ByVal lcKey As String) As String
            FormatLKEY(lcKey)
            Return m_strCacheName & "" & "mmf_" & lcKey
        End Function

        Private Function GetMutexHandleName(ByVal lcKey As String) As String
            FormatLKEY(lcKey)
            Return m_strCacheName & "" & "mutex_" & lcKey
        End Function
    End Class

    ''' <summary>
    ''' Access rights for MapViewOfFile and OpenFileMapping. Contents asks only for read access, and
    ''' Assign asks for full access so it can write.
    ''' </summary>
    <Flags()>
    Friend Enum Win32FileMapAccess
        FILE_MAP_COPY = &H1
        FILE_MAP_WRITE = &H2
        FILE_MAP_READ = &H4
        FILE_MAP_ALL_ACCESS = &HF001F
    End Enum
End Class
End Namespace
