''' <summary>
''' Supplies paired column names and disk names for the near spacing, far spacing and near repeats
''' values of breakline enforcement.
''' </summary>
Public Interface IEnforceBreaklineLayer
    ReadOnly Property NearSpacingColumnName As String
    ReadOnly Property NearSpacingDiskName As String

    ReadOnly Property FarSpacingColumnName As String
    ReadOnly Property FarSpacingDiskName As String

    ReadOnly Property NearRepeatsColumnName As String
    ReadOnly Property NearRepeatsDiskName As String
End Interface
