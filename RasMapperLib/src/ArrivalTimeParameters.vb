' Holds the user's choice of where arrival-time counting starts, and turns that choice into three
' things: a day offset from the first profile time of a RASResults, a short text label, and XML
' attributes. StartMode decides which fields matter. Simulation-time starts use the day, hour and
' minute fields, and absolute starts use the DSS-format date string. Unset numeric fields are NaN
' and are skipped everywhere. XMLSave writes only values that differ from their defaults, and
' XMLLoad assigns every property, so an attribute missing from the element comes back at its
' default.
Imports RasMapperLib.Utility

Public Class ArrivalTimeParameters
    Private Const MinDepthThreshold As Single = 0.001

    Public Property StartMode As ArrivalStartModes
    ''' <summary>
    ''' NaN marks a component as unset. The set components are simply added together, so days, hours
    ''' and minutes do not need to be normalised.
    ''' </summary>
    Public Property ArrivalSimDays As Single = Single.NaN
    Public Property ArrivalSimHours As Single = Single.NaN
    Public Property ArrivalSimMinutes As Single = Single.NaN
    Public Property ArrivalAbsDateTime As String = ""
    Public Property OutputUseHours As Boolean = True
    ''' <summary>
    ''' NaN means no threshold was chosen, and the value is then left out of the saved XML.
    ''' </summary>
    Public Property DepthThreshold As Single = Single.NaN

    ''' <summary>
    ''' The result is in days after the first profile time. It is 0 for the beginning mode, for an
    ''' unparsed date, for results with no profile times, or for any mode not matched below.
    ''' </summary>
    Public Function GetArrivalStartingSimulationTime(res As RASResults) As Double
        If StartMode = ArrivalStartModes.AtBeginning Then
            Return 0
        ElseIf StartMode = ArrivalStartModes.UseSimTime Then
            Dim startNumber As Double = 0.0

            If Not Single.IsNaN(Me.ArrivalSimDays) Then
                startNumber += Me.ArrivalSimDays
            End If

            If Not Single.IsNaN(Me.ArrivalSimHours) Then
                startNumber += Me.ArrivalSimHours / 24.0
            End If

            ' Example: 1 day, 6 hours and 30 minutes gives 1 + 0.25 + 30/1440 ≈ 1.2708 days.
            If Not Single.IsNaN(Me.ArrivalSimMinutes) Then
                startNumber += Me.ArrivalSimMinutes / 24.0 / 60.0
            End If

            Return startNumber

        ElseIf StartMode = ArrivalStartModes.UseAbsDateTime Then

            Dim specifiedDate = DSS.ConvertFromDSSDateTime(Me.ArrivalAbsDateTime)
            ' A default Date from the conversion counts as unparsed. A date earlier than the first
            ' profile time gives a negative offset.
            If specifiedDate <> New Date And res.ProfileDateTimes.Count > 0 Then
                Return (specifiedDate - res.ProfileDateTimes(0)).TotalDays
            Else
                Return 0
            End If

        End If

        Return 0
    End Function

    Public Function ArrivalStartDescription() As String

        If Me.StartMode = ArrivalStartModes.AtBeginning Then
            Return ""
        ElseIf Me.StartMode = ArrivalStartModes.UseSimTime Then
            Dim outString As String = ""
            ' Builds a compact label such as "1d6h30m" and leaves out unset parts, so days 2 with
            ' minutes 15 gives "2d15m". If nothing is set, control falls through to the empty
            ' string.
            If Not Single.IsNaN(Me.ArrivalSimDays) Then outString &= Format(Me.ArrivalSimDays) & "d"
            If Not Single.IsNaN(Me.ArrivalSimHours) Then outString &= Format(Me.ArrivalSimHours) & "h"
            If Not Single.IsNaN(Me.ArrivalSimMinutes) Then outString &= Format(Me.ArrivalSimMinutes) & "m"
            If outString.Length > 0 Then Return outString
        ElseIf Me.StartMode = ArrivalStartModes.UseAbsDateTime And Not String.IsNullOrWhiteSpace(Me.ArrivalAbsDateTime) AndAlso DSS.ConvertFromDSSDateTime(Me.ArrivalAbsDateTime) <> New Date Then
            Return Me.ArrivalAbsDateTime
        End If

        Return ""

    End Function

    Public Sub XMLSave(mapParametersNode As System.Xml.XmlElement)

        If Not Single.IsNaN(Me.DepthThreshold) Then mapParametersNode.SetAttribute("ArrivalDepth", Me.DepthThreshold.ToString)
        If Me.StartMode <> ArrivalStartModes.AtBeginning Then mapParametersNode.SetAttribute("ArrivalStartMode", Me.StartMode.ToString)
        If Not Single.IsNaN(Me.ArrivalSimDays) Then mapParametersNode.SetAttribute("ArrivalSimDays", Me.ArrivalSimDays.ToString)
        If Not Single.IsNaN(Me.ArrivalSimHours) Then mapParametersNode.SetAttribute("ArrivalSimHours", Me.ArrivalSimHours.ToString)
        If Not Single.IsNaN(Me.ArrivalSimMinutes) Then mapParametersNode.SetAttribute("ArrivalSimMinutes", Me.ArrivalSimMinutes.ToString)
        If Me.ArrivalAbsDateTime <> "" Then mapParametersNode.SetAttribute("ArrivalAbsDateTime", Me.ArrivalAbsDateTime)
        ' Hours is written only when it differs from its True default.
        If Me.OutputUseHours = False Then mapParametersNode.SetAttribute("Hours", Me.OutputUseHours.ToString)

    End Sub

    Public Sub XMLLoad(mapParametersNode As System.Xml.XmlElement)

        ' Missing attributes load as NaN, 0, an empty string or True, which are the values that
        ' XMLSave leaves out.
        DepthThreshold = Global.RasMapperLib.Utilities.XML.SingleAttribute(mapParametersNode, "ArrivalDepth", Single.NaN)
        StartMode = Global.RasMapperLib.Utilities.XML.IntegerAttribute(mapParametersNode, "ArrivalStartMode", 0)
        ArrivalSimDays = Global.RasMapperLib.Utilities.XML.SingleAttribute(mapParametersNode, "ArrivalSimDays", Single.NaN)
        ArrivalSimHours = Global.RasMapperLib.Utilities.XML.SingleAttribute(mapParametersNode, "ArrivalSimHours", Single.NaN)
        ArrivalSimMinutes = Global.RasMapperLib.Utilities.XML.SingleAttribute(mapParametersNode, "ArrivalSimMinutes", Single.NaN)
        ArrivalAbsDateTime = Global.RasMapperLib.Utilities.XML.StringAttribute(mapParametersNode, "ArrivalAbsDateTime", "")
        OutputUseHours = Global.RasMapperLib.Utilities.XML.BooleanAttribute(mapParametersNode, "Hours", True)

    End Sub

End Class
