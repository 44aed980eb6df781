' Lets the user set a raster layer's hillshade light direction by dragging on two picture boxes: a
' compass rose for azimuth and an elevation quadrant anchored near the bottom-left corner for
' zenith. On load, the stored azimuth and zenith are turned into seed points for each box. Clicks
' and left-button drags then replace those points and trigger repaints. Each paint handler turns
' its point into a whole-degree angle, writes it into a label as zero-padded text and draws an
' arrow through DrawArrow. On mouse release, UpdateLayerParameters parses the labels back into
' numbers, builds new hillshade properties and asks the map to replot, so the labels are the only
' hand-off between painting and saving.
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Public Class Hillshade

#Region " Fields and Properties "

    ''' <summary>
    ''' A wide white pen is drawn under a narrower black pen to give the arrow shaft a light halo,
    ''' so it stays visible on any background.
    ''' </summary>
    Private _lineBackgrd As New Pen(Color.White, 5)
    Private _lineForegrd As New Pen(Color.Black, 3)
    ''' <summary>
    ''' The red pens outline the arrow head, drawn 1 px first and then 2 px.
    ''' </summary>
    Private _arrowForegrd As New Pen(Color.Red, 2)
    Private _arrowBackgrd As New Pen(Color.Red, 1)
    Private _centerPinBackgrd As New Pen(Color.White, 5)
    Private _centerPinForegrd As New Pen(Color.Black, 3)
    ''' <summary>
    ''' Last clicked or dragged point in pbCompassRose client coordinates. Only its direction from
    ''' CompassCenter matters, because DrawArrow rescales it to a fixed length.
    ''' </summary>
    Private _compassMousePos As System.Drawing.Point
    ''' <summary>
    ''' Last point in pbPolar client coordinates, measured from PolarCenter in the same way.
    ''' </summary>
    Private _polarMousePos As System.Drawing.Point
    Private _layer As Layer
    ''' <summary>
    ''' Captured at construction and again on reset; PlotHillshade and ZFactor for every update are
    ''' taken from here.
    ''' </summary>
    Private _inputHillshade As HillshadeProperties
    ''' <summary>
    ''' Optional form that the dialog centers itself over once it has loaded.
    ''' </summary>
    Private _centerOn As Form

#End Region

#Region " Dialog Specifc "

    ''' <summary>
    ''' Keeps the layer and takes a snapshot of its hillshade properties. No geometry is computed
    ''' here; the picture boxes are seeded in Load.
    ''' </summary>
    Public Sub New(lyr As Layer, Optional centerOnForm As Form = Nothing)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _layer = lyr
        _inputHillshade = _layer.Symbology.HillshadeProperties
        _centerOn = centerOnForm
    End Sub

    Private Sub Hillshade_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadHillShadeProperties()
        If _centerOn IsNot Nothing Then Me.CenterOn(_centerOn)
    End Sub

    ''' <summary>
    ''' Reads the angles from the label text that the last paint wrote, not from the stored mouse
    ''' points. Substring(0, 3) and Substring(0, 2) depend on the "D3" and "D2" zero padding used in
    ''' the paint handlers.
    ''' </summary>
    Private Sub UpdateLayerParameters()
        Dim compassInDegrees As Single
        Dim polarInDegrees As Single
        If Single.TryParse(lblCompass.Text.Substring(0, 3), compassInDegrees) AndAlso Single.TryParse(lblPolar.Text.Substring(0, 2), polarInDegrees) Then
            ' Make sure degrees are within allowable range
            If compassInDegrees < 0 OrElse compassInDegrees > 365 Then Exit Sub
            ' If either value is out of range, or either parse fails, the layer is left unchanged
            ' and no replot happens.
            If polarInDegrees < 0 OrElse polarInDegrees > 90 Then Exit Sub
            ' Change the layer symbology
            _layer.Symbology = _layer.Symbology.GetModified(New HillshadeProperties(_inputHillshade.PlotHillshade,
                                                                                    compassInDegrees,
                                                                                    polarInDegrees,
                                                                                    _inputHillshade.ZFactor))
            ' Re-draw the raster
            SharedData.RASMapperReplot(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Converts a math angle (counter-clockwise from east) to a compass bearing (clockwise from
    ''' north). Atan2 yields (-180, 180], so 450 - angle falls in [270, 630), and one subtraction of
    ''' 360 brings it into [0, 360). Examples: 0 becomes 90, 90 becomes 0, -90 becomes 180.
    ''' </summary>
    Private Function MathToCompassAngle(mathDegrees As Double) As Double
        Dim compassDegrees As Double
        compassDegrees = 450 - mathDegrees
        If compassDegrees >= 360 Then compassDegrees = compassDegrees - 360
        Return compassDegrees
    End Function

    ''' <summary>
    ''' Inverse of MathToCompassAngle. Compass 0 gives math 90, compass 90 gives 0, and compass 180
    ''' gives -90 + 360 = 270.
    ''' </summary>
    Private Function CompassToMathAngle(compassDegrees As Double) As Double
        Dim mathDegrees As Double
        mathDegrees = 90 - compassDegrees
        If mathDegrees < 0 Then mathDegrees = mathDegrees + 360
        Return mathDegrees
    End Function

#End Region

#Region " Populating the GUI with existing settings "

    ''' <summary>
    ''' Turns the stored azimuth and zenith into seed points so that the first paint shows the
    ''' current settings. The Paint handlers are attached here, so neither box draws an arrow before
    ''' its point has been set.
    ''' </summary>
    Private Sub LoadHillShadeProperties()

        ' LoadCompassColorRampInfo
        Dim convertedAzimuth As Single
        convertedAzimuth = _layer.Symbology.HillshadeProperties.Azimuth
        convertedAzimuth = CompassToMathAngle(convertedAzimuth)
        Dim dx As Single
        Dim dy As Single
        ' Exact cardinal angles are handled separately because the tangent is undefined at 90 and
        ' 270 degrees.
        If convertedAzimuth = 0 Or convertedAzimuth = 360 Then
            dx = 10
            dy = 0
        ElseIf convertedAzimuth = 90 Then
            dx = 0
            dy = 10
        ElseIf convertedAzimuth = 180 Then
            dx = -10
            dy = 0
        ElseIf convertedAzimuth = 270 Then
            dx = 0
            dy = -10
        Else
            ' Dividing by 57.2957795 converts degrees to radians. dy takes its magnitude from the
            ' slope, and the sign of each axis comes from the quadrant. Example: azimuth 135 gives
            ' math 315, tan = -1, dy = -100 because 315 > 180, and dx stays 100, so the point lies
            ' lower right.
            Dim slope As Single
            slope = Math.Tan(convertedAzimuth / 57.2957795)
            dx = 100
            dy = Math.Abs(slope * dx)
            If convertedAzimuth > 180 Then dy = dy * -1
            If convertedAzimuth > 90 And convertedAzimuth < 270 Then dx = dx * -1
        End If
        ' Screen Y grows downward, so dy is subtracted to put positive angles above the center.
        _compassMousePos = New System.Drawing.Point(CompassCenter.X + dx, CompassCenter.Y - dy)
        AddHandler pbCompassRose.Paint, AddressOf compassRose_Paint
        pbCompassRose.Invalidate()

        ' LoadPolarColorRampInfo
        Dim convertedZenith As Single
        convertedZenith = _layer.Symbology.HillshadeProperties.Zenith
        ' The zenith is used directly as an angle above the horizontal. Example: 30 degrees gives
        ' tan ≈ 0.577, dx = 100 and dy ≈ 58.
        If convertedZenith = 90 Then
            dx = 0
            dy = 10
        ElseIf convertedZenith = 0 Then
            dx = 10
            dy = 0
        Else
            Dim slope As Double
            slope = Math.Tan(convertedZenith / 57.2957795)
            dx = 100
            dy = Math.Abs(slope * dx)
        End If
        _polarMousePos = New System.Drawing.Point(PolarCenter.X + dx, PolarCenter.Y - dy)
        AddHandler pbPolar.Paint, AddressOf polarPicture_Paint
        pbPolar.Invalidate()
    End Sub

#End Region

#Region " compass rose "

    ''' <summary>
    ''' The compass arrow pivots on the middle of the picture box. Radius, arrow-head start and
    ''' half-width scale with the width; for example, a width of 200 gives 90, 75 and 6.
    ''' </summary>
    Private ReadOnly Property CompassCenter() As System.Drawing.Point
        Get
            Return New System.Drawing.Point(pbCompassRose.Width \ 2, pbCompassRose.Height \ 2)
        End Get
    End Property

    Private ReadOnly Property CompassRadius() As Integer
        Get
            Return pbCompassRose.Width * 0.45
        End Get
    End Property

    Private ReadOnly Property CompassArrowStart() As Integer
        Get
            Return pbCompassRose.Width * 0.375
        End Get
    End Property

    Private ReadOnly Property CompassArrowWidth() As Integer
        Get
            Return pbCompassRose.Width * 0.03
        End Get
    End Property

#Region " compass rose "

    ''' <summary>
    ''' Changes only the point and the display; the layer is updated later, in the MouseUp handler.
    ''' </summary>
    Private Sub compassRose_MouseClick(sender As Object, e As MouseEventArgs) Handles pbCompassRose.MouseClick
        pbCompassRose.Focus()
        ' Update/reset the click point
        _compassMousePos = e.Location
        ' Repaint
        pbCompassRose.Invalidate()
    End Sub

    Private Sub compassRose_MouseMove(sender As Object, e As MouseEventArgs) Handles pbCompassRose.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then
            pbCompassRose.Focus()
            ' Update/reset the click point
            _compassMousePos = e.Location
            ' Repaint
            pbCompassRose.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Fires after every press on the compass, whether or not the mouse was dragged.
    ''' </summary>
    Private Sub pbCompassRose_MouseUp(sender As Object, e As MouseEventArgs) Handles pbCompassRose.MouseUp
        UpdateLayerParameters()
    End Sub

    Private Sub compassRose_Paint(sender As Object, e As PaintEventArgs)

        ' Set smooth graphics
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' Compute the mouse position relative to the center.
        Dim x As Double = _compassMousePos.X
        Dim y As Double = _compassMousePos.Y
        ' dx and dy point from the mouse back to the center, so Atan2(dy, -dx) gives the standard
        ' math angle of the mouse relative to the center.
        Dim dx As Double = (CompassCenter.X - x)
        Dim dy As Double = (CompassCenter.Y - y)

        ' Set a lower limit
        If Math.Abs(dx) < 2 AndAlso Math.Abs(dy) < 2 Then
            ' A point within 2 px of the center is replaced by one up and to the left, which is
            ' compass 315. This keeps the vector length nonzero for the division in DrawArrow.
            dx = 10
            dy = 10
        End If

        ' Compute the angle.
        Dim angleInDegrees As Double = 57.2957795 * Math.Atan2(dy, -dx)

        angleInDegrees = MathToCompassAngle(angleInDegrees)

        ' Report the mouse position and angle.
        Dim compassDegrees As Integer
        ' Rounding 359.6 gives 360, so the label can read "360".
        compassDegrees = Math.Round(angleInDegrees, 0)
        If compassDegrees < 0 Then compassDegrees = 360 + compassDegrees
        lblCompass.Text = compassDegrees.ToString("D3") & " Degrees"

        ' Draw the arrow pointing at a the end of the angle.
        DrawArrow(e.Graphics, CompassCenter, dx, dy, CompassRadius, CompassArrowStart, CompassArrowWidth)

    End Sub

    ''' <summary>
    ''' hitdx and hitdy point from the mouse to start, so subtracting the scaled vector moves toward
    ''' the mouse. The shaft runs from start to the arrow-head base at lenToArrowBase, and the
    ''' head's point sits at lenTotal. A zero-length vector would divide by zero, which both paint
    ''' handlers prevent.
    ''' </summary>
    Private Sub DrawArrow(g As Graphics,
                          start As System.Drawing.Point,
                          hitdx As Double,
                          hitdy As Double,
                          lenTotal As Double,
                          lenToArrowBase As Double,
                          arrowWidth As Double)

        ' Make the compass arm outline.
        ' The length of the dx, dy vector is len. Get scaling factors to
        ' separately set the dx and dy parts of the vector with this length.
        Dim hypot As Single = Math.Sqrt(hitdx * hitdx + hitdy * hitdy)

        ' Find the end point of the arrow
        Dim scale As Double = lenTotal / hypot
        Dim dx As Double = hitdx * scale
        Dim dy As Double = hitdy * scale
        Dim endPoint As System.Drawing.Point = New System.Drawing.Point(start.X - CInt(dx), start.Y - CInt(dy))


        ' Find the tip point of the arrow
        scale = lenToArrowBase / hypot
        Dim dx2 As Double = hitdx * scale
        Dim dy2 As Double = hitdy * scale
        Dim tipPointLong As System.Drawing.Point = New System.Drawing.Point(start.X - CInt(dx2), start.Y - CInt(dy2))

        ' Find the left side of the arrow tip
        scale = arrowWidth / hypot
        ' (hitdy, hitdx) applied with opposite signs is perpendicular to the shaft, so the base
        ' corners lie arrowWidth on each side of the base point.
        Dim dxDown As Double = hitdy * scale
        Dim dyDown As Double = hitdx * scale
        Dim pTipLeft As System.Drawing.Point = New System.Drawing.Point(tipPointLong.X - CInt(dxDown), tipPointLong.Y + CInt(dyDown))

        ' Find the right side of the arrow tip
        Dim pTipRight As System.Drawing.Point = New System.Drawing.Point(tipPointLong.X + CInt(dxDown), tipPointLong.Y - CInt(dyDown))

        ' Draw a background line first for visibility
        g.DrawLine(_lineBackgrd, start, tipPointLong)
        g.DrawLine(_lineForegrd, start, tipPointLong)

        ' Draw a small dot at the compass center
        Dim pRect As New Rectangle(start.X - 2, start.Y - 2, 4, 4)
        ' The center pin uses the same white-under-black layering as the shaft.
        g.DrawEllipse(_centerPinBackgrd, pRect)
        g.DrawEllipse(_centerPinForegrd, pRect)

        g.DrawLine(_arrowBackgrd, pTipLeft, pTipRight)
        g.DrawLine(_arrowBackgrd, pTipLeft, endPoint)
        g.DrawLine(_arrowBackgrd, pTipRight, endPoint)

        g.DrawLine(_arrowForegrd, pTipLeft, pTipRight)
        g.DrawLine(_arrowForegrd, pTipLeft, endPoint)
        g.DrawLine(_arrowForegrd, pTipRight, endPoint)

    End Sub

#End Region

#End Region

#Region " polar rose "

    ''' <summary>
    ''' The pivot is inset 5% of the width from the left and bottom edges. A width of 200 gives an
    ''' offset of 10, a radius of 175, a head start of 155 and a half-width of 6.
    ''' </summary>
    Private ReadOnly Property PolarCenter() As System.Drawing.Point
        Get
            Dim offset As Integer = pbPolar.Width * 0.05
            Return New System.Drawing.Point(offset, pbPolar.Height - offset)
        End Get
    End Property

    Private ReadOnly Property PolarRadius() As Integer
        Get
            Return pbPolar.Width * 0.875
        End Get
    End Property

    Private ReadOnly Property PolarArrowStart() As Integer
        Get
            Return pbPolar.Width * 0.775
        End Get
    End Property

    Private ReadOnly Property PolarArrowWidth() As Integer
        Get
            Return pbPolar.Width * 0.03
        End Get
    End Property

#Region " polar rose "

    Private Sub polar_MouseClick(sender As Object, e As MouseEventArgs) Handles pbPolar.MouseClick
        pbPolar.Focus()
        ' Update/reset the click point
        _polarMousePos = e.Location
        ' Repaint
        pbPolar.Invalidate()
    End Sub

    Private Sub polar_MouseMove(sender As Object, e As MouseEventArgs) Handles pbPolar.MouseMove
        If e.Button = Windows.Forms.MouseButtons.Left Then
            pbPolar.Focus()
            ' Update/reset the click point
            _polarMousePos = e.Location
            ' Repaint
            pbPolar.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Shares UpdateLayerParameters with the compass, so releasing either box saves both angles.
    ''' </summary>
    Private Sub pbPolar_MouseUp(sender As Object, e As MouseEventArgs) Handles pbPolar.MouseUp
        UpdateLayerParameters()
    End Sub

    Private Sub polarPicture_Paint(sender As Object, e As PaintEventArgs)

        ' Set smooth graphics
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        ' Compute the mouse position relative to the center.
        Dim x As Double = _polarMousePos.X
        Dim y As Double = _polarMousePos.Y
        Dim dx As Double = (PolarCenter.X - x)
        Dim dy As Double = (PolarCenter.Y - y)

        ' Set a lower limit
        If Math.Abs(dx) < 2 AndAlso Math.Abs(dy) < 2 Then
            dx = 10
            dy = 10
        End If

        ' Clamps the point to the upper-right quadrant. A point left of the pivot becomes straight
        ' up (90). A point below it becomes horizontal (0) unless the first clamp already fired,
        ' so a point below and to the left gives 90. The near-center fallback also ends at 90. The
        ' resulting angle is always in [0, 90].
        If dx > 0 Then
            dx = 0
            dy = 10
        End If

        If dy < 0 Then
            dx = -10
            dy = 0
        End If

        ' Compute the angle.
        Dim angleInDegrees As Double = 57.2957795 * Math.Atan2(dy, -dx)

        ' Report the mouse position and angle.
        lblPolar.Text = CInt(Math.Round(angleInDegrees, 0)).ToString("D2") & " Degrees"

        ' Draw the arrow pointing at a the end of the angle.
        DrawArrow(e.Graphics, PolarCenter, dx, dy, PolarRadius, PolarArrowStart, PolarArrowWidth)

    End Sub

#End Region

#End Region

#Region " Buttons "

    ''' <summary>
    ''' Applies the defaults and refreshes the snapshot, so that later updates take PlotHillshade
    ''' and ZFactor from the defaults. It then reseeds both boxes from the new values.
    ''' </summary>
    Private Sub btnResetHillshade_Click(sender As Object, e As EventArgs) Handles btnResetHillshade.Click
        _layer.Symbology = _layer.Symbology.GetModified(HillshadeProperties.DefaultHillshade)
        _inputHillshade = _layer.Symbology.HillshadeProperties
        LoadHillShadeProperties()
        ' Re-draw the raster
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Private Sub btnApply_Click(sender As Object, e As EventArgs)
        UpdateLayerParameters()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

#End Region

End Class
