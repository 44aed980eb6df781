Imports System
Imports Geospatial.GDALAssist
Imports Geospatial.Rasters

''' <summary>
''' Specifies the minimum functionality that any layer has that supports velocities 
''' must implement.  Partially used in particle tracking related software.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Interface IVelocityLayer
       Inherits IAnimatingLayer

       ''' <summary>
       ''' Populates the given multi-dimensional float arrays with the current
       ''' velocities for the given layer at the given time and location.
       ''' I.e., upon return, [ span (i.e., time) ][x] and [ span (i.e., time) ][y] are
       ''' "linked". 
       ''' </summary>
       ''' <remarks>NOTE: This is a performance-sensitive methods; arrays are assumed to be properly sized.</remarks>
       Sub GetCurrentVelocities(ByRef vx() As Single, ByRef vy() As Single, Optional ByRef velMag() As Single = Nothing)

   End Interface
