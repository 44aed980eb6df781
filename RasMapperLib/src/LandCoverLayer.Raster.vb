' Supplies the resampler that turns the layer into class IDs for each cell. The resampler is built
' on first use and cached in _resampler until DataChangedInternal or BaseDataUpdated clears it.
Imports Geospatial.IO
Imports Geospatial.Rasters
Imports Geospatial.Rasters.Classifications
Imports Utility.Files

Partial Public Class LandCoverLayer

#Region " Geography "

#Region " Constants "

    Public Const UseGDALRasterization As Boolean = False

    ''' <summary>
    ''' The TIFF reader is created on first use and then reused. It is not created when the layer
    ''' has no raster or the TIFF is missing.
    ''' </summary>
    Private _ttp As IntegerTiffDataSource
    Private ReadOnly Property TiffTileProvider() As IntegerTiffDataSource
        Get
            If (Not _hasRasterFile) Then Return Nothing
            If Not Paths.FileExistsLong(Me.TiffFilename) Then Return Nothing
            If _ttp Is Nothing Then _ttp = New IntegerTiffDataSource(Me.TiffFilename)
            Return _ttp
        End Get
    End Property

    '''<summary>Gets the resampler which resamples this <see cref="LandCoverLayer">Landcover</see>.</summary>
    Private _resampler As IClassificationResampler
    ''' <summary>
    ''' In dependency mode, a single dependency is wrapped with its own resampler and
    ''' classification, and two are merged using GetVirtualClassification; any other count sets
    ''' ErrorMessage. Otherwise the base IDs come from pyramid level 0 of the TIFF, or from
    ''' ConstantValueResampler.None when there is no raster. The base is then combined with the
    ''' override polygons mapped to class IDs.
    ''' </summary>
    Public ReadOnly Property Resampler() As IClassificationResampler
        Get
            If _resampler IsNot Nothing Then Return _resampler
            If Not AllSourceFilesExist() Then Return Nothing

            If (Me.VirtualDependencyMode) Then
                Dim dep = EvaluateVirtualDependencies()
                If dep Is Nothing Then Return Nothing
                If (dep.Count = 1) Then
                    Dim first = dep(0)
                    _resampler = New ClassificationResampler(first.Resampler, first.Classification)
                ElseIf (dep.Count = 2) Then
                    Dim first = dep(0)
                    Dim second = dep(1)
                    _resampler = New MergedClassificationResampler(first.Resampler, second.Resampler, CType(GetVirtualClassification(), MergedClassification))
                Else
                    ErrorMessage = "Error - Expected 1 or 2 virtual dependencies for this Land Cover"
                    Return Nothing
                End If
            Else
                Dim baseResampler As IResample(Of Integer)
                If (_hasRasterFile) Then
                    Dim t = TiffTileProvider()
                    If t Is Nothing Then Return Nothing
                    baseResampler = t.PyramidLevel(0).AsRasterizer()
                Else
                    baseResampler = ConstantValueResampler(Of Integer).None()
                End If

                Dim cls = Classification()
                If cls Is Nothing Then Return Nothing
                Dim polys = GetPolysAsMappedTuples(cls)
                Dim resampl As New ClassificationResampler(baseResampler, polys, cls)
                _resampler = resampl
            End If
            Return _resampler
        End Get
    End Property



#End Region 'Constants

#End Region

End Class
