' Defines a closed set of stored-map states, each pairing a short label and a longer hint with a
' flag saying whether the map may be recomputed. The constructor is private, so the six shared
' instances are the only values callers can get. Comparing with = and <> therefore comes down to
' whether two references point at the same instance.
Option Strict On
Namespace Mapping

    Public Class StoredMapStatus
        Private _description As String
        Private _longDescription As String
        Private _allowRecompute As Boolean

        ''' <summary>
        ''' Private, so no status can be built outside the class; callers pick one of the shared
        ''' fields below.
        ''' </summary>
        Private Sub New(desc As String, longDesc As String, allowRecomp As Boolean)
            Me._description = desc
            Me._longDescription = longDesc
            Me._allowRecompute = allowRecomp
        End Sub

        Public Shared Operator =(a As StoredMapStatus, b As StoredMapStatus) As Boolean
            ' If either side is Nothing the result is False, so even Nothing = Nothing is False
            ' and, through the negation below, Nothing <> Nothing is True.
            If a Is Nothing OrElse b Is Nothing Then Return False
            ' Equals is not overridden here, so this compares references, which is enough because
            ' each status exists as one shared instance.
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As StoredMapStatus, b As StoredMapStatus) As Boolean
            Return Not (a = b)
        End Operator

        Public Shared ReadOnly NotCreatedYet As New StoredMapStatus("Map not created", "Compute the map to visualize results.", True)
        Public Shared ReadOnly ResultsDontExist As New StoredMapStatus("Results do not exist", "Recompute the RAS results to view this map.", False)
        Public Shared ReadOnly TerrainNotFound As New StoredMapStatus("Terrain not found", "Associate a valid terrain with this map to visualize results.", False)
        Public Shared ReadOnly FilesOutOfDate As New StoredMapStatus("Map files are out of date", "Recompute the map to ensure it reflects the most recent results.", True)
        Public Shared ReadOnly FilesUpToDate As New StoredMapStatus("Map files up to date.", "Map files reflect the most recent results stored on disk.", True)
        Public Shared ReadOnly NotApplicable As New StoredMapStatus("N/A", "Not a stored map type.", False)

        Public ReadOnly Property Description As String
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property LongDescription As String
            Get
                Return _longDescription
            End Get
        End Property

        Public ReadOnly Property AllowRecompute As Boolean
            Get
                Return _allowRecompute
            End Get
        End Property

    End Class

End Namespace
