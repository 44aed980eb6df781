''' <summary>
''' Specifies the minimum functionality of a layer that has RiverStation (RS) data.
''' </summary>
Public Interface IHasRRRSLayer
    ''' <summary>
    ''' Gets or sets the number of decimal places to display for RS data.
    ''' </summary>
    Property RiverStationDecimalPlaces() As Integer

    ''' <summary>
    ''' Gets or sets the units that RS data is stored as.
    ''' </summary>
    Property UnitsRiverStation() As SharedData.EnumRSUnits
End Interface
