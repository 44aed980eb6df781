' Sets which terrain and land-cover files a geometry file refers to. Execute and ExecuteWith share
' ValidateArguments and ExecuteInternal, and ExecuteWith first fills the properties from keyed
' arguments only. Validation requires an existing geometry file, and any optional file that is
' given must also exist. ExecuteInternal opens the geometry and assigns each supplied layer in a
' fixed order: terrain, n-value, infiltration, sediment soils. XML save and load write and read
' nothing, so a saved command keeps none of its file paths.
Imports System.Collections.Generic
Imports System.Xml.Linq
Imports RasMapperLib.Scripting
Imports Utility.Extensions
Imports Utility.Files
Imports Utility.Systems

Namespace Scripting
    Public Class SetGeometryAssociationCommand
        Inherits Command

        ''' <summary>
        ''' Each key names a script argument that maps to the property with the matching name.
        ''' </summary>
        Public Const sGeometryFile As String = "GeometryFilename"
        Public Const sTerrainFile As String = "TerrainFilename"
        Public Const sNValueLCFile As String = "NValueFilename"
        Public Const sInfiltrationLCFile As String = "InfiltrationFilename"
        Public Const sSedimentSoilsLCFile As String = "SedimentSoilsFilename"
        ''' <summary>
        ''' Public so other code can refer to the command name without an instance.
        ''' </summary>
        Public Const sCommandName As String = "SetGeometryAssociation"

        Private _CommandName As String = sCommandName

        Public Overrides ReadOnly Property CommandName() As String
            Get
                Return _CommandName
            End Get
        End Property

        Public Property GeometryFilename As String
        Public Property TerrainFilename As String
        Public Property NValueFilename As String
        Public Property InfiltrationFilename As String
        Public Property SedimentSoilsFilename As String

        Public Overrides Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
            If prog Is Nothing Then
                prog = Global.Utility.Progress.ProgressReporter.None
            End If

            ' On failure nothing beyond ValidateArguments' own message is reported.
            If ValidateArguments(prog) = False Then Return

            'Else execute
            Try
                ExecuteInternal(prog)
            Catch ex As Exception
                ' An exception stops the remaining assignments, so layers set earlier in
                ' ExecuteInternal keep their new association.
                prog.ReportError(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Unlike Execute, this performs validation and execution itself rather than calling
        ''' Execute.
        ''' </summary>
        Public Overrides Sub ExecuteWith(kvpArgs As System.Collections.Generic.Dictionary(Of String, String), otherArgs As System.Collections.Generic.List(Of String), Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
            If prog Is Nothing Then
                prog = Global.Utility.Progress.ProgressReporter.None
            End If
            ' Only keyed arguments are read; otherArgs is ignored.
            ParseImportArgs(kvpArgs)

            If ValidateArguments(prog) = False Then Return

            'Exec
            Try
                ExecuteInternal(prog)
            Catch ex As Exception
                prog.ReportError(ex.Message)
            End Try
        End Sub

        Private Sub ExecuteInternal(prog As Global.Utility.Progress.ProgressReporter)
            ' The geometry is opened from its file path, and each layer property set below changes
            ' its association.
            Dim rasgeo As New RASGeometry(GeometryFilename)

            If Not String.IsNullOrEmpty(TerrainFilename) Then
                ' The layer is named after the file without its extension. For example,
                ' "C:\T\Terrain50.hdf" gives the name "Terrain50".
                Dim tlayer As New TerrainLayer(IO.Path.GetFileNameWithoutExtension(TerrainFilename), TerrainFilename)
                rasgeo.Terrain = tlayer
                prog.ReportMessage("Terrain association set to " & TerrainFilename.InSingleQuotes, Global.Utility.Progress.MessageType.Error_)
            End If
            ' Each association is independent; an empty name leaves that association untouched by
            ' this command.
            If Not String.IsNullOrEmpty(NValueFilename) Then
                ' All three land-cover layers are built with the same LandCover type; only the
                ' geometry property they are assigned to differs.
                Dim lclayer As New LandCoverLayer(NValueFilename, LandCoverLayer.LandCoverType.LandCover)
                rasgeo.NValueLayer = lclayer
                prog.ReportMessage("N-Value association set to " & NValueFilename.InSingleQuotes, Global.Utility.Progress.MessageType.Error_)
            End If
            If Not String.IsNullOrEmpty(InfiltrationFilename) Then
                Dim lclayer As New LandCoverLayer(InfiltrationFilename, LandCoverLayer.LandCoverType.LandCover)
                rasgeo.InfiltrationLayer = lclayer
                prog.ReportMessage("Infiltration association set to " & InfiltrationFilename.InSingleQuotes, Global.Utility.Progress.MessageType.Error_)
            End If
            If Not String.IsNullOrEmpty(SedimentSoilsFilename) Then
                Dim lclayer As New LandCoverLayer(SedimentSoilsFilename, LandCoverLayer.LandCoverType.LandCover)
                rasgeo.SedimentSoilsLayer = lclayer
                prog.ReportMessage("Sediment-soils association set to " & SedimentSoilsFilename.InSingleQuotes, Global.Utility.Progress.MessageType.Error_)
            End If
        End Sub

        Private Sub ParseImportArgs(kvpArgs As Dictionary(Of String, String))
            ' Unrecognised keys are skipped, and for repeated matching keys the last value wins.
            For Each k In kvpArgs
                If k.Key.RoughlyEquals(sGeometryFile) Then
                    GeometryFilename = k.Value
                ElseIf k.Key.RoughlyEquals(sTerrainFile) Then
                    TerrainFilename = k.Value
                ElseIf k.Key.RoughlyEquals(sNValueLCFile) Then
                    NValueFilename = k.Value
                ElseIf k.Key.RoughlyEquals(sInfiltrationLCFile) Then
                    InfiltrationFilename = k.Value
                ElseIf k.Key.RoughlyEquals(sSedimentSoilsLCFile) Then
                    SedimentSoilsFilename = k.Value
                End If
            Next
        End Sub

        ''' <summary>
        ''' Empty, so a command saved to XML records no file names.
        ''' </summary>
        Protected Overrides Sub XMLSaveTags(ele As XElement)
        End Sub

        ''' <summary>
        ''' Empty, so a command loaded from XML keeps whatever properties it already had and will
        ''' fail validation unless they were set elsewhere.
        ''' </summary>
        Protected Overrides Sub XMLLoadTags(ele As XElement)
        End Sub

        Public Overrides Function ValidateArguments(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
            ' The null check lets this be called directly, not only through Execute.
            If prog Is Nothing Then
                prog = Global.Utility.Progress.ProgressReporter.None
            End If

            If String.IsNullOrEmpty(GeometryFilename) Then
                prog.ReportError(sGeometryFile.InSingleQuotes & " not defined.")
                Return False
            End If

            If Not FileExistsLong(GeometryFilename) Then
                prog.ReportError(GeometryFilename.InSingleQuotes & " does not exist.")
                Return False
            End If

            ' Optional files are checked only when given, so an empty terrain name passes.
            If Not String.IsNullOrEmpty(TerrainFilename) Then
                If FileExistsLong(TerrainFilename) = False Then
                    prog.ReportError("File " & TerrainFilename.InSingleQuotes & " does not exist.")
                    Return False
                End If
            End If

            If Not String.IsNullOrEmpty(TerrainFilename) Then
                If FileExistsLong(TerrainFilename) = False Then
                    prog.ReportError("File " & TerrainFilename.InSingleQuotes & " does not exist.")
                    Return False
                End If
            End If

            If Not String.IsNullOrEmpty(NValueFilename) Then
                If FileExistsLong(NValueFilename) = False Then
                    prog.ReportError("File " & NValueFilename.InSingleQuotes & " does not exist.")
                    Return False
                End If
            End If

            If Not String.IsNullOrEmpty(InfiltrationFilename) Then
                If FileExistsLong(InfiltrationFilename) = False Then
                    prog.ReportError("File " & InfiltrationFilename.InSingleQuotes & " does not exist.")
                    Return False
                End If
            End If

            If Not String.IsNullOrEmpty(SedimentSoilsFilename) Then
                If FileExistsLong(SedimentSoilsFilename) = False Then
                    prog.ReportError("File " & SedimentSoilsFilename.InSingleQuotes & " does not exist.")
                    Return False
                End If
            End If

            ' Reached only when the geometry file exists and every optional file that was named
            ' also exists.
            Return True
        End Function

    End Class
End Namespace
