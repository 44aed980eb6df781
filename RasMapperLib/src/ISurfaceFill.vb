Imports System.Collections.Generic
Imports System.Drawing

''' <summary>
''' Identifies the different types of methods (fill+labeling) for raster values surface fill
''' </summary>
Public Enum SurfaceFillType
    ''' <summary>
    ''' Interpolation from given values in a raster, colors are 'stretched', but 
    ''' grouped by defined colorscale specification
    ''' </summary>
    InterpolatedStretched
    ''' <summary>
    ''' The exact values are association with banded values, for each distinguishable band, the same, "interpolated" color is used 
    ''' </summary>
    InterpolatedDiscreteBands
    ''' <summary>
    ''' The exact value is associated with discrete values.  Ranges determine how to handle this value.
    ''' </summary>
    DiscreteValues
End Enum

''' <summary>
''' Specifies functionality relating to surface fill.
''' </summary>
Public Interface ISurfaceFill
    ''' <summary>
    ''' The fill type sets how colors and legend values are banded. AvailableSurfaceFillTypes
    ''' lists the types allowed in the gray transparent scheme.
    ''' </summary>
    Property SurfaceFillType() As SurfaceFillType
    ''' <summary>
    ''' Alpha is a Byte, so opacity is limited to 0 through 255.
    ''' </summary>
    Property Alpha() As Byte

    ''' <summary>
    ''' Returns the types of SurfaceFills that can be applied when this SurfaceFill is in the
    ''' gray transparent color scheme.
    ''' </summary>
    ReadOnly Property AvailableSurfaceFillTypes() As IList(Of SurfaceFillType)

    ''' <summary>
    ''' Gets this SurfaceFill's ColorScale.
    ''' </summary>
    ReadOnly Property ColorScale() As ColorScale

    ''' <summary>
    ''' Indicates whether or not this SurfaceFill should use the dataset's
    ''' min/max or the assigned min/max for the given time step.
    ''' </summary>
    ReadOnly Property UseDatasetMinMax() As Boolean

    ''' <summary>
    ''' Returns whether or not the given SurfaceFill has the same properties
    ''' as this SurfaceFill.
    ''' </summary>
    Function Matches(other As ISurfaceFill) As Boolean

    ''' <summary>
    ''' Saves this SurfaceFill to XML.
    ''' </summary>
    Function XMLSave(doc As System.Xml.XmlDocument) As System.Xml.XmlElement

    ''' <summary>
    ''' Works like XMLSave but compares against a base fill. Use Matches with the same base to
    ''' know ahead of time whether any difference exists. Loading the result back needs the same
    ''' base to rebuild the full fill.
    ''' </summary>
    Function XMLSaveIfDifferent(doc As System.Xml.XmlDocument, base As ISurfaceFill) As System.Xml.XmlElement

    ''' <summary>
    ''' Loads the XML into this SurfaceFill.
    ''' </summary>
    Sub XMLLoad(ele As System.Xml.XmlElement)

    ''' <summary>
    ''' Modifies the given height to include the height necessary to plot
    ''' the legend values for a this SurfaceFill.
    ''' </summary>
    Sub ModifyGivenBackgroundRectangleVertical(ByRef height As Integer)

    ''' <summary>
    ''' Plots the legend values for this SurfaceFill.
    ''' </summary>
    ''' <param name="font">font if drawn horizontally</param>
    Sub PlotLegendValuesVertical(g As IGraphics, rect As Rectangle, Optional font As Font = Nothing, Optional fontHeight As Integer = 8, Optional valueToStringShim As Func(Of Double, String) = Nothing)


    ''' <summary>
    ''' Plots the legend for this SurfaceFill.
    ''' </summary>
    ''' <param name="fontHeight">height of the font if the font is null</param>
    Sub PlotLegend(g As IGraphics, rect As Rectangle, Optional horizontal As Boolean = True, Optional plotColors As Boolean = True, Optional plotValues As Boolean = True, Optional font As Font = Nothing, Optional fontHeight As Integer = 8)

    ''' <summary>
    ''' Gets the string format to apply to the ToString() method when
    ''' converting values to strings for the legend.
    ''' </summary>
    Function GetStringFormat() As String

    ''' <summary>
    ''' Gets the minimum and maximum value.
    ''' </summary>
    Sub GetMaxMin(ByRef minValue As Object, ByRef maxValue As Object)

    ''' <summary>
    ''' Writes the ARGB colour of each value into outputColorBuf; cells holding nodata are left as
    ''' they are.
    ''' </summary>
    Sub ParallelPaint(nodata As Single, values() As Single, outputColorBuf() As Integer)
End Interface
