' Edits the symbology of the RAS map layers through a dialog of preview buttons. Each layer's
' Symbology is copied from SharedData.LayerSymbology into a private working field when the form is
' built. Point, line and fill buttons open a picker, and the handler replaces only the part that
' was picked before storing the result back through SetSymbol, which is keyed on the button name.
' Paint handlers read the same fields through GetSymbol to draw each preview. Nothing reaches the
' shared symbology until Apply copies the fields over and reassigns symbology on the loaded
' layers; the Defaults button only refills the fields.
Imports System.IO, System.Drawing.Drawing2D

Public Class MapperOptionRASLayers

    Private _defaultWidthforPolygons As Integer = 2


    ''' <summary>
    ''' These will contain the current results when dialogs are dismissed
    ''' </summary>
    ''' <remarks></remarks>
    Private _rivers As Symbology = SharedData.LayerSymbology.Rivers
    Private _junctions As Symbology = SharedData.LayerSymbology.Junctions
    Private _riverstations As Symbology = SharedData.LayerSymbology.RiverStations
    Private _xs As Symbology = SharedData.LayerSymbology.CrossSections
    Private _banklines As Symbology = SharedData.LayerSymbology.BankLines
    Private _flowpathlines As Symbology = SharedData.LayerSymbology.FlowPathLines
    Private _levees As Symbology = SharedData.LayerSymbology.Levees
    Private _structures As Symbology = SharedData.LayerSymbology.Structures
    Private _culvertGroups As Symbology = SharedData.LayerSymbology.CulvertGroups
    Private _culvertBarrels As Symbology = SharedData.LayerSymbology.CulvertBarrels
    Private _sa As Symbology = SharedData.LayerSymbology.StorageAreas
    Private _2d As Symbology = SharedData.LayerSymbology.D2Areas
    Private _breaklines As Symbology = SharedData.LayerSymbology.Breaklines
    Private _meshRegions As Symbology = SharedData.LayerSymbology.MeshRegions
    Private _errors As Symbology = SharedData.LayerSymbology.Errors
    Private _interpZ As Symbology = SharedData.LayerSymbology.InterpolationSurfaceZ
    Private _interpM As Symbology = SharedData.LayerSymbology.InterpolationSurfaceM


    ''' <summary>
    ''' The field initializers run before this body, so the working symbologies already hold the
    ''' shared values before the designer controls are created.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub


    Private Sub MapperOptionRASLayers_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Styling runs at load, after InitializeComponent has created the buttons. The border size
        ' set here is read back by line_Paint and polygon_Paint to inset their previews.
        SetAllButtons()
    End Sub

    ''' <summary>
    ''' Resets external results to 'xml-stored' defaults
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetToDefaults()
        ' Only the working fields change here. The shared symbology and the loaded layers keep
        ' their values until Apply runs, and any field not assigned below keeps whatever it
        ' already held.
        _rivers = DefaultSettings.Symbologies.Rivers
        _junctions = DefaultSettings.Symbologies.Junctions
        _riverstations = DefaultSettings.Symbologies.RiverStations
        _xs = DefaultSettings.Symbologies.CrossSections
        _banklines = DefaultSettings.Symbologies.Banklines
        _flowpathlines = DefaultSettings.Symbologies.Flowpathlines
        _levees = DefaultSettings.Symbologies.Levees
        _structures = DefaultSettings.Symbologies.Structures
        _culvertGroups = DefaultSettings.Symbologies.CulvertGroups
        _culvertBarrels = DefaultSettings.Symbologies.CulvertBarrels
        _sa = DefaultSettings.Symbologies.StorageAreas
        _2d = DefaultSettings.Symbologies.D2Areas
        _breaklines = DefaultSettings.Symbologies.Breaklines
        _errors = DefaultSettings.Symbologies.Errors
        _interpZ = DefaultSettings.Symbologies.InterpolationSurfaceZ
        _interpM = DefaultSettings.Symbologies.InterpolationSurfaceM
    End Sub

    ''' <summary>
    ''' Commits the working fields to SharedData.LayerSymbology, including fields that have no
    ''' button on this form, and then refreshes every layer already on the map.
    ''' </summary>
    Public Sub Apply()
        ' Set symbology to current settings
        SharedData.LayerSymbology.Rivers = _rivers
        SharedData.LayerSymbology.Junctions = _junctions
        SharedData.LayerSymbology.RiverStations = _riverstations
        SharedData.LayerSymbology.CrossSections = _xs
        SharedData.LayerSymbology.BankLines = _banklines
        SharedData.LayerSymbology.FlowPathLines = _flowpathlines
        SharedData.LayerSymbology.Levees = _levees
        SharedData.LayerSymbology.Structures = _structures
        SharedData.LayerSymbology.CulvertGroups = _culvertGroups
        SharedData.LayerSymbology.CulvertBarrels = _culvertBarrels
        SharedData.LayerSymbology.StorageAreas = _sa
        SharedData.LayerSymbology.D2Areas = _2d
        SharedData.LayerSymbology.Breaklines = _breaklines
        SharedData.LayerSymbology.Errors = _errors
        SharedData.LayerSymbology.InterpolationSurfaceZ = _interpZ
        SharedData.LayerSymbology.InterpolationSurfaceM = _interpM

        ' The shared values are assigned first, so the per-type lookup in the push runs after the
        ' new symbology is in place.
        PushSymbologyToAllCurrentLayers()
    End Sub

    ''' <summary>
    ''' Reassigns symbology on layers that are already loaded, so the new settings reach them
    ''' without reloading.
    ''' </summary>
    Private Sub PushSymbologyToAllCurrentLayers()
        Dim rm As RASMapper = SharedData.RasMapper
        ' If no mapper is open, there are no loaded layers, so Apply only updates the shared
        ' settings.
        If Not rm Is Nothing Then
            'the next call ensures that On-The-Fly currently loaded layers
            'get the updated default symbology
            Dim geoms As List(Of RASGeometry) = rm.GeometriesGroup.FindAllGeometries()
            ' Result geometries are added to the geometry list, so layers in both tree groups are
            ' updated in a single pass.
            geoms.AddRange(rm.ResultsGroup.FindAllGeometries())
            For Each geom As RASGeometry In geoms
                For Each dLayer As Layer In geom.Layers
                    Dim defaultSymbology As Symbology = Symbology.GetUserDefinedSymbology(dLayer.GetType())
                    ' Layer types that have no user-defined symbology keep their current symbology
                    ' and are not queued for redraw.
                    If defaultSymbology IsNot Nothing Then
                        dLayer.Symbology = defaultSymbology
                        rm.QueueRedrawTreeNode(dLayer)
                    End If
                Next
            Next
        End If

    End Sub

#Region " Plotting "
    ''' <summary>
    ''' Bank lines and bank stations have separate buttons but share one Symbology. The 2D area and
    ''' error layers each have three buttons, one for each part: point, line and fill.
    ''' </summary>
    Private Sub SetAllButtons()

        ' Set Line Buttons
        SetButton(btnRiver)
        SetButton(btnJunctions)
        SetButton(btnRiverStations)
        SetButton(btnXS)
        SetButton(btnBanklines)
        SetButton(btnBankStations)
        SetButton(btnFlowLines)
        SetButton(btnLevees)
        SetButton(btnStructures)
        SetButton(btnSA)


        SetButton(btn2DPoints)
        SetButton(btn2DLine)
        SetButton(btn2DFill)
        SetButton(btnBreaklines)
        SetButton(btnErrorsPoints)
        SetButton(btnErrorsLine)
        SetButton(btnErrorsFill)

    End Sub

    Private Sub SetButton(ByVal b As Button)
        b.FlatStyle = FlatStyle.Flat
        b.BackColor = Color.White
        With b
            .FlatAppearance.BorderColor = Color.LightGray
            .FlatAppearance.BorderSize = 2
            ' An alpha of 100 gives a translucent blue hover tint over the white button.
            .FlatAppearance.MouseOverBackColor = Color.FromArgb(100, 200, 200, 255)
        End With
    End Sub

    Private Sub point_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
                                                    Handles btnRiverStations.Click, btnBankStations.Click, btnJunctions.Click, _
                                                            btn2DPoints.Click, _
                                                            btnErrorsPoints.Click
        ' The point picker starts from the current point symbol. On OK, a new Symbology is built
        ' that keeps the existing pen and brush.
        Dim b As Button = DirectCast(sender, Button)
        Dim s As Symbology = GetSymbol(b)
        Dim symbolDlg As New SelectPointSymbol(s.PointSymbol)
        symbolDlg.StartPosition = FormStartPosition.CenterParent
        If DialogResult.OK = symbolDlg.ShowDialog(Me) Then
            s = New Symbology(s.Pen, s.PolygonBrush, symbolDlg.PointSymbol)
        End If
        ' On cancel, s is still the value returned by GetSymbol, so storing it back leaves the
        ' field unchanged.
        SetSymbol(b.Name, s)
        Me.lblRiver.Focus()    'to transfer focus from button after OK clicked on dialog box
    End Sub

    Private Sub point_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles _
                                                btnRiverStations.Paint, btnJunctions.Paint, btnBankStations.Paint, _
                                                btn2DPoints.Paint, _
                                                btnErrorsPoints.Paint

        Dim b As Button = DirectCast(sender, Button)
        Dim s As Symbology = GetSymbol(b)
        Dim g As Graphics = e.Graphics
        ' The symbol is drawn in a rectangle inset 2 px on each side. Its size comes from
        ' btn2DPoints, so every point preview uses that button's client size.
        Dim r As Rectangle = New Rectangle(2, 2, Me.btn2DPoints.ClientSize.Width - 4, Me.btn2DPoints.ClientSize.Height - 4)
        s.PointSymbol.Plot(g, r)

    End Sub

    Private Sub line_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
                                                    Handles btnRiver.Click, btnXS.Click, _
                                                            btnBanklines.Click, btnBreaklines.Click, _
                                                            btnFlowLines.Click, btn2DLine.Click, btnLevees.Click, _
                                                            btnStructures.Click, btnErrorsLine.Click

        Dim b As Button = DirectCast(sender, Button)
        Dim s As Symbology = GetSymbol(b)
        ' The pen picker starts from the current pen. On OK, only the pen is replaced, and the
        ' brush and point symbol are carried over.
        Dim penDlg As New SelectPen(s.Pen)
        penDlg.StartPosition = FormStartPosition.CenterParent
        If DialogResult.OK = penDlg.ShowDialog(Me) Then
            s = New Symbology(penDlg.Pen, s.PolygonBrush, s.PointSymbol)
        End If
        SetSymbol(b.Name, s)

        Me.lblRiver.Focus()    'to transfer focus from button after OK clicked on dialog box

    End Sub

    Private Sub line_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles _
                                                        btnRiver.Paint, btnXS.Paint, _
                                                        btnLevees.Paint, btnBanklines.Paint, _
                                                        btnBreaklines.Paint, btn2DLine.Paint, _
                                                        btnFlowLines.Paint, _
                                                        btnStructures.Paint, btnErrorsLine.Paint
        Dim b As Button = DirectCast(sender, Button)
        Dim s As Symbology = GetSymbol(b)
        Dim g As Graphics = e.Graphics
        ' For example, with the border size of 2 set in SetButton and a button 60 by 24, the
        ' preview line runs from x 4 to x 56 at y 12.
        Dim midpoint As Integer = b.Height \ 2
        Dim bb As Integer = b.FlatAppearance.BorderSize
        g.DrawLine(s.Pen, 2 * bb, midpoint, b.Width - 2 * bb, midpoint)
    End Sub

    Private Sub polygon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
                                                    Handles btnSA.Click, btnErrorsFill.Click, btn2DFill.Click
        Dim b As Button = DirectCast(sender, Button)
        Dim s As Symbology = GetSymbol(b)
        Dim brushDlg As New SelectBrush(s.PolygonBrush)
        brushDlg.StartPosition = FormStartPosition.CenterParent
        ' Unlike the point and line handlers, the field is written only when OK is pressed. A
        ' cancel leaves it untouched.
        If DialogResult.OK = brushDlg.ShowDialog(Me) Then
            'dont do style and color assignment here - just pick color and style
            s = New Symbology(s.Pen, brushDlg.Brush, s.PointSymbol)
            SetSymbol(b.Name, s)
        End If
        Me.lblRiver.Focus()    'to transfer focus from button after OK clicked on dialog box

    End Sub
    Private Sub polygon_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles _
                                                btnSA.Paint, btnErrorsFill.Paint, btn2DFill.Paint

        Dim b As Button = DirectCast(sender, Button)
        Dim s As Symbology = GetSymbol(b)
        Dim g As Graphics = e.Graphics
        Dim borwd As Integer = CInt(s.Pen.Width)
        ' The first inset is the flat border plus one pixel. With the border size of 2 from
        ' SetButton, that is 3, and a white 2-px frame is drawn there.
        Dim bb As Integer = b.FlatAppearance.BorderSize + 1
        Dim oi As Integer = 2
        Dim r0 As New Rectangle(bb, bb, b.ClientSize.Width - 2 * bb, b.ClientSize.Height - 2 * bb)
        Dim outlinePen As New Pen(Color.White, oi)
        g.DrawRectangle(outlinePen, r0)
        outlinePen.Dispose()
        ' The inset grows by half the layer's pen width so the fill and its outline stay inside
        ' the white frame. With a pen width of 3, CInt(3 + 1.5) rounds 4.5 to even, giving 4. A 40
        ' by 24 client area then fills the rectangle (4, 4, 32, 16).
        bb = CInt(bb + borwd / 2)
        Dim r1 As New Rectangle(bb, bb, b.ClientSize.Width - 2 * bb, b.ClientSize.Height - 2 * bb)
        g.FillRectangle(s.PolygonBrush, r1)
        ' The outline uses the brush color with alpha forced to 255, so a translucent fill still
        ' shows a solid edge at the layer's pen width.
        outlinePen = New Pen(Color.FromArgb(255, s.PolygonBrush.Color.R, s.PolygonBrush.Color.G, s.PolygonBrush.Color.B), s.Pen.Width)
        g.DrawRectangle(outlinePen, r1)
        outlinePen.Dispose()
    End Sub
#End Region

#Region " Getters and Setters "
    Private Function GetSymbol(ByVal b As Button) As Symbology
        Dim s As Symbology = Nothing
        ' Button names not listed here return Nothing, and the click and paint handlers would then
        ' dereference Nothing. Every button wired to a handler must therefore appear in this list.
        Select Case b.Name
            Case "btnRiver" : s = _rivers
            Case "btnJunctions" : s = _junctions
            Case "btnRiverStations" : s = _riverstations
            Case "btnXS" : s = _xs
            Case "btnBanklines" : s = _banklines
            ' Both bank buttons return the same field, so editing either one changes both
            ' previews.
            Case "btnBankStations" : s = _banklines
            Case "btnFlowLines" : s = _flowpathlines
            Case "btnLevees" : s = _levees
            Case "btnStructures" : s = _structures
            Case "btnSA" : s = _sa
            ' All three 2D buttons share one Symbology. Each button's click handler replaces only
            ' its own part: point, pen or brush.
            Case "btn2DPoints", "btn2DLine", "btn2DFill" : s = _2d
            Case "btnBreaklines" : s = _breaklines
            Case "btnErrorsPoints", "btnErrorsLine", "btnErrorsFill" : s = _errors
        End Select
        Return s
    End Function

    Private Sub SetSymbol(ByVal layername As String, ByVal sym As Symbology)
        ' This must stay in step with GetSymbol. A name missing here is ignored silently, so an
        ' edit made on that button would be lost.
        Select Case layername
            Case "btnRiver" : _rivers = sym
            Case "btnJunctions" : _junctions = sym
            Case "btnRiverStations" : _riverstations = sym
            Case "btnXS" : _xs = sym
            Case "btnBanklines" : _banklines = sym
            Case "btnBankStations" : _banklines = sym
            Case "btnFlowLines" : _flowpathlines = sym
            Case "btnLevees" : _levees = sym
            Case "btnStructures" : _structures = sym
            Case "btnSA" : _sa = sym
            Case "btn2DPoints", "btn2DLine", "btn2DFill" : _2d = sym
            Case "btnBreaklines" : _breaklines = sym
            Case "btnErrorsPoints", "btnErrorsLine", "btnErrorsFill" : _errors = sym
        End Select
    End Sub
#End Region

    Private Sub btnDefaults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefaults.Click
        ResetToDefaults()
        ' Refresh repaints the form and its buttons, so the previews show the reset fields. The
        ' shared settings stay unchanged until Apply is called.
        Me.Refresh()
    End Sub

End Class
