Imports System.Drawing

''' <summary>
''' temporary functionality to plot things on the screen
''' </summary>
''' <remarks></remarks>
Public Interface IGraphic
    Function PlotGraphic(raster As RasterM, g As Graphics, symbology As Symbology) As Boolean
End Interface
