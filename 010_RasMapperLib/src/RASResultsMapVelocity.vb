''' <summary>
''' Settings of the velocity display, tied to a VelocityController: particle width, density, time
''' step, lifetime and tracing method, the arrow spacing and the arrow colour. Each change goes to
''' the controller at once (it clamps the value, and RefreshSettingsFromPlot shows what it kept).
''' </summary>
Public Class RASResultsMapVelocity
    Inherits System.Windows.Forms.Form

    Private WithEvents nudWidth As NumericUpDown
    Private WithEvents nudDensity As NumericUpDown
    Private WithEvents nudTimestep As NumericUpDown
    Private WithEvents nudLifetime As NumericUpDown
    Private WithEvents nudInterval As NumericUpDown
    Private WithEvents rbMethod1 As RadioButton
    Private WithEvents rbMethod2 As RadioButton
    Private WithEvents btnArrowColor As Button
    Private WithEvents btnClose As Button

    Private _controller As VelocityController
    Private _loading As Boolean = False

    Public Sub New(owner As Form)
        InitializeComponent()
        If owner IsNot Nothing Then
            Me.Owner = owner
            StartPosition = FormStartPosition.CenterParent
        End If
    End Sub

    Public Sub LoadValues(controller As VelocityController)
        _controller = controller
        RefreshSettingsFromPlot()
    End Sub

    ''' <summary>Shows the controller's current values without sending them back.</summary>
    Public Sub RefreshSettingsFromPlot()
        If _controller Is Nothing Then Return
        _loading = True
        Try
            SetValue(nudWidth, _controller.GetParticleWidth())
            SetValue(nudDensity, _controller.GetParticleDensity())
            SetValue(nudTimestep, _controller.GetParticleTimestep())
            SetValue(nudLifetime, _controller.GetParticleLifetime())
            SetValue(nudInterval, _controller.VelocityInterval)
            rbMethod1.Checked = _controller.GetParticleMethodology() = 1
            rbMethod2.Checked = _controller.GetParticleMethodology() = 2
            Dim sb = TryCast(_controller.GetArrowBrush(), SolidBrush)
            If sb IsNot Nothing Then btnArrowColor.BackColor = sb.Color
        Finally
            _loading = False
        End Try
    End Sub

    Private Shared Sub SetValue(nud As NumericUpDown, value As Double)
        If Double.IsNaN(value) Then Return
        Dim v = CDec(value)
        If v < nud.Minimum Then v = nud.Minimum
        If v > nud.Maximum Then v = nud.Maximum
        nud.Value = v
    End Sub

    Private Sub InitializeComponent()
        Dim y = 12
        Dim row = Function(text As String, nud As NumericUpDown) As Label
                      nud.Location = New System.Drawing.Point(150, y)
                      nud.Size = New Size(90, 20)
                      Dim l As New Label With {.Text = text, .Location = New System.Drawing.Point(12, y + 2), .AutoSize = True}
                      y += 28
                      Return l
                  End Function
        nudWidth = New NumericUpDown With {.DecimalPlaces = 2, .Increment = 0.25D, .Minimum = 0, .Maximum = 100}
        nudDensity = New NumericUpDown With {.DecimalPlaces = 2, .Increment = 0.5D, .Minimum = 0, .Maximum = 100}
        nudTimestep = New NumericUpDown With {.DecimalPlaces = 3, .Increment = 0.1D, .Minimum = 0, .Maximum = 10000}
        nudLifetime = New NumericUpDown With {.Minimum = 0, .Maximum = 100000, .Increment = 10}
        nudInterval = New NumericUpDown With {.Minimum = 1, .Maximum = 1000}
        Dim lblWidth = row("Particle width:", nudWidth)
        Dim lblDensity = row("Particle density:", nudDensity)
        Dim lblTimestep = row("Particle time step:", nudTimestep)
        Dim lblLifetime = row("Particle lifetime:", nudLifetime)
        Dim lblInterval = row("Arrow spacing (pixels):", nudInterval)
        rbMethod1 = New RadioButton With {.Text = "Tracing method 1", .Location = New System.Drawing.Point(12, y), .AutoSize = True}
        rbMethod2 = New RadioButton With {.Text = "Tracing method 2", .Location = New System.Drawing.Point(150, y), .AutoSize = True}
        y += 28
        Dim lblColor As New Label With {.Text = "Arrow color:", .Location = New System.Drawing.Point(12, y + 4), .AutoSize = True}
        btnArrowColor = New Button With {.Location = New System.Drawing.Point(150, y), .Size = New Size(90, 23), .FlatStyle = FlatStyle.Flat}
        y += 35
        btnClose = New Button With {.Text = "Close", .Location = New System.Drawing.Point(165, y), .Size = New Size(75, 23)}
        Controls.AddRange({lblWidth, nudWidth, lblDensity, nudDensity, lblTimestep, nudTimestep, lblLifetime, nudLifetime,
                           lblInterval, nudInterval, rbMethod1, rbMethod2, lblColor, btnArrowColor, btnClose})
        CancelButton = btnClose
        ClientSize = New Size(252, y + 35)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        Text = "Velocity Settings"
    End Sub

    Private Sub nudWidth_ValueChanged(sender As Object, e As EventArgs) Handles nudWidth.ValueChanged
        If Not _loading AndAlso _controller IsNot Nothing Then _controller.SetParticleWidth(CSng(nudWidth.Value))
    End Sub

    Private Sub nudDensity_ValueChanged(sender As Object, e As EventArgs) Handles nudDensity.ValueChanged
        If Not _loading AndAlso _controller IsNot Nothing Then _controller.SetParticleDensity(CSng(nudDensity.Value))
    End Sub

    Private Sub nudTimestep_ValueChanged(sender As Object, e As EventArgs) Handles nudTimestep.ValueChanged
        If Not _loading AndAlso _controller IsNot Nothing Then _controller.SetParticleTimestep(CSng(nudTimestep.Value))
    End Sub

    Private Sub nudLifetime_ValueChanged(sender As Object, e As EventArgs) Handles nudLifetime.ValueChanged
        If Not _loading AndAlso _controller IsNot Nothing Then _controller.SetParticleLifetime(CInt(nudLifetime.Value))
    End Sub

    Private Sub nudInterval_ValueChanged(sender As Object, e As EventArgs) Handles nudInterval.ValueChanged
        If _loading OrElse _controller Is Nothing Then Return
        _controller.VelocityInterval = CInt(nudInterval.Value)
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Private Sub rbMethod_CheckedChanged(sender As Object, e As EventArgs) Handles rbMethod1.CheckedChanged, rbMethod2.CheckedChanged
        If _loading OrElse _controller Is Nothing OrElse Not CType(sender, RadioButton).Checked Then Return
        _controller.SetParticleMethodology(If(rbMethod1.Checked, 1, 2))
    End Sub

    Private Sub btnArrowColor_Click(sender As Object, e As EventArgs) Handles btnArrowColor.Click
        If _controller Is Nothing Then Return
        Using cd As New ColorDialog
            cd.Color = btnArrowColor.BackColor
            If cd.ShowDialog(Me) <> DialogResult.OK Then Return
            btnArrowColor.BackColor = cd.Color
            _controller.SetArrowColor(cd.Color)
            SharedData.RASMapperReplot(Nothing)
        End Using
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub RASResultsMapVelocity_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If _controller IsNot Nothing Then _controller.SettingsFormClosed()
    End Sub

End Class
