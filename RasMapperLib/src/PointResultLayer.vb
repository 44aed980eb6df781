''' <summary>
''' A point feature layer whose only addition is a settable ResultProfile that satisfies
''' IResultProfile.
''' </summary>
Public Class PointResultLayer
    Inherits PointFeatureLayer
    Implements IResultProfile

    Private _Profile As ResultProfile
    Public Property Profile As ResultProfile Implements IResultProfile.Profile
        Get
            Return _Profile
        End Get
        Set(value As ResultProfile)
            _Profile = value
        End Set
    End Property
End Class
