' Builds a new infiltration layer from a chosen method, an optional land cover layer, an optional
' soils layer and an output HDF path. The constructor drops layers whose classification names fail
' verification, seeds a default output path and fills the method list. Load then fills the three
' combo boxes and selects the first entry in each, which fires the selection handlers. Every
' selection or text change reruns OK_Enabled to gate the Create button, and btnCreate_Click
' revalidates the SCS reset time before merging or copying layers into InfiltrationLayer. The
' chosen output folder is written back to SharedData so later browsing starts there.
Imports System.IO
Public Class CreateInfiltrationLayer
    Private _infiltrationMethods As New List(Of String)
    Private _landCoverLayers As New List(Of LandCoverLayer)
    Private _filename
    Private _InfiltrationMethod As String
    ''' <summary>
    ''' NaN stands for "no reset time entered" and is passed through unchanged in the additional
    ''' parameters.
    ''' </summary>
    Private _SCSRsetTime As Single = Single.NaN
    Private _lcHelper As LandCoverLayerHelper = LandCoverLayerHelper.InfiltrationDC()
    ''' <summary>
    ''' Both layer combo boxes hold "None" at index 0, so only indexes above this refer to a real
    ''' layer; -1 (nothing selected) also counts as no layer.
    ''' </summary>
    Private _NoneIndex As Integer = 0
    Private Const sNone As String = "None"

    ''' <summary>
    ''' Filled by btnCreate_Click just before the dialog closes with OK, so callers read it after
    ''' checking DialogResult.
    ''' </summary>
    Public InfiltrationLayer As LandCoverLayer
    Public Sub New(landcoverlayers As List(Of LandCoverLayer))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim filename = GetDefaultFilename()
        Me.SetOutputFilename(filename)

        ' Layers that fail the name check are removed from every list, and the warning label is
        ' shown if even one was dropped.
        Dim tempLayers = landcoverlayers.Where(Function(lc) lc.VerifyClassifcationNamesNotInvalid(False)).ToList
        If tempLayers.Count <> landcoverlayers.Count Then
            Me.lblProblem.Visible = True
        End If
        _landCoverLayers = tempLayers

        ' These strings must match the Select Case in btnCreate_Click exactly; any other text
        ' reaching it throws ArgumentException.
        _infiltrationMethods.Add("Deficit Constant")
        _infiltrationMethods.Add("SCS Curve Number")
        _infiltrationMethods.Add("Green and Ampt")
    End Sub
    Private Sub CreateInfiltrationLayer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        For Each lct In _infiltrationMethods
            cbInfiltrationMethod.Items.Add(lct)
        Next

        ' "None" is added first so it sits at _NoneIndex.
        cbLandCoverLayers.Items.Add(sNone)
        ' The same filtered list feeds both combos, split by LCType; layers of any other type
        ' appear in neither.
        For Each lc In _landCoverLayers
            If lc.LCType = LandCoverLayer.LandCoverType.LandCover Then
                cbLandCoverLayers.Items.Add(lc.Name)
            End If
        Next

        cbSoilsLayers.Items.Add(sNone)
        For Each lc In _landCoverLayers
            If lc.LCType = LandCoverLayer.LandCoverType.Soils Then
                cbSoilsLayers.Items.Add(lc.Name)
            End If
        Next

        ' Setting SelectedIndex raises SelectedIndexChanged, which sets _InfiltrationMethod and
        ' the SCS field visibility; without it the method would stay Nothing until the user picks
        ' one.
        cbInfiltrationMethod.SelectedIndex = 0
        cbLandCoverLayers.SelectedIndex = 0
        cbSoilsLayers.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Uses the shared destination folder if it exists, otherwise a "Land Classification" folder
    ''' under the RasMap folder, and records that folder in SharedData even when it does not exist
    ''' yet.
    ''' </summary>
    Private Function GetDefaultFilename() As String
        Dim defaultName As String = "Infiltration.hdf"
        Dim projfilename As String
        If Directory.Exists(SharedData.LandCoverDestinationFolder) Then
            projfilename = SharedData.LandCoverDestinationFolder & "\" & defaultName
        Else
            projfilename = SharedData.RasMapFolder & "\Land Classification\" & defaultName
        End If

        SharedData.LandCoverDestinationFolder = Path.GetDirectoryName(projfilename)
        Return projfilename
    End Function
    ''' <summary>
    ''' Finds the layer by its display name, taking the first match if names repeat; returns Nothing
    ''' for "None", no selection, or a name with no match.
    ''' </summary>
    Public ReadOnly Property GetLandCoverLayer As LandCoverLayer
        Get
            If cbLandCoverLayers.SelectedIndex > _NoneIndex Then
                Dim landCoverLayer As LandCoverLayer = Nothing
                Dim selectedLayer As String = CStr(cbLandCoverLayers.Items(cbLandCoverLayers.SelectedIndex))
                For Each lc In _landCoverLayers
                    If lc.Name = selectedLayer Then
                        landCoverLayer = lc
                        Exit For
                    End If
                Next
                Return landCoverLayer
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same name lookup as GetLandCoverLayer, driven by the soils combo box.
    ''' </summary>
    Public ReadOnly Property GetSoilsLayer As LandCoverLayer
        Get
            If cbSoilsLayers.SelectedIndex > _NoneIndex Then
                Dim soilsLayer As LandCoverLayer = Nothing
                Dim selectedLayer As String = CStr(cbSoilsLayers.Items(cbSoilsLayers.SelectedIndex))
                For Each lc In _landCoverLayers
                    If lc.Name = selectedLayer Then
                        soilsLayer = lc
                        Exit For
                    End If
                Next
                Return soilsLayer
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property GetInfiltrationMethod As String
        Get
            Return _InfiltrationMethod
        End Get
    End Property
    ''' <summary>
    ''' The Single field is converted to String implicitly on return.
    ''' </summary>
    Public ReadOnly Property GetSCSRsetTime As String
        Get
            Return _SCSRsetTime
        End Get
    End Property
    Public ReadOnly Property GetFileName As String
        Get
            Return _filename
        End Get
    End Property

    ''' <summary>
    ''' Create is enabled only when a method is chosen and at least one of the two layer boxes holds
    ''' a real layer. For SCS Curve Number the reset time may be blank, otherwise it must parse as a
    ''' non-negative Single: "" enables, "2.5" enables, "-1" and "abc" disable.
    ''' </summary>
    Private Sub OK_Enabled()
        Dim enabled As Boolean = True
        If cbInfiltrationMethod.SelectedIndex > -1 Then
            If cbLandCoverLayers.SelectedIndex <= Me._NoneIndex AndAlso cbSoilsLayers.SelectedIndex <= Me._NoneIndex Then
                enabled = False
            End If
        Else
            enabled = False
        End If

        If _InfiltrationMethod = "SCS Curve Number" Then
            If tbSCSResetTime.Text <> "" Then
                Dim temp As Single
                If Single.TryParse(tbSCSResetTime.Text, temp) Then
                    If temp < 0 Then
                        enabled = False
                    End If
                Else
                    enabled = False
                End If
            End If
        End If

        btnCreate.Enabled = enabled
    End Sub

    Private Sub btnCreate_Click(sender As Object, e As EventArgs) Handles btnCreate.Click
        ' An empty filename box makes the click do nothing, and an existing file is refused rather
        ' than overwritten.
        If Not String.IsNullOrEmpty(tbFileName.Text) Then
            If Global.Utility.Files.Paths.FileExistsLong(_filename) Then
                MessageBox.Show(_filename + " already exists on the file system.")
                Return
            End If

            If _InfiltrationMethod = "SCS Curve Number" Then
                Dim automaticLossRate As Single = Single.NaN
                Dim msg = ""
                ' Repeats the OK_Enabled rule for the reset time: blank maps to NaN, and negative
                ' or unparsable text shows an error and keeps the dialog open.
                If tbSCSResetTime.Text = "" Then
                    automaticLossRate = Single.NaN
                ElseIf Single.TryParse(tbSCSResetTime.Text, automaticLossRate) Then
                    If automaticLossRate < 0 Then
                        msg = "SCS Reset Time is not valid!"
                    End If
                Else
                    msg = "SCS Reset Time is not valid!"
                End If
                If Not String.IsNullOrEmpty(msg) Then
                    MessageBox.Show(msg, "Error")
                    Return
                Else
                    ' The value is stored only after validation passes, so for the other methods
                    ' the parameter below stays NaN.
                    Me._SCSRsetTime = automaticLossRate
                End If
            End If


            Dim landCoverLayer As LandCoverLayer = Me.GetLandCoverLayer
            Dim soilsLayer As LandCoverLayer = Me.GetSoilsLayer
            Dim infiltrationMethod As String = Me.GetInfiltrationMethod
            Dim infiltrationType As LandCoverLayer.LandCoverType
            Select Case infiltrationMethod
                Case "Deficit Constant"
                    infiltrationType = LandCoverLayer.LandCoverType.InfiltrationDeficitConstantLoss
                Case "SCS Curve Number"
                    infiltrationType = LandCoverLayer.LandCoverType.InfiltrationSCSCurveNumber
                Case "Green and Ampt"
                    infiltrationType = LandCoverLayer.LandCoverType.InfiltrationGreenAmpt

                Case Else
                    Throw New ArgumentException
            End Select

            Dim additionalParameters As New Dictionary(Of String, Single)
            ' The reset time is always included, even for methods other than SCS Curve Number.
            additionalParameters.Add("SCS Initial Loss Reset Time", Me._SCSRsetTime)
            ' With both layers selected they are merged; with only one selected, that layer is
            ' copied. OK_Enabled keeps at least one selected.
            If landCoverLayer IsNot Nothing AndAlso soilsLayer IsNot Nothing Then
                Me.InfiltrationLayer = LandCoverLayer.CreateMerged(landCoverLayer, soilsLayer, Me.GetFileName, infiltrationType, additionalParameters)
            ElseIf landCoverLayer IsNot Nothing Then
                Me.InfiltrationLayer = LandCoverLayer.CreateCopy(landCoverLayer, Me.GetFileName, infiltrationType, additionalParameters)
            ElseIf soilsLayer IsNot Nothing Then
                Me.InfiltrationLayer = LandCoverLayer.CreateCopy(soilsLayer, Me.GetFileName, infiltrationType, additionalParameters)
            End If

            ' DialogResult is set before Close so the caller sees OK and can read
            ' InfiltrationLayer.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' SelectedItem is an Object holding one of the method strings and is assigned to the String
    ''' field implicitly.
    ''' </summary>
    Private Sub cbInfiltrationMethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbInfiltrationMethod.SelectedIndexChanged
        _InfiltrationMethod = cbInfiltrationMethod.SelectedItem
        Dim visible = False
        If _InfiltrationMethod = "SCS Curve Number" Then
            visible = True
        End If
        Me.lblSCSResetTime.Visible = visible
        Me.tbSCSResetTime.Visible = visible
        OK_Enabled()
    End Sub

    Private Sub cbLandCoverLayers_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbLandCoverLayers.SelectedIndexChanged
        OK_Enabled()
    End Sub
    Private Sub cbSoilsLayers_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbSoilsLayers.SelectedIndexChanged
        OK_Enabled()
    End Sub

    Private Sub cmdBrowseFile_Click(sender As Object, e As EventArgs) Handles cmdBrowseFile.Click
        Dim sfd As New SaveFileDialog
        ' Starts browsing in the last destination folder, then the RasMap folder, otherwise in the
        ' dialog's default location.
        If Directory.Exists(SharedData.LandCoverDestinationFolder) Then
            sfd.InitialDirectory = SharedData.LandCoverDestinationFolder
        ElseIf Directory.Exists(SharedData.RasMapFolder) Then
            sfd.InitialDirectory = SharedData.RasMapFolder
        End If
        sfd.Title = "Enter the filename for the new Infiltration Layer"
        sfd.Filter = "(*.hdf)|*.hdf"
        If sfd.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            SetOutputFilename(sfd.FileName)
        End If
    End Sub
    ''' <summary>
    ''' _filename keeps the full path used for creation and the existence check, while the text box
    ''' shows only an abbreviated form of it.
    ''' </summary>
    Private Sub SetOutputFilename(filename As String)
        SharedData.LandCoverDestinationFolder = Path.GetDirectoryName(filename)
        _filename = filename
        Me.tbFileName.Text = Utilities.Form.AbbreviatedPath(filename, Me, Me.tbFileName)
    End Sub

    Private Sub tbSCSResetTime_TextChanged(sender As Object, e As EventArgs) Handles tbSCSResetTime.TextChanged
        OK_Enabled()
    End Sub
End Class
