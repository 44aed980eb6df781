Public MustInherit Class utilForm
    Public Shared Function MillisecondsToString(milliseconds As Integer) As String
        Dim seconds As Double = milliseconds / 1000

        ' Thresholds pick the precision: 50 ms gives "0.05 sec", 400 ms "0.4 sec", 12000 ms "12
        ' sec" and 90000 ms "1.5 min". Negative input falls into the first branch.
        If seconds < 0.1 Then Return Format(seconds, "0.00") & " sec"
        If seconds < 1 Then Return Format(seconds, "0.0") & " sec"
        If seconds < 60 Then Return Format(seconds, "0") & " sec"
        Return Format(seconds / 60, "0.0") & " min"
    End Function

    Public Shared Sub SetScrollbarMax(hsb As HScrollBar, desiredMaximum As Integer)
        ' A scroll bar's Value can only reach Maximum - LargeChange + 1, so Maximum is raised to
        ' make desiredMaximum reachable. For example, a desired 100 with LargeChange 10 sets
        ' Maximum to 109.
        hsb.Maximum = desiredMaximum + hsb.LargeChange - 1
    End Sub

    ''' <summary>
    ''' Copy a string to the clipboard
    ''' </summary>
    ''' <param name="msg">The message.</param>
    ''' <remarks></remarks>
    Public Shared Sub SendTextToClipboard(msg As String)
        Dim data As DataObject = New DataObject()
        data.SetData(msg)
        Clipboard.SetDataObject(data)
    End Sub

    ''' <summary>
    ''' Copy the elements of an array to the clipboard as text, 
    ''' with one element per line.
    ''' </summary>
    ''' <param name="ColumLabel">The label use in the clipboard text for the column or row of numbers.</param>
    ''' <param name="x">The array of data values</param>
    ''' <remarks></remarks>
    Public Shared Sub SendArrayToClipboard(ColumLabel As String, x() As Byte)
        ' Output is the label line followed by one value per line, each ending in CRLF. An empty
        ' array yields only the label.
        Dim msg As String = ColumLabel & vbCrLf
        For i As Integer = 0 To x.Length - 1
            msg &= x(i) & vbCrLf
        Next
        SendTextToClipboard(msg)
    End Sub
    Public Shared Sub SendArrayToClipboard(ColumLabel As String, x() As Integer)
        Dim msg As String = ColumLabel & vbCrLf
        For i As Integer = 0 To x.Length - 1
            msg &= x(i) & vbCrLf
        Next
        SendTextToClipboard(msg)
    End Sub
    Public Shared Sub SendArrayToClipboard(ColumLabel As String, x() As Double)
        Dim msg As String = ColumLabel & vbCrLf
        For i As Integer = 0 To x.Length - 1
            msg &= x(i) & vbCrLf
        Next
        SendTextToClipboard(msg)
    End Sub
    Public Shared Sub SendArrayToClipboard(ColumLabel As String, x() As Single)
        Dim msg As String = ColumLabel & vbCrLf
        For i As Integer = 0 To x.Length - 1
            msg &= x(i) & vbCrLf
        Next
        SendTextToClipboard(msg)
    End Sub

    ''' <summary>
    ''' Converts a list of strings to a single comma-separated string.
    ''' </summary>
    ''' <param name="list">The list of strings.  If the list is Nothing, 
    ''' then an empty string is returned</param>
    ''' <returns>The comma-separated equivalent of the list of strings</returns>
    ''' <remarks>Insertion of a comma is skipped while the buffer is still empty.</remarks>
    Public Shared Function StringListToCSBuffer(list As List(Of String)) As String
        If list Is Nothing Then Return ""
        Dim csbuffer As String = ""

        For Each s As String In list
            ' Commas are added only once the buffer holds text, so leading empty strings add
            ' nothing: {"", "a"} gives "a". Items are not escaped, so an item holding a comma
            ' comes back as two items from CSBufferToStringList.
            If Len(csbuffer) <> 0 Then csbuffer &= ","
            csbuffer &= s
        Next
        Return csbuffer
    End Function

    ''' <summary>
    ''' Converts a comma-separated string of values into a list of
    ''' string values.
    ''' </summary>
    ''' <param name="csbuffer">The string of comma-separated values.</param>
    ''' <returns>The list of string values</returns>
    Public Shared Function CSBufferToStringList(csbuffer As String) As List(Of String)
        ' An empty buffer yields a list with one empty string, not an empty list.
        Dim tokens() As String = csbuffer.Split(",")
        Dim list As List(Of String) = New List(Of String)
        For Each token As String In tokens
            list.Add(token)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Removes any sequence of two of more spaces in a string, replacing 
    ''' each with a single space.
    ''' </summary>
    ''' <param name="line">The string to be reduced.</param>
    ''' <returns>The resulting string</returns>
    ''' <remarks>This function successively applies string.Replace until
    ''' all multiple-space sequences are replaced with a single space.</remarks>
    Public Shared Function StripExtraSpaces(ByVal line As String) As String
        ' The loop is needed because one Replace pass leaves runs behind: three spaces become two,
        ' and only the next pass makes them one. Tabs are left as they are.
        Do While line.IndexOf("  ") >= 0
            line = line.Replace("  ", " ")
        Loop
        Return line
    End Function

    ''' <summary>
    ''' Determines the existence of named columns in a datatable.
    ''' </summary>
    ''' <param name="dt">The DataTable to be examined.</param>
    ''' <param name="colnames">One or more column names.</param>
    ''' <returns>True if and only if all named columns exist in the data
    ''' table.</returns>
    ''' <remarks>If no column names are specified, then the return value
    ''' is True.</remarks>
    Public Shared Function TableContainColumns(dt As DataTable, ParamArray colnames() As String) As Boolean
        For Each colname As String In colnames
            If Not dt.Columns.Contains(colname) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the DataGrid row associated with a DataTable row
    ''' </summary>
    ''' <param name="dtRowIndex">The rowIndex field of the DataTable row.</param>
    ''' <param name="dgv">The DataGridView.  It is assume that the 
    ''' dtRowindex value is cell 0 of the DataGridView row.</param>
    ''' <returns>The associated DataGridView row or Nothing if there is
    ''' no such DataGridView row.</returns>
    Public Shared Function FindDataGridViewRow(dtRowIndex As Integer,
                                               dgv As DataGridView) As DataGridViewRow
        For Each row As DataGridViewRow In dgv.Rows
            ' The comparison uses late binding on the cell value, and the first matching row wins.
            If row.Cells(0).Value = dtRowIndex Then Return row
        Next
        Return Nothing      'fall-through, did not find desire row
    End Function

    ''' <summary>
    ''' Preset a form with a given location and size, adjusting as necessary
    ''' depend on the presence of multiple monitors on the user's computer.
    ''' </summary>
    ''' <param name="form">The form to be located</param>
    ''' <param name="location">the desired distance of the upper left corner
    ''' of the form from the dupper left corner of the screen.</param>
    ''' <param name="size">The desired size of the form</param>
    ''' <remarks>THIS FUNCTION DOES NOT WORK ON ALL COMBINATIONS OF SCREENS.</remarks>
    Public Shared Sub PositionForm(form As Form, location As System.Drawing.Point, size As Size)
        'the screen with the upper left of the form
        Dim formScreen As Screen = Screen.PrimaryScreen
        ' The screen is chosen by the form's upper-left corner only. When no working area holds
        ' that point, the primary screen is kept.
        For Each scrn As Screen In Screen.AllScreens
            If scrn.WorkingArea.Contains(location) Then
                formScreen = scrn
                Exit For
            End If
        Next

        'Resize the form to fit
        If size.Width > formScreen.WorkingArea.Width OrElse
          size.Height > formScreen.WorkingArea.Height Then
            ' Size is clamped before the location, so WorkingArea.Right - size.Width can never
            ' fall left of WorkingArea.Left. The Min steps below therefore cannot push the form
            ' off the left or top edge.
            size.Width = Math.Min(size.Width, formScreen.WorkingArea.Width)
            size.Height = Math.Min(size.Height, formScreen.WorkingArea.Height)
        End If

        'Make sure that the form is completely within the scrren
        location.X = Math.Max(location.X, formScreen.WorkingArea.Left)
        ' The form is pulled back so its right edge stays on screen. For example, with a working
        ' area of 0..1920, X = 1800 and width 400, X becomes 1520.
        location.X = Math.Min(location.X, formScreen.WorkingArea.Right - size.Width)
        location.Y = Math.Max(location.Y, formScreen.WorkingArea.Top)
        location.Y = Math.Min(location.Y, formScreen.WorkingArea.Bottom - size.Height)

        ' Manual start position is required; without it Windows Forms overrides Location when the
        ' form is shown.
        form.StartPosition = FormStartPosition.Manual
        form.Location = location
        form.Size = size
    End Sub
End Class
