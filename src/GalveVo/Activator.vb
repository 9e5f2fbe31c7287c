Imports System
Imports System.Threading
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.VisualBasic
Imports System.Diagnostics

Namespace GalveVo
''' <summary>
''' Brings a process to the front by ID again and again on a worker loop, until the shared
''' PlainHelper.StopWorkerThread flag is set.
''' </summary>
Public Class Activator
    Private _pid As Integer = 0
    Private _SleepTimeMS As Integer = 999

    Public Sub New()
    End Sub

    Public WriteOnly Property PID() As Integer
        Set(ByVal Value As Integer)
            ' Setting a PID clears the shared stop flag, so a loop started afterwards runs.
            PlainHelper.StopWorkerThread = False
            Me._pid = Value
        End Set
    End Property
    Public WriteOnly Property SleepTime_MS() As Integer
        Set(ByVal Value As Integer)
            Me._SleepTimeMS = Value
        End Set
    End Property

    Private Function getPIDbyTitle(Optional ByVal Title As String = "") As Integer
        On Error Resume Next
        ' An empty or whitespace title falls back to PlainHelper.Title2Bring2Front.
        If Trim(Title) = "" Then Title = PlainHelper.Title2Bring2Front
        If Trim(Title) = "" = False Then
            Dim Processes() As Process = Process.GetProcesses()
            If Processes.Length > 0 Then
                For Each p As Process In Processes
                    If p.SessionId = Process.GetCurrentProcess().SessionId Then
                        If p.ProcessName <> "" Then
                            If InStr(LCase(p.ProcessName), "selravio") > 0 Then
                                If p.MainWindowTitle <> "" Then

                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Else
            getPIDbyTitle = 0
        End If
        Err.Clear()
    End Function

   
#Region " WorkerThread "
    Public Sub WorkerThread()
        On Error Resume Next
        ' With no PID set, the loop never starts.
        If Me._pid = 0 Then
            If PlainHelper.Title2Bring2Front <> "" Then
            End If
        End If
        If Me._pid <> 0 Then
            Do While PlainHelper.StopWorkerThread = False
                If PlainHelper.Title2Bring2Front <> "" Then
                End If
                If Me._pid <> 0 Then
                    ' If activation fails, On Error Resume Next keeps the loop running.
                    Microsoft.VisualBasic.AppActivate(Me._pid)
                Else
                    ' A PID reset to zero while running ends the loop through the shared flag.
                    PlainHelper.StopWorkerThread = True
                End If
                ' Values under 10 ms are replaced by 999 ms, so the loop never spins without a
                ' pause.
                If Me._SleepTimeMS < 10 Then Me._SleepTimeMS = 999
                Thread.Sleep(Me._SleepTimeMS)
            Loop
        End If
    End Sub
#End Region
End Class
End Namespace
