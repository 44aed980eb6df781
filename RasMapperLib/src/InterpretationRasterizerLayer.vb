' Draws a raster layer whose cell values come from a parameter resampler, which the `_getRes`
' delegate fetches again on each use. The current profile index, `_pfIdx`, picks which resampled
' parameter `Resample` returns and which profile the animation interface reports. Changing the
' index or calling `NotifyDataChanged` sets `ResetBitmap` so the layer redraws. The context menus
' reach the associated override's classification layer for table viewing or editing and for
' GeoTIFF export. A debug right-click action runs the resampler's `Blame` at the clicked point.
Option Strict On

Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports RasMapperLib.Utilities
Imports RasMapperLib.EditLayers
Imports Utility
Imports Utility.Extensions
Imports Utility.Progress
Imports H5Assist
Imports Geospatial.Rasters
Imports Geospatial.Rasters.Classifications

Public Class InterpretationRasterizerLayer
    Inherits InterpolatedLayer
    Implements IAnimatingLayer
    Private _override As InterpretationOverrideLayer
    Private _initialSelectedParameter As String = Nothing
    Private _setInitialSelectedParameter As Boolean = False
    Private _pfIdx As Integer = 0
    ''' <summary>
    ''' The delegate may return Nothing, so every member that calls it handles that case instead of
    ''' failing.
    ''' </summary>
    Private ReadOnly _getRes As Func(Of ParameterResampler)
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="lyrName">Layer Name</param>
    Public Sub New(lyrName As String, getRes As Func(Of ParameterResampler), overrideLayer As InterpretationOverrideLayer, Optional initialSelectedParameter As String = Nothing)
        MyBase.New(lyrName)
        _getRes = getRes
        _override = overrideLayer
        _initialSelectedParameter = initialSelectedParameter
    End Sub

    ''' <summary>
    ''' Extent
    ''' </summary>
    Public Overrides ReadOnly Property Extent() As Extent
        Get
            Dim res = _getRes()
            ' Without a resampler the layer reports no extent.
            Return If(res Is Nothing, Nothing, Converter.Convert(res.ValidExtent))
        End Get
    End Property

    '''	<summary>
    '''Tells if it is possible for the layer the provide minimum and maximums faster than having to read in all the data.
    ''' </summary>
    Private _CanProvideMinMax As Boolean = False

    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property

    Public ReadOnly Property CanAnimate As Boolean = True

    ''' <summary>
    ''' Returns True if current display parameter is one of the profiles.
    ''' </summary>
    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            Dim res = _getRes()
            ' The index counts as a profile only inside [0, ProfileCount). For example, with 3
            ' profiles, index 2 is a profile, while -1 and 3 are not.
            Return If(res Is Nothing, False, _pfIdx >= 0 AndAlso _pfIdx < res.ProfileCount)
        End Get
    End Property
    ''' <summary>
    ''' Both min and max flags stay False, so the animation interface never treats this layer as
    ''' showing a min or max profile.
    ''' </summary>
    Public ReadOnly Property IsMinProfile As Boolean = False Implements IAnimatingLayer.IsMinProfile
    Public ReadOnly Property IsMaxProfile As Boolean = False Implements IAnimatingLayer.IsMaxProfile
    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return Not IsProfile
        End Get
    End Property
    Public Property CurrentProfileIndex As Integer
        Get
            ' The initial parameter name is resolved lazily on the first read after profiles
            ' exist. Until the resampler supplies profile names, each read retries.
            If _initialSelectedParameter IsNot Nothing AndAlso Not _setInitialSelectedParameter Then
                SetInitialSelectedParameter()
            End If
            Return _pfIdx
        End Get
        Set
            ' Assigning through the setter rather than `_pfIdx` is what schedules a redraw.
            _pfIdx = Value
            ResetBitmap = True
        End Set
    End Property
    Public ReadOnly Property CurrentProfileName As String
        Get
            If IsNullProfile Then Return "(None)"
            Dim res = _getRes()
            Return If(res Is Nothing, "(None)", res.BaseVariables(_pfIdx).VariableName)
        End Get
    End Property

    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Return _getRes()?.ProfileNames
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean = True

    ''' <summary>
    ''' Pulls an out-of-range index back to 0 after the data changes. For example, index 4 with 2
    ''' remaining profiles, or the -1 set by `SetToMaxProfile`, becomes 0.
    ''' </summary>
    Public Sub NotifyDataChanged()
        ResetBitmap = True
        If IsNullProfile Then
            _pfIdx = 0
        End If
    End Sub

    Private Sub SetInitialSelectedParameter()
        If _initialSelectedParameter IsNot Nothing Then
            Dim profiles = AvailableProfiles
            If profiles Is Nothing Then Return
            ' The flag is set before the lookup, so a name missing from the profiles is tried only
            ' once and not on every later read.
            _setInitialSelectedParameter = True
            Dim idx = profiles.IndexOf(_initialSelectedParameter)
            If idx <> -1 Then
                ' Goes through the property setter so the bitmap is reset for the chosen
                ' parameter.
                CurrentProfileIndex = idx
            End If
        End If
    End Sub

    ''' <summary>
    ''' Evalues to true if the layer has data that can be imported, or the stored in the rasmap file.
    ''' </summary>
    Public Overrides Function LayerHasData(Optional hr As H5Reader = Nothing) As Boolean

        ' Data is judged only from the override's classification layer; `hr` is not read.
        Return _override IsNot Nothing AndAlso _override.ClassificationLayer IsNot Nothing

    End Function

    ''' <summary>
    ''' Resamples the data in some cells
    ''' </summary>
    Public Overrides Function Resample(raster As RasterM, ByRef values() As Single) As Boolean

        ' On a null profile or a missing resampler, `values` is left untouched and False tells the
        ' caller nothing was produced.
        If IsNullProfile Then Return False

        Dim rsp = _getRes()
        If rsp Is Nothing Then Return False

        values = rsp.Resample(Of Single)(New ResampleArgs(Converter.Convert(raster)), _pfIdx)
        Return True

    End Function

    ''' <summary>
    ''' Adds Layer Specific Menu Items to the context menu.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' The base menu is built first, so the table item can be placed at index 1 among its
        ' items.
        MyBase.LoadContextMenuItems(sender, e)
        With ContextMenuStrip
            Dim txt = "View Parameter Values ..."
            Dim img = My.Resources.Table
            ' In editing mode the caption and icon change. `ViewTable` also passes Not IsEditing,
            ' so the table opens read-only unless editing.
            If IsEditing Then
                txt = "Edit Parameter Values ..."
                img = My.Resources.Edit_table_16
            End If
            Dim tsmi As ToolStripItem = ContextMenuStrip.Items.Add(txt, img, New EventHandler(AddressOf ViewTable))
            .Items.Insert(1, tsmi)
            ' Without a classification layer there is no table to show, and the export entry is
            ' not added at all.
            If _override Is Nothing OrElse _override.ClassificationLayer Is Nothing Then
                tsmi.Enabled = False
            Else
                Dim lc = _override.ClassificationLayer
                If lc IsNot Nothing AndAlso lc.SourceFileExists Then
                    Dim tiffItem As New ToolStripMenuItem("Tiff Raster", Nothing,
                        Sub(ob As Object, ev As EventArgs)
                            ' Offers the merged interpretation's parameter names plus "ID", or
                            ' only "ID" when there are no parameters.
                            Dim paramNames = If(_override.BaseInterpretationMergedWithLC.Parameters?.Select(Function(x) x.VariableName).ToList(), New List(Of String)())
                            paramNames.Add("ID")
                            Dim ct As New CreateTiff(paramNames)
                            ct.GetParameters(lc.Extent)
                            If ct.DialogResult = DialogResult.OK Then
                                Dim tif = ct.Filename
                                Dim cellSize = ct.Cellsize
                                ' A non-positive cell size would give no usable raster grid, so it
                                ' is rejected before export.
                                If cellSize <= 0 Then
                                    MessageBox.Show("Invalid Cell-Size " & cellSize.ToString().InParentheses())
                                    Return
                                End If
                                Dim paramName = ct.SelectedParameter
                                Dim sw = Stopwatch.StartNew()
                                Using New WaitCursor(SharedData.RasMapper)
                                    Export(tif, cellSize, paramName)
                                End Using
                                sw.Stop()
                                ' Milliseconds are turned into seconds rounded to two decimals.
                                ' For example, 2500 ms is reported as "2.5s".
                                SharedData.ReportMessage(tif & " exported in " & System.Math.Round(sw.ElapsedMilliseconds / 1000.0F, 2).ToString() & "s", False, False)
                            End If
                        End Sub)
                    _mnuExport.DropDownItems.Add(tiffItem)
                    ' The entry stays visible but disabled and relabelled when the land-cover
                    ' layer has no extent.
                    If lc.Extent Is Nothing Then
                        tiffItem.Enabled = False
                        tiffItem.Text = "Tiff Raster (No data)"
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Exports a tiff
    ''' </summary>
    Private Sub Export(tiffFilename As String, cellSize As Double, paramName As String)
        ' This check needs all source files to exist, while the menu only checked
        ' `SourceFileExists`. Export can therefore still stop with a message here.
        Dim lc = _override.ClassificationLayer
        If lc Is Nothing Then
            MessageBox.Show("No associated land-cover layer found")
        Else
            If lc.AllSourceFilesExist() Then
                ' Each tile's values are computed for the chosen parameter from the interpretation
                ' merged with land cover.
                lc.Export(tiffFilename, cellSize, Function(tileValues, tile) lc.GetTileValues(tileValues, tile, paramName, _override.BaseInterpretationMergedWithLC))
            Else
                MessageBox.Show("Associated land-cover has missing files.")
            End If
        End If
    End Sub

    Public Sub ViewTable(sender As Object, e As EventArgs)
        ' Passes -1 and the read-only flag, which is True when not editing, to the shared table
        ' editor.
        EditLayers.RegionsOverridesEditor.EditInterpretationOverrideInTable(_override, _override.ClassificationLayer?.Classification, -1, Not IsEditing)
    End Sub

    Public Overrides Sub RightClickContextMenuStripItems(row As Integer, col As Integer, point As PointM, nearDistance As Double, cms As ContextMenuStrip)
        MyBase.RightClickContextMenuStripItems(row, col, point, nearDistance, cms)
        cms.Items.Add("Blame [Debug]", Nothing,
            Sub(ob As Object, ev As EventArgs)
                Dim res = _getRes()
                If res Is Nothing Then
                    MessageBox.Show("Resampler couldn't be loaded.")
                    Return
                End If
                ' Runs `Blame` for the clicked map point in a compute window that reports
                ' progress.
                ComputeWindow2.Run(Sub(prog As ProgressReporter) res.Blame(Converter.Convert(point), prog), False, Nothing)
            End Sub)
    End Sub

    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
    End Sub

    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        ' -1 falls outside the valid profile range, so the layer becomes a null profile and
        ' `Resample` returns False.
        CurrentProfileIndex = -1
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        CurrentProfileIndex = -1
    End Sub

End Class
