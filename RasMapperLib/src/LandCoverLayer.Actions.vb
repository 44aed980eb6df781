' Saves the layer's display settings to the project XML and restores them. It also loads the
' classification, parameter tables, properties and virtual dependency list from the layer's HDF
' file. Loading metadata first turns the source path into an HDF name and makes sure a discrete
' color map exists. It then calls the HDF reader, which picks the version 1 or version 2 parser
' from the file's major version. The version 2 parser fills the shared fields
' _baseRasterClassification, _baseParameters, _properties, _landCoverType and the dependency
' arrays that the other partial files read. A read failure ends up in ErrorMessage instead of
' being thrown.
Imports System.Xml
Imports System.Windows.Forms
Imports Geospatial.Rasters
Imports Geospatial.IO
Imports Utility
Imports Utility.Extensions
Imports Utility.Files
Imports System.IO
Imports H5Assist
Imports H5Assist.Identifiers
Imports Geospatial.Vectors
Imports Geospatial.Core.GdalUtils
Imports Geospatial.Rasters.Classifications
Imports System.Data
Imports Geospatial.Utility.Extensions
Imports Geospatial.Rendering
Imports TiffAssist

Partial Public Class LandCoverLayer
    Inherits Layer


    ''' <summary>
    ''' Writes the base metadata, then the discrete color map element, then the label parameter as
    ''' an attribute so that XMLLoadMetadata can restore it.
    ''' </summary>
    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlLayer As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)
        xmlLayer.AppendChild(SurfaceFillDiscrete?.XMLSave(doc))
        xmlLayer.SetAttribute(sSelectedParameterForSurfaceFillLabeltag, SelectedParameterForSurfaceFillLabel)
    End Sub

    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        ' The path is given an .hdf or .h5 extension before reading, because HDFFilename returns
        ' SourceFilename unchanged and ReadLandCoverData opens the file by that name.
        If Not String.IsNullOrEmpty(SourceFilename) Then SourceFilename = EnsureIsHDF5Filename(SourceFilename)
        ' A project with no saved color map still gets an empty discrete map, so later calls on
        ' SurfaceFillDiscrete members have an instance to work on.
        If SurfaceFillDiscrete Is Nothing Then SurfaceFillDiscrete = New ColorMap(Of Integer)(DefaultAlphaValue)
        ' The label attribute is optional; when it is absent the property keeps its default, the
        ' ID column.
        If (xmlLayer.HasAttribute(sSelectedParameterForSurfaceFillLabeltag)) Then SelectedParameterForSurfaceFillLabel = xmlLayer.GetAttribute(sSelectedParameterForSurfaceFillLabeltag)
        ' The data is read only after the path has been normalized above.
        ReadLandCoverData()
    End Sub

    ''' <summary>
    ''' Only a child whose type name matches the override polygon layer is loaded into it, but every
    ''' child is reported as handled because the function returns True.
    ''' </summary>
    Protected Overrides Function XMLLoadChild(ByVal xmlEl As XmlElement) As Boolean
        If GetTypeNameFromXML(xmlEl).Trim().RoughlyEquals("LandCoverClassificationLayer") Then

            _overridePolygonLayer.XMLLoad(xmlEl)
        End If
        Return True
    End Function

    ''' <summary>
    ''' The HDF file must exist. In dependency mode every dependency must in turn report all of its
    ''' files present. Otherwise a layer with its own raster also needs the TIFF beside it.
    ''' </summary>
    Public Overrides Function AllSourceFilesExist() As Boolean
        If Not FileExistsLong(Me.HDFFilename) Then
            Return False
        End If

        If (VirtualDependencyMode) Then
            Dim evd = EvaluateVirtualDependencies()
            If evd Is Nothing Then Return False
            For Each lcl In evd
                If Not lcl.AllSourceFilesExist() Then Return False
            Next
        Else
            If (HasRasterFile AndAlso Not FileExistsLong(Me.TiffFilename)) Then
                Return False
            End If
        End If

        '  We have the data to try and load
        Return True
    End Function

#Region " Reading Data "
    ''' <summary>
    ''' Reads the file version, which is 1.0 when no Version attribute is stored, and dispatches on
    ''' the major number. A missing file is skipped without a message. An unknown major version, or
    ''' any reader error, is caught and stored in ErrorMessage.
    ''' </summary>
    Private Sub ReadLandCoverData()
        Try
            If FileExistsLong(HDFFilename) Then
                Using hr = New H5Reader(HDFFilename)
                    Dim ver = GetVersion(hr)
                    If ver.Major = 1 Then
                        ReadLandCoverData_V1(hr)
                    ElseIf ver.Major = 2 Then
                        ReadLandCoverData_V2(hr)
                    Else
                        Throw New Exception("Version not recognized for " & HDFFilename)
                    End If
                End Using
            End If
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' A name counts as invalid when sanitizing would change it. With showErrorMsg set, the fixed
    ''' advice text is added to ErrorMessage once, and is skipped if it is already there. When every
    ''' name is valid the text is removed again, so repeated calls keep ErrorMessage current.
    ''' Returns True only when no invalid name was found.
    ''' </summary>
    Friend Function VerifyClassifcationNamesNotInvalid(showErrorMsg As Boolean) As Boolean
        Dim foundInvalid As Boolean = False
        Dim errMessage = "Some classification names are invalid.  Please run Sanitize Classification Names for this landcover dataset to work properly."
        For Each className In Classification.Classes
            If SanitizeClassificationName(className) <> className Then
                foundInvalid = True
                If (showErrorMsg) Then
                    If (String.IsNullOrEmpty(ErrorMessage)) Then
                        ErrorMessage = errMessage
                    ElseIf Not ErrorMessage.Contains(errMessage) Then
                        ErrorMessage = ErrorMessage & vbCrLf & errMessage
                    End If
                End If
            End If
        Next
        If Not foundInvalid Then
            ' Removing the text and trimming keeps any other messages that were joined with line
            ' breaks.
            If showErrorMsg AndAlso ErrorMessage IsNot Nothing Then ErrorMessage = ErrorMessage.Replace(errMessage, "").Trim()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Version 1 files are parsed by LandCoverReader, which receives the parameter set and the
    ''' raster flag by reference. The flag is then set to True whatever the reader left in it.
    ''' </summary>
    Private Sub ReadLandCoverData_V1(ByVal hr As H5Reader)
        _baseRasterClassification = LandCoverReader.ParseLandCoverFile(hr, _baseParameters, _hasRasterFile)
        _hasRasterFile = True
    End Sub

    Private _guid As String

    ''' <summary>
    ''' The raster map dataset, when present, must have exactly one Name column and one ID column.
    ''' Their entries are paired by index, so IDs {1,2} with names {Grass,Water} give 1=Grass and
    ''' 2=Water. Every column of the variables dataset other than Name becomes a Parameter keyed by
    ''' the class name in the same row. Absent datasets are skipped. A malformed one throws, and
    ''' ReadLandCoverData turns that into ErrorMessage.
    ''' </summary>
    Private Sub ReadLandCoverData_V2(hr As H5Reader)
        ' The parameter set is rebuilt from scratch, so reading the file again does not add a
        ' second copy of each parameter.
        _baseParameters = New ParameterSet
        ' The stored GUID is kept so that Save writes the same identifier back; Save creates a new
        ' one only when this field is empty.
        hr.TryReadAttributeScalar(Of String)("/", sGUIDAttribute, _guid)
        If (hr.ExistsAsDataset(sRasterDataset)) Then
            _hasRasterFile = True
            Dim groups = hr.ReadCompoundElements(sRasterDataset)
            Dim names = groups.Where(Function(kvp) kvp.Key.Name = DTName).ToArray
            If (names.Count <> 1) Then Throw New Exception("Malformed Dataset")
            Dim ids = groups.Where(Function(kvp) kvp.Key.Name = DTID).ToArray
            If (ids.Count <> 1) Then Throw New Exception("Malformed Dataset")

            Dim arrayNames = names(0)
            Dim arrayIDs = ids(0)

            _baseRasterClassification = New Classification
            ' The length of the Name array drives the loop, and each ID is read at the same index.
            For i As Integer = 0 To arrayNames.Value.Length - 1
                _baseRasterClassification.Add(CInt(arrayIDs.Value.GetValue(i)), CStr(arrayNames.Value.GetValue(i)))
            Next
        Else
            _hasRasterFile = False
        End If

        If (hr.ExistsAsDataset(sVariableDataset)) Then
            Dim groups = hr.ReadCompoundElements(sVariableDataset)

            Dim names As String() = Nothing
            ' The Name column must be found first, because every variable column is keyed by the
            ' names it holds.
            For Each kvp In groups
                If (kvp.Key.Name = DTName) Then names = TryCast(kvp.Value, String())
            Next
            If (names Is Nothing) Then Throw New Exception("Malformed Variable dataset")

            For Each kvp In groups
                If (kvp.Key.Name <> DTName) Then
                    Dim lbl As String = kvp.Key.Name
                    Dim values As Single() = TryCast(kvp.Value, Single())
                    If (values Is Nothing) Then Throw New Exception("Malformed Variable Dataset")

                    Dim workingVar As New Parameter(lbl)

                    ' Row i of a variable column is stored under the class name in row i. For
                    ' example, names {Grass} with ManningsN {0.035} give ManningsN[Grass] = 0.035.
                    For i As Integer = 0 To values.Count - 1
                        workingVar.AddOverride(names(i), values(i))
                    Next
                    _baseParameters.Add(workingVar)
                End If
            Next

        End If

        ' Properties are read from two parallel columns, Name and Value, and paired by index into
        ' a new dictionary that replaces any earlier one.
        If (hr.ExistsAsDataset(sPropertiesDataset)) Then
            Dim groups = hr.ReadCompoundElements(sPropertiesDataset)

            _properties = New Dictionary(Of String, Single)

            Dim names As String() = New String() {}
            Dim values As Single() = New Single() {}
            For Each kvp In groups
                If (kvp.Key.Name = sProperty) Then
                    names = TryCast(kvp.Value, String())
                ElseIf (kvp.Key.Name = sValue) Then
                    values = TryCast(kvp.Value, Single())
                End If
            Next

            For i As Integer = 0 To names.Count - 1
                _properties.Add(names(i), values(i))
            Next
        End If

        ' The stored type text is parsed into LandCoverType; text that does not parse leaves the
        ' current type. For a recognized type, each extra column named by its helper that the file
        ' lacks is added as an empty Parameter, so the table editor and Save see that column.
        If hr.ExistsAsAttribute("/", sType) Then
            Dim realType As LandCoverType
            If [Enum].TryParse(hr.TryReadStringAttributeScalar("/", sType, ""), realType) Then
                _landCoverType = realType

                If _landCoverTypeToHelper.ContainsKey(_landCoverType) Then
                    Dim helper As LandCoverLayerHelper = _landCoverTypeToHelper(_landCoverType)
                    For Each newVar In helper.ExtraColumnDatasets
                        Dim p = _baseParameters.Parameters.Find(Function(param) param.VariableName = newVar)
                        If (p Is Nothing) Then
                            Dim var As New Parameter(newVar)
                            _baseParameters.Add(var)
                        End If
                    Next
                End If
            End If
        End If

        ' Dependency paths are stored relative to this file and are made absolute here against
        ' SourceFilename. This reverses WriteDependencyPathNames, which writes them relative.
        If hr.ExistsAsAttribute("/", sVirtualDependencies) Then
            _isVirtualDependencyMode = True
            hr.ReadAttribute(Of String)("/", sVirtualDependencies, _virtualDependencies)

            If (_virtualDependencies IsNot Nothing) Then
                _virtualDependencies = (From fn As String In _virtualDependencies Select Utilities.Path.MakeAbsolute(fn, Me.SourceFilename)).ToArray
            End If

            ' Each stored type name is parsed into the slot with the same index as its dependency
            ' path. A name that fails to parse leaves LandCover in that slot, because LandCover is
            ' the enum's zero value.
            If hr.ExistsAsAttribute("/", sVirtualDependencyTypes) Then
                Dim vdStrings As String() = Nothing
                hr.ReadAttribute(Of String)("/", sVirtualDependencyTypes, vdStrings)
                ReDim _virtualDependencyTypes(vdStrings.Length - 1)
                Dim ind As Integer = 0
                For Each vt In vdStrings
                    Dim realType As LandCoverType
                    [Enum].TryParse(Of LandCoverType)(vt, realType)
                    _virtualDependencyTypes(ind) = realType
                    ind += 1
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Decides whether a candidate layer matches one of the dependency classification columns
    ''' recorded in this file. Only a column whose position in the Virtual Dependency Types
    ''' attribute holds requiredVDType is compared. A column matches when each of its entries equals
    ''' the candidate's class name at the same index. The first matching column returns True; a
    ''' missing dataset, a candidate with no classification, or no match returns False.
    ''' </summary>
    Private Shared Function ValidateLayerIsVirtualDependency(ByVal hr As H5Reader, ByVal potentialDependency As LandCoverLayer, ByVal requiredVDType As String) As Boolean
        If (hr.ExistsAsDataset(sDependencyClassificationsDataset)) Then
            If (potentialDependency.Classification Is Nothing) Then Return False

            Dim data As Dictionary(Of CompoundFieldDefinition, Array) = hr.ReadCompoundElements(sDependencyClassificationsDataset)
            Dim vdTypes As String() = Nothing

            hr.ReadAttribute(Of String)("/", sVirtualDependencyTypes, vdTypes)

            Dim relevantIndices As New List(Of Integer)()
            Dim count = 0
            For Each vt In vdTypes
                If vt = requiredVDType Then
                    relevantIndices.Add(count)
                End If
                count += 1
            Next

            count = 0
            For Each Kvp In data
                If (relevantIndices.Contains(count)) Then
                    Dim outerAr = Kvp.Value
                    Dim shouldReturnFalse As Boolean = False
                    For i As Integer = 0 To outerAr.Length - 1
                        ' ElementAtOrDefault returns Nothing past the end of the candidate's class
                        ' list instead of throwing.
                        If potentialDependency.Classification.Classes.ElementAtOrDefault(i) <> outerAr.GetValue(i).ToString Then
                            shouldReturnFalse = True
                            Exit For
                        End If
                    Next
                    If Not shouldReturnFalse Then Return True
                End If
                count += 1
            Next
        End If
        Return False
    End Function

#End Region


#Region " Saving Data "

#End Region

#Region " Managing Data "

#End Region 'Managing Data

#Region " Debugging "
#End Region


#Region "Properties"

#End Region 'Properties
End Class
