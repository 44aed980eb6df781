' Defines the fixed set of ways a map can be produced: computed on the fly or stored to disk, as
' raster or vector, at points or not, and on the associated terrain or a specified one. The modes
' are shared instances built by a private constructor, so no other set can exist. AvailableTypes
' lists the selectable modes, LoadFromDescription turns a saved description back into an instance,
' and the flag properties let callers branch on a mode's traits.
Namespace Mapping
Public Class OutputModes
    ''' <summary>
    ''' Constructor arguments are, in order: dynamic, description, long description, vector,
    ''' alternate terrain and point. For example, DynamicPoint is dynamic, vector and point, so both
    ''' IsStored and IsRaster are False for it.
    ''' </summary>
    Public Shared ReadOnly DynamicSurface As New OutputModes(True, "Dynamic Surface", "Map results are generated on-the-fly for the current view.", False, False, False)
    Public Shared ReadOnly DynamicPoint As New OutputModes(True, "Dynamic Point", "Map results are generated on-the-fly at the specified input point locations.", True, False, True)
    Public Shared ReadOnly StoredDefaultTerrain As New OutputModes(False, "Stored Current Terrain", "Map results are computed using the associtated Terrain and stored to disk.", False, False, False)
    Public Shared ReadOnly StoredSpecifiedTerrain As New OutputModes(False, "Stored Specified Terrain", "Map results are computed using the specified Terrain and stored to disk.", False, True, False)
    Public Shared ReadOnly StoredPoint As New OutputModes(False, "Stored Point", "Map results are computed at the specified input point locations and stored to disk.", True, False, True)
    Public Shared ReadOnly StoredPolygonSpecifiedDepth As New OutputModes(False, "Stored Polygon Specified Depth", "Polygon Boundary Map is computed at specified value and stored to disk.", True, False, False)
    Public Shared ReadOnly StoredPolygonBands As New OutputModes(False, "Stored Polygon Bands", "Contour Bands are computed at user-specified values and stored to disk.", True, False, False)
    ''' <summary>
    ''' Unknown is left out of AvailableTypes, so it is reached only as the fallback of
    ''' LoadFromDescription. Its dynamic and vector flags are False, so IsStored and IsRaster both
    ''' report True for it.
    ''' </summary>
    Public Shared ReadOnly Unknown As New OutputModes(False, "N/A", "Unknown Output Mode", False, False, False)

    Public Shared ReadOnly AvailableTypes As New List(Of OutputModes)(New OutputModes() _
        {DynamicSurface,
         DynamicPoint,
         StoredDefaultTerrain,
         StoredSpecifiedTerrain,
         StoredPoint,
         StoredPolygonSpecifiedDepth,
         StoredPolygonBands})

    Private Sub New(dynamic As Boolean, desc As String, longDesc As String, isVector As Boolean, useAlternateTerrain As Boolean, isPoint As Boolean)
        Me._description = desc
        Me._longDescription = longDesc
        Me._isDynamic = dynamic
        Me._isVector = isVector
        Me._useAlternateTerrain = useAlternateTerrain
        Me._isPoint = isPoint
    End Sub

    ''' <summary>
    ''' Returns False if either side is Nothing, even when both are, so code should test for Nothing
    ''' with Is. Otherwise Equals decides, which in this class is the inherited reference equality.
    ''' </summary>
    Public Shared Operator =(a As OutputModes, b As OutputModes) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return a.Equals(b)
    End Operator

    Public Shared Operator <>(a As OutputModes, b As OutputModes) As Boolean
        Return Not (a = b)
    End Operator

    Public Shared Function LoadFromDescription(description As String) As OutputModes
        ' The text "Stored Polygon Zero Depth" is accepted as an alias for
        ' StoredPolygonSpecifiedDepth, whose own description differs. Any other unmatched text,
        ' including Unknown's own "N/A", falls through to the Unknown fallback.
        If description = "Stored Polygon Zero Depth" Then
            Return StoredPolygonSpecifiedDepth
        Else
            Dim om As OutputModes = AvailableTypes.FirstOrDefault(Function(mt As OutputModes) mt.Description = description)
            If om Is Nothing Then om = Unknown
            Return om
        End If
    End Function

    Public ReadOnly Property Description As String
        Get
            Return _description
        End Get
    End Property
    Private _description As String

    Public ReadOnly Property LongDescription As String
        Get
            Return _longDescription
        End Get
    End Property
    Private _longDescription As String

    Public ReadOnly Property IsDynamic As Boolean
        Get
            Return _isDynamic
        End Get
    End Property
    Private _isDynamic As Boolean

    Public ReadOnly Property IsStored As Boolean
        Get
            Return Not _isDynamic
        End Get
    End Property

    Public ReadOnly Property IsVector As Boolean
        Get
            Return _isVector
        End Get
    End Property
    Private _isVector As Boolean

    Public ReadOnly Property IsRaster As Boolean
        Get
            Return Not _isVector
        End Get
    End Property

    Public ReadOnly Property IsPoint As Boolean
        Get
            Return _isPoint
        End Get
    End Property
    Private _isPoint As Boolean

    Public ReadOnly Property UseAlternateTerrain As Boolean
        Get
            Return _useAlternateTerrain
        End Get
    End Property
    Private _useAlternateTerrain As Boolean

End Class
End Namespace
