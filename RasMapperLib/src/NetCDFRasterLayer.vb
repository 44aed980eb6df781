' Displays one time step of a gridded NetCDF variable as a map layer, reading the file through an
' HDF5 reader. NetCDFDescription opens the file once and checks for root datasets x, y, z and
' time. It turns the time values, in minutes from the epoch, into dates whose text becomes the
' profile names, and picks the first three-dimensional dataset as the variable. It also stores
' delegates that re-read coordinates and data from whatever open reader is passed in later. The
' layer builds that description on first use through EnsureFileInfo, and _currentIndex selects the
' time step, with -1 meaning nothing is plotted. PlotLayer opens a reader, takes the selected
' slice with fill, scale and offset applied, and flattens it row by row into a single-precision
' grid.
Imports Geospatial.Core
Imports Geospatial.GDALAssist
Imports Geospatial.IO
Imports H5Assist
Imports Utility.Extensions
Imports Utility.Files

''' <summary>
''' A raster layer class to display the value of a variable over time from a NetCDF file
''' </summary>
''' <remarks></remarks>
Public Class NetCDFRasterLayer
    Inherits InterpolatedLayer
    Implements IAnimatingLayer

    ''' <summary>
    ''' Index into the description's DateTimes. -1 is the only sentinel, tested by IsNullProfile and
    ''' IsProfile, and it is restored by UnloadFileInfo and by each of the profile-setting methods.
    ''' </summary>
    Private _currentIndex As Integer = -1

    ''' <summary>
    ''' This is the list of available rasters within the HDF file
    ''' </summary>
    ''' <remarks>The indices will correspond to what we set up for the AvailableProfiles, also</remarks>
    Private _layers As System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' None of these four flags is assigned anywhere in this class after its initializer, so the
    ''' properties below always report these starting values.
    ''' </summary>
    Private _CanProvideMinMax As Boolean = False
    Private _CanAnimate As Boolean = True
    Private _IsMinProfile As Boolean = False
    Private _IsMaxProfile As Boolean = False

    ''' <summary>
    ''' Created on first need by EnsureFileInfo and reused after that; UnloadFileInfo leaves it in
    ''' place.
    ''' </summary>
    Private _fileDesc As NetCDFDescription


#Region "Animating Layer Members"

    ''' <summary>
    ''' Whether or not this Layer can provide Min and Max values
    ''' </summary>
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property

    ''' <summary>
    ''' Whether or not this Layer can Animate
    ''' </summary>
    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property

    ''' <summary>
    ''' Whether or not the current Profile is a Min profile
    ''' </summary>
    Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _IsMinProfile
        End Get
    End Property

    ''' <summary>
    ''' Whether or not the current Profile is a Max profile
    ''' </summary>
    Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _IsMaxProfile
        End Get
    End Property

    ''' <summary>
    ''' Whether or not the current Profile is null (nothing is plotted)
    ''' </summary>
    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return _currentIndex = -1
        End Get
    End Property

    ''' <summary>
    ''' Whether or not the current Profile is an actual Profile (not Min, Max or Null)
    ''' </summary>
    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            Return _currentIndex <> -1
        End Get
    End Property

    ''' <summary>
    ''' Index of the currently plotted Profile
    ''' </summary>
    Public Property CurrentProfileIndex As Integer
        Get
            Return _currentIndex
        End Get
        Set(value As Integer)
            _currentIndex = value
        End Set
    End Property

    ''' <summary>
    ''' The name of the current Profile
    ''' </summary>
    Public ReadOnly Property CurrentProfileName As String
        Get
            EnsureFileInfo()
            ' Returns "None" when nothing is selected, when loading failed or stopped before the
            ' times were read (DateTimes is Nothing), or when the index is past the last step;
            ' with 24 time steps, index 24 gives "None".
            If CurrentProfileIndex = -1 OrElse _fileDesc.DateTimes Is Nothing OrElse CurrentProfileIndex >= _fileDesc.DateTimes.Count Then
                Return "None"
            Else
                ' The list is rebuilt from DateTimes in the same order, so the index lines up with
                ' the time array.
                Return AvailableProfiles(CurrentProfileIndex)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The names of all Profiles in this Layer
    ''' </summary>
    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            EnsureFileInfo()
            ' An empty list, rather than Nothing, when the file is missing, lacks a required
            ' dataset or failed while loading.
            If _fileDesc.DateTimes Is Nothing Then Return New List(Of String)
            ' Each name is the Date's default ToString, so its text follows the current culture.
            Return _fileDesc.DateTimes.Select(Function(dt) dt.ToString()).ToList()
        End Get
    End Property

#End Region

    Public Sub New()
        MyBase.New("NetCDF Layer")
    End Sub

    ''' <summary>
    ''' Creates an instance of this Layer
    ''' </summary>
    ''' <param name="filename">The name of the NetCDF data file</param>
    Public Sub New(filename As String)
        MyBase.New("NetCDF Layer", filename)
    End Sub

    ''' <summary>
    ''' Creates an instance of this Layer
    ''' </summary>
    ''' <param name="layername"></param>
    ''' <param name="filename">The name of the NetCDF data file</param>
    Public Sub New(layername As String, filename As String)
        MyBase.New(layername, filename)
    End Sub

    ''' <summary>
    ''' All file reading happens in the NetCDFDescription constructor, so the first caller pays for
    ''' the disk access and later calls do nothing.
    ''' </summary>
    Private Sub EnsureFileInfo()
        If _fileDesc Is Nothing Then
            _fileDesc = New NetCDFDescription(SourceFilename)
        End If
    End Sub

    ''' <summary>
    ''' Resets the selection to no profile and drops the cached layer list and the plotted values
    ''' held in the base class.
    ''' </summary>
    Private Sub UnloadFileInfo()
        _currentIndex = -1
        _layers = Nothing
        _currentPlottedValues = Nothing
    End Sub

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        MyBase.PlotLayer(plot, g)
        EnsureFileInfo()
        ' GetRawDataAsDouble is assigned only when the file has all four required datasets and a
        ' 3D variable, so incomplete files are drawn by the base class alone.
        If IsProfile() AndAlso _fileDesc.GetRawDataAsDouble IsNot Nothing Then
            Using gdal As New GDALRaster(SourceFilename)
            End Using
            ' A new reader is opened here because the reader used during loading has already been
            ' disposed; the description's delegates take this one as an argument.
            Using h5r As New H5Assist.H5Reader(SourceFilename)
                Dim x() As Double = _fileDesc.GetXLocations(h5r)
                Dim y() As Double = _fileDesc.GetYLocations(h5r)
                Dim z(,) As Double = _fileDesc.GetZLocations(h5r)
                ' Reads the whole 3D dataset and returns the slice for _currentIndex as rows by
                ' columns, already unpacked.
                Dim raw(,) As Double = _fileDesc.GetTransformedData(h5r, _currentIndex)
                Dim minx As Double = x(0)
                Dim miny As Double = y(0)
                ' Cell size comes from the first two x coordinates and is used for both
                ' directions, so at least two x values are needed; x = {100, 130, ...} gives dx =
                ' 30.
                Dim dx As Double = x(1) - x(0)
                ' raw.Length is rows times columns, so there is one Single per cell.
                Dim values(raw.Length - 1) As Single
                For i = 0 To raw.GetLength(0) - 1
                    For j = 0 To raw.GetLength(1) - 1
                        ' Row-major flattening: in a slice of 3 rows by 4 columns, cell (1, 2)
                        ' lands at 1 * 4 + 2 = 6. Each Double is narrowed to Single.
                        values(i * raw.GetLength(1) + j) = raw(i, j)
                    Next
                Next

                ' Origin is the first x and first y; the row count comes from y and the column
                ' count from x, which matches raw only when the variable is stored as time, y, x.
                Dim raster As New RasterM(New PointM(minx, miny), y.Length, x.Length, dx)

                ' WKT holds the crs_wkt attribute of the crs dataset and is Nothing when either is
                ' absent.
                If Not String.IsNullOrEmpty(_fileDesc.WKT) Then
                    Dim projection As New WKTProjection(_fileDesc.WKT)
                End If
            End Using
        End If
    End Sub

    Public Overrides Function Resample(raster As RasterM, ByRef values() As Single) As Boolean
        Return MyBase.Resample(raster, values)
    End Function

    ''' <summary>
    ''' Any call clears the selection to -1, whatever profile text is passed.
    ''' </summary>
    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        _currentIndex = -1
    End Sub

    ''' <summary>
    ''' Clears the selection exactly as TrySetProfile does.
    ''' </summary>
    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile

        _currentIndex = -1

    End Sub

    ''' <summary>
    ''' Clears the selection exactly as TrySetProfile does.
    ''' </summary>
    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile

        _currentIndex = -1

    End Sub

End Class

''' <summary>
''' Stores small metadata from the file and keeps delegates for the large arrays, so coordinates and
''' data are read again from a supplied reader on every call.
''' </summary>
Public Class NetCDFDescription
    Public SourceFilename As String
    ''' <summary>
    ''' Raw time values, read as minutes since midnight at the start of the epoch year in
    ''' LoadFileInfo.
    ''' </summary>
    Public TimeInMinutes() As Double
    Public DateTimes() As Date
    ''' <summary>
    ''' Text of the chosen variable's shape, for example "24 x 180 x 360".
    ''' </summary>
    Public Dimensions As String
    Public DataType As String
    Public GetXLocations As Func(Of H5Reader, Double())
    Public GetYLocations As Func(Of H5Reader, Double())
    Public GetZLocations As Func(Of H5Reader, Double(,))
    Public GetRawDataAsDouble As Func(Of H5Reader, Double(,,))
    ''' <summary>
    ''' NaN marks a value the file did not supply. If no 3D variable was found these three fields
    ''' stay at 0, but then GetRawDataAsDouble is Nothing and they are never applied.
    ''' </summary>
    Public NoData As Double
    Public Offset As Double
    Public ScaleFactor As Double
    Public TransformedData As List(Of Double(,))
    Public WKT As String
    ''' <summary>
    ''' Attribute sets keyed "X", "Y", "Z", "Time", the chosen variable's name and, when present,
    ''' "Spatial Reference System".
    ''' </summary>
    Public Attributes As Dictionary(Of String, Dictionary(Of String, Object))

    ''' <summary>
    ''' All loading runs here. When loading fails or stops early, the fields set so far keep their
    ''' values and the rest stay at their defaults.
    ''' </summary>
    Public Sub New(filename As String)
        Me.SourceFilename = filename
        LoadFileInfo()
    End Sub

    Private Sub LoadFileInfo()
        ' A missing file returns quietly and leaves DateTimes Nothing, which the layer reports as
        ' having no profiles.
        If String.IsNullOrEmpty(SourceFilename) OrElse Not Global.Utility.Files.Paths.FileExistsLong(SourceFilename) Then Exit Sub
        Try
            Using h5r As New H5Reader(SourceFilename)
                Dim dsets As List(Of String) = h5r.GetDatasetNames("/")
                ' Each of the four datasets is required; if any is missing, loading stops before
                ' the times are read.
                If Not dsets.Contains("x") Then Exit Sub
                If Not dsets.Contains("y") Then Exit Sub
                If Not dsets.Contains("z") Then Exit Sub
                If Not dsets.Contains("time") Then Exit Sub

                'Load the X values
                Me.GetXLocations = Function(h5rRuntime)
                                       Dim x() As Double = Nothing
                                       h5rRuntime.ReadDataset("/x", x)
                                       Return x
                                   End Function

                'Load the Y values
                Me.GetYLocations = Function(h5rRuntime)
                                       Dim y() As Double = Nothing
                                       h5rRuntime.ReadDataset("/y", y)
                                       Return y
                                   End Function

                Me.GetZLocations = Function(h5rRuntime)
                                       Dim z(,) As Double = Nothing
                                       h5rRuntime.ReadDataset("/z", z)
                                       Return z
                                   End Function

                'Load the times 'in MINUTES (not days)
                h5r.ReadDataset("/time", Me.TimeInMinutes)
                ReDim DateTimes(Me.TimeInMinutes.Length - 1)

                'Build the list of available profiles - based on the time stamps
                Dim ts As New Date(1970, 1, 1, 0, 0, 0)
                For i = 0 To Me.TimeInMinutes.Length - 1
                    DateTimes(i) = ts.AddMinutes(TimeInMinutes(i))
                Next

                'Create a dictionary pairing available attributes to datasets
                Attributes = New Dictionary(Of String, Dictionary(Of String, Object))
                Attributes.Add("X", h5r.ReadAllAttributes("/x"))
                Attributes.Add("Y", h5r.ReadAllAttributes("/y"))
                Attributes.Add("Z", h5r.ReadAllAttributes("/z"))
                Attributes.Add("Time", h5r.ReadAllAttributes("/time"))

                'Get dataset values and their attributes
                For Each dset In h5r.GetDatasetNames("/")
                    ' Only the first 3D dataset in the returned name order is used, because of the
                    ' Exit For below; later 3D datasets are ignored.
                    If h5r.GetDatasetNDims(dset) = 3 Then
                        'Look for a variable that is 3D
                        Dim dims() = h5r.GetDatasetDimensions(dset)
                        Me.Dimensions = ""
                        ' Joins the sizes with " x " except after the last one; dims {24, 180,
                        ' 360} give "24 x 180 x 360".
                        For i = 0 To dims.Length - 1
                            If (i = dims.Length - 1) Then
                                Me.Dimensions &= dims(i).ToString()
                            Else
                                Me.Dimensions &= dims(i).ToString() & " x "
                            End If
                        Next i

                        ' Sets Offset, ScaleFactor and NoData, each NaN when its attribute is
                        ' absent or unreadable.
                        TryParseMetadata(h5r, dset, Me.Offset, Me.ScaleFactor, Me.NoData)
                        ' The delegate captures the chosen dataset name and reads the full array
                        ' each time it is invoked.
                        Me.GetRawDataAsDouble = Function(runtimeH5Reader) TryReadAsDouble(runtimeH5Reader, dset)
                        Attributes.Add(dset, h5r.ReadAllAttributes(dset))

                        ' This DataType is for display; TryReadAsDouble sets it again on every
                        ' read.
                        Dim typ = h5r.GetDatasetType(dset)
                        If (typ Is GetType(System.Single)) Then
                            Me.DataType = "Single"
                        ElseIf (typ Is GetType(System.Byte)) Then
                            Me.DataType = "Byte"
                        ElseIf (typ Is GetType(System.Int16)) Then
                            Me.DataType = "Short"
                        ElseIf (typ Is GetType(System.Int32)) Then
                            Me.DataType = "Integer"
                        ElseIf (typ Is GetType(System.Int64)) Then
                            Me.DataType = "Long"
                        ElseIf (typ Is GetType(System.Double)) Then
                            Me.DataType = "Double"
                        Else
                            Me.DataType = "Unknown"
                        End If

                        Exit For
                    End If
                Next

                ' Without a crs dataset loading ends here with WKT Nothing, but everything above
                ' is already usable.
                If Not dsets.Contains("crs") Then Exit Sub

                'Look for and extract coordinate reference data
                Dim d = h5r.ReadAllAttributes("/crs")
                Attributes.Add("Spatial Reference System", d)

                Dim wktValue As Object = Nothing
                ' TryGetValue leaves wktValue Nothing when the key is absent.
                d.TryGetValue("crs_wkt", wktValue)
                If wktValue Is Nothing Then
                    Me.WKT = Nothing
                Else
                    Me.WKT = wktValue.ToString()
                End If
            End Using
        Catch ex As Exception
            'Ignore here
        End Try
    End Sub

    ''' <summary>
    ''' Each of the three attributes is parsed in its own Try, so a bad value in one leaves the
    ''' others intact. Array values use their first element, and string values are skipped, which
    ''' leaves the target at NaN.
    ''' </summary>
    Private Sub TryParseMetadata(h5r As H5Reader, dset As String, ByRef offset As Double, ByRef scaleFactor As Double, ByRef noData As Double)

        offset = Double.NaN
        scaleFactor = Double.NaN
        noData = Double.NaN

        h5r.GetDatasetDimensions(dset)

        'Get each dset of metadata
        Dim var = h5r.ReadAllAttributes(dset)
        For Each attr As KeyValuePair(Of String, Object) In var
            Try
                If attr.Key.RoughlyEquals("add_offset") Then
                    Dim value = attr.Value
                    ' Attributes often arrive as one-element arrays; only the first element is
                    ' kept.
                    If TypeOf (value) Is Array Then
                        value = (TryCast(value, Array)).GetValue(0)
                    End If
                    ' A string value cannot go through CDbl here, so the loop moves on to the next
                    ' attribute.
                    If TypeOf (value) Is String Then
                        Continue For
                    End If
                    offset = CDbl(value)
                End If
            Catch ex As Exception
                offset = Double.NaN
            End Try
            Try
                If attr.Key.RoughlyEquals("_FillValue") Then
                    Dim value = attr.Value
                    If TypeOf (value) Is Array Then
                        value = (TryCast(value, Array)).GetValue(0)
                    End If
                    If TypeOf (value) Is String Then
                        Continue For
                    End If
                    noData = CDbl(value)
                End If
            Catch ex As Exception
                noData = Double.NaN
            End Try
            Try
                If attr.Key.RoughlyEquals("scale_factor") Then
                    Dim value = attr.Value
                    If TypeOf (value) Is Array Then
                        value = (TryCast(value, Array)).GetValue(0)
                    End If
                    If TypeOf (value) Is String Then
                        Continue For
                    End If
                    scaleFactor = CDbl(value)
                End If
            Catch ex As Exception
                scaleFactor = Double.NaN
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing unless the dataset has rank 3. It also re-reads the three unpacking
    ''' attributes without unwrapping arrays, so when CDbl fails the exception is swallowed and the
    ''' value from TryParseMetadata stays.
    ''' </summary>
    Private Function TryReadAsDouble(h5r As H5Reader, dset As String) As Double(,,)
        Dim dimensions = h5r.GetDatasetDimensions(dset)
        If dimensions.Length <> 3 Then Return Nothing

        Dim attr = h5r.ReadAllAttributes(dset)
        For Each attrib As KeyValuePair(Of String, Object) In attr
            Try
                If attrib.Key.RoughlyEquals("add_offset") Then
                    Me.Offset = CDbl(attrib.Value)
                End If
            Catch ex As Exception
                'Ignore any errors when setting the offset
            End Try
            Try
                If attrib.Key.RoughlyEquals("_FillValue") Then
                    Me.NoData = CDbl(attrib.Value)
                End If
            Catch ex As Exception
                'Ignore any errors when setting the NoData
            End Try
            Try
                If attrib.Key.RoughlyEquals("scale_factor") Then
                    Me.ScaleFactor = CDbl(attrib.Value)
                End If
            Catch ex As Exception
                'Ignore any errors when setting the ScaleFactor
            End Try
        Next

        'Read in values
        Dim result(dimensions(0) - 1, dimensions(1) - 1, dimensions(2) - 1) As Double
        Dim typ = h5r.GetDatasetType(dset)
        ' Every branch widens values to Double; Int64 values above 2^53 lose precision.
        If (typ = GetType(System.Single)) Then
            Me.DataType = "Single"
            Dim vals(,,) As Single = Nothing
            h5r.ReadDataset(dset, vals)
            For i = 0 To vals.GetLength(0) - 1
                For j = 0 To vals.GetLength(1) - 1
                    For k = 0 To vals.GetLength(2) - 1
                        result(i, j, k) = vals(i, j, k)
                    Next
                Next
            Next
        ElseIf (typ Is GetType(System.Byte)) Then
            Me.DataType = "Byte"
            Dim vals(,,) As Byte = Nothing
            h5r.ReadDataset(dset, vals)
            For i = 0 To vals.GetLength(0) - 1
                For j = 0 To vals.GetLength(1) - 1
                    For k = 0 To vals.GetLength(2) - 1
                        result(i, j, k) = vals(i, j, k)
                    Next
                Next
            Next
        ElseIf (typ Is GetType(System.Int16)) Then
            Me.DataType = "Short"
            Dim vals(,,) As Int16 = Nothing
            h5r.ReadDataset(dset, vals)
            For i = 0 To vals.GetLength(0) - 1
                For j = 0 To vals.GetLength(1) - 1
                    For k = 0 To vals.GetLength(2) - 1
                        result(i, j, k) = vals(i, j, k)
                    Next
                Next
            Next
        ElseIf (typ Is GetType(System.Int32)) Then
            Me.DataType = "Integer"
            Dim vals(,,) As Int32 = Nothing
            h5r.ReadDataset(dset, vals)
            For i = 0 To vals.GetLength(0) - 1
                For j = 0 To vals.GetLength(1) - 1
                    For k = 0 To vals.GetLength(2) - 1
                        result(i, j, k) = vals(i, j, k)
                    Next
                Next
            Next
        ElseIf (typ Is GetType(System.Int64)) Then
            Me.DataType = "Long"
            Dim vals(,,) As Int64 = Nothing
            h5r.ReadDataset(dset, vals)
            For i = 0 To vals.GetLength(0) - 1
                For j = 0 To vals.GetLength(1) - 1
                    For k = 0 To vals.GetLength(2) - 1
                        result(i, j, k) = vals(i, j, k)
                    Next
                Next
            Next
        ElseIf (typ Is GetType(System.Double)) Then
            Me.DataType = "Double"
            ' Double data is read straight into result with no copy loop.
            h5r.ReadDataset(dset, result)
        Else
            ' For any other element type the array is returned with the right shape but every cell
            ' at zero.
            Me.DataType = "Unknown"
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads the full 3D array through the stored delegate on every call. pfIdx must lie within the
    ''' first dimension, and the result is Nothing when no variable was found.
    ''' </summary>
    Public Function GetTransformedData(h5r As H5Reader, pfIdx As Integer) As Double(,)
        Dim raw = If(Me.GetRawDataAsDouble Is Nothing, Nothing, Me.GetRawDataAsDouble(h5r))
        If raw Is Nothing Then Return Nothing
        ' The slice keeps the second and third dimensions as rows and columns.
        Dim result(raw.GetLength(1) - 1, raw.GetLength(2) - 1) As Double

        'Extract the correct profile that we should be viewing
        For i = 0 To raw.GetLength(1) - 1
            For j = 0 To raw.GetLength(2) - 1
                result(i, j) = raw(pfIdx, i, j)
            Next
        Next

        Dim hasNoData = Not Double.IsNaN(Me.NoData)
        Dim hasOffset = Not Double.IsNaN(Me.Offset)
        Dim hasScaleFactor = Not Double.IsNaN(Me.ScaleFactor)
        ' With no fill value, scale or offset known, the slice is returned unchanged.
        If (Double.IsNaN(Me.NoData) AndAlso Double.IsNaN(Me.Offset) AndAlso Double.IsNaN(Me.ScaleFactor)) Then
            'Just use raw values, there's no need to modify anything
            Return result
        Else
            For i = 0 To raw.GetLength(1) - 1
                For j = 0 To raw.GetLength(2) - 1
                    Dim value = result(i, j)
                    ' Fill cells are left untouched so they still equal NoData after unpacking.
                    ' With NoData -9999, scale 0.01 and offset 5, a raw 1200 becomes 17 and a raw
                    ' -9999 stays -9999.
                    If hasNoData AndAlso value = Me.NoData Then Continue For
                    ' Scale is applied before offset, giving raw * scale + offset; a missing
                    ' factor or offset is skipped rather than treated as 1 or 0.
                    If hasScaleFactor Then value *= Me.ScaleFactor
                    If hasOffset Then value += Me.Offset
                    result(i, j) = value
                Next
            Next
        End If

        Return result
    End Function


End Class
