' Part of the main map form that builds the translucent text cursor used while dragging and holds
' the shared cursor for each tool. It also handles the feature-names list, whose selection drives
' the selected feature on the map. It declares the action and tool mode enums and a TreeView
' subclass that can hide one node's checkbox and ignores double-clicks that land on checkboxes.
' The list handlers read the tree's selected node as a FeatureLayer and treat a list row index as
' that layer's feature index, so the list and the layer must stay in step.
Imports RasMapperLib.CoreFunctions
Imports RasMapperLib.Mapping
Imports System.ComponentModel
Imports RasMapperLib.Utility
Imports RasMapperLib.Utility.Geometry
Imports System.Drawing.Drawing2D


Partial Public Class RASMapper
    Inherits System.Windows.Forms.Form


#Region "Timing Information window"

#End Region

#Region "Cursors"
    ''' <summary>
    ''' GetHicon returns an icon handle that the caller must free, and a Cursor built from a handle
    ''' does not take ownership of it; this import lets MakeCursor destroy the previous handle.
    ''' </summary>
    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

    Private Sub MakeCursor(ByVal text As String, ByVal fnt As Font, Optional ByVal width As Integer = 0)
        'Make the drag cursor from text
        Dim size As SizeF
        ' A throwaway 1 by 1 bitmap supplies the Graphics needed for MeasureString. A given width
        ' is cut to 80 percent, so 125 becomes 100, while 0 means the measured text width is used.
        Using tempBmp = New Bitmap(1, 1)
            Using tempGr = Graphics.FromImage(tempBmp)
                size = tempGr.MeasureString(text, fnt)
                If width = 0 Then
                    width = CInt(size.Width)
                Else
                    width = CInt(width * 0.8)
                End If
            End Using
        End Using

        Using cursorBmp = New Bitmap(width, CInt(size.Height))
            Using g = Graphics.FromImage(cursorBmp)
                Dim bgColor = Color.CornflowerBlue
                ' Alpha 122 out of 255 makes the background roughly half transparent over the map.
                bgColor = Color.FromArgb(122, bgColor.R, bgColor.G, bgColor.B)
                g.Clear(bgColor)

                g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
                ' Centres the text horizontally; when the width is narrower than the text, the x
                ' offset goes negative and both ends are clipped.
                g.DrawString(text, fnt, Brushes.White, (width - size.Width) / 2, 0)
            End Using
            Dim hIcon As IntPtr = cursorBmp.GetHicon()
            ' The old cursor is kept until its replacement exists, then disposed together with its
            ' icon handle.
            Dim oldCursor As Cursor = _dragCursor
            _dragCursor = New Cursor(hIcon)
            ' The drag cursor is only ever made from an icon handle, so its Handle is that icon.
            Dim oldIcon As IntPtr = If(oldCursor Is Nothing, IntPtr.Zero, oldCursor.Handle)
            If oldIcon <> IntPtr.Zero Then
                oldCursor.Dispose()
                Try
                    DestroyIcon(oldIcon)
                Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
                    ' Without user32 (Mono off Windows) the icon handle is left to the runtime.
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Shared cursors created once, on first use of the class; the resource-backed ones are read
    ''' from embedded cursor bytes through a memory stream.
    ''' </summary>
    Public Class ActionCursors
        Public Shared Arrow As Cursor = Cursors.Default
        Public Shared Selection As Cursor = Cursors.Arrow

        Public Shared Pan As Cursor = Cursors.Hand
        Public Shared PanMove As New Cursor(New IO.MemoryStream(My.Resources.cursor_HandGrab))

        Public Shared Zoom As New Cursor(New IO.MemoryStream(My.Resources.cursorZoom))
        Public Shared Measure As New Cursor(New IO.MemoryStream(My.Resources.cursorMeasure))

        Public Shared Insert As New Cursor(New IO.MemoryStream(My.Resources.cursor_editInsert))
        Public Shared AddNew As New Cursor(New IO.MemoryStream(My.Resources.cursor_editAdd))

        ' Resize handles of the affine editors, picked by handle direction.
        Public Shared SizeNS As Cursor = Cursors.SizeNS
        Public Shared SizeNESW As Cursor = Cursors.SizeNESW
        Public Shared SizeWE As Cursor = Cursors.SizeWE
        Public Shared SizeNWSE As Cursor = Cursors.SizeNWSE
        ' The resources hold no rotation cursor; the cross marks the rotation handle.
        Public Shared Rotation As Cursor = Cursors.Cross
    End Class

#End Region

    Private Sub OptionsBetaToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OptionsBetaToolStripMenuItem.Click
        Dim opts As New MapperOptions(Me, MapperOptions.OptionCategory.ProjectGeneral)
        opts.Show()
    End Sub

#Region "Feature Names"
    Private Sub lbFeatureNames_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lbFeatureNames.SelectedValueChanged
        Dim flyr As FeatureLayer = Nothing
        Dim selIdx As Integer
        ' Replaces the map selection with the single feature at the list row's index, then redraws
        ' the plot.
        If GetSelectedFeatureName(flyr, selIdx) Then
            flyr.SelectedFeatures.ClearSelection()
            flyr.SelectedFeatures.Add(selIdx)
            RefreshPlot(False)
        End If
    End Sub

    Private Sub lbFeatureNames_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lbFeatureNames.DoubleClick
        Dim flyr As FeatureLayer = Nothing
        Dim selIdx As Integer
        If GetSelectedFeatureName(flyr, selIdx) Then
            ' The null-conditional chain leaves ext as Nothing when the feature or its extent is
            ' missing; otherwise the extent gets at least 0.01 on each side, goes through
            ' RatioAboutCenter(2.0) and is fitted to the picture box size.
            Dim ext As Extent = flyr.Feature(selIdx)?.GetExtent()?.EnforceMinDimensions(0.01, 0.01).RatioAboutCenter(2.0)?.IsotropicExtent(pic.Height, pic.Width)
            TransitionViewExtent(ext, 32)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the tree's selected node is a FeatureLayer and the list row lies in 0
    ''' to FeatureCount minus 1; an empty list selection gives -1 and fails. flyr is still set when
    ''' only the index check fails.
    ''' </summary>
    Private Function GetSelectedFeatureName(ByRef flyr As FeatureLayer, ByRef selIdx As Integer) As Boolean
        flyr = TryCast(tvw.SelectedNode, FeatureLayer)
        If flyr Is Nothing Then
            Return False
        End If

        selIdx = lbFeatureNames.SelectedIndex
        If selIdx < 0 OrElse selIdx >= flyr.FeatureCount() Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills the menu from the row under the mouse, not the current selection. Over empty space the
    ''' items are cleared and left empty; with no FeatureLayer selected, the earlier items stay.
    ''' </summary>
    Private Sub lbFeatureNames_CMS_Open(ByVal sender As Object, ByVal e As CancelEventArgs)
        Dim flyr As FeatureLayer = TryCast(tvw.SelectedNode, FeatureLayer)
        If flyr IsNot Nothing AndAlso sender IsNot Nothing Then
            Dim cms As ContextMenuStrip = CType(sender, ContextMenuStrip)
            cms.Items.Clear()
            Dim pt As System.Drawing.Point = lbFeatureNames.PointToClient(Cursor.Position)
            Dim idx As Integer = lbFeatureNames.IndexFromPoint(pt)
            If idx >= 0 AndAlso idx < flyr.FeatureCount() Then
                If lbFeatureNames.SelectedIndex <> idx Then
                    ' Changing SelectedIndex raises the list's selection events, so the map
                    ' selection moves to the right-clicked row before the layer fills the menu.
                    lbFeatureNames.SelectedIndex = idx
                End If
                flyr.OnFeatureRightClicked(idx, cms)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the feature-names list only when the feature-names tab is shown.
    ''' </summary>
    Private Sub tbOptions_SelectedIndexChanged_FeatureNames(ByVal sender As Object, ByVal e As EventArgs) Handles tbOptions.SelectedIndexChanged
        If tbOptions.SelectedTab.Equals(tbFeatureNames) Then
            ResetFeatureNamesList()
        End If
    End Sub
#End Region


#Region "Enums for Action Mode"
    ''' <summary>
    ''' Members are powers of two so modes combine with Or; for example, Pan Or Wheel gives 6.
    ''' ToolMode below numbers its members 0 to 4, so its values cannot be combined this way.
    ''' </summary>
    <Flags()>
    Public Enum ActionMode
        None = 0
        Selection = 1
        Pan = 2
        Wheel = 4
        Measure = 8
        Zoom = 16 'Box zoom in
        EditorControlsEdit = 32
        EditorControlsAddNew = 64 'In update mode
    End Enum

    Public Enum MoveAction
        Top
        Up
        Down
        Bottom
        LevelUp 'move to parent's level
        LevelDown 'move to peer's children level
    End Enum

    Public Enum RenderPosition
        TopLeft = 0
        TopRight = 1
        TopDeadCenter = 2
        BottomLeft = 3
        BottomRight = 4
    End Enum
#End Region


#Region "Enums for Tool Mode"
    Public Enum ToolMode
        None = 0
        Selection = 1
        Pan = 2
        Zoom = 3
        Measure = 4
    End Enum
#End Region


    ''' <summary>
    ''' TreeView that can remove the checkbox from a single node and swallows left double-clicks on
    ''' a checkbox.
    ''' </summary>
    Public Class TreeViewDoubleClick
        Inherits TreeView

        ' Hides the checkbox for the specified node
        Public Sub HideCheckBox(ByVal node As TreeNode)
            ' The state image index sits in the bits covered by TVIS_STATEIMAGEMASK; writing 0
            ' there with only that mask set removes the checkbox image and keeps the node's other
            ' state bits.
            Dim tvi As New TVITEM
            tvi.hItem = node.Handle
            tvi.mask = TVIF_STATE
            tvi.stateMask = TVIS_STATEIMAGEMASK
            tvi.state = 0
            SendMessage(Me.Handle, TVM_SETITEM, IntPtr.Zero, tvi)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' Suppress WM_LBUTTONDBLCLK
            If m.Msg = &H203 Then
                ' Test for checkbox
                Dim p As System.Drawing.Point = PointToClient(Cursor.Position)
                Dim info As TreeViewHitTestInfo = HitTest(p)
                ' Only double-clicks on the state image, which is the checkbox, are swallowed;
                ' those on labels or empty space still reach the base TreeView.
                If info.Location = TreeViewHitTestLocations.StateImage Then
                    m.Result = IntPtr.Zero
                    Return
                End If
            End If
            MyBase.WndProc(m)
        End Sub

#Region "Private Declarations"

        ''' <summary>
        ''' Sequential layout keeps the native TVITEM field order; with the Auto charset, the text
        ''' pointer and SendMessage use the same wide or narrow form.
        ''' </summary>
        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, pack:=8, CharSet:=Runtime.InteropServices.CharSet.Auto)>
        Private Structure TVITEM
            Public mask As Integer
            Public hItem As IntPtr
            Public state As Integer
            Public stateMask As Integer
            <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> Public lpszText As String
            Public cchTextMax As Integer
            Public iImage As Integer
            Public iSelectedImage As Integer
            Public cChildren As Integer
            Public lParam As IntPtr
        End Structure

        Private Declare Auto Function GetWindowDC Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
        Private Declare Auto Function ReleaseDC Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hdc As IntPtr) As Integer

        ''' <summary>
        ''' TVITEM is passed ByRef so it is marshalled as a pointer in lParam, which is what
        ''' TVM_SETITEM reads.
        ''' </summary>
        Private Declare Auto Function SendMessage Lib "user32.dll" _
          (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, _
          ByRef lParam As TVITEM) As IntPtr

        ''' <summary>
        ''' TV_FIRST is &amp;H1100. Offset 63 is the Unicode form of TVM_SETITEM, which
        ''' matches the Auto charset used to marshal TVITEM and SendMessage.
        ''' </summary>
        Private Const TVM_SETITEM As Integer = TV_FIRST + 63
        ''' <summary>
        ''' Tells TVM_SETITEM that only the state and stateMask members carry data.
        ''' </summary>
        Private Const TVIF_STATE As Integer = &H8
        Private Const TVIS_STATEIMAGEMASK As Integer = &HF000
        Private Const TV_FIRST As Integer = &H1100

#End Region

    End Class

End Class
