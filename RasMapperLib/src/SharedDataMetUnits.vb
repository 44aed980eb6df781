Partial Public Class SharedData
    ''' <summary>Depth units of precipitation for the project's unit system: inches or millimeters.</summary>
    Public Shared ReadOnly Property PrecipLengthUnits As Global.Utility.Units.Length
        Get
            If Units = EnumUnits.SIUnits Then Return Global.Utility.Units.Length.Millimeters
            Return Global.Utility.Units.Length.Inches
        End Get
    End Property

    ''' <summary>Wind speed units for the project's unit system: feet or meters per second.</summary>
    Public Shared ReadOnly Property WindSpeedUnits As Global.Utility.Units.WindSpeed
        Get
            If Units = EnumUnits.SIUnits Then Return Global.Utility.Units.WindSpeed.MetersPerSecond
            Return Global.Utility.Units.WindSpeed.FeetPerSecond
        End Get
    End Property
End Class
