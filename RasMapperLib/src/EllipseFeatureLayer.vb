' Holds ellipse features in a layer stored in an HDF5 file. Loading reads the geometry from
' HDFGroup/Circles and the attribute table from HDFGroup/Attributes. Saving writes both back and
' tags the group with the "Circle" type attribute. Accessors look up features by ID and cast them
' to Ellipse. After any feature change other than a deletion, each changed ellipse rebuilds its
' modification bounding box around its centre, and editing is handed to EllipseFeatureEditor.
Imports Utility.Extensions
Imports H5Assist
Imports RasMapperLib.EditLayers
Imports Utility.Geometry

Public Class EllipseFeatureLayer
    Inherits AffineFeatureLayer
    Public Overrides Property SimpleFeatureTypeName As String = "Ellipse"

    Public Const CircleType As String = "Circle"

    ''' <summary>
    ''' Every HDF path used for loading and saving is built from this value, so a subclass that
    ''' overrides it moves the Circles data and the Attributes table together.
    ''' </summary>
    Public Overridable Overloads ReadOnly Property HDFGroup As String = "/Circles"

    Public Overrides ReadOnly Property UsesBrush As Boolean = True

    Public Overrides ReadOnly Property CanExportAsShapefile As Boolean = False

    Public Sub New()
        MyBase.new("Ellipse Layer")
    End Sub

    Public Sub New(name As String)
        MyBase.new(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.new(name, filename)
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' An unset or missing source file leaves the feature table untouched, with no error
        ' recorded.
        If String.IsNullOrEmpty(SourceFilename) OrElse Not SourceFileExists Then Return
        Try
            Using hr As New H5Reader(SourceFilename)
                ' A file without the group is treated as an empty layer rather than as an error.
                If Not hr.ExistsAsGroup(HDFGroup) Then Return
                HDF5Storage.ReadEllipseFeatures(Me, hr, HDFGroup & "/Circles")
                Dim attributeTableGroup = HDFGroup & "/Attributes"
                ' The attribute table is optional; ellipses already read stay loaded when that
                ' dataset is absent.
                If Not hr.ExistsAsDataset(attributeTableGroup) Then Return
                ReadManagedColumns(hr, attributeTableGroup)
            End Using

        Catch ex As Exception
            ' Failures are reported through ErrorMessage instead of being thrown to the caller.
            ErrorMessage = "Could not load layer: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Save this layer to a HDF5 storage file.
    ''' </summary>
    ''' <returns>True if successful.</returns>
    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        If Not IsFeatureTableLoaded() Then Return False
        If String.IsNullOrEmpty(SourceFilename) Then Return False
        ' The adjusted name is kept in SourceFilename, so a layer saved as "circles" is written
        ' to, and later refers to, "circles.hdf".
        If Not SourceFilename.RoughlyEndsWith(".hdf") Then SourceFilename &= ".hdf"
        ' An empty layer with no file yet counts as saved, and no file is created.
        If FeatureCount() = 0 AndAlso Not SourceFileExists Then
            Return True
        End If
        Try
            Using hw As New H5Writer(SourceFilename)
                Dim ellipseDataGroup As String = HDFGroup & "/Circles"
                HDF5Storage.WriteEllipseFeatures(Me, hw, ellipseDataGroup)
                Dim attributeTableGroup As String = HDFGroup & "/Attributes"
                WriteManagedColumns(hw, attributeTableGroup)
                ' When the layer has been emptied but the file exists, the whole group written
                ' above is deleted, which removes the stored ellipses and attributes.
                If FeatureCount() = 0 Then
                    hw.Delete(HDFGroup)
                Else
                    hw.WriteAttribute(Of String)(HDFGroup, XMLTypeAttr, CircleType)
                End If
            End Using
        Catch ex As Exception
            ErrorMessage = "Could not save layer: " & ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Return MyBase.GetStaticPlotOptions
    End Function

    ''' <summary>
    ''' Indexes by feature ID, the same as calling Ellipse(fid).
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(index As Integer) As Ellipse
        Get
            Return Ellipse(index)
        End Get
    End Property

    Public Function Circles() As IEnumerable(Of Ellipse)
        Return FeaturesOfType(Of Ellipse)()
    End Function

    Public Overloads Function AddFeature(circ As Ellipse) As DataRow
        Return MyBase.AddFeature(circ)
    End Function

    Public Overloads Function Ellipse(fid As Integer) As Ellipse
        ' DirectCast raises InvalidCastException for a non-Ellipse feature; AvailableFeatureTypes
        ' offers only Ellipse.
        Return DirectCast(Feature(fid), Ellipse)
    End Function

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return {GetType(Ellipse)}.ToList
    End Function
    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EllipseFeatureEditor(Me)
    End Function

    Private Sub UnusedLoadSaveCompoundCircles()
    End Sub
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Deletions are excluded, and for every other change type each changed index rebuilds its
        ' bounding box centred on that ellipse's own Center.
        If args.ChangeType <> FeatureChangedType.FeatureDeleted Then
            'All other change types
            For Each idx In args.FeatureIndicesChanged
                Ellipse(idx).MakeModificationBoundingBox(Ellipse(idx).Center)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Both radius getters look the feature up through Ellipse(fid), so they carry the same cast
    ''' requirement.
    ''' </summary>
    Public Function GetRadiusX(fid As Integer) As Double
        Return Ellipse(fid).RadiusX
    End Function
    Public Function GetRadiusY(fid As Integer) As Double
        Return Ellipse(fid).RadiusY
    End Function

End Class
