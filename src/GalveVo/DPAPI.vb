' Wraps the Windows DPAPI calls in crypt32.dll to protect and unprotect strings and byte arrays,
' and uses them to launch Remote Desktop sessions with credentials filled in. Strings travel as
' UTF-8 and Base64, while byte arrays are copied into unmanaged DATA_BLOB buffers that each call
' allocates and frees in its own Finally block. CallRDP picks an .rdp file and copies it to a temp
' path. SaveRDPFile then rewrites the address, user, domain and a DPAPI-encrypted password in that
' copy, and CallRDP starts mstsc.exe on it and deletes it. SaveRDPFile gets missing credentials
' through UserPassword, which reads Cache first and otherwise asks a late-bound COM credential
' provider. Cache.AbortRDPStart and My.Settings.rdpfile are shared across these steps, so CallRDP
' checks the flag and restores the setting after SaveRDPFile returns.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

Namespace GalveVo

Public Class DPAPI

#Region " Windows API Functions "

    ''' <summary>
    ''' The native functions take and fill DATA_BLOB structures by reference. CryptUnprotectData
    ''' also hands back the description that was stored at protect time through its ByRef string
    ''' argument.
    ''' </summary>
    Private Declare Auto Function CryptProtectData Lib "crypt32.dll" (ByRef pPlainText As DATA_BLOB, ByVal szDescription As String, ByRef pEntropy As DATA_BLOB, ByVal pReserved As IntPtr, ByRef pPrompt As CRYPTPROTECT_PROMPTSTRUCT, ByVal dwFlags As Integer, ByRef pCipherText As DATA_BLOB) As Boolean

    Private Declare Unicode Function CryptUnprotectData Lib "crypt32.dll" (ByRef pCipherText As DATA_BLOB, ByRef pszDescription As String, ByRef pEntropy As DATA_BLOB, ByVal pReserved As IntPtr, ByRef pPrompt As CRYPTPROTECT_PROMPTSTRUCT, ByVal dwFlags As Integer, ByRef pPlainText As DATA_BLOB) As Boolean

    ''' <summary>
    ''' Flag values passed in dwFlags: 1 suppresses any DPAPI user interface, and 4 scopes the key
    ''' to the machine instead of the current user.
    ''' </summary>
    Private Const CRYPTPROTECT_UI_FORBIDDEN As Integer = 1
    Private Const CRYPTPROTECT_LOCAL_MACHINE As Integer = 4

#End Region

#Region " Private Structures "

    ''' <summary>
    ''' Sequential layout keeps the field order the native prompt structure expects. Only its size
    ''' is ever set, because InitPrompt leaves every other field empty.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Friend Structure CRYPTPROTECT_PROMPTSTRUCT
        Public cbSize As Integer
        Public dwPromptFlags As Integer
        Public hwndApp As IntPtr
        Public szPrompt As String
    End Structure

    ''' <summary>
    ''' cbData is the byte count and pbData points at unmanaged memory. Whoever allocates pbData
    ''' must free it, which the Encrypt and Decrypt Finally blocks do for all three blobs.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Friend Structure DATA_BLOB
        Public cbData As Integer
        Public pbData As IntPtr
    End Structure

#End Region

#Region " Public Enumerations "

    ''' <summary>
    ''' Only MachineKey changes behaviour: Encrypt ORs in the local-machine flag for it, and UserKey
    ''' adds no scope flag.
    ''' </summary>
    Public Enum KeyType As Integer
        UserKey = 1
        MachineKey = 2
    End Enum

#End Region

#Region " Private Shared Members "

    ''' <summary>
    ''' Read only by the one-argument Encrypt overload.
    ''' </summary>
    Private Shared defaultKeyType As KeyType = KeyType.UserKey

#End Region

#Region " Private Shared Methods "

    ''' <summary>
    ''' cbSize is filled from the marshaled size of the structure, giving the native call an empty
    ''' prompt with no window and no text.
    ''' </summary>
    Private Shared Sub InitPrompt(ByRef ps As CRYPTPROTECT_PROMPTSTRUCT)

        ps.cbSize = Marshal.SizeOf(GetType(CRYPTPROTECT_PROMPTSTRUCT))
        ps.dwPromptFlags = 0
        ps.hwndApp = IntPtr.Zero
        ps.szPrompt = Nothing

    End Sub

    ''' <summary>
    ''' Copies a managed array into freshly allocated unmanaged memory and records its length in the
    ''' blob. A Nothing array is replaced by New Byte(0) {}, which has upper bound 0 and so holds
    ''' one element. The caller owns pbData afterwards and must free it.
    ''' </summary>
    Private Shared Sub InitBLOB(ByVal data() As Byte, ByRef blob As DATA_BLOB)

        ' Use empty array for null parameter.
        If data Is Nothing Then data = New Byte(0) {}

        ' Allocate memory for the BLOB data.
        blob.pbData = Marshal.AllocHGlobal(data.Length)

        ' Make sure that memory allocation was successful.
        If blob.pbData.Equals(IntPtr.Zero) Then
            Throw New Exception("Unable to allocate data buffer for BLOB structure.")
        End If

        ' Specify number of bytes in the BLOB.
        blob.cbData = data.Length

        ' The blob length and the copied byte count are both data.Length, so cbData always matches
        ' the bytes actually written.
        Marshal.Copy(data, 0, blob.pbData, data.Length)

    End Sub

#End Region

#Region " Public Shared Methods "

    ''' <summary>
    ''' Uses the shared default key type with no entropy and no description.
    ''' </summary>
    Public Shared Function Encrypt(ByVal plainText As String) As String
        Return Encrypt(defaultKeyType, plainText, String.Empty, String.Empty)
    End Function

    Public Shared Function Encrypt(ByVal keyType As KeyType, ByVal plainText As String) As String
        Return Encrypt(keyType, plainText, String.Empty, String.Empty)
    End Function

    Public Shared Function Encrypt(ByVal keyType As KeyType, ByVal plainText As String, ByVal entropy As String) As String
        Return Encrypt(keyType, plainText, entropy, String.Empty)
    End Function

    ''' <summary>
    ''' Null text or entropy becomes an empty string before encoding, so the byte overload always
    ''' receives arrays rather than Nothing.
    ''' </summary>
    Public Shared Function Encrypt(ByVal keyType As KeyType, ByVal plainText As String, ByVal entropy As String, ByVal description As String) As String

        ' Ensure that parameters are initialized.
        If plainText Is Nothing Then plainText = String.Empty
        If entropy Is Nothing Then entropy = String.Empty

        ' Text is encoded as UTF-8 before protection and the protected bytes leave as Base64. For
        ' example, "abc" becomes the bytes 61 62 63, is protected, and the resulting blob is
        ' returned as Base64 text. The three-argument Decrypt reverses both steps.
        Return Convert.ToBase64String(Encrypt(keyType, System.Text.Encoding.UTF8.GetBytes(plainText), System.Text.Encoding.UTF8.GetBytes(entropy), description))

    End Function

    ''' <summary>
    ''' Protects raw bytes and returns the ciphertext blob that DPAPI produces. Any exception raised
    ''' inside the Try is rethrown as a general Exception with the original kept as InnerException.
    ''' </summary>
    Public Shared Function Encrypt(ByVal keyType As KeyType, ByVal plainTextBytes() As Byte, ByVal entropyBytes() As Byte, ByVal description As String) As Byte()

        ' Ensure that parameters are initialized.
        If plainTextBytes Is Nothing Then plainTextBytes = New Byte(0) {}
        If entropyBytes Is Nothing Then entropyBytes = New Byte(0) {}

        If description Is Nothing Then description = String.Empty

        ' Create BLOBs to hold data.
        Dim plainTextBlob As New DATA_BLOB
        Dim cipherTextBlob As New DATA_BLOB
        Dim entropyBlob As New DATA_BLOB

        ' Use empty structure for null prompt parameter.
        Dim prompt As New CRYPTPROTECT_PROMPTSTRUCT
        ' The prompt structure is passed even though UI is forbidden, so it only needs its size
        ' set.
        InitPrompt(prompt)

        Try
            Try
                ' Convert plaintext bytes into a BLOB structure.
                InitBLOB(plainTextBytes, plainTextBlob)
            Catch ex As Exception
            End Try
            Try
                ' Convert entropy bytes into a BLOB structure.
                InitBLOB(entropyBytes, entropyBlob)
            Catch ex As Exception
            End Try
            ' For example, MachineKey gives 1 Or 4 = 5, while UserKey keeps the flags at 1.
            Dim flags As Integer = CRYPTPROTECT_UI_FORBIDDEN

            ' Set machine-level protection if requested.
            If keyType = keyType.MachineKey Then
                flags = (flags Or CRYPTPROTECT_LOCAL_MACHINE)
            End If

            ' Call DPAPI to encrypt data.
            Dim success As Boolean = CryptProtectData(plainTextBlob, description, entropyBlob, IntPtr.Zero, prompt, flags, cipherTextBlob)

            ' Check the result.
            If Not success Then
                Dim errCode As Integer = Marshal.GetLastWin32Error()
            End If

            ' Allocate memory to hold ciphertext.
            Dim cipherTextBytes(cipherTextBlob.cbData - 1) As Byte

            ' The array was dimensioned with upper bound cbData - 1, so it holds exactly cbData
            ' elements. A 230-byte blob, for instance, fills indices 0 to 229.
            Marshal.Copy(cipherTextBlob.pbData, cipherTextBytes, 0, cipherTextBlob.cbData)
            Return cipherTextBytes
        Catch ex As Exception
            ' Callers of the byte overload see this message, with the underlying exception kept as
            ' InnerException.
            Throw New Exception("DPAPI was unable to encrypt data.", ex)
        Finally
            ' Free all memory allocated for BLOBs.
            If Not plainTextBlob.pbData.Equals(IntPtr.Zero) Then Marshal.FreeHGlobal(plainTextBlob.pbData)
            If Not cipherTextBlob.pbData.Equals(IntPtr.Zero) Then Marshal.FreeHGlobal(cipherTextBlob.pbData)
            If Not entropyBlob.pbData.Equals(IntPtr.Zero) Then Marshal.FreeHGlobal(entropyBlob.pbData)
        End Try

    End Function

    ''' <summary>
    ''' On Error Resume Next means any failure in the call below, such as text that is not Base64,
    ''' makes the function return Nothing instead of throwing.
    ''' </summary>
    Public Shared Function Decrypt(ByVal cipherText As String) As String
        On Error Resume Next
        Return Decrypt(cipherText, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' The description that was stored at protect time comes back through the ByRef argument.
    ''' </summary>
    Public Shared Function Decrypt(ByVal cipherText As String, ByRef description As String) As String
        On Error Resume Next
        Return Decrypt(cipherText, String.Empty, description)
    End Function

    ''' <summary>
    ''' Entropy must be the same string that was passed to Encrypt, because DPAPI refuses to
    ''' unprotect data when the entropy differs.
    ''' </summary>
    Public Shared Function Decrypt(ByVal cipherText As String, ByVal entropy As String, ByRef description As String) As String
        On Error Resume Next
        ' Ensure that parameters are initialized.
        If entropy Is Nothing Then entropy = String.Empty

        ' Undoes the string Encrypt: Base64 decode, unprotect, then UTF-8 decode.
        Return System.Text.Encoding.UTF8.GetString(Decrypt(Convert.FromBase64String(cipherText), System.Text.Encoding.UTF8.GetBytes(entropy), description))

    End Function

    ''' <summary>
    ''' Unprotects a blob with UI forbidden and copies the plaintext into a managed array. No
    ''' key-type flag is passed on this side. As with Encrypt, failures are wrapped in a general
    ''' Exception and all three unmanaged buffers are freed in Finally.
    ''' </summary>
    Public Shared Function Decrypt(ByVal cipherTextBytes() As Byte, ByVal entropyBytes() As Byte, ByRef description As String) As Byte()

        ' Create BLOBs to hold data.
        Dim plainTextBlob As New DATA_BLOB
        Dim cipherTextBlob As New DATA_BLOB
        Dim entropyBlob As New DATA_BLOB

        ' Use empty structure for null prompt parameter.
        Dim prompt As New CRYPTPROTECT_PROMPTSTRUCT
        InitPrompt(prompt)

        ' Reset first, so the caller gets an empty description if the native call does not supply
        ' one.
        description = String.Empty

        Try
            Try
                ' Convert ciphertext bytes into a BLOB structure.
                InitBLOB(cipherTextBytes, cipherTextBlob)
            Catch ex As Exception
            End Try
            Try
                ' Convert entropy bytes into a BLOB structure.
                InitBLOB(entropyBytes, entropyBlob)
            Catch ex As Exception
            End Try
            ' Disable any types of UI.
            Dim flags As Integer = CRYPTPROTECT_UI_FORBIDDEN

            ' Call DPAPI to decrypt data.
            Dim success As Boolean = CryptUnprotectData(cipherTextBlob, description, entropyBlob, IntPtr.Zero, prompt, flags, plainTextBlob)

            ' Check the result.
            If Not success Then
                Dim errCode As Integer = Marshal.GetLastWin32Error()
            End If

            ' Allocate memory to hold plaintext.
            Dim plainTextBytes(plainTextBlob.cbData - 1) As Byte
            ' Copies cbData bytes out of the buffer DPAPI allocated, before Finally releases that
            ' buffer.
            Marshal.Copy(plainTextBlob.pbData, plainTextBytes, 0, plainTextBlob.cbData)
            Return plainTextBytes

        Catch ex As Exception
            Throw New Exception("DPAPI was unable to decrypt data.", ex)
        Finally
            ' Free all memory allocated for BLOBs.
            If Not plainTextBlob.pbData.Equals(IntPtr.Zero) Then Marshal.FreeHGlobal(plainTextBlob.pbData)
            If Not cipherTextBlob.pbData.Equals(IntPtr.Zero) Then Marshal.FreeHGlobal(cipherTextBlob.pbData)
            If Not entropyBlob.pbData.Equals(IntPtr.Zero) Then Marshal.FreeHGlobal(entropyBlob.pbData)
        End Try
    End Function

    ''' <summary>
    ''' Reads the ASCII bytes of the input as UTF-16 code units, so every two input characters
    ''' become one output character. For example, "ab" gives the bytes 61 62, which read as the
    ''' single character U+6261.
    ''' </summary>
    Function String2Unicode(InputString As String) As String
        On Error Resume Next
        String2Unicode = System.Text.Encoding.Unicode.GetString(System.Text.Encoding.ASCII.GetBytes(InputString))
        Err.Clear()
    End Function

    ''' <summary>
    ''' Produces the hex text stored in the ":b:" value of an RDP "password 51" line. The password
    ''' is encoded as UTF-16 bytes, protected with the description "psw", and written as two
    ''' uppercase hex digits per byte.
    ''' </summary>
    Public Shared Function EncryptForRDP(keyType As KeyType, plainText As String) As String
        On Error Resume Next
        Dim EncryptedBytes(0 To -1) As Byte
        Dim iR As Integer = 0
        Dim AllEncryptedHex As String = ""
        EncryptedBytes = DPAPI.Encrypt(keyType, System.Text.Encoding.Unicode.GetBytes(plainText), System.Text.Encoding.Unicode.GetBytes(String.Empty), "psw")
        For iR = 0 To EncryptedBytes.Length - 1
            ' Hex omits leading zeros, so "00" is prefixed and the last two characters are kept.
            ' Byte 10 gives "A", then "00A", then "0A"; byte 255 gives "FF", then "00FF", then
            ' "FF".
            AllEncryptedHex = AllEncryptedHex + Right(String.Concat("00", Hex(EncryptedBytes(iR))), 2)
        Next
        Return AllEncryptedHex

    End Function

    ''' <summary>
    ''' Fills missing credentials from the file and from UserPassword, then rewrites the .rdp file
    ''' in place. It sets Cache.AbortRDPStart when the card count or a missing password forbids a
    ''' launch, and CallRDP reads that flag afterwards.
    ''' </summary>
    Public Shared Sub SaveRDPFile(RDPPath As String, ByVal UserName As String, ByVal Domain As String, ByVal Password As String, ByVal Host As String, Optional ByVal AskSmartLogin As Boolean = False)
        On Error Resume Next
        Dim sSavedPassword As String = ""
        Dim arrTextLines() As String = {}
        Dim arrTextLinesWritten() As String = {}
        Dim strLine As String = ""
        Dim bModified As Boolean = False
        Dim iH As Integer = 0
        Dim iR As Integer = 0
        Dim CryptedPass As String = ""
        Dim bCredentialsRequested As Boolean = False
        Dim bAddressChanged As Boolean = False
        Dim bDomainChanged As Boolean = False
        Dim bUserNameChanged As Boolean = False
        Dim bCryptedPassChanged As Boolean = False
        Dim sDomain_0 As String = Trim(Domain)
        Dim sUserName_0 As String = Trim(UserName)
        Dim sPassword_0 As String = ""
        Dim sCredentials_0 As String = ""
        Dim bTriggered As Boolean = False
        Dim iCards As Integer = 0
        Dim RDPPort As Integer = 0
        ' Cleared at the start so an abort from an earlier call does not carry over into this one.
        Cache.AbortRDPStart = False

        ' The first pass reads the file only when the path is set and at least one of user, host
        ' or domain is blank. It fills only the blanks and leaves given values untouched.
        UserName = Trim(UserName)
        Domain = Trim(Domain)
        Host = Trim(Host)
        ' search in the RDP file for missing credentials
        If RDPPath <> "" And (UserName = "" Or Host = "" Or Domain = "") Then

            ' first look inside the RDP file for username and possibly saved password
            arrTextLines = File.ReadAllLines(RDPPath)
            If (arrTextLines.Length > 0) Then
                If Err.Number = 0 Then

                    For iH = 0 To arrTextLines.Length - 1
                        strLine = ""
                        strLine = arrTextLines(iH)

                        ' The key is the lowercased text before the first colon, and the value is
                        ' the third colon-separated field. For example, "username:s:alice" gives
                        ' the key "username" and the value "alice".
                        Select Case Split(Trim(LCase(arrTextLines(iH))), ":")(0)
                            Case "username"
                                If Trim(UserName) = "" Then
                                    UserName = Trim(Split(Trim(arrTextLines(iH)), ":")(2))
                                End If
                            Case "password 51"
                                If Trim(sSavedPassword) = "" Then
                                    sSavedPassword = Trim(Split(Trim(arrTextLines(iH)), ":")(2))
                                End If
                            Case "domain"
                                If Trim(Domain) = "" Then
                                    Domain = Trim(Split(Trim(arrTextLines(iH)), ":")(2))
                                End If
                            Case "full address"
                                If Trim(Host) = "" Then
                                    Host = Trim(Split(Trim(arrTextLines(iH)), ":")(2))
                                    If CInt(Trim(Split(Trim(arrTextLines(iH)), ":")(3))) > 0 Then
                                        If Err.Number = 0 Then
                                            Host = Host & ":" & Trim(Split(Trim(arrTextLines(iH)), ":")(3))
                                        End If
                                    End If
                                End If
                                Err.Clear()
                        End Select
                        ' These copies keep the last non-empty user and domain. They start from
                        ' the trimmed arguments and are used later to build the lookup key for
                        ' UserPassword.
                        If Trim(Domain) <> "" Then
                            sDomain_0 = Trim(Domain)
                        End If
                        If Trim(UserName) <> "" Then
                            sUserName_0 = Trim(UserName)
                        End If
                    Next
                End If
            End If
        End If

        UserName = Trim(UserName)
        Domain = Trim(Domain)
        Host = Trim(Host)

        ' When a user, a host and a stored "password 51" value were all found, the file is taken
        ' as complete and no credentials are requested.
        If Trim(UserName) <> "" And Trim(Host) <> "" And Trim(sSavedPassword) <> "" Then
            AskSmartLogin = False
        End If

        ' Credentials are requested only when a file is given and either the password or the user
        ' name is missing.
        If AskSmartLogin = True And (Password = "" Or UserName = "") And RDPPath <> "" Then
            AskSmartLogin = True

            ' In card-only mode the number of available cards must reach RDPStartTriggerCards. For
            ' example, with a trigger of 1 and 0 cards available, the start is aborted and no
            ' credential dialog is shown.
            If Cache.RDPStartTriggerCards > 0 And Cache.ONLYWithCardCredentials = True Then
                iCards = MiniCSP.CardsAvailable
                If iCards < Cache.RDPStartTriggerCards Then
                    bTriggered = True
                    Cache.AbortRDPStart = True
                End If
            End If
            ' With no user name known, the provider is asked with an empty key.
            If Trim(sUserName_0) = "" And bTriggered = False Then
                sCredentials_0 = UserPassword("", "")
                bCredentialsRequested = True
            Else
                If Cache.RDPStartTriggerCards > 0 And Cache.ONLYWithCardCredentials = True And bTriggered = False Then
                    iCards = MiniCSP.CardsAvailable
                    If iCards < Cache.RDPStartTriggerCards Then
                        bTriggered = True
                        Cache.AbortRDPStart = True
                    End If
                End If
                If bTriggered = False Then
                    If Trim(sDomain_0) = "" Then
                        sCredentials_0 = UserPassword(sUserName_0, "")
                        bCredentialsRequested = True
                    Else
                        sCredentials_0 = UserPassword(sDomain_0 & "\" & sUserName_0, "")
                        bCredentialsRequested = True
                    End If
                End If

                ' These marker strings from the provider mean that no usable credential was found,
                ' so each is turned into an empty string. An empty result then leads to a second
                ' request with an empty key below.
                If InStr(LCase(sCredentials_0), "@!passnotfound!@") > 0 Then
                    sCredentials_0 = ""
                End If

                If sCredentials_0 = "@!passnotfound!@" Then
                    sCredentials_0 = ""
                End If
                If sCredentials_0 = "@!null!@" Then
                    sCredentials_0 = ""
                End If
                If sCredentials_0 = "@!nothing!@" Then
                    sCredentials_0 = ""
                End If
                If sCredentials_0 = "@!empty!@" Then
                    sCredentials_0 = ""
                End If
                If sCredentials_0 = "@!emptypass!@" Then
                    sCredentials_0 = ""
                End If
                ' The card count is checked again before the fallback request, because the checks
                ' above are skipped when no user name was known.
                If sCredentials_0 = "" And bTriggered = False Then
                    If Cache.RDPStartTriggerCards > 0 And bTriggered = False And Cache.ONLYWithCardCredentials = True Then
                        iCards = MiniCSP.CardsAvailable
                        If iCards < Cache.RDPStartTriggerCards Then
                            bTriggered = True
                            Cache.AbortRDPStart = True
                        End If
                    End If
                    If bTriggered = False Then
                        sCredentials_0 = UserPassword("", "")
                        bCredentialsRequested = True
                    End If
                End If
            End If
            ' The same markers are cleared again, because the fallback request can return them as
            ' well.
            If sCredentials_0 = "@!passnotfound!@" Then
                sCredentials_0 = ""
            End If

            If sCredentials_0 = "@!null!@" Then
                sCredentials_0 = ""
            End If
            If sCredentials_0 = "@!nothing!@" Then
                sCredentials_0 = ""
            End If
            If sCredentials_0 = "@!empty!@" Then
                sCredentials_0 = ""
            End If
            If sCredentials_0 = "@!emptypass!@" Then
                sCredentials_0 = ""
            End If

            If InStr(LCase(sCredentials_0), "@!passnotfound!@") > 0 Then
                sCredentials_0 = ""
            End If

            If sCredentials_0 <> "" Then
                If InStr(sCredentials_0, "|") > 0 Then
                    sPassword_0 = Split(sCredentials_0, "|")(1)
                    sUserName_0 = Split(sCredentials_0, "|")(0)
                    If InStr(sUserName_0, "\") > 0 Then
                        sDomain_0 = Split(sUserName_0, "\")(0)
                        sUserName_0 = Split(sUserName_0, "\")(1)
                    End If
                    Domain = sDomain_0
                    UserName = sUserName_0
                    Password = sPassword_0
                End If
            End If
        End If

        ' bTriggered is only ever set together with AbortRDPStart, so both conditions stop the
        ' rewrite when the card count fell short.
        If RDPPath <> "" And bTriggered = False And Cache.AbortRDPStart = False Then
            ' In card-only mode, credentials that were requested but returned no password abort
            ' the start instead of writing a file without one.
            If (bCredentialsRequested = True And Cache.ONLYWithCardCredentials = True) Then
                If Password = "" Then
                    Cache.AbortRDPStart = True
                End If
            End If

            ' Only paths ending in ".rdp" are rewritten, which is why CallRDP renames its temp
            ' copy to end in ".rdp".
            If Right(LCase(RDPPath), 4) = ".rdp" And Cache.AbortRDPStart = False Then
                arrTextLines = File.ReadAllLines(RDPPath)
                If arrTextLines.Length > 0 Then
                    ' Under Resume Next a failed read leaves Err set, and this check stops the
                    ' rewrite in that case.
                    If Err.Number = 0 Then
                        For iH = 0 To arrTextLines.Length - 1
                            strLine = ""
                            strLine = arrTextLines(iH)
                            If strLine <> "" Then
                                Select Case Split(Trim(LCase(arrTextLines(iH))), ":")(0)
                                    ' Signature lines are blanked because the lines they cover are
                                    ' being rewritten, and the blanks are dropped by the
                                    ' compaction step before writing.
                                    Case "signscope"
                                        arrTextLines(iH) = ""
                                        bModified = True
                                    Case "signature"
                                        arrTextLines(iH) = ""
                                        bModified = True
                                    Case "full address"
                                        If Trim(Host) <> "" Then
                                            ' A port from a "server port" line is used only while
                                            ' no port is known yet and the host has none. For
                                            ' example, host "srv" with "server port:i:3390"
                                            ' becomes "srv:3390".
                                            If RDPPort < 1 Then
                                                For iR = LBound(arrTextLines) To UBound(arrTextLines)
                                                    If InStr(LCase(arrTextLines(iR)), "server port") > 0 Then
                                                        Err.Clear()
                                                        If CInt(Split(LCase(arrTextLines(iR)), ":")(2)) > 0 Then
                                                            If Err.Number = 0 Then
                                                                RDPPort = CInt(Split(LCase(arrTextLines(iR)), ":")(2))
                                                                If InStr(Host, ":") = 0 Then
                                                                    Host = Host & ":" & RDPPort
                                                                End If
                                                                bModified = True
                                                                Exit For
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                            ' The address line is rewritten with the host,
                                            ' including a port when one is present.
                                            arrTextLines(iH) = "full address:s:" & Host
                                            bAddressChanged = True
                                            bModified = True

                                            ' A port in the host takes priority, and every "server
                                            ' port" line is rewritten to match it. For example,
                                            ' host "srv:3390" produces "full address:s:srv:3390"
                                            ' and "server port:i:3390".
                                            If InStr(Host, ":") > 0 Then
                                                Err.Clear()
                                                If CInt(Split(Host, ":")(1)) > 0 Then
                                                    If Err.Number = 0 Then
                                                        RDPPort = CInt(Split(Host, ":")(1))
                                                        If (Err.Number = 0 And RDPPort > 0) Then
                                                            Host = Split(Host, ":")(0) & ":" & RDPPort
                                                            arrTextLines(iH) = "full address:s:" & Host
                                                            For iR = LBound(arrTextLines) To UBound(arrTextLines)
                                                                If InStr(LCase(arrTextLines(iR)), "server port") > 0 Then
                                                                    arrTextLines(iR) = "server port:i:" & RDPPort
                                                                End If
                                                            Next

                                                        End If
                                                    End If
                                                Else
                                                    ' This branch runs when the port in the host is not
                                                    ' above zero. In that case any port read from the
                                                    ' file replaces it in Host.
                                                    Err.Clear()
                                                    If (RDPPort > 0) Then
                                                        If Err.Number = 0 Then
                                                            Host = Split(Host, ":")(0) & ":" & RDPPort
                                                        End If
                                                    End If
                                                End If

                                            End If
                                        End If

                                    ' An existing user line is kept when no user name is known.
                                    Case "username"
                                        If Trim(UserName) <> "" Then
                                            arrTextLines(iH) = "username:s:" & UserName
                                            bUserNameChanged = True
                                            bModified = True
                                        End If
                                    ' The domain line is always rewritten, so an empty Domain
                                    ' produces "domain:s:".
                                    Case "domain"
                                        arrTextLines(iH) = "domain:s:" & Domain
                                        bDomainChanged = True
                                        bModified = True
                                    ' The whole key is compared, so "prompt for credentials on
                                    ' client" and "prompt for credentials" are separate cases.
                                    ' Both are forced to 0 and smart-card redirection to 1.
                                    Case "prompt for credentials on client"
                                        arrTextLines(iH) = "prompt for credentials on client:i:0"
                                        bModified = True
                                    Case "prompt for credentials"
                                        arrTextLines(iH) = "prompt for credentials:i:0"
                                        bModified = True
                                    Case "redirectsmartcards"
                                        arrTextLines(iH) = "redirectsmartcards:i:1"
                                        bModified = True
                                    ' An existing password line is replaced only when encryption
                                    ' returns text, so a failed encryption leaves the old value in
                                    ' place.
                                    Case "password 51"
                                        If Trim(Password) <> "" Then
                                            CryptedPass = EncryptForRDP(KeyType.UserKey, Password)
                                            If (CryptedPass <> "") Then
                                                bCryptedPassChanged = True
                                                bModified = True
                                                arrTextLines(iH) = "password 51:b:" & CryptedPass
                                            End If
                                        End If
                                End Select
                            End If

                            ' Scanning stops once all four fields have been written and no
                            ' signature line is left, so any lines after that point keep their
                            ' contents.
                            If bModified = True And bDomainChanged = True And bUserNameChanged = True And bAddressChanged = True And bCryptedPassChanged = True And Filter(arrTextLines, "signature:", True, CompareMethod.Text).Length = 0 Then Exit For
                        Next
                        ' Any field not found during the scan is appended at the end of the file.
                        If bAddressChanged = False And Trim(Host) <> "" Then
                            ReDim Preserve arrTextLines(UBound(arrTextLines) + 1)
                            arrTextLines(UBound(arrTextLines)) = "full address:s:" & Host
                            bModified = True
                            bAddressChanged = True
                        End If
                        ' add new username
                        If bUserNameChanged = False And Trim(UserName) <> "" Then
                            ReDim Preserve arrTextLines(UBound(arrTextLines) + 1)
                            arrTextLines(UBound(arrTextLines)) = "username:s:" & UserName
                            bModified = True
                            bUserNameChanged = True
                        End If

                        ' add new Domain
                        If bDomainChanged = False And Trim(Domain) <> "" Then
                            ReDim Preserve arrTextLines(UBound(arrTextLines) + 1)
                            arrTextLines(UBound(arrTextLines)) = "domain:s:" & Domain
                            bModified = True
                            bDomainChanged = True
                        End If

                        ' encrypt password if it is new
                        If bCryptedPassChanged = False And Trim(Password) <> "" Then
                            ' The slot is added before encrypting. If encryption returns empty,
                            ' the slot stays blank and the compaction step removes it.
                            ReDim Preserve arrTextLines(UBound(arrTextLines) + 1)
                            CryptedPass = EncryptForRDP(KeyType.UserKey, Password)
                            If (CryptedPass <> "") Then
                                arrTextLines(UBound(arrTextLines)) = "password 51:b:" & CryptedPass
                            End If
                            bModified = True
                            bCryptedPassChanged = True
                        End If
                        ' Compaction drops every blank line, including blanked signatures, unused
                        ' slots and blank lines in the original file. The file is written only
                        ' when something changed.
                        If bModified = True Then
                            If arrTextLines.Length > 0 Then
                                iH = 0
                                For Each sLine As String In arrTextLines
                                    If Trim(sLine) <> "" Then
                                        ReDim Preserve arrTextLinesWritten(iH)
                                        arrTextLinesWritten(iH) = sLine
                                        iH = iH + 1
                                    End If
                                Next
                                arrTextLines = arrTextLinesWritten
                            End If


                            ' The rewritten path is recorded in settings, and CallRDP puts its own
                            ' value back afterwards.
                            My.Settings.rdpfile = RDPPath
                            My.Settings.Save()

                            File.WriteAllLines(RDPPath, arrTextLines)
                        End If
                    End If
                End If

            End If

        End If
        Err.Clear()

    End Sub

    Public Shared Function UserPassword(Optional ByRef Username_Domain As String = "", Optional ByRef PIN_Pass As String = "") As String
        On Error Resume Next
        Dim strReturn As String = ""
        Dim CSPPID As Integer = 0
        ' A non-empty cached value short-circuits everything below, including the splash, the
        ' provider and the worker thread.
        Dim sDecrValue As String = Cache.DecrValue(Username_Domain)
        Dim act As GalveVo.Activator = New GalveVo.Activator()
        Dim AutoBringupPIDDialogsThread As System.Threading.Thread = Nothing
        Dim PinDialogSleepTime As Integer = 999
        Dim UserNameDomain As String = ""
        Dim LastCardUserName As String = ""

        If sDecrValue <> "" Then
            UserPassword = sDecrValue
        Else

            ' DoEvents and the short sleep let the splash process pending messages before the
            ' blocking COM calls below.
            My.Forms.SplashScreen1.Show()
            PlainHelper.StopWorkerThread = False

            My.Forms.SplashScreen1.formtext = PlainHelper.Translate("Retrieving Credentials") + "," + ControlChars.NewLine + PlainHelper.Translate("please wait") + "!"
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(55)

            Err.Clear()
            Dim CSPSTORE As Object = Nothing
            ' Late-bound creation by ProgID. A second ProgID is tried when the first creation
            ' raises an error or leaves Nothing.
            CSPSTORE = CreateObject("SelravioCredentials.provider")
            If (Err.Number <> 0) Then
                CSPSTORE = Nothing
                Err.Clear()
                CSPSTORE = CreateObject("SelravioCredentialsDLL.provider")
                Err.Clear()

            End If

            If (CSPSTORE Is Nothing) Then
                CSPSTORE = Nothing
                Err.Clear()
                CSPSTORE = CreateObject("SelravioCredentialsDLL.provider")
                Err.Clear()
            End If
            UserPassword = ""
            Err.Clear()

            ' If no provider was created, this late-bound call raises an error and Resume Next
            ' continues into the If body. The Err check here then skips all provider work.
            If CSPSTORE.info > 0 Then
                If Err.Number = 0 Then
                    CSPPID = CSPSTORE.currentprocessid
                    If CSPPID <> 0 Then
                        AppActivate(CSPPID)
                        act.PID = CSPPID
                        act.SleepTime_MS = PinDialogSleepTime
                        PlainHelper.Title2Bring2Front = "Pin Dialog"
                        AutoBringupPIDDialogsThread = New System.Threading.Thread(AddressOf act.WorkerThread)
                        AutoBringupPIDDialogsThread.IsBackground = True
                        AutoBringupPIDDialogsThread.Start()
                    End If
                    If Trim(Username_Domain) = "" Then
                        Err.Clear()
                        ' With an empty key and UseUserCache set to 1 under the local-machine key,
                        ' the user of the default certificate is looked up in Cache. The cached
                        ' entry is used only if it contains "|" and no "passnotfound".
                        If CLng(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Selravio\CSP\", False).GetValue("UseUserCache")) = 1 Then
                            If (Err.Number = 0) Then
                                LastCardUserName = CSPSTORE.UserOfDefaultCertificate("", "")
                                If Trim(LastCardUserName) <> "" Then
                                    sDecrValue = Cache.DecrValue(LastCardUserName)
                                    If InStr(sDecrValue, "|") = 0 Then
                                        sDecrValue = ""
                                    End If
                                    If InStr(sDecrValue, "passnotfound") > 0 Then
                                        sDecrValue = ""
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' A missing CSP key counts as UseUserCache 0, so its error must not stop the lookup.
                    Err.Clear()
                    If sDecrValue <> "" Then
                        strReturn = sDecrValue
                    Else
                        ' The provider is asked directly only when no cached value for the
                        ' default-certificate user was found.
                        strReturn = CSPSTORE.UserPassword(Username_Domain, PIN_Pass)
                    End If
                    If strReturn <> "" And Err.Number = 0 Then

                        UserPassword = strReturn
                        If InStr(LCase(strReturn), "passnotfound") = 0 Then
                            If strReturn <> "" Then
                                If InStr(strReturn, "|") > 0 Then
                                    UserNameDomain = Split(strReturn, "|")(0)
                                    Cache.CacheValue(UserNameDomain, 0, True) = strReturn
                                End If
                            End If
                        End If
                    End If
                    If CSPPID <> 0 Then
                        PlainHelper.StopWorkerThread = True
                        ' The join waits at most 2 × 999 = 1998 ms for the thread to see the stop
                        ' flag.
                        AutoBringupPIDDialogsThread.Join(PinDialogSleepTime * 2)
                    End If
                End If
            End If
            AutoBringupPIDDialogsThread = Nothing
            act = Nothing

            Err.Clear()
            ' The splash is disposed and its default instance reset, so the next call creates a
            ' fresh form.
            My.Forms.SplashScreen1.Dispose()
            My.Forms.SplashScreen1 = Nothing
        End If

        ' Set on every path, including a cache hit, so no worker thread keeps running after the
        ' call.
        PlainHelper.StopWorkerThread = True
        Err.Clear()
        Return UserPassword

    End Function

    ''' <summary>
    ''' Launches Remote Desktop on a prepared copy of an .rdp file and returns the client process.
    ''' It returns Nothing when nothing is chosen, the file is missing, the card count falls short
    ''' or SaveRDPFile aborts.
    ''' </summary>
    Public Shared Function CallRDP(Optional ByVal RDPPath As String = "", Optional ByVal UserName As String = "", Optional ByVal Domain As String = "", Optional ByVal Password As String = "", Optional ByVal Host As String = "") As System.Diagnostics.Process
        On Error Resume Next
        Dim ChosenFolder As String = ""
        Dim tempRDPPath As String = PlainHelper.TempFile

        Dim oDialogResult As DialogResult = DialogResult.No
        Dim Arguments As String = ""
        Dim bTriggered As Boolean = False
        Dim iCards As Integer = 0

        Dim returnedProcess As System.Diagnostics.Process = Nothing

        If RDPPath = "" Then

            Dim prompt As OpenFileDialog = Dialogs.GetOpenFileDialog("Select .RDP File", False, "Remote Desktop Files (*.rdp)|*.rdp")

            With prompt
                .CheckFileExists = True
                .CheckPathExists = True
                .RestoreDirectory = True
                ' The start folder comes from the saved InitialDir, then the RDPFolder setting,
                ' then the RDPFolder registry value under the current user. It is applied only if
                ' that directory exists.
                If My.Settings.InitialDir = "" Then
                    My.Settings.InitialDir = My.Settings.RDPFolder
                    My.Settings.Save()
                End If

                If My.Settings.InitialDir = "" Then
                    My.Settings.InitialDir = CStr(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP\", False).GetValue("RDPFolder"))
                    My.Settings.Save()
                End If

                If My.Settings.InitialDir <> "" Then
                    If System.IO.Directory.Exists(My.Settings.InitialDir) = True Then
                        .InitialDirectory = My.Settings.InitialDir
                    End If
                End If

                oDialogResult = .ShowDialog()

                ' The chosen file and its folder are stored for next time. For example,
                ' "C:\rdp\a.rdp" gives the folder "C:\rdp\".
                If oDialogResult = System.Windows.Forms.DialogResult.OK AndAlso .FileName <> "" Then
                    If System.IO.File.Exists(.FileName) = True Then
                        ChosenFolder = Left(.FileName, InStrRev(.FileName, "\"))

                        My.Settings.rdpfile = .FileName
                        If ChosenFolder <> "" Then
                            If System.IO.Directory.Exists(ChosenFolder) = True Then
                                My.Settings.InitialDir = ChosenFolder
                            End If
                        End If
                        My.Settings.Save()
                        RDPPath = .FileName

                    End If
                End If
            End With

        End If
        If RDPPath <> "" Then
            If Right(LCase(RDPPath), 4) = ".rdp" Then

                If System.IO.File.Exists(RDPPath) = True Then
                    ' The original file is never edited: all credential changes go into the temp
                    ' copy, and an existing copy is overwritten.
                    System.IO.File.Copy(RDPPath, tempRDPPath, True)

                    ' Appending ".rdp" lets the copy pass the suffix check in SaveRDPFile.
                    System.IO.File.Move(tempRDPPath, tempRDPPath & ".rdp")
                    tempRDPPath = tempRDPPath & ".rdp"

                    ' The card count is checked both before and after SaveRDPFile, because that
                    ' call can wait on credential prompts.
                    If Cache.RDPStartTriggerCards > 0 And Cache.ONLYWithCardCredentials = True Then
                        iCards = MiniCSP.CardsAvailable
                        If iCards < Cache.RDPStartTriggerCards Then
                            bTriggered = True
                        End If
                    End If
                    If bTriggered = False Then

                        Dim StoredFile As String = My.Settings.rdpfile
                        ' AskSmartLogin is passed as True so missing credentials are requested
                        ' from UserPassword.
                        SaveRDPFile(tempRDPPath, UserName, Domain, Password, Host, True)
                        ' SaveRDPFile stores the path it wrote, but the copy is deleted after the
                        ' launch, so the stored file stays as it was.
                        My.Settings.rdpfile = StoredFile
                        My.Settings.Save()

                        If Cache.RDPStartTriggerCards > 0 And Cache.ONLYWithCardCredentials = True And Cache.AbortRDPStart = False Then
                            iCards = MiniCSP.CardsAvailable
                            If iCards < Cache.RDPStartTriggerCards Then
                                bTriggered = True
                            End If
                        End If

                        If System.IO.File.Exists(tempRDPPath) = True And Cache.AbortRDPStart = False And bTriggered = False Then
                            ' Quotes are removed from the path and the result is wrapped in one
                            ' pair, so a path with spaces reaches mstsc as a single argument.
                            Arguments = """" & Replace(tempRDPPath, """", "") & """"
                            Dim p As New Process()

                            p.StartInfo.FileName = "mstsc.exe"
                            p.StartInfo.Arguments = Arguments

                            p.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
                            p.Start()

                            ' The 500 ms wait gives the client time to appear in the process list
                            ' before the scan.
                            System.Threading.Thread.Sleep(500)

                            ' pick the client process that was started just now,
                            ' not one that has been running for longer
                            Dim operationdate As DateTime = Date.Now()

                            For Each processreference As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses()
                                If LCase(processreference.ProcessName) = "mstsc" Then
                                    ' A start time that cannot be read leaves Err set, and the
                                    ' process is not taken.
                                    Err.Clear()
                                    Dim deltadate As TimeSpan = operationdate - processreference.StartTime
                                    deltadate = deltadate.Duration
                                    ' The check keeps a process whose start time lies less than 2
                                    ' seconds from the current time in either direction, since
                                    ' Duration makes the span positive. A client started 0.6 s
                                    ' earlier is taken, one started 3 s earlier is skipped, and if
                                    ' none match the Process object started above is returned.
                                    If Err.Number = 0 And deltadate.Days = 0 And deltadate.Hours = 0 And deltadate.Minutes = 0 Then
                                        If deltadate.Seconds < 2 Then
                                            p = processreference
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next

                            ' The copy holding the encrypted password is removed right after the
                            ' launch.
                            System.IO.File.Delete(tempRDPPath)


                            returnedProcess = p
                        End If
                    End If
                End If
            End If

        End If
        ' Covers the paths that stop before the launch, so no temp copy is left behind.
        If System.IO.File.Exists(tempRDPPath) = True Then
            System.IO.File.Delete(tempRDPPath)
        End If

        Err.Clear()

        Return returnedProcess
    End Function

#End Region

End Class

End Namespace
