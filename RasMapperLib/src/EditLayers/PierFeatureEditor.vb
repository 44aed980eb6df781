Imports RasMapperLib.EditLayers.EditOperations
Imports H5Assist
Imports Geospatial.Core
Imports Geospatial.Rendering

Namespace EditLayers
''' <summary>
''' Edits pier features on a PierFeatureLayer. The Overlay* values are both the template for the
''' next pier placed and the shape of its preview, and every Set* method records its change as one
''' undo step.
''' </summary>
Public Class PierFeatureEditor
    Inherits AffineFeatureEditor

    Private Const DefaultWidth As Double = 5
    Private Const DefaultAngleRotation As Double = 0
    Private Const DefaultLength As Double = 20

    ''' <summary>
    ''' These start at the defaults and are overwritten from the last pier when the layer is not
    ''' empty.
    ''' </summary>
    Private _overlayWidth As Double = DefaultWidth
    Private _overlayBodyLength As Double = DefaultLength
    Private _overlayTopCapRadiusY As Double = 1
    Private _overlayBottomCapRadiusY As Double = 1
    Private _overlayTopCapType As Type = GetType(Ellipse)
    Private _overlayBotCapType As Type = GetType(Ellipse)
    Private _overlayAngleRotation As Double = DefaultAngleRotation
    Private _overlayShowBody As Boolean = True
    Private _overlayShowTopCap As Boolean = True
    Private _overlayShowBottomCap As Boolean = True

    Private _pierLayer As PierFeatureLayer

    ''' <summary>
    ''' Set in the constructor from whether the last pier has a body.
    ''' </summary>
    Public Property OverlayShowBody As Boolean
        Get
            Return _overlayShowBody
        End Get
        Set(value As Boolean)
            _overlayShowBody = value
        End Set
    End Property
    Public Property OverlayShowTopCap As Boolean
        Get
            Return _overlayShowTopCap
        End Get
        Set(value As Boolean)
            _overlayShowTopCap = value
        End Set
    End Property
    Public Property OverlayShowBottomCap As Boolean
        Get
            Return _overlayShowBottomCap
        End Get
        Set(value As Boolean)
            _overlayShowBottomCap = value
        End Set
    End Property

    Public Property OverlayWidth As Double
        Get
            Return _overlayWidth
        End Get
        Set(value As Double)
            ' Negative values are ignored and the old value is kept; zero is accepted and means
            ' the part is absent.
            If value >= 0 Then
                _overlayWidth = value
            End If
        End Set
    End Property

    Public Property OverlayBodyHeight As Double
        Get
            Return _overlayBodyLength
        End Get
        Set(value As Double)
            If value >= 0 Then
                _overlayBodyLength = value
            End If
        End Set
    End Property

    Public Property OverlayTopCapRadiusY As Double
        Get
            Return _overlayTopCapRadiusY
        End Get
        Set(value As Double)
            If value >= 0 Then
                _overlayTopCapRadiusY = value
            End If
        End Set
    End Property

    Public Property OverlayBottomCapRadiusY As Double
        Get
            Return _overlayBottomCapRadiusY
        End Get
        Set(value As Double)
            If value >= 0 Then
                _overlayBottomCapRadiusY = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any value is accepted; no range is enforced here.
    ''' </summary>
    Public Property OverlayAngleRotation As Double
        Get
            Return _overlayAngleRotation
        End Get
        Set(value As Double)
            _overlayAngleRotation = value
        End Set
    End Property

    ''' <summary>
    ''' ONLY types of Ellipse and Traingle are acceptable
    ''' </summary>
    ''' <returns></returns>
    Public Property OverlayTopCapType As Type
        Get
            Return _overlayTopCapType
        End Get
        Set(value As Type)
            ' The type is not checked here; Nothing means no top cap.
            _overlayTopCapType = value
        End Set
    End Property

    ''' <summary>
    ''' ONLY types of Ellipse and Traingle are acceptable
    ''' </summary>
    ''' <returns></returns>
    Public Property OverlayBotCapType As Type
        Get
            Return _overlayBotCapType
        End Get
        Set(value As Type)
            ' The type is not checked here; Nothing means no bottom cap.
            _overlayBotCapType = value
        End Set
    End Property

    Public Overrides ReadOnly Property Type As Type = GetType(Pier)

    Public Sub New(pierLayer As PierFeatureLayer)
        MyBase.New(pierLayer)

        _pierLayer = pierLayer

        ' On an empty layer the field defaults stay in place. Otherwise the last pier, at index
        ' FeatureCount - 1, seeds every overlay value, so a new pier copies the shape of the
        ' previous one.
        If pierLayer.FeatureCount() > 0 Then
            '
            'Set Width Default from last feature
            '
            OverlayShowBody = pierLayer.Pier(pierLayer.FeatureCount() - 1).Body IsNot Nothing
            If OverlayShowBody Then
                OverlayWidth = pierLayer.Pier(pierLayer.FeatureCount() - 1).Body.Width
                ' The setter ignores negative values, so only a zero width reaches this check, and
                ' it falls back to DefaultWidth (5).
                If _overlayWidth <= 0 Then
                    OverlayWidth = DefaultWidth
                End If
                OverlayBodyHeight = pierLayer.Pier(pierLayer.FeatureCount() - 1).Body.Height
                If OverlayBodyHeight <= 0 Then
                    OverlayBodyHeight = DefaultLength
                End If
            Else
                ' With no body, width starts at 0 and is taken from a cap below.
                OverlayWidth = 0D
                OverlayBodyHeight = 0D
            End If
            '
            'Set Top Cap Defaults based on last feature
            '
            OverlayShowTopCap = pierLayer.Pier(pierLayer.FeatureCount() - 1).TopCap IsNot Nothing
            If OverlayShowTopCap Then
                ' A cap sets the overlay width only when there is no body. An ellipse gives 2 ×
                ' RadiusX (RadiusX 3 gives width 6); a triangle gives its Width.
                Dim topCapOverrideWidth As Boolean = Not OverlayShowBody
                ' A cap that is neither Ellipse nor Triangle leaves the type and radius as they
                ' were.
                If TypeOf _pierLayer.Pier(pierLayer.FeatureCount() - 1).TopCap Is Ellipse Then
                    OverlayTopCapRadiusY = (CType(pierLayer.Pier(pierLayer.FeatureCount() - 1).TopCap, Ellipse)).RadiusY
                    OverlayTopCapType = GetType(Ellipse)
                    If topCapOverrideWidth Then
                        OverlayWidth = (CType(pierLayer.Pier(pierLayer.FeatureCount() - 1).TopCap, Ellipse)).RadiusX * 2
                    End If
                ElseIf TypeOf _pierLayer.Pier(pierLayer.FeatureCount() - 1).TopCap Is Triangle Then
                    ' A triangle cap's height is stored as a radius: Height 4 gives
                    ' OverlayTopCapRadiusY 2, and AddNewFeature hands that radius back on.
                    OverlayTopCapRadiusY = (CType(pierLayer.Pier(pierLayer.FeatureCount() - 1).TopCap, Triangle)).Height / 2
                    OverlayTopCapType = GetType(Triangle)
                    If topCapOverrideWidth Then
                        OverlayWidth = (CType(pierLayer.Pier(pierLayer.FeatureCount() - 1).TopCap, Triangle)).Width
                    End If
                End If
            Else
                ' A Nothing cap type means the pier has no such cap; AddNewFeature sends it as -1.
                OverlayTopCapType = Nothing
                OverlayTopCapRadiusY = 0D
            End If
            '
            'Set Bottom Cap Defaults based on last feature
            '
            OverlayShowBottomCap = pierLayer.Pier(pierLayer.FeatureCount() - 1).BottomCap IsNot Nothing
            If OverlayShowBottomCap Then
                ' The bottom cap sets the width only when there is neither a body nor a top cap.
                Dim topCapOverrideWidth As Boolean = Not OverlayShowBody AndAlso Not OverlayShowTopCap
                If TypeOf _pierLayer.Pier(pierLayer.FeatureCount() - 1).BottomCap Is Ellipse Then
                    OverlayBottomCapRadiusY = (CType(pierLayer.Pier(pierLayer.FeatureCount() - 1).BottomCap, Ellipse)).RadiusY
                    OverlayBotCapType = GetType(Ellipse)
                    If topCapOverrideWidth Then
                        OverlayWidth = (CType(pierLayer.Pier(pierLayer.FeatureCount() - 1).BottomCap, Ellipse)).RadiusX * 2
                    End If
                ElseIf TypeOf _pierLayer.Pier(pierLayer.FeatureCount() - 1).BottomCap Is Triangle Then
                    OverlayBottomCapRadiusY = (CType(pierLayer.Pier(pierLayer.FeatureCount() - 1).BottomCap, Triangle)).Height / 2
                    OverlayBotCapType = GetType(Triangle)
                    If topCapOverrideWidth Then
                        OverlayWidth = (CType(pierLayer.Pier(pierLayer.FeatureCount() - 1).BottomCap, Triangle)).Width
                    End If
                End If
            Else
                OverlayBotCapType = Nothing
                OverlayBottomCapRadiusY = 0D
            End If
            '
            'set rotation default based on last feature 
            '
            OverlayAngleRotation = pierLayer.Pier(pierLayer.FeatureCount() - 1).AngleRotation
        End If

    End Sub

    ''' <summary>
    ''' Add a new feature onto the map.
    ''' </summary>
    ''' <param name="raster"></param>
    ''' <param name="mousePt">point on the map where we should add the new feature</param>
    ''' <returns>true on success</returns>
    Protected Overrides Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean
        ' The new pier is expected at index FeatureCount, so the selection is built with that fid
        ' before the add runs.
        Dim fid As Integer = _pierLayer.FeatureCount()
        Dim selection As New SelectedFeature(fid)

        '
        'create the feature that might be added assuming
        'the add operation is a success.
        'This is to support undo
        '
        Dim topCapTypeAsInt As Integer
        ' -1 is the value passed for "no top cap"; any other type goes through Pier.CapTypeToInt.
        If OverlayTopCapType Is Nothing Then
            topCapTypeAsInt = -1
        Else
            topCapTypeAsInt = Pier.CapTypeToInt(OverlayTopCapType)
        End If

        Dim botCapTypeAsInt As Integer
        If OverlayBotCapType Is Nothing Then
            botCapTypeAsInt = -1
        Else
            botCapTypeAsInt = Pier.CapTypeToInt(OverlayBotCapType)
        End If

        ' The values are positional, in this order: angle, width, body height, top radiusY, top
        ' cap type, bottom radiusY, bottom cap type. The operation is pushed to the undo stack, so
        ' one undo removes the new pier.
        Dim addOperation As New RasMapperLib.EditLayers.EditOperations.AddFeature(Me, selection, mousePt, New Double() {OverlayAngleRotation, OverlayWidth, OverlayBodyHeight, OverlayTopCapRadiusY, topCapTypeAsInt, OverlayBottomCapRadiusY, botCapTypeAsInt})
        ExecutePushUndo(addOperation, False)

        'remove all selected features
        _pierLayer.SelectedFeatures.ClearSelection()

        'select the a new added feature    
        _pierLayer.SelectedFeatures.Add(selection)
        Return True
    End Function


    ''' <summary>
    ''' set the body side length (both width and height) for features. There must be an existing rectangular body for this agruement to make update.
    ''' </summary>
    ''' <param name="fids">feature identifier</param>
    ''' <param name="newWidthHeight">The new body side length</param>
    Public Sub SetBodySideLength(fids As IList(Of Integer), newWidthHeight As Double)
        ' All replacements are gathered and pushed as one MultiEditOperation, so one undo reverts
        ' every fid. If any fid has no body, the exception is thrown before anything is pushed, so
        ' no pier changes.
        Dim operation As New List(Of EditOperation)()
        Dim rectangle As RectangleFeature
        For Each fid In fids
            If (_pierLayer.Pier(fid).Body Is Nothing) Then
                Throw New NullReferenceException("Can't set the body side length because the body is nothing")
            End If
            ' The body is rebuilt square at the pier's center, keeping the body's own rotation.
            rectangle = New RectangleFeature(_pierLayer.Pier(fid).Center, newWidthHeight, newWidthHeight, _pierLayer.Pier(fid).Body.AngleRotation)
            operation.Add(New ReplaceFeature(Me, fid, New Pier(_pierLayer.[Pier](fid).[Center], rectangle, _pierLayer.[Pier](fid).TopCap, _pierLayer.[Pier](fid).BottomCap, _pierLayer.[Pier](fid).AngleRotation)))
        Next

        Me.ExecutePushUndo(New MultiEditOperation(Me, operation), False)
    End Sub

    ''' <summary>
    ''' set the body side length (both width and height). There must be an existing rectangular body for this agruement to make update.
    ''' </summary>
    ''' <param name="fid"> feature identifier</param>
    ''' <param name="newWidthHeight">  The new body side length.</param>
    Public Sub SetBodySideLength(fid As Integer, newWidthHeight As Double)
        Dim list As New List(Of Integer)() From {fid}

        Me.SetBodySideLength(list, newWidthHeight)
    End Sub
    ''' <summary>
    ''' set the width to the new value. If a pier has a body then the body width is about equal to the pier width. 
    ''' So the body of the pier will be set as a result.
    ''' However, if a pier does not have a body but only a top cap and a bottom cap,
    ''' the caps are set to the width value while their heights are preserved.
    ''' </summary>
    ''' <param name="fids">The feature identifier list</param>
    ''' <param name="newWidth"> The new width value </param>
    Public Sub SetWidth(fids As IList(Of Integer), newWidth As Double)
        Dim operation As New List(Of EditOperation)()
        For Each fid In fids
            ' When a body exists, only the body width changes; the caps keep their current size.
            If _pierLayer.Pier(fid).Body IsNot Nothing Then
                Dim newBody As New RectangleFeature(_pierLayer.Pier(fid).Center, newWidth, _pierLayer.Pier(fid).Body.Height, _pierLayer.Pier(fid).Body.AngleRotation)
                operation.Add(New ReplaceFeature(Me, fid, New Pier(_pierLayer.Pier(fid).Center, newBody, _pierLayer.Pier(fid).TopCap, _pierLayer.Pier(fid).BottomCap, _pierLayer.Pier(fid).AngleRotation)))
            ElseIf _pierLayer.Pier(fid).TopCap IsNot Nothing OrElse _pierLayer.Pier(fid).BottomCap IsNot Nothing Then
                Dim ellipseTop As AffineFeature = Nothing
                Dim ellipseBottom As AffineFeature = Nothing
                If _pierLayer.Pier(fid).TopCap Is Nothing = False Then
                    If TypeOf _pierLayer.[Pier](fid).TopCap Is Ellipse Then
                        Dim eT As Ellipse = DirectCast(_pierLayer.[Pier](fid).TopCap, Ellipse)
                        ' An ellipse takes half the width as RadiusX (width 10 gives RadiusX 5),
                        ' while a triangle takes the full width; each keeps its height and
                        ' rotation.
                        ellipseTop = New Ellipse(_pierLayer.[Pier](fid).TopCap.Center, newWidth / 2, eT.RadiusY, _pierLayer.[Pier](fid).TopCap.AngleRotation, EllipseSection.Top)
                    ElseIf TypeOf _pierLayer.[Pier](fid).TopCap Is Triangle Then
                        Dim tT As Triangle = DirectCast(_pierLayer.Pier(fid).TopCap, Triangle)
                        ellipseTop = New Triangle(_pierLayer.[Pier](fid).TopCap.Center, newWidth, tT.Height, _pierLayer.[Pier](fid).TopCap.AngleRotation, False)
                    Else
                        Throw New NotImplementedException("Unsupported type for top cap.")
                    End If
                End If

                If _pierLayer.Pier(fid).BottomCap Is Nothing = False Then
                    If TypeOf _pierLayer.Pier(fid).BottomCap Is Ellipse Then
                        Dim eT As Ellipse = DirectCast(_pierLayer.Pier(fid).BottomCap, Ellipse)
                        ellipseBottom = New Ellipse(_pierLayer.Pier(fid).BottomCap.Center, newWidth / 2, eT.RadiusY, _pierLayer.Pier(fid).BottomCap.AngleRotation, EllipseSection.Bottom)
                    ElseIf TypeOf _pierLayer.Pier(fid).BottomCap Is Triangle Then
                        Dim tT As Triangle = DirectCast(_pierLayer.Pier(fid).BottomCap, Triangle)
                        ellipseBottom = New Triangle(_pierLayer.Pier(fid).BottomCap.Center, newWidth, tT.Height, _pierLayer.[Pier](fid).BottomCap.AngleRotation, False)
                    Else
                        Throw New NotImplementedException("Unsupported type for bottom cap")
                    End If
                End If

                ' A cap that was absent stays Nothing in the rebuilt pier.
                operation.Add(New ReplaceFeature(Me, fid, New Pier(_pierLayer.Pier(fid).Center, _pierLayer.Pier(fid).Body, ellipseTop, ellipseBottom, _pierLayer.Pier(fid).AngleRotation)))
            Else
                ' A pier with no body and no caps throws here, and nothing is pushed for the other
                ' fids either.
                Throw New ArgumentException("There is no part of the pier that can accept this width change. (Missing a body, topcap, and bottom cap)")
            End If
        Next

        Me.ExecutePushUndo(New MultiEditOperation(Me, operation), False)
    End Sub

    ''' <summary>
    ''' set the width to the new value. If a pier has a body then the body width is about equal to the pier width. 
    ''' So the body of the pier will be set as a result.
    ''' However, if a pier does not have a body but only a top cap and a bottom cap,
    ''' the caps are set to the width value while their heights are preserved.
    ''' </summary>
    ''' <param name="fid"> The feature identifier </param>
    ''' <param name="newWith"> The new width value </param>
    Public Sub SetWidth(fid As Integer, newWith As Double)
        Dim list As New List(Of Integer)() From {
            fid
        }
        Me.SetWidth(list, newWith)
    End Sub

    ''' <summary>
    ''' Set the body height to the new value. There must be avalid body for the selected feature.
    ''' </summary>
    ''' <param name="fids">The feature identifier list</param>
    ''' <param name="newHeight">The new body height</param>
    Public Sub SetBodyHeight(fids As IList(Of Integer), newHeight As Double)
        ' Like the other setters, all changes go into one undo step, and a missing body throws
        ' before anything changes.
        Dim operation As New List(Of EditOperation)()
        Dim rectangle As RectangleFeature
        For Each fid In fids
            If (_pierLayer.Pier(fid).Body Is Nothing) Then
                Throw New NullReferenceException("Can't set the body height because the body is nothing")
            End If
            rectangle = New RectangleFeature(_pierLayer.Pier(fid).Center, _pierLayer.Pier(fid).Body.Width, newHeight, _pierLayer.Pier(fid).Body.AngleRotation)
            operation.Add(New ReplaceFeature(Me, fid, New Pier(_pierLayer.[Pier](fid).[Center], rectangle, _pierLayer.[Pier](fid).TopCap, _pierLayer.[Pier](fid).BottomCap, _pierLayer.[Pier](fid).AngleRotation)))
        Next

        Me.ExecutePushUndo(New MultiEditOperation(Me, operation), False)
    End Sub
    ''' <summary>
    ''' Set the body height to the new value. There must be avalid body for the selected feature.
    ''' </summary>
    ''' <param name="fid">The feature identifier </param>
    ''' <param name="newHeight">The new body height </param>
    Public Sub SetBodyHeight(fid As Integer, newHeight As Double)
        Dim list As New List(Of Integer)() From {fid}
        Me.SetBodyHeight(list, newHeight)
    End Sub

    ''' <summary>
    ''' Set the radius of the y-axis of the ellipsed top cap to the new value.
    ''' </summary>
    ''' <param name="fid">The feature identifier </param>
    ''' <param name="newRadiusY">The new radius of y-axis of the ellipse top cap </param>
    Public Sub SetTopCapRadiusY(fid As Integer, newRadiusY As Double)
        Dim list As New List(Of Integer)() From {
            fid
        }

        Me.SetTopCapRadiusY(list, newRadiusY)
    End Sub

    ''' <summary>
    ''' 	Set the radius of the y-axis of the ellipsed top cap to the new value.
    ''' </summary>
    ''' <param name="fids">The feature identifier list</param>
    ''' <param name="newRadiusY">The new radius of y-axis of the ellipse top cap</param>
    Public Sub SetTopCapRadiusY(fids As IList(Of Integer), newRadiusY As Double)
        Dim operation As New List(Of EditOperation)()
        For Each fid In fids
            If _pierLayer.[Pier](fid).TopCap Is Nothing Then
                Throw New NullReferenceException("Can't set the top cap radiusY because the topCap is nothing")
            End If
            Dim ellipseTop As AffineFeature

            If TypeOf _pierLayer.Pier(fid).TopCap Is Ellipse Then
                ' The cap is rebuilt at the pier's center. A triangle's height is twice the
                ' radius, so radiusY 1.5 gives height 3.
                ellipseTop = New Ellipse(_pierLayer.Pier(fid).Center, DirectCast(_pierLayer.Pier(fid).TopCap, Ellipse).RadiusX, newRadiusY, _pierLayer.Pier(fid).AngleRotation, EllipseSection.Top)
            ElseIf TypeOf _pierLayer.Pier(fid).TopCap Is Triangle Then
                ellipseTop = New Triangle(_pierLayer.Pier(fid).Center, DirectCast(_pierLayer.Pier(fid).TopCap, Triangle).Width, newRadiusY * 2, _pierLayer.Pier(fid).AngleRotation, False)
            Else
                Throw New NotImplementedException("Unsupported type for top cap ")
            End If

            operation.Add(New ReplaceFeature(Me, fid, New Pier(_pierLayer.Pier(fid).Center, _pierLayer.Pier(fid).Body, ellipseTop, _pierLayer.Pier(fid).BottomCap, _pierLayer.Pier(fid).AngleRotation)))
        Next

        Me.ExecutePushUndo(New MultiEditOperation(Me, operation), False)
    End Sub

    ''' <summary>
    ''' Set the radius of the y-axis of the ellipsed bottom cap to the new value.
    ''' </summary>
    ''' <param name="fid">The feature identifier</param>
    ''' <param name="newRadiusY">The new radius of y-axis of the ellipse bottom cap</param>
    Public Sub SetBottomCapRadiusY(fid As Integer, newRadiusY As Double)
        Dim list As New List(Of Integer)() From {fid}
        Me.SetBottomCapRadiusY(list, newRadiusY)
    End Sub

    ''' <summary>
    ''' 	Set the radius of the y-axis of the ellipsed bottom cap to the new value.
    ''' </summary>
    ''' <param name="fids">The feature identifier list </param>
    ''' <param name="newRadiusY">The new radius of y-axis of the ellipse bottom cap</param>
    Public Sub SetBottomCapRadiusY(fids As IList(Of Integer), newRadiusY As Double)
        Dim operation As New List(Of EditOperation)()
        For Each fid In fids
            If _pierLayer.[Pier](fid).BottomCap Is Nothing Then
                Throw New NullReferenceException("Can't set the top cap radiusY because the topCap is nothing")
            End If
            Dim ellipseBottom As AffineFeature

            If TypeOf _pierLayer.Pier(fid).BottomCap Is Ellipse Then
                ' The cap is rebuilt at the pier's center with the cap's own rotation. A
                ' triangle's height is twice the radius.
                ellipseBottom = New Ellipse(_pierLayer.Pier(fid).Center, DirectCast(_pierLayer.Pier(fid).BottomCap, Ellipse).RadiusX, newRadiusY, _pierLayer.Pier(fid).BottomCap.AngleRotation, EllipseSection.Bottom)
            ElseIf TypeOf _pierLayer.Pier(fid).BottomCap Is Triangle Then
                ellipseBottom = New Triangle(_pierLayer.Pier(fid).Center, DirectCast(_pierLayer.Pier(fid).BottomCap, Triangle).Width, newRadiusY * 2, _pierLayer.Pier(fid).BottomCap.AngleRotation, False)
            Else
                Throw New NotImplementedException("Unsupported type for top cap ")
            End If

            operation.Add(New ReplaceFeature(Me, fid, New Pier(_pierLayer.[Pier](fid).[Center], _pierLayer.[Pier](fid).Body, _pierLayer.[Pier](fid).TopCap, ellipseBottom, _pierLayer.[Pier](fid).AngleRotation)))
        Next

        ExecutePushUndo(New MultiEditOperation(Me, operation), False)
    End Sub

    ''' <summary>
    ''' Set the angle rotation of the feature to the given value.
    ''' </summary>
    ''' <param name="fids">The feature identifier list</param>
    ''' <param name="newAngle">The new angle rotation value</param>
    Public Sub SetAngleRotation(fids As IList(Of Integer), newAngle As Double)
        Dim operation As New List(Of EditOperation)()

        For Each fid In fids
            Dim newBody As RectangleFeature = _pierLayer.Pier(fid).Body
            Dim newTopCap As AffineFeature = _pierLayer.Pier(fid).TopCap
            Dim newBottomCap As AffineFeature = _pierLayer.Pier(fid).BottomCap
            'Obtain the parameters of the constructor of the Pier.
            Dim newWidth As Double = 0D
            Dim newTopCapType As Type = Nothing
            Dim newTopCapRadiusY As Double = 0D
            Dim newBotCapType As Type = Nothing
            Dim newBotCapRadiusY As Double = 0D

            ' Width comes from the body if there is one, else from the top cap, else from the
            ' bottom cap. An ellipse cap gives 2 × RadiusX (RadiusX 2.5 gives width 5); a triangle
            ' cap gives its Width, and its Height / 2 becomes the radiusY.
            If newBody IsNot Nothing Then
                newWidth = newBody.Width
            End If
            If newTopCap IsNot Nothing Then
                If TypeOf newTopCap Is Ellipse Then
                    If newBody Is Nothing Then newWidth = 2 * DirectCast(newTopCap, Ellipse).RadiusX
                    newTopCapRadiusY = DirectCast(newTopCap, Ellipse).RadiusY
                    newTopCapType = GetType(Ellipse)
                ElseIf TypeOf newTopCap Is Triangle Then
                    If newBody Is Nothing Then newWidth = DirectCast(newTopCap, Triangle).Width
                    newTopCapRadiusY = DirectCast(newTopCap, Triangle).Height / 2
                    newTopCapType = GetType(Triangle)
                Else
                    Throw New NotImplementedException("Unsupported type for top cap")
                End If
            End If
            If newBottomCap IsNot Nothing Then
                If TypeOf newBottomCap Is Ellipse Then
                    If newBody Is Nothing AndAlso newTopCap Is Nothing Then newWidth = 2 * DirectCast(newBottomCap, Ellipse).RadiusX
                    newBotCapRadiusY = DirectCast(newBottomCap, Ellipse).RadiusY
                    newBotCapType = GetType(Ellipse)
                ElseIf TypeOf newBottomCap Is Triangle Then
                    If newBody Is Nothing AndAlso newTopCap Is Nothing Then newWidth = DirectCast(newBottomCap, Triangle).Width
                    newBotCapRadiusY = DirectCast(newBottomCap, Triangle).Height / 2
                    newBotCapType = GetType(Triangle)
                Else
                    Throw New NotImplementedException("Unsupported type for bottom cap")
                End If
            End If

            ' The pier is rebuilt from size parameters rather than by rotating its parts. Body
            ' height is 0 when there is no body, and a cap type left as Nothing is passed as no
            ' cap.
            operation.Add(New ReplaceFeature(Me, fid, New Pier(_pierLayer.Pier(fid).Center, newAngle, newWidth, If(newBody IsNot Nothing, newBody.Height, 0D), newTopCapRadiusY, newTopCapType, newBotCapRadiusY, newBotCapType)))
        Next
        Me.ExecutePushUndo(New MultiEditOperation(Me, operation), False)
    End Sub
    ''' <summary>
    ''' Set the angle rotation of the feature to the given value.
    ''' </summary>
    ''' <param name="fid">The feature identifier </param>
    ''' <param name="newAngle">The new angle rotation value </param>
    Public Sub SetAngleRotation(fid As Integer, newAngle As Double)
        Dim list As New List(Of Integer)() From {fid}
        Me.SetAngleRotation(list, newAngle)
    End Sub
    ''' <summary>
    ''' Every pier listed gets the same shape and angle; only its own center is kept.
    ''' </summary>
    Public Sub SetAll(fids As IList(Of Integer), newWidth As Double, newBodyHeight As Double, newTopCapRadiusY As Double,
                      newTopCapType As Type, newBotCapRadiusY As Double, newBotCapType As Type, newAngle As Double)
        Dim operation As New List(Of EditOperation)()
        For Each fid In fids
            operation.Add(New ReplaceFeature(Me, fid, New Pier(_pierLayer.Pier(fid).Center, newAngle, newWidth, newBodyHeight, newTopCapRadiusY, newTopCapType, newBotCapRadiusY, newBotCapType)))

        Next

        Me.ExecutePushUndo(New MultiEditOperation(Me, operation), False)
    End Sub

    ''' <summary>
    ''' There must be valid bodies for all selected features for this agrument to execute successfully.
    ''' </summary>
    ''' <param name="fid">The feature identifier</param>
    ''' <param name="newWidth">The new width for the body rectangle</param>
    ''' <param name="newBodyHeight">The new height for the body rectangle</param>
    ''' <param name="newTopCapRadiusY">The new topCapRadiusY value for the Pier top caps</param>
    ''' <param name="newTopCapType"> The topCapType could be Ellipse or Triangle. </param>
    ''' <param name="newBotCapRadiusY">The new botCapRadiuxY value for the Pier Bottom caps</param>
    ''' <param name="newBotCapType"> The botCapType could be Ellipse or Triangle. </param>
    ''' <param name="newAngle">The new Rotation Angle value</param>
    Public Sub SetAll(fid As Integer, newWidth As Double, newBodyHeight As Double, newTopCapRadiusY As Double,
                      newTopCapType As Type, newBotCapRadiusY As Double, newBotCapType As Type, newAngle As Double)
        Dim list As New List(Of Integer)() From {fid}
        SetAll(list, newWidth, newBodyHeight, newTopCapRadiusY, newTopCapType, newBotCapRadiusY, newBotCapType, newAngle)
    End Sub

    ''' <summary>
    ''' Snaps each center to the nearest multiple of align, one axis at a time. With align 10, X 23
    ''' leaves 3, which is under 5, so X becomes 20; X 27 leaves 7, so X becomes 30; X 25 leaves
    ''' exactly 5, which is not under half, so it rounds up to 30.
    ''' </summary>
    Public Sub SetAlignment(fids As IList(Of Integer), align As Double)
        Dim operation As New List(Of EditOperation)()
        For Each fid In fids
            Dim p As Pier = _pierLayer.Pier(fid)
            Dim pc As PointM = p.Center
            pc.X = SnapToGrid(pc.X, align)
            pc.Y = SnapToGrid(pc.Y, align)
            ' Only the center moves; body, caps and rotation are passed through unchanged, and all
            ' snapped piers go into one undo step.
            operation.Add(New ReplaceFeature(Me, fid, New Pier(pc, p.Body, p.TopCap, p.BottomCap, p.AngleRotation)))
        Next

        Me.ExecutePushUndo(New MultiEditOperation(Me, operation), False)
    End Sub
    Protected Overrides Sub RenderMovementOverlay(raster As RasterM, g As IGraphics)

        Dim symbology As Symbology = ActionSymbology
        'translate all selected features by changes in the affine scale.
        If MouseAction.HasControl Then
            For Each fid As Integer In _pierLayer.SelectedFeatures.FIDs()
                Dim p As Pier = _pierLayer.Pier(fid)
                If p IsNot Nothing Then
                    p.PlotFeatureWithTransform(raster, g, symbology, Transformer)
                End If
            Next
        End If
    End Sub
    Protected Overrides Sub RenderScaleOverlay(raster As RasterM, g As IGraphics)
        Dim symbology As Symbology = ActionSymbology
        Dim idx As Integer = 0
        For Each fid As Integer In _pierLayer.SelectedFeatures.FIDs()
            Dim testPier As Pier = _pierLayer.[Pier](fid)
            If testPier IsNot Nothing Then
                ' Without mouse control, the first selected pier found gets its bounding box back
                ' and the loop stops.
                If Not MouseAction.HasControl Then
                    _pierLayer.Pier(fid).CanDrawModificationBoundingBox = True
                    Return
                End If
                ' During scaling the Transformer must be a Translate; CType throws for any other
                ' type. Once the drag has moved at all, the stored pier's bounding box is hidden
                ' so only the preview's box is drawn.
                If CType(Transformer, Translate).DeltaX <> 0D OrElse CType(Transformer, Translate).DeltaY <> 0D Then
                    _pierLayer.Pier(fid).CanDrawModificationBoundingBox = False
                End If

                ' idx advances only for piers that were found, and it indexes SelectedFeatures
                ' alongside FIDs(), so both must list the selection in the same order.
                If _pierLayer.SelectedFeatures(idx).SelectedPoints.Count > 0 Then

                    ' Scaling is applied to a new Pier built from the stored parts, not to the
                    ' stored pier, so the preview does not move the feature itself.
                    Dim scaledPier As New Pier(testPier.Center, testPier.Body, testPier.TopCap, testPier.BottomCap, testPier.AngleRotation)
                    ' The first selected point names which bounding-box handle is being dragged,
                    ' and that decides how the scale is applied.
                    scaledPier.ScaleFeature(Transformer, CType(_pierLayer.SelectedFeatures(idx).SelectedPoints(0), ModificationBoundingBoxIndices))
                    scaledPier.PlotFeature(raster, g, symbology, Nothing)
                    scaledPier.PlotModificationBoundingBox(raster, g)
                End If

                idx += 1
            End If
        Next
    End Sub
    Protected Overrides Sub RenderRotationOverlay(raster As RasterM, g As IGraphics)
        Dim symbology As Symbology = ActionSymbology
        Dim idx As Integer = 0
        For Each fid As Integer In _pierLayer.SelectedFeatures.FIDs()
            Dim testPier As Pier = _pierLayer.[Pier](fid)
            If testPier IsNot Nothing Then
                If Not MouseAction.HasControl Then
                    _pierLayer.[Pier](fid).CanDrawModificationBoundingBox = True
                    Return
                End If
                ' During rotation the Transformer must be an Affine; CType throws for any other
                ' type. Any nonzero angle hides the stored pier's bounding box.
                If CType(Transformer, Affine).AngleRotationDegrees <> 0D Then
                    _pierLayer.[Pier](fid).CanDrawModificationBoundingBox = False
                End If
                If _pierLayer.SelectedFeatures(idx).SelectedPoints.Count > 0 Then

                    ' Rotation is applied to a new Pier built from the stored parts, not to the
                    ' stored pier.
                    Dim rotatedPier As New Pier(testPier.Center, testPier.Body, testPier.TopCap, testPier.BottomCap, testPier.AngleRotation)
                    rotatedPier.RotateFeature(Transformer)
                    rotatedPier.PlotFeature(raster, g, symbology, Nothing)
                    rotatedPier.PlotModificationBoundingBox(raster, g)
                End If

                idx += 1
            End If
        Next
    End Sub
    Protected Overrides Sub RenderAddNewOverlay(raster As RasterM, g As IGraphics)
        Dim symbology As Symbology = ActionSymbology
        ' The starting point of the mouse action is run through the Transformer, when one is set,
        ' so the preview follows the drag.
        Dim testPt As PointM = MouseAction.InitialPoint
        If Transformer IsNot Nothing Then
            Transformer.TransformPointM(testPt)
        End If

        ' No placement preview is drawn while a selected feature is still open.
        If _pierLayer.SelectedFeatures.GetFirstOpenFeature() IsNot Nothing Then
            Return
        End If

        ' The preview uses the same overlay values that AddNewFeature gives the new pier.
        Dim proposedPier As New Pier(testPt, OverlayAngleRotation, OverlayWidth, OverlayBodyHeight,
            OverlayTopCapRadiusY, OverlayTopCapType, OverlayBottomCapRadiusY, OverlayBotCapType)
        proposedPier.PlotFeature(raster, g, symbology, Nothing)

    End Sub
End Class
End Namespace
