''' <summary>
''' Maps points by the similarity transform that carries one segment onto another. The source start
''' point moves to the target start point, and the offset from it is rotated by the bearing
''' difference and scaled by the length ratio. The constructor fixes every parameter, and
''' TransformPointM rewrites only X and Y of the given PointM.
''' </summary>
Public Class Affine
    Inherits Transform

    Private _curX As Double
    Private _curY As Double
    Private _transX As Double
    Private _transY As Double
    Private _angle As Double
    Private _sinRotationAngle As Double
    Private _cosRotationAngle As Double
    Private _scale As Double

    Sub New(curSegment As SegmentM, transSegment As SegmentM)
        _curX = curSegment.A.X
        _curY = curSegment.A.Y

        _transX = transSegment.A.X
        _transY = transSegment.A.Y

        _angle = (transSegment.Bearing - curSegment.Bearing)

        _sinRotationAngle = Math.Sin(_angle)
        _cosRotationAngle = Math.Cos(_angle)

        ' A zero-length source segment keeps a scale of 1 rather than dividing by zero.
        If curSegment.Length() > 0 Then
            _scale = transSegment.Length / curSegment.Length()
        Else
            _scale = 1.0
        End If
    End Sub

    ''' <summary>The rotation (target bearing minus source bearing) in degrees, counter-clockwise.</summary>
    Public ReadOnly Property AngleRotationDegrees As Double
        Get
            Return _angle * 180.0 / Math.PI
        End Get
    End Property

    Public Overrides Sub TransformPointM(ByRef PointM As PointM)
        'Move to the origin, rotate and scale, then move to the target position
        Dim x = PointM.X - _curX
        Dim y = PointM.Y - _curY

        ' Example: source starts at the origin, angle π/2, scale 2, target starts at (10,10);
        ' point (1,0) gives x=1, y=0, so X=10+(0−0)·2=10 and Y=10+(1+0)·2=12.
        PointM.X = _transX + ((x * _cosRotationAngle) - (y * _sinRotationAngle)) * _scale
        PointM.Y = _transY + ((x * _sinRotationAngle) + (y * _cosRotationAngle)) * _scale
    End Sub

    Public Overrides Function InverseTransform() As Transform
        Throw New NotImplementedException
    End Function
End Class
