Imports System.IO

''' <summary>
''' The top-level "Results" group: one RASResults layer per plan file, each with its result maps.
''' </summary>
Public Class ResultsGroup
    Inherits BaseGroup

    Public Const sResults As String = "Results"

    Public Overrides ReadOnly Property NodeName As String
        Get
            Return sResults
        End Get
    End Property

    Public Overrides ReadOnly Property NodeText As String
        Get
            Return sResults
        End Get
    End Property

    Public Overrides ReadOnly Property XMLNodeName As String
        Get
            Return sResults
        End Get
    End Property

    ''' <summary>
    ''' Every results layer in the group, at any depth.
    ''' </summary>
    Public Function FindAllResults() As List(Of RASResults)
        Return FindAllLayers().OfType(Of RASResults)().ToList
    End Function

    ''' <summary>
    ''' The geometries that belong to the results layers.
    ''' </summary>
    Public Function FindAllGeometries() As List(Of RASGeometry)
        Return FindAllResults().Where(Function(r) r.Geometry IsNot Nothing).Select(Function(r) r.Geometry).ToList
    End Function

    ''' <summary>
    ''' The results layer of a plan file directly under the group (case ignored), or Nothing.
    ''' </summary>
    Public Function FindResult(hdfFilename As String) As RASResults
        For Each n As TreeNode In Me.Nodes
            Dim res As RASResults = TryCast(n, RASResults)
            If res IsNot Nothing AndAlso res.SourceFilename <> "" AndAlso
               String.Equals(res.SourceFilename, hdfFilename, StringComparison.OrdinalIgnoreCase) Then Return res
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the results layer already in the tree for this plan file, or adds one, so a file
    ''' never gets a second node.
    ''' </summary>
    Public Function EnsureResult(hdfFilename As String) As RASResults
        Dim res As RASResults = FindResult(hdfFilename)
        If res Is Nothing Then
            res = New RASResults(hdfFilename)
            Me.Nodes.Add(res)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Same as EnsureResult(hdfFilename), and names the node after the plan title.
    ''' </summary>
    Public Function EnsureResult(title As String, hdfFilename As String) As RASResults
        Dim res As RASResults = EnsureResult(hdfFilename)
        If Not String.IsNullOrEmpty(title) AndAlso title <> res.Name Then res.SetDisplayName(title)
        Return res
    End Function

    ''' <summary>
    ''' The maps of every results layer that can be animated.
    ''' </summary>
    Public Function GetAnimatableMaps(includeUncheckedNodes As Boolean) As List(Of RASResultsMap)
        Dim maps As New List(Of RASResultsMap)
        For Each res As RASResults In FindAllResults()
            maps.AddRange(res.AnimatableMaps(includeUncheckedNodes))
        Next
        Return maps
    End Function

End Class
