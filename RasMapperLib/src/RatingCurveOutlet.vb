''' <summary>
''' Defines a fixed outlet layer that is stored under its own HDF group. It adds a greyed-out
''' Boolean column keyed by sIsFlow to the base outlet columns, and AllowEditing returning False
''' turns off editing for every feature.
''' </summary>
Public Class RatingCurveOutlet
    Inherits RasMapperLib.StructureOutletOverrideLayer

    Public Const sIsFlow As String = "Is Flow"

    Public Const sLayerName As String = "Rating Curve Outlets"

#Region "Constructors"

    Public Sub New(ByVal geom As RASGeometry)
        MyBase.New(geom, sLayerName)
    End Sub

#End Region

#Region "Methods And Properties"

    Public Overrides Property SimpleFeatureTypeName As String = "Rating Curve Outlet"

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' The same constant is passed for both name arguments, so the column's name and its second
        ' label are the same text.
        AddManagedAttributeColumn(sIsFlow, sIsFlow, GetType(Boolean), Nothing, DataColumnViewState.GrayedOut)
    End Sub

    Public Overrides ReadOnly Property HDFGroupName As String = "Geometry/Structures/Outlet Rating Curves"

    Public Overrides ReadOnly Property AllowEditing As Boolean
        Get
            Return False
        End Get
    End Property

#End Region


End Class
