Partial Public Class RASResults
    ''' <summary>
    ''' Parsed attributes cached by the PlanAttributes getter; Nothing until the first read.
    ''' </summary>
    Private _planAttributes As PlanAttributes
    ''' <summary>
    ''' Write time of SourceFilename when the cache was filled, or Date.MinValue if the file did not
    ''' exist then.
    ''' </summary>
    Private _planAttributesTime As Date = Date.MinValue

    ''' <summary>
    ''' The plan's file names, titles, simulation window and timesteps, read from the result file's
    ''' "Plan Data/Plan Information" attributes (again only when the file has changed). Attributes
    ''' the file lacks stay empty; an unreadable file gives empty attributes.
    ''' </summary>
    Public ReadOnly Property PlanAttributes As PlanAttributes
        Get
            ' A missing file leaves fileTime at MinValue, so after one read the empty result is
            ' reused until the file appears or its write time changes.
            Dim fileTime As Date = Date.MinValue
            If System.IO.File.Exists(SourceFilename) Then fileTime = System.IO.File.GetLastWriteTime(SourceFilename)
            If _planAttributes Is Nothing OrElse fileTime <> _planAttributesTime Then
                _planAttributes = ReadPlanAttributes(SourceFilename)
                _planAttributesTime = fileTime
            End If
            Return _planAttributes
        End Get
    End Property

    Private Shared Function ReadPlanAttributes(hdfFilename As String) As PlanAttributes
        Dim pa As New PlanAttributes
        Try
            ' A missing or invalid file returns the new PlanAttributes with every field at its
            ' default.
            If Not System.IO.File.Exists(hdfFilename) OrElse Not H5Assist.H5Reader.IsValid(hdfFilename) Then Return pa
            Dim att As Dictionary(Of String, Object)
            Using reader As New H5Assist.H5Reader(hdfFilename)
                If Not reader.ExistsAsGroup(sPlanInformationGroupName) Then Return pa
                att = reader.ReadAllAttributes(sPlanInformationGroupName)
            End Using
            ' Looks up one attribute: a missing key or a Nothing value gives "", anything else its
            ' trimmed ToString.
            Dim text = Function(name As String) As String
                           Dim v As Object = Nothing
                           If att.TryGetValue(name, v) AndAlso v IsNot Nothing Then Return v.ToString.Trim
                           Return ""
                       End Function
            pa.PlanFilename = text("Plan Filename")
            pa.PlanTitle = text("Plan Name")
            pa.PlanShortID = text("Plan ShortID")
            pa.GeometryFilename = text("Geometry Filename")
            pa.GeometryTitle = text("Geometry Title")
            pa.FlowFilename = text("Flow Filename")
            pa.FlowTitle = text("Flow Title")
            pa.StartTimeString = text("Simulation Start Time")
            pa.EndTimeString = text("Simulation End Time")
            ' Times are parsed from the already trimmed strings, so an unreadable or absent time
            ' becomes Date.MinValue while its string is kept.
            pa.StartTime = ParsePlanTime(pa.StartTimeString)
            pa.EndTime = ParsePlanTime(pa.EndTimeString)
            pa.ComputeTimestepBaseString = text("Computation Time Step Base")
            ' For example, "30SEC" gives 30 and "1HOUR" gives 3600; an unknown unit gives 0.
            pa.ComputeTimestepBaseSeconds = ParseTimestepSeconds(pa.ComputeTimestepBaseString)
            pa.OutputTimestepBaseString = text("Base Output Interval")
            pa.OutputTimestepBaseSeconds = ParseTimestepSeconds(pa.OutputTimestepBaseString)
        Catch ex As Exception
            ' A damaged file gives whatever was read before the failure.
        End Try
        Return pa
    End Function

    ''' <summary>
    ''' Reads a plan time such as "01JAN2000 00:00:00" (hour 24 is midnight of the next day);
    ''' Date.MinValue when it can't be read.
    ''' </summary>
    Private Shared Function ParsePlanTime(s As String) As Date
        If String.IsNullOrWhiteSpace(s) Then Return Date.MinValue
        Dim t As String = s.Trim
        Dim nextDay As Boolean = False
        ' Only the first space splits date from clock, so the date part must not contain a space;
        ' sp > 0 skips strings with no space.
        Dim sp As Integer = t.IndexOf(" "c)
        ' For example, "01JAN2000 24:00:00" gives sp = 9, becomes "01JAN2000 00:00:00" and is
        ' returned as 02JAN2000 00:00:00.
        If sp > 0 AndAlso t.Substring(sp + 1).StartsWith("24") Then
            t = t.Substring(0, sp + 1) & "00" & t.Substring(sp + 3)
            nextDay = True
        End If
        ' Invariant culture lets the English month abbreviation parse under any user locale; any
        ' listed format may match.
        Dim formats As String() = {"ddMMMyyyy HH:mm:ss", "ddMMMyyyy HH:mm", "ddMMMyyyy HHmm", "ddMMMyyyy HHmmss", "ddMMMyyyy"}
        Dim d As Date
        If Date.TryParseExact(t, formats, System.Globalization.CultureInfo.InvariantCulture,
                              System.Globalization.DateTimeStyles.AllowWhiteSpaces, d) Then
            Return If(nextDay, d.AddDays(1), d)
        End If
        Return Date.MinValue
    End Function

    ''' <summary>Seconds in a timestep such as "10SEC", "2MIN", "1HOUR" or "1DAY"; 0 when unknown.</summary>
    Private Shared Function ParseTimestepSeconds(s As String) As Single
        If String.IsNullOrWhiteSpace(s) Then Return 0
        Dim t As String = s.Trim.ToUpperInvariant
        Dim i As Integer = 0
        ' The number is the run of leading digits and dots; for example, "1.5HOUR" stops at i = 3,
        ' giving value 1.5 and unit "HOUR", so 5400 seconds.
        While i < t.Length AndAlso (Char.IsDigit(t(i)) OrElse t(i) = "."c)
            i += 1
        End While
        Dim value As Single
        ' A string without leading digits, such as "MIN", yields an empty number string, fails to
        ' parse and gives 0.
        If Not Single.TryParse(t.Substring(0, i), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, value) Then Return 0
        Dim unit As String = t.Substring(i).Trim
        ' The units share no prefix, so the order of these tests does not change the result; an
        ' empty unit falls through to 0.
        If unit.StartsWith("SEC") Then Return value
        If unit.StartsWith("MIN") Then Return value * 60
        If unit.StartsWith("HOUR") OrElse unit.StartsWith("HR") Then Return value * 3600
        If unit.StartsWith("DAY") Then Return value * 86400
        If unit.StartsWith("WEEK") Then Return value * 604800
        Return 0
    End Function
End Class
