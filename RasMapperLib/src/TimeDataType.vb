''' <summary>
''' Identifies three methods to specify timesteps.
''' </summary>
Public Enum TimeDataType
	''' <summary>
	''' SimulationStart is 0, so an unset field defaults to it.
	''' </summary>
	SimulationStart
       Absolute
       Processed
End Enum
