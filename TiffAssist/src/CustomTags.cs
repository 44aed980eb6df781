namespace TiffAssist
{
    /// <summary>
    /// Tiff custom tags for the attribute TIFFTAGS in the TIFF
    /// IFDs.
    /// </summary>
    public enum CustomTags
    {
        /// <summary>
        /// The simple geokeys are used with
        /// the 33922 tag. The bytes are:
        /// [0] KeyDirectoryVersion = 1
        /// [1] KeyRevision = 1
        /// [2] MinorRevision = 2
        /// [3] NumberOfKeys
        /// </summary>
        GeoKeyDirectory = 34735,

        /// <summary>
        /// Reference to Object TiePoint sets:
        /// (I0, J0, K0) --> (X0, Y0, Z0), which
        /// represents tiepoint pairs in the Raster (I,J,K)
        /// [usually (I,J,K) = (i,j,0) ] and
        /// ModelSpace X, Y, Z. The ModelSpace (X,Y,Z)
        /// are the Projection Coordinate Systems (PCS) or
        /// either (Longitude, Latitude, Height) for
        /// geographic (Lat, Long) El;lipsoid/Datum systems.
        /// Multiple (I,J,K)-->(X,Y,Z) tiepoints may
        /// be given to establish a more comprehensive
        /// and accurate transformation model.
        /// Nomrally the GeoTransformationMatrix CustomTag 34264
        /// is used to establish an exact transformation.
        /// The default I0, J0, K0 value is (0,0,0)
        /// </summary>
        ModelTiepoint = 33922,

        ModelPixelScale = 33550,

        /// <summary>
        /// This is an array of 64 bit doubles which hold tags
        /// used within the GeoDirectory.
        /// </summary>
        GeoDoubleParams = 34736,

        /// <summary>
        /// This is an array of 8 bit ascii bytes which holds tags
        /// used within the GeoDirectory.
        /// </summary>
        GeoAsciiParams = 34737,
        GDAL_METADATA = 42112,
        NODATA = 42113,
        /// <summary>
        /// NULL_TILE is not a standard TIFF tag number.
        /// </summary>
        NULL_TILE = 44444
    }
}
