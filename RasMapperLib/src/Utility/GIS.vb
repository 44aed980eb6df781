Namespace Utility
    Public MustInherit Class GIS
        Public Enum enumProjectionFileUnits
            unknown
            degrees
            feet
            meters
        End Enum
        Public Shared Function ProjectionFileUnits(ByVal projectionFileName As String) As enumProjectionFileUnits
            ' A missing file gives unknown instead of throwing.
            If (IO.File.Exists(projectionFileName)) Then
                Return (ProjectionTextUnits(IO.File.ReadAllText(projectionFileName)))
            Else
                Return (enumProjectionFileUnits.unknown)
            End If
        End Function
        Public Shared Function ProjectionTextUnits(ByVal projectionText As String) As enumProjectionFileUnits
            ' Borrows from the Proj.4 file format
            ' Applies to "Projection files" and WktRasGeoreference WKT projection text
            Dim s As String = projectionText.ToUpper
            ' The check is case-insensitive because the text is upper-cased first. Nothing as
            ' projectionText throws on ToUpper.
            If (s.Contains("GEOGCS") AndAlso Not s.Contains("PROJCS")) Then
                ' Geographic projection, such as latitude-longitude
                Return (enumProjectionFileUnits.degrees)
            ElseIf (s.Contains("PROJCS")) Then
                ' Linear projection
                ' Probably the most common of these are State plane
                ' and UTM.  We'll start with State Plane (feet, meters)
                Dim pos As Int32 = s.LastIndexOf("UNIT[")
                If (pos <> -1) Then
                    Dim pos_end As Int32 = s.IndexOf("]", pos)
                    If (pos_end <> -1) Then
                        ' Takes the last UNIT clause up to its first "]", e.g. UNIT["US SURVEY
                        ' FEET",0.3048 contains FEET. Only FEET or METER are matched, so FOOT
                        ' gives unknown.
                        Dim units As String = s.Substring(pos, (pos_end - pos))
                        If (units.Contains("FEET")) Then
                            Return (enumProjectionFileUnits.feet)
                        ElseIf (units.Contains("METER")) Then
                            Return (enumProjectionFileUnits.meters)
                        End If
                    End If
                End If
            End If
            Return (enumProjectionFileUnits.unknown)
        End Function
    End Class
End Namespace
