''' <summary>
''' Holds river station marker points for a geometry. Each point carries an editable user station,
''' plus river, reach and distance-along-reach values that are shown greyed out. Only the points and
''' the station column are written to the HDF group. River, reach and distance are filled through
''' SetRiver, and the geometry's UpdateRiverStationingAssociations is called after every load and on
''' each change that is not a deletion.
''' </summary>
Public Class RiverStations
    Inherits PointFeatureLayer
    Implements IGeometryLayer

#Region "Members"

    Private Const sStation As String = "Station"
    Private Const sDistanceAlongRiver As String = "Distance along Reach"
    Private Const GroupName As String = "Geometry/River Stationing"
    ''' <summary>
    ''' The property is private but implements the interface member, so callers can reach the group
    ''' name only through IGeometryLayer.
    ''' </summary>
    Private ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return GroupName
        End Get
    End Property

#End Region

#Region "Properties"

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "River Station Markers"
        End Get
    End Property

#End Region

#Region "Constructor"

    Public Sub New(ByVal geometry As RASGeometry)
        ' The literal layer name matches DefaultLayerName, and the geometry's source file becomes
        ' the layer's file.
        MyBase.New("River Station Markers", geometry.SourceFilename)
        _Geometry = geometry
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddAttributeColumn(sStation, GetType(Single), Nothing, DataColumnViewState.FreeRange)
        AddAttributeColumn("River", GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddAttributeColumn("Reach", GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sDistanceAlongRiver, GetType(Single), Nothing, DataColumnViewState.GrayedOut)
    End Sub

    ''' <summary>
    ''' Points are read first, then only the station column. After that the geometry re-derives the
    ''' associations, because river, reach and distance are never part of the stored data.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDF5Storage.ReadPointFeatures(Me, hr, GroupName & "/Points")
        HDF5Storage.ReadColumns(Me, hr, GroupName & "/Stations", {sStation})
        Geometry.UpdateRiverStationingAssociations()
    End Sub

    Protected Sub HDFSaveFeatureTable(ByVal hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' The group is created before either dataset is written beneath it, and sStation is the
        ' only attribute column saved.
        hw.CreateGroup(GroupName)
        HDF5Storage.WritePointFeatures(Me, hw, GroupName & "/Points")
        HDF5Storage.WriteColumns(Me, hw, GroupName & "/Stations", {sStation})
    End Sub

    Public Sub SetRiver(ByVal fid As Integer, ByVal riv As String, ByVal reach As String, ByVal actualStation As Single)
        Dim dr = FeatureRow(fid)
        dr("River") = riv
        dr("Reach") = reach
        dr(sDistanceAlongRiver) = actualStation
    End Sub

    Public Function GetRiver(ByVal fid As Integer) As String
        Return TryCast(FeatureRow(fid)("River"), String)
    End Function

    Public Function GetReach(ByVal fid As Integer) As String
        Return TryCast(FeatureRow(fid)("Reach"), String)
    End Function

    Public Function GetUserStation(ByVal fid As Integer) As Single
        ' Returns NaN when the cell has no usable value, so callers should test the result with
        ' Single.IsNaN rather than compare it to zero.
        Return FeatureTable.GetSingle(fid, sStation, Single.NaN)
    End Function

    Public Sub SetUserStation(ByVal fid As Integer, ByVal value As Single)
        FeatureRow(fid)(sStation) = value
    End Sub

    Public Function GetDistanceAlongReach(ByVal fid As Integer) As Single
        ' The cell's Object value is converted to Single implicitly, with no NaN fallback as
        ' GetUserStation has.
        Return FeatureRow(fid)(sDistanceAlongRiver)
    End Function

#End Region

#Region "Methods"

    Protected Overrides Sub OnFeatureChanged(ByVal args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' A deleted feature has no row left to re-associate, so only adds and edits trigger an
        ' update, with one call for each changed feature index.
        If args.ChangeType <> FeatureChangedType.FeatureDeleted Then
            For Each fid In args.FeatureIndicesChanged
                Geometry.UpdateRiverStationingAssociations(fid)
            Next fid
        End If
    End Sub

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.RiverStationEditor(Me)
    End Function

#End Region

End Class
