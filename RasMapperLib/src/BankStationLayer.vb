''' <summary>
''' Exposes each cross section's left and right bank stations as a two-point multipoint feature,
''' computed on request from the wrapped RASXS layer rather than stored. Feature(fId) reads both
''' bank station distances and the cross section polyline for the same id, then places one point at
''' each distance along that line. A missing polyline or one with fewer than two points gives an
''' empty multipoint. Geometry and SourceLayer both come from the wrapped layer, editing is off, and
''' HDF load and save do nothing because the layer reports the cross sections' HDF group as its own.
''' </summary>
Public Class BankStationLayer
    Inherits MultiPointFeatureLayer
    Implements IGeometryLayer, IVirtualFeatureLayer

    Private _xs As RASXS
    Public Overrides ReadOnly Property AllowEditing As Boolean = False
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Bank Stations"
        End Get
    End Property
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _xs?.Geometry
        End Get
    End Property

    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _xs
        End Get
    End Property

    ''' <summary>
    ''' Nothing is written for this layer; its points come from the cross sections' group.
    ''' </summary>
    Private ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return RASXS.HDFGroupName
        End Get
    End Property

    Public Sub New(xsLayer As RASXS)
        MyBase.New("Bank Stations")
        _xs = xsLayer
    End Sub

    Public Overrides Function Feature(fId As Integer) As Feature
        'Need a virtual multipoint

        'Compute the points
        Dim pts = New PointMs
        Dim lbank = _xs.GetLeftBankStation(fId)
        Dim rbank = _xs.GetRightBankStation(fId)
        Dim pl = _xs.GetPolyline(fId)
        If pl Is Nothing OrElse pl.Count < 2 Then Return New Points(pts)
        pts.Add(pl.PointAtDistance(lbank).PointM)
        pts.Add(pl.PointAtDistance(rbank).PointM)
        Return New Points(pts)
    End Function

    Public Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        'Do nothing.
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        'Do nothing.
    End Sub
End Class
