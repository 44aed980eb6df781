' Shows a tree of named millisecond timings as indented text in a dialog. Callers build a tree of
' Layer nodes and pass its root to UpdateTimingInformation, which walks the tree depth-first and
' writes one line per node. Updates are ignored once the form starts closing or has been disposed;
' FormClosing records this in _closed.
Imports System.ComponentModel
Imports System.Text

Public Class TimingInformation

    ''' <summary>
    ''' A node in the timing tree: a name, a time in milliseconds and an ordered list of children.
    ''' </summary>
    Public Class Layer

        Public Children As List(Of Layer)
        Private _name As String
        Private _timeMS As Long
        Public ReadOnly Property TimeString() As String
            Get
                Return (_name & ": " & _timeMS.ToString & " ms")
            End Get
        End Property

        Public Sub New(name As String, time As Long)
            Me._name = name
            Me._timeMS = time
            Me.Children = New List(Of Layer)
        End Sub
        ''' <summary>
        ''' The time starts at zero, so a node can be created before its timing is known and filled
        ''' in later through SetElapsedTime.
        ''' </summary>
        Public Sub New(name As String)
            Me._name = name
            Me._timeMS = 0
            Me.Children = New List(Of Layer)
        End Sub

        Public Overloads Sub Add(child As Layer)
            Me.Children.Add(child)
        End Sub
        Public Overloads Sub Add(name As String, time As Long)
            Me.Add(New Layer(name, time))
        End Sub
        Public Overloads Sub Add(name As String)
            Me.Add(New Layer(name))
        End Sub

        Public Sub SetElapsedTime(ms As Long)
            Me._timeMS = ms
        End Sub

    End Class

    Private _owner As Form
    Private _closed As Boolean = False
    Public ReadOnly Property IsClosed() As Boolean
        Get
            Return Me._closed
        End Get
    End Property

    Public Sub New(Optional ownerForm As Form = Nothing)
        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._owner = ownerForm
    End Sub
    ''' <summary>
    ''' Only when an owner was supplied is it assigned and the dialog centred on it at load time;
    ''' otherwise the default placement is kept.
    ''' </summary>
    Public Sub Loaded() Handles MyBase.Load
        If Me._owner IsNot Nothing Then
            Me.Owner = Me._owner
            FormExtensions.CenterOn(Me, Me._owner)
        End If
    End Sub
    Public Sub FrmClosing() Handles MyBase.FormClosing
        _closed = True
    End Sub
    Public Sub UpdateTimingInformation(root As Layer)
        ' Callers may keep pushing updates after the user closes the window, so those calls are
        ' dropped silently.
        If Not Me._closed AndAlso Not Me.IsDisposed Then
            Dim sb As New StringBuilder
            Me.RecursiveUpdateTimingInformation(root, sb, 0)
            Me.tb.Text = sb.ToString
        End If
    End Sub
    Private Sub RecursiveUpdateTimingInformation(parent As Layer, sb As StringBuilder, level As Integer)
        ' Each depth level adds four spaces. For example, a grandchild of the root at level 2 is
        ' written as eight spaces followed by "-->Name: 12 ms".
        For i = 1 To level
            sb.Append("    ")
        Next
        sb.Append("-->")
        sb.AppendLine(parent.TimeString)
        For Each child In parent.Children
            Me.RecursiveUpdateTimingInformation(child, sb, level + 1)
        Next
    End Sub

End Class
