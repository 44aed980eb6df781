' Shows 2D flow area property tables for one mesh as six plot-and-table pairs, each a plot page
' and a grid page in its own tab control. The constructor maps every mesh to the flow area layer
' that owns it, resolves the key mesh's layer, sets up the plot models and labels, and gives each
' grid a precision toggle. The AddSeries overloads fill plots with line series. SetupTable
' rebuilds a grid from its paired plot when the table tab is chosen or the toggle is clicked, so
' series must be added before the grid can show data.
Imports System.ComponentModel
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.Series

''' <summary>
''' Form that allows quick evaluation of layer properties.
''' </summary>
Public Class MeshTablesPlotV2


    ''' <summary>
    ''' Enum of possible plot types
    ''' </summary>
    ''' <remarks>these coorespond to the property profile names on 
    ''' MeshFV2D and RASD2DFlowArea
    ''' </remarks>
    Public Enum PlotType
        CellVolumeElevation
        FaceAreaElevation
        FaceWettedPerimeter
        FaceManningsN
        FaceConveyance
        FaceProfile
    End Enum

    ''' <summary>
    ''' Every plot type except CellVolumeElevation counts as a face type.
    ''' </summary>
    Private Shared Function PlotTypeIsFace(pt As PlotType) As Boolean
        Return (pt <> PlotType.CellVolumeElevation)
    End Function

    Private _keyLayer As RASD2FlowArea
    Private _layerList As List(Of RASD2FlowArea)
    Private _keyMesh As MeshFV2D
    Private _keyFace As Integer
    Private _xaxis As Axes.Axis()
    Private _yaxis As Axes.Axis()
    ''' <summary>
    ''' The constructor loop overwrites this field, so it ends up holding only the last grid's menu
    ''' item. SetupTable reads item 0 of each grid's own menu instead.
    ''' </summary>
    Private _tsiNoRounding As ToolStripMenuItem

    Private _plots As OxyPlot.WindowsForms.PlotView()
    Private _dgvs As DataGridView()

    ''' <summary>
    ''' Filled in the constructor from every layer's meshes. It lets the key mesh be traced back to
    ''' its owning layer.
    ''' </summary>
    Private _meshDict As Dictionary(Of MeshFV2D, RASD2FlowArea)
    Private _meshList As List(Of MeshFV2D)

    Public Sub New(layers As List(Of RASD2FlowArea), keyMesh As MeshFV2D, keyFace As Integer)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _layerList = layers

        'Set Up Dictionary and Mesh list
        Me._meshDict = New Dictionary(Of MeshFV2D, RASD2FlowArea)
        ' Dictionary.Add throws if the same mesh instance appears twice, across layers or within
        ' one layer.
        For Each fa In layers
            For i = 0 To fa.FeatureCount - 1
                _meshDict.Add(fa.Meshes(i), fa)
            Next
        Next
        ' The indexer throws if keyMesh belongs to none of the given layers, so the caller must
        ' pass a mesh from one of them.
        Dim keyLayer = _meshDict(keyMesh)
        ' The position of the key mesh within its layer is needed for GetFeatureName below.
        Dim keyMeshIdx = keyLayer.Meshes.ToList.IndexOf(keyMesh)

        Me._meshList = _meshDict.Keys.ToList

        Dim keyGeom As String

        ' A result-file geometry is titled by its results name rather than its own geometry name.
        If keyLayer.Geometry.IsResultFile Then
            keyGeom = keyLayer.Geometry.Results.Name
        Else
            keyGeom = keyLayer.Geometry.Name
        End If

        ' Grid i and plot i belong together. SetupTables relies on both arrays using the same
        ' order.
        _dgvs = {Me.dgv1, Me.dgv2, Me.dgv3, Me.dgv4, Me.dgv5, Me.dgv6}
        _plots = {Me.plt1, Me.plt2, Me.plt3, Me.plt4, Me.plt5, Me.plt6}

        ' Must follow the _plots assignment, because InitPlotModels indexes _plots.
        InitPlotModels()

        Me._keyLayer = keyLayer
        Me._keyMesh = keyMesh
        Me._keyFace = keyFace
        ' A negative face index is clamped, so -1 is shown in the text box as 0.
        If _keyFace < 0 Then
            _keyFace = 0
        End If

        Me.Text = "2D Flow Area Property Tables - " & keyGeom

        Me.lblKeyGeom.Text = "Geometry: " & keyGeom
        Me.lblKeyMesh.Text = "Mesh: " & keyLayer.GetFeatureName(keyMeshIdx)

        Dim keyID As String = Me._keyFace.ToString

        Me.tbFIdx.Text = keyID

        ' Each grid gets its own context menu. Item 0 toggles full precision, and its handler
        ' captures that iteration's dgv and plt.
        For i As Integer = 0 To 5
            Dim dgv = _dgvs(i)
            Dim plt = _plots(i)
            dgv.ContextMenuStrip = New System.Windows.Forms.ContextMenuStrip
            Me._tsiNoRounding = dgv.ContextMenuStrip.Items.Add("Display in full precision (no rounding)", Nothing, Sub(ob, ev)
                                                                                                                       ' Row History context menu item click
                                                                                                                       Dim tsi = TryCast(ob, System.Windows.Forms.ToolStripMenuItem)
                                                                                                                       If tsi IsNot Nothing Then
                                                                                                                           tsi.Checked = Not tsi.Checked
                                                                                                                       End If
                                                                                                                       ' Rebuilding the table right away makes the new
                                                                                                                       ' precision setting take effect without switching
                                                                                                                       ' tabs.
                                                                                                                       SetupTable(dgv, plt)
                                                                                                                   End Sub)
        Next i

    End Sub

    ''' <summary>
    ''' Builds six fresh models, each with a bottom linear x axis (unit N/A, no title) added first
    ''' and an elevation y axis in short length units added second. SetupTable relies on this order,
    ''' with Axes(0) as x and Axes(1) as y, for its column headers.
    ''' </summary>
    Private Sub InitPlotModels()
        _xaxis = New OxyPlot.Axes.Axis(5) {}
        _yaxis = New OxyPlot.Axes.Axis(5) {}

        For i As Integer = 0 To 5
            Dim model As New PlotModel
            model.TitleFontSize = 12

            Dim xax As New LinearAxis
            xax.Position = AxisPosition.Bottom
            xax.Unit = "N/A"
            xax.MajorGridlineStyle = LineStyle.Solid
            xax.MinorGridlineStyle = LineStyle.Dot
            model.Axes.Add(xax)

            Dim ylin As New LinearAxis
            ylin.Title = "Elevation"
            ylin.Unit = SharedData.ShortLengthUnits
            ylin.MajorGridlineStyle = LineStyle.Solid
            ylin.MinorGridlineStyle = LineStyle.Dot
            model.Axes.Add(ylin)

            _plots(i).Model = model

        Next
    End Sub

    ''' <summary>
    ''' Only selecting page index 1, the table page, rebuilds the grid. Page 0 holds the plot.
    ''' </summary>
    Private Sub tabcntrl_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabCtrl1.SelectedIndexChanged, tabCtrl2.SelectedIndexChanged, tabCtrl3.SelectedIndexChanged, tabCtrl4.SelectedIndexChanged, tabCtrl5.SelectedIndexChanged, tabCtrl6.SelectedIndexChanged
        Dim tabCtrl = TryCast(sender, TabControl)
        If tabCtrl Is Nothing OrElse tabCtrl.SelectedIndex <> 1 Then Return
        SetupTable(DGVFromTab(tabCtrl), PlotFromTab(tabCtrl))
    End Sub

    ''' <summary>
    ''' Returns the grid placed on page 1 of the tab control, or Nothing if none is found.
    ''' </summary>
    Private Function DGVFromTab(tabCtrl As TabControl) As DataGridView
        For Each dgv In _dgvs
            If tabCtrl.TabPages(1).Contains(dgv) Then Return dgv
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the plot placed on page 0 of the tab control, or Nothing if none is found.
    ''' </summary>
    Private Function PlotFromTab(tabCtrl As TabControl) As OxyPlot.WindowsForms.PlotView
        For Each plt In _plots
            If tabCtrl.TabPages(0).Contains(plt) Then Return plt
        Next
        Return Nothing
    End Function

    Private Sub SetupTables()
        For i = 0 To 5
            SetupTable(_dgvs(i), _plots(i))
        Next
    End Sub

    Private Sub SetupTable(dgv As DataGridView, plt As OxyPlot.WindowsForms.PlotView)

        ' Values are rounded to 4 places by default, so 123.456789 becomes 123.4568. A value of -1
        ' means no rounding.
        Dim decimalPlaces As Integer = 4

        Dim tsiNoRounding = TryCast(dgv.ContextMenuStrip.Items(0), ToolStripMenuItem)
        If tsiNoRounding IsNot Nothing AndAlso tsiNoRounding.Checked Then
            decimalPlaces = -1
        End If

        ' The grid is rebuilt only when the plot holds exactly one series. With zero or several
        ' series the old grid content stays.
        If plt.Model.Series.Count = 1 Then
            dgv.SuspendLayout()
            dgv.DataSource = Nothing
            Dim dt As New DataTable
            ' The first column is a 1-based point number, so the third point shows as 3.
            dt.Columns.Add(New DataColumn(" ", GetType(Integer)))

            ' On a date axis the X values are OLE Automation dates, converted back with
            ' Date.FromOADate below.
            Dim xdate As Boolean = TypeOf plt.Model.Axes(0) Is DateTimeAxis
            If xdate Then
                dt.Columns.Add(New DataColumn(plt.Model.Axes(0).Title, GetType(Date)))
            Else
                dt.Columns.Add(New DataColumn(plt.Model.Axes(0).Title & " (" & plt.Model.Axes(0).Unit & ")", GetType(Double)))
            End If

            dt.Columns.Add(New DataColumn(plt.Model.Axes(1).Title & " (" & plt.Model.Axes(1).Unit & ")", GetType(Double)))

            Dim ls As OxyPlot.Series.LineSeries
            ' DirectCast throws if the series is not a LineSeries, so the check below guards only
            ' against Nothing.
            ls = DirectCast(plt.Model.Series(0), OxyPlot.Series.LineSeries)
            If ls IsNot Nothing Then
                For p As Integer = 0 To ls.Points.Count - 1
                    Dim row As DataRow = dt.NewRow

                    row(0) = p + 1
                    If xdate Then
                        row(1) = Date.FromOADate(ls.Points(p).X)
                    ElseIf decimalPlaces < 0 Then
                        row(1) = ls.Points(p).X
                    Else
                        row(1) = Math.Round(ls.Points(p).X, decimalPlaces)
                    End If

                    If decimalPlaces < 0 Then
                        row(2) = ls.Points(p).Y

                    Else
                        row(2) = Math.Round(ls.Points(p).Y, decimalPlaces)
                    End If

                    dt.Rows.Add(row)

                Next
            End If

            dgv.DataSource = dt
            dgv.RowHeadersWidth = 20
            dgv.Columns(0).Width = 40
            dgv.Columns(1).Width = 100
            dgv.Columns(2).Width = 100

            If xdate Then
                ' Date columns are shown with the day, abbreviated month, four-digit year and
                ' 24-hour time.
                dgv.Columns(1).DefaultCellStyle.Format = "ddMMMyyyy HH:mm:ss"

            End If
            dgv.ResumeLayout()
        End If

    End Sub

    ''' <summary>
    ''' Searches the layers by reference identity and takes the first match. If no layer holds the
    ''' mesh, the ByRef outputs are left unchanged.
    ''' </summary>
    Private Sub GetMeshInfo(mesh As MeshFV2D, ByRef name As String, ByRef lyr As RASD2FlowArea, ByRef tol As Double)
        'Get the name of the mesh, and the layer for the mesh.
        For Each fa In Me._layerList
            For i = 0 To fa.FeatureCount - 1
                If mesh Is fa.Mesh(i) Then
                    name = fa.GetFeatureName(i)
                    tol = fa.GetFilterTolFaceProfile(i)
                    lyr = fa

                    Exit Sub
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Each virtual list item is labelled with its own index as text.
    ''' </summary>
    Private Sub lstvw_RetrieveVirtualItem(sender As Object, e As RetrieveVirtualItemEventArgs)
        Dim lvi = New ListViewItem(Format(e.ItemIndex))
        e.Item = lvi

    End Sub

    ''' <summary>
    ''' TryParse writes the parsed number into e.Index, or 0 if the text is not an integer.
    ''' </summary>
    Private Sub lstvw_SearchForVirtualItem(sender As Object, e As SearchForVirtualItemEventArgs)

        Dim searchString As String = e.Text
        Int32.TryParse(searchString, e.Index)

    End Sub


    ''' <summary>
    ''' Adds one line series of X against Y to plt1. A null input adds nothing, and an empty
    ''' collection adds an empty series.
    ''' </summary>
    Public Sub AddSeries(ByVal seriesName As String, pointMs As PointMs)
        If pointMs Is Nothing Then Exit Sub

        Dim ls As New LineSeries
        ls.Title = seriesName
        Me.plt1.Model.Series.Add(ls)

        For i As Integer = 0 To pointMs.Count - 1
            ls.Points.Add(New DataPoint(pointMs(i).X, pointMs(i).Y))
        Next
    End Sub

    ''' <summary>
    ''' Unlike the other overloads, this one targets the given plot and draws a circle marker at
    ''' each point. A single series added here is what SetupTable can turn into a table.
    ''' </summary>
    Public Sub AddSeries(ByVal seriesName As String, point2DCol As Point2DCollection, plt As OxyPlot.WindowsForms.PlotView)
        If point2DCol Is Nothing Then Exit Sub

        Dim ls As New LineSeries
        ls.Title = seriesName
        plt.Model.Series.Add(ls)

        For i As Integer = 0 To point2DCol.Count - 1
            ls.Points.Add(New DataPoint(point2DCol(i).X, point2DCol(i).Y))
        Next
        ls.MarkerSize = 4
        ls.MarkerFill = ls.Color
        ls.MarkerType = MarkerType.Circle
    End Sub

    ''' <summary>
    ''' Adds X against Y from 3D points to plt1, ignoring Z.
    ''' </summary>
    Public Sub AddSeries(ByVal seriesName As String, point3Ds As Point3DCollection)
        If point3Ds Is Nothing Then Exit Sub

        Dim ls As New LineSeries
        ls.Title = seriesName
        Me.plt1.Model.Series.Add(ls)

        For i As Integer = 0 To point3Ds.Count - 1
            ls.Points.Add(New DataPoint(point3Ds(i).X, point3Ds(i).Y))
        Next
    End Sub

    ''' <summary>
    ''' Puts Z on the horizontal axis and Y on the vertical axis, on plt1.
    ''' </summary>
    Public Sub AddSeriesZ(ByVal seriesName As String, pointMs As PointMs)
        If pointMs Is Nothing Then Exit Sub

        Dim ls As New LineSeries
        ls.Title = seriesName
        Me.plt1.Model.Series.Add(ls)

        For i As Integer = 0 To pointMs.Count - 1
            ls.Points.Add(New DataPoint(pointMs(i).Z, pointMs(i).Y))
        Next
    End Sub

    ''' <summary>
    ''' Same Z-against-Y mapping as the PointMs overload, for 3D points, on plt1.
    ''' </summary>
    Public Sub AddSeriesZ(ByVal seriesName As String, point3Ds As Point3DCollection)
        If point3Ds Is Nothing Then Exit Sub

        Dim ls As New LineSeries
        ls.Title = seriesName
        Me.plt1.Model.Series.Add(ls)

        For i As Integer = 0 To point3Ds.Count - 1
            ls.Points.Add(New DataPoint(point3Ds(i).Z, point3Ds(i).Y))
        Next
    End Sub



End Class
