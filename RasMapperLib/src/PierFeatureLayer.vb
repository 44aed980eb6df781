' Stores pier features in an HDF file and answers geometry questions about each pier.
' LoadFeatureTable reads the features under HDFGroup through HDF5Storage, then the managed columns
' under HDFGroup & "/Attributes". SaveFeatureTableInternal writes both back to the same paths. The
' per-pier getters all fetch the feature through Pier(fid) and return 0 or Nothing when the
' queried part is absent.
Imports Utility.Extensions

Public Class PierFeatureLayer
    Inherits AffineFeatureLayer
    Public Const PierType As String = "Pier"
    Public Overridable ReadOnly Property HDFGroup As String = "/Piers"
    ''' <summary>
    ''' Built from HDFGroup, so a subclass that overrides HDFGroup also moves the dataset and the
    ''' attribute path; with the defaults it is "/Piers/Piers".
    ''' </summary>
    Public Overridable ReadOnly Property HDFDataset As String
        Get
            Return HDFGroup & "/Piers"
        End Get
    End Property
    Public Overrides ReadOnly Property CanExportAsShapefile As Boolean = False
    Public Overrides ReadOnly Property UsesBrush As Boolean = True
    Public Overrides Property SimpleFeatureTypeName As String = PierType
    Public Sub New()
        MyBase.New("Pier Layer")
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    Public Sub New(name As String, useFeatureTable As DataTable)
        MyBase.New(name, useFeatureTable)
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' With no filename or no file on disk, the table stays empty and no error is set.
        If String.IsNullOrEmpty(SourceFilename) OrElse Not SourceFileExists Then
            Return
        End If
        Try
            Using hr = New H5Assist.H5Reader(SourceFilename)
                ' A file without the pier group counts as having no piers. Attributes are read
                ' only after the features, and only if their dataset exists.
                If Not hr.ExistsAsGroup(HDFGroup) Then
                    Return
                End If
                HDF5Storage.ReadPierFeatures(Me, hr, HDFDataset)
                Dim attributePath = HDFGroup & "/Attributes"
                If Not hr.ExistsAsDataset(attributePath) Then Return
                ReadManagedColumns(hr, attributePath)
            End Using
        Catch ex As Exception
            ' Load failures are caught and reported through ErrorMessage, not rethrown, so the
            ' layer may end up partly loaded.
            ErrorMessage = "Could not load layer: " & ex.Message
        End Try
    End Sub

    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        If Not IsFeatureTableLoaded() Then
            Return False
        End If
        If String.IsNullOrEmpty(Me.SourceFilename) Then Return False
        ' The ".hdf" extension is appended to SourceFilename itself, so the layer keeps the
        ' adjusted name after the save.
        If Not Me.SourceFilename.RoughlyEndsWith(".hdf") Then Me.SourceFilename &= ".hdf"
        ' An empty layer with no existing file returns True without creating a file.
        If Me.FeatureCount = 0 AndAlso Not Me.SourceFileExists Then Return True

        Try
            Using wri = New H5Assist.H5Writer(Me.SourceFilename)
                HDF5Storage.WritePierFeatures(Me, wri, HDFDataset)
                Dim attributePath = HDFGroup & "/Attributes"
                WriteManagedColumns(wri, attributePath)
                ' When every pier has been removed, the group is deleted after writing so no empty
                ' group is left. Otherwise the group is tagged with XMLTypeAttr = "Pier".
                If Me.FeatureCount() = 0 Then
                    wri.Delete(HDFGroup)
                Else
                    wri.WriteAttribute(HDFGroup, XMLTypeAttr, PierType)
                End If
            End Using
        Catch ex As Exception
            ErrorMessage = "Could not save layer: " & ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Return MyBase.GetStaticPlotOptions()
    End Function

    Default Public ReadOnly Property Item(index As Integer) As Pier
        Get
            Return Me.Pier(index)
        End Get
    End Property

    ''' <summary>
    ''' Width is taken from the body first, then the top cap, then the bottom cap, and is 0 when
    ''' none exist. An ellipse cap gives its full width from the radius, e.g. RadiusX 1.5 returns 3.
    ''' A cap that is neither ellipse nor triangle throws.
    ''' </summary>
    Public Function GetWidth(fid As Integer) As Double
        If Pier(fid).Body IsNot Nothing Then
            Return Pier(fid).Body.Width
        ElseIf Pier(fid).TopCap IsNot Nothing Then
            ' Top Face is wider than bottom face otherwise not modeled.
            If TypeOf Pier(fid).TopCap Is Ellipse Then
                Return DirectCast(Pier(fid).TopCap, Ellipse).RadiusX * 2
            ElseIf TypeOf Pier(fid).TopCap Is Triangle Then
                Return DirectCast(Pier(fid).TopCap, Triangle).Width
            Else
                Throw New NotImplementedException("Unsupported type for top cap")
            End If
        ElseIf Pier(fid).BottomCap IsNot Nothing Then
            If TypeOf Pier(fid).BottomCap Is Ellipse Then
                Return DirectCast(Pier(fid).BottomCap, Ellipse).RadiusX * 2
            ElseIf TypeOf Pier(fid).BottomCap Is Triangle Then
                Return DirectCast(Pier(fid).BottomCap, Triangle).Width
            Else
                Throw New NotImplementedException("Unsupported type for bottom cap")
            End If
        Else
            Return 0

        End If
    End Function

    Public Function GetBodyHeight(fid As Integer) As Double
        If Pier(fid).Body IsNot Nothing Then
            Return Pier(fid).Body.Height
        Else
            Return 0
        End If
    End Function

    Public Function GetTopCapType(fid As Integer) As Type
        If Pier(fid).TopCap IsNot Nothing Then
            Return Pier(fid).TopCap.GetType
        Else
            Return Nothing
        End If
    End Function

    Public Function GetBotCapType(fid As Integer) As Type
        If Pier(fid).BottomCap IsNot Nothing Then
            Return Pier(fid).BottomCap.GetType
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A triangle cap reports half its height so it matches an ellipse's RadiusY, e.g. height 4
    ''' returns 2. No top cap returns 0.
    ''' </summary>
    Public Function GetTopCapRadiusY(fid As Integer) As Double
        If Pier(fid).TopCap IsNot Nothing Then
            If TypeOf Pier(fid).TopCap Is Ellipse Then
                Return DirectCast(Pier(fid).TopCap, Ellipse).RadiusY
            ElseIf TypeOf Pier(fid).TopCap Is Triangle Then
                Return DirectCast(Pier(fid).TopCap, Triangle).Height / 2
            Else
                Throw New NotImplementedException("Unsupported type for top cap")
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Same rules as GetTopCapRadiusY, applied to the bottom cap.
    ''' </summary>
    Public Function GetBottomCapRadiusY(fid As Integer) As Double
        If Pier(fid).BottomCap IsNot Nothing Then
            If TypeOf Pier(fid).BottomCap Is Ellipse Then
                Return DirectCast(Pier(fid).BottomCap, Ellipse).RadiusY
            ElseIf TypeOf Pier(fid).BottomCap Is Triangle Then
                Return DirectCast(Pier(fid).BottomCap, Triangle).Height / 2
            Else
                Throw New NotImplementedException("Unsupported type for bottom cap")
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Shadows the base AddFeature to accept only Pier objects and returns the base method's
    ''' DataRow.
    ''' </summary>
    Public Shadows Function AddFeature(pierFeature As Pier) As DataRow
        Return MyBase.AddFeature(pierFeature)
    End Function

    ''' <summary>
    ''' Every getter goes through this cast; a feature that is not a Pier makes CType throw
    ''' InvalidCastException.
    ''' </summary>
    Public Function Pier(fid As Integer) As Pier
        Return CType(Me.Feature(fid), Pier)
    End Function

    ''' <summary>
    ''' Only RectangleFeature is offered as a type for new features.
    ''' </summary>
    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return {GetType(RectangleFeature)}.ToList
    End Function

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New EditLayers.PierFeatureEditor(Me)
    End Function

    Public Iterator Function Piers() As IEnumerable(Of Pier)
        ' The loop bound is evaluated once when iteration begins, so features added during
        ' enumeration are not yielded.
        For fid = 0 To Me.FeatureCount - 1
            Yield Me.Pier(fid)
        Next
    End Function

End Class
