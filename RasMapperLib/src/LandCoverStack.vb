Imports Geospatial.Rasters.Classifications

''' <summary>
''' Ties together a realization of a landcover dataset and information on how to use it
''' </summary>
Public Class LandCoverStack

    Private _filename As String
    ''' <summary>
    ''' Long pathname for the landcover file
    ''' </summary>
    Public ReadOnly Property Filename As String
        Get
            Return _filename
        End Get
    End Property

    Public ReadOnly Property FileDateString As String
        Get
            ' Returns an empty string when the file is missing rather than raising an error.
            If Global.Utility.Files.Paths.FileExistsLong(_filename) Then
                Return Utility.DSS.ConvertToDSSDateTime(IO.File.GetLastWriteTime(_filename))
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' User facing name for this data
    ''' </summary>
    Private _layerName As String

    Private _landCover As LandCoverLayer = Nothing

    Public Property Layer As LandCoverLayer

        Get
            ' Reuses a map layer with the same source file, or else creates one and adds it to the
            ' group. The result is Nothing while the file is missing, and the lookup is retried on
            ' the next read.
            If _landCover Is Nothing Then
                _landCover = TryFindOrCreateLayer(_filename, SharedData.RasMapper.MapLayersGroup,
                                                                            Function()
                                                                                Return New LandCoverLayer(IO.Path.GetFileNameWithoutExtension(_filename), _filename,
                                                                                               LandCoverLayer.LandCoverType.LandCover)
                                                                            End Function)
                If _landCover IsNot Nothing Then AddHandler _landCover.DataChanged, AddressOf OnDataChanged
            End If
            Return _landCover
        End Get
        Set(value As LandCoverLayer)
            ' Detach from the old layer so its changes stop clearing this stack's resampler.
            If _landCover IsNot Nothing Then
                RemoveHandler _landCover.DataChanged, AddressOf OnDataChanged
            End If

            _landCover = value
            'Note: The owner may handle rendering the layer and changing the layer name and filename

            If _landCover Is Nothing Then
                ' With no file the getter cannot find or create a layer, so it keeps returning
                ' Nothing.
                _filename = ""
                _layerName = ""
            Else
                _filename = _landCover.SourceFilename
                _layerName = _landCover.Name
                AddHandler _landCover.DataChanged, AddressOf OnDataChanged
            End If

            RaiseEvent AssociationChanged()
            ' Clears the cached resampler so the next LandCoverResampler read is built from the
            ' new layer.
            OnDataChanged()
        End Set

    End Property

    ''' <summary>
    ''' An updated resampler will be returned if changes are seen in the layer's
    ''' associated files or underlying polygon layer.
    ''' Will only generate a new resampler if something has been changed.
    ''' </summary>
    Public ReadOnly Property LandCoverResampler As ParameterResampler
        Get
            ' Built once and cached until OnDataChanged clears it. A Nothing result is not cached,
            ' so it is retried on each read.
            If _resampler Is Nothing Then

                If Layer Is Nothing Then Return Nothing
                Dim resam = Layer.Resampler
                If resam Is Nothing Then Return Nothing

                Dim overridePolys = _parameterOverridePolys.GetOverridePolygonMap()

                _resampler = New ParameterResampler(resam, _parameterOverridePolys.BaseInterpretationMergedWithLC, overridePolys)

            End If

            Return _resampler
        End Get
    End Property
    Private _resampler As ParameterResampler

    Event DataChanged()
    Event AssociationChanged()

    Private _classificationOverridePolys As ClassificationOverrideLayer
    Private _parameterOverridePolys As InterpretationOverrideLayer

    Public Sub New()

    End Sub

    Private Sub OnDataChanged()
        _resampler = Nothing
        RaiseEvent DataChanged()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file does not exist. Without a group, a new unregistered layer is
    ''' built on every call. A layer found by filename but not of type T is ignored, and another one
    ''' is added.
    ''' </summary>
    Friend Shared Function TryFindOrCreateLayer(Of T As Layer)(fn As String, baseGroup As BaseGroup, construct As Func(Of T)) As T
        If Global.Utility.Files.Paths.FileExistsLong(fn) Then
            If baseGroup IsNot Nothing Then
                Dim l = TryCast(baseGroup.FindLayerBySourceFilename(fn), T)
                If l Is Nothing Then
                    l = construct.Invoke()
                    baseGroup.Nodes.Add(l)
                    Return l
                Else
                    Return l
                End If
            Else
                Return construct.Invoke()
            End If
        Else
            Return Nothing
        End If
    End Function

End Class
