' Represents a byte raster layer in which each cell holds a land cover ID, and links each ID to a
' name and a Manning's n value. The names, IDs and n values come from an HDF5 file at the source
' raster's path with an .hdf extension. They are read when the layer is constructed and again when
' its XML metadata is loaded, and the parallel arrays are turned into ID-to-name and name-to-ID
' dictionaries. Name and n lookups, highlight balloon text and color prefetching all depend on
' that load. If the load fails, the message goes to ErrorMessage and the lookups fall back to
' empty strings, zero, Nothing or UndefinedMann. Shared helpers supply two built-in category
' tables with display colors and collect every land cover layer in the map.
Option Strict On

Imports System.Xml
Imports H5Assist
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports RasMapperLib.Utilities

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class LandCover
    Inherits DiscreteByteLayer

    ''' <summary>
    ''' File dialog filter in the standard description|pattern form, restricting selection to .hdf
    ''' files.
    ''' </summary>
    Public Const shdfFilter As String = "Manning's n (*.hdf)|*.hdf"

    ''' <summary>
    ''' Dataset names inside the HDF file. Names, IDs and ManningsN are parallel arrays, so entry i
    ''' of each describes the same category.
    ''' </summary>
    Public Const NAMES_HDF As String = "Names"
    Public Const IDS_HDF As String = "IDs"
    Public Const MANNINGS_HDF As String = "ManningsN"

    ''' <summary>
    ''' Filled directly from the HDF datasets by InitializeLandCover, so they stay in file order.
    ''' GetManningsN relies on _IDs(i) pairing with _ManningsN(i).
    ''' </summary>
    Private _names As String() = Nothing
    Private _IDs As Byte() = Nothing

    Private _ManningsN As Single() = Nothing

    ''' <summary>
    ''' Lookup tables built from _IDs and _names. Names are stored lowercased, which makes GetID
    ''' case-insensitive and means GetName and GetNames return lowercase text.
    ''' </summary>
    Private _IDNames As Dictionary(Of Byte, String) = Nothing
    Private _NameIDs As Dictionary(Of String, Byte) = Nothing
    ''' <summary>
    ''' Returned by GetManningsN when no n is known for an ID. Callers such as HighlightPaint
    ''' compare against it rather than against zero. The value equals Single.MaxValue.
    ''' </summary>
    Public Shared UndefinedMann As Single = 3.4028235E+38 'just a large number

    Public Sub New()
        Me.New("Mannings_n")
    End Sub
    Public Sub New(name As String)
        MyBase.New(name, CByte(128))
        Call InitializeLandCover()
    End Sub
    ''' <summary>
    ''' filename is the raster source; the companion HDF path is derived from it by HDFFilename.
    ''' </summary>
    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename, CByte(128))
        Call InitializeLandCover()
    End Sub
    Public Sub New(name As String, filename As String, cm As ColorByteMap)
        MyBase.New(name, filename, cm)
        Call InitializeLandCover()
    End Sub

    ''' <summary>
    ''' Only the extension changes, so a source of landcover.tif gives landcover.hdf in the same
    ''' folder.
    ''' </summary>
    Public ReadOnly Property HDFFilename As String
        Get
            Return IO.Path.ChangeExtension(SourceFilename, "hdf")
        End Get
    End Property
    ''' <summary>
    ''' A layer needs both the raster and its HDF table of names, IDs and n values to be complete.
    ''' </summary>
    Public Function AllSourceFilesExist() As Boolean
        If Not IO.File.Exists(HDFFilename) Then Return False
        If Not IO.File.Exists(SourceFilename) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Always reports 0 as no data. This matches HighlightPaint skipping cells with value 0, and
    ''' GetID returning 0 for unknown names.
    ''' </summary>
    Public Overrides Function TryGetNoDataValue(ByRef noData As Byte) As Boolean
        noData = 0
        Return True
    End Function
    ''' <summary>
    ''' Keeps the base menu items, relabels the properties entry, and adds an item that opens the
    ''' geometry association dialog with no preselection.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        Me._mnuPropertiesTSI.Text = "Manning's n Value Colors (and defaults)"
        Me.ContextMenuStrip.Items.Add("Associate with Geometry", Nothing,
            Sub(ob As Object, ev As EventArgs)
                Dim manager As New ManageGeometryTerrains()
                manager.ShowAssociations(Nothing)
            End Sub)
    End Sub
    ''' <summary>
    ''' When the HDF file is absent, every field stays Nothing and no error is recorded. If the
    ''' ManningsN dataset is missing, the throw lands in the Catch after _names and _IDs were
    ''' already read but before the dictionaries exist. As a result, GetNames and GetIDs return
    ''' Nothing while GetManningsN still returns UndefinedMann. A duplicate ID, or two names that
    ''' match after lowercasing, makes Dictionary.Add throw partway through the loop, leaving partly
    ''' filled dictionaries and the message in ErrorMessage.
    ''' </summary>
    Private Sub InitializeLandCover()
        Try
            If IO.File.Exists(HDFFilename) Then
                Using h5File As New H5Assist.H5Reader(HDFFilename)
                    h5File.ReadDataset(Of String)(LandCover.NAMES_HDF, _names)
                    h5File.ReadDataset(Of Byte)(LandCover.IDS_HDF, _IDs)
                    If h5File.ExistsAsDataset(MANNINGS_HDF) Then
                        h5File.ReadDataset(Of Single)(MANNINGS_HDF, _ManningsN)
                    Else
                        Throw New Exception($"ERROR: Manning's n file '{HDFFilename}' comes from an old RAS Beta version. Please compute a new Manning's n Layer.")
                    End If
                End Using
                _IDNames = New Dictionary(Of Byte, String)
                _NameIDs = New Dictionary(Of String, Byte)
                For i As Integer = 0 To _IDs.Count - 1
                    Dim id As Byte = _IDs(i)
                    Dim name As String = _names(i).ToLower()
                    _IDNames.Add(id, name)
                    _NameIDs.Add(name, id)
                Next
            End If
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Calls GetColor for every known ID and discards the result, so any work the color map does on
    ''' first lookup happens now. When no table has been loaded, it does nothing.
    ''' </summary>
    Public Overrides Sub ForceQueryAllColors()
        Dim cm As ColorByteMap = Me.ColorByteMap
        If _IDNames IsNot Nothing Then
            For Each key As Byte In _IDNames.Keys
                cm.GetColor(key)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns an empty string both for an unknown ID and when no table is loaded; known names come
    ''' back lowercased.
    ''' </summary>
    Public Function GetName(id As Byte) As String
        If _IDNames Is Nothing Then Return ""
        If _IDNames.ContainsKey(id) Then Return _IDNames(id)
        Return ""
    End Function
    ''' <summary>
    ''' Unknown names and an unloaded table both give 0, the no-data value, so a result of 0 cannot
    ''' tell a real ID 0 from a miss.
    ''' </summary>
    Public Function GetID(name As String) As Byte
        If _NameIDs Is Nothing Then Return 0
        Dim nameLower As String = name.ToLower
        If _NameIDs.ContainsKey(nameLower) Then Return _NameIDs(nameLower)
        Return 0
    End Function
    ''' <summary>
    ''' The position of id in _IDs selects the n value. For example, with _IDs = {11, 41} and
    ''' _ManningsN = {0.035, 0.1}, id 41 is at index 1 and gives 0.1, while id 90 is not found and
    ''' gives UndefinedMann.
    ''' </summary>
    Public Function GetManningsN(id As Byte) As Single
        If _IDs Is Nothing OrElse _ManningsN Is Nothing Then Return UndefinedMann
        Dim t As Integer = _IDs.IndexOf(id)
        If t = -1 Then Return UndefinedMann
        Return _ManningsN(t)
    End Function
    ''' <summary>
    ''' Keys and Values of one dictionary enumerate in matching order, so GetNames()(i) pairs with
    ''' GetIDs()(i).
    ''' </summary>
    Public Function GetNames() As String()
        If _IDNames Is Nothing Then Return Nothing
        Return _IDNames.Values.ToArray()
    End Function
    Public Function GetIDs() As Byte()
        If _IDNames Is Nothing Then Return Nothing
        Return _IDNames.Keys.ToArray()
    End Function
    ''' <summary>
    ''' Returns a copy, so callers cannot change the stored values. It is indexed like the IDs
    ''' dataset from the file rather than like GetIDs.
    ''' </summary>
    Public Function GetManningsNs() As Single()
        If _ManningsN Is Nothing Then Return Nothing
        Return CType(_ManningsN.Clone, Single())
    End Function
    ''' <summary>
    ''' Builds balloon text from the cell's value, then =, then its name via InSingleQuotes, then n=
    ''' and the roughness value when one is known. It returns False when no cell values are loaded,
    ''' when the plot's raster has no cell at row and col, or when the cell is no data.
    ''' </summary>
    Overloads Overrides Function HighlightPaint(plot As Plot, g As System.Drawing.Graphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        If _mapValues Is Nothing Then Return False
        If Not plot.Raster(row, col) Then Return False
        Dim mapValue As Byte = _mapValues(plot.Raster.CellIndex(row, col))
        ' Zero is the no-data value from TryGetNoDataValue, so no balloon is shown.
        If mapValue = 0 Then Return False
        balloonText = mapValue.ToString
        If _IDNames IsNot Nothing AndAlso _IDNames.ContainsKey(mapValue) Then
            balloonText = balloonText & "=" & _IDNames(mapValue).InSingleQuotes
        End If
        If _ManningsN IsNot Nothing Then
            Dim mann As Single = GetManningsN(mapValue)
            ' The sentinel means the ID has no n value, so the n part is left off rather than
            ' showing a huge number.
            If mann <> UndefinedMann Then balloonText = balloonText & " n=" & mann.ToString
        End If
        Return True
    End Function
    ''' <summary>
    ''' The base load may change SourceFilename, so the HDF table is read again only after it runs,
    ''' overwriting whatever the constructor loaded.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        Call InitializeLandCover()
    End Sub
    ''' <summary>
    ''' Built-in NLCD 2011 table of ID, display color and name, with 0 as NoData. A new list is
    ''' built on each call, so callers may modify it.
    ''' </summary>
    Public Shared Function NLCD2011Categories() As List(Of LandCoverCategory)
        Dim landCoverTypes As New List(Of LandCover.LandCoverCategory)
        landCoverTypes.Add(New LandCover.LandCoverCategory(0, Color.FromArgb(0, 0, 0), "NoData"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(11, Color.FromArgb(84, 117, 168), "Open Water"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(12, Color.FromArgb(255, 255, 255), "Perennial Ice/Snow"))
        'Open Space is 21. 22 is Low Intensity, not Open Space.
        landCoverTypes.Add(New LandCover.LandCoverCategory(21, Color.FromArgb(232, 209, 209), "Developed, Open Space"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(22, Color.FromArgb(226, 158, 140), "Developed, Low Intensity"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(23, Color.FromArgb(255, 0, 0), "Developed, Medium Intensity"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(24, Color.FromArgb(181, 0, 0), "Developed, High Intensity"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(31, Color.FromArgb(210, 205, 192), "Barren Land Rock/Sand/Clay"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(41, Color.FromArgb(133, 199, 126), "Deciduous Forest"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(42, Color.FromArgb(56, 129, 78), "Evergreen Forest"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(43, Color.FromArgb(212, 231, 176), "Mixed Forest"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(51, Color.FromArgb(175, 150, 60), "Dwarf Scrub"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(52, Color.FromArgb(220, 202, 143), "Shrub/Scrub"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(71, Color.FromArgb(253, 233, 170), "Grassland/Herbaceous"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(72, Color.FromArgb(209, 209, 130), "Sedge/Herbaceous"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(73, Color.FromArgb(163, 204, 81), "Lichens"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(74, Color.FromArgb(130, 186, 158), "Moss"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(81, Color.FromArgb(251, 246, 93), "Pasture/Hay"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(82, Color.FromArgb(202, 145, 70), "Cultivated Crops"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(90, Color.FromArgb(200, 230, 248), "Woody Wetlands"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(95, Color.FromArgb(100, 179, 203), "Emergent Herbaceous Wetlands"))
        Return landCoverTypes
    End Function
    ''' <summary>
    ''' Anderson Level II table in the same form. Its IDs overlap the NLCD IDs with different
    ''' meanings, for example 11 is Open Water there but Residential here, so an ID is only
    ''' meaningful with its table.
    ''' </summary>
    Public Shared Function AndersonLevel2Categories() As List(Of LandCoverCategory)
        Dim landCoverTypes As New List(Of LandCover.LandCoverCategory)
        landCoverTypes.Add(New LandCover.LandCoverCategory(0, Color.FromArgb(0, 0, 0), "NoData"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(11, Color.FromArgb(226, 158, 140), "Residential"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(12, Color.FromArgb(255, 0, 0), "Commercial and services"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(13, Color.FromArgb(181, 0, 0), "Industrial"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(14, Color.FromArgb(0, 0, 0), "Transportation, communication, utilities"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(15, Color.FromArgb(181, 0, 0), "Industrial and commercial complexes"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(16, Color.FromArgb(226, 158, 140), "Mixed urban or built-up land"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(17, Color.FromArgb(232, 209, 209), "Other urban or built-up land"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(21, Color.FromArgb(251, 246, 93), "Cropland and pasture"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(22, Color.FromArgb(202, 145, 70), "Orchards, groves, vineyards, nurseries, and ornamental horticultural"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(23, Color.FromArgb(251, 246, 93), "Confined feeding operations"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(24, Color.FromArgb(225, 200, 80), "Other agricultural land"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(31, Color.FromArgb(253, 233, 170), "Herbaceous rangeland"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(32, Color.FromArgb(220, 202, 143), "Shrub and brush rangeland"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(33, Color.FromArgb(235, 210, 155), "Mixed rangeland"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(41, Color.FromArgb(133, 199, 126), "Deciduous forest land"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(42, Color.FromArgb(56, 129, 78), "Evergreen forest land"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(43, Color.FromArgb(212, 231, 176), "Mixed forest land"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(51, Color.FromArgb(84, 117, 168), "Streams and canals"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(52, Color.FromArgb(84, 117, 168), "Lakes"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(53, Color.FromArgb(84, 117, 168), "Reservoirs"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(54, Color.FromArgb(84, 117, 168), "Bays and estuaries"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(61, Color.FromArgb(200, 230, 248), "Forested wetland"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(62, Color.FromArgb(100, 179, 213), "Nonforested wetland"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(71, Color.FromArgb(210, 205, 192), "Dry salt flats"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(72, Color.FromArgb(210, 205, 192), "Beaches"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(73, Color.FromArgb(210, 205, 192), "Sandy areas not beaches"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(74, Color.FromArgb(210, 205, 192), "Bare exposed rock"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(75, Color.FromArgb(210, 205, 192), "Strip mines, quarries, gravel pits"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(76, Color.FromArgb(210, 205, 192), "Transitional areas"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(77, Color.FromArgb(210, 205, 192), "Mixed Barren Land"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(81, Color.FromArgb(170, 186, 158), "Shrub and brush tundra"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(82, Color.FromArgb(130, 210, 158), "Herbaceous tundra"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(83, Color.FromArgb(210, 205, 192), "Bare ground"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(84, Color.FromArgb(130, 186, 220), "Wet tundra"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(85, Color.FromArgb(130, 186, 158), "Mixed tundra"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(91, Color.FromArgb(255, 255, 255), "Perennial snowfields"))
        landCoverTypes.Add(New LandCover.LandCoverCategory(92, Color.FromArgb(255, 255, 255), "Glaciers"))
        Return landCoverTypes
    End Function
    ''' <summary>
    ''' Merges both tables by name, NLCD first. When a name appears in both, such as NoData, the
    ''' first color added is kept. Keys keep the tables' capitalization.
    ''' </summary>
    Public Shared Function GetGlobalNameColorMap() As Dictionary(Of String, Color)
        Dim d As New Dictionary(Of String, Color)
        Dim fullList As List(Of LandCoverCategory) = NLCD2011Categories()
        fullList.AddRange(AndersonLevel2Categories())
        For Each lcc As LandCoverCategory In fullList
            If Not d.ContainsKey(lcc.Name) Then
                d.Add(lcc.Name, lcc.Color)
            End If
        Next
        Return d
    End Function
    ''' <summary>
    ''' Scans every layer in the map's layer group through SharedData and keeps those that are land
    ''' cover layers. It returns an empty list when there are none.
    ''' </summary>
    Public Shared Function FindAllLandCoverLayers() As List(Of LandCover)
        Dim lcs As New List(Of LandCover)
        Dim layers As List(Of Layer) = SharedData.RasMapper.MapLayersGroup.FindAllLayers
        For Each lay As Layer In layers
            If TypeOf lay Is LandCover Then
                lcs.Add(CType(lay, LandCover))
            End If
        Next
        Return lcs
    End Function
    ''' <summary>
    ''' Plain holder used by the built-in tables. Note that the constructor takes id, color, name,
    ''' which differs from the field order.
    ''' </summary>
    Public Class LandCoverCategory
        Public ID As Byte
        Public Name As String
        Public Color As Color
        Public Sub New(id As Byte, color As Color, name As String)
            Me.ID = id
            Me.Name = name
            Me.Color = color
        End Sub
    End Class

End Class
