' Contract for an interactive map editor that receives keyboard and mouse events, along with
' notices to stop editing or that the selection changed.
Imports System.Windows.Forms

Public Interface IEditor

    Sub StopEditing()
    Sub SelectionChanged()
    ReadOnly Property HasControl As Boolean
    ReadOnly Property OriginalLayer As Layer

    ''' <summary>
    ''' Each input handler gets the RasterM being drawn on, plus the usual WinForms sender and event
    ''' arguments, and returns a Boolean.
    ''' </summary>
    Function PreviewKeyDown(raster As RasterM, sender As Object, e As PreviewKeyDownEventArgs) As Boolean
    Function MouseClick(raster As RasterM, sender As Object, e As MouseEventArgs) As Boolean
    Function MouseDown(raster As RasterM, sender As Object, e As MouseEventArgs) As Boolean
    Function MouseUp(raster As RasterM, sender As Object, e As MouseEventArgs) As Boolean
    Function MouseMove(raster As RasterM, sender As Object, e As MouseEventArgs) As Boolean
    Function MouseDoubleClick(raster As RasterM, sender As Object, e As MouseEventArgs) As Boolean
End Interface
