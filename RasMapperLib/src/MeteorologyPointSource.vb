''' <summary>
''' Identifies a point meteorology source: DSS, a table, or Unknown.
''' </summary>
Public Enum MeteorologyPointSource
    DSS
    Table
    Unknown
End Enum
