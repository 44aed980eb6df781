Option Strict On
Imports System.Drawing

''' <summary>
''' Represents a point feature
''' </summary>
''' <remarks></remarks>
<DebuggerDisplay("({X}, {Y})")> _
Public Class Point
    Inherits Feature

    ''' <summary>
    ''' Constructors without Z or M store NaN, which HasZ and HasM treat as "no value".
    ''' </summary>
    Public Sub New(ByVal x As Double, ByVal y As Double)
        Me.New(x, y, Double.NaN, Double.NaN)
    End Sub

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Me.New(x, y, z, Double.NaN)
    End Sub

    Public Sub New(ByVal ptD As Point2Double)
        Me.New(ptD.X, ptD.Y, Double.NaN, Double.NaN)
    End Sub


    ''' <summary>
    ''' Copies the four values, so later changes to either point do not reach the other.
    ''' </summary>
    Public Sub New(ByVal pt As Point)
        Me.New(pt.X, pt.Y, pt.Z, pt.M)
    End Sub


    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal m As Double)
        _x = x
        _y = y
        _z = z
        _m = m
    End Sub

    ''' <summary>
    ''' Supports properties with RasMapperMath.PointM.
    ''' Within RasMapper, we aim to use RasMapperLib.Point.
    ''' </summary>
    ''' <param name="PointM"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal PointM As PointM)
        _x = PointM.X
        _y = PointM.Y
        _z = PointM.Z
        _m = PointM.M
    End Sub

    ''' <summary>
    ''' Needs at least two tokens; with fewer, parts(1) throws IndexOutOfRangeException. A token
    ''' that fails to parse becomes 0 because TryParse sets its output to 0, so a bad Z or M
    ''' token gives 0 and HasZ or HasM is True. Parsing uses the current culture. Repeated
    ''' spaces create empty tokens, which parse as 0 and shift the later values.
    ''' </summary>
    Public Sub New(ByVal spaceSeperatedStrings As String)
        Dim parts As String() = spaceSeperatedStrings.Split(" "c)
        Double.TryParse(parts(0), _x)
        Double.TryParse(parts(1), _y)
        If parts.Count > 2 Then
            Double.TryParse(parts(2), _z)
        Else
            _z = Double.NaN
        End If
        If parts.Count > 3 Then
            Double.TryParse(parts(3), _m)
        Else
            _m = Double.NaN
        End If
    End Sub

    ''' <summary>
    ''' Represents the distance in map units between two linear features
    ''' </summary>
    ''' <param name="point">Represents the linear feature that we are determining the distance to</param>
    ''' <returns>Returns a double value that represents the number of map-units / meters that this point is away from another point</returns>
    ''' <remarks></remarks>
    ''' <exclude/>
    Public Function DistanceTo(ByVal point As Point) As Double

        ' A Nothing argument returns NaN instead of throwing. Only X and Y are used.
        If point Is Nothing Then Return Double.NaN

        Return Math.Sqrt((point.X - _x) ^ 2 + (point.Y - _y) ^ 2)

    End Function

    Public Function DistanceTo(ByVal x As Double, ByVal y As Double) As Double
        ' A NaN x returns at once; a NaN y also gives NaN through the arithmetic.
        If Double.IsNaN(x) Then Return Double.NaN

        Return Math.Sqrt((x - _x) ^ 2 + (y - _y) ^ 2)
    End Function

    ''' <summary>
    ''' Returns the centroid (mean center) of this feature, considering point weighting at vertices.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Centroid() As RasMapperLib.PointM
        ' The centroid of a single point is the point itself, with Z and M carried along.
        Return Me.PointM
    End Function

    ''' <summary>
    ''' Helper function that creates a new point That has the same properties as the current point but has a new z-value.
    ''' </summary>
    Public Function SetZ(ByVal z As Double) As Point

        ' Returns a new Point and leaves this one unchanged, unlike SetZTemporary.
        Return New Point(_x, _y, z, _m)

    End Function

    ''' <summary>
    ''' Helper function that creates a new point That has the same properties as the current point but has a new m-value.
    ''' </summary>
    Public Function SetM(ByVal m As Double) As Point

        Return New Point(_x, _y, _z, m)

    End Function

#Region " Fundamental Datatype "

    ''' <summary>
    ''' Changes this instance in place. Every holder of the reference sees the new value, and
    ''' the MD5 hash and SummaryText change with it.
    ''' </summary>
    Public Sub SetZTemporary(ByVal zz As Double)
        _z = zz
    End Sub

    Public Sub SetMTemporary(ByVal mm As Double)
        _m = mm
    End Sub

    Protected _x As Double
    Protected _y As Double
    Protected _z As Double
    Protected _m As Double

    ''' <summary>
    ''' Returns the x-coordinate of the point
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property X() As Double
        Get
            Return _x
        End Get
    End Property

    ''' <summary>
    ''' Returns the y-coordinate of the point
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Y() As Double
        Get
            Return _y
        End Get
    End Property

    ''' <summary>
    ''' Returns the z-coordinate of the point
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Z As Double
        Get
            Return _z
        End Get
    End Property

    ''' <summary>
    ''' Returns the m-coordinate of the point
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property M As Double
        Get
            Return _m
        End Get
    End Property

    ''' <summary>
    ''' Returns the rasterM version of this point
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PointM() As PointM
        Dim out As PointM
        ' All four values are copied, including NaN for an absent Z or M.
        out.X = _x : out.Y = _y : out.Z = _z : out.M = _m
        Return out
    End Function

    ''' <summary>
    ''' Appends values uniquely defining this feature onto a MD5 summary hash.
    ''' </summary>
    ''' <param name="hash"></param>
    ''' <remarks></remarks>
    Public Overrides Sub MD5HashAppend(ByVal hash As Utility.Hash)
        ' Z and M take part in the hash, so points with the same X and Y but different Z hash
        ' differently.
        hash.Add(New Double() {_x, _y, _z, _m})
    End Sub
#End Region

#Region " Feature Type Descriptors "

    ''' <summary>
    ''' Represents the textual ID of the feature
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return "Point" & PointLabel(HasZ, HasM)
    End Function

    Public Overrides ReadOnly Property SummaryText As String
        Get
            ' Values use the current culture's number format. Z and M are appended only when
            ' they are not NaN, for example "1,2" or "1,2,3".
            Dim out = _x.ToString & "," & _y.ToString
            If HasZ Then out &= "," & _z.ToString
            If HasM Then out &= "," & _m.ToString
            Return out
        End Get
    End Property

#End Region

#Region " Comparative Functions "

    ''' <summary>
    ''' Exact comparison of X and Y only; Z and M are ignored. Any feature that is not a Point
    ''' gives False, and a NaN coordinate never matches.
    ''' </summary>
    Public Overrides Function EqualXY(ByVal feature As Feature) As Boolean
        If TypeOf feature Is Point Then
            Dim pt As Point = DirectCast(feature, Point)
            If _x = pt.X AndAlso _y = pt.Y Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Represents if these two feature have a matching x-and-y location within a certain distance from one another
    ''' </summary>
    ''' <param name="feature">Represents the feature that we are comparing this feature to</param>
    ''' <param name="Tolerance">How much leniency do we have in these coordinate matching?</param>
    ''' <returns>
    ''' Returns true if both the x and y coordinates of the point match within the tolerance distance
    ''' </returns>
    ''' <remarks></remarks>
    ''' <exclude/>
    Public Overloads Function EqualXY(ByVal feature As Feature, ByVal Tolerance As Double) As Boolean
        If TypeOf feature Is Point Then
            Dim pt As Point = DirectCast(feature, Point)
            ' The tolerance applies to each axis separately, so the test region is a square,
            ' not a circle. With Tolerance 1, an offset of (0.8, 0.8) matches even though the
            ' distance is about 1.13.
            If Math.Abs(_x - pt.X) <= Tolerance AndAlso Math.Abs(_y - pt.Y) <= Tolerance Then Return True
        End If
        Return False
    End Function

#End Region

#Region " Selection  "

    ''' <summary>
    ''' Represents if a given feature is close to a given location
    ''' </summary>
    ''' <param name="PointM">Represents the location that we are selecting features near</param>
    ''' <param name="nearDistance">Represents a tolerance for how close we need to be in order to be selected</param>
    ''' <returns>
    ''' Returns true if either the x AndAlso y coordinates of the point are near their respective coordinates
    ''' </returns>
    ''' <remarks></remarks>
    Public Overrides Function SpatialSelect(ByVal PointM As PointM,
                                            ByVal nearDistance As Double) _
                                        As Boolean
        Return PointM.CloseTo(_x, _y, nearDistance)
    End Function

    ''' <summary>
    ''' Represents if a given feature is entirely or partially within an extent rectangle
    ''' </summary>
    ''' <param name="extent">Represents the spatial extent that we are interested in</param>
    ''' <returns>
    ''' Returns true if the coordinates of this point are within the spatial extent
    ''' </returns>
    ''' <remarks></remarks>
    Public Overloads Function SpatialSelect(ByVal extent As Extent) As Boolean
        Return extent.Contains(Me)
    End Function

    ''' <summary>
    ''' Represents a point near the 'center' of the feature from which we ought drawn associated labels
    ''' </summary>
    ''' <param name="layer"> Represents the feature layer whose labelling scheme is being replicated</param>
    ''' <returns>Returns the PointM to draw the feature labels at</returns>
    ''' <remarks></remarks>
    Public Overrides Function LabelPoint(ByVal layer As FeatureLayer) As PointM
        ' Method accepts an FL in case the feature needs it for deciding
        ' on poly/line tie-downs, for example.

        Return Me.PointM

    End Function

#End Region

#Region " Properties: Feature Extent "

    ''' <summary>
    ''' Represents if the point has a value associated with the z-coordinate of the point
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property HasZ As Boolean
        Get
            ' NaN is the only marker for a missing Z; any other value, including 0, counts as
            ' present.
            Return Not Double.IsNaN(_z)
        End Get
    End Property

    ''' <summary>
    ''' Represents if the point has a value associated with the m-coordinate of the point
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property HasM As Boolean
        Get
            Return Not Double.IsNaN(_m)
        End Get
    End Property

    ''' <summary>
    ''' Represents the largest X coordinate contained in the feature.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property MaxX As Double
        Get
            ' A point's extent collapses onto itself, so every minimum equals its maximum.
            Return _x
        End Get
    End Property

    ''' <summary>
    ''' Represents the smallest X coordinate contained in the feature.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property MinX As Double
        Get
            Return _x
        End Get
    End Property

    ''' <summary>
    ''' Represents the largest Y coordinate contained in the feature.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property MaxY As Double
        Get
            Return _y
        End Get
    End Property


    Public Overrides ReadOnly Property MinY As Double
        Get
            Return _y
        End Get
    End Property

    ''' <summary>
    ''' Represents the largest Z coordinate contained in the feature.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property MaxZ As Double
        Get
            Return _z
        End Get
    End Property

    ''' <summary>
    ''' Represents the smallest Z coordinate contained in the feature.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property MinZ As Double
        Get
            Return _z
        End Get
    End Property

    ''' <summary>
    ''' Represents the largest M coordinate contained in the feature.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property MaxM As Double
        Get
            Return _m
        End Get
    End Property

    ''' <summary>
    ''' Represents the smallest M coordinate contained in the feature.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property MinM As Double
        Get
            Return _m
        End Get
    End Property

    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean
        Get
            ' A NaN X or Y means the point has no usable extent.
            If Double.IsNaN(_x) Then
                Return False
            ElseIf Double.IsNaN(_y) Then
                Return False
            End If
            Return True
        End Get
    End Property

#End Region

#Region " Properties: Feature Rendering "

    ''' <summary>
    ''' These flags are fixed for points: only the point symbol is used, and Count is always 1.
    ''' </summary>
    Private _UsesPointSymbol As Boolean = True
    Private _UsesPen As Boolean = False
    Private _UsesBrush As Boolean = False
    Private _UsesSurfaceFill As Boolean = False
    Private _Count As Integer = 1

    ''' <summary>
    ''' Returns true if the feature uses the layer point-symbol to render
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property UsesPointSymbol() As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPen() As Boolean
        Get
            Return _UsesPen
        End Get
    End Property

    Public Overrides ReadOnly Property UsesBrush() As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill() As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of subfeatures within this features.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return _Count
        End Get
    End Property

    ''' <summary>
    ''' Plots the feature to the image, clipping the point as necessary
    ''' </summary>
    ''' <param name="plot">Represents the plot parameters that we are using to determine what to include or discard</param>
    ''' <param name="g">Represents the GDI plotting context</param>
    ''' <param name="symbology">Represents the symbology that we should plot the points with</param>
    ''' <returns>Returns true if this point was drawn and not skipped.</returns>
    ''' <remarks></remarks>
    ''' <exclude/>
    Public Overrides Function PlotFeature(plot As Plot, g As Graphics, symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        'plotOptions as defined here has no plot options to modify rendering with

        Dim raster As RasterM = plot.Raster
        ' Points outside the raster are not drawn and return False. Only X and Y decide this.
        If raster.Contains(_x, _y) Then
            symbology.PointSymbol.Plot(g, raster.Col(_x), raster.Row(_y))
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Draws some representation of itself on the given graphics context
    ''' </summary>
    ''' <param name="raster">Represents the raster that describes the plotting area</param>
    ''' <param name="g">Represents the GDI plotting context</param>
    ''' <param name="symbology">Represents the way that we want to render the point</param>
    ''' <returns>Returns True If the point was within the spatial scope of the graphics context, and Not skipped.</returns>
    ''' <remarks></remarks>
    ''' <exclude/>
    Public Overrides Function PlotGraphic(raster As RasterM,
                                          g As Graphics,
                                          symbology As Symbology) As Boolean
        Return Me.PointM.PlotGraphic(raster, g, symbology)
    End Function

#End Region

#Region " Shapefile: Save Out "

    ''' <summary>
    ''' Represents the ordered coordinate values of this point separated by one comma.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToCSString() As String
        Return Me.PointM.ToCSString
    End Function

    ''' <summary>
    ''' Returns text-formatted ordered coordinate values of this point separated by one comma.
    ''' This is useful for sending FeatureLayer text out to a file.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToCSString(ByVal xyFormat As String, ByVal zmFormat As String) As String

        Return Me.PointM.ToCSString(xyFormat, zmFormat)

    End Function

    ''' <summary>
    ''' Represents the ordered coordinate values of this point separated by tab.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToTabSString() As String
        Return Me.PointM.ToTabSString
    End Function

#End Region

#Region " IEditableFeature Members "

    Public Overrides Function GetMutableView() As EditLayers.IEditableFeature
        ' The editable view is a separate copy. Edits on it reach no existing Point; Save
        ' returns a new one.
        Return New PointEditable(Me)
    End Function

#End Region

#Region "Plot Configuration"

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return GetAvailablePlotOptions(debugMode)
    End Function

    ''' <summary>
    ''' The base PlotOptions available to all points
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetAvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        ' A new empty list is returned on each call, so callers may add to it without
        ' affecting other callers.
        Return New List(Of PlotOption)
    End Function
#End Region

End Class

''' <summary>
''' Represents a way to modify an point feature layer
''' </summary>
''' <remarks></remarks>
''' <exclude/>
Public Class PointEditable
    Inherits Point
    Implements EditLayers.IEditableFeature

    ''' <summary>
    ''' Starts from a copy of pt's four values, so edits change only this instance.
    ''' </summary>
    Sub New(ByVal pt As Point)
        MyBase.New(pt)
    End Sub

    Sub New(ByVal pt As PointM)
        MyBase.New(pt)
    End Sub

    Private Function IEditableFeature_Save() As Feature Implements EditLayers.IEditableFeature.Save
        Return Save()
    End Function

    Public Function Save() As Point
        ' Returns a snapshot; later transforms on this editable view do not affect it.
        Return New Point(X, Y, Z, M)
    End Function

#Region " Edit Functions "

    Public Sub TransformFeature(ByVal transformer As Transform) Implements EditLayers.IEditableFeature.TransformFeature
        ' All four values are read back from ptr after the call, so Z and M change too if the
        ' transform changes them.
        Dim ptr As PointM = Me.PointM
        transformer.TransformPointM(ptr)
        _x = ptr.X
        _y = ptr.Y
        _z = ptr.Z
        _m = ptr.M
    End Sub

    Public Sub TransformPoint(ByVal transformer As Transform, ByVal index As Integer) Implements EditLayers.IEditableFeature.TransformPoint
        ' A point has one vertex, so index is not used and the whole point is transformed.
        Dim ptr As PointM = Me.PointM
        transformer.TransformPointM(ptr)
        _x = ptr.X
        _y = ptr.Y
        _z = ptr.Z
        _m = ptr.M
    End Sub

    ''' <summary>
    ''' The single vertex moves once, whatever indexes are given (none leaves it in place).
    ''' </summary>
    Public Sub TransFormPoints(ByVal transformer As Transform, ByVal indexes As IList(Of Integer)) Implements EditLayers.IEditableFeature.TransFormPoints
        If indexes.Count > 0 Then TransformPoint(transformer, 0)
    End Sub

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)>
    Public Sub Hidden()
        ' Do nothing: hide from editor.
    End Sub

    ''' <summary>
    ''' A point has exactly one vertex, so removing or adding vertices always throws.
    ''' </summary>
    Public Sub DeletePoints(ByVal indexes As System.Collections.Generic.IList(Of Integer)) Implements EditLayers.IEditableFeature.DeletePoints
        Throw New Exception("Bad DeletePoints call to Point")
    End Sub

    Public Sub InsertPoint(ByVal point As PointM, ByVal index As Integer) Implements EditLayers.IEditableFeature.InsertPoint
        Throw New Exception("Bad InsertPoint call to Point")
    End Sub

    Public Function Point(ByVal index As Integer) As PointM Implements EditLayers.IEditableFeature.Point
        ' index is ignored; the single vertex is always returned.
        Return Me.PointM
    End Function

    Public Function GetPoints(ByVal indices() As Integer) As PointM() Implements EditLayers.IEditableFeature.GetPoints
        Dim output(0) As PointM
        output(0) = Me.PointM
        Return output
    End Function

    Public Sub DeletePoints(ByVal start As Integer, ByVal count As Integer) Implements EditLayers.IEditableFeature.DeletePoints
        Throw New Exception("Bad DeletePoints call to PointM")
    End Sub

    Public Sub InsertPoints(ByVal startIdx As Integer, ByVal points As IList(Of PointM)) Implements EditLayers.IEditableFeature.InsertPoints
        Throw New Exception("Bad InsertPoints call to Point")
    End Sub

    Public Sub InsertPoints(ByVal sortedIndexes As IList(Of Integer), ByVal points As IList(Of PointM)) Implements EditLayers.IEditableFeature.InsertPoints
        Throw New Exception("Bad InsertPoints call to Point")
    End Sub
#End Region

End Class
