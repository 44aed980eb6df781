' Provides a dialog that edits a VelocityController's settings for particles and arrows. It pairs
' trackbars with text boxes for timestep, lifetime, width and density, and adds RGB text boxes, an
' arrow-spacing list, a methodology choice and a static arrow color. LoadValues must be called
' first: it stores the controller that every handler uses, fills the lists and ranges, and calls
' RefreshSettingsFromPlot to copy the controller's current values into the controls. While
' _loadingData is True, the handlers that check it skip writing back. User edits flow from a
' trackbar or text box to its paired control and on to the controller's setters, and some handlers
' also request a replot.
Imports System.ComponentModel
Imports System.Drawing.Color
Imports System.Math

Public Class ParticleTrackingParameters

    ''' <summary>
    ''' Setting Owner makes this an owned form of the caller's window; with no argument the dialog
    ''' stands alone.
    ''' </summary>
    Public Sub New(Optional ownerForm As Form = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If ownerForm IsNot Nothing Then
            Me.Owner = ownerForm
        End If

    End Sub

    Private _loadingData As Boolean 'set to true when programmatically initializing the ui
    Private _vc As VelocityController
    ''' <summary>
    ''' Each divisor maps an integer trackbar position to a decimal setting, where setting =
    ''' position / divisor. For example, timestep position 25 means 2.5, and lifetime uses 1 so its
    ''' position is the setting itself.
    ''' </summary>
    Private Const TimestepDivisor As Integer = 10
    Private Const DensityDivisor As Integer = 10
    Private Const WidthDivisor As Integer = 10
    Private Const LifetimeDivisor As Integer = 1

    Public Sub LoadValues(vc As VelocityController)

        'set loading data to true so that our control signals aren't fired from "hey I think I need to set some defaults!"
        _loadingData = True

        _vc = vc

        'initialize design interval values
        rbRegularInterval.Checked = True
        rbComputationPoints.Enabled = False
        rbComputationPoints.Text = "Computation Points [Disabled]"

        ' Lists spacings 8, 12, ..., 64 (15 entries). A controller interval not on that grid
        ' leaves the list with no selection. Selecting during loading does not write back, because
        ' cboInterval_SelectedIndexChanged returns while _loadingData is set.
        cboInterval.Items.Clear()

        For interval = 8 To 64 Step 4
            cboInterval.Items.Add(interval.ToString)
            If interval = _vc.VelocityInterval Then cboInterval.SelectedIndex = cboInterval.Items.Count - 1
        Next
        'initialize particle params
        trackTimestep.Minimum = 0
        trackTimestep.Maximum = 1000
        ' TickFrequency is an Integer, so fractional results are rounded. Timestep gets
        ' (1000-0)/10 = 100, lifetime gets 29.9 -> 30, width gets 1.7 -> 2 and density gets 19.9
        ' -> 20.
        trackTimestep.TickFrequency = (trackTimestep.Maximum - trackTimestep.Minimum) / TimestepDivisor

        trackLifetime.Minimum = 1
        trackLifetime.Maximum = 300
        trackLifetime.TickFrequency = (trackLifetime.Maximum - trackLifetime.Minimum) / 10

        ' Width positions 3..20 represent 0.3..2.0 once divided by WidthDivisor.
        trackParticleWidth.Minimum = 3
        trackParticleWidth.Maximum = 20
        trackParticleWidth.TickFrequency = (trackParticleWidth.Maximum - trackParticleWidth.Minimum) / WidthDivisor

        ' Density positions 1..200 represent 0.1..20.
        trackDensity.Minimum = 1
        trackDensity.Maximum = 200 'this is the density for 20
        trackDensity.TickFrequency = (trackDensity.Maximum - trackDensity.Minimum) / DensityDivisor

        ' The item order matters: index 0 and index 1 are the values that RefreshSettingsFromPlot
        ' and cbVelocityMethod_SelectedIndexChanged translate to and from a methodology.
        cbVelocityMethod.Items.Clear()
        cbVelocityMethod.Items.Add("No")
        cbVelocityMethod.Items.Add("Yes")

        'set RGB values for static arrow color
        Dim colorList As New List(Of Color)({Black, White})
        cbStaticColor.DataSource = colorList

        Dim arrowColor As SolidBrush = _vc.GetArrowBrush
        Dim colorSearch = arrowColor.Color
        ' Matches on the A, R, G and B components rather than on Color equality, so a black built
        ' from RGB values still finds the named Black entry. Any other color falls back to index
        ' 0, which is Black.
        Dim index = colorList.FindIndex(Function(col) col.A = colorSearch.A AndAlso col.R = colorSearch.R AndAlso col.G = colorSearch.G AndAlso col.B = colorSearch.B)
        If index = -1 Then index = 0
        Me.cbStaticColor.SelectedIndex = index

        'set tooltips
        InitLabelTooltip(lSRTZ, "Particles move slower with more zoom, to show clear movement when very zoomed in.")

        'signal that we're done loading and stuff
        RefreshSettingsFromPlot()

        ' The four TextChanged handlers do not consult _loadingData, so each of these assignments
        ' also runs the parse-and-clamp logic and passes the value back to the controller.
        textBoxTimestep.Text = (trackTimestep.Value / TimestepDivisor).ToString
        textBoxDensity.Text = (trackDensity.Value / DensityDivisor).ToString
        textBoxParticleWidth.Text = (trackParticleWidth.Value / WidthDivisor).ToString
        textBoxLifetime.Text = trackLifetime.Value.ToString

        _loadingData = False

    End Sub

    ''' <summary>
    ''' Also callable on its own to resync the controls after the controller changes elsewhere.
    ''' </summary>
    Public Sub RefreshSettingsFromPlot()

        _loadingData = True

        ' A methodology of 2 shows as "Yes" and every other value shows as "No", in line with the
        ' index mapping in cbVelocityMethod_SelectedIndexChanged.
        If _vc.GetParticleMethodology = 2 Then
            cbVelocityMethod.SelectedIndex = 1
        Else
            cbVelocityMethod.SelectedIndex = 0
        End If
        Dim time = _vc.GetParticleTimestep
        ' TrackBar.Value throws if the scaled value leaves Minimum..Maximum. The controller's
        ' values must therefore lie in these ranges: timestep 0..100, lifetime 1..300, width
        ' 0.3..2.0 and density 0.1..20.
        trackTimestep.Value = time * TimestepDivisor
        Dim lifetime = _vc.GetParticleLifetime
        trackLifetime.Value = lifetime * LifetimeDivisor
        Dim width = _vc.GetParticleWidth
        trackParticleWidth.Value = width * WidthDivisor
        Dim density = _vc.GetParticleDensity
        trackDensity.Value = density * DensityDivisor

        tbR.Text = _vc.GetRedValue.ToString
        tbG.Text = _vc.GetGreenValue.ToString
        tbB.Text = _vc.GetBlueValue.ToString

        ' The checkbox handler has no _loadingData check, so it is detached while Checked is set;
        ' otherwise copying the controller's flag would echo straight back into
        ' SetTimestepRelativeToZoom.
        RemoveHandler cbSpeedRelativeZoom.CheckedChanged, AddressOf Me.cbSpeedRelativeZoom_CheckedChanged
        cbSpeedRelativeZoom.Checked = _vc.GetWhetherSpeedIsRelativeToZoom
        AddHandler cbSpeedRelativeZoom.CheckedChanged, AddressOf Me.cbSpeedRelativeZoom_CheckedChanged

        _loadingData = False
    End Sub

    ''' <summary>
    ''' Assigning the text box below raises textBoxWidth_TextChanged, which parses the text,
    ''' re-clamps it and calls SetParticleWidth a second time with the same value.
    ''' </summary>
    Private Sub trackParticleWidth_Scroll(sender As Object, e As EventArgs) Handles trackParticleWidth.Scroll
        _vc.SetParticleWidth(trackParticleWidth.Value / WidthDivisor)
        If trackParticleWidth.Value = trackParticleWidth.Minimum Then
            textBoxParticleWidth.Text = 0.3F.ToString
        Else
            textBoxParticleWidth.Text = trackParticleWidth.Value / WidthDivisor
        End If
    End Sub

    Private Sub trackDensity_Scroll(sender As Object, e As EventArgs) Handles trackDensity.Scroll
        _vc.SetParticleDensity(trackDensity.Value / DensityDivisor)
        If trackDensity.Value = trackDensity.Minimum Then
            textBoxDensity.Text = 0.1F.ToString
        Else
            textBoxDensity.Text = trackDensity.Value / DensityDivisor
        End If
    End Sub

    Private Sub trackTimestep_Scroll(sender As Object, e As EventArgs) Handles trackTimestep.Scroll
        _vc.SetParticleTimestep(trackTimestep.Value / TimestepDivisor)
        ' At position 0 the box shows 0.01, but textBoxTimeStep_TextChanged then computes 0.01 *
        ' 10 = 0.1, rounds it to position 0 and sends the controller 0.
        If trackTimestep.Value = trackTimestep.Minimum Then
            textBoxTimestep.Text = 0.01F.ToString
        Else
            textBoxTimestep.Text = trackTimestep.Value / TimestepDivisor
        End If
    End Sub

    Private Sub trackLifetime_Scroll(sender As Object, e As EventArgs) Handles trackLifetime.Scroll
        _vc.SetParticleLifetime(trackLifetime.Value)
        If trackLifetime.Value = trackLifetime.Minimum Then
            textBoxLifetime.Text = 1.ToString
        Else
            textBoxLifetime.Text = trackLifetime.Value
        End If
    End Sub

    ''' <summary>
    ''' Byte.TryParse accepts only 0..255. Empty, non-numeric or out-of-range text leaves the
    ''' controller's channel unchanged.
    ''' </summary>
    Private Sub tbR_TextChanged(sender As Object, e As EventArgs) Handles tbR.TextChanged
        Dim val As Byte
        If _loadingData Then Return
        If Byte.TryParse(tbR.Text, val) Then _vc.SetRedValue(val)
    End Sub

    Private Sub tbG_TextChanged(sender As Object, e As EventArgs) Handles tbG.TextChanged
        Dim val As Byte
        If _loadingData Then Return
        If Byte.TryParse(tbG.Text, val) Then _vc.SetGreenValue(val)
    End Sub

    Private Sub tbB_TextChanged(sender As Object, e As EventArgs) Handles tbB.TextChanged
        Dim val As Byte
        If _loadingData Then Return
        If Byte.TryParse(tbB.Text, val) Then _vc.SetBlueValue(val)
    End Sub

    ''' <summary>
    ''' Stores the ToolTip in the trackbar's Tag and the divisor in the ToolTip's Tag, so
    ''' trackbar_scroll can find both from the sender alone.
    ''' </summary>
    Private Sub InitTrackbarTooltip(ByVal tb As TrackBar, ByVal floatDivisor As Single)
        AddHandler tb.Scroll, AddressOf trackbar_scroll
        If components Is Nothing Then components = New Container
        Dim tooltip As New ToolTip(components)
        tb.Tag = tooltip
        tooltip.Tag = floatDivisor
    End Sub

    ''' <summary>
    ''' Uses the same Tag chaining as InitTrackbarTooltip, with the message text stored in the
    ''' ToolTip's Tag.
    ''' </summary>
    Private Sub InitLabelTooltip(ByVal label As Label, ByVal message As String)
        AddHandler label.MouseHover, AddressOf label_mouseHover
        If components Is Nothing Then components = New Container
        Dim tooltip As New ToolTip(components)
        label.Tag = tooltip
        tooltip.Tag = message
    End Sub

    Private Sub trackbar_scroll(ByVal sender As Object, ByVal e As EventArgs)
        Dim tb As TrackBar = sender
        If tb Is Nothing Then Return
        Dim tooltip As ToolTip = tb.Tag
        If tooltip Is Nothing Then Return
        Dim floatDivisor As Single = tooltip.Tag
        ' Divisors of 1 or less show the raw position; larger ones show the scaled value, e.g.
        ' position 25 with divisor 10 shows 2.5.
        If floatDivisor > 1 Then
            tooltip.SetToolTip(tb, (tb.Value / floatDivisor).ToString)
        Else
            tooltip.SetToolTip(tb, tb.Value.ToString)
        End If
    End Sub

    Private Sub label_mouseHover(ByVal sender As Object, ByVal e As EventArgs)
        Dim label As Label = sender
        If label Is Nothing Then Return
        Dim tooltip As ToolTip = label.Tag
        If tooltip Is Nothing Then Return
        tooltip.SetToolTip(label, tooltip.Tag)
    End Sub

    ''' <summary>
    ''' Regular Interval draws the arrows on the chosen pixel spacing; the spacing box is used only then.
    ''' </summary>
    Private Sub rbRegularInterval_CheckedChanged(sender As Object, e As EventArgs) Handles rbRegularInterval.CheckedChanged
        ' Runs before the _loadingData check, so the spacing list is enabled or disabled to match
        ' the radio button even while loading.
        cboInterval.Enabled = rbRegularInterval.Checked
        If _loadingData Then Return
        _vc.VelocityUseInterval = rbRegularInterval.Checked
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Private Sub cboInterval_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboInterval.SelectedIndexChanged

        If _loadingData Then Return

        ' SelectedItem is one of the strings added in LoadValues, such as "16", and it is
        ' converted implicitly when assigned.
        _vc.VelocityInterval = cboInterval.SelectedItem
        SharedData.RASMapperReplot(Nothing)

    End Sub

    ''' <summary>
    ''' Handles update to params for velocity controller
    ''' </summary>
    Private Sub cbVelocityMethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbVelocityMethod.SelectedIndexChanged

        If _loadingData Then Return
        ' SelectedIndex is -1 when the list is cleared, so no methodology is set from an empty
        ' list.
        If cbVelocityMethod.SelectedIndex = -1 Then Return
        If cbVelocityMethod.SelectedIndex = 0 Then
            _vc.SetParticleMethodology(VelocityMethodology.Triangles)
        Else
            _vc.SetParticleMethodology(VelocityMethodology.LinearInterpolation)
        End If
    End Sub

    Private Sub ParticleTrackingParameters_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Guards the case where the form closes before LoadValues ever assigned a controller.
        If _vc Is Nothing Then Return
        _vc.SettingsFormClosed()
    End Sub

    Private Sub cbStaticColor_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbStaticColor.SelectedIndexChanged

        If _loadingData Then Return
        If _vc Is Nothing Then Return
        If cbStaticColor.SelectedIndex = -1 Then Return

        ' SelectedItem is one of the Color values from the DataSource list built in LoadValues.
        _vc.SetArrowColor(cbStaticColor.SelectedItem)
        SharedData.RASMapperReplot(Nothing)

    End Sub

    Private Sub textBoxTimeStep_TextChanged(sender As Object, e As EventArgs) Handles textBoxTimestep.TextChanged
        Dim val As Single
        If Single.TryParse(textBoxTimestep.Text, val) Then
            ' Out-of-range input is clamped to the trackbar and the box text is rewritten, which
            ' raises this handler again with the clamped text. For example, typing 150 gives 1500
            ' > 1000, so the position becomes 1000 and the text becomes 100.
            If val * TimestepDivisor <= trackTimestep.Minimum OrElse val * TimestepDivisor < 0.01F Then
                trackTimestep.Value = trackTimestep.Minimum
                textBoxTimestep.Text = 0.01F.ToString
            ElseIf val * TimestepDivisor > trackTimestep.Maximum Then
                trackTimestep.Value = trackTimestep.Maximum
                textBoxTimestep.Text = 100.0F.ToString
            Else
                ' The Single is rounded to an Integer position, so typing 2.57 gives 25.7 -> 26
                ' and the controller receives 2.6.
                trackTimestep.Value = (val * TimestepDivisor)
            End If
        End If
        ' This runs even when parsing fails (e.g. an empty box or a lone "."), so the controller
        ' is resent the current trackbar value.
        _vc.SetParticleTimestep(trackTimestep.Value / TimestepDivisor)
    End Sub

    Private Sub textBoxDensity_TextChanged(sender As Object, e As EventArgs) Handles textBoxDensity.TextChanged
        Dim val As Single
        If Single.TryParse(textBoxDensity.Text, val) Then
            If val * DensityDivisor <= trackDensity.Minimum OrElse val * DensityDivisor < 0.1F Then
                trackDensity.Value = trackDensity.Minimum
                textBoxDensity.Text = 0.1F.ToString
            ElseIf val * DensityDivisor > trackDensity.Maximum Then
                trackDensity.Value = trackDensity.Maximum
                textBoxDensity.Text = 20.0F.ToString
            Else
                ' For example, typing 3.45 gives 34.5, which rounds to even at 34, so the
                ' controller receives 3.4.
                trackDensity.Value = val * DensityDivisor
            End If
        End If
        _vc.SetParticleDensity(trackDensity.Value / DensityDivisor)
    End Sub

    Private Sub textBoxWidth_TextChanged(sender As Object, e As EventArgs) Handles textBoxParticleWidth.TextChanged
        Dim val As Single
        If Single.TryParse(textBoxParticleWidth.Text, val) Then
            ' For example, typing 3 gives 30 > 20, so the width is clamped to position 20 and the
            ' text is rewritten as 2.
            If val * WidthDivisor <= trackParticleWidth.Minimum OrElse val * WidthDivisor < 0.3F Then
                trackParticleWidth.Value = trackParticleWidth.Minimum
                textBoxParticleWidth.Text = 0.3F.ToString
            ElseIf val * WidthDivisor > trackParticleWidth.Maximum Then
                trackParticleWidth.Value = trackParticleWidth.Maximum
                textBoxParticleWidth.Text = 2.0F.ToString
            Else
                trackParticleWidth.Value = val * WidthDivisor
            End If
        End If
        _vc.SetParticleWidth(trackParticleWidth.Value / WidthDivisor)
    End Sub

    Private Sub textBoxLifetime_TextChanged(sender As Object, e As EventArgs) Handles textBoxLifetime.TextChanged
        Dim val As Single
        If Single.TryParse(textBoxLifetime.Text, val) Then
            ' With LifetimeDivisor at 1, the typed number is used directly as the trackbar
            ' position, clamped to 1..300.
            If val * LifetimeDivisor <= trackLifetime.Minimum OrElse val * LifetimeDivisor < 1 Then
                trackLifetime.Value = trackLifetime.Minimum
                textBoxLifetime.Text = 1.ToString
            ElseIf val * LifetimeDivisor > trackLifetime.Maximum Then
                trackLifetime.Value = trackLifetime.Maximum
                textBoxLifetime.Text = 300.ToString
            Else
                trackLifetime.Value = val * LifetimeDivisor
            End If
        End If
        _vc.SetParticleLifetime(trackLifetime.Value)
    End Sub

    Private Sub textBoxTimestep_KeyPress(sender As Object, e As KeyPressEventArgs) Handles textBoxTimestep.KeyPress
        OnlyAllowNumericInput(sender, e)
    End Sub

    Private Sub textBoxDensity_KeyPress(sender As Object, e As KeyPressEventArgs) Handles textBoxDensity.KeyPress
        OnlyAllowNumericInput(sender, e)
    End Sub

    Private Sub textBoxParticleWidth_KeyPress(sender As Object, e As KeyPressEventArgs) Handles textBoxParticleWidth.KeyPress
        OnlyAllowNumericInput(sender, e)
    End Sub

    Private Sub textBoxLifetime_KeyPress(sender As Object, e As KeyPressEventArgs) Handles textBoxLifetime.KeyPress
        OnlyAllowIntegerInput(sender, e)
    End Sub

    Private Sub OnlyAllowNumericInput(sender As Object, e As KeyPressEventArgs)
        ' Control characters such as Backspace pass through. Only digits and "." are accepted as
        ' text, so a minus sign cannot be typed.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) AndAlso e.KeyChar <> "."c Then
            e.Handled = True
        End If

        ' only allow one decimal point 
        If e.KeyChar = "."c AndAlso TryCast(sender, TextBox).Text.IndexOf("."c) > -1 Then
            e.Handled = True
        End If
    End Sub

    Private Sub OnlyAllowIntegerInput(sender As Object, e As KeyPressEventArgs)

        ' Lifetime is whole-numbered, so "." is rejected here too.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then e.Handled = True
    End Sub

    Private Sub cbSpeedRelativeZoom_CheckedChanged(sender As Object, e As EventArgs) Handles cbSpeedRelativeZoom.CheckedChanged
        ' RefreshSettingsFromPlot detaches this handler while it sets Checked, so this call only
        ' runs for user clicks.
        _vc.SetTimestepRelativeToZoom(cbSpeedRelativeZoom.Checked)
    End Sub
End Class
