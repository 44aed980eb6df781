' Shows a dialog that exports a RAS results map layer's flood boundary as a zipped KML (KMZ) file
' of per-cell polygons that carry water surface, depth and velocity values. The text-box handlers
' validate the filter tolerance and cell size, and OK calls ExportLayer2KML. That method samples
' terrain and results on a cell grid and on a corner grid, clips the filtered boundary to each
' cell in parallel, and writes the pieces to a shapefile. It converts the shapefile to KML, edits
' the KML as XML to add pop-up data and then as plain text to add altitudes, and finally zips it.
' The form fields for cell size, altitude mode, sloping method and decimal places are read by
' every stage, so they must hold their final values before the export starts.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO.Compression
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Utility.Extensions
Imports Utility.Files
Imports Utility.Numerics
Imports Utility.Progress
Imports System.Drawing
Imports RasMapperLib.Render
Imports Geospatial
''' <summary>
''' Windows Form; its controls are declared in the designer half of this partial class and are used
''' here by name.
''' </summary>
Public Class KMLExport

    'Global Variables
    Private _fLayer As FeatureLayer
    ''' <summary>
    ''' Distance passed to FilterXY to simplify the boundary polygon before it is clipped into
    ''' cells, in project length units.
    ''' </summary>
    Private _filterTol As Single = 1.0
    ''' <summary>
    ''' Cell edge length in map units for the export grid; Load replaces this default with
    ''' EstimateCellSize_Quick, and the text box handler keeps it in sync.
    ''' </summary>
    Private _cellSize As Integer = 100
    Private _plotMethod As String = HorizMethod
    ''' <summary>
    ''' Holds the selected cboElevationMode text, so it is compared against AbsoluteHeight and
    ''' RelativeHeight, never against its initial "Absolute" value.
    ''' </summary>
    Private _altitudeMode As String = "Absolute"
    ''' <summary>
    ''' True only when both text boxes parse; btnOK_Click does nothing while it is False.
    ''' </summary>
    Private _canApply As Boolean = False
    Private _isFilterTolOK As Boolean = False
    Private _isCellSizeOK As Boolean = False

    ''' <summary>
    ''' These four strings are both the combo box items and the values the export compares against,
    ''' so the shown text and the comparisons must stay identical.
    ''' </summary>
    Const HorizMethod As String = "Horizontal WSE"
    Const SlopeMethod As String = "Sloping WSE"
    Const AbsoluteHeight As String = "Computed WSE"
    Const RelativeHeight As String = "Depths Relative To Ground"
    ''' <summary>
    ''' Target polygon count: EstimateCellSize_Quick divides the boundary area by this to pick a
    ''' default cell size.
    ''' </summary>
    Const NumberofPolygons As Integer = 10000 'The good fitting number of polygons.

    ''' <summary>
    ''' Track which button closed the form, so that Me_FormClosing can treat any other way of
    ''' closing as Cancel.
    ''' </summary>
    Dim _clickedOK As Boolean = False
    Dim _clickedCancel As Boolean = False
    Const DELETE_SCHEMA As Boolean = True

    ''' <summary>
    ''' Bitmap whose handle is passed to CreateCaret; a new one is made each time the up-down
    ''' control gains focus.
    ''' </summary>
    Private mCaretBmp As Bitmap

    ''' <summary>
    ''' Win32 caret calls, used to draw a visible 5x5 block caret inside the numeric up-down
    ''' control.
    ''' </summary>
    Public Declare Function CreateCaret Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal hbmp As IntPtr, ByVal width As Integer, ByVal height As Integer) As Boolean
    Public Declare Function ShowCaret Lib "user32.dll" (ByVal hwnd As IntPtr) As Boolean

    ''' <summary>
    ''' Accepts only a RASResultsMap; any other layer type shows an error and leaves _fLayer as
    ''' Nothing. A missing SRS projection only raises a warning and does not block the dialog.
    ''' </summary>
    Public Sub New(ByVal fLayer As FeatureLayer)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        If TypeOf fLayer IsNot RASResultsMap Then
            MsgBox("This feature layer is not supported.", MsgBoxStyle.Critical)
            Return
        Else
            _fLayer = fLayer
        End If

        If Not SharedData.SRSFilenameShowStatus(False) Then
            'SRS PROJECTION HAS NOT BEEN SET YET errror.
            MsgBox("The SRS Projection file must be set before exporting to kml. Select 'Set Projection for Project' from the tools menu.", MsgBoxStyle.Critical)
        End If

    End Sub

    ''' <summary>
    ''' Fills the labels, combo boxes and file name, and replaces the default cell size with an
    ''' estimate. Setting a text box here fires its TextChanged validation whenever the new text
    ''' differs from the old.
    ''' </summary>
    Private Sub KMLExport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A layer refused by New leaves no _fLayer; the dialog closes instead of loading.
        If _fLayer Is Nothing Then
            Close()
            Return
        End If
        ToolTipSetup()

        ' Labels carry the project's short length unit, so users enter tolerance and cell size in
        ' those units.
        lblFilterTol.Text = "Boundary Polygon Filter Tolerance " & SharedData.ShortLengthUnits.ToString.InParentheses & ":"
        lblCellSize.Text = "Interior Polygon (Cell) Size " & SharedData.ShortLengthUnits.ToString.InParentheses & ":"

        lblWSEValuesMethod.Text = "Interior Polygon Values:"
        lblElevationPlottingMethod.Text = "Water Surface Plotting Method:"

        tbFilterTol.Text = _filterTol.ToString
        tbCellSize.Text = _cellSize.ToString

        'Populate cboPlotMethod
        cboWSEMethod.Items.Clear()
        cboWSEMethod.Items.Add(SlopeMethod)
        cboWSEMethod.Items.Add(HorizMethod)
        ' Index 0 makes Sloping WSE the default water surface method.
        cboWSEMethod.SelectedIndex = 0

        'Populate cboAltitudeMode
        cboElevationMode.Items.Clear()
        cboElevationMode.Items.Add(RelativeHeight)
        cboElevationMode.Items.Add(AbsoluteHeight)
        ' Index 0 makes depths relative to ground the default, which also sets _altitudeMode
        ' through the SelectedIndexChanged handler.
        cboElevationMode.SelectedIndex = 0

        Dim str As String = _fLayer.SourceFilename
        ' Default output goes next to the layer's source file with a .kmz extension;
        ' SelectionStart at the end scrolls the box to show the file name.
        str = System.IO.Path.ChangeExtension(str, ".kmz")
        tbFilename.Text = str
        tbFilename.SelectionStart = tbFilename.Text.Length

        _cellSize = CInt(EstimateCellSize_Quick)
        ' Marked valid here because the estimate is always written to the box;
        ' tbCellSize_TextChanged re-parses it anyway and can clear this flag.
        _isCellSizeOK = True
        tbCellSize.Text = _cellSize.ToString

        ' Recursively finds NumericUpDown controls so that they get the custom caret.
        AddUpDnHandlers(Me)      'Add caret code to numeric UpDown controls.

    End Sub

    Private Sub ToolTipSetup()
        Dim toolTip1 As New ToolTip()
        toolTip1.ShowAlways = True

        toolTip1.SetToolTip(btnBrowse, "Set file name and location for KMZ file.")
        toolTip1.SetToolTip(tbFilterTol, "Set filter tolerance for flood boundary.")
        toolTip1.SetToolTip(tbCellSize, "Set cell size for KML polygons.")
        toolTip1.SetToolTip(numUpDown, "Decimal places for KML output values.")
        toolTip1.SetToolTip(cboWSEMethod, "Sloping or Horizontal polygons.")
        toolTip1.SetToolTip(cboElevationMode, "Depths Relative to Ground or use Absolute WSE.")
        toolTip1.SetToolTip(cbShapefile, "Keeps a copy of the KML polygons in shapefile format.")

    End Sub

    ''' <summary>
    ''' Picks a rounded cell size that gives roughly NumberofPolygons cells over the boundary
    ''' polygon (feature 0). It takes the square root of area per cell, then rounds to one
    ''' significant digit: area 1,000,000,000 gives 100,000 per cell and width 316; Log10 is about
    ''' 2.5, so the order is 3, and 0.316 rounds to 0.3, returning 300. The boundary area must be
    ''' positive for the logarithm to give a usable order.
    ''' </summary>
    Private Function EstimateCellSize_Quick() As Double
        Dim areaPerCell As Double = CType(CType(Me._fLayer, RASResultsMap).Feature(0), Polygon).Area / NumberofPolygons
        Dim cellWidth As Double = Round(Math.Sqrt(areaPerCell), 0)
        Dim orderOfMagnitude As Double = Floor(Math.Log10(cellWidth) + 1)

        Return Round(cellWidth / (10 ^ orderOfMagnitude), 1) * 10 ^ orderOfMagnitude
    End Function

    ''' <summary>
    ''' Draws a solid black 5x5 caret in child control 1 of the up-down each time it gets focus, and
    ''' disposes the drawing surface once the caret is shown.
    ''' </summary>
    Private Sub NumsUpDown_GotFocus(sender As Object, e As EventArgs) Handles numUpDown.GotFocus
        Dim nud As NumericUpDown = CType(sender, NumericUpDown)
        mCaretBmp = New Bitmap(5, 5)
        Dim gr As IGraphics = IGraphics.FromImage(mCaretBmp)
        gr.Clear(Color.Black)
        CreateCaret(nud.Controls(1).Handle, mCaretBmp.GetHbitmap(), 5, 5)
        ShowCaret(nud.Controls(1).Handle)
        gr.Dispose()
    End Sub

    ''' <summary>
    ''' Walks containers depth-first but does not descend into a NumericUpDown. It hooks focus on
    ''' each NumericUpDown it finds and gives its child 1 the default cursor.
    ''' </summary>
    Private Sub AddUpDnHandlers(c As Control)
        For Each ctl As Control In c.Controls
            If ctl.HasChildren AndAlso Not TypeOf ctl Is NumericUpDown Then
                AddUpDnHandlers(ctl)
            ElseIf TypeOf ctl Is NumericUpDown Then
                AddHandler ctl.GotFocus, AddressOf NumsUpDown_GotFocus
                ctl.Controls(1).Cursor = Cursors.Default
            End If
        Next
    End Sub

    ''' <summary>
    ''' When parsing fails, TryParse leaves _filterTol at 0 and clears the flag; Refresh repaints
    ''' the form so the red border reflects the new state.
    ''' </summary>
    Private Sub tbFilterTol_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tbFilterTol.TextChanged
        _isFilterTolOK = Single.TryParse(tbFilterTol.Text, _filterTol)
        Me.Refresh()
        IsDataOk()
    End Sub

    Private Sub tbCellSize_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tbCellSize.TextChanged
        ' Zero and negative sizes are rejected, because the size divides the boundary extent into
        ' rows and columns during export.
        _isCellSizeOK = Int32.TryParse(tbCellSize.Text, _cellSize) AndAlso _cellSize > 0
        Me.Refresh()
        IsDataOk()
    End Sub

    Private Sub IsDataOk()
        _canApply = _isFilterTolOK AndAlso _isCellSizeOK
    End Sub

    ''' <summary>
    ''' Draws a red border around whichever text box currently holds invalid input, based on the
    ''' flags set by the TextChanged handlers.
    ''' </summary>
    Private Sub KMLExport_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _isCellSizeOK, tbCellSize)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _isFilterTolOK, tbFilterTol)
    End Sub

    Private Sub cboElevationMode_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboElevationMode.SelectedIndexChanged
        _altitudeMode = cboElevationMode.SelectedItem.ToString
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBrowse.Click
        Dim currentFilename As String = tbFilename.Text
        ' An empty result from the file dialog leaves the current name unchanged.
        Dim filename As String = Layer.GetExportFilename("Enter Google Earth Filename", "KMZ (*.kmz)|*.kmz", currentFilename)
        If filename <> "" Then
            tbFilename.Text = filename
        End If
        tbFilename.SelectionStart = tbFilename.Text.Length
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        ' Closes only when the export reports success; a False return, which comes from declining
        ' to overwrite an existing file, leaves the dialog open.
        If Not _canApply Then Return
        If ExportLayer2KML() Then
            _clickedOK = True
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        _clickedCancel = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Any close that did not come from OK or Cancel goes through the Cancel path. The flags are
    ''' then reset so the next close of this form starts clean.
    ''' </summary>
    Private Sub Me_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If _clickedCancel = False AndAlso _clickedOK = False Then
            btnCancel_Click(Nothing, Nothing)
        End If
        _clickedOK = False
        _clickedCancel = False
    End Sub

    ''' <summary>
    ''' Builds the KMZ inside a progress window. Returns False only when the user refuses to
    ''' overwrite an existing KMZ; otherwise it returns True once the compute window ends, and
    ''' complete only decides whether the success message appears.
    ''' </summary>
    Private Function ExportLayer2KML() As Boolean
        Dim complete As Boolean = False
        Dim KMLFile As String = System.IO.Path.ChangeExtension(tbFilename.Text, "kmz")

        'Starting Error-checking.
        If Paths.FileExistsLong(KMLFile) Then
            If MessageBox.Show(System.IO.Path.GetFileName(KMLFile) & " already exists. Do you want to replace the file?", "File Exists!", MessageBoxButtons.OKCancel) = System.Windows.Forms.DialogResult.Cancel Then Return False
        End If

        ' All intermediate work uses a .kml path; the KMZ name is derived from it again at the
        ' end.
        KMLFile = System.IO.Path.ChangeExtension(tbFilename.Text, "kml")

        '############################Start of Computations################################

        'set up our varibles for the export.
        Dim rlayer As RASResultsMap = CType(_fLayer, RASResultsMap)
        ' Feature 0 of the results map is taken as the flood boundary that gets clipped into
        ' cells.
        Dim Boundary_Poly As Polygon = CType(rlayer.Feature(0), Polygon)

        Dim boundsExtent As Extent = Boundary_Poly.ComputeExtent()
        ' Temporary shapefile path, formed by appending .shp to the KML name, for example
        ' flood.kml.shp.
        Dim intShapefile As String = KMLFile & ".shp"

        Dim isSloping As Boolean = False

        If cboWSEMethod.Text = SlopeMethod Then isSloping = True

        'Figuring out the right dimensions of our cells.
        Dim GEBoundsTerrainRows As Integer = CInt(Ceiling(boundsExtent.Height / _cellSize))
        Dim GEBoundsTerrainCols As Integer = CInt(Ceiling(boundsExtent.Width / _cellSize))

        'Making our arrays based on these dimensions.
        Dim GEBoundsTerrain As RasterM = New RasterM(GEBoundsTerrainRows, GEBoundsTerrainCols, boundsExtent)
        ' Pads the cell grid half a cell on every side and adds one row and column, giving a
        ' corner grid whose pixel centres are used as the corners of the export cells.
        Dim CellSizeGERegExtents As Extent = New Extent(GEBoundsTerrain.Right + GEBoundsTerrain.CellSize / 2, _
                                                        GEBoundsTerrain.Left - GEBoundsTerrain.CellSize / 2, _
                                                        GEBoundsTerrain.Top + GEBoundsTerrain.CellSize / 2, _
                                                        GEBoundsTerrain.Bottom - GEBoundsTerrain.CellSize / 2)
        Dim RegularWSEPolygons As RasterM = New RasterM(GEBoundsTerrainRows + 1, GEBoundsTerrainCols + 1, CellSizeGERegExtents)
        ' Result geometry lookups for each corner-grid pixel, passed to the renderers to sample
        ' values at cell corners.
        Dim GEWSEPoints As RASGeometryMapPoints = rlayer.Results.Geometry.MapPixels(RegularWSEPolygons)

        'Instance of our WSE renderer, we compute its values later.
        Dim GEBoundaryRenderer As WaterSurfaceRenderer = New WaterSurfaceRenderer(rlayer.Results, Nothing, 0.0)

        'Instance of our velocity renderer for the terrain calculations
        Dim velRenderer As VelocityRenderer = New VelocityRenderer(rlayer.Results, Nothing)

        ' defining our arrays that we will add our values to.
        Dim CenterWSERegular() As Single = Nothing
        Dim CenterTerrainRegular() As Single = Nothing
        Dim SoloCellSizeWS() As Single = Nothing
        Dim CenterVelocity() As Single = Nothing
        Dim CenterDepth() As Single = Nothing
        Dim CellTerrainElevation() As Single = Nothing
        Dim exportLayer As PolygonFeatureLayer = New PolygonFeatureLayer

        SimpleComputeWindow.Compute(
            Sub(reporter As ProgressReporter)
                reporter.ReportMessage("Computing Sloping Terrain Elevations...", MessageType.Progress)
                ' Terrain at every cell corner; it fills absolute-mode gaps and is the ground
                ' input for relative-mode depths.
                rlayer.Terrain.Resample(RegularWSEPolygons, CenterTerrainRegular, 0)
                reporter.ReportProgress(5)

                'Compute our WSE values and depths for our sloping polygons.
                reporter.ReportMessage("Computing Sloping Altitude Values...", MessageType.Progress)

                'Here we are trying to get our WSE surface points.  We are interested in the center of a pixel instead of the vertices.
                If _altitudeMode = AbsoluteHeight Then
                    GEBoundaryRenderer.Compute(rlayer.ProfileIndex, GEWSEPoints, CenterWSERegular, Nothing, Nothing)
                Else 'case for relative height
                    velRenderer.Compute(rlayer.ProfileIndex, GEWSEPoints, CenterTerrainRegular, Nothing, Nothing, Nothing, CenterWSERegular)
                End If

                reporter.ReportProgress(10)

                'We also need depths for our sloped polygons and get a better representation of our average polygon depths.
                Dim CellSizeForWSEPoints As RASGeometryMapPoints = rlayer.Results.Geometry.MapPixels(GEBoundsTerrain)
                reporter.ReportMessage("Computing Center Terrain Elevations...", MessageType.Progress)
                rlayer.Terrain.Resample(GEBoundsTerrain, CellTerrainElevation, 0)

                reporter.ReportProgress(15)

                reporter.ReportMessage("Computing Center Water Surfaces...", MessageType.Progress)
                GEBoundaryRenderer.Compute(rlayer.ProfileIndex, CellSizeForWSEPoints, SoloCellSizeWS, Nothing, Nothing)

                reporter.ReportMessage("Computing Center Velocities and Depths...", MessageType.Progress)
                velRenderer.Compute(rlayer.ProfileIndex, CellSizeForWSEPoints, CellTerrainElevation, Nothing, Nothing, CenterVelocity, CenterDepth)

                'filter our boundary polygon if the user wants this done.
                reporter.ReportProgress(20)
                reporter.ReportMessage("Filtering Boundry...", MessageType.Progress)

                ' The filtered polygon replaces the boundary, so the spatial index and the
                ' clipping below use the simplified shape.
                Boundary_Poly = Boundary_Poly.FilterXY(_filterTol)
                reporter.ReportProgress(25)

                'Make our devTIN
                Dim tinFactory As DelaunayTINFactory = New DelaunayTINFactory(0.01)
                reporter.ReportMessage("Computing Dev TIN Of Boundry...", MessageType.Progress)
                Dim devTIN As DevelopmentTin = tinFactory.ComputeTIN(Boundary_Poly, Nothing, Nothing, Nothing, False, Double.NaN, Nothing, Nothing, Nothing, Nothing, Double.NaN)
                reporter.ReportProgress(35)

                'Finding valid cell polygons.
                Dim validCells As List(Of Integer) = New List(Of Integer)

                Dim rowiMax As Integer
                ' Visits every cell of the cell grid in row-major order, from index 0 to
                ' Rows*Cols-1.
                rowiMax = GEBoundsTerrain.Rows * GEBoundsTerrain.Cols - 1

                For rowi As Integer = 0 To rowiMax
                    ' Reports about every 1% of cells; Max(1, ...) avoids a modulus of zero when
                    ' there are fewer than about 150 cells. For 250 cells, 249/100 rounds to 2, so
                    ' every second cell reports.
                    If rowi Mod Math.Max(1, CInt((GEBoundsTerrain.Rows * GEBoundsTerrain.Cols - 1) / 100)) = 0 Then
                        reporter.ReportMessage("Finding valid polygon cells (" & (rowi / (GEBoundsTerrain.Rows * GEBoundsTerrain.Cols - 1) * 100).ToString("0.##") & "%)", MessageType.Progress)
                    End If

                    ' Maps cell index to its top-left corner in the corner grid, which is one
                    ' column wider. With 4 columns, cell 5 (row 1, column 1) maps to 5+1=6; the
                    ' other corners are then 7, 6+5=11 and 12.
                    Dim iCurrentRow As Integer = rowi + CInt(Floor(rowi / GEBoundsTerrain.Cols))

                    'Which data points do we need for this object?
                    Dim TopLeft As Single = CenterWSERegular(iCurrentRow)
                    Dim TopRight As Single = CenterWSERegular(iCurrentRow + 1)
                    Dim BottLeft As Single = CenterWSERegular(iCurrentRow + RegularWSEPolygons.Cols)
                    Dim BottRight As Single = CenterWSERegular(iCurrentRow + RegularWSEPolygons.Cols + 1)

                    If rowi Mod Math.Max(1, CInt((GEBoundsTerrain.Rows * GEBoundsTerrain.Cols - 1) / 100)) = 0 Then
                        reporter.ReportProgress(CInt(rowi / (GEBoundsTerrain.Rows * GEBoundsTerrain.Cols - 1) * 5) + 35)
                    End If

                    ' -9999 marks no data; a cell is kept when at least one of its four corners
                    ' has a value.
                    If TopLeft <> -9999 OrElse TopRight <> -9999 OrElse BottLeft <> -9999 OrElse BottRight <> -9999 Then
                        validCells.Add(rowi)
                    End If
                Next

                ' VB bounds give Count+1 slots indexed by position in validCells. Slots for cells
                ' that yield no polygon, and the last slot, stay Nothing and are skipped when the
                ' results are gathered.
                Dim CellPolygons(validCells.Count) As Polygon
                Dim TopLeftForRegPoly(validCells.Count) As Single
                Dim TopRightForRegPoly(validCells.Count) As Single
                Dim BottLeftForRegPoly(validCells.Count) As Single
                Dim BottRightForRegPoly(validCells.Count) As Single
                Dim WSEForRegPoly(validCells.Count) As Single
                Dim VelocityForRegPoly(validCells.Count) As Single
                Dim DepthForRegPoly(validCells.Count) As Single
                Dim CellExtents(validCells.Count) As Extent

                'Used to keep track of the numbner of polys made.
                Dim polyCount As Integer = 0
                ' Index of boundary parts by extent, so each cell only clips the parts near it.
                Dim spatialIndex As DistinctSpatialIndex = Boundary_Poly.GetPartSpatialIndex()

                Dim processTask As Task = Task.Run(
                    Sub()
                        ' Chunks of roughly Count/ProcessorCount cells run in parallel. Each
                        ' iteration writes only its own slot d, and the shared counter is raised
                        ' with Interlocked, so no locking is needed.
                        Utility.Parallel.SmartFor(validCells.Count,
                            Sub(start As Integer, finish As Integer)
                                Dim numpts As Integer
                                For d As Integer = start To finish
                                    Dim cellIndex As Integer = validCells(d)
                                    Dim iCurrentRow As Integer = cellIndex + CInt(Floor(cellIndex / GEBoundsTerrain.Cols))

                                    'Which data points do we need for this object?
                                    Dim TopLeft As Single = CenterWSERegular(iCurrentRow)
                                    Dim TopRight As Single = CenterWSERegular(iCurrentRow + 1)
                                    Dim BottLeft As Single = CenterWSERegular(iCurrentRow + RegularWSEPolygons.Cols)
                                    Dim BottRight As Single = CenterWSERegular(iCurrentRow + RegularWSEPolygons.Cols + 1)

                                    'Find the terrain at these points.
                                    Dim TopLeftTerrain As Single = CenterTerrainRegular(iCurrentRow)
                                    Dim TopRightTerrain As Single = CenterTerrainRegular(iCurrentRow + 1)
                                    Dim BottLeftTerrain As Single = CenterTerrainRegular(iCurrentRow + RegularWSEPolygons.Cols)
                                    Dim BottRightTerrain As Single = CenterTerrainRegular(iCurrentRow + RegularWSEPolygons.Cols + 1)

                                    'Velocities and Depth at each point.
                                    Dim Vel As Single = CenterVelocity(cellIndex)
                                    Dim Depth As Single = CenterDepth(cellIndex)
                                    Dim WS As Single = SoloCellSizeWS(cellIndex)

                                    'Obtain our extent for our cell raster.
                                    Dim ext As Extent = GEBoundsTerrain.CellExtent(cellIndex)

                                    'Transform our terrain depths a WSE depending on the users preferance
                                    If _altitudeMode = AbsoluteHeight Then
                                        If TopLeft = -9999 Then
                                            TopLeft = TopLeftTerrain
                                        End If

                                        If TopRight = -9999 Then
                                            TopRight = TopRightTerrain
                                        End If

                                        If BottLeft = -9999 Then
                                            BottLeft = BottLeftTerrain
                                        End If

                                        If BottRight = -9999 Then
                                            BottRight = BottRightTerrain
                                        End If
                                    Else 'If user wants relative height.
                                        If TopLeft = -9999 Then
                                            TopLeft = 0.0
                                        End If

                                        If TopRight = -9999 Then
                                            TopRight = 0.0
                                        End If

                                        If BottLeft = -9999 Then
                                            BottLeft = 0.0
                                        End If

                                        If BottRight = -9999 Then
                                            BottRight = 0.0
                                        End If
                                    End If

                                    'Sometimes, the polygons are smaller than the WSE points, but the user wants the WSE points at the corners.
                                    If isSloping = False AndAlso WS = -9999 Then
                                        If _altitudeMode = AbsoluteHeight Then
                                            WS = CSng((TopLeft + TopRight + BottLeft + BottRight) / 4.0)
                                        Else
                                            Depth = CSng((TopLeft + TopRight + BottLeft + BottRight) / 4.0)
                                        End If
                                    End If

                                    'Unit conversion if need be.
                                    If SharedData.UnitsSystem = SharedData.sUSCustomaryUnits Then
                                        TopLeft *= 0.3048F
                                        TopRight *= 0.3048F
                                        BottLeft *= 0.3048F
                                        BottRight *= 0.3048F
                                    End If

                                    ' Rounds to the decimal places chosen in numUpDown, so pop-up
                                    ' and altitude text use the same precision.
                                    WS = CSng(Math.Round(WS, CInt(numUpDown.Value)))
                                    Depth = CSng(Math.Round(Depth, CInt(numUpDown.Value)))
                                    Vel = CSng(Math.Round(Vel, CInt(numUpDown.Value)))

                                    'clip all  features which are within these raster cells.
                                    Dim ptsX() As Double = Nothing
                                    Dim ptsY() As Double = Nothing
                                    ' Ids of boundary parts whose extents touch this cell.
                                    Dim FlatFids As List(Of Integer) = spatialIndex.GetDistinctElements(ext)
                                    Dim WSPolys As List(Of Polygon) = New List(Of Polygon)

                                    ' Slicing the polygons at each cell.
                                    For Each FlatFid As Integer In FlatFids
                                        ' Clips one part to the cell rectangle; parts that yield
                                        ' nothing are skipped, and zero-area fragments are dropped
                                        ' below.
                                        If Boundary_Poly.ClipPolygon(ext, Boundary_Poly.PartStartIndex(FlatFid), Boundary_Poly.PartEndIndex(FlatFid), numpts, ptsX, ptsY) = False Then
                                            Continue For
                                        End If

                                        Dim clsPath As New PointMs
                                        For j As Integer = 0 To numpts - 1
                                            clsPath.Add(New PointM(ptsX(j), ptsY(j)))
                                        Next
                                        Dim newPoly As Polygon = New Polygon(clsPath)
                                        If newPoly.Area <> 0 Then WSPolys.Add(newPoly)
                                    Next

                                    'The cell contains no polygons.
                                    If WSPolys.Count = 0 Then
                                        Continue For
                                    End If

                                    'Preparing to merge polygons. 
                                    Dim totUnique As HashSet(Of Integer) = New HashSet(Of Integer)
                                    While totUnique.Count <> WSPolys.Count
                                        For n As Integer = 0 To WSPolys.Count - 1
                                            While totUnique.Contains(WSPolys(n).Count)
                                                WSPolys(n) = WSPolys(n).Add(WSPolys(n)(WSPolys(n).Count - 1))
                                            End While
                                            totUnique.Add(WSPolys(n).Count)
                                        Next
                                    End While

                                    'Actual Polygon Merge.
                                    Dim SlicedPolys As Polygon = Polygon.MergeToMultipartPolygon(WSPolys)

                                    'Making our return polygon.
                                    CellPolygons(d) = SlicedPolys
                                    'This is needed for adding GE pop-ups.
                                    CellExtents(d) = ext
                                    TopLeftForRegPoly(d) = TopLeft
                                    TopRightForRegPoly(d) = TopRight
                                    BottLeftForRegPoly(d) = BottLeft
                                    BottRightForRegPoly(d) = BottRight
                                    'Initial pop-up values.
                                    WSEForRegPoly(d) = WS
                                    DepthForRegPoly(d) = Depth
                                    VelocityForRegPoly(d) = Vel

                                    polyCount = System.Threading.Interlocked.Increment(polyCount)
                                Next
                            End Sub, CInt(validCells.Count / Environment.ProcessorCount))
                    End Sub)

                ' Polls the worker every 100 ms to update progress between 40 and 70; Wait
                ' afterwards surfaces any exception thrown by the task.
                While Not processTask.IsCompleted
                    System.Threading.Thread.Sleep(100)
                    reporter.ReportMessage("Processing polygons: " & polyCount.ToString & "/" & validCells.Count.ToString, MessageType.Progress)
                    reporter.ReportProgress(CInt(polyCount / validCells.Count * 30) + 40)
                End While
                processTask.Wait()

                'Various lists used to fill in the properties of our kml file.
                Dim SlicedTopLeft As List(Of Single) = New List(Of Single)(CellPolygons.Length)
                Dim SlicedTopRight As List(Of Single) = New List(Of Single)(CellPolygons.Length)
                Dim SlicedBottLeft As List(Of Single) = New List(Of Single)(CellPolygons.Length)
                Dim SlicedBottRight As List(Of Single) = New List(Of Single)(CellPolygons.Length)
                Dim SlicedWSE As List(Of Single) = New List(Of Single)(CellPolygons.Length)
                Dim SlicedVelocity As List(Of Single) = New List(Of Single)(CellPolygons.Length)
                Dim SlicedDepth As List(Of Single) = New List(Of Single)(CellPolygons.Length)
                Dim SlicedExtent As List(Of Extent) = New List(Of Extent)(CellPolygons.Length)

                'Checking if Raster Poly was made, if so get its index.
                For i As Integer = 0 To CellPolygons.Length - 1
                    If CellPolygons(i) Is Nothing Then Continue For

                    exportLayer.AddFeature(CellPolygons(i))
                    SlicedTopLeft.Add(TopLeftForRegPoly(i))
                    SlicedTopRight.Add(TopRightForRegPoly(i))
                    SlicedBottLeft.Add(BottLeftForRegPoly(i))
                    SlicedBottRight.Add(BottRightForRegPoly(i))
                    SlicedWSE.Add(WSEForRegPoly(i))
                    SlicedVelocity.Add(VelocityForRegPoly(i))
                    SlicedDepth.Add(DepthForRegPoly(i))
                    SlicedExtent.Add(CellExtents(i))
                Next

                '######################################End of Computations#####################################

                'The final tasks.  The exported shapefile will be the KML file which gets zipped.
                reporter.ReportMessage("Writing output files...", MessageType.Progress)

                ' The shapefile is the input to the KML conversion; it is deleted at the end
                ' unless the user asked to keep it.
                ShapefileStorage.WriteShapefile(exportLayer, intShapefile, "")

                'Converting our now distinct shapefile to a kml file.
                Dim AltMode As Geospatial.GDALAssist.KML.AltitudeMode = Geospatial.GDALAssist.KML.AltitudeMode.ClampToGround
                If _altitudeMode = RelativeHeight Then AltMode = Geospatial.GDALAssist.KML.AltitudeMode.RelativeToGround
                Dim ogrInfo As String = ""
                ' Converts the shapefile to KML with the layer's fill colour; ogrInfo receives the
                ' converter's messages, which are shown if the KML step fails.
                _fLayer.MakeKMLInternal(intShapefile, KMLFile, Color.Transparent, 0, _fLayer.Symbology.PolygonBrushColor, True, AltMode, ogrInfo)

                'Now we need to add our XElements which makes our popups. 
                Dim kml As XDocument = Nothing
                Dim Schem As String = "RAS"
                Try
                    kml = XDocument.Load(KMLFile)
                    ' Standard KML 2.2 namespace; every element lookup must be qualified with it
                    ' or it returns nothing.
                    Dim kmlxmlns As XNamespace = "http://www.opengis.net/kml/2.2"
                    ' Declares float fields for the pop-up values and renames the schema name and
                    ' id to "RAS", which each placemark's schemaUrl points to below.
                    kml.Element(kmlxmlns + "kml").Element(kmlxmlns + "Document").Element(kmlxmlns + "Schema").Add(New XElement(kmlxmlns + "SimpleField", New XAttribute("name", "Depth"), New XAttribute("type", "float")))
                    kml.Element(kmlxmlns + "kml").Element(kmlxmlns + "Document").Element(kmlxmlns + "Schema").Add(New XElement(kmlxmlns + "SimpleField", New XAttribute("name", "Velocity"), New XAttribute("type", "float")))
                    kml.Element(kmlxmlns + "kml").Element(kmlxmlns + "Document").Element(kmlxmlns + "Schema").Add(New XElement(kmlxmlns + "SimpleField", New XAttribute("name", "Water Surface Elevation"), New XAttribute("type", "float")))
                    kml.Element(kmlxmlns + "kml").Element(kmlxmlns + "Document").Element(kmlxmlns + "Schema").Attribute("name").SetValue(Schem)
                    kml.Element(kmlxmlns + "kml").Element(kmlxmlns + "Document").Element(kmlxmlns + "Schema").Attribute("id").SetValue(Schem)

                    ' Direct children of the first Folder; only the Placemark elements among them
                    ' are edited.
                    Dim Polys As IEnumerable(Of XElement) = kml.Element(kmlxmlns + "kml").Element(kmlxmlns + "Document").Element(kmlxmlns + "Folder").Elements
                    polyCount = 0

                    'Looping through each feature adding id, name, a link to a pop-up value.
                    Dim metaTask As Task = Task.Run(
                        Sub()
                            ' Each placemark reads its FID field, uses it as the element id and as
                            ' the index into the Sliced lists, and replaces its data with Depth,
                            ' Velocity and WSE text, writing NoData for -9999. The display name
                            ' shows WSE in absolute mode and depth otherwise.
                            System.Threading.Tasks.Parallel.ForEach(Polys,
                                Sub(Element As XElement)
                                    Dim index As Integer = -1
                                    If Element.Name = kmlxmlns + "Placemark" Then
                                        Dim data As XElement = Element.Element(kmlxmlns + "ExtendedData").Element(kmlxmlns + "SchemaData")
                                        data.Attribute("schemaUrl").SetValue("#" & Schem)
                                        With data
                                            index = -1
                                            For Each field As XElement In data.Elements
                                                If field.Attribute("name").Value = "FID" Then
                                                    index = Integer.Parse(field.Value)
                                                    Exit For
                                                End If
                                            Next
                                        End With
                                        ' The id attribute is what the line scan below searches
                                        ' for ("<Placemark id="), so this step must run before
                                        ' that scan.
                                        Element.SetAttributeValue("id", index)
                                        If _altitudeMode = AbsoluteHeight Then
                                            Element.Add(New XElement(kmlxmlns + "name", If(SlicedWSE(index) = -9999, "NoData", "WSE:" & SlicedWSE(index).ToString & SharedData.ShortLengthUnits)))
                                        Else
                                            Element.Add(New XElement(kmlxmlns + "name", If(SlicedDepth(index) = -9999, "NoData", "Depth:" & SlicedDepth(index).ToString & SharedData.ShortLengthUnits)))
                                        End If
                                        data.RemoveNodes()
                                        data.Add(New XElement(kmlxmlns + "SimpleData", If(SlicedDepth(index) = -9999, "NoData", SlicedDepth(index).ToString & SharedData.ShortLengthUnits), New XAttribute("name", "Depth")))
                                        data.Add(New XElement(kmlxmlns + "SimpleData", If(SlicedVelocity(index) = -9999, "NoData", SlicedVelocity(index).ToString & SharedData.ShortVelocityUnits), New XAttribute("name", "Velocity")))
                                        data.Add(New XElement(kmlxmlns + "SimpleData", If(SlicedWSE(index) = -9999, "NoData", SlicedWSE(index).ToString & SharedData.ShortLengthUnits), New XAttribute("name", "WSE")))
                                        polyCount = System.Threading.Interlocked.Increment(polyCount)
                                    End If
                                End Sub)
                        End Sub)
                    'Progress bar messages
                    While Not metaTask.IsCompleted
                        System.Threading.Thread.Sleep(100)
                        reporter.ReportMessage("Adding KML MetaData (" & (polyCount / (exportLayer.FeatureCount() - 1) * 100).ToString("0.##") & "%)", MessageType.Progress)
                        reporter.ReportProgress(CInt(polyCount / (exportLayer.FeatureCount() - 1) * 20) + 70)
                    End While
                    metaTask.Wait()

                Catch ex As Exception
                    ' Any failure while loading or editing the KML shows the exception and
                    ' converter output, then leaves the compute routine before the file is saved
                    ' or zipped.
                    MessageBox.Show("There was an issue making the KML file. " & vbCrLf & "Exception information: " & ex.Message & vbCrLf & "Ogr2ogr2 information: " & ogrInfo, "Error saving KML", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try

                'save what we've done.
                kml.Save(KMLFile)

                'Putting down nodes to our kml file with polygon Ids to add similair attributes to our kml. 
                Dim lines As String() = System.IO.File.ReadAllLines(KMLFile)
                Dim nodenum As List(Of Integer) = New List(Of Integer)
                Dim nodeEnd As List(Of Integer) = New List(Of Integer)

                'Getting beginning and end nodes for our placemarks.
                For j As Integer = 0 To lines.Length - 1
                    If lines(j).Contains("<Placemark id=") Then
                        Dim x As Integer = 0
                        nodenum.Add(j)
                        While lines(j).Trim <> "</Placemark>"
                            x += 1
                            j += 1
                        End While
                        nodeEnd.Add(x)
                    End If
                Next

                'Adding nodes to our kml file. 
                polyCount = 0
                ' Rewrites altitudes in parallel by placemark; each worker edits only the lines of
                ' its own placemarks, so writes never overlap.
                Dim Task2 As Task = Task.Run(
                    Sub()
                        Utility.Parallel.SmartFor(nodenum.Count,
                            Sub(start As Integer, finish As Integer)
                                Dim value As Single
                                For d As Integer = start To finish
                                    For h As Integer = nodenum(d) To nodenum(d) + nodeEnd(d) - 1
                                        Dim ptIndex As Integer = 0
                                        ' Expects a whole coordinate list on one line, opened by
                                        ' the coordinates tag and ending at the "/" of the closing
                                        ' tag.
                                        If lines(h).Contains("<coordinates>") Then
                                            Dim cellExt As Extent = SlicedExtent(d)
                                            ' Corners are given clockwise from upper left; the
                                            ' InterpolationWeights call below must receive the
                                            ' corner weights in that same order.
                                            Dim quad As QuadrilateralShape = New QuadrilateralShape(cellExt.UpperLeft, cellExt.UpperRight, cellExt.LowerRight, cellExt.LowerLeft)
                                            Dim commaCount As Integer = 0
                                            Dim partIndex As Integer = 0
                                            Dim charIndex As Integer = "<coordinates>".Length
                                            ' For multipart features, commas divided by 2 gives
                                            ' the point count of this line, since each point is
                                            ' written as x,y,altitude. For example, 10 commas
                                            ' means 5 points, and the part with 5 points (unique
                                            ' after padding) supplies the positions for
                                            ' interpolation.
                                            If exportLayer(d).PartsCount() > 1 Then
                                                ptIndex = 0
                                                Dim p As Integer = charIndex
                                                While lines(h)(p) <> "/"c
                                                    If lines(h)(p) = ","c Then
                                                        commaCount += 1
                                                    End If
                                                    p += 1
                                                End While
                                                Dim halfCount As Double = commaCount / 2
                                                For s As Integer = 0 To exportLayer(d).PartsCount() - 1
                                                    If exportLayer(d).GetPartPoints(s).Count = halfCount Then
                                                        partIndex = s
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                            commaCount = 0
                                            While lines(h)(charIndex) <> "/"c
                                                If lines(h)(charIndex) = ","c Then
                                                    commaCount += 1
                                                End If
                                                ' After the second comma of a tuple, a '0' is the
                                                ' placeholder altitude; it is cut out and replaced
                                                ' with the computed value, the rest of the line is
                                                ' appended again, and the comma count resets for the
                                                ' next tuple.
                                                If commaCount = 2 AndAlso lines(h)(charIndex) = "0"c Then
                                                    Dim rest As String = lines(h).Substring(charIndex + 1)
                                                    Dim sb As New StringBuilder(lines(h))
                                                    sb.Remove(charIndex, sb.Length - charIndex)
                                                    ' Horizontal mode uses one value per cell: WSE in
                                                    ' absolute mode, or depth with no data treated as 0.
                                                    ' It is converted here because those values were not
                                                    ' scaled earlier.
                                                    If Not isSloping Then
                                                        If _altitudeMode = AbsoluteHeight Then
                                                            value = SlicedWSE(d)
                                                        Else
                                                            value = SlicedDepth(d)
                                                            If value = -9999 Then
                                                                value = 0
                                                            End If
                                                        End If
                                                        If SharedData.UnitsSystem = SharedData.sUSCustomaryUnits Then
                                                            value *= 0.3048F
                                                        End If
                                                    End If
                                                    ' Sloping mode interpolates the four corner values
                                                    ' at this vertex with bilinear weights from the cell
                                                    ' quadrilateral. Weights are clamped to 0..1, so a
                                                    ' vertex on the cell edge (for example halfway along
                                                    ' the top, weights 0.5, 0.5, 0 and 0) takes the mean
                                                    ' of the two top corners.
                                                    If isSloping Then
                                                        Dim pt As PointM = exportLayer(d).GetPartPoints(partIndex)(ptIndex)
                                                        Dim wTopLeft As Double = SlicedTopLeft(d)
                                                        Dim wTopRight As Double = SlicedTopRight(d)
                                                        Dim wBottLeft As Double = SlicedBottLeft(d)
                                                        Dim wBottRight As Double = SlicedBottRight(d)
                                                        quad.InterpolationWeights(pt, wTopLeft, wTopRight, wBottRight, wBottLeft)
                                                        If wTopLeft < 0 Then
                                                            wTopLeft = 0
                                                        End If
                                                        If wTopRight < 0 Then
                                                            wTopRight = 0
                                                        End If
                                                        If wBottLeft < 0 Then
                                                            wBottLeft = 0
                                                        End If
                                                        If wBottRight < 0 Then
                                                            wBottRight = 0
                                                        End If
                                                        If wTopLeft > 1 Then
                                                            wTopLeft = 1
                                                        End If
                                                        If wTopRight > 1 Then
                                                            wTopRight = 1
                                                        End If
                                                        If wBottLeft > 1 Then
                                                            wBottLeft = 1
                                                        End If
                                                        If wBottRight > 1 Then
                                                            wBottRight = 1
                                                        End If
                                                        value = CSng(SlicedTopLeft(d) * wTopLeft + SlicedTopRight(d) * wTopRight + SlicedBottLeft(d) * wBottLeft + SlicedBottRight(d) * wBottRight)
                                                    End If
                                                    value = CSng(Math.Round(value, CInt(numUpDown.Value)))
                                                    ' Invariant culture keeps the decimal point as "."
                                                    ' so the value does not break KML's comma-separated
                                                    ' tuples.
                                                    sb.Insert(charIndex, value.ToString(Globalization.CultureInfo.InvariantCulture) & rest)
                                                    lines(h) = sb.ToString
                                                    ptIndex += 1
                                                    commaCount = 0
                                                End If
                                                charIndex += 1
                                            End While
                                        End If
                                    Next
                                    polyCount = System.Threading.Interlocked.Increment(polyCount)
                                Next
                            End Sub, CInt(nodenum.Count / Environment.ProcessorCount))
                    End Sub)
                ' Maps altitude progress into the 90 to 100 range, polling every 100 ms.
                While Not Task2.IsCompleted
                    System.Threading.Thread.Sleep(100)
                    reporter.ReportMessage("Adding elevation information to KML file (" & (polyCount / (nodenum.Count - 1) * 100).ToString("0.##") & "%)", MessageType.Progress)
                    reporter.ReportProgress(CInt(polyCount / (nodenum.Count - 1) * 10) + 90)
                End While
                Task2.Wait()

                'Last task for the kml file is re-writing the whole file.
                System.IO.File.WriteAllLines(KMLFile, lines)

                'Zipping our kml file to make a kmz file.
                Using filestream As New System.IO.FileStream(System.IO.Path.ChangeExtension(KMLFile, "zip"), System.IO.FileMode.Create)
                    Using archive As New ZipArchive(filestream, ZipArchiveMode.Create)
                        archive.CreateEntryFromFile(KMLFile, System.IO.Path.GetFileName(KMLFile))
                    End Using
                End Using

                'Find our file path.
                Dim kml_Alone As String = KMLFile

                'Deleting any previously made kmz with the same filename as ours.
                If Paths.FileExistsLong(System.IO.Path.ChangeExtension(KMLFile, "kmz")) Then
                    ' Retries deleting the old KMZ until it succeeds. Retry or No repeats the
                    ' attempt, Yes asks for a new file name and stops retrying, and Cancel
                    ' abandons the export, leaving the zip and KML in place.
                    While True
                        Try
                            System.IO.File.Delete(System.IO.Path.ChangeExtension(KMLFile, "kmz"))
                        Catch ex As Exception
                            Dim answer As DialogResult = MessageBox.Show(ex.Message, "Could not delete old KMZ file.", MessageBoxButtons.RetryCancel, MessageBoxIcon.Error)
                            If answer = System.Windows.Forms.DialogResult.Cancel Then
                                answer = MessageBox.Show("Try a different filename?", "Try a different filename?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                                If answer = System.Windows.Forms.DialogResult.Cancel Then
                                    Return
                                ElseIf answer = System.Windows.Forms.DialogResult.Yes Then
                                    KMLFile = Layer.GetExportFilename("Enter Google Earth Filename", "KMZ (*.kmz)|*.kmz", "")
                                    Exit While
                                End If
                            End If
                            Continue While
                        End Try
                        Exit While
                    End While
                End If

                'Zipping the file and deleting the old kml.
                System.IO.File.Move(System.IO.Path.ChangeExtension(kml_Alone, "zip"), System.IO.Path.ChangeExtension(KMLFile, "kmz"))
                System.IO.File.Delete(kml_Alone)

                ' Deleting the shapefile that was exported during processing.
                If Not cbShapefile.Checked Then
                    ShapefileStorage.Delete(intShapefile)
                End If

                complete = True
            End Sub, "Exporting to KMZ...", SharedData.RasMapper, False)

        ' complete is set only when the compute routine reaches its end; the early returns for a
        ' KML error or a cancelled deletion skip this message.
        If complete Then
            MessageBox.Show("Successfully generated compressed KML file with " & exportLayer.FeatureCount().ToString & " polygons." & vbCrLf & vbCrLf & "Filename: " & System.IO.Path.ChangeExtension(KMLFile, "kmz"), "KMZ File Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return True
    End Function

    Private Sub btnHelpCalc_Click(sender As Object, e As EventArgs) Handles btnHelpCalc.Click
        ' Opens the help form modelessly, owned by this dialog, so it stays on top of it.
        Dim HelpForm As New KMLExport_Help(Nothing)
        HelpForm.Show(Me)
    End Sub

End Class
