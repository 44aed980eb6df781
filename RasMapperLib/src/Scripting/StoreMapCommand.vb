' Builds one map from a results file and stores it to disk, as a scripted command. Execute
' resolves the results file from Result and picks a terrain: the one already on the result
' geometry, or a new layer opened from Terrain. It checks that terrain's source files, sets up a
' RASResultsMap from MapType, ProfileName and an optional output name, and stores it. Success
' comes back through ComputeSuccessful and ActualOutputFilename, not a return value. The shared
' factories build commands for common map types, XMLSaveTags and XMLLoadTags round-trip the
' settings by element name, and IsValid checks the inputs Execute depends on.
Imports System.Xml.Linq
Imports RasMapperLib.Mapping

Namespace Scripting
    Public Class StoreMapCommand
        Inherits Command

        Public Overrides ReadOnly Property CommandName As String = "StoreMap"

        Public Property MapType As Mapping.MapTypes
        Public Property Result As String

        ''' <summary>
        ''' Optional. Will use terrain already present if not specified
        ''' </summary>
        Public Property Terrain As String

        ''' <summary>
        ''' Optional. Will name the file automatically if not specified
        ''' </summary>
        Public Property OutputBaseFilename As String

        Public Property ProfileName As String

        Public Property ArrivalStartProfile As String

        Public Property ArrivalEndProfile As String

        Public Property TimeUnits As TimeUnits = TimeUnits.None


        ''' <summary>
        ''' Set to True only when StoreMap reports success; a failed store leaves it unchanged and
        ''' raises no exception.
        ''' </summary>
        Public Property ComputeSuccessful As Boolean

        ''' <summary>
        ''' Taken from the map's SourceFilename after a successful store, so it holds the generated
        ''' name when OutputBaseFilename was empty.
        ''' </summary>
        Public Property ActualOutputFilename As String


        Public Overrides Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
            Dim res = RASResults.TryIdentifyResultsFile(Result)
            ' Here an unidentifiable result throws, whereas IsValid reports the same condition as
            ' a message.
            If res Is Nothing Then
                Throw New Exception("Result could not be identified " & Result.InSingleQuotes)
            Else
                Dim layer As TerrainLayer
                ' An empty Terrain means the result geometry's own terrain is used, and there is
                ' no fallback when that is missing.
                If String.IsNullOrEmpty(Terrain) Then
                    layer = res.Geometry.Terrain
                    If layer Is Nothing Then Throw New Exception("Invalid terrain - no terrain is associated with the result geometry.")
                Else
                    layer = New TerrainLayer("Terrain", Terrain)
                    ' The given terrain file becomes a new layer set on the result geometry before
                    ' the map is built from that result.
                    res.Geometry.SetTerrainTemporary(layer)
                End If

                ' Applies to whichever layer was chosen, so a geometry terrain with missing source
                ' files also stops the command.
                If Not layer.AllSourceFilesExist Then
                    Throw New Exception("Invalid terrain - required source files do not exist.")
                End If

                Dim map As New RASResultsMap(res, MapType)
                map.OutputMode = RasMapperLib.Mapping.OutputModes.StoredDefaultTerrain
                map.TrySetProfile(ProfileName)
                ' Left unset when empty, so the map keeps its own automatic name.
                If Not String.IsNullOrEmpty(OutputBaseFilename) Then map.OverwriteOutputFilename = OutputBaseFilename

                ' The store runs inside a SetSRSHelper scope for the chosen layer; Using disposes
                ' it whether StoreMap returns or throws.
                Using New SetSRSHelper(layer, False)
                    If map.StoreMap(Nothing) Then
                        ComputeSuccessful = True
                        ActualOutputFilename = map.SourceFilename
                    End If
                End Using
            End If
        End Sub


        ''' <summary>
        ''' Each shorthand factory forwards to ProfileMap with a fixed map type; WSEL uses
        ''' MapTypes.Elevation.
        ''' </summary>
        Public Shared Function Depth(resultFilename As String, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Return ProfileMap(resultFilename, MapTypes.Depth, pfName, outputBaseFilename)
        End Function

        Public Shared Function Velocity(resultFilename As String, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Return ProfileMap(resultFilename, MapTypes.Velocity, pfName, outputBaseFilename)
        End Function

        Public Shared Function DepthTimesVelocity(resultFilename As String, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Return ProfileMap(resultFilename, MapTypes.DepthTimesVelocity, pfName, outputBaseFilename)
        End Function

        Public Shared Function DepthTimesVelocitySquared(resultFilename As String, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Return ProfileMap(resultFilename, MapTypes.DepthTimesVelocitySquared, pfName, outputBaseFilename)
        End Function

        Public Shared Function WSEL(resultFilename As String, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Return ProfileMap(resultFilename, MapTypes.Elevation, pfName, outputBaseFilename)
        End Function


        ''' <summary>
        ''' Leaves Terrain empty, so Execute will use the terrain attached to the result geometry.
        ''' </summary>
        Public Shared Function ProfileMap(resultFilename As String, mapType As MapTypes, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Return New StoreMapCommand() With {.MapType = mapType, .Result = resultFilename, .ProfileName = pfName, .OutputBaseFilename = outputBaseFilename}
        End Function

        ''' <summary>
        ''' Only values that are set get written: a Nothing MapType, empty strings and a zero
        ''' TimeUnits are left out, and XMLLoadTags skips absent elements, so those properties keep
        ''' their existing values on load.
        ''' </summary>
        Protected Overrides Sub XMLSaveTags(ele As XElement)
            If MapType IsNot Nothing Then
                ele.Add(New XElement("MapType", MapType.XMLName))
            End If
            If Not String.IsNullOrEmpty(Result) Then
                ele.Add(New XElement("Result", Result))
            End If
            If Not String.IsNullOrEmpty(Terrain) Then
                ele.Add(New XElement("Terrain", Terrain))
            End If
            If Not String.IsNullOrEmpty(OutputBaseFilename) Then
                ele.Add(New XElement("OutputBaseFilename", OutputBaseFilename))
            End If
            If Not String.IsNullOrEmpty(ProfileName) Then
                ele.Add(New XElement("ProfileName", ProfileName))
            End If
            If Not String.IsNullOrEmpty(ArrivalStartProfile) Then
                ele.Add(New XElement("ArrivalStartProfile", ArrivalStartProfile))
            End If
            If Not String.IsNullOrEmpty(ArrivalEndProfile) Then
                ele.Add(New XElement("ArrivalEndProfile", ArrivalEndProfile))
            End If
            ' Written as the enum's text and parsed back by name in XMLLoadTags.
            If TimeUnits <> 0 Then
                ele.Add(New XElement("TimeUnits", TimeUnits))
            End If
        End Sub

        Protected Overrides Sub XMLLoadTags(ele As XElement)
            Dim typeEle = ele.Element("MapType")
            If typeEle IsNot Nothing Then MapType = MapTypes.LoadFromXMLName(typeEle.Value)
            Dim resultEle = ele.Element("Result")
            If resultEle IsNot Nothing Then Result = resultEle.Value
            Dim terrEle = ele.Element("Terrain")
            If terrEle IsNot Nothing Then Terrain = terrEle.Value
            Dim outputEle = ele.Element("OutputBaseFilename")
            If outputEle IsNot Nothing Then OutputBaseFilename = outputEle.Value
            Dim pfEle = ele.Element("ProfileName")
            If pfEle IsNot Nothing Then ProfileName = pfEle.Value
            Dim asEle = ele.Element("ArrivalStartProfile")
            If asEle IsNot Nothing Then ArrivalStartProfile = asEle.Value
            Dim aeEle = ele.Element("ArrivalEndProfile")
            If aeEle IsNot Nothing Then ArrivalEndProfile = aeEle.Value
            Dim utEle = ele.Element("TimeUnits")
            ' Enum.TryParse writes back through the property; text that does not parse sets
            ' TimeUnits to the enum's zero value instead of throwing.
            If utEle IsNot Nothing Then System.Enum.TryParse(utEle.Value, TimeUnits)
        End Sub

        ''' <summary>
        ''' Checks run in order and stop at the first failure, adding one message: result
        ''' identification, then MapType presence, then ProfileName only when MapType.HasProfile is
        ''' True. Terrain is checked only in Execute.
        ''' </summary>
        Public Overrides Function IsValid(messages As Generic.List(Of String)) As Boolean
            If RASResults.TryIdentifyResultsFile(Result) Is Nothing Then
                messages.Add("No Result found from ResultIdentifier " & Result.InSingleQuotes)
                Return False
            ElseIf MapType Is Nothing Then
                messages.Add("MapType was not provided.")
                Return False
            ElseIf MapType.HasProfile Then
                If String.IsNullOrEmpty(ProfileName) Then
                    messages.Add("ProfileName was not provided.")
                    Return False
                End If
                Return True
            Else
                Return True
            End If
        End Function
    End Class

    ''' <summary>
    ''' Plain holder for an arrival start, an arrival end and a time unit, with no behavior of its
    ''' own.
    ''' </summary>
    Public Class ArrivalTimeParameters
        Property ArrivalStart As String
        Property ArrivalEnd As String
        Property [TimeUnits] As TimeUnits
    End Class

End Namespace
