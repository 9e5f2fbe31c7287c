' Stand-in for the smart card middleware and its COM credential provider, which are not to be had
' here. A virtual card reader: the folder named by the environment variable SELRAVIO_CARDS
' (default: "cards" beside the program); each file in it is one inserted card, with one
' "DOMAIN\user|password" line per credential, the first being the default certificate's.
' CreateObject finds the classes below by their ProgId.
Imports System.Runtime.InteropServices

Namespace GalveVo
''' <summary>
''' The card middleware: how many cards are inserted.
''' </summary>
Public Module MiniCSP
    Public ReadOnly Property CardsAvailable() As Integer
        Get
            Return CardFiles().Length
        End Get
    End Property

    Friend Function CardFiles() As String()
        Dim Folder As String = Environment.GetEnvironmentVariable("SELRAVIO_CARDS")
        If String.IsNullOrEmpty(Folder) Then Folder = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cards")
        If Not IO.Directory.Exists(Folder) Then Return New String() {}
        Dim Files As String() = IO.Directory.GetFiles(Folder)
        Array.Sort(Files, StringComparer.Ordinal)
        Return Files
    End Function

    ''' <summary>
    ''' Every credential line of every inserted card, the default certificate's first.
    ''' </summary>
    Friend Function Credentials() As List(Of String)
        Dim Lines As New List(Of String)
        For Each Card As String In CardFiles()
            For Each Line As String In IO.File.ReadAllLines(Card)
                If InStr(Line, "|") > 0 Then Lines.Add(Trim(Line))
            Next
        Next
        Return Lines
    End Function
End Module

<ProgId("SelravioCredentials.provider")>
Public Class SelravioCredentialsProvider
    ''' <summary>
    ''' Above 0: the provider is present.
    ''' </summary>
    Public ReadOnly Property info() As Integer
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' The process that serves the card: here this program's own.
    ''' </summary>
    Public ReadOnly Property currentprocessid() As Integer
        Get
            Return Process.GetCurrentProcess().Id
        End Get
    End Property

    Public Function UserOfDefaultCertificate(ByVal Reader As String, ByVal Pin As String) As String
        Dim Lines As List(Of String) = MiniCSP.Credentials()
        If Lines.Count = 0 Then Return ""
        Return Split(Lines(0), "|")(0)
    End Function

    ''' <summary>
    ''' "" gives the default credential; "DOMAIN\user" or "user" the matching one.
    ''' </summary>
    Public Function UserPassword(ByVal UserDomain As String, ByVal Pin As String) As String
        Dim Lines As List(Of String) = MiniCSP.Credentials()
        If Trim(UserDomain) = "" Then
            If Lines.Count > 0 Then Return Lines(0)
        Else
            For Each Line As String In Lines
                Dim User As String = Split(Line, "|")(0)
                If String.Equals(User, Trim(UserDomain), StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(Mid(User, InStr(User, "\") + 1), Trim(UserDomain), StringComparison.OrdinalIgnoreCase) Then Return Line
            Next
        End If
        Return "@!passnotfound!@"
    End Function
End Class

<ProgId("SelravioCertInstaller.icache")>
Public Class SelravioCertInstaller
    Public ReadOnly Property info() As Integer
        Get
            Return 1
        End Get
    End Property
End Class
End Namespace
