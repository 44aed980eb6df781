''' <summary>
''' Represents a named plot option whose identity is its Name, compared without regard to case and
''' with surrounding whitespace ignored. Description falls back to Name when empty and is what
''' ToString shows, while the widening conversion to String yields Name. The = and &lt;&gt;
''' operators, Equals and GetHashCode all use the same trimmed, lower-invariant form, so "Grid" and
''' " grid " are equal and hash alike. That is what lets a HashSet treat them as one entry. Two
''' Nothing values compare equal, and Nothing never equals an instance.
''' </summary>
Public Class PlotOption
    Public ReadOnly Property Name As String
    Public ReadOnly Property Description As String
    ''' <summary>
    ''' Specifies whether this plotting option should be turned on or off 
    ''' in a program specific 'debug mode'
    ''' </summary>
    Public ReadOnly Property IsDebugOption As Boolean

    Public Sub New(name As String, Optional ByVal desc As String = "", Optional ByVal debugOption As Boolean = False)
        _Name = name
        If String.IsNullOrEmpty(desc) Then
            _Description = name
        Else
            _Description = desc
        End If
        _IsDebugOption = debugOption
    End Sub

    ''' <summary>
    ''' Implicit cast to string operator
    ''' </summary>
    Public Shared Widening Operator CType(ByVal po As PlotOption) As String
        Return po.Name
    End Operator

    Public Shared Operator =(ByVal po1 As PlotOption, ByVal po2 As PlotOption) As Boolean
        If po1 Is Nothing AndAlso po2 Is Nothing Then Return True
        If po1 Is Nothing Then Return False
        If po2 Is Nothing Then Return False
        If FuzzyMatches(po1.Name, po2.Name) Then Return True
        Return False
    End Operator

    Public Shared Operator <>(ByVal po1 As PlotOption, ByVal po2 As PlotOption) As Boolean
        Return Not (po1 = po2)
    End Operator

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        Dim other = TryCast(obj, PlotOption)
        If other Is Nothing Then Return False
        Return Me = other
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Name.Trim.ToLowerInvariant.GetHashCode
    End Function

    Private Shared Function FuzzyMatches(ByVal name1 As String, ByVal name2 As String) As Boolean
        If name1 = name2 Then Return True
        If name1.Trim.ToLowerInvariant = name2.Trim.ToLowerInvariant Then Return True
        Return False
    End Function

    Public Overrides Function ToString() As String
        Return Me.Description.ToString
    End Function
End Class
