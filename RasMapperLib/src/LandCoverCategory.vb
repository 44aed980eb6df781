' Defines a land-cover category as an ID, a display colour and a name, and supplies factory lists
' of categories for several classification schemes. These are the NLCD 2011, Anderson Level 2 and
' C-CAP tables, plus a soil table keyed by large integer IDs. Each factory builds a new list on
' every call, so callers may change the result without affecting later calls.
' `GetGlobalNameColorMap` joins three of these lists into one name-to-colour lookup in which the
' first occurrence of a name wins.
Imports System.Drawing

''' <summary>
''' A plain mutable holder with public fields; nothing checks that IDs or names are unique.
''' </summary>
Public Class LandCoverCategory

    Public ID As Integer
    Public Name As String
    Public Color As Color

    ''' <summary>
    ''' The constructor takes (id, color, name), which differs from the field order, so callers must
    ''' place the colour second.
    ''' </summary>
    Public Sub New(id As Integer, color As Color, name As String)
        Me.ID = id
        Me.Name = name
        Me.Color = color
    End Sub

End Class

Public Class LandCoverCategories

    ''' <summary>
    ''' Every table here starts with ID 0 as black "NoData". NLCD IDs group related classes by tens,
    ''' for example 21–24 developed and 41–43 forest.
    ''' </summary>
    Public Shared Function NLCD2011Categories() As List(Of LandCoverCategory)
        Dim lcc As New List(Of LandCoverCategory) From {
            New LandCoverCategory(0, Color.FromArgb(0, 0, 0), "NoData"),
            New LandCoverCategory(11, Color.FromArgb(84, 117, 168), "Open Water"),
            New LandCoverCategory(12, Color.FromArgb(255, 255, 255), "Perennial Ice/Snow"),
            New LandCoverCategory(21, Color.FromArgb(232, 209, 209), "Developed, Open Space"),
            New LandCoverCategory(22, Color.FromArgb(226, 158, 140), "Developed, Low Intensity"),
            New LandCoverCategory(23, Color.FromArgb(255, 0, 0), "Developed, Medium Intensity"),
            New LandCoverCategory(24, Color.FromArgb(181, 0, 0), "Developed, High Intensity"),
            New LandCoverCategory(31, Color.FromArgb(210, 205, 192), "Barren Land Rock/Sand/Clay"),
            New LandCoverCategory(41, Color.FromArgb(133, 199, 126), "Deciduous Forest"),
            New LandCoverCategory(42, Color.FromArgb(56, 129, 78), "Evergreen Forest"),
            New LandCoverCategory(43, Color.FromArgb(212, 231, 176), "Mixed Forest"),
            New LandCoverCategory(51, Color.FromArgb(175, 150, 60), "Dwarf Scrub"),
            New LandCoverCategory(52, Color.FromArgb(220, 202, 143), "Shrub/Scrub"),
            New LandCoverCategory(71, Color.FromArgb(253, 233, 170), "Grassland/Herbaceous"),
            New LandCoverCategory(72, Color.FromArgb(209, 209, 130), "Sedge/Herbaceous"),
            New LandCoverCategory(73, Color.FromArgb(163, 204, 81), "Lichens"),
            New LandCoverCategory(74, Color.FromArgb(130, 186, 158), "Moss"),
            New LandCoverCategory(81, Color.FromArgb(251, 246, 93), "Pasture/Hay"),
            New LandCoverCategory(82, Color.FromArgb(202, 145, 70), "Cultivated Crops"),
            New LandCoverCategory(90, Color.FromArgb(200, 230, 248), "Woody Wetlands"),
            New LandCoverCategory(95, Color.FromArgb(100, 179, 203), "Emergent Herbaceous Wetlands")
        }
        Return lcc
    End Function

    ''' <summary>
    ''' Colours are not unique keys. For example, 51–54 all share (84, 117, 168), and ID 14 uses the
    ''' same black as NoData. Several colours repeat NLCD's, such as the deciduous forest green
    ''' (133, 199, 126).
    ''' </summary>
    Public Shared Function AndersonLevel2Categories() As List(Of LandCoverCategory)
        Dim catList As New List(Of LandCoverCategory) From {
    New LandCoverCategory(0, Color.FromArgb(0, 0, 0), "NoData"),
    New LandCoverCategory(11, Color.FromArgb(226, 158, 140), "Residential"),
    New LandCoverCategory(12, Color.FromArgb(255, 0, 0), "Commercial and services"),
    New LandCoverCategory(13, Color.FromArgb(181, 0, 0), "Industrial"),
    New LandCoverCategory(14, Color.FromArgb(0, 0, 0), "Transportation, communication, utilities"),
    New LandCoverCategory(15, Color.FromArgb(181, 0, 0), "Industrial and commercial complexes"),
    New LandCoverCategory(16, Color.FromArgb(226, 158, 140), "Mixed urban or built-up land"),
    New LandCoverCategory(17, Color.FromArgb(232, 209, 209), "Other urban or built-up land"),
    New LandCoverCategory(21, Color.FromArgb(251, 246, 93), "Cropland and pasture"),
    New LandCoverCategory(22, Color.FromArgb(202, 145, 70), "Orchards, groves, vineyards, nurseries, and ornamental horticultural"),
    New LandCoverCategory(23, Color.FromArgb(251, 246, 93), "Confined feeding operations"),
    New LandCoverCategory(24, Color.FromArgb(225, 200, 80), "Other agricultural land"),
    New LandCoverCategory(31, Color.FromArgb(253, 233, 170), "Herbaceous rangeland"),
    New LandCoverCategory(32, Color.FromArgb(220, 202, 143), "Shrub and brush rangeland"),
    New LandCoverCategory(33, Color.FromArgb(235, 210, 155), "Mixed rangeland"),
    New LandCoverCategory(41, Color.FromArgb(133, 199, 126), "Deciduous forest land"),
    New LandCoverCategory(42, Color.FromArgb(56, 129, 78), "Evergreen forest land"),
    New LandCoverCategory(43, Color.FromArgb(212, 231, 176), "Mixed forest land"),
    New LandCoverCategory(51, Color.FromArgb(84, 117, 168), "Streams and canals"),
    New LandCoverCategory(52, Color.FromArgb(84, 117, 168), "Lakes"),
    New LandCoverCategory(53, Color.FromArgb(84, 117, 168), "Reservoirs"),
    New LandCoverCategory(54, Color.FromArgb(84, 117, 168), "Bays and estuaries"),
    New LandCoverCategory(61, Color.FromArgb(200, 230, 248), "Forested wetland"),
    New LandCoverCategory(62, Color.FromArgb(100, 179, 213), "Nonforested wetland"),
    New LandCoverCategory(71, Color.FromArgb(210, 205, 192), "Dry salt flats"),
    New LandCoverCategory(72, Color.FromArgb(210, 205, 192), "Beaches"),
    New LandCoverCategory(73, Color.FromArgb(210, 205, 192), "Sandy areas not beaches"),
    New LandCoverCategory(74, Color.FromArgb(210, 205, 192), "Bare exposed rock"),
    New LandCoverCategory(75, Color.FromArgb(210, 205, 192), "Strip mines, quarries, gravel pits"),
    New LandCoverCategory(76, Color.FromArgb(210, 205, 192), "Transitional areas"),
    New LandCoverCategory(77, Color.FromArgb(210, 205, 192), "Mixed Barren Land"),
    New LandCoverCategory(81, Color.FromArgb(170, 186, 158), "Shrub and brush tundra"),
    New LandCoverCategory(82, Color.FromArgb(130, 210, 158), "Herbaceous tundra"),
    New LandCoverCategory(83, Color.FromArgb(210, 205, 192), "Bare ground"),
    New LandCoverCategory(84, Color.FromArgb(130, 186, 220), "Wet tundra"),
    New LandCoverCategory(85, Color.FromArgb(130, 186, 158), "Mixed tundra"),
    New LandCoverCategory(91, Color.FromArgb(255, 255, 255), "Perennial snowfields"),
    New LandCoverCategory(92, Color.FromArgb(255, 255, 255), "Glaciers")
}
        Return catList
    End Function
    ''' <summary>
    ''' IDs are not in numeric order here (20, 24 and 25 come before 13), so lookups must match on
    ''' ID and not list position. IDs 0 and 1 are both black.
    ''' </summary>
    Public Shared Function CCAPCategories() As List(Of LandCoverCategory)
        Dim catList As New List(Of LandCoverCategory) From {
    New LandCoverCategory(0, Color.FromArgb(0, 0, 0), "NoData"),
    New LandCoverCategory(1, Color.FromArgb(0, 0, 0), "Unclassified"),
    New LandCoverCategory(2, Color.FromArgb(255, 255, 255), "Developed - High Intensity"),
    New LandCoverCategory(3, Color.FromArgb(194, 194, 194), "Developed - Medium Intensity"),
    New LandCoverCategory(4, Color.FromArgb(151, 151, 151), "Developed - Low Intensity"),
    New LandCoverCategory(5, Color.FromArgb(204, 204, 0), "Developed - Open Space"),
    New LandCoverCategory(6, Color.FromArgb(84, 33, 0), "Cultivated Crops"),
    New LandCoverCategory(7, Color.FromArgb(193, 160, 79), "Pasture/Hay"),
    New LandCoverCategory(8, Color.FromArgb(242, 186, 135), "Grassland/Herbaceous"),
    New LandCoverCategory(9, Color.FromArgb(0, 242, 0), "Deciduous Forest"),
    New LandCoverCategory(10, Color.FromArgb(0, 58, 0), "Evergreen Forest"),
    New LandCoverCategory(11, Color.FromArgb(7, 160, 58), "Mixed Forest"),
    New LandCoverCategory(12, Color.FromArgb(109, 109, 0), "Scrub/Shrub"),
    New LandCoverCategory(20, Color.FromArgb(242, 242, 0), "Barren Land"),
    New LandCoverCategory(24, Color.FromArgb(249, 209, 0), "Tundra"),
    New LandCoverCategory(25, Color.FromArgb(170, 249, 239), "Perennial Ice/Snow"),
    New LandCoverCategory(13, Color.FromArgb(0, 91, 91), "Palustrine Forested Wetland"),
    New LandCoverCategory(14, Color.FromArgb(242, 109, 248), "Palustrine Scrub/Shrub Wetland"),
    New LandCoverCategory(15, Color.FromArgb(242, 0, 242), "Palustrine Emergent Wetland"),
    New LandCoverCategory(16, Color.FromArgb(61, 0, 61), "Estuarine Forested Wetland"),
    New LandCoverCategory(17, Color.FromArgb(109, 0, 109), "Estuarine Scrub/Shrub Wetland"),
    New LandCoverCategory(18, Color.FromArgb(175, 0, 175), "Estuarine Emergent Wetland"),
    New LandCoverCategory(19, Color.FromArgb(0, 242, 242), "Unconsolidated Shore"),
    New LandCoverCategory(21, Color.FromArgb(0, 0, 119), "Open Water"),
    New LandCoverCategory(22, Color.FromArgb(0, 0, 242), "Palustrine Aquatic Bed"),
    New LandCoverCategory(23, Color.FromArgb(102, 117, 219), "Estuarine Aquatic Bed")
}
        Return catList

    End Function

    ''' <summary>
    ''' IDs are large integers and names are short symbols, listed without sorting. Many entries
    ''' share colours. This table is not part of `GetGlobalNameColorMap`.
    ''' </summary>
    Public Shared Function SoilCategories() As List(Of LandCoverCategory)
        Dim catList As New List(Of LandCoverCategory) From {
    New LandCoverCategory(0, Color.FromArgb(0, 0, 0), "NoData"),
    New LandCoverCategory(1908238, Color.FromArgb(226, 158, 140), "W"),
    New LandCoverCategory(2108778, Color.FromArgb(220, 202, 143), "GP"),
    New LandCoverCategory(568346, Color.FromArgb(253, 233, 170), "RpF2"),
    New LandCoverCategory(568345, Color.FromArgb(220, 202, 143), "RpE2"),
    New LandCoverCategory(568344, Color.FromArgb(235, 210, 155), "Mx"),
    New LandCoverCategory(568343, Color.FromArgb(133, 199, 126), "MnF2"),
    New LandCoverCategory(568342, Color.FromArgb(56, 129, 78), "MlF3"),
    New LandCoverCategory(568341, Color.FromArgb(212, 231, 176), "MlF2"),
    New LandCoverCategory(568340, Color.FromArgb(84, 117, 168), "MeC3"),
    New LandCoverCategory(568337, Color.FromArgb(84, 117, 168), "LoE3"),
    New LandCoverCategory(568336, Color.FromArgb(200, 230, 248), "LoE2"),
    New LandCoverCategory(568335, Color.FromArgb(100, 179, 213), "LoD3"),
    New LandCoverCategory(568334, Color.FromArgb(210, 205, 192), "LoD2"),
    New LandCoverCategory(568333, Color.FromArgb(210, 205, 192), "LoD"),
    New LandCoverCategory(568332, Color.FromArgb(210, 205, 192), "LoC3"),
    New LandCoverCategory(568331, Color.FromArgb(210, 205, 192), "LoC2"),
    New LandCoverCategory(568330, Color.FromArgb(210, 205, 192), "LoC"),
    New LandCoverCategory(568329, Color.FromArgb(210, 205, 192), "LoB3"),
    New LandCoverCategory(568328, Color.FromArgb(210, 205, 192), "LoB2"),
    New LandCoverCategory(568327, Color.FromArgb(170, 186, 158), "He"),
    New LandCoverCategory(568326, Color.FromArgb(130, 210, 158), "Gu"),
    New LandCoverCategory(568325, Color.FromArgb(210, 205, 192), "Gs"),
    New LandCoverCategory(568324, Color.FromArgb(130, 186, 220), "GrD3"),
    New LandCoverCategory(568323, Color.FromArgb(130, 186, 158), "GrD2"),
    New LandCoverCategory(568322, Color.FromArgb(255, 255, 255), "GrC3"),
    New LandCoverCategory(568321, Color.FromArgb(255, 255, 255), "GrC2"),
    New LandCoverCategory(568320, Color.FromArgb(84, 117, 168), "GrB3"),
    New LandCoverCategory(568319, Color.FromArgb(84, 117, 168), "GrB2"),
    New LandCoverCategory(568314, Color.FromArgb(235, 210, 155), "Fl"),
    New LandCoverCategory(568313, Color.FromArgb(1, 199, 126), "Fa"),
    New LandCoverCategory(568311, Color.FromArgb(56, 1, 78), "CpF2"),
    New LandCoverCategory(568310, Color.FromArgb(212, 231, 1), "Co"),
    New LandCoverCategory(568309, Color.FromArgb(1, 117, 168), "Cm"),
    New LandCoverCategory(568308, Color.FromArgb(84, 1, 168), "CaB"),
    New LandCoverCategory(568307, Color.FromArgb(84, 117, 1), "CaA")
}
        Return catList

    End Function

    ''' <summary>
    ''' Maps category names to colours across the NLCD, Anderson and C-CAP tables; the soil table is
    ''' left out. Order sets precedence, because the first list to use a name supplies its colour.
    ''' </summary>
    Public Shared Function GetGlobalNameColorMap() As Dictionary(Of String, Color)
        Dim result As New Dictionary(Of String, Color)

        ' The list returned here serves as the accumulator. Appending to it is harmless because
        ' each factory call builds a new list.
        Dim categories = NLCD2011Categories()
        categories.AddRange(AndersonLevel2Categories())
        categories.AddRange(CCAPCategories())

        For Each cat In categories
            ' `Dictionary.Add` throws on a duplicate key, so this guard keeps the first colour.
            ' For example, "Pasture/Hay" keeps NLCD's (251, 246, 93) over C-CAP's (193, 160, 79),
            ' and "NoData" keeps NLCD's entry.
            If Not result.ContainsKey(cat.Name) Then
                result.Add(cat.Name, cat.Color)
            End If
        Next

        ' Keys use the dictionary's default comparer, which is case-sensitive. So NLCD and C-CAP
        ' "Open Water" share a key, while "Deciduous Forest" and Anderson's "Deciduous forest
        ' land" stay separate.
        Return result
    End Function

End Class
