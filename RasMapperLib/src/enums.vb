' Enumerations for grid changes, ellipse sections and elevation edits; RowModified shares
' CellsModified's value.
Imports Utility.Extensions

Public Enum DGVChangedType
    CellsModified
    RowModified = CellsModified
    RowsDeleted
    RowsAdded
End Enum

Public Enum EllipseSection
    Top
    Bottom
    All
End Enum

Public Enum ElevationModificationType
    <DiskName("SetValue")> SetValue
    <DiskName("SetIfHigher")> TakeHigher
    <DiskName("SetIfLower")> TakeLower
    <DiskName("Add")> AddValue
End Enum
