Imports System.Collections.Generic

''' <summary>
''' Specifies functionality that layers which contain control points must implement
''' to support modified layers.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Interface IContainsControlPointsLayer

    ''' <summary>
    ''' Returns the number of features in the layer.
    ''' </summary>
    Function FeatureCount() As Integer

    ''' <summary>
    ''' Returns the point on the polyline at the given index that is nearest to the given point.
    ''' </summary>
    Function NearestPointOnPolyline(idx As Integer, pt As PointM) As PointOnPolyline

    ''' <summary>
    ''' Returns the longest distance between a control point and an adjacent vertex for the given crtlPtFID.
    '''
    ''' Checks all perimeters containing the given crtlPtFID.
    '''
    ''' Used to maintain consistent ControlPoint Feature IDs between perimeters because the point is only
    ''' absolutely identified by the Feature ID and the Reach Code. Therefore, if Modified perimeters are
    ''' each free to move around - including different objects - you must implement a consistency tolerance
    ''' to "retain" around a point consistent Feature ID without allowing points in that tolerance to get
    ''' an arbitrary Feature ID. This gaurantees that the Top of Wall for a given perimeter will not change
    ''' between two perimeters.
    ''' </summary>
    Function GetElevPtTolerance(fid As Integer) As Single

    ''' <summary>
    ''' Returns the elevation of this layer at the given point, assuming the given point interesects it.
    ''' </summary>
    ''' <remarks>
    ''' This method was factored out of ElevationRingLayer.GetControlPointValue in order to solve a
    ''' deadlock found in the ElevControlPtDeltaWorkspace (SyncTargetByDeltaInWorkspace).</remarks>
    Function GetLayerValueAtPoint(pt As PointM, useObstructions As Boolean) As Single

    ''' <summary>
    ''' Gets the element point that needs to be changed based on this delta point.
    ''' Hashed by FID of the ModifiedArea which uses the returned element point.
    ''' </summary>
    Function GetElevationChangingPointOnAllPerimeters(crtlPtFID As Integer) As Dictionary(Of Integer, PointM)

    ''' <summary>
    ''' Uses the (sender, args) event handler shape, so an implementation can be attached with
    ''' AddHandler to an event that raises FeatureChangedEventArgs. Sender is typed as Object,
    ''' so an implementation cannot count on a particular layer type sending it. Values worked
    ''' out earlier for a control point FID, such as per-perimeter points or tolerances, may
    ''' need recomputing after this runs.
    ''' </summary>
    Sub ControlPointsChanged(sender As Object, args As FeatureChangedEventArgs)

    ''' <summary>
    ''' Plots the given control points as cross sectional lines.
    ''' </summary>
    Sub PlotCross(plot As Plot, g As IGraphics, points As Dictionary(Of Integer, PointM), sym As Symbology)

End Interface
