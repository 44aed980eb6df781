''' <summary>
''' How is this object intended to be used
''' </summary>
''' <remarks></remarks>
Public Enum RasterMapBehavior
    ''' <summary>
    ''' always display on the live display. If we have more background than 
    ''' we need to, there is a good chance that we will dump a lot of stuff
    ''' </summary>
    ''' <remarks></remarks>
    Dynamic = 0

    ''' <summary>
    ''' When asked to go back to normal, then we should redraw this raster and keep it here.
    ''' </summary>
    ''' <remarks></remarks>
    Fixed = 1

    ''' <summary>
    ''' Try to draw this to the screen. If we can't do it well, then skip it
    ''' </summary>
    ''' <remarks></remarks>
    DynamicLag = 2
End Enum
