Public Module ScourMethods


#Region "Abutment: Slope-StageScour Methods"

    ''' <summary>
    ''' Maynord's Equation for Local Scour at Abutments
    ''' </summary>
    ''' <param name="HydD_US">Hydraulic Depth at US XS (ft)</param>
    ''' <param name="Rc">Radius of curvature</param>
    ''' <param name="W_US">Width of the Flow at the US XS (ft)</param>
    ''' <remarks></remarks>
    Public Function GetMaynord(HydD_US As Single, Rc As Single, W_US As Single) As Single
        Dim y_s As Single

        ' Rc/W_US is floored at 1.5 and W_US/HydD_US at 20. Example: HydD_US=5, Rc=300, W_US=100
        ' gives X1=3, X2=20, so (1.8-0.153+0.168)*5-5 = 4.075.
        Dim X1 As Single = CSng(Math.Max(Rc / W_US, 1.5))
        Dim X2 = Math.Max(W_US / HydD_US, 20)

        'This is what the Slope-Scour Layer will run with:
        y_s = CSng(1.8 - 0.051 * X1 + 0.0084 * X2) * HydD_US - HydD_US

        ' The result is scour below the hydraulic depth, not total depth, because HydD_US is
        ' subtracted.
        Return y_s
    End Function

    ''' <summary>
    ''' Returns a boxed Boolean. It is False when Rc/W_US &gt;= 10 or W_US/HydD_US &gt;= 125, and
    ''' either limit alone is enough.
    ''' </summary>
    Public Function MaynordIsAppropriate(HydD_US As Single, Rc As Single, W_US As Single)
        Dim A As Object = True
        If Rc / W_US >= 10 Then A = False
        If W_US / HydD_US >= 125 Then A = False

        Return A
    End Function

    ''' <summary>
    ''' Bend Method 1
    ''' </summary>
    ''' <param name="HydD_US">Hydraulic Depth at US (ft)</param>
    ''' <param name="Rc">Radius of Curvature of Flow</param>
    ''' <param name="W">Width of Flow</param>
    ''' <param name="V_US">Velocity at US XS</param>
    ''' <param name="ES_US">Eddy Viscosity at US XS</param>
    ''' <param name="ymax_US">Maximum Depth at US Xs</param>
    ''' <returns></returns>
    ''' For Scour Computed at Bend
    Public Function GetBendZeller(HydD_US As Single, Rc As Single, W As Single, V_US As Single, ES_US As Single, ymax_US As Single) As Single
        Dim Y_s As Single
        ' Width over four radii. Example: W=100, Rc=250 gives X=0.1.
        Dim X = W / (4 * Rc)

        'Y-scour layer will run with:
        Y_s = 0.0685 * ymax_US * V_US ^ 0.8 / (HydD_US ^ 0.4 * ES_US ^ 0.3) * (2.1 * X ^ 0.2 - 1)

        Return Y_s
    End Function

    Public Function GetThorne(HydD_US As Single, Rc As Single, W_US As Single) As Single
        Dim y_s As Single
        ' Rc/W_US must exceed 2. At exactly 2, Math.Log10 returns negative infinity, and below 2
        ' it returns NaN, which then flows into y_s.
        Dim LogTerm = Math.Log10(Rc / W_US - 2)

        ' Example: Rc/W_US=12 gives LogTerm=1, so y_s = 1.88*HydD_US - HydD_US = 0.88*HydD_US.
        y_s = CSng(HydD_US * (2.07 - 0.19 * LogTerm)) - HydD_US
        Return y_s
    End Function

    Public Function GetUSACE(HydD_US As Single, Rc As Single, ymax As Single, W_US As Single, d50 As Single) As Single
        Dim dsMultiplier As Single
        ' d50 below 2 selects the sand curve, otherwise the gravel curve.
        Dim Sand = d50 < 2
        Dim LogTerm = Math.Log10(Rc / W_US)
        Dim SandMultiplier As Single = CSng(-1.51 * LogTerm + 3.37)
        Dim GravelMultiplier As Single = CSng(-1.62703 * LogTerm + 3.375)
        If Sand Then dsMultiplier = SandMultiplier Else dsMultiplier = GravelMultiplier

        ' Unlike the other bend methods, the maximum depth is subtracted here, not the hydraulic
        ' depth.
        Return dsMultiplier * HydD_US - ymax
    End Function

    Public Function GetGeneralZeller(HydD As Single, V As Single, ES As Single, ymax As Single) As Single
        Return CSng(ymax * (0.0685 * V ^ 0.8 / (HydD ^ 0.4 * ES ^ 0.3) - 1))
    End Function

#End Region

#Region "General One-Line Scour Methods"
    ''' <summary>
    ''' Neil's Bend Scour Method
    ''' </summary>
    ''' <param name="Q">'Reach Flow</param>
    ''' <param name="W">Reach Width</param>
    ''' <param name="Bend">Severity of Bend: [Straight,Moderate, Severe]</param>
    ''' <param name="Q_bf">Flow at Bend Full</param>
    ''' <param name="W_bf">Width at Bend Full</param>
    ''' <param name="y_bf">Depth at Bend Full</param>
    ''' <param name="m">Exponent Term of 0.2</param>
    ''' <returns></returns>
    Public Function GetNeil(Q As Single, W As Single, Bend As String, Q_bf As Single, W_bf As Single, y_bf As Single, m As Single) As Single
        Dim ds As Single
        ' Any method name other than "Lacey" falls to the Neil branch of Compute_Z.
        Dim Z As Single = Compute_Z(Bend, "Neill")
        ' When Q/W equals the bank-full unit flow Q_bf/W_bf, y_s equals y_bf whatever m is.
        Dim y_s As Single = CSng(y_bf * (Q / W / (Q_bf / W_bf)) ^ m)
        ds = Z * y_s
        Return ds
    End Function

    Public Function GetLacey(HydD As Single, Bend As String) As Single
        Return CSng(Compute_Z(Bend, "Lacey")) * HydD
    End Function

    Public Function GetUSBREnv(Q As Single, W As Single, dm As Single) As Single
        Dim ys As Single
        ' Unit discharge Q/W switches from a linear form below 3.45 to a power form at or above
        ' it.
        If Q / W < 3.45 Then ys = 2.45 + 0.937 * (Q / W) / 3.45 Else ys = 2.45F * (Q / W) ^ 0.24

        Return ys
    End Function

    ''' <summary>
    ''' Applicability of the USBR Envelope Method
    ''' </summary>
    ''' <param name="S"></param>
    ''' <param name="dm"></param>
    ''' <returns></returns>
    Public Function USBREnvIsAppropriate(S As Single, dm As Single)
        ' Both ranges are inclusive: slope 0.004 to 0.008 and dm 0.4 to 0.7.
        Dim A As Object = True
        If S > 0.008 Then A = False
        If S < 0.004 Then A = False
        If dm < 0.4 Then A = False
        If dm > 0.7 Then A = False

        Return A
    End Function

    Public Function GetUSBRVel(HydD As Single, Bend As String) As Single
        Return CSng(Compute_Z(Bend, "Lacey")) * HydD
    End Function

    ''' <summary>
    ''' Computes a Lacey or Neil Scour Multiplier for straight, moderate, and severe bends
    ''' </summary>
    ''' <param name="bend">Input straight, moderate, or severe</param>
    ''' <param name="Method">Lacey or Neil</param>
    ''' <returns></returns>
    Private Function Compute_Z(bend As String, Method As String)
        ' Returns Object. Lacey gives 0.25, 0.5, 0.75 and Neil gives 0.5, 0.6, 0.7 for Straight,
        ' Moderate and Severe. Any other bend text throws.
        Dim Z As Object
        If bend = "Straight" Then

            If Method = "Lacey" Then Z = 0.25 Else Z = 1 / 2

        ElseIf bend = "Moderate" Then

            If Method = "Lacey" Then Z = 0.5 Else Z = 3 / 5

        ElseIf bend = "Severe" Then

            If Method = "Lacey" Then Z = 0.75 Else Z = 7 / 10

        Else
            Throw New NotImplementedException()
        End If
        Return Z
    End Function
#End Region

End Module
