' Choices for combining depth and velocity, including the Froude number.
Namespace Render
Public Enum DepthVelocityMethod
    DepthTimesVelocity = 0
    DepthTimesVelocitySquared = 1
    Froude = 2
End Enum
End Namespace
