''' <summary>
''' Identifies a gridded meteorology source: DSS, one raster, several rasters, or Unknown.
''' </summary>
Public Enum MeteorologyGriddedSource
    DSS
    SingleRaster
    MultipleRaster
    Unknown
End Enum
