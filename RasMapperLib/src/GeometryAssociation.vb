Imports System.IO
Imports H5Assist
Imports Utility
Imports Utility.Extensions
Imports Utility.Files

''' <summary>
''' Links a geometry to one external data file through a path stored relative to the folder given at
''' construction. It persists that link as HDF attributes named "&lt;AssociationName&gt; Filename",
''' "File Date", "Date Last Modified" and "Layername".
''' </summary>
Public Class GeometryAssociation

    Public Event AssociationChanged(before As Layer, after As Layer)

    Public Const sTerrainAssociationName As String = "Terrain"
    Public Const sTerrainFilename As String = "Terrain Filename"
    Public Const sTerrainFileDate As String = "Terrain File Date"
    Public Const sTerrainLayername As String = "Terrain Layername"

    Public Const sLandCoverAssociationName As String = "Land Cover"
    ''' <summary>
    ''' These match the names built by the attribute helpers below, for example "Land Cover
    ''' Filename".
    ''' </summary>
    Public Const sLandCoverFilename As String = sLandCoverAssociationName & " Filename"
    Public Const sLandCoverFileDate As String = sLandCoverAssociationName & " File Date"
    Public Const sLandCoverLayername As String = sLandCoverAssociationName & " Layername"

    Public Const sInfiltrationAssociationName As String = "Infiltration"
    Public Const sInfiltrationFilename As String = sInfiltrationAssociationName & " Filename"
    Public Const sInfiltrationFileDate As String = sInfiltrationAssociationName & " File Date"
    Public Const sInfiltrationLayername As String = sInfiltrationAssociationName & " Layername"

    Public Const sPercentImperviousAssociationName As String = "Percent Impervious"
    Public Const sSedimentSoilsAssociationName As String = "Sediment Bed Material"

    ''' <summary>
    ''' These are the known association prefixes that we have attributes stored in the HDF file for.
    ''' </summary>
    ''' <remarks>If you add an additional association here, you need to also add the association specific attributes
    ''' to HMS.Utilities.GeometryAssociation.DeleteAssociationAttributesFromLayer() because it deletes them manually for each known association type.</remarks>
    Public Shared ReadOnly AllKnownAssociationNames As String() = {sLandCoverAssociationName, sInfiltrationAssociationName, sPercentImperviousAssociationName, sSedimentSoilsAssociationName}

    Private ReadOnly _associationName As String
    Private ReadOnly _resolveLayer As Func(Of GeometryAssociation, Layer)
    Private ReadOnly _pathRelative As String
    Private _relativeFilename As String
    Private _layerName As String
    ''' <summary>
    ''' Keep track of the layer we have resolved for this association.
    ''' </summary>
    ''' <remarks>This is reset to Nothing when reading the file association, and if a new filename association is created that doesn't have a file.
    ''' Then it gets computed upon request.</remarks>
    Private _resolvedLayer As Layer
    ''' <summary>
    ''' If the FileDateString is set, we store it here (cleared when a new association is changed in).
    ''' </summary>
    Private _fileDateStringFromDisk As String
    ''' <summary>
    ''' If the Layer association happens to be set (no verification of file date).
    ''' </summary>
    Private _layerDateModStringFromDisk As String
    Public ReadOnly Property LayerName As String
        Get
            Return _layerName
        End Get
    End Property

    Public ReadOnly Property AssociationName As String
        Get
            Return _associationName
        End Get
    End Property
    ''' <summary>
    ''' If there is a file defined (or we can resolve one given the RelativeFilename and the project folder), this is it's FileDate property (LastWriteTime).
    ''' </summary>
    Public ReadOnly Property FileDate() As Date
        Get
            ' Returns Nothing (Date.MinValue) when no path can be formed or the file is missing.
            Dim filename As String = AbsoluteFilename
            If String.IsNullOrEmpty(filename) Then
                Return Nothing
            ElseIf Paths.FileExistsLong(filename) Then
                Return File.GetLastWriteTime(filename)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property FileDateString As String
        Get
            Dim dt As Date = FileDate
            ' A missing file gives "" rather than a formatted date, so SaveAssociation then skips
            ' the date attribute.
            If dt = Nothing Then Return ""
            Return Utility.DSS.ConvertToDSSDateTime(dt)
        End Get
    End Property

    Public ReadOnly Property RelativeFilename As String
        Get
            Return _relativeFilename
        End Get
    End Property

    Public ReadOnly Property AbsoluteFilename As String
        Get
            ' Both the relative name and the base path are required. If either is empty, the
            ' result is "".
            If String.IsNullOrEmpty(_relativeFilename) Then
                Return String.Empty
            ElseIf String.IsNullOrEmpty(_pathRelative) Then
                Return String.Empty
            End If
            Return Utilities.Path.MakeAbsolute(_relativeFilename, _pathRelative)
        End Get
    End Property

    Public ReadOnly Property SavedFileDateString() As String
        Get
            Return _fileDateStringFromDisk
        End Get
    End Property

    Public ReadOnly Property SavedLayerDateModifiedString() As String
        Get
            Return _layerDateModStringFromDisk
        End Get
    End Property

    Public ReadOnly Property Layer As Layer
        Get
            ' Only a non-Nothing result is cached, so a failed resolve is retried on every access.
            If _resolvedLayer IsNot Nothing Then Return _resolvedLayer
            ' This is always Nothing here because of the early return, so the event fires only
            ' when resolution succeeds, with before = Nothing.
            Dim oldResolvedLayer As Layer = _resolvedLayer
            _resolvedLayer = _resolveLayer?.Invoke(Me)
            ' If the _resolvedLayer is not nothing here, it could be because it was set
            ' by the _resolveLayer.Invoke call; otherwise, we set it here (by reading the file)
            ' Keep track of the layer name if the layer was able to be resolved. Otherwise don't overwrite a _layerName
            ' With a value read fromm the HDF file.
            If _resolvedLayer IsNot Nothing Then
                _layerName = _resolvedLayer.Name
            End If

            ' Raise an event that the association changed if we are replacing the layer
            If oldResolvedLayer IsNot Nothing OrElse _resolvedLayer IsNot Nothing Then
                RaiseEvent AssociationChanged(oldResolvedLayer, _resolvedLayer)
            End If
            Return _resolvedLayer
        End Get
    End Property

    Public ReadOnly Property HasAssociation As Boolean
        Get
            Return Not String.IsNullOrEmpty(_relativeFilename)
        End Get
    End Property

    Public Sub New(associationName As String, relativePathName As String, resolveLayer As Func(Of GeometryAssociation, Layer))
        _associationName = associationName
        _pathRelative = relativePathName
        _resolveLayer = resolveLayer
    End Sub
    Public Sub ChangeAssociation(newLayer As Layer)
        ' After this, SavedFileDateString no longer reflects what was read from disk.
        _fileDateStringFromDisk = "" 'We want to query the filedate from now on since we changed the filename)
        Dim prevLayer As Layer = _resolvedLayer
        If newLayer Is Nothing Then
            _relativeFilename = ""
            _layerName = ""
            _resolvedLayer = Nothing
        Else
            ' The path is stored relative to the base path, so moving the project folder together
            ' with its data keeps the link.
            _relativeFilename = Utilities.Path.MakeRelative(newLayer.SourceFilename, _pathRelative)
            _layerName = newLayer.Name
            _resolvedLayer = newLayer
        End If
        ' The event is raised even when newLayer is the layer already held.
        RaiseEvent AssociationChanged(prevLayer, _resolvedLayer)
    End Sub
    Public Sub SaveAssociation(hw As H5Writer, group As String)
        ' Without an association, all four attributes are removed so no stale link stays in the
        ' file.
        If Not HasAssociation Then
            DeleteAssociationAttributes(hw, group)
            Return
        End If
        ' The date is read from the file on disk at save time. Empty dates and names are not
        ' written, so an older attribute of that name is left in place.
        Dim filedate = FileDateString
        ' Reading Layer can resolve the layer and raise AssociationChanged during a save.
        Dim layerDate = Layer?.DateLastModifiedString
        hw.WriteAttribute(group, FileNameAttribute(_associationName), _relativeFilename)
        If Not String.IsNullOrEmpty(filedate) Then hw.WriteAttribute(group, FileDateModifiedAttribute(_associationName), filedate)
        If Not String.IsNullOrEmpty(layerDate) Then hw.WriteAttribute(group, LayerDateModifiedAttribute(_associationName), layerDate)
        If Not String.IsNullOrEmpty(_layerName) Then hw.WriteAttribute(group, LayerNameAttribute(_associationName), _layerName)
    End Sub
    Public Sub LoadAssociation(hr As H5Reader, group As String, Optional ensureIsHDF5Filename As Boolean = True)
        _resolvedLayer = Nothing
        hr.TryReadAttributeScalar(group, FileNameAttribute(_associationName), _relativeFilename)
        ' Extensions other than .hdf or .h5 are replaced, for example "landcover.tif" becomes
        ' "landcover.hdf".
        If ensureIsHDF5Filename Then _relativeFilename = EnsureHDFFilename(_relativeFilename)
        hr.TryReadAttributeScalar(group, FileDateModifiedAttribute(_associationName), _fileDateStringFromDisk)
        hr.TryReadAttributeScalar(group, LayerDateModifiedAttribute(_associationName), _layerDateModStringFromDisk)
        hr.TryReadAttributeScalar(group, LayerNameAttribute(_associationName), _layerName)
    End Sub
    Public Sub LoadAssociation(hr As H5Reader, group As String, filenameModifier As Func(Of String, String))
        _resolvedLayer = Nothing
        hr.TryReadAttributeScalar(group, FileNameAttribute(_associationName), _relativeFilename)
        ' The modifier is applied only to a non-empty name.
        If Not String.IsNullOrEmpty(_relativeFilename) Then _relativeFilename = filenameModifier.Invoke(_relativeFilename)
        hr.TryReadAttributeScalar(group, FileDateModifiedAttribute(_associationName), _fileDateStringFromDisk)
        hr.TryReadAttributeScalar(group, LayerDateModifiedAttribute(_associationName), _layerDateModStringFromDisk)
        hr.TryReadAttributeScalar(group, LayerNameAttribute(_associationName), _layerName)
    End Sub
    Private Function EnsureHDFFilename(fn As String) As String
        If String.IsNullOrEmpty(fn) Then Return fn
        If fn.RoughlyEndsWith(".hdf") OrElse fn.RoughlyEndsWith(".h5") Then Return fn
        Return Path.ChangeExtension(fn, "hdf")
    End Function
    Public Sub DeleteAssociationAttributes(hw As H5Writer, group As String)
        hw.DeleteAttribute(group, FileNameAttribute(_associationName))
        hw.DeleteAttribute(group, FileDateModifiedAttribute(_associationName))
        hw.DeleteAttribute(group, LayerDateModifiedAttribute(_associationName))
        hw.DeleteAttribute(group, LayerNameAttribute(_associationName))
    End Sub

    ''' <summary>
    ''' Updates the relative paths for all of the associations, given the set of association names.
    ''' </summary>
    ''' <param name="hw">The H5 (which contains the existing associations) as well as the Filename where we are writing paths to.</param>
    ''' <param name="prevFilename">The Layer's SourceFilename that contains the original associations (used so we know how to compute the absolute filename).</param>
    ''' <param name="groupname">The group to read/write the associations from/to</param>
    ''' <param name="associationNames">The names of associations that have filenames we need to update (if they exist).</param>
    Public Shared Sub UpdateAssociations(hw As H5Writer, prevFilename As String, groupname As String, associationNames As IList(Of String))
        ' A null or empty list leaves the file unchanged.
        If Not associationNames.IsNullOrEmpty Then
            Dim newBaseFilename As String = hw.Filename
            For Each associationName As String In associationNames
                Dim assocAttr = FileNameAttribute(associationName)
                Dim assocFilename = hw.TryReadStringAttributeScalar(groupname, assocAttr, "")
                If Not String.IsNullOrEmpty(assocFilename) Then
                    ' The stored path is made absolute against the old file, then re-expressed
                    ' relative to the file being written, so it still points to the same data file
                    ' after a save-as.
                    assocFilename = Utilities.Path.MakeRelative(Utilities.Path.MakeAbsolute(assocFilename, prevFilename), newBaseFilename)
                    hw.WriteAttribute(groupname, assocAttr, assocFilename)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' These four name formats must stay in step with the public constants above and with the saved
    ''' files. "Date Last Modified" has no public constant.
    ''' </summary>
    Private Shared Function FileNameAttribute(prefix As String) As String
        Return $"{prefix} Filename"
    End Function
    Private Shared Function FileDateModifiedAttribute(prefix As String) As String
        Return $"{prefix} File Date"
    End Function
    Private Shared Function LayerDateModifiedAttribute(prefix As String) As String
        Return $"{prefix} Date Last Modified"
    End Function
    Private Shared Function LayerNameAttribute(prefix As String) As String
        Return $"{prefix} Layername"
    End Function
End Class
