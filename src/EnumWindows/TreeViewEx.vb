' Extends the WinForms tree node and tree view so each node carries extra string metadata and a
' password flag, and the view carries a comment string. Every property accessor and constructor
' runs under On Error Resume Next, so a runtime error inside them is skipped over instead of
' reaching the caller. The node keeps its own tooltip copy next to the base one and prefers it
' when it is not blank. The view turns on node tooltips when it is built, so the base tooltip each
' node writes is shown on hover.
Imports System.Windows.Forms

Namespace EnumWindows
Public Class TreeNodeEx
    Inherits TreeNode
    ''' <summary>
    ''' The fields start as empty strings, so a getter returns Nothing only when Nothing was
    ''' assigned.
    ''' </summary>
    Private _NodeValue As String = ""
    Private _ClassText As String = ""
    Private _ClassName As String = ""
    Private _VariableName As String = ""
    Private _Tooltip As String = ""
    Private _filepath As String = ""
    Private _isPassword As Boolean = False

    Public Shadows Property isPassword() As Boolean
        Get
            On Error Resume Next
            Return _isPassword
            Err.Clear()
        End Get
        Set(ByVal value As Boolean)
            On Error Resume Next
            _isPassword = value
            Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' Shadows means code that holds a plain TreeNode reference reaches the base property, not this
    ''' one, so the two values can differ.
    ''' </summary>
    Public Shadows Property ToolTipText() As String
        Get
            On Error Resume Next
            Dim tt_base As String = MyBase.ToolTipText
            Dim tt As String = _Tooltip
            ' Trim makes a whitespace-only value such as "  " count as blank, so the base tooltip
            ' is returned instead.
            If Trim(tt) <> "" Then
                Return tt
            Else
                Return tt_base
            End If
        End Get

        Set(ByVal value As String)
            On Error Resume Next
            _Tooltip = value
            ' The view reads the base ToolTipText when it shows a tooltip, so the setter must also
            ' copy the value there.
            MyBase.ToolTipText = value
            Err.Clear()
        End Set
    End Property

    Public Shadows Property VariableName() As String
        Get
            On Error Resume Next
            Return _VariableName
            Err.Clear()
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            _VariableName = value
            Err.Clear()
        End Set
    End Property

    Public Shadows Property FilePath() As String
        Get
            On Error Resume Next
            Return _filepath
            Err.Clear()
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            _filepath = value
            Err.Clear()
        End Set
    End Property

    Public Shadows Property ClassName() As String
        Get
            On Error Resume Next
            Return _ClassName
            Err.Clear()
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            _ClassName = value
            Err.Clear()
        End Set
    End Property

    Public Shadows Property ClassText() As String
        Get
            On Error Resume Next
            Return _ClassText
            Err.Clear()
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            _ClassText = value
            Err.Clear()
        End Set
    End Property

    Public Shadows Property NodeValue() As String
        Get
            On Error Resume Next
            Return _NodeValue
            Err.Clear()
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            _NodeValue = value
            Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' Only Text and NodeValue are set here; the class name, class text and variable name stay
    ''' empty.
    ''' </summary>
    Sub New(ByVal text As String, Optional ByVal NodeValue As String = "")
        MyBase.New
        On Error Resume Next
        Me.Text = text
        _NodeValue = NodeValue
        Err.Clear()
    End Sub

    Sub New(ByVal text As String, ByVal ClassName As String, ByVal ClassText As String, Optional ByVal NodeValue As String = "")
        MyBase.New
        On Error Resume Next
        Me.Text = text
        _ClassName = ClassName
        _ClassText = ClassText
        _NodeValue = NodeValue
        Err.Clear()
    End Sub

    ''' <summary>
    ''' NodeValue is required here, unlike in the other overloads, because VariableName follows it
    ''' as a fifth argument.
    ''' </summary>
    Sub New(ByVal text As String, ByVal ClassName As String, ByVal ClassText As String, ByVal NodeValue As String, ByVal Variable_Name As String)
        MyBase.New
        On Error Resume Next
        Me.Text = text
        _ClassName = ClassName
        _ClassText = ClassText
        _NodeValue = NodeValue
        _VariableName = Variable_Name
        Err.Clear()
    End Sub

End Class

Public Class TreeViewEx
    Inherits TreeView

    Private _ControlComment As String = ""
    Public Property ControlComment() As String
        Get
            On Error Resume Next
            Return _ControlComment
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            _ControlComment = value
            Err.Clear()
        End Set
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)
        On Error Resume Next
        ' A runtime error raised while the base handles the message is cleared here and does not
        ' reach the caller.
        MyBase.WndProc(m)
        Err.Clear()
    End Sub

    Sub New()
        MyBase.New
        On Error Resume Next
        Me.Nodes.Clear()
        ' This is needed for the base tooltip that TreeNodeEx sets to be shown on hover.
        Me.ShowNodeToolTips = True
    End Sub

End Class
End Namespace
