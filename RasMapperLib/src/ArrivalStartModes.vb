''' <summary>
''' A collection of methods for determining the start time
''' </summary>
''' <remarks></remarks>
Public Enum ArrivalStartModes
    ''' <summary>
    ''' We want to start all computations at the beginning of a layer
    ''' </summary>
    ''' <remarks></remarks>
    AtBeginning = 0

    ''' <summary>
    ''' The second item starts us at a continuous time. We will need to create a flag in the 
    ''' constructor to ask for this value. The cleanest way should be an event driven mechanism.
    ''' </summary>
    ''' <remarks></remarks>
    UseSimTime

    ''' <summary>
    ''' At a specific point in time
    ''' </summary>
    ''' <remarks></remarks>
    UseAbsDateTime
End Enum
