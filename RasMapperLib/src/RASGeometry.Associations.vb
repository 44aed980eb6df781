Partial Public Class RASGeometry

    ''' <summary>
    ''' Writes a new geometry file holding only its file type, unit system and title, and opens it.
    ''' </summary>
    Public Shared Function CreateEmpty(filename As String, title As String, units As SharedData.EnumUnits) As RASGeometry
        ' The Using block closes the writer before the return below, so the new RASGeometry opens
        ' a file that has already been flushed and released.
        Using hw As New H5Assist.H5Writer(filename)
            SharedData.HDFWriteFileType(hw, SharedData.sHecRasGeometry)
            ' The unit system is stored twice: as a name on the root group here, and as the string
            ' form of a Boolean ("True" or "False") on the Geometry group two lines below.
            hw.WriteAttribute(Of String)("/", "Units System", If(units = SharedData.EnumUnits.SIUnits, sSIUnits, "US Customary"))
            hw.CreateGroup(sGeometry)
            hw.WriteAttribute(Of String)(sGeometry, "Title", title)
            hw.WriteAttribute(Of String)(sGeometry, sSIUnits, (units = SharedData.EnumUnits.SIUnits).ToString())
        End Using
        Return New RASGeometry(filename)
    End Function

#Region "Land cover associations"

    ''' <summary>
    ''' The Manning's n land cover association. It is kept in the geometry's Land Cover attributes,
    ''' the same ones ReadParameters, WriteParameters and the LandCover property use.
    ''' </summary>
    Public ReadOnly Property NValueAssociation As GeometryAssociation
        Get
            Dim assoc = LandCoverAssociation(GeometryAssociation.sLandCoverAssociationName, LandCoverLayer.LandCoverType.LandCover)
            ' The compare ignores case, and a Nothing filename counts as empty, so an unset file
            ' matches an association with an empty filename and the cache is kept.
            If Not String.Equals(assoc.AbsoluteFilename, If(_landCoverFilename, ""), StringComparison.OrdinalIgnoreCase) Then
                ' The LandCover property or ReadParameters changed the file since it was read.
                _landCoverAssociations.Remove(GeometryAssociation.sLandCoverAssociationName)
                ' Because the entry was just removed from the dictionary, this call builds a fresh
                ' association and reads it from the source file again.
                assoc = LandCoverAssociation(GeometryAssociation.sLandCoverAssociationName, LandCoverLayer.LandCoverType.LandCover)
            End If
            Return assoc
        End Get
    End Property

    Public Property NValueLayer As LandCoverLayer
        Get
            ' If the association's layer is not a LandCoverLayer, TryCast gives Nothing.
            Return TryCast(NValueAssociation.Layer, LandCoverLayer)
        End Get
        Set(value As LandCoverLayer)
            NValueAssociation.ChangeAssociation(value)
            ' The cached land cover is cleared and the filename and layer name are recorded (""
            ' for Nothing). WriteParameters then saves them, and the next NValueAssociation read
            ' compares against this new filename.
            _landCover = Nothing
            _landCoverFilename = If(value Is Nothing, "", value.SourceFilename)
            _landCoverLayername = If(value Is Nothing, "", value.Name)
            WriteParameters()
        End Set
    End Property

    Public Property InfiltrationLayer As LandCoverLayer
        Get
            ' Infiltration, sediment soils and percent impervious share the cached lookup with
            ' NValueAssociation, but their setters save only the association itself rather than
            ' calling WriteParameters.
            Return GetLandCoverAssociation(GeometryAssociation.sInfiltrationAssociationName, LandCoverLayer.LandCoverType.InfiltrationDeficitConstantLoss)
        End Get
        Set(value As LandCoverLayer)
            SetLandCoverAssociation(GeometryAssociation.sInfiltrationAssociationName, LandCoverLayer.LandCoverType.InfiltrationDeficitConstantLoss, value)
        End Set
    End Property

    Public Property SedimentSoilsLayer As LandCoverLayer
        Get
            Return GetLandCoverAssociation(GeometryAssociation.sSedimentSoilsAssociationName, LandCoverLayer.LandCoverType.SedimentBedMaterial)
        End Get
        Set(value As LandCoverLayer)
            SetLandCoverAssociation(GeometryAssociation.sSedimentSoilsAssociationName, LandCoverLayer.LandCoverType.SedimentBedMaterial, value)
        End Set
    End Property

    Public Property PercentImperviousLayer As LandCoverLayer
        Get
            Return GetLandCoverAssociation(GeometryAssociation.sPercentImperviousAssociationName, LandCoverLayer.LandCoverType.LandCover)
        End Get
        Set(value As LandCoverLayer)
            SetLandCoverAssociation(GeometryAssociation.sPercentImperviousAssociationName, LandCoverLayer.LandCoverType.LandCover, value)
        End Set
    End Property

    ''' <summary>
    ''' Keyed by association name. Entries stay until removed, and only NValueAssociation removes
    ''' one, so the other associations are read from disk at most once per object.
    ''' </summary>
    Private _landCoverAssociations As New Dictionary(Of String, GeometryAssociation)

    ''' <summary>
    ''' Read from the Geometry group's attributes on first use, with the file name as stored (as
    ''' ReadParameters reads it). The type is only the fallback for files that don't store their own.
    ''' </summary>
    Private Function LandCoverAssociation(name As String, type As LandCoverLayer.LandCoverType) As GeometryAssociation
        Dim assoc As GeometryAssociation = Nothing
        ' A cached entry is returned as is. On a miss, the resolver lambda keeps the type, which
        ' is used only when the layer is opened.
        If Not _landCoverAssociations.TryGetValue(name, assoc) Then
            assoc = New GeometryAssociation(name, SourceFilename, Function(a) FindOrOpenLandCoverLayer(a.AbsoluteFilename, type))
            If SourceFileExists() Then
                Using hr As New H5Assist.H5Reader(SourceFilename)
                    ' The identity function keeps the filename exactly as stored. If the file or
                    ' group is missing, nothing is loaded, but the empty association is still
                    ' cached below.
                    If hr.ExistsAsGroup(sGeometry) Then assoc.LoadAssociation(hr, sGeometry, Function(f) f)
                End Using
            End If
            _landCoverAssociations(name) = assoc
        End If
        Return assoc
    End Function

    Private Function GetLandCoverAssociation(name As String, type As LandCoverLayer.LandCoverType) As LandCoverLayer
        Return TryCast(LandCoverAssociation(name, type).Layer, LandCoverLayer)
    End Function

    Private Sub SetLandCoverAssociation(name As String, type As LandCoverLayer.LandCoverType, value As LandCoverLayer)
        Dim assoc = LandCoverAssociation(name, type)
        assoc.ChangeAssociation(value)
        Using hw As New H5Assist.H5Writer(SourceFilename, True, False)
            ' The Geometry group is created when missing, so SaveAssociation always has a group to
            ' write its attributes to.
            If Not hw.ExistsAsGroup(sGeometry) Then hw.CreateGroup(sGeometry)
            assoc.SaveAssociation(hw, sGeometry)
        End Using
    End Sub

    ''' <summary>
    ''' A land cover layer already in the map is reused, as the LandCover property does.
    ''' </summary>
    Private Shared Function FindOrOpenLandCoverLayer(filename As String, type As LandCoverLayer.LandCoverType) As LandCoverLayer
        ' An empty name or a file that doesn't exist gives Nothing, so no layer is built for it.
        If String.IsNullOrEmpty(filename) OrElse Not IO.File.Exists(filename) Then Return Nothing
        Dim lyr As LandCoverLayer = Nothing
        ' The map is only searched when RasMapper is set. Without it, each call opens a new
        ' LandCoverLayer.
        If SharedData.RasMapper IsNot Nothing Then lyr = TryCast(SharedData.RasMapper.MapLayersGroup.FindLayerBySourceFilename(filename), LandCoverLayer)
        If lyr Is Nothing Then lyr = New LandCoverLayer(filename, type)
        Return lyr
    End Function

#End Region

End Class
