' A dialog for choosing a video codec, a quality level and a slowdown factor, which it turns into
' ffmpeg command-line arguments. Picking a codec refills the quality list from that codec's range
' and selects its default. Every change rebuilds the preview label from GetFFMpegParams. Callers
' show the form, then check Success, which only the OK button sets to True, and call
' GetFFMpegParams.
Partial Public Class FFMpegOptions
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The leading and trailing spaces let these constants be joined straight onto other argument
    ''' text.
    ''' </summary>
    Private Const DefaultParams As String = " -loglevel warning -nostdin "
    Private Const CodecParam As String = "-c:v "

    Private Enum Codec
        msmpeg4
        libx264
    End Enum

    Private _codec As Codec
    Private _codecQuality As Integer

    Private _slowFactor As Single = 1.0
    Dim _ownerForm As System.Windows.Forms.Form

    Public Success As Boolean = False


    Public Sub New(Optional ownerForm As System.Windows.Forms.Form = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _ownerForm = ownerForm

        _codec = Codec.msmpeg4
        For Each cd In CodecNames()
            cbCodecName.Items.Add(cd)
        Next

        tbSlowdownFactor.Text = "1.0"

        ' Setting SelectedItem raises cbCodecName_SelectedIndexChanged, which also sets _codec and
        ' rebuilds the quality list.
        cbCodecName.SelectedItem = CodecName(_codec)
        UpdateQualityPicker()

        UpdateFinalString()

    End Sub

    Private Sub FFMpegOptions_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The owner is applied in Load, so the dialog is tied to the form passed to the
        ' constructor.
        If _ownerForm IsNot Nothing Then Me.Owner = _ownerForm
    End Sub

    Private Sub cbCodecName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbCodecName.SelectedIndexChanged
        Dim cdStr = CStr(cbCodecName.SelectedItem)
        Dim cd = CodecFromName(cdStr)
        ' CodecFromName returns -1 for a name that matches no codec, so such a selection is
        ' ignored.
        If cd <> -1 Then
            _codec = cd
            UpdateQualityPicker()
            UpdateFinalString()
        End If

    End Sub

    Private Sub UpdateQualityPicker()
        'Fill appropriate items for the codec selected
        Dim worst As Integer
        Dim best As Integer
        Dim def As Integer
        QualityRange(_codec, worst, best, def)

        cbCodecQuality.Items.Clear()
        ' Items run from best to worst, so a lower number means better quality for both codecs,
        ' e.g. libx264 lists 18 to 23.
        For q = best To worst
            cbCodecQuality.Items.Add(q.ToString)
        Next

        ' Selecting the default raises cbCodecQuality_SelectedIndexChanged, and that handler is
        ' what stores the value in _codecQuality; for msmpeg4 the list is 1 to 32 and 5 is
        ' selected.
        cbCodecQuality.SelectedItem = def.ToString
        UpdateFinalString()
    End Sub

    Private Sub cbCodecQuality_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbCodecQuality.SelectedIndexChanged
        Dim sel = cbCodecQuality.SelectedIndex
        If sel <> -1 Then
            'we can just set _codecQuality to cbCodecQuality.SelectedItem.ToString
            'but we should test it for int
            Dim q As Integer
            If Integer.TryParse(CStr(cbCodecQuality.SelectedItem), q) Then
                _codecQuality = q
                UpdateFinalString()
            End If
        End If
    End Sub

    Private Sub tbSlowdownFactor_TextChanged(sender As Object, e As EventArgs) Handles tbSlowdownFactor.TextChanged
        UpdateFinalString()
    End Sub
    Private Sub UpdateFinalString()
        lblParams.Text = "ffmpeg.exe " & GetFFMpegParams()
    End Sub

    Public Function GetFFMpegParams() As String
        ' With msmpeg4 at quality 5 this gives " -loglevel warning -nostdin -c:v msmpeg4 -q:v 5".
        Dim par As String = DefaultParams & CodecParam & CodecName(_codec) & CodecQualityParam(_codec) & _codecQuality.ToString

        Dim slf As Single
        ' Invariant culture means "1.5" is read with a dot on any system locale; text that fails
        ' to parse adds no filter.
        If Single.TryParse(tbSlowdownFactor.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, slf) Then
            If slf <> 1.0 Then
                ' A factor of 2 adds -filter:v "setpts=2*PTS", which doubles each frame's
                ' timestamp so playback runs at half speed.
                par &= " -filter:v " & Chr(34) & "setpts=" & slf.ToString(Globalization.CultureInfo.InvariantCulture) & "*PTS" & Chr(34) & " "
            End If
        End If

        Return par
    End Function

    ''' <summary>
    ''' Results come back through the ByRef arguments; a codec with no range gets zero for all
    ''' three.
    ''' </summary>
    Private Sub QualityRange(cd As Codec, ByRef worst As Integer, ByRef best As Integer, ByRef def As Integer)
        If cd = Codec.libx264 Then
            worst = 23
            best = 18
            def = 18
        ElseIf cd = Codec.msmpeg4 Then
            worst = 32
            best = 1
            def = 5
        Else
            worst = 0
            best = 0
            def = 0
        End If
    End Sub


    Private Function CodecNames() As List(Of String)
        Dim names As New List(Of String)
        For Each cd As Codec In [Enum].GetValues(GetType(Codec))
            names.Add(CodecName(cd))
        Next
        Return names
    End Function
    Private Function CodecFromName(cdName As String) As Codec
        For Each cd As Codec In [Enum].GetValues(GetType(Codec))
            If cdName = CodecName(cd) Then
                Return cd
            End If
        Next
        Return -1
    End Function

    Private Function CodecName(cd As Codec) As String
        If cd = Codec.libx264 Then
            Return "libx264"
        ElseIf cd = Codec.msmpeg4 Then
            Return "msmpeg4"
        Else
            Return ""
        End If
    End Function

    Private Function CodecQualityParam(cd As Codec) As String
        If cd = Codec.libx264 Then
            Return " -crf "
        ElseIf cd = Codec.msmpeg4 Then
            Return " -q:v "
        Else
            Throw New NotImplementedException()
        End If
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Answering No leaves the dialog open and Success unchanged.
        Dim res = MessageBox.Show("Cancel animation?", "Cancel?", MessageBoxButtons.YesNo)
        If res = DialogResult.Yes Then
            Me.Success = False
            Me.Close()
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.Success = True
        Me.Close()
    End Sub
End Class
