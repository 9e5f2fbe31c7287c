' Reads and writes INI-style settings files, choosing per instance between the kernel32
' private-profile functions, an in-memory IniFile tree that is saved back on flush, and a
' re-serialized reader kept in LastStream. The nested IniFile class parses a file or reader into
' case-insensitive section and key tables. It writes changes through a temporary file plus a
' .backup copy, and mirrors its text into a cross-process Win32Cache so later loads of the same
' file can skip the disk. Win32Cache keeps each string in a named, pagefile-backed memory mapping
' guarded by a named Win32Mutex, and ApiHelper supplies the Win32 declarations. Callers set Pfad
' through a constructor, then use WertLesen, WertSchreiben and the delete and list methods; cached
' modes reach the disk only through DoWriteCacheFlush or FlushObject2Disk, which FullIniFile,
' BackupAnlegen, DateiLöschen and ReadFile2String call first.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Threading

Namespace GalveVo
#Region "Class: INIDatei"
    ''' <summary>
    ''' Reads check UseObjectCache first (the IniFile tree in LastIniFileObject), then
    ''' UseStreamReadCache; writes check UseObjectCache, then UseStreamWriteCache; otherwise the
    ''' kernel32 profile functions work directly on Pfad. Nearly every method runs under On Error
    ''' Resume Next or a Try that swallows exceptions, so failures show up as empty results,
    ''' unchanged files or a message in LastError rather than as exceptions.
    ''' </summary>
    <Serializable()> Public Class INIDatei

        ''' <summary>
        ''' Both string readers take a pre-filled buffer string and its size in characters.
        ''' WertLesen fills the buffer with Space(BufferSize) and keeps only the first Ret
        ''' characters the call reports, so the result relies on the native function writing into
        ''' that string. For a missing key the function copies lpDefault instead, which is how
        ''' Standardwert reaches the caller on the profile path.
        ''' </summary>
        Private Declare Ansi Function GetPrivateProfileStringA Lib "kernel32" (ByVal lpApplicationName As String, ByVal lpSchlüsselName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Private Declare Unicode Function GetPrivateProfileStringW Lib "kernel32" (ByVal lpApplicationName As String, ByVal lpSchlüsselName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        ''' <summary>
        ''' Passing Nothing as lpString deletes the key, which SchlüsselLöschen relies on. The wide
        ''' variant writes UTF-16 only into a file that already starts with a UTF-16 byte order
        ''' mark, which is why WertSchreiben creates such a file first in Unicode mode.
        ''' </summary>
        Private Declare Ansi Function WritePrivateProfileStringA Lib "kernel32" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Private Declare Unicode Function WritePrivateProfileStringW Lib "kernel32" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        ''' <summary>
        ''' Declared over WritePrivateProfileStringA with key and value typed as Integer, so passing
        ''' 0 for both hands the function null pointers. A null key removes the whole section, which
        ''' is how SektionLöschen deletes a section and all its keys in one call.
        ''' </summary>
        Private Declare Ansi Function DeletePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal Section As String, ByVal NoKey As Integer, ByVal NoSetting As Integer, ByVal FileName As String) As Integer
        ''' <summary>
        ''' Fills the byte buffer with the section names. Each name ends in a null byte, and the
        ''' list ends in a second null. The return value is the count copied; SectionList ignores it
        ''' and instead decodes the whole buffer and trims the trailing zeros.
        ''' </summary>
        Private Declare Ansi Function GetPrivateProfileSectionNames Lib "kernel32" Alias "GetPrivateProfileSectionNamesA" (ByVal lpszReturnBuffer() As Byte, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Private Declare Ansi Function GetPrivateProfileSectionString Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpApplicationName As String, ByVal lpszReturnBuffer() As Byte, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        ''' <summary>
        ''' The A and W aliases both receive a byte array, and Get_PrivateProfileSectionString picks
        ''' one of them. The result is key=value entries separated by null characters, with a double
        ''' null at the end.
        ''' </summary>
        Private Declare Ansi Function GetPrivateProfileSectionStringA Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpApplicationName As String, ByVal lpszReturnBuffer() As Byte, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Private Declare Unicode Function GetPrivateProfileSectionStringW Lib "kernel32" Alias "GetPrivateProfileSectionW" (ByVal lpApplicationName As String, ByVal lpszReturnBuffer() As Byte, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

        ''' <summary>
        ''' Shared-memory cache handed to the IniFile objects this instance builds from a path or
        ''' stream; an IniFile given Nothing skips all cache reads and writes. Detection and the
        ''' constructors set or clear it, and Add2Memcache and GetFromMemCache create it on demand.
        ''' </summary>
        Private MemCache As Win32Cache = Nothing
        ''' <summary>
        ''' When True, commas become dots in values read through the profile functions and in values
        ''' written in ANSI mode. For example, 3,5 is handled as 3.5.
        ''' </summary>
        Private ReplaceCommaWithDot As Boolean = False
        ''' <summary>
        ''' Full path of the INI file used by every file operation. With an empty Pfad, writes and
        ''' deletes set LastError, and the object-cache helpers drop LastIniFileObject.
        ''' </summary>
        Public Pfad As String = ""
        ''' <summary>
        ''' Holds the message of the last failed write, delete, backup or path check. Nothing in
        ''' this class clears it, so a non-empty value may come from an earlier call.
        ''' </summary>
        Public LastError As String = ""
        ''' <summary>
        ''' File name part of Pfad, taken after the last backslash; it stays empty for a path
        ''' without one. SectionList's stream branch tests this field rather than the name passed to
        ''' it.
        ''' </summary>
        Public Filename As String = ""

        ''' <summary>
        ''' Marks LastStream as holding changes not yet on disk. The stream write and delete helpers
        ''' set it, and DoWriteCacheFlush clears it after closing the reader.
        ''' </summary>
        Private LastStreamChanged As Boolean = False

        ''' <summary>
        ''' Set by the object-cache write and delete helpers; FlushObject2Disk and Flush_Object2Disk
        ''' only save the tree while it is True. This class does not reset it after a save. Later
        ''' flushes therefore keep calling IniFile.Save, which decides from its own change flag
        ''' whether anything is written.
        ''' </summary>
        Private DataChanged As Boolean = False

        ''' <summary>
        ''' Reader over the current INI text in stream-cache mode. ManageIniStream validates readers
        ''' and adopts them into this field, and the stream write helpers replace it with the
        ''' re-serialized tree after each change.
        ''' </summary>
        Private LastStream As System.IO.StreamReader = Nothing

        ''' <summary>
        ''' Stream-cache switches. Both constructors and lNew set them to False, and the read and
        ''' write paths take their stream branches only while they are True.
        ''' </summary>
        Private UseStreamWriteCache As Boolean = False
        Private UseStreamReadCache As Boolean = False

        ''' <summary>
        ''' Re-entry guard for Flush_Object2Disk: while it is set, a second call on this instance
        ''' returns False at once instead of saving the same tree again.
        ''' </summary>
        Private FlushObject2Disk_Lock As Boolean = False
        ''' <summary>
        ''' One-entry memo of the last non-empty profile read, keyed by the lowercased, trimmed
        ''' path, section and key. WertLesen answers from it when another call is already running
        ''' the retrying read path.
        ''' </summary>
        Private LastWertLesenResult As String = ""
        Private LastWertLesenSection As String = ""
        Private LastWertLesenValue As String = ""
        Private LastWertLesenPfad As String = ""

        ''' <summary>
        ''' Lock wait limit in milliseconds. WaitForLock raises it to at least 2000 and uses it both
        ''' as the loop count and as the age after which a lock stamp counts as stale.
        ''' </summary>
        Private ConstMaxLockWaitTimeMilliSEC As Long = 5000
        Public NoAutoFlush As Boolean = False

        ''' <summary>
        ''' IniFile tree for object-cache mode. It is created on first use from Pfad through
        ''' Interlocked.CompareExchange, which stores a tree only while the field is still Nothing,
        ''' and is then shared by all OBJ helpers until an empty Pfad makes them drop it.
        ''' </summary>
        Private WithEvents LastIniFileObject As IniFile = Nothing
        Private UseObjectCache As Boolean = False
        ''' <summary>
        ''' Sticky result of collector detection. Once True, detection and the memory-cache methods
        ''' skip the process and service probes.
        ''' </summary>
        Private CacheServiceRunning As Boolean = False
        ''' <summary>
        ''' When True, detection reports success without probing and leaves MemCache as it is. The
        ''' path constructor flips this field, so on a fresh instance it becomes True there.
        ''' </summary>
        Private DoNotUseMemCache As Boolean = False
        ''' <summary>
        ''' When True, WertLesen makes a single profile read instead of polling up to ten more times
        ''' on an empty or failed result. ConvertINI2UniCode sets it.
        ''' </summary>
        Public DoNotRetryWhenRead As Boolean = False
        ''' <summary>
        ''' Selects the W instead of the A profile functions. The wrappers read and feed the shared
        ''' IniFileCache.DoForceUniCode flag. Once any instance runs in Unicode mode, other
        ''' instances switch on their next wrapper call, and nothing here turns either flag off
        ''' again.
        ''' </summary>
        Public UseUniCode As Boolean = False

        ''' <summary>
        ''' Reads one section's raw text into Buffer. On success it replaces Buffer with a copy
        ''' trimmed to the reported length, so the caller decodes only real data. In ANSI mode the
        ''' count is in bytes; in Unicode mode it is in characters, so a return of 10 keeps 20
        ''' bytes. On a return of 0, the caller's full-size, zero-filled buffer stays as it was.
        ''' </summary>
        Private Function Get_PrivateProfileSectionString(ByRef Sektion As String, ByRef Buffer() As Byte, ByRef nSize As Integer, ByRef lpFileName As String, Optional ByRef ForceUnicode As String = "") As Integer
            On Error Resume Next
            Dim Returnvalue As Integer = 0
            ' A ForceUnicode of "1" switches this instance to Unicode. The If below then either
            ' copies the shared flag into the instance or, when the instance is already Unicode,
            ' raises the shared flag for all instances.
            If ForceUnicode = "1" Then UseUniCode = True

            If UseUniCode = False Then
                UseUniCode = IniFileCache.DoForceUniCode
            Else
                If IniFileCache.DoForceUniCode = False Then IniFileCache.DoForceUniCode = True
            End If

            If UseUniCode = False Then
                Returnvalue = GetPrivateProfileSectionStringA(Sektion, Buffer, nSize, lpFileName)
            Else
                ' The wide function counts characters of two bytes each.
                Returnvalue = GetPrivateProfileSectionStringW(Sektion, Buffer, nSize \ 2, lpFileName)
            End If

            If Returnvalue > 0 Then
                Dim DataBuffer() As Byte = New Byte() {}
                If UseUniCode = False Then
                    Array.Resize(DataBuffer, Returnvalue)
                    Array.Copy(Buffer, DataBuffer, Returnvalue)
                Else
                    Array.Resize(DataBuffer, Returnvalue * 2)
                    Array.Copy(Buffer, DataBuffer, Returnvalue * 2)
                End If
                Buffer = DataBuffer
            End If

            Err.Clear()
            Return Returnvalue
        End Function

        ''' <summary>
        ''' Reads one value into lpReturnedString through the A or W function, after the same
        ''' Unicode-flag exchange as the section reader. It returns the number of characters copied,
        ''' without the terminating null.
        ''' </summary>
        Private Function GetPrivateProfileString(ByRef lpApplicationName As String, ByRef lpSchlüsselName As String, ByRef lpDefault As String, ByRef lpReturnedString As String, ByRef nSize As Integer, ByRef lpFileName As String, Optional ByRef ForceUnicode As String = "") As Integer
            On Error Resume Next

            If ForceUnicode = "1" Then UseUniCode = True
            If UseUniCode = False Then
                UseUniCode = IniFileCache.DoForceUniCode
            Else
                If IniFileCache.DoForceUniCode = False Then IniFileCache.DoForceUniCode = True
            End If
            If UseUniCode = False Then
                Return GetPrivateProfileStringA(lpApplicationName, lpSchlüsselName, lpDefault, lpReturnedString, nSize, lpFileName)
            Else
                Return GetPrivateProfileStringW(lpApplicationName, lpSchlüsselName, lpDefault, lpReturnedString, nSize, lpFileName)
            End If

            Err.Clear()
        End Function

        ''' <summary>
        ''' Writes one value through the A or W function after the same Unicode-flag exchange; a
        ''' Nothing lpString deletes the key. The parameters are ByVal, so the caller's strings stay
        ''' unchanged.
        ''' </summary>
        Private Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String, Optional ByRef ForceUnicode As String = "") As Integer
            On Error Resume Next

            If ForceUnicode = "1" Then UseUniCode = True
            If UseUniCode = False Then
                UseUniCode = IniFileCache.DoForceUniCode
            Else
                If IniFileCache.DoForceUniCode = False Then IniFileCache.DoForceUniCode = True
            End If
            If UseUniCode = False Then
                Return WritePrivateProfileStringA(lpApplicationName, lpKeyName, lpString, lpFileName)
            Else
                Return WritePrivateProfileStringW(lpApplicationName, lpKeyName, lpString, lpFileName)
            End If
            Err.Clear()
        End Function

        ''' <summary>
        ''' Decides whether the shared-memory cache is used. It returns True at once when
        ''' DoNotUseMemCache is set or CacheServiceRunning is already True. Otherwise it probes in
        ''' turn the current process name, running processes of a fixed name, and two fixed service
        ''' names. A successful probe sets CacheServiceRunning and creates MemCache if missing; a
        ''' failed round sets MemCache to Nothing.
        ''' </summary>
        Private Function CheckEnecsys() As Boolean
            On Error Resume Next
            Dim Result As Boolean = False
            ' With the cache switched off, the function reports True without probing. MemCache is
            ' left untouched because the block that sets it lies in the Else branch.
            If DoNotUseMemCache Then
                CheckEnecsys = True
            Else
                CheckEnecsys = False

                If CacheServiceRunning Then
                    CheckEnecsys = True
                Else
                    If Result = False Then
                        Dim Process_name As String
                        ' First probe: the current process is itself the collector, found by a
                        ' case-insensitive substring match on its name.
                        Process_name = System.Diagnostics.Process.GetCurrentProcess.ProcessName
                        If InStr(LCase(Process_name), LCase("EnecsysDataCollector")) > 0 Then
                            Result = True
                            CacheServiceRunning = True
                        End If
                    End If

                    If Result = False Then
                        Err.Clear()

                        ' Under On Error Resume Next, an error while evaluating an If condition
                        ' resumes inside the If body. Err.Number is therefore rechecked after
                        ' Err.Clear, so a failed process lookup does not count as success.
                        Dim procs() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName("EnecsysDataCollector")
                        If procs.Length > 0 Then
                            If Err.Number = 0 Then
                                Result = True
                                CacheServiceRunning = True
                            End If
                        End If

                        If Result = False Then
                            ' Last probe: one of the two fixed service names must be in the
                            ' Running state; a stopped or paused service does not count.
                            Dim services() As System.ServiceProcess.ServiceController = System.ServiceProcess.ServiceController.GetServices
                            For Each service As System.ServiceProcess.ServiceController In services
                                If service.ServiceName = "EnecSysDataCollector.exe" Or service.ServiceName = "SelravioSolarDataCollector" Then
                                    If service.Status = System.ServiceProcess.ServiceControllerStatus.Running Then
                                        Result = True
                                        CacheServiceRunning = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' The return value follows CacheServiceRunning, so any earlier success in this
                    ' instance also makes later calls return True.
                    CheckEnecsys = CacheServiceRunning
                End If

                ' Result is True only when a probe succeeded during this call. When
                ' CacheServiceRunning was already True, Result stays False, so the function
                ' returns True while this block sets MemCache to Nothing.
                If Result Then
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
            End If
            Err.Clear()
        End Function

        ''' <summary>
        ''' Constructor without a path: it only runs detection and then creates or drops MemCache.
        ''' ConvertINI2UniCode uses it because Convert2UniCode takes its path as an argument and
        ''' never reads Pfad.
        ''' </summary>
        Public Sub New()
            On Error Resume Next
            Dim Enecsys As Boolean = False
            Enecsys = CheckEnecsys()
            If Enecsys Then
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
        ''' The Use_ObjectCache argument is overwritten with False. DoNotUseMemCache, which is False
        ''' on a fresh instance, is flipped to True. Construction therefore goes through lNew with
        ''' the object cache off and MemCache left Nothing. The branches after the first Else apply
        ''' only when Use_ObjectCache is True.
        ''' </summary>
        Public Sub New(ByVal Pfad_der_ini As String, Optional ByVal Use_ObjectCache As Boolean = False, Optional ByVal useMemCache As Boolean = False, Optional ByRef IniFileObject As IniFile = Nothing)
            On Error Resume Next
            Dim Enecsys As Boolean = False
            UseStreamWriteCache = False
            UseStreamReadCache = False

            Use_ObjectCache = False
            If DoNotUseMemCache Then
                DoNotUseMemCache = False
            Else
                DoNotUseMemCache = True
            End If
            If Use_ObjectCache = False Then
                Call lNew(Pfad_der_ini, Use_ObjectCache)
            Else
                ' Object-cache setup: a passed IniFileObject is adopted as the tree without
                ' parsing the file again. Without one, lNew stores the path and a new IniFile is
                ' built from the file.
                If Use_ObjectCache And Not DoNotUseMemCache Then
                    Enecsys = CheckEnecsys()
                Else
                    Enecsys = False
                End If
                If Use_ObjectCache = False Then
                    Call lNew(Pfad_der_ini, Use_ObjectCache)

                    Interlocked.CompareExchange(Me.LastIniFileObject, New IniFile(Pfad_der_ini, Nothing), Nothing)
                    ' Hands the tree back through the ByRef IniFileObject parameter, but only when
                    ' the caller passed Nothing.
                    Interlocked.CompareExchange(IniFileObject, Me.LastIniFileObject, Nothing)
                ElseIf IniFileObject Is Nothing Then
                    Call lNew(Pfad_der_ini, Use_ObjectCache)
                    Interlocked.CompareExchange(Me.LastIniFileObject, New IniFile(Pfad_der_ini, Nothing), Nothing)
                Else
                    ' kein Pfad erzeugen, wenn Objekt übergeben
                    Interlocked.CompareExchange(Pfad_der_ini, "", Nothing)
                    If Pfad_der_ini <> "" Then
                        Pfad = Pfad_der_ini
                    Else
                        Interlocked.CompareExchange(Pfad, "", Nothing)
                        Pfad_der_ini = Pfad
                    End If
                    Filename = "" ' Standardname= Name der Exe-Datei
                    ' Filename is the text after the last backslash, so C:\cfg\app.ini gives
                    ' app.ini. A path without a backslash leaves Filename empty.
                    If InStr(Pfad, "\") > 0 Then Filename = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
                    If Enecsys Then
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
                    Interlocked.CompareExchange(Me.LastIniFileObject, IniFileObject, Nothing)
                End If
            End If
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Shared setup for the path constructor. It stores the path, turns both stream caches off
        ''' and records the object-cache choice. It creates MemCache only when the object cache is
        ''' on, the cache is not switched off and detection succeeds; otherwise MemCache ends up
        ''' Nothing.
        ''' </summary>
        Private Sub lNew(ByVal Pfad_der_ini As String, Optional ByVal Use_ObjectCache As Boolean = False, Optional ByVal Use_StreamWriteCache As Boolean = False)
            On Error Resume Next
            Dim Enecsys As Boolean = False
            Pfad = Pfad_der_ini
            UseStreamWriteCache = False
            UseStreamReadCache = False
            UseObjectCache = Use_ObjectCache
            Filename = "" ' Standardname= Name der Exe-Datei
            If InStr(Pfad, "\") > 0 Then Filename = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
            If Use_ObjectCache And Not DoNotUseMemCache Then
                Enecsys = CheckEnecsys() ' Cache Server gestartet?
            Else
                Enecsys = False
            End If
            If Enecsys Then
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
        ''' Stores one string in the cross-process cache under a key built from CacheName, section
        ''' and key. MemCache is created if missing. If no collector has been detected yet,
        ''' DoNotUseMemCache is cleared and detection runs again; without a detected collector
        ''' nothing is stored. An empty section or key borrows the other, so ("", "Port") is stored
        ''' as ("port", "port"). Exceptions are swallowed.
        ''' </summary>
        Public Sub Add2Memcache(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, Optional ByVal CacheName As String = "")
            Try
                If MemCache Is Nothing Then
                    MemCache = New Win32Cache("Selravio.ini.Cache_")
                End If
                If MemCache Is Nothing Then Exit Sub
                If CacheServiceRunning = False Then
                    DoNotUseMemCache = False
                    CacheServiceRunning = CheckEnecsys()
                End If
                If CacheServiceRunning Then

                    ' A file-less IniFile bound to MemCache. Its Add2Memcache joins
                    ' "memcache@=@section@=@key" for the default CacheName, and Win32Cache strips
                    ' @ and = from it, so section net and key ip end up under memcachenetip.
                    ' Because the separators are removed, section ab with key c shares one entry
                    ' with section a and key bc. A blank sValue removes the entry instead.
                    Dim INICache As New INIDatei.IniFile(MemCache)
                    If INICache Is Nothing Then Exit Sub

                    If CacheName = "" Then CacheName = "MemCache"

                    If sSection = "" And sKey <> "" Then
                        sSection = sKey
                    End If
                    If sKey = "" And sSection <> "" Then
                        sKey = sSection
                    End If
                    If sSection <> "" And sKey <> "" Then
                        INICache.Add2Memcache(LCase(Trim(sSection)), LCase(Trim(sKey)), sValue, CacheName)
                    End If
                    If INICache Is Nothing Then Exit Sub

                    INICache = Nothing
                End If
            Catch ex As Exception
                Err.Clear()
            End Try
        End Sub

        ''' <summary>
        ''' Reads a string stored by Add2Memcache, using the same key rules. It returns "" when no
        ''' collector is detected, no entry exists, the stored length is 0 or any step fails. A
        ''' value is found only while some process still holds the handle of its mapping, such as
        ''' the Win32Cache that created it.
        ''' </summary>
        Public Function GetFromMemCache(ByVal sSection As String, ByVal sKey As String, Optional ByVal CacheName As String = "") As String
            Try
                If MemCache Is Nothing = True Then
                    MemCache = New Win32Cache("Selravio.ini.Cache_")
                End If
                If MemCache Is Nothing Then Return ""

                If CacheServiceRunning = False Then
                    DoNotUseMemCache = False
                    CacheServiceRunning = CheckEnecsys()
                End If
                If CacheServiceRunning = False Then Return ""

                Dim INICache As New INIDatei.IniFile(MemCache)

                Dim Ergebnis As String = ""
                GetFromMemCache = ""

                If INICache Is Nothing Then Exit Function

                If CacheName = "" Then CacheName = "MemCache"

                If sSection = "" And sKey <> "" Then
                    sSection = sKey
                End If
                If sKey = "" And sSection <> "" Then
                    sKey = sSection
                End If

                Ergebnis = INICache.GetFromMemCache(LCase(Trim(sSection)), LCase(Trim(sKey)), CacheName)

                GetFromMemCache = Ergebnis

                If INICache Is Nothing Then Exit Function

                INICache = Nothing

            Catch ex As Exception
                GetFromMemCache = ""
                Err.Clear()
            End Try
        End Function

        ''' <summary>
        ''' Gives access to the stream-cache reader. A non-empty sFileName replaces Pfad and
        ''' Filename only when Pfad already contains a backslash. When no valid reader exists, the
        ''' rewinding fails silently and the getter returns Nothing.
        ''' </summary>
        Public Property IniStream(Optional ByVal sFileName As String = "") As System.IO.StreamReader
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
                LastStream.BaseStream.Position = 0
                ' DiscardBufferedData is needed after moving the base stream, since the reader
                ' would otherwise hand out characters it had already buffered from the old
                ' position.
                LastStream.DiscardBufferedData()
                LastStream.BaseStream.Seek(0, SeekOrigin.Begin)
                Return LastStream
            End Get
            Set(ByVal Value As System.IO.StreamReader)
                On Error Resume Next
                LastStreamChanged = True
                If sFileName = Nothing Then sFileName = ""
                If sFileName <> "" Then
                    If InStr(Pfad, "\") > 0 Then
                        Pfad = sFileName
                        Filename = Split(Pfad, "\")(UBound(Split(Pfad, "\")))
                    End If
                End If
                ManageIniStream(Value)
                LastStream = Value
                LastStream.BaseStream.Position = 0
                LastStream.DiscardBufferedData()
                LastStream.BaseStream.Seek(0, SeekOrigin.Begin)
                Err.Clear()
            End Set
        End Property

        ''' <summary>
        ''' Pushes pending cached changes to disk. In object-cache mode it delegates to
        ''' FlushObject2Disk. In stream-write mode with LastStreamChanged set, it renames the file
        ''' to path.backup, asks FlushStream2Disk to write, and moves the backup back when no file
        ''' appeared at the path; LastStream is then closed and dropped. With neither mode on it
        ''' does nothing.
        ''' </summary>
        Public Sub DoWriteCacheFlush()
            Try
                Dim BackupPath As String = ""
                Dim BackupPath2 As String = ""
                If UseObjectCache Then
                    FlushObject2Disk()
                    Exit Sub
                End If
                If UseStreamWriteCache Then
                    If LastStreamChanged Then
                        If BackupPath = "" Then BackupPath = Pfad
                        If BackupPath <> "" Then Pfad = BackupPath
                        If LastStream Is Nothing Then Exit Sub
                        ' An existing path.backup is deleted first because File.Move throws when
                        ' its target already exists.
                        If System.IO.File.Exists(BackupPath) Then
                            BackupPath2 = BackupPath & ".backup"
                            If System.IO.File.Exists(BackupPath2) Then System.IO.File.Delete(BackupPath2)
                            System.IO.File.Move(BackupPath, BackupPath2)
                        End If

                        Call FlushStream2Disk(LastStream, BackupPath)
                        If BackupPath2 <> "" Then
                            If Not System.IO.File.Exists(BackupPath) Then
                                If System.IO.File.Exists(BackupPath2) Then
                                    System.IO.File.Move(BackupPath2, BackupPath)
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
        ''' Returns the whole file text after flushing pending cached changes; File.ReadAllText
        ''' decodes UTF-8 unless a byte order mark says otherwise. With an empty Pfad or a missing
        ''' file the function value is never assigned, so the result is Nothing rather than an empty
        ''' string.
        ''' </summary>
        Public Function FullIniFile() As String
            On Error Resume Next
            Dim Ergebnis As String = ""
            If Pfad <> "" Then
                DoWriteCacheFlush()
                If System.IO.File.Exists(Pfad) Then
                    WaitForLock(Pfad)
                    Ergebnis = System.IO.File.ReadAllText(Pfad)
                    FullIniFile = Ergebnis
                    RemoveLockFile(Pfad)
                End If
            End If
            Err.Clear()
        End Function

        ''' <summary>
        ''' Normalizes a reader passed in stream-cache mode. A reader whose BaseStream or
        ''' CurrentEncoding is Nothing is discarded and LastStreamChanged is set. A missing reader
        ''' is replaced by LastStream, which is checked the same way, and a surviving reader becomes
        ''' the new LastStream. With both stream flags off the argument is left untouched.
        ''' </summary>
        Private Sub ManageIniStream(ByRef IniStream As System.IO.StreamReader)
            On Error Resume Next
            If UseStreamReadCache Or UseStreamWriteCache Then
                If IniStream Is Nothing = False Then
                    If IniStream.BaseStream Is Nothing = True Then
                        IniStream = Nothing
                        LastStreamChanged = True
                    End If
                End If
                If IniStream Is Nothing = False Then
                    If IniStream.CurrentEncoding Is Nothing = True Then
                        IniStream = Nothing
                        LastStreamChanged = True
                    End If
                End If
                If IniStream Is Nothing = True Then
                    If LastStream Is Nothing = False Then
                        IniStream = LastStream
                    End If
                End If
                If IniStream Is Nothing = False Then
                    If IniStream.BaseStream Is Nothing = True Then
                        IniStream = Nothing
                        LastStreamChanged = True
                    End If
                End If
                If IniStream Is Nothing = False Then
                    If IniStream.CurrentEncoding Is Nothing = True Then
                        IniStream = Nothing
                        LastStreamChanged = True
                    End If
                End If
                If IniStream Is Nothing = False Then
                    LastStream = IniStream
                End If
            End If

            Err.Clear()
        End Sub

        ''' <summary>
        ''' The body runs only when no reader is passed and UseObjectCache is True; it then flushes
        ''' the object tree and returns Nothing. When a reader is passed, or the object cache is
        ''' off, the function writes nothing and returns Nothing.
        ''' </summary>
        Public Function FlushStream2Disk(Optional ByRef sFileStream As StreamReader = Nothing, Optional ByVal sFileName As String = "") As StreamReader
            On Error Resume Next

            If sFileStream Is Nothing = True And Me.UseObjectCache = True Then
                FlushObject2Disk()
                FlushStream2Disk = Me.LastStream
                If UseObjectCache = True Then
                    FlushObject2Disk()
                    FlushStream2Disk = Nothing
                Else
                    If sFileName = "" Then sFileName = Pfad
                    If sFileName <> "" Then Pfad = sFileName

                    If sFileName <> "" Then
                        System.Threading.Interlocked.CompareExchange(sFileStream, LastStream, Nothing)
                        ManageIniStream(sFileStream)
                        Dim bIniFile As IniFile = Nothing
                        If sFileStream Is Nothing Then
                            If sFileName <> "" Then
                                bIniFile = New IniFile(sFileName, MemCache)
                                LastStream = bIniFile.IniStream
                            End If
                        Else
                            bIniFile = New IniFile(sFileStream, MemCache)
                            LastStream = bIniFile.IniStream
                        End If

                        If bIniFile Is Nothing Then
                        Else
                            If System.IO.File.Exists(sFileName) Then System.IO.File.Delete(sFileName)
                            If System.IO.File.Exists(sFileName) = False Then
                                bIniFile.Save(sFileName)
                                Pfad = sFileName

                                LastStreamChanged = False
                            End If
                        End If
                        FlushStream2Disk = LastStream
                        bIniFile = Nothing
                    Else
                        FlushStream2Disk = LastStream
                    End If
                End If
            End If
            Err.Clear()
        End Function

        ' mit Sektion und Schlüssel Wert holen
        Private Function WertLesenOBJ(ByVal Sektion As String, ByVal Schlüssel As String, Optional ByVal Standardwert As String = "") As String
            On Error Resume Next
            Dim Ergebnis As String = ""
            WertLesenOBJ = ""
            If Pfad <> "" Then
                If Trim(Sektion) <> "" And Trim(Schlüssel) <> "" Then

                    Interlocked.CompareExchange(Me.LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                    If LastIniFileObject Is Nothing = True Then
                    Else
                        Ergebnis = LastIniFileObject.GetKeyValue(Sektion, Schlüssel)

                        If Trim(Ergebnis) = "" And Trim(Standardwert) <> "" Then
                            Ergebnis = Standardwert
                        End If
                        WertLesenOBJ = Ergebnis
                    End If
                End If
            Else
                WertLesenOBJ = ""
                LastIniFileObject = Nothing
            End If
            Err.Clear()
        End Function

        ''' <summary>
        ''' Reads one value, trying the object tree, the stream cache and the profile functions in
        ''' that order. On the profile path a missing file is first created empty in ANSI mode. The
        ''' value is then read with up to ten retries when no other read is running, or with one
        ''' read, possibly served from the memo, when one is. An empty section or key returns ""
        ''' even when Standardwert is given.
        ''' </summary>
        Public Function WertLesen(ByVal Sektion As String, ByVal Schlüssel As String, Optional ByVal Standardwert As String = "", Optional ByVal BufferSize As Integer = 10240, Optional ByRef IniStream As System.IO.StreamReader = Nothing, Optional ByRef ForceUnicode As String = "") As String
            On Error Resume Next

            Dim Ret As Integer = 0
            Dim PollCounter As Integer = 0
            ' The native call writes into this space-filled string, and the result is
            ' Left(ReadBuffer, Ret). A value longer than BufferSize minus one characters therefore
            ' comes back cut off.
            Dim ReadBuffer As String = Space(BufferSize)
            Dim Ergebnis As String = ""
            Dim ErgebnisFromCache As Boolean = False
            Dim Ini_String As String = ""
            Dim EverythingOK As Boolean = False
            If ForceUnicode = "1" Then UseUniCode = True
            Ergebnis = Replace(Ergebnis, "@@chr34@@", Chr(34))
            WertLesen = ""

            If Sektion <> "" And Schlüssel <> "" Then
                If UseObjectCache Then
                    Ergebnis = WertLesenOBJ(Sektion, Schlüssel, Standardwert)
                Else
                    Ergebnis = ""
                    Err.Clear()
                    ManageIniStream(IniStream)
                    Err.Clear()
                    ' Stream-read branch: the file or the given reader is parsed into a temporary
                    ' IniFile, and its value or Standardwert is used. A fresh reader over the
                    ' re-serialized text is handed back through the ByRef IniStream and stored in
                    ' LastStream.
                    If UseStreamReadCache Then
                        If IniStream Is Nothing Then
                            If Pfad <> "" Then
                                If System.IO.File.Exists(Pfad) Then
                                    Dim AddIni As New IniFile(Pfad, MemCache)
                                    Ini_String = Trim(AddIni.GetKeyValue(Sektion, Schlüssel))

                                    If Ini_String Is String.Empty Or Ini_String = "" Then Ini_String = Standardwert
                                    IniStream = AddIni.IniStream
                                    If IniStream Is Nothing Then
                                        Ini_String = ""
                                        EverythingOK = False
                                        IniStream = Nothing
                                        LastStream = Nothing
                                    Else
                                        EverythingOK = True
                                        Ergebnis = Ini_String
                                        LastStream = AddIni.IniStream
                                    End If
                                    AddIni = Nothing
                                End If
                            End If
                        Else
                            Dim AddIni As New IniFile(IniStream, MemCache)
                            Ini_String = Trim(AddIni.GetKeyValue(Sektion, Schlüssel))

                            If Ini_String Is String.Empty Or Ini_String = "" Then Ini_String = Standardwert
                            IniStream = Nothing
                            Err.Clear()
                            IniStream = AddIni.IniStream
                            If IniStream Is Nothing Then
                                Ini_String = ""
                                EverythingOK = False
                                IniStream = Nothing
                                LastStream = Nothing
                            Else
                                EverythingOK = True
                                Ergebnis = Ini_String
                                Ergebnis = Replace(Ergebnis, "@@chr34@@", Chr(34))
                                LastStream = AddIni.IniStream
                            End If
                            AddIni = Nothing
                        End If
                    End If

                    ' Only the stream branch sets EverythingOK. The profile path below therefore
                    ' runs whenever that branch is off or produced no reader.
                    If EverythingOK = True Then
                        If Ergebnis Is Nothing Then
                            If Trim(Standardwert) <> "" Then
                                Ergebnis = Standardwert
                            Else
                                Ergebnis = ""
                            End If
                        End If
                        Ergebnis = Replace(Ergebnis, "@@chr34@@", Chr(34))
                        WertLesen = Ergebnis
                    ElseIf Pfad <> "" Then
                        ' In ANSI mode a missing file is created empty so the profile read has a
                        ' file to look at; in Unicode mode the file is left missing here.
                        If Not System.IO.File.Exists(Pfad) And Not UseUniCode Then
                            WaitForLock(Pfad)
                            System.IO.File.WriteAllText(Pfad, "")
                            RemoveLockFile(Pfad)
                        End If
                        If System.IO.File.Exists(Pfad) Then
                            Err.Clear()
                            ' PlainHelper.LesenLock is used as a string flag. This branch sets it
                            ' to "true" for its duration and clears it before returning. A call
                            ' that finds it set skips the retries and goes on to the memo or
                            ' single-read path below.
                            If PlainHelper.LesenLock <> "true" Then
                                PlainHelper.LesenLock = "true"
                                WaitForLock(Pfad)
                                Ret = GetPrivateProfileString(Sektion, Schlüssel, Standardwert, ReadBuffer, BufferSize, Pfad)
                                ' Retries start only if retries are allowed or the first call
                                ' raised an error, and only when it returned 0 or raised one. Each
                                ' pass waits 10 ms, for at most ten passes. The exit test reads
                                ' (Ret > 0 And no error) Or DoNotRetryWhenRead, because And binds
                                ' tighter than Or. Example: a missing key with an empty
                                ' Standardwert gives Ret 0 every time, so eleven calls and about
                                ' 100 ms of sleeping. With a non-empty Standardwert the API copies
                                ' it, Ret is positive, and no retry happens.
                                If Not DoNotRetryWhenRead Or Err.Number <> 0 Then
                                    If Ret = 0 Or Err.Number <> 0 Then
                                        PollCounter = 1
                                        Do
                                            System.Threading.Thread.Sleep(10)
                                            Err.Clear()
                                            Ret = GetPrivateProfileString(Sektion, Schlüssel, Standardwert, ReadBuffer, BufferSize, Pfad)
                                            If Ret > 0 And Err.Number = 0 Or DoNotRetryWhenRead Then Exit Do
                                            PollCounter = PollCounter + 1
                                        Loop Until PollCounter > 10
                                    End If
                                End If
                                RemoveLockFile(Pfad)
                                ' Left keeps exactly the characters the call reported; with
                                ' ReplaceCommaWithDot set, 1,25 becomes 1.25.
                                If ReplaceCommaWithDot Then
                                    Ergebnis = Replace(Left(ReadBuffer, Ret), ",", ".")
                                Else
                                    Ergebnis = Left(ReadBuffer, Ret)
                                End If
                                If Ergebnis Is Nothing Then
                                    If Trim(Standardwert) <> "" Then
                                        Ergebnis = Standardwert
                                    Else
                                        Ergebnis = ""
                                    End If
                                End If
                                ' Only non-empty results are memoized, so an empty value or a
                                ' missing key is never served from the memo.
                                If Ergebnis <> "" Then
                                    LastWertLesenPfad = LCase(Trim(Pfad))
                                    LastWertLesenResult = Ergebnis
                                    LastWertLesenSection = LCase(Trim(Sektion))
                                    LastWertLesenValue = LCase(Trim(Schlüssel))
                                End If
                                If Ergebnis Is Nothing Then
                                    If Trim(Standardwert) <> "" Then
                                        Ergebnis = Standardwert
                                    Else
                                        Ergebnis = ""
                                    End If
                                End If
                                PlainHelper.LesenLock = ""
                                ' Values are stored with double quotes encoded, so a stored
                                ' x@@chr34@@y is returned as x"y.
                                Ergebnis = Replace(Ergebnis, "@@chr34@@", Chr(34))
                                Return Ergebnis
                            End If
                            ' Reached only when LesenLock was already set. The memo answers if
                            ' path, section and key match the last non-empty read without regard
                            ' to case. Otherwise one profile read without retries is made, this
                            ' time passing ForceUnicode on.
                            Ergebnis = ""
                            ErgebnisFromCache = False
                            If LCase(Trim(LastWertLesenPfad)) = LCase(Trim(Pfad)) Then
                                If LCase(Trim(LastWertLesenValue)) = LCase(Trim(Schlüssel)) Then
                                    If LCase(Trim(LastWertLesenSection)) = LCase(Trim(Sektion)) Then
                                        Ergebnis = LastWertLesenResult
                                        ErgebnisFromCache = True
                                    End If
                                End If
                            End If
                            If Not ErgebnisFromCache Then
                                WaitForLock(Pfad)
                                Ret = GetPrivateProfileString(Sektion, Schlüssel, Standardwert, ReadBuffer, BufferSize, Pfad, ForceUnicode)
                                RemoveLockFile(Pfad)
                                If ReplaceCommaWithDot Then
                                    Ergebnis = Replace(Left(ReadBuffer, Ret), ",", ".")
                                Else
                                    Ergebnis = Left(ReadBuffer, Ret)
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            If Ergebnis Is Nothing Then
                If Trim(Standardwert) <> "" Then
                    Ergebnis = Standardwert
                Else
                    Ergebnis = ""
                End If
            End If

            ' CompareExchange replaces a Nothing result with ""; the Replace then turns any
            ' remaining @@chr34@@ token into a quote.
            Interlocked.CompareExchange(Ergebnis, "", Nothing)
            Ergebnis = Replace(Ergebnis, "@@chr34@@", Chr(34))
            If Ergebnis Is Nothing Then Ergebnis = ""
            Return Ergebnis
        End Function

        ''' <summary>
        ''' Stream-write helper. It parses the passed reader, or the file when the reader is
        ''' unusable, into a temporary IniFile, sets the key, and returns a new in-memory reader of
        ''' the changed text, which also becomes LastStream. The file itself is not touched;
        ''' LastStreamChanged stays True for DoWriteCacheFlush. IniFile's stream constructor closes
        ''' the passed reader while loading.
        ''' </summary>
        Private Function WertSchreibenSTREAM(ByVal Sektion As String, ByVal Schlüssel As String, ByVal Wert As String, ByRef sFileStream As StreamReader, Optional ByVal sFileName As String = "") As StreamReader
            On Error Resume Next
            Dim bIniFile As IniFile = Nothing
            LastStreamChanged = True
            WertSchreibenSTREAM = LastStream
            If Sektion <> "" And Schlüssel <> "" Then
                LastStreamChanged = True

                If sFileName = "" Then sFileName = Pfad
                If sFileName <> "" Then Pfad = sFileName

                ManageIniStream(sFileStream)
                If sFileStream Is Nothing Then
                    If sFileName <> "" Then
                        bIniFile = New IniFile(sFileName, MemCache)
                        LastStream = bIniFile.IniStream
                    End If
                Else
                    bIniFile = New IniFile(sFileStream, MemCache)
                End If

                If bIniFile Is Nothing Then
                    LastStream = Nothing
                Else
                    bIniFile.SetKeyValue(Sektion, Schlüssel, Wert)

                    LastStream = bIniFile.IniStream

                    WertSchreibenSTREAM = LastStream
                End If
                bIniFile = Nothing
            End If

            LastStreamChanged = True
            Err.Clear()
        End Function

        ''' <summary>
        ''' Object-cache write: only the in-memory tree changes and DataChanged is set, so the file
        ''' changes when FlushObject2Disk runs. A blank Wert removes the key instead of storing an
        ''' empty value, matching Save, which skips keys with empty values anyway.
        ''' </summary>
        Private Sub WertSchreibenOBJ(ByVal Sektion As String, ByVal Schlüssel As String, ByVal Wert As String)
            On Error Resume Next

            If Pfad <> "" Then
                If Trim(Sektion) <> "" And Trim(Schlüssel) <> "" Then
                    If LastIniFileObject Is Nothing Then Interlocked.CompareExchange(Me.LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                    If LastIniFileObject Is Nothing Then
                    Else
                        DataChanged = True
                        If Trim(Wert) <> "" Then
                            LastIniFileObject.SetKeyValue(Sektion, Schlüssel, Wert)
                        Else
                            LastIniFileObject.RemoveKey(Sektion, Schlüssel)
                        End If
                    End If
                End If
            Else
                LastIniFileObject = Nothing
            End If
            Err.Clear()
        End Sub

#Region "Konversionsprogramm"
        ''' <summary>
        ''' Shared entry point: runs Convert2UniCode on a throwaway instance with Unicode and
        ''' no-retry switched on, so no Pfad is needed.
        ''' </summary>
        Public Shared Sub ConvertINI2UniCode(ByVal uINIPath As String)
            On Error Resume Next
            Dim Converter As New INIDatei
            Converter.UseUniCode = True
            Converter.DoNotRetryWhenRead = True
            Call Converter.Convert2UniCode(uINIPath)
            Converter = Nothing
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Makes a file UTF-16 little-endian with a leading FF FE byte order mark, so the W profile
        ''' functions write Unicode into it. A missing file becomes just the two-byte mark, and a
        ''' file already starting with FF FE is left alone. Any other file is re-encoded, and an
        ''' empty path does nothing.
        ''' </summary>
        Public Sub Convert2UniCode(ByVal uINIPath As String)
            On Error Resume Next

            If uINIPath = "" Then Exit Sub
            If System.IO.File.Exists(uINIPath) = False Then
                Dim DataBuffer() As Byte = New Byte() {}
                Array.Resize(DataBuffer, 2)
                DataBuffer(0) = &HFF
                DataBuffer(1) = &HFE
                System.IO.File.WriteAllBytes(uINIPath, DataBuffer)
                Exit Sub
            End If
            Dim UNIC As System.Text.Encoding
            ' The encoding is little-endian and throws on invalid data. GetBytes never emits the
            ' byte order mark, so the mark is added by hand below.
            UNIC = New System.Text.UnicodeEncoding(False, True, True)

            Dim ByteArray() As Byte = System.IO.File.ReadAllBytes(uINIPath)

            ' For a file shorter than two bytes the index raises an error, and On Error Resume
            ' Next resumes inside this If, so such a file is re-encoded as well.
            If ByteArray(0) <> &HFF Or ByteArray(1) <> &HFE Then

                ' The file was written by the ANSI profile functions, so it is decoded with the
                ' system's default code page unless a byte order mark says otherwise.
                Dim SaveData() As Byte = UNIC.GetBytes(System.IO.File.ReadAllText(uINIPath, System.Text.Encoding.Default))
                Dim ByteArray2() As Byte = New Byte() {}
                ' The new array is the two-byte mark followed by the converted text, so 100 bytes
                ' of UTF-16 give a 102-byte file.
                Array.Resize(ByteArray2, SaveData.Length + 2)
                ByteArray2(0) = &HFF
                ByteArray2(1) = &HFE
                Array.Copy(SaveData, 0, ByteArray2, 2, SaveData.Length)
                System.IO.File.WriteAllBytes(uINIPath, ByteArray2)
            End If

        End Sub
#End Region

        Public Sub WertSchreiben(ByVal Sektion As String, ByVal Schlüssel As String, ByVal Wert As String, Optional ByRef ForceUnicode As String = "")
            Dim toldwert As String = ""
            If ForceUnicode = "1" Then UseUniCode = True
            Wert = Replace(Wert, Chr(34), "@@chr34@@")
            If UseObjectCache Then
                WertSchreibenOBJ(Sektion, Schlüssel, Wert)
            ElseIf UseStreamWriteCache Then
                LastStream = WertSchreibenSTREAM(Sektion, Schlüssel, Wert, LastStream, Me.Pfad)
            Else
                Try

                    If LastStream Is Nothing = False Then
                        LastStream = Nothing
                    End If
                    ' The comparison read uses a 1024-character buffer, so a stored value longer
                    ' than 1023 characters never equals Wert and is always rewritten.
                    toldwert = WertLesen(Sektion, Schlüssel, "", 1024, Nothing, ForceUnicode)
                    If toldwert <> Wert Then

                        'Die INI-Datei, sofern sie noch nicht existiert, direkt hier anlegen, weil WritePrivateProfileString anscheinend nicht
                        'für das Anlegen von Dateien zuständig ist.
                        If UseUniCode Then
                            ' Datei anlegen
                            If Pfad <> "" Then
                                ' A file holding only the byte order mark makes
                                ' WritePrivateProfileStringW store the value as UTF-16 text.
                                If System.IO.File.Exists(Pfad) = False Then
                                    Dim DataBuffer() As Byte = New Byte() {}
                                    Array.Resize(DataBuffer, 2)
                                    DataBuffer(0) = &HFF
                                    DataBuffer(1) = &HFE
                                    System.IO.File.WriteAllBytes(Pfad, DataBuffer)
                                End If
                            End If
                        Else
                            If System.IO.File.Exists(Pfad) = False Then
                                ' In ANSI mode a missing file only records a note in LastError;
                                ' the binary FileOpen below creates it. The LockReadWrite share
                                ' mode makes that open throw while another handle has the file
                                ' open, which ends in the Catch and sets LastError.
                                LastError = "Die Datei " & Pfad & "existiert nicht und wird neu angelegt"
                            End If
                            Dim FileNo As Integer = FreeFile()

                            ' Zahl mit Punkt
                            If ReplaceCommaWithDot Then
                                If InStr(Wert, ",") > 0 Then
                                    Wert = Replace(Wert, ",", ".")
                                End If
                            End If

                            FileOpen(FileNo, Pfad, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                            FileClose(FileNo)
                        End If

                        If Pfad = "" Then
                            LastError = "Pfad zur INI-Datei fehlt"
                            Exit Sub
                        End If
                        If Pfad <> "" Then
                            ' A path whose folder does not exist is refused before the native
                            ' write; the value stays unwritten and LastError says why.
                            Dim Ordner As String = IO.Path.GetDirectoryName(Pfad)
                            If System.IO.Directory.Exists(Ordner) = False Then
                                LastError = "Pfad zur INI-Datei existiet nicht"
                                Exit Sub
                            End If
                            WaitForLock(Pfad)
                            Call WritePrivateProfileString(Sektion, Schlüssel, Wert, Pfad, ForceUnicode)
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
        ''' Stream counterpart of key deletion. It follows the same flow as WertSchreibenSTREAM but
        ''' removes the key from the temporary tree, so the file changes only on the next
        ''' DoWriteCacheFlush.
        ''' </summary>
        Private Function SchlüsselLöschenSTREAM(ByVal Sektion As String, ByVal Schlüssel As String, ByRef sFileStream As StreamReader, Optional ByVal sFileName As String = "") As StreamReader
            On Error Resume Next

            Dim bIniFile As IniFile = Nothing

            LastStreamChanged = True
            SchlüsselLöschenSTREAM = LastStream
            If Sektion <> "" And Schlüssel <> "" Then

                If sFileName = "" Then sFileName = Pfad
                If sFileName <> "" Then Pfad = sFileName

                ManageIniStream(sFileStream)
                If sFileStream Is Nothing Then
                    If sFileName <> "" Then
                        bIniFile = New IniFile(sFileName, MemCache)
                        LastStream = bIniFile.IniStream
                    End If
                Else
                    bIniFile = New IniFile(sFileStream, MemCache)
                End If

                If bIniFile Is Nothing Then
                    LastStream = Nothing
                Else
                    bIniFile.RemoveKey(Sektion, Schlüssel)

                    LastStream = bIniFile.IniStream

                    SchlüsselLöschenSTREAM = LastStream
                End If
                bIniFile = Nothing
            End If

            LastStreamChanged = True
            Err.Clear()
        End Function

        ''' <summary>
        ''' Object-cache key deletion: only the tree changes, and DataChanged is set for the next
        ''' FlushObject2Disk. The tree is built from Pfad on first use.
        ''' </summary>
        Public Sub SchlüsselLöschenOBJ(ByVal Sektion As String, ByVal Schlüssel As String)
            On Error Resume Next

            If Pfad <> "" Then
                If Trim(Sektion) <> "" And Trim(Schlüssel) <> "" Then

                    Interlocked.CompareExchange(Me.LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                    If LastIniFileObject Is Nothing = True Then
                    Else
                        DataChanged = True
                        LastIniFileObject.RemoveKey(Sektion, Schlüssel)
                    End If
                End If
            Else
                LastIniFileObject = Nothing
            End If
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Deletes one key through the active mode. The profile path passes Nothing as the value,
        ''' which the write function treats as a delete; it needs a non-empty Pfad whose folder
        ''' exists, but not the file itself. Exceptions from the object path are swallowed; those
        ''' from the profile path go to LastError.
        ''' </summary>
        Public Sub SchlüsselLöschen(ByVal Sektion As String, ByVal Schlüssel As String)
            If UseObjectCache Then
                Try
                    SchlüsselLöschenOBJ(Sektion, Schlüssel)
                Catch ex As Exception
                End Try
            ElseIf UseStreamWriteCache Then
                LastStream = SchlüsselLöschenSTREAM(Sektion, Schlüssel, LastStream, Me.Pfad)
            Else
                Try
                    If Pfad = "" Then
                        LastError = "Pfad zur INI-Datei fehlt"
                        Exit Sub
                    End If
                    If Pfad <> "" Then
                        Dim Ordner As String = IO.Path.GetDirectoryName(Pfad)
                        If System.IO.Directory.Exists(Ordner) = False Then
                            LastError = "Pfad zur INI-Datei existiert nicht"
                            Exit Sub
                        End If
                        WaitForLock(Pfad)
                        Call WritePrivateProfileString(Sektion, Schlüssel, Nothing, Pfad)
                        RemoveLockFile(Pfad)
                    End If
                Catch ex As Exception
                    LastError = ex.Message
                End Try
            End If
        End Sub

        ' gesamte Sektion löschen
        Private Function SektionLöschenSTREAM(ByVal Sektion As String, ByRef sFileStream As StreamReader, Optional ByVal sFileName As String = "") As StreamReader
            On Error Resume Next
            Dim bIniFile As IniFile = Nothing
            SektionLöschenSTREAM = LastStream
            LastStreamChanged = True
            If Sektion <> "" Then

                If sFileName = "" Then sFileName = Pfad
                If sFileName <> "" Then Pfad = sFileName

                ManageIniStream(sFileStream)
                If sFileStream Is Nothing Then
                    If sFileName <> "" Then
                        bIniFile = New IniFile(sFileName, MemCache)
                        LastStream = bIniFile.IniStream
                    End If
                Else
                    bIniFile = New IniFile(sFileStream, MemCache)
                End If

                If bIniFile Is Nothing Then
                    LastStream = Nothing
                Else
                    bIniFile.RemoveSection(Sektion)

                    LastStream = bIniFile.IniStream

                    SektionLöschenSTREAM = LastStream
                End If
                bIniFile = Nothing
            End If
            LastStreamChanged = True
            Err.Clear()
        End Function

        ''' <summary>
        ''' Object-cache section deletion: only a non-blank name touches the tree, and the change
        ''' waits for FlushObject2Disk.
        ''' </summary>
        Private Sub SektionLöschenObj(ByVal Sektion As String)
            On Error Resume Next

            If Pfad <> "" Then
                If Trim(Sektion) <> "" Then

                    Interlocked.CompareExchange(Me.LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                    If LastIniFileObject Is Nothing = True Then
                    Else
                        DataChanged = True
                        LastIniFileObject.RemoveSection(Sektion)
                    End If
                End If
            Else
                LastIniFileObject = Nothing
            End If
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Deletes a whole section through the active mode. On the profile path the file must
        ''' exist, DeletePrivateProfileSection removes the section with its keys, and LastStream is
        ''' dropped afterwards. Exceptions are written to the event log through
        ''' PlainHelperThreadSafe.WriteEventLog, and on the profile path also kept in LastError.
        ''' </summary>
        Public Sub SektionLöschen(ByVal Sektion As String)
            If UseObjectCache Then
                Try
                    SektionLöschenObj(Sektion)
                Catch ex As Exception
                    PlainHelperThreadSafe.WriteEventLog("Problem 1 in Sektion Loeschen: " & ex.Message, "Selravio", EventLogEntryType.Information, 0)
                End Try
            ElseIf UseStreamWriteCache Then
                LastStream = SektionLöschenSTREAM(Sektion, LastStream, Me.Pfad)
            Else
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
                    If LastStream Is Nothing = False Then
                        LastStream = Nothing
                    End If
                Catch ex As Exception
                    LastError = ex.Message
                    PlainHelperThreadSafe.WriteEventLog("Problem 2 in Sektion Loeschen: " & ex.Message, "Selravio", EventLogEntryType.Information, 0)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Flushes pending cached changes, then copies the file to Zielpfad. File.Copy without
        ''' overwrite throws when Zielpfad exists, so an existing copy is never replaced and the
        ''' message lands in LastError. The folder test checks the folder of Pfad, so a missing
        ''' target folder shows up as a Copy exception.
        ''' </summary>
        Public Sub BackupAnlegen(ByVal Zielpfad As String)
            DoWriteCacheFlush()
            Try
                If Pfad = "" Then
                    LastError = "Pfad zur INI-Datei fehlt"
                    Exit Sub
                End If

                If Pfad <> "" Then
                    Dim Ordner As String = IO.Path.GetDirectoryName(Pfad)
                    If System.IO.Directory.Exists(Ordner) = False Then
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
        ''' Flushes pending cached changes, then deletes the file. An empty Pfad or a missing file
        ''' only sets LastError.
        ''' </summary>
        Public Sub DateiLöschen()
            If Pfad = "" Then
                LastError = "Pfad zur INI-Datei fehlt"
                Exit Sub
            End If
            If Pfad <> "" Then
                DoWriteCacheFlush()
                Try
                    If System.IO.File.Exists(Pfad) = False Then
                        LastError = "Datei existiert nicht mehr"
                        Exit Sub
                    End If
                    WaitForLock(Pfad)
                    If System.IO.File.Exists(Pfad) Then
                        System.IO.File.Delete(Pfad)
                    End If
                    RemoveLockFile(Pfad)
                Catch ex As Exception
                    LastError = ex.Message
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Returns the text of FileName, or of Pfad when FileName is empty, after flushing pending
        ''' cached changes. Existence is tested with Dir, which also accepts wildcard patterns.
        ''' StreamReader decodes as UTF-8 unless a byte order mark says otherwise, while IniFile
        ''' reads in the default code page, so non-ASCII ANSI text can read differently here. Any
        ''' failure returns "".
        ''' </summary>
        Public Function ReadFile2String(ByVal FileName As String) As String
            On Error Resume Next
            ReadFile2String = ""
            If FileName = "" Then FileName = Pfad

            DoWriteCacheFlush()
            If FileName <> "" Then
                Err.Clear()
                If Dir(FileName) <> "" Then
                    If Err.Number = 0 Then
                        WaitForLock(FileName)
                        Dim StreamRead2 As System.IO.StreamReader = New System.IO.StreamReader(FileName)
                        ReadFile2String = StreamRead2.ReadToEnd()
                        StreamRead2.Close()
                        StreamRead2 = Nothing
                        RemoveLockFile(FileName)
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Object-cache section list. A passed name is used only when Pfad is empty, and then
        ''' becomes Pfad; the tree is always built from Pfad. Without a path or tree the result is
        ''' an empty array, not Nothing.
        ''' </summary>
        Private Function SectionListOBJ(Optional ByVal sFileName As String = "") As String()
            On Error Resume Next

            Dim SectionList() As String = New String() {}
            Dim SectionList_Recv() As String = New String() {}

            If sFileName = "" Then sFileName = Pfad
            If Pfad = "" Then Pfad = sFileName

            Array.Resize(SectionList, 0)
            Array.Resize(SectionList_Recv, 0)
            SectionListOBJ = SectionList_Recv

            If Pfad <> "" Then
                Interlocked.CompareExchange(Me.LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                If LastIniFileObject Is Nothing = False Then
                    SectionList = LastIniFileObject.SectionsARR
                    If SectionList Is Nothing = False Then
                        SectionList_Recv = SectionList
                    End If
                End If
            Else
                LastIniFileObject = Nothing
            End If
            SectionListOBJ = SectionList_Recv
            Err.Clear()
        End Function

        ''' <summary>
        ''' Lists the section names, sorted. Object mode uses the tree, and stream-read mode parses
        ''' the reader or file and returns only a non-empty list; otherwise the names come from
        ''' GetPrivateProfileSectionNamesA. Dim Buffer(Maxsize) allocates 32769 bytes because VB
        ''' array bounds are inclusive, and 32768 of them are offered to the API.
        ''' </summary>
        Public Function SectionList(Optional ByVal sFileName As String = "", Optional ByRef IniStream As System.IO.StreamReader = Nothing) As String()
            On Error Resume Next
            Const Maxsize = 32768
            Dim Buffer(Maxsize) As Byte

            Dim Gesamtliste() As String = New String() {}
            Dim EverythingOK As Boolean = False
            Dim SectionNames() As String = New String() {}

            If sFileName = "" Then sFileName = Pfad
            Array.Resize(SectionNames, 0)
            If UseObjectCache = True Then
                Gesamtliste = SectionListOBJ(sFileName)
            Else
                If UseStreamReadCache Then
                    Err.Clear()
                    ManageIniStream(IniStream)
                    Err.Clear()
                    If IniStream Is Nothing Then
                        If Filename <> "" Then
                            If System.IO.File.Exists(sFileName) Then
                                Dim AddIni As New IniFile(sFileName, MemCache)
                                SectionNames = AddIni.SectionsARR
                                Err.Clear()
                                If SectionNames.Length > 0 Then
                                    If Err.Number = 0 Then
                                        EverythingOK = True
                                        IniStream = AddIni.IniStream
                                        LastStream = IniStream
                                    End If
                                End If
                                AddIni = Nothing
                            End If
                        End If
                    Else
                        Dim AddIni As New IniFile(IniStream, MemCache)
                        SectionNames = AddIni.SectionsARR
                        Err.Clear()
                        If SectionNames.Length > 0 Then
                            If Err.Number = 0 Then
                                EverythingOK = True
                                IniStream = AddIni.IniStream
                                LastStream = IniStream
                            End If
                        End If
                        AddIni = Nothing
                    End If
                End If
                If EverythingOK Then
                    Return SectionNames
                End If

                WaitForLock(sFileName)
                GetPrivateProfileSectionNames(Buffer, Maxsize, sFileName)
                RemoveLockFile(sFileName)

                ' The ANSI function fills the buffer in the system's default code page.
                Dim Gesamtstring As String = Encoding.Default.GetString(Buffer)
                ' The whole buffer is decoded, the trailing zeros are trimmed, and the rest is
                ' split on the null separators. For example, a\0b\0\0 followed by zeros becomes
                ' a\0b and then {a, b}. An empty file leaves one empty entry, which is removed
                ' below.
                Gesamtliste = Gesamtstring.Trim(Chr(0)).Split(Chr(0))

                Err.Clear()
                If Gesamtliste.Length > 0 Then
                    If Err.Number = 0 Then
                        Array.Sort(Gesamtliste)
                    End If
                End If

                'Wenn nur ein leerer Eintrag enthalten ist, nicht dieses "Nichts" übernehmen
                If Gesamtliste.Length = 1 Then
                    ' A single blank name means the file had no sections, so callers get an empty
                    ' array.
                    If Trim(Gesamtliste(0)) = "" Then Array.Resize(Gesamtliste, 0)
                End If
                If Gesamtliste Is Nothing Then
                    Array.Resize(Gesamtliste, 0)
                End If
            End If

            Err.Clear()
            Return Gesamtliste
        End Function

        ''' <summary>
        ''' Object-cache variant of ValuePairs: returns name, Delimiter and value strings for the
        ''' section, sorted, with an empty Delimiter falling back to "=". As in SectionListOBJ, the
        ''' tree is built from Pfad, and sFileName only fills an empty Pfad.
        ''' </summary>
        Private Function ValuePairsObj(ByVal Sektion As String, Optional ByVal sFileName As String = "", Optional ByVal Delimiter As String = "=") As String()
            On Error Resume Next
            Dim KeyList() As String = New String() {}
            Dim KeyList_Recv() As String = New String() {}

            If Delimiter = "" Then Delimiter = "="

            If sFileName = "" Then sFileName = Pfad
            If Pfad = "" Then Pfad = sFileName
            Array.Resize(KeyList, 0)
            Array.Resize(KeyList_Recv, 0)
            ValuePairsObj = KeyList_Recv

            If Pfad <> "" Then
                If Sektion <> "" Then
                    Interlocked.CompareExchange(Me.LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                    If LastIniFileObject Is Nothing = True Then
                    Else
                        KeyList = LastIniFileObject.ValuePairs(Sektion, Delimiter)
                        If KeyList Is Nothing = True Then
                        Else
                            KeyList_Recv = KeyList
                        End If
                    End If
                End If
            Else
                LastIniFileObject = Nothing
            End If
            ValuePairsObj = KeyList_Recv
            Err.Clear()
        End Function

        ''' <summary>
        ''' Returns a section's entries as strings, sorted unless Sort is False. Object and stream
        ''' modes join name and value with Delimiter. The profile path returns the file's own
        ''' key=value text and ignores Delimiter. It decodes that text as UTF-16 when the shared
        ''' Unicode flag is set and in the default code page otherwise.
        ''' </summary>
        Public Function ValuePairs(ByVal Sektion As String, Optional ByVal sFileName As String = "", Optional ByRef IniStream As System.IO.StreamReader = Nothing, Optional ByVal Delimiter As String = "=", Optional ByVal Sort As Boolean = True) As String()
            On Error Resume Next

            Dim EverythingOK As Boolean = False

            Dim KeyList() As String = New String() {}
            Array.Resize(KeyList, 0)

            If sFileName = "" Then sFileName = Pfad

            If UseObjectCache Then
                KeyList = ValuePairsObj(Sektion, sFileName, Delimiter)
            Else
                If UseStreamReadCache Then
                    Err.Clear()
                    ManageIniStream(IniStream)
                    Err.Clear()
                    If IniStream Is Nothing Then

                        If sFileName <> "" Then
                            If System.IO.File.Exists(sFileName) Then
                                Dim AddIni As New IniFile(sFileName, MemCache)
                                KeyList = AddIni.ValuePairs(Sektion, Delimiter)
                                Err.Clear()
                                If KeyList.Length > 0 Then
                                    If Err.Number = 0 Then
                                        EverythingOK = True
                                        IniStream = AddIni.IniStream
                                        LastStream = IniStream
                                    End If
                                End If
                                AddIni = Nothing
                            End If
                        End If

                    Else

                        Dim AddIni As New IniFile(IniStream, MemCache)
                        KeyList = AddIni.ValuePairs(Sektion, Delimiter)
                        Err.Clear()
                        If KeyList.Length > 0 Then
                            If Err.Number = 0 Then
                                EverythingOK = True
                                IniStream = AddIni.IniStream
                                LastStream = IniStream
                            End If
                        End If
                        AddIni = Nothing
                    End If
                End If

                If EverythingOK Then
                Else
                    Dim Buffer(32768) As Byte
                    WaitForLock(sFileName)
                    Dim Length As Integer = 0
                    ' The helper shrinks Buffer to the bytes actually returned, so the decoding
                    ' below sees only real entries and their separating nulls.
                    Length = Get_PrivateProfileSectionString(Sektion, Buffer, 32768, sFileName)

                    RemoveLockFile(Filename)
                    If IniFileCache.DoForceUniCode Then
                        Dim Gesamtstring As String = Encoding.Unicode.GetString(Buffer)
                        KeyList = Gesamtstring.Trim(Chr(0)).Split(Chr(0))
                    Else
                        Dim Gesamtstring As String = Encoding.Default.GetString(Buffer)
                        KeyList = Gesamtstring.Trim(Chr(0)).Split(Chr(0))
                    End If

                    'Wenn nur ein Eintrag ohne Wert enthalten ist, nicht dieses "Nichts" übernehmen
                    If KeyList.Length = 1 Then
                        If Trim(KeyList(0)) = "" Then
                            Array.Resize(KeyList, 0)
                        ElseIf InStr(KeyList(0), "=") < 1 Then
                            Array.Resize(KeyList, 0)
                        End If
                    End If
                    Err.Clear()
                    ' With two or more entries, only non-blank lines containing "=" are kept,
                    ' growing the array one slot at a time. For example, a=1, ;note and b=2 become
                    ' {a=1, b=2}. Trailing nulls were trimmed, so the last entry is never empty
                    ' here, and the filter runs for every list of two or more.
                    If KeyList.Length > 1 And KeyList(UBound(KeyList)) <> "" Then
                        If Err.Number = 0 Then

                            Dim NewKeyList() As String = New String() {}

                            For i As Integer = LBound(KeyList) To UBound(KeyList)
                                Err.Clear()
                                If Trim(KeyList(i)) <> "" Then
                                    If Err.Number = 0 And InStr(KeyList(i), "=") > 0 Then
                                        Array.Resize(NewKeyList, NewKeyList.Length + 1)
                                        NewKeyList(NewKeyList.Length - 1) = KeyList(i)
                                    End If
                                End If
                            Next
                            KeyList = NewKeyList
                        End If
                    End If
                End If
            End If
            Err.Clear()
            ' Array.Sort compares the whole strings, so pairs come out ordered by key text first
            ' and value second.
            If Sort = True Then Array.Sort(KeyList)
            Return KeyList

        End Function

        ''' <summary>
        ''' Object-cache list of a section's key names, sorted. A blank section or a missing path
        ''' gives an empty array.
        ''' </summary>
        Private Function ValueListOBJ(ByVal Sektion As String, Optional ByVal sFileName As String = "") As String()
            On Error Resume Next
            Dim KeyList() As String = New String() {}
            Dim KeyList_Recv() As String = New String() {}

            If sFileName = "" Then sFileName = Pfad
            If Pfad = "" Then Pfad = sFileName
            Array.Resize(KeyList, 0)
            Array.Resize(KeyList_Recv, 0)
            ValueListOBJ = KeyList_Recv

            If Pfad <> "" Then
                If Trim(Sektion) <> "" Then
                    Interlocked.CompareExchange(Me.LastIniFileObject, New IniFile(Pfad, MemCache), Nothing)
                    If LastIniFileObject Is Nothing = True Then
                    Else
                        KeyList = LastIniFileObject.Values(Sektion)
                        If KeyList Is Nothing = True Then
                        Else
                            KeyList_Recv = KeyList
                        End If
                    End If
                End If
            Else
                LastIniFileObject = Nothing
            End If
            ValueListOBJ = KeyList_Recv
            Err.Clear()
        End Function

        Public Function ValueList(ByVal Sektion As String, Optional ByVal sFileName As String = "", Optional ByRef IniStream As System.IO.StreamReader = Nothing) As String()
            On Error Resume Next

            Dim KeyList() As String = New String() {}
            Dim EverythingOK As Boolean = False
            Dim PairList() As String = New String() {}
            Dim KeyList_Recv() As String = New String() {}
            Dim i As Integer = 0

            Array.Resize(KeyList, 0)
            Array.Resize(KeyList_Recv, 0)
            If sFileName = "" Then sFileName = Pfad
            Err.Clear()

            If UseObjectCache Then
                KeyList_Recv = ValueListOBJ(Sektion)
            Else

                If UseStreamReadCache Then
                    ManageIniStream(IniStream)
                    Err.Clear()
                    If IniStream Is Nothing Then
                        If sFileName <> "" Then
                            If System.IO.File.Exists(sFileName) Then
                                Dim AddIni As New IniFile(sFileName, MemCache)
                                KeyList = AddIni.Values(Sektion)
                                Err.Clear()
                                If KeyList.Length > 0 Then
                                    If Err.Number = 0 Then
                                        EverythingOK = True
                                        IniStream = AddIni.IniStream
                                        LastStream = IniStream
                                    End If
                                End If
                                AddIni = Nothing
                            End If
                        End If
                    Else

                        Dim AddIni As New IniFile(IniStream, MemCache)
                        KeyList = AddIni.Values(Sektion)
                        Err.Clear()
                        If KeyList.Length > 0 Then
                            If Err.Number = 0 Then
                                EverythingOK = True
                                IniStream = AddIni.IniStream
                                LastStream = IniStream
                            End If
                        End If
                        AddIni = Nothing
                    End If
                End If

                If EverythingOK Then
                    KeyList_Recv = KeyList
                Else

                    PairList = Me.ValuePairs(Sektion, sFileName, Nothing, "=", True)
                    If PairList Is Nothing Then

                    ElseIf PairList.Length > 0 Then
                        KeyList_Recv = PairList
                        For i = 0 To KeyList_Recv.Length - 1
                            KeyList_Recv(i) = Trim(KeyList_Recv(i))
                            If InStr(KeyList_Recv(i), "=") > 0 Then
                                KeyList_Recv(i) = Trim(Split(KeyList_Recv(i), "=")(0))
                            End If
                        Next
                    End If

                    If KeyList_Recv.Length = 1 Then
                        If Trim(KeyList_Recv(0)) = "" Then Array.Resize(KeyList_Recv, 0)
                    End If

                End If
            End If

            Err.Clear()
            Return KeyList_Recv
        End Function

#Region "LockFiles"
        ''' <summary>
        ''' Would write path.tlock holding PlainHelper.SecondsFromMidnight. UseLocks is True, so the
        ''' If Not UseLocks block is skipped and no file is written.
        ''' </summary>
        Private Sub CreateLockFile(ByVal tIniPath As String)
            On Error Resume Next

            Dim UseLocks As Boolean = True ' eigentlich soll gar kein Lock gemacht werden
            If Not UseLocks Then
                If tIniPath <> "" Then
                    If System.IO.File.Exists(tIniPath) Then
                        If Err.Number = 0 Then
                            RemoveLockFile(tIniPath)
                            System.IO.File.WriteAllText(tIniPath & ".tlock", CStr(PlainHelper.SecondsFromMidnight))
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Sub

        ''' <summary>
        ''' Deletes path.tlock inside the same If Not UseLocks block, so with UseLocks True this
        ''' does nothing.
        ''' </summary>
        Private Sub RemoveLockFile(ByVal tIniPath As String)
            On Error Resume Next

            Dim UseLocks As Boolean = True ' eigentlich soll gar kein Lock gemacht werden
            If Not UseLocks Then
                If tIniPath <> "" Then
                    If System.IO.File.Exists(tIniPath & ".tlock") Then
                        If Err.Number = 0 Then
                            System.IO.File.Delete(tIniPath & ".tlock")
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Sub

        ''' <summary>
        ''' With UseLocks True only the Else branch runs, and it calls the equally inactive
        ''' RemoveLockFile. Profile calls are therefore not serialized through lock files. In the
        ''' other branch, a present path.tlock would be polled with random pauses until it
        ''' disappears, cannot be read, or carries a stale stamp, after which an own lock file is
        ''' written.
        ''' </summary>
        Private Sub WaitForLock(ByVal tIniPath As String)
            On Error Resume Next
            Dim i As Long = 0
            Dim LockTime As Long = 0

            Dim UseLocks As Boolean = True ' eigentlich soll gar kein Lock gemacht werden
            If Not UseLocks Then
                If tIniPath <> "" Then
                    If System.IO.File.Exists(tIniPath) Then
                        If System.IO.File.Exists(tIniPath & ".tlock") Then

                            If ConstMaxLockWaitTimeMilliSEC < 2000 Then ConstMaxLockWaitTimeMilliSEC = 2000
                            For i = 1 To ConstMaxLockWaitTimeMilliSEC
                                If System.IO.File.Exists(tIniPath & ".tlock") = False Then Exit For
                                System.Threading.Thread.Sleep(PlainHelper.RandomNumberFromTo(CInt(ConstMaxLockWaitTimeMilliSEC) \ 100))

                                If System.IO.File.Exists(tIniPath & ".tlock") = False Then Exit For

                                Err.Clear()
                                If LockTime = 0 Then LockTime = CLng(System.IO.File.ReadAllText(tIniPath & ".tlock"))
                                If Err.Number <> 0 Or LockTime = 0 Then
                                    Exit For
                                ElseIf Math.Abs(PlainHelper.SecondsFromMidnight - LockTime) * 1000 > ConstMaxLockWaitTimeMilliSEC Then
                                    Exit For
                                End If
                                If System.IO.File.Exists(tIniPath & ".tlock") = False Then Exit For
                            Next
                        End If
                    End If
                End If
                CreateLockFile(tIniPath)
            Else
                ' Lockfiles ignorieren
                RemoveLockFile(tIniPath)
            End If
            Err.Clear()
        End Sub
#End Region

        ''' <summary>
        ''' Writes the object tree to disk through FlushObject2DiskTHREAD when DataChanged is set,
        ''' then returns the tree. Without changes the loop only runs 100 quick passes without
        ''' waiting, and with an empty Pfad nothing is written. An exception returns Nothing.
        ''' </summary>
        Public Function FlushObject2Disk() As IniFile
            Try
                Dim PollCounter As Integer = 0
                PollCounter = 0

                If Pfad <> "" Then
                    Dim DataChanged_oder_Exception As Boolean = False
                    PollCounter = 1

                    Do
                        Try
                            DataChanged_oder_Exception = DataChanged
                        Catch ex As Exception
                            DataChanged_oder_Exception = False
                        End Try
                        If DataChanged_oder_Exception Then
                            Try
                                FlushObject2DiskTHREAD()
                                Exit Do
                            Catch ex As Exception
                                Thread.Sleep(99)
                            End Try
                        End If
                        PollCounter = PollCounter + 1
                    Loop Until PollCounter > 100
                End If

                FlushObject2Disk = Me.LastIniFileObject
            Catch ex As Exception
                FlushObject2Disk = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs on the calling thread. It tries Flush_Object2Disk up to 50 times, 19 ms apart, so a
        ''' flush blocked by the re-entry guard gives up after about one second. Nothing happens
        ''' when Pfad is empty.
        ''' </summary>
        Private Sub FlushObject2DiskTHREAD()
            Dim Counter As Integer = 0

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

                If Not FlushIniFile Then Exit Sub

                Counter = 1
                Do
                    Try
                        bFlush = Flush_Object2Disk()
                    Catch ex As Exception
                        bFlush = False
                    End Try
                    If bFlush Then Exit Do
                    Thread.Sleep(19)
                    Counter = Counter + 1
                Loop Until Counter > 50

            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Saves the tree once and reports the outcome. It returns True when nothing changed or the
        ''' save ran without an exception, and False when another flush of this instance holds the
        ''' guard or Save threw. Saving needs object-cache mode, a tree, and a path containing both
        ''' a backslash and a colon; other paths, such as UNC paths, are skipped but still report
        ''' True.
        ''' </summary>
        Private Function Flush_Object2Disk() As Boolean
            Dim SaveData As String = ""
            Flush_Object2Disk = True

            If DataChanged = False Then Flush_Object2Disk = True
            If Me.FlushObject2Disk_Lock Then Flush_Object2Disk = False
            If FlushObject2Disk_Lock = False And Me.DataChanged Then
                FlushObject2Disk_Lock = True
                If Me.DataChanged Then
                    Dim CachePath As String = ""
                    Dim Counter As Integer = 0
                    If Me.UseObjectCache Then
                        If LastIniFileObject IsNot Nothing Then
                            If Pfad <> "" Then
                                If InStr(Pfad, "\") > 0 And InStr(Pfad, ":") > 0 Then
                                    Try
                                        ' Before saving, path.backup is created from the current
                                        ' file when no backup exists and the file has non-blank
                                        ' text, or refreshed when an existing backup is empty.
                                        ' LoadOld falls back to this backup when the main file is
                                        ' missing or tiny.
                                        CachePath = Pfad & ".backup"

                                        If IO.File.Exists(CachePath) = False Then
                                            If System.IO.File.Exists(Pfad) Then
                                                Dim F As New System.IO.FileInfo(Pfad)
                                                If F.Length > 0 Then
                                                    If System.IO.File.Exists(CachePath) = False Then
                                                        SaveData = System.IO.File.ReadAllText(Pfad)
                                                        If Trim(SaveData) <> "" Then
                                                            System.IO.File.WriteAllText(CachePath, SaveData)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Else
                                            Err.Clear()
                                            Dim F As New System.IO.FileInfo(CachePath)

                                            If F.Length = 0 Then
                                                If Err.Number = 0 AndAlso System.IO.File.Exists(Pfad) Then
                                                    If New System.IO.FileInfo(Pfad).Length > 0 Then
                                                        System.IO.File.Copy(Pfad, CachePath, True)
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' IniFile.Save writes only if the tree counts as loaded
                                        ' and changed, and SaveOld copies the written file to
                                        ' path.backup again.
                                        LastIniFileObject.Save(Pfad)

                                    Catch ex As Exception
                                        Flush_Object2Disk = False
                                    End Try
                                End If
                            End If
                        End If
                    End If
                End If
                FlushObject2Disk_Lock = False
            End If

        End Function

        ''' <summary>
        ''' In-memory INI tree. Sections and their keys live in hashtables with
        ''' InvariantCultureIgnoreCase keys, so [Net] and [NET] merge and a repeated key keeps the
        ''' last value read. Enumeration follows the hashtables rather than the file, so saved files
        ''' come out in hash order. Lines starting with # are dropped on load, Save leaves out keys
        ''' without a value, and file loads mirror their text into the shared cache and read it back
        ''' from there later.
        ''' </summary>
        Public Class IniFile

            ''' <summary>
            ''' Raised by SaveOld after a verified write, with the saved file name.
            ''' </summary>
            Public Event FileSaved(ByRef IniFileName As String)

            '  Variablendeklaration
            Private MemCache As Win32Cache = Nothing
            ''' <summary>
            ''' Set while a load runs, so the parameterless Load does not start a nested load.
            ''' </summary>
            Private IsLoadingSaving As Boolean = False
            ''' <summary>
            ''' Last text pushed to the shared cache. LoadOld and SaveOld skip the push when the new
            ''' text matches it, ignoring case and outer spaces.
            ''' </summary>
            Private LastAddedMemcache As String = ""
            Private Const Debugging As Boolean = False
            Private m_sections As Hashtable
            Private LastFileName As String = ""
            ''' <summary>
            ''' Tree change flag. Every IniFile mutator sets it, even AddSection for an existing
            ''' section; LoadOld clears it after a load and SaveOld after a verified write. Save and
            ''' SaveOld write nothing while it is False.
            ''' </summary>
            Private DataChanged As Boolean = False
            Private FileExistedOnOpen As Boolean = True
            Private DebugSectionCount As Integer = 0
            ''' <summary>
            ''' True only after a file load succeeded. Save writes nothing while it is False, so a
            ''' tree built from a stream or with the cache-only constructor is not saved unless a
            ''' file load happens.
            ''' </summary>
            Private FileLoaded As Boolean = False
            ''' <summary>
            ''' Re-entry guards: SaveLock around SaveTHREAD's retries and LoadLock around the
            ''' parameterless Load.
            ''' </summary>
            Private SaveLock As Boolean = False
            Private LoadLock As Boolean = False
            ''' <summary>
            ''' Lets CleanupFolder scan the folder at most once per IniFile object.
            ''' </summary>
            Private FolderCleanUpDone As Boolean = False
            ''' <summary>
            ''' Set when the file constructor gets no Win32Cache; loads and saves then skip every
            ''' cache read and write.
            ''' </summary>
            Private DoNotUseMemCache As Boolean = False
            ''' <summary>
            ''' One-entry lookup caches for GetSection, GetKeyValue and SetKeyValue. ClearCaches
            ''' drops them on removals and section renames so they do not keep pointing at removed
            ''' objects.
            ''' </summary>
            Private lastSection As IniFile.IniSection
            Private lastKey As IniFile.IniSection.IniKey

            Public Sub ClearCaches()
                Err.Clear()
                lastSection = Nothing
                lastKey = Nothing
                Err.Clear()
            End Sub

            Public Sub New()
                On Error Resume Next
                ' The case-insensitive comparer makes section lookups ignore case throughout the
                ' tree.
                m_sections = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
                Err.Clear()
            End Sub

            ' interner Konstruktor
            Public Sub New(ByRef Mem_Cache As Win32Cache)
                On Error Resume Next

                ' Constructor for cache access without a file, used by INIDatei.Add2Memcache and
                ' GetFromMemCache. DoNotUseMemCache stays False, and the file part of the cache
                ' key comes from the sFileName argument those calls pass.
                MemCache = Mem_Cache

                m_sections = New Hashtable(StringComparer.InvariantCultureIgnoreCase)

                Err.Clear()
            End Sub

            '  Konstruktor
            Public Sub New(ByVal sFileName As String, ByRef Mem_Cache As Win32Cache)
                On Error Resume Next
                MemCache = Mem_Cache

                m_sections = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
                ' Without a cache the object switches caching off, so LoadOld and SaveOld skip the
                ' cache entirely.
                If DoNotUseMemCache = False Then
                    If MemCache Is Nothing Then DoNotUseMemCache = True
                End If

                ' INI-Datei parsen und aufbauen
                If sFileName <> "" And InStr(sFileName, ":") > 0 And InStr(sFileName, "\") > 0 Then
                    Load(sFileName, False)
                    LastFileName = sFileName
                End If
                Err.Clear()
            End Sub

            Public Sub New(ByRef IniStream As System.IO.StreamReader, Optional ByRef Mem_Cache As Win32Cache = Nothing)
                On Error Resume Next
                MemCache = Mem_Cache

                m_sections = New Hashtable(StringComparer.InvariantCultureIgnoreCase)

                If IniStream Is Nothing Then

                Else
                    ' Load closes the passed reader after parsing, so the caller cannot read from
                    ' it afterwards.
                    Load(IniStream, False)
                End If
                Err.Clear()

            End Sub

            ''' <summary>
            ''' Opens the file as a new reader in the default code page, which the caller must
            ''' close. An empty name means LastFileName. A missing file gives Nothing and clears
            ''' LastFileName.
            ''' </summary>
            Public ReadOnly Property IniStream(ByVal sFileName As String) As System.IO.StreamReader
                Get
                    On Error Resume Next

                    If sFileName = "" Then sFileName = LastFileName
                    If sFileName <> "" Then
                        If System.IO.File.Exists(sFileName) Then
                            Err.Clear()
                            LastFileName = sFileName
                            Return New System.IO.StreamReader(sFileName, System.Text.Encoding.Default)
                        Else
                            Err.Clear()
                            LastFileName = ""
                            Return Nothing
                        End If
                    Else
                        Err.Clear()
                        LastFileName = ""
                        Return Nothing
                    End If
                    Err.Clear()
                    Return Nothing
                End Get
            End Property

            ''' <summary>
            ''' Parses a reader line by line into the tree, replacing it unless bMerge is True, and
            ''' closes the reader at the end. Lines before the first section header are skipped.
            ''' Inside a section, a line matching no pattern is added as a key with no value.
            ''' </summary>
            Public Sub Load(ByRef sFileStream As StreamReader, Optional ByVal bMerge As Boolean = False)
                On Error Resume Next

                IsLoadingSaving = True
                Dim StringCheck As String = ""
                Dim sFileName As String = ""

                If sFileStream Is Nothing = True Then
                Else
                    If bMerge = False Then RemoveAllSections()

                    Dim Section As INIDatei.IniFile.IniSection = Nothing
                    Dim sReadLine As String
                    Dim reMatch As System.Text.RegularExpressions.Match

                    With sFileStream
                        If sFileStream Is Nothing = True Then
                        Else
                            ' Only lines starting with # count as comments; a ;note line inside a
                            ' section becomes a key named ;note.
                            Dim regFullIniSectionfile As New System.Text.RegularExpressions.Regex("^([\s]*#.*)", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
                            ' The pattern needs at least two name characters between the brackets,
                            ' with no leading or trailing space or bracket, so [ net ] gives net.
                            ' A one-letter header such as [a] fails it and is handled by the
                            ' bracket fallback below.
                            Dim regIniSection As New System.Text.RegularExpressions.Regex("^[\s]*\[[\s]*([^\[\s].*[^\s\]])[\s]*\][\s]*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
                            Dim regIniValue As New System.Text.RegularExpressions.Regex("^\s*([^=]*[^\s])[^=]*=(.*)", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)

                            Do Until .EndOfStream
                                DataChanged = False
                                ' Each line is trimmed and stripped of null, LF and CR characters
                                ' before matching, so stray zeros or line-ending characters do not
                                ' break the patterns.
                                sReadLine = Replace(Trim(.ReadLine), Chr(0), "")
                                sReadLine = Replace(sReadLine, vbLf, "")
                                sReadLine = Replace(sReadLine, vbCr, "")
                                If sReadLine <> System.String.Empty Then

                                    ' check for comment
                                    reMatch = Nothing
                                    If regFullIniSectionfile.Match(sReadLine).Success Then
                                        reMatch = regFullIniSectionfile.Match(sReadLine)
                                        If Debugging Then Trace.WriteLine(System.String.Format("Skipping Comment: {0}", reMatch.Groups(0).Value))
                                        ' check for section
                                    ElseIf regIniSection.Match(sReadLine).Success Then
                                        reMatch = regIniSection.Match(sReadLine)

                                        If Debugging Then Trace.WriteLine(System.String.Format("Adding section [{0}]", reMatch.Groups(1).Value))
                                        StringCheck = Trim(reMatch.Groups(1).Value)
                                        Section = AddSection(StringCheck)
                                    ElseIf Left(Trim(sReadLine), 1) = "[" And Right(Trim(sReadLine), 1) = "]" Then

                                        sFileName = ""
                                        sFileName = Trim(sReadLine)

                                        If sFileName <> "" Then
                                            If Left(sFileName, 1) = "[" Then sFileName = Trim(Right(sFileName, Len(sFileName) - 1))
                                            If Right(sFileName, 1) = "]" Then sFileName = Trim(Left(sFileName, Len(sFileName) - 1))

                                            If Debugging Then Trace.WriteLine(System.String.Format("Adding section [{0}]", sFileName))
                                            StringCheck = sFileName
                                            Section = AddSection(sFileName)
                                        End If
                                    ElseIf regIniValue.Match(sReadLine).Success AndAlso Section IsNot Nothing Then

                                        reMatch = regIniValue.Match(sReadLine)

                                        If Debugging Then Trace.WriteLine(System.String.Format("Adding Key [{0}]=[{1}]", reMatch.Groups(1).Value, reMatch.Groups(2).Value))
                                        StringCheck = reMatch.Groups(1).Value
                                        StringCheck = reMatch.Groups(2).Value
                                        ' A repeated key within a section reuses the existing
                                        ' IniKey, so the later line's value wins.
                                        Section.AddKey(Trim(reMatch.Groups(1).Value)).Value = Trim(reMatch.Groups(2).Value)
                                    Else
                                        ' just add the unparsed data
                                        If Section IsNot Nothing Then
                                            If Debugging Then Trace.WriteLine(System.String.Format("Adding Key [{0}]", sReadLine))
                                            ' AddKey trims the line and leaves the value Nothing,
                                            ' so GetKeyValue returns Nothing for such a key rather
                                            ' than String.Empty.
                                            Section.AddKey(sReadLine)
                                        Else
                                            If Debugging Then Trace.WriteLine(System.String.Format("Skipping unknown type of data: {0}", sReadLine))
                                        End If
                                    End If
                                End If
                            Loop
                        End If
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
            ''' Lazy load from LastFileName. It runs only when nothing is loaded yet, no other load
            ''' is in progress, and the file exists with a length above zero. Save calls it so an
            ''' unloaded tree is filled from disk before writing.
            ''' </summary>
            Private Sub Load()
                On Error Resume Next
                If Not FileLoaded And Not LoadLock And Not IsLoadingSaving Then
                    LoadLock = True
                    If LastFileName <> "" Then
                        If System.IO.File.Exists(LastFileName) Then
                            Dim tFile As New System.IO.FileInfo(LastFileName)

                            If tFile.Length > 0 Then
                                If Err.Number = 0 Then
                                    Load(LastFileName, False)
                                End If
                            End If
                        End If
                    End If
                    LoadLock = False
                End If
                Err.Clear()
            End Sub

            ''' <summary>
            ''' Loads a file with retries: up to 50 rounds, each calling LoadOld and, on failure,
            ''' waiting 199 ms and calling it once more, so a file that never loads costs about ten
            ''' seconds. A round succeeds when LastSecond has a value; LoadOld sets it whenever it
            ''' returns True, so any successful parse ends the loop. From round 46 on, AllowNewFile
            ''' is True.
            ''' </summary>
            Public Sub Load(ByVal sFileName As String, Optional ByVal bMerge As Boolean = False)

                On Error Resume Next
                Dim FileTosetSize As Integer = 0
                Dim LastSecond As String = ""
                Dim AllowNewFile As Boolean = False

                IsLoadingSaving = True
                If sFileName = "" Then sFileName = LastFileName
                FileTosetSize = 1
                Do
                    If FileTosetSize > 45 Then AllowNewFile = True
                    Me.FileLoaded = Me.LoadOld(sFileName, bMerge, AllowNewFile)
                    If FileLoaded Then

                        LastSecond = ""
                        LastSecond = GetKeyValue("Selravio", "LastSecond")
                        If LastSecond <> "" Then
                            FileLoaded = True
                            LastFileName = sFileName
                            Exit Do
                        Else
                            FileLoaded = False
                        End If

                    Else
                        Thread.Sleep(199)
                        Me.FileLoaded = Me.LoadOld(sFileName, bMerge, AllowNewFile)
                        If FileLoaded Then

                            LastSecond = ""
                            LastSecond = GetKeyValue("Selravio", "LastSecond")
                            If LastSecond <> "" Then
                                FileLoaded = True
                                LastFileName = sFileName
                                Exit Do
                            Else
                                FileLoaded = False
                            End If
                        Else
                            Err.Clear()
                        End If
                    End If
                    FileTosetSize = FileTosetSize + 1
                Loop Until FileTosetSize > 50

                DebugSectionCount = m_sections.Count
                IsLoadingSaving = False
                Err.Clear()
            End Sub

            ''' <summary>
            ''' Fills the tree from the shared cache if it holds text for this file, and otherwise
            ''' from the file. A file that is missing or at most 10 bytes is first restored or
            ''' recreated. After a load that produced a section, it stamps LastSecond with
            ''' PlainHelper.SecondsFromMidnight, clears DataChanged and returns True; a cache hit
            ''' skips the disk entirely. Exceptions write "1" to a fixed registry value through
            ''' PlainHelper.RegistryRW_STR, are logged, and return False.
            ''' </summary>
            Private Function LoadOld(ByVal sFileName As String, Optional ByVal bMerge As Boolean = False, Optional ByVal AllowNewFile As Boolean = False) As Boolean

                '  Lauf- und Referenzvariablendeklarationen
                Dim Speichervariable As String = ""
                Dim NewFile As Boolean = False
                Dim EverythingOK As Boolean = False
                Dim DoNotUpdateCache As String = ""
                Dim ValuesFromMemCache As String = ""
                Dim ValuesFromMemCache_EmptyLine As String = ""
                Dim ValuesFromMemCache_IF_Not_emptyline As String = ""

                Try

                    Dim sSection As String = ""
                    Dim sSectionName As String = ""
                    Dim Section As INIDatei.IniFile.IniSection = Nothing

                    Dim sReadLine As String
                    Dim regIniComment As New System.Text.RegularExpressions.Regex("^([\s]*#.*)", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
                    Dim regIniSection As New System.Text.RegularExpressions.Regex("^[\s]*\[[\s]*([^\[\s].*[^\s\]])[\s]*\][\s]*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
                    Dim regIniValue As New System.Text.RegularExpressions.Regex("^\s*([^=]*[^\s])[^=]*=(.*)", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
                    Dim reMatch As System.Text.RegularExpressions.Match
                    Dim LineCount As Integer = 0
                    Dim IsLoaded As Boolean = False

                    If sFileName = "" Then sFileName = LastFileName

                    If DoNotUseMemCache Then
                        ValuesFromMemCache = ""
                    Else
                        ' The cache key is the lowercased file name plus @=@memfile@=@cache, with
                        ' @, =, \ and : removed, so c:\cfg\a.ini gives ccfga.inimemfilecache. A
                        ' key longer than 100 characters after that makes Win32Cache throw, which
                        ' leaves the result empty, so such long paths always load from disk.
                        ValuesFromMemCache = GetFromMemCache("MemFile", "Cache", sFileName)
                    End If
                    If ValuesFromMemCache <> "" Then
                        ' The cached value has the form seconds|process name|text, as LoadOld and
                        ' SaveOld write it. Both leading parts must be non-empty but are not
                        ' compared with anything, and the text must contain a CRLF. For example,
                        ' 3600|svc|[net]CRLFip=1CRLF loads section net with ip=1.
                        If InStr(ValuesFromMemCache, "|") > 0 Then

                            ValuesFromMemCache_EmptyLine = Split(ValuesFromMemCache, "|")(0)
                            If ValuesFromMemCache_EmptyLine <> "" Then

                                ' Right with Len minus the part's length minus 1 drops that part
                                ' and its | separator, leaving the rest.
                                ValuesFromMemCache = Right(ValuesFromMemCache, Len(ValuesFromMemCache) - Len(ValuesFromMemCache_EmptyLine) - 1)
                                If InStr(ValuesFromMemCache, "|") > 0 Then
                                    ValuesFromMemCache_IF_Not_emptyline = Split(ValuesFromMemCache, "|")(0)
                                    If ValuesFromMemCache_IF_Not_emptyline <> "" Then
                                        ValuesFromMemCache = Right(ValuesFromMemCache, Len(ValuesFromMemCache) - Len(ValuesFromMemCache_IF_Not_emptyline) - 1)
                                        If InStr(ValuesFromMemCache, vbCrLf) > 0 Then
                                            Dim NewContent() As String = Split(ValuesFromMemCache, vbCrLf)
                                            If NewContent.Length > 0 Then
                                                If bMerge = False Then
                                                    DebugSectionCount = 0
                                                    RemoveAllSections()
                                                End If
                                                For Each sReadLine In NewContent
                                                    DataChanged = False

                                                    sReadLine = Replace(sReadLine, Chr(0), "")
                                                    sReadLine = Replace(sReadLine, vbLf, "")
                                                    sReadLine = Replace(sReadLine, vbCr, "")

                                                    If Trim(Speichervariable) = "" Then Speichervariable = sReadLine

                                                    If sReadLine = System.String.Empty Then
                                                        Continue For
                                                    End If

                                                    ' check for comment
                                                    reMatch = Nothing
                                                    If regIniComment.Match(sReadLine).Success Then
                                                        reMatch = regIniComment.Match(sReadLine)
                                                        sSection = reMatch.Groups(0).Value
                                                        ' check for section
                                                    ElseIf regIniSection.Match(sReadLine).Success Then
                                                        reMatch = regIniSection.Match(sReadLine)
                                                        sSection = Trim(reMatch.Groups(1).Value)
                                                        Section = AddSection(sSection)

                                                    ElseIf Left(Trim(sReadLine), 1) = "[" And Right(Trim(sReadLine), 1) = "]" Then
                                                        sSectionName = ""
                                                        sSectionName = Trim(sReadLine)
                                                        If sSectionName <> "" Then
                                                            If Left(sSectionName, 1) = "[" Then sSectionName = Trim(Right(sSectionName, Len(sSectionName) - 1))
                                                            If Right(sSectionName, 1) = "]" Then sSectionName = Trim(Left(sSectionName, Len(sSectionName) - 1))
                                                            sSection = sSectionName
                                                            Section = AddSection(sSectionName)
                                                        End If
                                                    ElseIf regIniValue.Match(sReadLine).Success AndAlso Section IsNot Nothing Then

                                                        Dim sKey As String = ""
                                                        Dim sValue2 As String = ""

                                                        Dim PartCount As Integer = 0

                                                        ' Lines with exactly one = use the regex groups.
                                                        ' Other lines are split at the first = by hand, here
                                                        ' and in the file branch below, because the pattern
                                                        ' reads a=b=c as key a= with value c. The split
                                                        ' gives key a and value b=c.
                                                        PartCount = Split(sReadLine, "=").Length
                                                        If PartCount = 2 Then
                                                            reMatch = regIniValue.Match(sReadLine)
                                                            sKey = Trim(reMatch.Groups(1).Value)
                                                            sValue2 = Trim(reMatch.Groups(2).Value)
                                                        Else
                                                            sKey = Trim(Split(sReadLine, "=")(0))
                                                            sValue2 = Trim(Right(sReadLine, Len(sReadLine) - InStr(sReadLine, "=")))
                                                        End If
                                                        Section.AddKey(sKey).Value = sValue2
                                                        DoNotUpdateCache = DoNotUpdateCache & sReadLine & vbCrLf
                                                    End If
                                                Next ' sReadLine
                                                ' Cache text without any section falls through to
                                                ' the file load below, because IsLoaded stays False.
                                                If m_sections.Count > 0 Then
                                                    IsLoaded = True
                                                    EverythingOK = True
                                                    DataChanged = False
                                                    ' Setting the LastSecond marker here is what lets
                                                    ' Load accept a load served from the cache.
                                                    SetKeyValue("Selravio", "LastSecond", CStr(PlainHelper.SecondsFromMidnight))
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If IsLoaded = False Then
                        If sFileName = "" Then sFileName = LastFileName
                        If bMerge = False Then
                            DebugSectionCount = 0
                            RemoveAllSections()
                        End If
                        sSection = ""
                        If System.IO.File.Exists(sFileName) Then
                            Dim usFile As System.IO.FileInfo
                            usFile = New System.IO.FileInfo(sFileName)
                            ' A file of 10 bytes or less counts as new, whether or not it exists.
                            If usFile.Length > 10 Then
                                NewFile = False
                            Else
                                NewFile = True
                            End If
                        Else
                            NewFile = True
                        End If
                        Dim sFileStream As System.IO.StreamReader = Nothing
                        FileExistedOnOpen = True

                        Err.Clear()
                        If NewFile Then
                            Dim BackupContent As String = ""

                            ' A backup is restored only if it contains the marker section header
                            ' that LoadOld itself writes and a LastSecond= line, compared without
                            ' case; otherwise it is ignored. With AllowNewFile, an unusable backup
                            ' leads to a fresh marker file.
                            If System.IO.File.Exists(sFileName & ".backup") Then
                                BackupContent = System.IO.File.ReadAllText(sFileName & ".backup")
                                If BackupContent Is Nothing Then BackupContent = ""
                                If BackupContent <> "" Then
                                    If InStr(LCase(BackupContent), LCase("[Selravio]")) > 0 Then
                                        If InStr(LCase(BackupContent), LCase("LastSecond=")) <= 0 Then
                                            BackupContent = ""
                                        End If
                                    Else
                                        BackupContent = ""
                                    End If
                                End If
                                If BackupContent <> "" Then
                                    System.IO.File.WriteAllText(sFileName, BackupContent)
                                Else
                                    If AllowNewFile Then System.IO.File.WriteAllText(sFileName, "[Selravio]" & vbCrLf & "LastSecond=" & CStr(PlainHelper.SecondsFromMidnight) & vbCrLf)
                                End If
                            End If
                        End If
                        ' At this point, a missing file or one still at most 10 bytes is written
                        ' as the two-line marker text, so the parse below always has content
                        ' unless that write fails.
                        If System.IO.File.Exists(sFileName) Then
                            Dim usFile As System.IO.FileInfo
                            usFile = New System.IO.FileInfo(sFileName)

                            If usFile.Length > 10 Then
                                NewFile = False
                            Else
                                System.IO.File.WriteAllText(sFileName, "[Selravio]" & vbCrLf & "LastSecond=" & CStr(PlainHelper.SecondsFromMidnight) & vbCrLf)
                            End If
                        Else
                            System.IO.File.WriteAllText(sFileName, "[Selravio]" & vbCrLf & "LastSecond=" & CStr(PlainHelper.SecondsFromMidnight) & vbCrLf)
                        End If
                        If System.IO.File.Exists(sFileName) Then
                            Dim usFile As System.IO.FileInfo
                            usFile = New System.IO.FileInfo(sFileName)

                            If usFile.Length > 10 Then
                                LineCount = 1
                                ' Opening the reader is tried up to five times, 19 ms apart; if
                                ' all attempts fail the tree stays empty and the function returns
                                ' False.
                                Do
                                    If sFileStream Is Nothing = False Then
                                        sFileStream = Nothing
                                    End If

                                    Err.Clear()
                                    ' Read in the system's default code page, as Save writes it. A
                                    ' file starting with a byte order mark is decoded by that mark
                                    ' instead.
                                    sFileStream = New System.IO.StreamReader(sFileName, System.Text.Encoding.Default)
                                    If sFileStream Is Nothing = False Then
                                        If Err.Number = 0 Then
                                            Exit Do
                                        End If
                                    End If
                                    Thread.Sleep(19)
                                    LineCount = LineCount + 1
                                Loop Until LineCount > 5

                                If sFileStream IsNot Nothing Then
                                    With sFileStream
                                        Do Until .EndOfStream

                                            DataChanged = False
                                            sReadLine = Replace(Trim(.ReadLine), Chr(0), "")
                                            sReadLine = Replace(sReadLine, vbLf, "")
                                            sReadLine = Replace(sReadLine, vbCr, "")

                                            If Trim(Speichervariable) = "" Then Speichervariable = sReadLine

                                            If sReadLine = System.String.Empty Then Continue Do

                                            ' check for comment
                                            reMatch = Nothing
                                            If regIniComment.Match(sReadLine).Success Then
                                                reMatch = regIniComment.Match(sReadLine)
                                                sSection = reMatch.Groups(0).Value
                                                ' check for section
                                            ElseIf regIniSection.Match(sReadLine).Success Then
                                                reMatch = regIniSection.Match(sReadLine)
                                                sSection = Trim(reMatch.Groups(1).Value)
                                                Section = AddSection(sSection)

                                                ' Section and key lines are collected into
                                                ' DoNotUpdateCache for the shared cache, while
                                                ' comments and lines without = are not. Unlike Load
                                                ' with a reader, such lines do not become keys here.
                                                DoNotUpdateCache = DoNotUpdateCache & sReadLine & vbCrLf

                                            ElseIf Left(Trim(sReadLine), 1) = "[" And Right(Trim(sReadLine), 1) = "]" Then
                                                sSectionName = ""
                                                sSectionName = Trim(sReadLine)
                                                If sSectionName <> "" Then
                                                    If Left(sSectionName, 1) = "[" Then sSectionName = Trim(Right(sSectionName, Len(sSectionName) - 1))
                                                    If Right(sSectionName, 1) = "]" Then sSectionName = Trim(Left(sSectionName, Len(sSectionName) - 1))
                                                    sSection = sSectionName
                                                    Section = AddSection(sSectionName)
                                                    DoNotUpdateCache = DoNotUpdateCache & sReadLine & vbCrLf
                                                End If
                                            ElseIf regIniValue.Match(sReadLine).Success AndAlso Section IsNot Nothing Then

                                                Dim sKey As String = ""
                                                Dim sValue2 As String = ""

                                                Dim PartCount As Integer = 0

                                                PartCount = Split(sReadLine, "=").Length
                                                If PartCount = 2 Then
                                                    reMatch = regIniValue.Match(sReadLine)
                                                    sKey = Trim(reMatch.Groups(1).Value)
                                                    sValue2 = Trim(reMatch.Groups(2).Value)
                                                Else
                                                    sKey = Trim(Split(sReadLine, "=")(0))
                                                    sValue2 = Trim(Right(sReadLine, Len(sReadLine) - InStr(sReadLine, "=")))
                                                End If
                                                Section.AddKey(sKey).Value = sValue2
                                                DoNotUpdateCache = DoNotUpdateCache & sReadLine & vbCrLf
                                            End If
                                        Loop
                                        .Close()
                                    End With

                                    ' The file text is pushed to the cache only when it differs
                                    ' from the last pushed text, ignoring case and outer spaces.
                                    If DoNotUseMemCache Then
                                    ElseIf Trim(LCase(LastAddedMemcache)) = "" Or Trim(LCase(LastAddedMemcache)) <> Trim(LCase(DoNotUpdateCache)) Then
                                        Add2Memcache("MemFile", "Cache", PlainHelper.SecondsFromMidnight & "|" & Process.GetCurrentProcess.ProcessName & "|" & DoNotUpdateCache)
                                        LastAddedMemcache = DoNotUpdateCache
                                    End If

                                    DebugSectionCount = m_sections.Count
                                End If

                                sFileStream = Nothing
                                Err.Clear()
                                ' Stamping LastSecond marks the load as complete for Load's check.
                                ' Because it goes through SetKeyValue, it also sets DataChanged,
                                ' which is cleared right after.
                                If m_sections.Count > 0 Then
                                    SetKeyValue("Selravio", "LastSecond", CStr(PlainHelper.SecondsFromMidnight))
                                    EverythingOK = True
                                    DataChanged = False
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\Solar\restart", True, True) = "1"
                    PlainHelperThreadSafe.WriteEventLog4Solar("loadold: " & ex.Message, 324)
                End Try
                Err.Clear()
                LoadOld = EverythingOK
            End Function

            ''' <summary>
            ''' Writes the tree to sFileName, or to LastFileName when no name is given. It writes
            ''' only when the tree was loaded from a file and has changes. An unloaded tree is first
            ''' loaded from LastFileName, which replaces whatever it held in memory.
            ''' </summary>
            Public Sub Save(Optional ByVal sFileName As String = "")
                ' Wenn die Datei noch nicht geladen ist, aber gespeichert werden soll, wird jetzt geladen, um nicht später zum falschen Zeitpunkt zu laden
                If FileLoaded = False Then Load()
                ' Soll geschrieben werden?
                If FileLoaded And DataChanged Then
                    If sFileName = "" Then sFileName = LastFileName
                    If LastFileName = "" Then LastFileName = sFileName

                    Try
                        SaveTHREAD(sFileName)
                    Catch ex As Exception
                    End Try

                End If
            End Sub

            ''' <summary>
            ''' Runs on the calling thread under SaveLock. With a name, a loaded tree and at least
            ''' one section, it calls SaveOld until it succeeds: twice per round with 199 ms
            ''' between, for up to 50 rounds. SaveOld fails at once for a path without ":" and "\",
            ''' so such a save spends about ten seconds sleeping before giving up.
            ''' </summary>
            Public Sub SaveTHREAD(Optional ByVal sFileName As String = "")
                On Error Resume Next

                If Not SaveLock Then
                    SaveLock = True
                    Dim Counter As Integer = 0

                    If sFileName = "" Then sFileName = LastFileName
                    If LastFileName = "" Then LastFileName = sFileName

                    If sFileName <> "" And FileLoaded And Sections.Count > 0 Then
                        ' ist der Filename ein anderer oder wurden Daten geändert?
                        If LCase(Trim(sFileName)) <> LCase(Trim(LastFileName)) Or Me.DataChanged Then

                            ' Jetzt in die Datei speichern
                            Counter = 1
                            Do
                                Err.Clear()
                                If Me.SaveOld(sFileName) Then Exit Do
                                Thread.Sleep(199)
                                If Me.SaveOld(sFileName) Then
                                    Exit Do
                                End If
                                Counter = Counter + 1

                            Loop Until Counter > 50
                        End If
                    End If
                    SaveLock = False
                End If
                Err.Clear()
            End Sub

            ''' <summary>
            ''' Writes the tree to a temporary file beside the target, copies it over the target,
            ''' copies the target to target.backup and deletes the temporary file. Success requires
            ''' the target to exist afterwards with more than 5 bytes; it then clears DataChanged
            ''' and raises FileSaved. Having nothing to save also counts as success.
            ''' </summary>
            Private Function SaveOld(Optional ByVal sFileName As String = "") As Boolean
                Dim tmpFileString As String = ""
                Dim tmpSection As String = ""
                Err.Clear()
                SaveOld = False
                ' nichts zu speichern gilt als erfolgreich
                If Sections.Count = 0 Or FileLoaded = False Or DataChanged = False Then
                    SaveOld = True
                End If
                If Sections.Count > 0 And FileLoaded And DataChanged Then
                    If Err.Number = 0 Then
                        ' LastSecond is refreshed before writing, so each file written here
                        ' carries the marker key that Load checks.
                        SetKeyValue("Selravio", "LastSecond", CStr(PlainHelper.SecondsFromMidnight))


                        If sFileName = "" Then sFileName = LastFileName

                        Dim Counter As Integer = 0

                        If DataChanged = False Then
                            SaveOld = True
                        Else
                            Dim UniqueIdentifier As String = PlainHelper.GUIDstr
                            UniqueIdentifier = Replace(UniqueIdentifier, " ", "")
                            UniqueIdentifier = Replace(UniqueIdentifier, "-", "")
                            ' The temporary name is the target plus a dot and PlainHelper.GUIDstr
                            ' without spaces and dashes. CleanupFolder later treats files with a
                            ' final extension of exactly 32 characters as leftovers.
                            Dim TempFile As String = sFileName & "." & UniqueIdentifier
                            Try
                                ' alte Temp-Dateien im Ordner entfernen
                                CleanupFolder(TempFile)

                                'Datei schreiben
                                If InStr(sFileName, ":") > 0 And InStr(sFileName, "\") > 0 Then

                                    Dim sw As System.IO.StreamWriter = Nothing

                                    Counter = 1
                                    Do
                                        If sw Is Nothing = False Then
                                            sw = Nothing
                                        End If

                                        Err.Clear()
                                        ' Written in the system's default code page, as the ANSI
                                        ' profile functions read it, so a file converted by
                                        ' Convert2UniCode is stored in that code page again after
                                        ' this save.
                                        sw = New System.IO.StreamWriter(TempFile, False, System.Text.Encoding.Default)
                                        ' Creating the writer is tried up to five times, 199 ms
                                        ' apart. If all attempts fail, nothing is written and
                                        ' SaveOld stays False.
                                        If sw Is Nothing = False Then
                                            If Err.Number = 0 Then
                                                Exit Do
                                            End If
                                        End If
                                        Thread.Sleep(199)
                                        Counter = Counter + 1
                                    Loop Until Counter > 5

                                    If sw Is Nothing Then
                                        Err.Clear()
                                    Else
                                        sw.BaseStream.Seek(0, SeekOrigin.Begin)

                                        Err.Clear()
                                        For Each sec As IniFile.IniSection In Sections

                                            tmpSection = ""
                                            tmpSection = String.Format("[{0}]", sec.Name)
                                            If tmpSection <> "" Then

                                                tmpFileString = tmpFileString & tmpSection & vbCrLf

                                                sw.WriteLine(tmpSection)
                                            End If
                                            For Each key As IniFile.IniSection.IniKey In sec.Keys
                                                ' Keys with an empty value are left out, and so are
                                                ' keys whose value is Nothing, since VB compares
                                                ' Nothing equal to String.Empty. A section without
                                                ' keys is still written as a bare header.
                                                If key.Value <> String.Empty Then
                                                    tmpSection = ""

                                                    tmpSection = String.Format("{0}={1}", key.Name, key.Value)
                                                    If tmpSection <> "" Then
                                                        If Not DoNotUseMemCache Then
                                                            tmpFileString = tmpFileString & tmpSection & vbCrLf
                                                        End If

                                                        sw.WriteLine(tmpSection)
                                                    End If
                                                End If
                                            Next
                                        Next
                                        sw.Flush()
                                        sw.Close()
                                        sw = Nothing

                                        ' Text that differs from the last pushed text is stored in
                                        ' the shared cache, so later loads of the same file can
                                        ' read it from memory.
                                        If DoNotUseMemCache Then
                                        ElseIf Trim(LCase(LastAddedMemcache)) = "" Or Trim(LCase(LastAddedMemcache)) <> Trim(LCase(tmpFileString)) Then
                                            Add2Memcache("MemFile", "Cache", PlainHelper.SecondsFromMidnight & "|" & Process.GetCurrentProcess.ProcessName & "|" & tmpFileString)
                                            LastAddedMemcache = tmpFileString
                                        End If

                                        If System.IO.File.Exists(TempFile) Then

                                            'Datei zurückkopieren und Backup anlegen
                                            System.IO.File.Copy(TempFile, sFileName, True)

                                            System.IO.File.Copy(sFileName, sFileName & ".backup", True)

                                            ' Temp-Datei löschen.
                                            If System.IO.File.Exists(TempFile) Then System.IO.File.Delete(TempFile)

                                            If System.IO.File.Exists(sFileName) Then
                                                ' Datei wurde erfolgreich gespeichert.
                                                Dim tFile As New System.IO.FileInfo(sFileName)

                                                ' A target of 5 bytes or less counts as a failed
                                                ' save: DataChanged stays set and SaveTHREAD
                                                ' retries.
                                                If tFile.Length > 5 Then
                                                    DataChanged = False
                                                    SaveOld = True

                                                    RaiseEvent FileSaved(sFileName)
                                                End If
                                            End If
                                        Else
                                            PlainHelperThreadSafe.WriteEventLog4Solar("File Does not exist :" & sFileName, 6000)
                                        End If
                                    End If
                                End If

                            Catch ex As Exception
                                PlainHelperThreadSafe.WriteEventLog4Solar("Write exception" & ex.Message, 1000)
                                CleanupFolder(TempFile)
                                If System.IO.File.Exists(TempFile) Then
                                    System.IO.File.Delete(TempFile)
                                End If

                                SaveOld = False
                            End Try
                        End If
                    Else
                        Err.Clear()
                    End If
                Else
                    Err.Clear()
                End If
                Err.Clear()

            End Function

            ''' <summary>
            ''' Deletes leftover temporary files in the folder of FileInFolder, at most once per
            ''' IniFile object. A file qualifies when its path does not contain the current
            ''' temporary name, its last extension has exactly 32 characters, its name has at least
            ''' two dots, and its last access was over five minutes ago. The name before those dots
            ''' is not checked, so leftovers of other files in the folder go too.
            ''' </summary>
            Private Sub CleanupFolder(ByRef FileInFolder As String)
                On Error Resume Next
                Dim FileInFolder_Local As String = FileInFolder
                Dim Countings As Integer = 0

                Dim FoundString As String = ""
                Dim DotCount As Integer = 0
                Dim FilesCount As Long = 0

                If FileInFolder_Local <> "" And FolderCleanUpDone = False Then
                    If InStr(FileInFolder_Local, "\") > 0 And InStr(FileInFolder_Local, ".") > 0 Then
                        Dim ParentFolder As String = ""
                        Dim ParentFile As String = ""

                        ParentFile = Split(FileInFolder_Local, "\")(UBound(Split(FileInFolder_Local, "\")))

                        If ParentFile <> "" Then
                            If InStr(LCase(ParentFile), ".") > 0 Then
                                ' ParentFolder is the path up to and including the last backslash,
                                ' so C:\cfg\a.ini.x gives C:\cfg\.
                                ParentFolder = Left(FileInFolder_Local, Len(FileInFolder_Local) - Len(ParentFile))
                                If IO.Directory.Exists(ParentFolder) Then
                                    Dim Files() As String = System.IO.Directory.GetFiles(ParentFolder)
                                    Err.Clear()
                                    FilesCount = Files.Length
                                    If FilesCount > 0 Then
                                        FolderCleanUpDone = True
                                        If Err.Number = 0 Then
                                            For Each sFilename As String In Files

                                                If InStr(LCase(sFilename), LCase(FileInFolder)) = 0 Then
                                                    Countings = Countings + 1
                                                    FoundString = LCase(Split(sFilename, ".")(UBound(Split(sFilename, "."))))
                                                    ParentFile = Split(sFilename, "\")(UBound(Split(sFilename, "\")))

                                                    If FoundString.Length = 32 Then

                                                        DotCount = Split(ParentFile, ".").Length - 1
                                                        If DotCount > 1 Then

                                                            Dim MyFile As New System.IO.FileInfo(sFilename)
                                                            Dim MyDate As Date = MyFile.LastAccessTime
                                                            Dim difference As Long = Math.Abs(DateDiff(DateInterval.Minute, MyDate, Now()))
                                                            If difference > 5 Then
                                                                System.IO.File.Delete(sFilename)
                                                            End If

                                                        End If
                                                    End If
                                                    Select Case sFilename
                                                    End Select
                                                    If Countings > FilesCount Then Exit For

                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                Err.Clear()
            End Sub

            ' holt die gesamte Datei als Stream
            Public ReadOnly Property IniStream() As System.IO.StreamReader
                Get
                    On Error Resume Next
                    Dim MemStream As New System.IO.MemoryStream()
                    Dim IniReader As System.IO.StreamReader = Nothing
                    Dim MemWriter As System.IO.StreamWriter = New System.IO.StreamWriter(MemStream)
                    MemWriter.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                    For Each bIniFileSection As IniFile.IniSection In Sections

                        If Debugging Then Trace.WriteLine(String.Format("Writing Section: [{0}]", bIniFileSection.Name))

                        MemWriter.WriteLine(String.Format("[{0}]", bIniFileSection.Name))
                        For Each bIniFileSectionKey As IniFile.IniSection.IniKey In bIniFileSection.Keys
                            If bIniFileSectionKey.Value <> String.Empty Then

                                If Debugging Then Trace.WriteLine(String.Format("Writing Key: {0}={1}", bIniFileSectionKey.Name, bIniFileSectionKey.Value))
                                MemWriter.WriteLine(String.Format("{0}={1}", bIniFileSectionKey.Name, bIniFileSectionKey.Value))

                            Else

                                If Debugging Then Trace.WriteLine(String.Format("Writing Key: {0}", bIniFileSectionKey.Name))
                                MemWriter.WriteLine(String.Format("{0}", bIniFileSectionKey.Name))

                            End If
                        Next
                    Next
                    ' MemWriter is flushed but not closed, because closing it would also close
                    ' MemStream, which the returned reader still reads.
                    MemWriter.Flush()

                    IniReader = New System.IO.StreamReader(MemStream)
                    ' Rewinding MemStream and discarding the reader's buffer makes the reader
                    ' start at the first line.
                    MemStream.Seek(0, System.IO.SeekOrigin.Begin)
                    IniReader.DiscardBufferedData()
                    IniReader.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)

                    Return IniReader
                End Get
            End Property

            ''' <summary>
            ''' Returns the live Values collection of the section table, in hash order. Changing the
            ''' tree while iterating over it throws.
            ''' </summary>
            Public ReadOnly Property Sections() As ICollection
                Get
                    On Error Resume Next
                    If m_sections Is Nothing Then Load()

                    Return (m_sections.Values)
                End Get
            End Property

            ''' <summary>
            ''' Returns name, Delimiter and value for each key of the section, each part trimmed, as
            ''' a sorted array. With ":" a key ip of value 1.2 gives ip:1.2, and a key without a
            ''' value gives ip:. An unknown or blank section name gives an empty array.
            ''' </summary>
            Public Function ValuePairs(ByVal Section As String, Optional ByVal Delimiter As String = "=") As String()
                On Error Resume Next
                Dim KeyList() As IniSection.IniKey = New IniSection.IniKey() {}
                Dim KeyList_Recv() As String = New String() {}
                Dim Counter As Integer = 0

                If m_sections Is Nothing Then Load()

                Array.Resize(KeyList, 0)
                Array.Resize(KeyList_Recv, 0)

                If Section Is Nothing Then Section = ""
                If Section <> "" Then
                    Dim tSection As IniFile.IniSection
                    tSection = GetSection(Section)

                    If tSection Is Nothing Then
                    ElseIf tSection.Keys.Count > 0 Then
                        Array.Resize(KeyList, tSection.Keys.Count)

                        tSection.m_keys.Values.CopyTo(KeyList, 0)

                        Err.Clear()
                        If KeyList.Length > 0 Then
                            Array.Resize(KeyList_Recv, KeyList.Length)
                            For Counter = LBound(KeyList) To UBound(KeyList)
                                KeyList_Recv(Counter) = Trim(KeyList(Counter).GetName) & Delimiter & Trim(KeyList(Counter).GetValue)
                            Next
                        End If
                        Err.Clear()
                        If KeyList_Recv.Length > 0 Then
                            If Err.Number = 0 Then
                                Array.Sort(KeyList_Recv)
                            End If
                        End If
                    End If
                    tSection = Nothing
                End If
                Err.Clear()
                Return KeyList_Recv

            End Function

            ''' <summary>
            ''' Returns a section's key names, sorted. An unknown or blank section gives an empty
            ''' array.
            ''' </summary>
            Public Function Values(ByVal Section As String) As String()
                On Error Resume Next
                Dim KeyList() As String = New String() {}
                Array.Resize(KeyList, 0)

                If m_sections Is Nothing Then Load()

                If Section Is Nothing Then Section = ""
                If Section <> "" Then
                    Dim tSection As IniFile.IniSection
                    tSection = GetSection(Section)

                    If tSection Is Nothing Then
                    ElseIf tSection.Keys.Count > 0 Then
                        Array.Resize(KeyList, tSection.Keys.Count)
                        tSection.m_keys.Keys.CopyTo(KeyList, 0)
                        Err.Clear()
                        If KeyList.Length > 0 Then
                            If Err.Number = 0 Then
                                Array.Sort(KeyList)
                            End If
                        End If
                    End If
                    tSection = Nothing
                End If
                Err.Clear()
                Return KeyList
            End Function

            ''' <summary>
            ''' Returns the section names of the tree, sorted, or an empty array for an empty tree.
            ''' </summary>
            Public ReadOnly Property SectionsARR() As String()
                Get
                    On Error Resume Next
                    Dim KeyList() As String = New String() {}
                    Array.Resize(KeyList, 0)
                    Dim Counter As Integer = 0
                    If m_sections Is Nothing Then Load()
                    If m_sections.Count > 0 Then
                        Array.Resize(KeyList, m_sections.Count)
                        m_sections.Keys.CopyTo(KeyList, 0)

                        Array.Sort(KeyList)
                    End If
                    Err.Clear()
                    Return KeyList
                End Get
            End Property

            ''' <summary>
            ''' Returns the existing section with that name, matched without case, or creates one;
            ''' the name is trimmed. DataChanged is set even when nothing new was created, and the
            ''' section becomes the lookup cache entry.
            ''' </summary>
            Public Function AddSection(ByVal sSection As String) As IniFile.IniSection

                On Error Resume Next

                Dim s As IniFile.IniSection = Nothing
                If m_sections Is Nothing Then Load()

                DataChanged = True
                sSection = sSection.Trim()

                If m_sections.ContainsKey(sSection) Then
                    s = CType(m_sections(sSection), IniFile.IniSection)
                Else
                    s = New IniSection(Me, sSection)
                    m_sections(sSection) = s
                End If
                lastSection = s
                Err.Clear()
                Return s
            End Function

            ''' <summary>
            ''' The section is looked up after the lookup caches are cleared. An unknown name gives
            ''' Nothing, so the overload below returns False, but DataChanged is already set.
            ''' </summary>
            Public Function RemoveSection(ByVal sSection As String) As Boolean

                On Error Resume Next
                If m_sections Is Nothing Then Load()
                DataChanged = True
                Me.ClearCaches()
                sSection = sSection.Trim()
                Err.Clear()
                Return RemoveSection(GetSection(sSection))
            End Function

            ''' <summary>
            ''' Removes the section under its own stored name and clears the lookup caches. Nothing
            ''' returns False without touching DataChanged.
            ''' </summary>
            Public Function RemoveSection(ByVal Section As IniFile.IniSection) As Boolean

                If Section IsNot Nothing Then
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
            ''' Empties the tree, creating the table if needed, and marks it changed. Loads that do
            ''' not merge call it first.
            ''' </summary>
            Public Function RemoveAllSections() As Boolean
                On Error Resume Next
                Dim EverythingOK As Boolean = False
                ClearCaches()
                DataChanged = True

                If m_sections Is Nothing Then
                    m_sections = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
                    EverythingOK = True
                Else
                    If m_sections.Count > 0 Then
                        m_sections.Clear()
                    End If
                    EverythingOK = True
                End If

                Return EverythingOK
            End Function

            ''' <summary>
            ''' Looks up a section by trimmed name, first in the one-entry cache and then in the
            ''' table, and returns Nothing when it is absent. A table hit does not refresh the
            ''' cache.
            ''' </summary>
            Public Function GetSection(ByVal sSection As String) As IniFile.IniSection

                On Error Resume Next

                sSection = sSection.Trim()
                If m_sections Is Nothing Then Load()

                ' if its already built, just return it
                If lastSection IsNot Nothing Then

                    If LCase(Trim(lastSection.Name)) = LCase(Trim(sSection)) Then
                        Err.Clear()
                        Return lastSection
                    End If

                End If

                If m_sections.ContainsKey(sSection) Then
                    Err.Clear()
                    Return CType(m_sections(sSection), IniFile.IniSection)
                End If
                Err.Clear()
                Return Nothing
            End Function

            ''' <summary>
            ''' Returns a key's value: String.Empty when the section or key is missing, and Nothing
            ''' for a key that was read without a value. A hit updates both lookup caches; a missing
            ''' key still caches the section.
            ''' </summary>
            Public Function GetKeyValue(ByVal sSection As String, ByVal sKey As String) As String
                On Error Resume Next

                Dim s As IniFile.IniSection = Nothing
                If m_sections Is Nothing Then Load()

                If s Is Nothing Then
                    If lastSection Is Nothing Then
                    Else
                        If LCase(lastSection.Name) = LCase(sSection) Then s = lastSection
                    End If
                End If

                If s Is Nothing Then
                    s = GetSection(sSection)
                End If

                If s IsNot Nothing Then

                    Dim k As IniFile.IniSection.IniKey = Nothing

                    If lastKey IsNot Nothing Then
                        ' The cached key is reused only if the section's own lookup returns that
                        ' same object, so a same-named key from another section is never returned.
                        If LCase(Trim(lastKey.Name)) = LCase(Trim(sKey)) And s.GetKey(sKey) Is lastKey Then
                            k = lastKey
                        Else
                            k = s.GetKey(sKey)
                        End If
                    Else
                        k = s.GetKey(sKey)
                    End If

                    If k IsNot Nothing Then
                        lastKey = k
                        lastSection = s
                        Return k.Value
                    Else
                        lastSection = s
                    End If

                End If
                Err.Clear()
                Return String.Empty
            End Function

            ''' <summary>
            ''' Sets a key's value, creating the section and key as needed; Nothing becomes "". It
            ''' returns False only when no key could be made, as for a blank key name, in which case
            ''' a new empty section may still have been added.
            ''' </summary>
            Public Function SetKeyValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String) As Boolean
                On Error Resume Next

                Dim s As IniFile.IniSection = Nothing
                If sValue Is Nothing Then sValue = ""
                If m_sections Is Nothing Then Load()
                DataChanged = True
                If s Is Nothing Then
                    If lastSection Is Nothing Then
                    Else
                        If LCase(lastSection.Name) = LCase(sSection) Then s = lastSection
                    End If
                End If
                If s Is Nothing Then
                    s = GetSection(sSection)

                    If s Is Nothing Then
                        s = AddSection(sSection)
                    End If
                End If

                If s IsNot Nothing Then
                    Dim k As IniFile.IniSection.IniKey = Nothing

                    If lastKey IsNot Nothing Then
                        If LCase(Trim(lastKey.Name)) = LCase(Trim(sKey)) And s.GetKey(sKey) Is lastKey Then
                            k = lastKey
                        Else
                            k = s.AddKey(sKey)
                        End If
                    Else
                        k = s.AddKey(sKey)
                    End If
                    If k IsNot Nothing Then
                        k.Value = sValue
                        Err.Clear()
                        lastSection = s
                        Return True
                    End If
                End If
                Err.Clear()
                Return False
            End Function

            ''' <summary>
            ''' Stores sValue under file name, section and key joined by @=@, all lowercased; an
            ''' empty or space-only sFileName falls back to LastFileName. A blank value first stores
            ''' "" and then removes the entry, which closes this process's handle to it. Nothing
            ''' happens without MemCache, with caching off, or with an empty section or key.
            ''' </summary>
            Public Sub Add2Memcache(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, Optional ByVal sFileName As String = "")
                On Error Resume Next

                If DoNotUseMemCache = False Then
                    Dim tsFileName As String = sFileName
                    If Trim(Replace(tsFileName, " ", "")) = "" Then tsFileName = LastFileName

                    If MemCache Is Nothing Or Trim(tsFileName) = "" Then
                    Else
                        If sSection <> "" Then
                            If sKey <> "" Then
                                If Trim(sValue) <> "" Then
                                    MemCache.Assign(LCase(Trim(tsFileName)) & "@=@" & LCase(sSection) & "@=@" & LCase(sKey), sValue)
                                    Err.Clear()
                                Else
                                    MemCache.Assign(LCase(Trim(tsFileName)) & "@=@" & LCase(sSection) & "@=@" & LCase(sKey), "")
                                    MemCache.Remove(LCase(Trim(tsFileName)) & "@=@" & LCase(sSection) & "@=@" & LCase(sKey))
                                End If
                            End If
                        End If
                    End If
                End If
                Err.Clear()

            End Sub

            ' Wert aus dem gemeinsamen Speicher holen
            Public Function GetFromMemCache(ByVal sSection As String, ByVal sKey As String, Optional ByVal sFileName As String = "") As String
                On Error Resume Next

                Dim Ergebnis As String = ""
                If DoNotUseMemCache = False Then
                    Dim tsFileName As String = sFileName
                    If Trim(Replace(tsFileName, " ", "")) = "" Then tsFileName = LastFileName

                    If MemCache Is Nothing Or Trim(tsFileName) = "" Then
                    Else
                        Ergebnis = CStr(MemCache.Contents(LCase(Trim(tsFileName)) & "@=@" & LCase(sSection) & "@=@" & LCase(sKey)))
                    End If
                End If
                Return Ergebnis
            End Function

            ''' <summary>
            ''' Renames a section in the table; SetName refuses a name already used by another
            ''' section. The lookup caches are cleared either way.
            ''' </summary>
            Public Function RenameSection(ByVal sSection As String, ByVal sNewSection As String) As Boolean
                On Error Resume Next

                Dim bRet As Boolean = False

                If m_sections Is Nothing Then Load()

                Dim s As IniFile.IniSection = GetSection(sSection)

                If s IsNot Nothing Then
                    DataChanged = True
                    bRet = s.SetName(sNewSection)
                End If
                Err.Clear()
                Me.ClearCaches()
                Return bRet
            End Function

            ''' <summary>
            ''' Renames a key within a section. It returns False when the section or key is missing
            ''' or the new name is taken. DataChanged is set as soon as the section exists.
            ''' </summary>
            Public Function RenameKey(ByVal sSection As String, ByVal sKey As String, ByVal sNewKey As String) As Boolean
                On Error Resume Next

                If sNewKey Is Nothing Then sNewKey = ""
                If m_sections Is Nothing Then Load()

                Dim s As IniFile.IniSection = GetSection(sSection)

                If s IsNot Nothing Then

                    DataChanged = True
                    Dim k As IniFile.IniSection.IniKey = s.GetKey(sKey)

                    If k IsNot Nothing Then
                        Err.Clear()
                        Return k.SetName(sNewKey)
                    End If
                End If
                Me.ClearCaches()
                Err.Clear()
                Return False
            End Function

            ''' <summary>
            ''' Removes a key. Whenever the section exists, DataChanged is set and the caches are
            ''' cleared, even if the key does not exist.
            ''' </summary>
            Public Function RemoveKey(ByVal sSection As String, ByVal sKey As String) As Boolean

                On Error Resume Next

                If m_sections Is Nothing Then Load()

                Dim s As IniFile.IniSection = GetSection(sSection)

                If s IsNot Nothing Then
                    DataChanged = True
                    Me.ClearCaches()
                    Err.Clear()
                    Return s.RemoveKey(sKey)
                End If
                Me.ClearCaches()
                Err.Clear()
                Return False
            End Function

            ''' <summary>
            ''' A section: its name, a back reference to the owning IniFile used for renames, and a
            ''' case-insensitive key table that IniFile reads directly through the public m_keys.
            ''' </summary>
            Public Class IniSection

                ' variable declarations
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

                Public ReadOnly Property Keys() As ICollection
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
                ''' Returns the existing key, matched without case, or a new one whose value is
                ''' Nothing; a blank name returns Nothing. It does not mark the owning file as
                ''' changed; SetKeyValue does that.
                ''' </summary>
                Public Function AddKey(ByVal sKey As String) As IniKey
                    On Error Resume Next

                    sKey = sKey.Trim()
                    Dim k As IniKey = Nothing

                    If sKey.Length <> 0 Then
                        If m_keys.ContainsKey(sKey) Then
                            k = CType(m_keys(sKey), IniFile.IniSection.IniKey)
                        Else
                            k = New IniKey(Me, sKey)
                            m_keys(sKey) = k
                        End If
                    End If
                    Err.Clear()
                    Return k
                End Function

                Public Function RemoveKey(ByVal sKey As String) As Boolean
                    On Error Resume Next
                    Return RemoveKey(GetKey(sKey))
                End Function

                ''' <summary>
                ''' Removes the key under its own stored name; Nothing returns False.
                ''' </summary>
                Public Function RemoveKey(ByVal Key As IniFile.IniSection.IniKey) As Boolean

                    If Key IsNot Nothing Then
                        Try
                            m_keys.Remove(Key.Name)
                            Return True
                        Catch ex As Exception
                            Trace.WriteLine(ex.Message)
                        End Try
                    End If

                    Return False
                End Function

                ''' <summary>
                ''' Clears all keys without marking the owning file as changed, so Save writes this
                ''' only if another change set DataChanged.
                ''' </summary>
                Public Function RemoveAllKeys() As Boolean
                    On Error Resume Next

                    m_keys.Clear()
                    Return (m_keys.Count = 0)
                End Function

                Public Function GetKey(ByVal sKey As String) As IniFile.IniSection.IniKey

                    On Error Resume Next
                    sKey = sKey.Trim()

                    If m_keys.ContainsKey(sKey) Then
                        Err.Clear()
                        Return CType(m_keys(sKey), IniFile.IniSection.IniKey)
                    End If
                    Err.Clear()
                    Return Nothing
                End Function

                ''' <summary>
                ''' Renames the section. A blank name, or one used by another section, is refused,
                ''' while renaming to its own name succeeds. Otherwise the table entry moves to the
                ''' new name. RenameSection sets DataChanged; this method does not.
                ''' </summary>
                Public Function SetName(ByVal sSection As String) As Boolean

                    sSection = sSection.Trim()

                    If sSection.Length <> 0 Then
                        Dim s As IniFile.IniSection = m_pIniFile.GetSection(sSection)

                        If s IsNot Me AndAlso s IsNot Nothing Then
                            Return False
                        End If

                        Try
                            m_pIniFile.m_sections.Remove(m_sSection)
                            m_pIniFile.m_sections(sSection) = Me
                            m_sSection = sSection
                            Return True
                        Catch ex As Exception
                        End Try
                    End If

                    Return False
                End Function

                '   Diese Funktion erlaubt das Lesen des Namens einer Section.
                '   Es handelt sich dabei lediglich um eine Kopie des Namens,
                '   so dass das Original unberührt bleibt.
                Public Function GetName() As String
                    On Error Resume Next
                    Return m_sSection
                End Function

                ''' <summary>
                ''' A key: its name, its value (Nothing until assigned) and a back reference to its
                ''' section, used for renames.
                ''' </summary>
                Public Class IniKey
                    ' variable declarations
                    Private m_sKey As String
                    Private m_sValue As String
                    Private m_section As IniFile.IniSection

                    Protected Friend Sub New(ByVal parent As IniFile.IniSection, ByVal sKey As String)
                        On Error Resume Next
                        m_section = parent
                        m_sKey = sKey
                        Err.Clear()
                    End Sub

                    Public ReadOnly Property Name() As String
                        '  KeyName herausfinden
                        Get
                            On Error Resume Next
                            Return m_sKey
                        End Get
                    End Property

                    ''' <summary>
                    ''' The setter stores the value as given, including Nothing; SetValue below
                    ''' turns Nothing into "" instead.
                    ''' </summary>
                    Public Property Value() As String
                        '   KeyValue
                        Get
                            On Error Resume Next
                            Return m_sValue
                        End Get
                        Set(ByVal Value As String)
                            On Error Resume Next
                            m_sValue = Value
                        End Set
                    End Property

                    Public Sub SetValue(ByVal sValue As String)
                        On Error Resume Next
                        If sValue Is Nothing Then sValue = ""
                        m_sValue = sValue
                    End Sub

                    Public Function GetValue() As String
                        ' KeyValue lesen
                        On Error Resume Next
                        Return m_sValue
                    End Function

                    ''' <summary>
                    ''' Renames the key within its section. A blank name, or one used by another
                    ''' key, is refused, while renaming to its own name succeeds.
                    ''' </summary>
                    Public Function SetName(ByVal sKey As String) As Boolean
                        ' KeyName ändern
                        sKey = sKey.Trim()

                        If sKey.Length <> 0 Then
                            Dim k As IniFile.IniSection.IniKey = m_section.GetKey(sKey)

                            If k IsNot Me AndAlso k IsNot Nothing Then
                                Return False
                            End If

                            Try
                                m_section.m_keys.Remove(m_sKey)
                                m_section.m_keys(sKey) = Me
                                m_sKey = sKey
                                Return True
                            Catch ex As Exception
                                Trace.WriteLine(ex.Message)
                            End Try
                        End If

                        Return False
                    End Function

                    Public Function GetName() As String
                        ' KeyName
                        On Error Resume Next
                        Return m_sKey
                    End Function

                End Class

            End Class

        End Class

        ''' <summary>
        ''' Win32 declarations for the named mutex and file-mapping code below: security structures,
        ''' advapi32 and kernel32 functions, access and wait constants, and two helpers.
        ''' </summary>
        Friend Class ApiHelper
            Friend Structure SECURITY_ATTRIBUTES
                Friend nLength As Integer
                Friend lpSecurityDescriptor As IntPtr
                Friend bInheritHandle As Integer
            End Structure

            ''' <summary>
            ''' Absolute-format security descriptor that InitializeSecurityDescriptor fills. Callers
            ''' pin it and pass its address through SECURITY_ATTRIBUTES.
            ''' </summary>
            Friend Structure SECURITY_DESCRIPTOR
                Friend Revision As Byte
                Friend Sbz1 As Byte
                Friend Control As Integer
                Friend Owner As Integer
                Friend Group As Integer
                Friend Sacl As ACL
                Friend Dacl As ACL
            End Structure

            Friend Structure ACL
                Friend AclRevision As Byte
                Friend Sbz1 As Byte
                Friend AclSize As Short
                Friend AceCount As Short
                Friend Sbz2 As Short
            End Structure

            Friend Structure ACE_HEADER
                Friend AceStructure As Byte
                Friend AceFlags As Byte
                Friend AceSize As Short
            End Structure

            Friend Structure ACCESS_ALLOWED_ACE
                Friend Header As ACE_HEADER
                Friend Mask As Integer
                Friend SidStart As Integer
            End Structure

            Friend Structure ACCESS_DENIED_ACE
                Friend Header As ACE_HEADER
                Friend Mask As Integer
                Friend SidStart As Integer
            End Structure

            Friend Structure SID_IDENTIFIER_AUTHORITY
                <MarshalAs(UnmanagedType.ByValArray, ArraySubType:=UnmanagedType.U1, SizeConst:=6)> _
                Friend Value() As Byte
            End Structure

            Friend Declare Function InitializeSecurityDescriptor Lib "advapi32.dll" ( _
                ByRef pSecurityDescriptor As SECURITY_DESCRIPTOR, _
                ByVal dwRevision As Integer) As Integer

            Friend Declare Function SetSecurityDescriptorDacl Lib "advapi32.dll" ( _
                ByRef pSecurityDescriptor As SECURITY_DESCRIPTOR, _
                ByVal bDaclPresent As Integer, _
                ByVal pDacl As IntPtr, _
                ByVal bDaclDefaulted As Integer) As Integer

            Friend Declare Function AllocateAndInitializeSid Lib "advapi32.dll" ( _
                ByRef pIdentifierAuthority As SID_IDENTIFIER_AUTHORITY, _
                ByVal nSubAuthorityCount As Byte, _
                ByVal nSubAuthority0 As Integer, _
                ByVal nSubAuthority1 As Integer, _
                ByVal nSubAuthority2 As Integer, _
                ByVal nSubAuthority3 As Integer, _
                ByVal nSubAuthority4 As Integer, _
                ByVal nSubAuthority5 As Integer, _
                ByVal nSubAuthority6 As Integer, _
                ByVal nSubAuthority7 As Integer, _
                ByRef lpPSid As IntPtr) As Integer

            Friend Declare Function GetLengthSid Lib "advapi32.dll" (ByRef pSid As IntPtr) As Integer
            Friend Declare Function IsValidSid Lib "advapi32.dll" (ByVal pSid As IntPtr) As Integer

            Friend Declare Function InitializeAcl Lib "advapi32.dll" ( _
                ByRef pAcl As Byte, ByVal nAclLength As Integer, ByVal dwAclRevision As Integer) As Integer

            Friend Declare Function AddAccessDeniedAce Lib "advapi32.dll" (ByRef pAcl As Byte, ByVal dwAceRevision As Integer, ByVal AccessMask As Integer, ByVal pSid As IntPtr) As Integer
            Friend Declare Function AddAccessAllowedAce Lib "advapi32.dll" (ByRef pAcl As Byte, ByVal dwAceRevision As Integer, ByVal AccessMask As Integer, ByVal pSid As IntPtr) As Integer

            Friend Declare Function CreateMutex Lib "kernel32" Alias _
                "CreateMutexA" (ByRef lpMutexAttributes As SECURITY_ATTRIBUTES, _
                ByVal bInitialOwner As Integer, ByVal lpName As String) As Integer

            Friend Declare Sub FreeSid Lib "advapi32.dll" (ByRef pSid As IntPtr)
            Friend Declare Function GetSidIdentifierAuthority Lib "advapi32.dll" (ByRef pSid As IntPtr) As IntPtr
            Friend Declare Function ReleaseMutex Lib "kernel32" (ByVal hMutex As Integer) As Integer

            Friend Declare Function OpenMutex Lib "kernel32" Alias _
                "OpenMutexA" (ByVal dwDesiredAccess As Integer, _
                ByVal bInheritHandle As Integer, ByVal lpName As String) As Integer
            Friend Declare Function WaitForSingleObject Lib "kernel32" _
                (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer

            Public Declare Function CreateFileMapping Lib "kernel32" Alias "CreateFileMappingA" ( _
                ByVal hFile As IntPtr, _
                ByRef lpFileMappigAttributes As SECURITY_ATTRIBUTES, _
                ByVal flProtect As Integer, _
                ByVal dwMaximumSizeHigh As Integer, _
                ByVal dwMaximumSizeLow As Integer, _
                ByVal lpName As String) As Integer

            Public Declare Function OpenFileMapping Lib "kernel32" Alias "OpenFileMappingA" ( _
                ByVal dwDesiredAccess As Integer, _
                ByVal bInheritHandle As Integer, _
                ByVal lpName As String) As Integer

            <DllImport("kernel32", CharSet:=CharSet.Auto, SetLastError:=True)> _
            Public Shared Function MapViewOfFile(ByVal hFileMappingObject As Integer, ByVal dwDesiredAccess As Integer, ByVal dwFileOffsetHigh As Integer, ByVal dwFileOffsetLow As Integer, ByVal dwNumberOfBytesToMap As Integer) As IntPtr
            End Function

            <DllImport("kernel32")> _
            Friend Shared Function UnmapViewOfFile(ByVal lpBaseAddress As IntPtr) As Boolean
            End Function

            <DllImport("kernel32", SetLastError:=True)> _
            Friend Shared Function CloseHandle(ByVal hFile As IntPtr) As Boolean
            End Function

            ''' <summary>
            ''' Page protection for CreateFileMapping that grants read and write access to the
            ''' mapped memory.
            ''' </summary>
            Friend Const PAGE_READWRITE As Integer = 4

            Friend Const SECURITY_WORLD_RID As Integer = 0
            Friend Const ACL_REVISION As Byte = 2

            Friend Const WRITE_DAC As Integer = &H40000
            Friend Const WRITE_OWNER As Integer = &H80000
            Friend Const GENERIC_ALL As Integer = &H10000000

            Friend Const SECURITY_DESCRIPTOR_REVISION As Integer = 1

            Friend Const SYNCHRONIZE As Integer = &H100000
            Friend Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
            Friend Const MUTANT_QUERY_STATE As Integer = &H1
            ''' <summary>
            ''' Combines to &amp;H1F0001: standard rights &amp;HF0000, SYNCHRONIZE &amp;H100000 and
            ''' query state &amp;H1.
            ''' </summary>
            Friend Const MUTEX_ALL_ACCESS As Integer = (STANDARD_RIGHTS_REQUIRED Or SYNCHRONIZE Or MUTANT_QUERY_STATE)
            Friend Const MUTEX_MODIFY_STATE As Integer = &H1

            Private Const FORMAT_MESSAGE_FROM_SYSTEM As Integer = &H1000

            Friend Const STATUS_ABANDONED_WAIT_0 As Integer = &H80
            Friend Const STATUS_WAIT_0 As Integer = &H0

            ''' <summary>
            ''' Results of WaitForSingleObject that Win32Mutex.Wait tells apart; any other value
            ''' raises an exception there.
            ''' </summary>
            Friend Const WAIT_TIMEOUT As Integer = &H102
            Friend Const WAIT_ABANDONED As Integer = &H80
            Friend Const WAIT_OBJECT_0 As Integer = &H0

            ''' <summary>
            ''' -1 is the all-ones value the wait functions treat as no timeout.
            ''' </summary>
            Friend Const INFINITE As Integer = -1

            ''' <summary>
            ''' Returns the address the object had while it was pinned, as a 32-bit Integer; the pin
            ''' is released before returning.
            ''' </summary>
            Friend Shared Function VarPtr(ByVal o As Object) As Integer
                Dim gch As GCHandle, oIntPtr As IntPtr, result As Integer
                gch = GCHandle.Alloc(o, GCHandleType.Pinned)
                oIntPtr = gch.AddrOfPinnedObject()
                result = oIntPtr.ToInt32()
                gch.Free()
                Return result
            End Function

            <DllImport("kernel32")> _
            Private Shared Function FormatMessage(ByVal dwFlags As Integer, ByVal lpSource As IntPtr, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As StringBuilder, ByVal nSize As Integer, ByVal Arguments As IntPtr) As Integer
            End Function

            ''' <summary>
            ''' Turns a Win32 error code into the system message text. FormatMessage returns the
            ''' number of characters written, so a failure gives 0 and an empty string.
            ''' </summary>
            Friend Shared Function GetWin32ErrorMessage(ByVal lcError As Integer) As String
                Dim sb As New StringBuilder(1024)
                Dim nChars As Integer = FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM, IntPtr.Zero, lcError, 0, sb, 1024, IntPtr.Zero)

                Return sb.ToString(0, nChars)
            End Function
        End Class

        ' Mutex-Klasse für Interprozess-Synchronisation
        Friend NotInheritable Class Win32Mutex
            Implements IDisposable

            ''' <summary>
            ''' Handle of the named mutex, 0 until Create runs. Every Wait calls Create, so an
            ''' instance serves one Wait, Release and Close cycle, which is how Win32Cache uses it.
            ''' CreateMutex on an existing name opens that mutex, so instances with the same name
            ''' share one lock across processes.
            ''' </summary>
            Private mMutex As Integer = 0
            Private mName As String = ""

            Public Sub New(ByVal lcName As String)
                mName = lcName
            End Sub

            ''' <summary>
            ''' Builds a security descriptor without a DACL, pins it for the call, and creates or
            ''' opens the named mutex without taking ownership. Every failure throws with the Win32
            ''' message or code.
            ''' </summary>
            Private Sub Create()
                Dim fSD As New ApiHelper.SECURITY_DESCRIPTOR()
                Dim pACL As IntPtr = System.IntPtr.Zero
                Dim rtn As Integer

                rtn = ApiHelper.InitializeSecurityDescriptor(fSD, ApiHelper.SECURITY_DESCRIPTOR_REVISION)

                If rtn = 0 Then
                    Throw New System.Exception("InitializeSecurityDescriptor failed: " & _
                        ApiHelper.GetWin32ErrorMessage(System.Runtime.InteropServices.Marshal.GetLastWin32Error()))
                End If

                ' No DACL is set, so the mutex gets the default DACL of this user's token.
                rtn = ApiHelper.SetSecurityDescriptorDacl(fSD, 0, _
                    New System.IntPtr(0), 0)

                If rtn = 0 Then
                    Throw New System.Exception("SetSecurityDescriptorDacl failed: " & _
                        ApiHelper.GetWin32ErrorMessage(System.Runtime.InteropServices.Marshal.GetLastWin32Error()))
                End If

                Dim sa As New ApiHelper.SECURITY_ATTRIBUTES()
                sa.nLength = System.Runtime.InteropServices.Marshal.SizeOf(sa)
                sa.bInheritHandle = 0
                ' The descriptor stays pinned until CreateMutex has read it.
                Dim gch As GCHandle = GCHandle.Alloc(fSD, GCHandleType.Pinned)
                sa.lpSecurityDescriptor = gch.AddrOfPinnedObject()

                mMutex = ApiHelper.CreateMutex(sa, 0, mName)
                gch.Free()
                If mMutex = 0 Then
                    Throw New Exception("CreateMutex failed: " & Runtime.InteropServices.Marshal.GetLastWin32Error().ToString())
                End If
            End Sub

            '  Auf den Mutex warten (INFINITE steht für unbegrenztes Warten)
            Public Sub Wait()
                ' Blocks with no timeout until the mutex is owned. An abandoned mutex is reported
                ' as an exception although ownership was granted, and Win32Cache's Finally blocks
                ' still release it.
                Create()

                Select Case ApiHelper.WaitForSingleObject(mMutex, ApiHelper.INFINITE)
                    Case ApiHelper.WAIT_OBJECT_0
                        Exit Select
                    Case ApiHelper.WAIT_TIMEOUT
                        Throw New Exception("Timed out waiting for mutex-ownership.")
                    Case ApiHelper.WAIT_ABANDONED
                        Throw New Exception("WAIT_ABANDONED returned by WaitForSingleObject")
                    Case Else
                        Throw New Exception("Unexpected result returned by WaitForSingleObject")
                End Select
            End Sub

            '  Den Mutex freigeben
            Public Sub Release()
                ' Does nothing when Create never ran; otherwise it releases ownership and throws
                ' if the calling thread does not own the mutex.
                If mMutex <> 0 Then
                    If ApiHelper.ReleaseMutex(mMutex) = 0 Then
                        Throw New Exception("ReleaseMutex failed: " & Runtime.InteropServices.Marshal.GetLastWin32Error().ToString())
                    End If
                    ' The handle is kept, so Close still closes it.
                End If
            End Sub

            ''' <summary>
            ''' Closes the handle once. The SyncLock and the reset to 0 make a second Close or
            ''' Dispose do nothing.
            ''' </summary>
            Private Sub Dispose(ByVal lcDisposing As Boolean)
                SyncLock Me
                    If mMutex <> 0 Then
                        Dim h As New IntPtr(mMutex)
                        ApiHelper.CloseHandle(h)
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
        ''' Access rights for MapViewOfFile and OpenFileMapping: Assign maps with all access, and
        ''' Contents with read access.
        ''' </summary>
        <Flags()> _
        Friend Enum Win32FileMapAccess As Integer
            FILE_MAP_COPY = &H1
            FILE_MAP_WRITE = &H2
            FILE_MAP_READ = &H4
            FILE_MAP_ALL_ACCESS = &HF001F
        End Enum

        Public NotInheritable Class Win32Cache
            Implements IDisposable
            ''' <summary>
            ''' Prefix for every mapping and mutex name this cache creates.
            ''' </summary>
            Private m_strCacheName As String = ""
            ''' <summary>
            ''' Handles of the mappings this instance created, keyed by mapping name. An open handle
            ''' keeps the named memory alive for other processes until Remove or Dispose closes it.
            ''' </summary>
            Private m_objCache As New Hashtable()

            Public Sub New(ByVal lcCacheName As String)
                m_strCacheName = lcCacheName
            End Sub

            Private Sub FormatLKEY(ByRef lcKey As String)
                If Object.Equals(lcKey, Nothing) OrElse lcKey.Length = 0 Then
                    Throw New ArgumentNullException("lcKey is null or empty.")
                End If

                lcKey = Trim(Replace(lcKey, "@", ""))
                lcKey = Replace(lcKey, "=", "")
                lcKey = Replace(lcKey, "\", "")
                lcKey = Trim(Replace(lcKey, ":", ""))

                lcKey = lcKey.Trim()
            End Sub

            ''' <summary>
            ''' Rejects a key that is null, empty, or longer than 100 characters after trimming. The
            ''' trim does not change the caller's string.
            ''' </summary>
            Private Sub ValidateKey(ByVal lcKey As String)
                If Object.Equals(lcKey, Nothing) OrElse lcKey.Length = 0 Then
                    Throw New ArgumentNullException("lcKey is null or empty.")
                End If

                lcKey = lcKey.Trim()

                If lcKey.Length > 100 Then
                    Throw New ArgumentException("lcKey is too long.")
                End If
            End Sub

            ''' <summary>
            ''' Stores a serializable value under a key. It serializes the value with
            ''' BinaryFormatter and takes the key's named mutex. It then closes any mapping this
            ''' instance already made for the key and creates a pagefile-backed mapping of payload
            ''' length plus 4 bytes. It writes a 4-byte length header followed by the payload. The
            ''' mapping handle stays in m_objCache, so the data outlives the call.
            ''' </summary>
            Public Sub Assign(ByVal lcKey As String, ByVal lcData As Object)
                Dim oM As System.IO.MemoryStream = Nothing
                Dim [oF] As Runtime.Serialization.Formatters.Binary.BinaryFormatter = Nothing
                Dim oID As Win32Mutex = Nothing
                Dim nSharedMem As Integer
                nSharedMem = 0

                FormatLKEY(lcKey)
                ValidateKey(lcKey)

                If Object.Equals(lcData, Nothing) Then
                    Throw New ArgumentNullException("lcData is null.")
                Else
                    Dim nMemPtr As IntPtr
                    Try
                        oM = New System.IO.MemoryStream()
                        [oF] = New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                        [oF].Serialize(oM, lcData)
                        oM.Seek(0, System.IO.SeekOrigin.Begin)

                        oID = New Win32Mutex(GetMutexHandleName(lcKey))
                        oID.Wait()

                        Dim strMapName As String = GetFileMappingName(lcKey)
                        Dim nPosition As Integer
                        Dim nBytesRead As Integer

                        ' alte Daten aus dem Cache löschen
                        If m_objCache.ContainsKey(strMapName) = True Then Remove(lcKey)
                        Dim lcRetVal As Integer
                        Dim fSD As New ApiHelper.SECURITY_DESCRIPTOR()

                        lcRetVal = ApiHelper.InitializeSecurityDescriptor(fSD, ApiHelper.SECURITY_DESCRIPTOR_REVISION)

                        If lcRetVal = 0 Then
                            Throw New System.Exception("InitializeSecurityDescriptor failed: " & _
                              ApiHelper.GetWin32ErrorMessage(System.Runtime.InteropServices.Marshal.GetLastWin32Error()))
                        End If

                        ' No DACL is set, so the mapping gets the default DACL of this user's
                        ' token and processes under other accounts cannot open it.
                        lcRetVal = ApiHelper.SetSecurityDescriptorDacl(fSD, 0, _
                            New System.IntPtr(0), 0)

                        If lcRetVal = 0 Then
                            Throw New System.Exception("SetSecurityDescriptorDacl failed: " & _
                                ApiHelper.GetWin32ErrorMessage(System.Runtime.InteropServices.Marshal.GetLastWin32Error()))
                        End If

                        Dim sa As New ApiHelper.SECURITY_ATTRIBUTES()
                        sa.nLength = System.Runtime.InteropServices.Marshal.SizeOf(sa)
                        sa.bInheritHandle = 0
                        Dim gch As GCHandle = GCHandle.Alloc(fSD, GCHandleType.Pinned)
                        sa.lpSecurityDescriptor = gch.AddrOfPinnedObject()

                        ' gemeinsamen Speicher erzeugen
                        nSharedMem = ApiHelper.CreateFileMapping(New IntPtr(-1), _
                            sa, ApiHelper.PAGE_READWRITE, 0, CType(oM.Length + 4, Integer), strMapName)
                        gch.Free()

                        If nSharedMem = 0 Then
                            Throw New System.IO.IOException("CreateFileMapping failed: " & _
                                ApiHelper.GetWin32ErrorMessage(Runtime.InteropServices.Marshal.GetLastWin32Error()))
                        Else
                            m_objCache(strMapName) = nSharedMem
                        End If

                        nMemPtr = ApiHelper.MapViewOfFile(nSharedMem, _
                            Win32FileMapAccess.FILE_MAP_ALL_ACCESS, _
                            0, 0, CInt(oM.Length) + 4)

                        If Object.Equals(nMemPtr, IntPtr.Zero) Then
                            Throw New System.IO.IOException("MapViewOfFile failed: " & ApiHelper.GetWin32ErrorMessage(Runtime.InteropServices.Marshal.GetLastWin32Error()))
                        End If

                        ' The first 4 bytes hold the payload length; Contents reads them before
                        ' mapping the rest.
                        Runtime.InteropServices.Marshal.WriteInt32(nMemPtr, 0, CInt(oM.Length))

                        nPosition = 4
                        Dim buffer(1023) As Byte

                        ' Copies the payload in 1024-byte chunks after the header. The loop stops
                        ' after a read shorter than the buffer, so 2500 bytes go as 1024, 1024 and
                        ' 452.
                        Do
                            nBytesRead = oM.Read(buffer, 0, buffer.Length)

                            If nBytesRead > 0 Then
                                Runtime.InteropServices.Marshal.Copy(buffer, 0, New IntPtr(nMemPtr.ToInt32() + nPosition), nBytesRead)
                                nPosition = nPosition + nBytesRead
                            End If
                        Loop While nBytesRead = buffer.Length

                    Catch ex As Exception
                        ' The caller must learn that nothing was stored.
                        Throw
                    Finally
                        If Not Object.Equals(nMemPtr, IntPtr.Zero) Then
                            ApiHelper.UnmapViewOfFile(nMemPtr)
                        End If

                        If Not Object.Equals(oID, Nothing) Then
                            oID.Release()
                            oID.Close()
                        End If

                        If Not Object.Equals(oM, Nothing) Then
                            oM.Close()
                        End If
                    End Try
                End If
            End Sub

            ''' <summary>
            ''' Reads a value any process stored under the key. It opens the mapping by name,
            ''' read-only, and maps 4 bytes to learn the payload length. It then reopens the
            ''' mapping, maps length plus 4 bytes, and deserializes the payload through
            ''' StringOnlyBinder. A stored length of 0 returns Nothing, a missing mapping throws an
            ''' IOException, and the whole read runs under the key's named mutex.
            ''' </summary>
            Public Function Contents(ByVal lcKey As String) As Object
                Dim oID As Win32Mutex = Nothing

                FormatLKEY(lcKey)
                ValidateKey(lcKey)

                oID = New Win32Mutex(GetMutexHandleName(lcKey))

                Dim strMapName As String
                Dim nSharedMem As Integer
                Dim oReader As System.IO.BinaryReader
                Dim nMemLength As Integer
                Dim nMemPtr As IntPtr
                Try
                    oID.Wait()

                    strMapName = GetFileMappingName(lcKey)
                    ' Readers open the mapping read-only. Mappings created by any process can be
                    ' read, not just those in m_objCache.
                    nSharedMem = ApiHelper.OpenFileMapping(Win32FileMapAccess.FILE_MAP_READ, 0, strMapName)

                    If nSharedMem <= 0 Then
                        Throw New System.IO.IOException("No cache named " & lcKey & " was found: " & ApiHelper.GetWin32ErrorMessage(Runtime.InteropServices.Marshal.GetLastWin32Error()))
                    End If

                    oReader = Nothing
                    nMemLength = 0
                    Try
                        nMemPtr = ApiHelper.MapViewOfFile(nSharedMem, Win32FileMapAccess.FILE_MAP_READ, 0, 0, 4)
                        If Object.Equals(nMemPtr, IntPtr.Zero) Then
                            Throw New System.IO.IOException("MapViewOfFailed failed: " & ApiHelper.GetWin32ErrorMessage(Runtime.InteropServices.Marshal.GetLastWin32Error()))
                        End If

                        nMemLength = Runtime.InteropServices.Marshal.ReadInt32(nMemPtr)
                    Finally
                        If Not Object.Equals(oReader, Nothing) Then
                            oReader.Close()
                        End If

                        ' The first handle is closed once the length has been read; the second
                        ' phase opens the mapping again by name.
                        ApiHelper.CloseHandle(New IntPtr(nSharedMem))

                        If Not Object.Equals(nMemPtr, IntPtr.Zero) Then
                            ApiHelper.UnmapViewOfFile(nMemPtr)
                        End If
                    End Try

                    If nMemLength = 0 Then
                        Return Nothing
                    End If

                    strMapName = GetFileMappingName(lcKey)
                    nSharedMem = ApiHelper.OpenFileMapping(Win32FileMapAccess.FILE_MAP_READ, 0, strMapName)

                    If nSharedMem <= 0 Then
                        Throw New System.IO.IOException("OpenFileMapping failed: " & _
                            ApiHelper.GetWin32ErrorMessage(Runtime.InteropServices.Marshal.GetLastWin32Error()))
                    End If
                    Try
                        nMemPtr = ApiHelper.MapViewOfFile(nSharedMem, Win32FileMapAccess.FILE_MAP_READ, 0, 0, nMemLength + 4)

                        If Object.Equals(nMemPtr, IntPtr.Zero) Then
                            Dim nError As Integer = Runtime.InteropServices.Marshal.GetLastWin32Error()
                            Throw New System.IO.IOException(nError.ToString())
                        End If

                        ' Dim data(n) allocates n + 1 bytes, so one zero byte follows the payload;
                        ' the formatter stops at the end of the serialized object.
                        Dim data(nMemLength) As Byte
                        Runtime.InteropServices.Marshal.Copy(New IntPtr(nMemPtr.ToInt32() + 4), data, 0, nMemLength)

                        Dim oM As New System.IO.MemoryStream(data)
                        oM.Seek(0, System.IO.SeekOrigin.Begin)
                        Dim [oF] As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                        [oF].Binder = New StringOnlyBinder()
                        Dim Result As Object = [oF].Deserialize(oM)
                        oM.Close()

                        Return Result
                    Finally
                        ApiHelper.CloseHandle(New IntPtr(nSharedMem))
                        If Not Object.Equals(nMemPtr, IntPtr.Zero) Then
                            ApiHelper.UnmapViewOfFile(nMemPtr)
                        End If
                    End Try
                Finally
                    oID.Release()
                    oID.Close()
                End Try
            End Function

            ''' <summary>
            ''' Closes this instance's handle to the key's mapping and forgets it; once no process
            ''' holds a handle, the named memory is gone. Keys this instance did not create are left
            ''' alone, and the key length is not checked here.
            ''' </summary>
            Public Sub Remove(ByVal lcKey As String)
                Dim oID As Win32Mutex = Nothing

                FormatLKEY(lcKey)

                oID = New Win32Mutex(GetMutexHandleName(lcKey))

                Try
                    oID.Wait()

                    ' eindeutigen Namen bilden
                    Dim strMapName As String = GetFileMappingName(lcKey)
                    ' wenn vorhanden, freigeben
                    If m_objCache.ContainsKey(strMapName) = True Then
                        Dim int_Memory_Pointer As Integer = CInt(m_objCache(strMapName))
                        ApiHelper.CloseHandle(New IntPtr(int_Memory_Pointer))
                        m_objCache.Remove(strMapName)
                    End If
                Finally
                    oID.Release()
                    oID.Close()
                End Try
            End Sub

            ''' <summary>
            ''' Public Dispose; runs the private overload under a lock on this instance.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                GC.SuppressFinalize(Me)
                Dispose(True)
            End Sub

            Private Sub Dispose(ByVal lcDisposing As Boolean)
                SyncLock Me
                    If lcDisposing AndAlso m_objCache.Count > 0 Then
                        Dim strKeys(m_objCache.Count - 1) As String
                        m_objCache.Keys.CopyTo(strKeys, 0)

                        For nI As Integer = 0 To strKeys.GetUpperBound(0)
                            Remove(strKeys(nI))
                        Next
                    End If
                End SyncLock
            End Sub

            ''' <summary>
            ''' Mapping and mutex names share the prefix and the formatted key, differing only in
            ''' mmf_ versus mutex_. Without a Global\ prefix both names live in the caller's session
            ''' namespace, so processes in different sessions do not see each other's entries.
            ''' </summary>
            Private Function GetFileMappingName(ByVal lcKey As String) As String
                FormatLKEY(lcKey)
                Return m_strCacheName & "mmf_" & lcKey
            End Function

            Private Function GetMutexHandleName(ByVal lcKey As String) As String
                FormatLKEY(lcKey)
                Return m_strCacheName & "mutex_" & lcKey
            End Function

            ' Im gemeinsamen Speicher werden nur Zeichenketten erwartet
            Private NotInheritable Class StringOnlyBinder
                Inherits System.Runtime.Serialization.SerializationBinder

                ''' <summary>
                ''' Resolves only System.String; any other type name in the payload makes
                ''' deserialization throw a SerializationException, which Contents passes on to its
                ''' caller.
                ''' </summary>
                Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
                    If typeName = GetType(String).FullName Then Return GetType(String)
                    Throw New System.Runtime.Serialization.SerializationException("Type not allowed in cache: " & typeName)
                End Function
            End Class
        End Class

    End Class

#End Region

End Namespace
