' Shared helpers for a Windows Forms UI: native calls that flash a window or pause repainting,
' string and comma-separated value conversions, date and elapsed-time formatting, clipboard
' export, DataRow readers with fallbacks, and screen-aware dialog placement. The largest part
' turns a DataTable-bound DataGridView into a spreadsheet-like editor. DataGridViewSetupForEditing
' attaches shared key, validation and row-number handlers, and stores per-grid DGVKeydownRules in
' a weak table that dgv_KeyDown reads on each key press. Delete, cut, copy, paste and space first
' compute the selection with a DataGridViewSelectedRange overload, then branch on whether a column
' is sorted: unsorted paths edit DataTable rows by index, while sorted paths work through grid
' rows with the cell-changed handler detached. RemoveEmptyRows tidies up after cuts, deletes and
' sorted pastes, and the rules' handler is invoked once at the end when anything changed.
Namespace Utilities

''' <summary>
''' Every member is Shared, so the class is only a holder; being MustInherit it cannot be created
''' directly.
''' </summary>
Public MustInherit Class Form
    Private Declare Function FlashWindow Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal bInvert As Boolean) As Boolean
    Private Declare Function SetConsoleTitle Lib "kernel32" Alias "SetConsoleTitleA" (ByVal lpConsoleTitle As String) As Long
    ''' <summary>
    ''' Runs the native flash on the control's UI thread through Invoke, which blocks until the call
    ''' finishes, so the captured fUsed holds the native result when it is returned. The native
    ''' call's result reports the window's state before the flash, not whether flashing worked.
    ''' </summary>
    Friend Shared Function FlashWindow(ByVal window As Control) As Boolean
        Dim fUsed As Boolean = False
        window.Invoke(Sub() fUsed = FlashWindow(window.Handle, True))
        Return fUsed
    End Function
    ''' <summary>
    ''' WM_SETREDRAW message number; wParam False stops the window repainting and True lets it
    ''' repaint again.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = 11
    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr,
                                        ByVal wMsg As Integer, ByVal wParam As Boolean, ByVal lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' Must be paired with ResumeDrawing on the same control, or the control stays frozen and never
    ''' repaints.
    ''' </summary>
    Public Shared Sub SuspendDrawing(ByVal parent As Control)
        SendMessage(parent.Handle, WM_SETREDRAW, False, 0)
    End Sub

    Public Shared Sub ResumeDrawing(ByVal parent As Control)
        ' Turning redraw back on does not repaint what changed while it was off, so Refresh forces
        ' a full repaint right after.
        SendMessage(parent.Handle, WM_SETREDRAW, True, 0)
        parent.Refresh()
    End Sub

    ''' <summary>
    ''' Detaches every handler of the named event by setting the field that GetEventField finds to
    ''' Nothing; when no field is found, nothing happens.
    ''' </summary>
    Public Shared Sub ClearEventHandlers(ByVal obj As Object, ByVal eventName As String)
        Dim field As System.Reflection.FieldInfo = GetEventField(obj.GetType(), eventName)
        If field IsNot Nothing Then
            field.SetValue(obj, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Walks from the given type up through its base types and returns the first match, or Nothing
    ''' once the walk passes the root. At each level it first tries a non-public field with exactly
    ''' the event's name that holds a delegate, then a non-public field named "EVENT_" plus the
    ''' upper-cased name, whose type is not checked.
    ''' </summary>
    Private Shared Function GetEventField(ByVal type As Type, ByVal eventName As String) As System.Reflection.FieldInfo
        Dim field As System.Reflection.FieldInfo = Nothing
        While (type IsNot Nothing)
            '/* Find events defined as field */
            field = type.GetField(eventName, System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            ' A field with the event's name that is not a delegate does not stop the search, so
            ' the "EVENT_" form is still tried at this level.
            If field IsNot Nothing _
               AndAlso (field.FieldType = GetType(MulticastDelegate) OrElse field.FieldType.IsSubclassOf(GetType(MulticastDelegate))) Then
                Exit While
            End If

            '/* Find events defined as property { add; remove; } */
            field = type.GetField("EVENT_" + eventName.ToUpper(), System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            If field IsNot Nothing Then Exit While
            type = type.BaseType
        End While
        Return field
    End Function


    Public Shared Function MemoryUse() As String
        Dim p As Diagnostics.Process = Diagnostics.Process.GetCurrentProcess()
        ' Each figure is bytes divided by 1024 twice and shown with one decimal, for example
        ' 157286400 bytes gives "150.0". Passing True to GC.GetTotalMemory forces a collection
        ' before measuring, so this call can pause the program.
        Return "Mem Usage (Working Set): " & Format((p.WorkingSet64 / 1024 / 1024), "0.0") & "MB   VM Size (Private Bytes): " & Format((p.PagedMemorySize64 / 1024 / 1024), "0.0") & "MB  GC TotalMemory: " & Format((GC.GetTotalMemory(True) / 1024 / 1024), "0.0") & "MB"
    End Function

    ''' <summary>
    ''' Returns true if the object supplied is an object or a subtype with the same name as the type passed.
    ''' </summary>
    Public Shared Function ObjectIsOfType(ByVal obj As Object, ByVal type As Type) As Boolean
        ' Compares by type identity, walking the base-type chain until it reaches Object, so any
        ' type derived from the given one counts as a match.
        Dim t As Type = obj.GetType
        Do
            If t Is type Then Return True
            t = t.BaseType
        Loop Until t Is GetType(Object)
        Return False
    End Function

    ''' <summary>
    ''' For appending additional strings to a 
    ''' </summary>
    Public Shared Function AppendStringWithComma(existingString As String, newString As String) As String
        ' An empty existingString gives newString alone, so building a list from "" never starts
        ' with a separator: "" then "a" gives "a", then "a" and "b" gives "a, b".
        If existingString.Length <> 0 Then
            Return existingString & ", " & newString
        Else
            Return newString
        End If
    End Function

    ''' <summary>
    ''' Shortens a backslash path to fit the control's width by keeping the first element and as
    ''' many trailing elements as fit. For "C:\a\b\c\f.txt", the loop tests c, then b, then a; if
    ''' "C: ...\b\c\f.txt" is too wide, the result is "C:\ ...\c\f.txt". Paths with two or fewer
    ''' elements come back unchanged.
    ''' </summary>
    Public Shared Function AbbreviatedPath(ByVal path As String, ByVal form As System.Windows.Forms.Form, ByVal ctrl As System.Windows.Forms.Control) As String
        Dim PathElements As String() = path.Split("\"c)
        If PathElements.Count <= 2 Then Return path
        Dim newPath As String = PathElements.First
        Dim tailPath As String = "\" & PathElements.Last
        Dim fnt As System.Drawing.Font = ctrl.Font
        ' Measures with the form's graphics and the control's font, so the result depends on the
        ' display it is measured on; the graphics object is disposed once the loop ends.
        Dim g As IGraphics = IGraphics.ConvertGraphics(form.CreateGraphics)
        ' Two pixels are kept back from the control's width as a margin.
        Dim textWidth As Single = ctrl.Width - 2
        Dim SomeOmitted As Boolean = False
        ' Goes from the element just before the file name back toward the root, so the parts
        ' nearest the file are kept first, and stops at the first one that would overflow.
        For i As Integer = PathElements.Count - 2 To 1 Step -1
            If g.MeasureString(newPath & " ...\" & PathElements(i) & tailPath, fnt).Width < textWidth Then
                tailPath = "\" & PathElements(i) & tailPath
            Else
                SomeOmitted = True
                Exit For
            End If
        Next
        g.Dispose()
        If SomeOmitted Then Return newPath & "\ ..." & tailPath
        Return newPath & tailPath
    End Function

    ''' <summary>
    ''' Picks precision by size: 750 gives "0.75 sec", 4500 gives "4.5 sec", 42000 gives "42 sec",
    ''' and 90000 gives "1.5 min". A value of 60000 or more always switches to minutes.
    ''' </summary>
    Public Shared Function MillisecondsToString(ByVal milliseconds As Integer) As String
        Dim seconds As Double = milliseconds / 1000
        If seconds < 1 Then Return Format(seconds, "0.00") & " sec"
        If seconds < 10 Then Return Format(seconds, "0.0") & " sec"
        If seconds < 60 Then Return Format(seconds, "0") & " sec"
        Return Format(seconds / 60, "0.0") & " min"
    End Function

    ''' <summary>
    ''' Assumes format like "20May2006 0001"
    ''' </summary>
    ''' <remarks>Note that HEC-DSS stores date at the END of each period.  So hour 0001 on 20May2006 is midnight on May 19 2006.</remarks>
    Public Shared Function StringToDateTime(ByVal sDate As String) As Date
        ' Fixed to en-US so that month abbreviations such as "May" parse the same whatever the
        ' user's regional settings are.
        Dim MyFormat As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
        Dim DateStyle As Globalization.DateTimeStyles = Globalization.DateTimeStyles.None
        ' Hour 2400 is rewritten as 0000 and the day is then advanced, so "19May2006 2400" gives
        ' midnight at the start of 20 May 2006.
        If sDate.EndsWith("2400") Then
            'DateTime doesn't like 2400, reformat to 0000 next day
            Dim d As Date = StringToDateTime(sDate.Substring(0, sDate.Length - 4) & "0000")
            d = d.AddDays(1)
            Return d
        Else
            Dim d As Date
            ' The format must match exactly, with a two-digit day, a three-letter month, a
            ' four-digit year, a space and a four-digit 24-hour time.
            If DateTime.TryParseExact(sDate, "ddMMMyyyy HHmm", MyFormat, DateStyle, d) Then
                Return d
            Else
                ' Text that cannot be parsed gives the DateTimePicker minimum date instead of
                ' throwing, so callers can compare against that value to detect failure.
                Return System.Windows.Forms.DateTimePicker.MinimumDateTime
            End If
        End If
    End Function

    Public Shared Function ElapsedTimeToString(ByVal stopwatch As Stopwatch) As String
        Dim ts As TimeSpan = stopwatch.Elapsed
        Return ElapsedTimeToString(ts)
    End Function

    Public Shared Function ElapsedTimeToString(ByVal ts As TimeSpan) As String
        ' Hours come from TotalHours, so they do not wrap at a day: 1 day, 2 hours, 3 minutes and
        ' 4.005 seconds gives "26:03:04.005".
        Return String.Format("{0:00}:{1:00}:{2:00}.{3:000}", Math.Floor(ts.TotalHours), ts.Minutes, ts.Seconds, ts.Milliseconds)
    End Function


    Public Shared Sub RichTextBoxAppendTextColor(ByVal rtb As RichTextBox, ByVal text As String, color As Color)
        ' An empty selection at the end makes SelectionColor apply only to the text appended next.
        rtb.SelectionStart = rtb.TextLength
        rtb.SelectionLength = 0
        rtb.SelectionColor = color
        rtb.AppendText(text)
        ' Puts the selection color back to the box's default so later text does not take on the
        ' color used here.
        rtb.SelectionColor = rtb.ForeColor
    End Sub

    ''' <summary>
    ''' Scales the font by the smaller of the height ratio and the width ratio between the label and
    ''' its measured text. A 300x30 label holding text that measures 100x20 gives ratios of 1.5 and
    ''' 3, so a 10 pt font becomes 15 pt. Each call measures the current text, so results change if
    ''' the text changes.
    ''' </summary>
    Public Shared Sub ScaleFontInLabel(ByVal lab As System.Windows.Forms.Label)
        Dim scaleSize As Single
        Dim labelSize As System.Drawing.SizeF =
            TextRenderer.MeasureText(lab.Text, lab.Font)

        Dim wScale As Single = lab.Height / labelSize.Height
        Dim hScale As Single = lab.Width / labelSize.Width

        If wScale < hScale Then scaleSize = wScale Else scaleSize = hScale

        Dim fontSize As Single = lab.Font.Size * scaleSize

        lab.Font = New System.Drawing.Font(lab.Font.FontFamily,
            fontSize, lab.Font.Style)
    End Sub

    Public Shared Sub SetScrollbarMax(hsb As HScrollBar, desiredMaximum As Integer)
        ' A scroll bar's user-reachable maximum is Maximum minus LargeChange plus one, so this
        ' offsets it: a desired value of 100 with LargeChange 10 sets Maximum to 109, and 100 is
        ' then the largest value the user can reach.
        hsb.Maximum = desiredMaximum + hsb.LargeChange - 1
    End Sub

    Public Shared Sub SendTextToClipboard(ByVal msg As String)
        ' The text is wrapped in a DataObject; no copy flag is passed to SetDataObject, so the
        ' clipboard content may not outlive the application.
        Dim obj As New DataObject
        obj.SetData(msg)
        Clipboard.SetDataObject(obj)
    End Sub

    ''' <summary>
    ''' Writes the label on the first line and then one value per line, each ending in CR LF, so the
    ''' text pastes as a single spreadsheet column.
    ''' </summary>
    Public Shared Sub SendArrayToClipboard(ByVal ColumLabel As String, ByVal x() As Byte)
        Dim msg As String = ColumLabel & vbCrLf
        For i = 0 To x.Length - 1
            msg &= x(i) & vbCrLf
        Next

        SendTextToClipboard(msg)
    End Sub

    Public Shared Sub SendArrayToClipboard(ByVal ColumLabel As String, ByVal x() As Integer)
        Dim msg As String = ColumLabel & vbCrLf
        For i = 0 To x.Length - 1
            msg &= x(i) & vbCrLf
        Next
        SendTextToClipboard(msg)
    End Sub

    Public Shared Sub SendArrayToClipboard(ByVal ColumLabel As String, ByVal x() As Double)
        ' Uses a StringBuilder and the Double's ToString, so the number format follows the current
        ' culture.
        Dim msg As New Text.StringBuilder
        msg.AppendLine(ColumLabel)
        For i = 0 To x.Length - 1
            msg.AppendLine(x(i).ToString)
        Next
        SendTextToClipboard(msg.ToString)
    End Sub

    Public Shared Sub SendArrayToClipboard(ByVal ColumLabel As String, ByVal x() As Single)
        Dim msg As String = ColumLabel & vbCrLf
        For i = 0 To x.Length - 1
            msg &= x(i) & vbCrLf
        Next
        SendTextToClipboard(msg)
    End Sub

    Public Shared Function StripExtraSpaces(ByVal line As String) As String
        ' Repeats the replacement until no double space remains, so a run of any length shrinks to
        ' one space: five spaces take three passes. Tabs and other whitespace are left alone.
        While line.IndexOf("  ") >= 0
            line = line.Replace("  ", " ")
        End While
        Return line
    End Function

    ''' <summary>
    ''' Joins items with plain commas and no spaces; Nothing or an empty list gives "", and items
    ''' that contain commas are not escaped.
    ''' </summary>
    Public Shared Function ListToCSS(ByVal list As List(Of String)) As String
        If list Is Nothing Then Return ""
        Dim sb As New Text.StringBuilder
        Dim delimiter As String = ""
        For Each txt As String In list
            ' The delimiter only becomes non-empty after the first item, so the comma goes before
            ' every item except the first: {"a","b"} gives "a,b".
            If Len(delimiter) > 0 Then sb.Append(",")
            sb.Append(txt)
            delimiter = ","
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Every item, including the last, is followed by a line break; Nothing gives "".
    ''' </summary>
    Public Shared Function ListToCrSS(ByVal list As List(Of String)) As String
        If list Is Nothing Then Return ""
        Dim sb As New Text.StringBuilder

        For Each txt As String In list
            sb.AppendLine(txt)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Splits on commas without trimming, so "a, b" gives "a" and " b", and "" gives a list holding
    ''' one empty string.
    ''' </summary>
    Public Shared Function CSSToStringList(ByVal csbuffer As String) As List(Of String)
        Dim ss As String() = csbuffer.Split(","c)
        Dim sList As New List(Of String)
        For Each s As String In ss
            sList.Add(s)
        Next
        Return sList
    End Function

    ''' <summary>
    ''' Each element is parsed separately and a failed parse leaves 0, so "1.5,x,3" gives {1.5, 0,
    ''' 3}. Parsing uses the current culture.
    ''' </summary>
    Public Shared Function CSSToDoubleArray(ByVal csbuffer As String) As Double()
        Dim elements As String() = csbuffer.Split(","c)
        If elements.Count = 0 Then 'just return the value in the string
            Dim da(0) As Double
            Double.TryParse(csbuffer, da(0))
            Return da
        Else
            Dim da(elements.Count - 1) As Double
            For i As Integer = 0 To elements.Count - 1
                Double.TryParse(elements(i), da(i))
            Next
            Return da
        End If
    End Function

    ''' <summary>
    ''' Elements outside 0 to 255 or not numeric become 0, so "7,300,9" gives {7, 0, 9}.
    ''' </summary>
    Public Shared Function CSSToByteArray(ByVal csbuffer As String) As Byte()
        Dim elements As String() = csbuffer.Split(","c)
        If elements.Count = 0 Then 'just return the value in the string
            Dim bytes(0) As Byte
            Byte.TryParse(csbuffer, bytes(0))
            Return bytes
        Else
            Dim bytes(elements.Count - 1) As Byte
            For i As Integer = 0 To elements.Count - 1
                Byte.TryParse(elements(i), bytes(i))
            Next
            Return bytes
        End If
    End Function

    ''' <summary>
    ''' Elements that are not whole numbers become 0, so "4,2.5" gives {4, 0}.
    ''' </summary>
    Public Shared Function CSSToIntArray(ByVal csbuffer As String) As Integer()
        Dim elements As String() = csbuffer.Split(","c)
        If elements.Count = 0 Then 'just return the value in the string
            Dim iLine(0) As Integer
            Integer.TryParse(csbuffer, iLine(0))
            Return iLine
        Else
            Dim iLine(elements.Count - 1) As Integer
            For i As Integer = 0 To elements.Count - 1
                Integer.TryParse(elements(i), iLine(i))
            Next
            Return iLine
        End If
    End Function

    ''' <summary>
    ''' Reads each element as a packed ARGB integer, the form that the Color overloads of ArrayToCSS
    ''' write, so the two round-trip. Opaque red is written as -65536. Null or empty input gives
    ''' Nothing, not an empty array.
    ''' </summary>
    Public Shared Function CSSToColorArray(ByVal csbuffer As String) As System.Drawing.Color()
        If String.IsNullOrEmpty(csbuffer) Then Return Nothing
        Dim elements As String() = csbuffer.Split(","c)
        Dim cLine(elements.Count - 1) As System.Drawing.Color
        For i As Integer = 0 To elements.Count - 1
            Dim j As Integer
            Integer.TryParse(elements(i), j)
            cLine(i) = System.Drawing.Color.FromArgb(j)
        Next
        Return cLine
    End Function

    ''' <summary>
    ''' Joins ToString of each element with commas; an empty array gives "".
    ''' </summary>
    Public Shared Function ArrayToCSS(Of T)(a As T()) As String
        If a.Count > 0 Then
            Dim sb As New Text.StringBuilder
            For i As Integer = 0 To a.Count - 1
                If i > 0 Then sb.Append(",")
                sb.Append(a(i).ToString)
            Next
            Return sb.ToString
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Writes each color as its ToArgb integer so that CSSToColorArray can rebuild it exactly.
    ''' </summary>
    Public Shared Function ArrayToCSS(ByVal a() As System.Drawing.Color) As String
        If a.Count > 0 Then
            Dim sb As New Text.StringBuilder
            For i As Integer = 0 To a.Count - 1
                If i > 0 Then sb.Append(",")
                sb.Append(a(i).ToArgb.ToString)
            Next
            Return sb.ToString
        End If
        Return ""
    End Function

    Public Shared Function ArrayToCSS(ByVal a As ICollection(Of System.Drawing.Color)) As String
        If a.Count > 0 Then
            Dim sb As New Text.StringBuilder
            For i As Integer = 0 To a.Count - 1
                If i > 0 Then sb.Append(",")
                sb.Append(a(i).ToArgb.ToString)
            Next
            Return sb.ToString
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Strings are joined as they are, so an element that contains a comma splits into more than
    ''' one value when read back by CSSToStringList.
    ''' </summary>
    Public Shared Function ArrayToCSS(ByVal a() As String) As String
        If a.Count > 0 Then
            Dim sb As New Text.StringBuilder
            For i As Integer = 0 To a.Count - 1
                If i > 0 Then sb.Append(",")
                sb.Append(a(i))
            Next
            Return sb.ToString
        End If
        Return ""
    End Function

    Public Shared Function ReplaceSpaceWithUnderscore(ByVal line As String) As String
        Return line.Replace(" ", "_")
    End Function

    ''' <summary>
    ''' Returns True only when every name is a column of the table; with no names passed, it returns
    ''' True.
    ''' </summary>
    Public Shared Function TableContainColumns(ByVal dt As DataTable, ParamArray colnames() As String) As Boolean
        For Each colname In colnames
            If Not dt.Columns.Contains(colname) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Matches on the grid row's own Index by a linear scan and returns Nothing when no row has
    ''' that index.
    ''' </summary>
    Public Shared Function FindDataGridViewRow(ByVal dtRowIndex As Integer, ByVal dgv As DataGridView) As DataGridViewRow
        For Each dr As DataGridViewRow In dgv.Rows
            If dr.Index = dtRowIndex Then Return dr
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes one debug line per row, shaped like "(row:0)  a b". DBNull cells are left out with no
    ''' placeholder, so columns can shift between lines, and a cell that throws is shown as "err".
    ''' </summary>
    Public Shared Sub DataTableToImmediateWindow(ByVal dt As DataTable)
        For r As Integer = 0 To dt.Rows.Count - 1
            Dim dr As DataRow = dt.Rows(r)
            Dim str As String = "(row:" & r.ToString & ") "
            For c As Integer = 0 To dt.Columns.Count - 1
                Try
                    If Not TypeOf dr.Item(c) Is DBNull Then
                        Dim o As Object = dr.Item(c)
                        str &= " " & o.ToString
                    End If
                Catch ex As Exception
                    str &= " err"
                End Try
            Next
            System.Diagnostics.Debug.WriteLine(str)
        Next
    End Sub

    ''' <summary>
    ''' Names come back in the table's column order.
    ''' </summary>
    Public Shared Function DataTableColumns(ByVal dt As DataTable) As List(Of String)
        Dim l As New List(Of String)
        For Each col As DataColumn In dt.Columns
            l.Add(col.ColumnName)
        Next
        Return l
    End Function

    ''' <summary>
    ''' Keeps only the columns for which the predicate returns True, in table order.
    ''' </summary>
    Public Shared Function DataTableColumns(ByVal dt As DataTable, ByVal predicate As Predicate(Of DataColumn)) As List(Of String)
        Dim l As New List(Of String)
        For Each col As DataColumn In dt.Columns
            If predicate.Invoke(col) Then l.Add(col.ColumnName)
        Next
        Return l
    End Function

    ''' <summary>
    ''' A column index of -1 is treated as a missing column, the same as a DBNull value; the other
    ''' DataRowItem readers below apply the same rule.
    ''' </summary>
    Public Shared Function DataRowItemExists(ByVal row As DataRow, ByVal c As Integer) As Boolean
        If c = -1 OrElse TypeOf row.Item(c) Is DBNull Then Return False
        Return True
    End Function

    Public Shared Function DataRowItemToString(ByVal row As DataRow, ByVal c As Integer) As String
        If c = -1 OrElse TypeOf row.Item(c) Is DBNull Then Return ""
        Return row.Item(c).ToString
    End Function

    ''' <summary>
    ''' With the default, a missing or null value comes back as Integer.MinValue, so callers need to
    ''' check for it.
    ''' </summary>
    Public Shared Function DataRowItemToInteger(ByVal row As DataRow, ByVal c As Integer, Optional ByVal defaultValue As Integer = Integer.MinValue) As Integer
        If c = -1 OrElse TypeOf row.Item(c) Is DBNull Then Return defaultValue
        Return row.Item(c)
    End Function

    ''' <summary>
    ''' The default fallback is NaN, which is never equal to itself, so callers test for it with
    ''' Double.IsNaN rather than =.
    ''' </summary>
    Public Shared Function DataRowItemToDouble(ByVal row As DataRow, ByVal c As Integer, Optional ByVal fallbackValue As Double = Double.NaN) As Double
        If c = -1 OrElse TypeOf row.Item(c) Is DBNull Then Return fallbackValue
        Return row.Item(c)
    End Function

    Public Shared Function DataRowItemToSingle(ByVal row As DataRow, ByVal c As Integer, Optional ByVal fallbackValue As Single = Single.NaN) As Single
        If c = -1 OrElse TypeOf row.Item(c) Is DBNull Then Return fallbackValue
        Return row.Item(c)
    End Function

    ''' <summary>
    ''' Figures out where to put a dialog with the assumptions that: it is centered on parent, 
    ''' the size is not too large, and the parent and dialog are visible on the primary display.
    ''' </summary>
    Public Shared Sub PositionDialog(ByVal parent As System.Windows.Forms.Form, ByVal dialog As System.Windows.Forms.Form)
        ' Centers the dialog on the parent using its current size, then lets PositionForm pull it
        ' back onto a screen. A parent at (100,100) sized 800x600 with a 400x300 dialog gives
        ' (300,250).
        PositionForm(dialog, New System.Drawing.Point(parent.Location.X + parent.Size.Width / 2 - dialog.Width / 2, parent.Location.Y + parent.Size.Height / 2 - dialog.Height / 2), dialog.Size)
    End Sub

    Public Shared Sub PositionDialog(ByVal parent As System.Windows.Forms.Form, ByVal dialog As System.Windows.Forms.Form, ByVal size As Size)
        ' A requested size under 10 pixels in either direction is replaced by the dialog's current
        ' size; integer division is used for the centering math.
        If size.Width < 10 Or size.Height < 10 Then size = dialog.Size
        PositionForm(dialog, New System.Drawing.Point(parent.Location.X + parent.Size.Width \ 2 - size.Width \ 2, parent.Location.Y + parent.Size.Height \ 2 - size.Height \ 2), size)
    End Sub

    Public Shared Sub PositionForm(ByVal form As System.Windows.Forms.Form, ByVal location As System.Drawing.Point)
        PositionForm(form, location, form.Size)
    End Sub

    ''' <summary>
    ''' StartPosition must be Manual, or the form ignores Location when it is first shown.
    ''' </summary>
    Public Shared Sub PositionForm(ByVal form As System.Windows.Forms.Form, ByVal location As System.Drawing.Point, ByVal size As Size)
        PositionFormPointSize(location, size)
        form.Size = size
        form.StartPosition = FormStartPosition.Manual
        form.Location = location
    End Sub

    ''' <summary>
    ''' Changes location and size in place, ByRef, so the caller gets the clamped values.
    ''' </summary>
    Public Shared Sub PositionFormPointSize(ByRef location As System.Drawing.Point, ByRef size As Size)
        'figure out what screen the point is on
        Dim scr As Screen = Screen.PrimaryScreen
        ' Uses the first screen whose working area contains the top-left point, or the primary
        ' screen when none does.
        For Each s As Screen In Screen.AllScreens
            If s.WorkingArea.Contains(location) Then
                scr = s
                Exit For
            End If
        Next
        'adjust size
        If size.Width > scr.WorkingArea.Width OrElse size.Height > scr.WorkingArea.Height Then
            'ok, too large, just clamp it to this screen
            size.Width = Math.Min(size.Width, scr.WorkingArea.Width)
            size.Height = Math.Min(size.Height, scr.WorkingArea.Height)
        Else
            'reasonable size, just make sure it is a decent size
            If size.Width < 10 Then size.Width = 10
            If size.Height < 10 Then size.Height = 10
        End If
        'adjust point
        location.X = Math.Max(location.X, scr.WorkingArea.Left)
        location.X = Math.Min(location.X, scr.WorkingArea.Right - size.Width)
        location.Y = Math.Max(location.Y, scr.WorkingArea.Top)
        location.Y = Math.Min(location.Y, scr.WorkingArea.Bottom - size.Height)
    End Sub

    ''' <summary>
    ''' Returns the chosen full path, or "" when the user cancels.
    ''' </summary>
    Public Shared Function BrowseForFile(ByVal title As String, ByVal filter As String) As String
        Using fd As New OpenFileDialog
        With fd
            .Title = title
            ' Prefers the last folder used, then the folder of the current map file; any exception
            ' while working these out falls back to the user's Documents folder.
            Try
                If IO.Directory.Exists(SharedData.AddDataFolder) Then
                    .InitialDirectory = SharedData.AddDataFolder
                Else
                    .InitialDirectory = IO.Path.GetDirectoryName(SharedData.RasMapFilename)
                End If
            Catch
                .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End Try
            .Filter = filter
            .Multiselect = False
            .FilterIndex = 1
            .RestoreDirectory = False
        End With
        If fd.ShowDialog = DialogResult.OK Then
            ' Remembers the chosen folder so the next browse opens there.
            SharedData.AddDataFolder = IO.Path.GetDirectoryName(fd.FileName)
            Return fd.FileName
        Else
            Return ""
        End If
        End Using
    End Function

    ''' <summary>
    ''' Draws nothing when okBool is True. Otherwise it draws width nested red rectangles, counting
    ''' width down to 1, each one offset up and left by the current width, so a width of 0 draws
    ''' nothing.
    ''' </summary>
    Public Shared Sub DrawControlBorderRedIfBad(ByVal g As IGraphics, ByVal okBool As Boolean, ByVal rec As Rectangle, Optional ByVal width As Integer = 2)
        If okBool Then Return
        Using p As New Pen(Color.Red)
            While width <> 0
                g.DrawRectangle(p, New Rectangle(rec.Location.X - width, rec.Location.Y - width, rec.Width + width, rec.Height + width))
                width -= 1
            End While
        End Using
    End Sub

    Public Shared Sub DrawControlBorderRedIfBad(ByVal g As IGraphics, ByVal okBool As Boolean, ByVal ctrl As Control)
        ' Hidden controls get no border. The control's Location is relative to its parent, so g
        ' has to draw in the parent's coordinates.
        If Not ctrl.Visible Then Return
        DrawControlBorderRedIfBad(g, okBool, New Rectangle(ctrl.Location.X, ctrl.Location.Y, ctrl.Width, ctrl.Height), 2)
    End Sub

    ''' <summary>
    ''' Sets the grid up for spreadsheet-style editing and wires the shared handlers. Each call adds
    ''' the handlers again, so calling it twice on one grid runs each handler twice. Rules are
    ''' registered before the key handler is attached, so the first key press already finds them.
    ''' </summary>
    Public Shared Sub DataGridViewSetupForEditing(dgv As DataGridView, allowAddRow As Boolean, Optional numberRows As Boolean = False,
                                                  Optional includeKeyDownHandler As Boolean = True, Optional allowSorting As Boolean = False, Optional dgvKeyDownRules As DGVKeydownRules = Nothing)
        dgv.ReadOnly = False
        dgv.AllowUserToAddRows = allowAddRow
        dgv.AllowUserToDeleteRows = True
        dgv.AllowUserToOrderColumns = False
        dgv.AllowUserToResizeRows = False
        dgv.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        dgv.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        ' Sorting is turned off per column, so this only affects columns that exist at the time of
        ' the call.
        If Not allowSorting Then
            For Each col As DataGridViewColumn In dgv.Columns
                col.SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        End If
        If dgvKeyDownRules IsNot Nothing Then RegisterDGVKeyDownRules(dgv, dgvKeyDownRules)

        If includeKeyDownHandler Then AddHandler dgv.KeyDown, AddressOf dgv_KeyDown
        AddHandler dgv.CellValidating, AddressOf dgv_CellValidating
        If numberRows Then MakeDataGridViewPaintRowNumbers(dgv)
    End Sub

    ''' <summary>
    ''' Stores each grid's rules without keeping the grid alive; an entry disappears once its grid
    ''' is collected.
    ''' </summary>
    Private Shared _rulesPerDGV As New System.Runtime.CompilerServices.ConditionalWeakTable(Of DataGridView, DGVKeydownRules)
    Private Shared Sub RegisterDGVKeyDownRules(dgv As DataGridView, dgvKeyDownRules As DGVKeydownRules)
        ' Add throws when the key is already present, so any earlier entry is removed first,
        ' letting a later setup replace the rules.
        _rulesPerDGV.Remove(dgv)
        _rulesPerDGV.Add(dgv, dgvKeyDownRules)
    End Sub

    Public Shared Sub MakeDataGridViewPaintRowNumbers(dgv As DataGridView)
        AddHandler dgv.RowPostPaint, AddressOf dgv_RowPostPaint
    End Sub

    ''' <summary>
    ''' Draws a 1-based row number in the row header, right-aligned and vertically centered, two
    ''' pixels in from the header's edge.
    ''' </summary>
    Private Shared Sub dgv_RowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs)
        Dim dgv As DataGridView = TryCast(sender, DataGridView)
        ' For a DataTable source, grid rows past the table's row count, such as the new-row
        ' placeholder, get no number.
        If dgv.DataSource IsNot Nothing AndAlso TypeOf dgv.DataSource Is DataTable Then
            Dim dt As DataTable = DirectCast(dgv.DataSource, DataTable)
            If e.RowIndex >= dt.Rows.Count Then Return
        Else
            If e.RowIndex >= dgv.Rows.Count Then Return
        End If

        Dim rowIdx = (e.RowIndex + 1).ToString()
        Dim strFormat As New StringFormat
        strFormat.Alignment = StringAlignment.Far
        strFormat.LineAlignment = StringAlignment.Center
        Dim headerBounds As New Rectangle(e.RowBounds.Left, e.RowBounds.Top, dgv.RowHeadersWidth - 2, e.RowBounds.Height)
        e.Graphics.DrawString(rowIdx, dgv.Font, SystemBrushes.ControlText, headerBounds, strFormat)
        strFormat.Dispose()
    End Sub

    ''' <summary>
    ''' For an existing bound row in an Integer, Single or Double column, text that does not parse
    ''' makes the cell DBNull instead of cancelling the edit, so the user is never stuck in the
    ''' cell. String and other column types are accepted as typed.
    ''' </summary>
    Private Shared Sub dgv_CellValidating(ByVal sender As Object, ByVal e As DataGridViewCellValidatingEventArgs)
        Dim dgv As DataGridView = sender
        If TypeOf dgv.DataSource Is DataTable Then
            Dim dt As DataTable = dgv.DataSource
            If dt IsNot Nothing Then
                If e.RowIndex < dgv.Rows.Count AndAlso e.RowIndex < dt.Rows.Count Then
                    If Not dgv.Rows(e.RowIndex).IsNewRow Then
                        Dim dataTyp As Type = dt.Columns.Item(e.ColumnIndex).DataType
                        If dataTyp Is GetType(Integer) Then
                            Dim i As Integer
                            If Not Integer.TryParse(e.FormattedValue.ToString, i) Then
                                'The string cannot be parsed into an integer
                                dgv.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = DBNull.Value
                            End If
                        ElseIf dataTyp Is GetType(Single) Then
                            Dim s As Single
                            If Not Single.TryParse(e.FormattedValue.ToString, s) Then
                                'The string cannot be parsed into a single
                                dgv.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = DBNull.Value
                            End If
                        ElseIf dataTyp Is GetType(Double) Then
                            Dim d As Double
                            If Not Double.TryParse(e.FormattedValue.ToString, d) Then
                                'The string cannot be parsed into a double
                                dgv.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = DBNull.Value
                            End If
                        ElseIf dataTyp Is GetType(String) Then
                            'an empty string is OK
                        Else
                            'don't care
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Per-grid options read by dgv_KeyDown; a grid without registered rules gets one built by the
    ''' parameterless constructor through GetOrCreateValue.
    ''' </summary>
    Public Class DGVKeydownRules
        ''' <summary>
        ''' When True, selections that cover whole rows delete or cut those rows, and cuts also
        ''' remove rows left empty.
        ''' </summary>
        Public AllowRowDelete As Boolean
        ''' <summary>
        ''' Invoked once after a key action that changed data, and detached from CellValueChanged
        ''' during sorted edits.
        ''' </summary>
        Public DGVCellChangedHandler As DataGridViewCellEventHandler
        ''' <summary>
        ''' When True, empty pasted lines are kept and take up target rows instead of being dropped.
        ''' </summary>
        Public AllowWhiteSpaceCells As Boolean ' if this is true then have CSS with ""
        Sub New(Optional allowRowDelete As Boolean = True, Optional dgvCellChangedHandler As DataGridViewCellEventHandler = Nothing, Optional allowWhiteSpaceCells As Boolean = False)
            Me.AllowRowDelete = allowRowDelete
            Me.DGVCellChangedHandler = dgvCellChangedHandler
            Me.AllowWhiteSpaceCells = allowWhiteSpaceCells
        End Sub
        ''' <summary>
        ''' GetOrCreateValue needs this parameterless constructor; it sets the same defaults as the
        ''' optional-argument constructor.
        ''' </summary>
        Sub New()
            Me.AllowRowDelete = True
            Me.DGVCellChangedHandler = Nothing
            Me.AllowWhiteSpaceCells = False
        End Sub
    End Class

    ''' <summary>
    ''' Handles Delete, Ctrl+C, Ctrl+X, Ctrl+V and Space on a grid bound to a DataTable. Layout is
    ''' suspended while editing and resumed at the end. Once the branch has run, the rules' handler
    ''' is called with cell (0,0) when any branch reported a change.
    ''' </summary>
    Public Shared Sub dgv_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim dgvChanged As Boolean = False
        Dim dgv As DataGridView = DirectCast(sender, DataGridView)
        Dim dt As DataTable = dgv.DataSource
        Dim dgvRules As DGVKeydownRules = _rulesPerDGV.GetOrCreateValue(dgv)
        ' A sorted grid's row order differs from the DataTable's, so the sorted branches work
        ' through grid rows and do not index into the table directly.
        Dim sortedByUser As Boolean = (dgv.SortedColumn IsNot Nothing)
        dgv.SuspendLayout()
        If e.KeyCode = Keys.Delete Then
            Dim selectedRowsSortedAscending As List(Of Integer) = Nothing
            Dim selectedCellsByRow As List(Of Integer)() = Nothing
            ' With AllowRowDelete, rows whose every cell is selected are treated as whole-row
            ' selections and deleted as rows instead of being cleared cell by cell.
            DataGridViewSelectedRange(dgv, dgvRules.AllowRowDelete, selectedRowsSortedAscending, selectedCellsByRow)
            'need to do a special delete here
            If sortedByUser Then
                dgvChanged = DeleteRangeSorted(dgv, dgvRules.DGVCellChangedHandler, dgvRules.AllowRowDelete, selectedRowsSortedAscending, selectedCellsByRow)
            Else
                dgvChanged = DeleteRangeUnsorted(dgv, dgvRules.AllowRowDelete, selectedRowsSortedAscending, selectedCellsByRow)
            End If
            e.Handled = True
        ElseIf e.Control AndAlso (e.KeyCode = Keys.C OrElse e.KeyCode = Keys.X) Then
            'Copy multi cells data
            Dim tempBuffer As Text.StringBuilder
            tempBuffer = New Text.StringBuilder

            Dim selectedRowsSortedAscending As List(Of Integer) = Nothing
            Dim selectedCellsByRow As List(Of Integer)() = Nothing
            DataGridViewSelectedRange(dgv, dgvRules.AllowRowDelete, selectedRowsSortedAscending, selectedCellsByRow)

            ' uIndex walks the ascending list of whole-row selections in step with y, so each row
            ' is checked in constant time.
            Dim uIndex As Integer = 0
            For y = 0 To dgv.Rows.Count - 1
                Dim row As DataGridViewRow = dgv.Rows(y)
                Dim templine As String = ""

                If uIndex < selectedRowsSortedAscending.Count AndAlso y = selectedRowsSortedAscending(uIndex) Then
                    uIndex += 1
                    'Copy Entire Row(s)
                    For x = 0 To dgv.Columns.Count - 1
                        ' A whole selected row is copied as every column separated by tabs and
                        ' ended with CR; Nothing values copy as empty text.
                        If row.Cells(x).Value IsNot Nothing Then templine &= row.Cells(x).Value.ToString()

                        If x = dgv.Columns.Count - 1 Then
                            templine &= vbCr 'environment.newline
                        Else
                            templine &= vbTab
                        End If

                        ' For a cut, each copied cell that is not read-only is cleared to DBNull
                        ' once it has been copied.
                        If e.KeyCode = Keys.X AndAlso Not row.Cells(x).ReadOnly Then
                            row.Cells(x).Value = DBNull.Value
                        End If
                    Next
                    tempBuffer.Append(templine)
                Else
                    'copy individual cells
                    If selectedCellsByRow(y) IsNot Nothing Then
                        For i As Integer = 0 To selectedCellsByRow(y).Count - 1
                            Dim x As Integer = selectedCellsByRow(y)(i)
                            If row.Cells(x).Value IsNot Nothing Then templine &= row.Cells(x).Value.ToString()
                            If i = selectedCellsByRow(y).Count - 1 Then
                                templine &= vbCr 'environment.newline
                            Else
                                templine &= vbTab
                            End If

                            If e.KeyCode = Keys.X AndAlso Not row.Cells(x).ReadOnly Then
                                row.Cells(x).Value = DBNull.Value
                            End If
                        Next
                        If String.IsNullOrEmpty(templine) Then templine &= vbCr
                        tempBuffer.Append(templine)
                    End If
                End If

            Next
            If tempBuffer.Length > 0 Then Clipboard.SetText(tempBuffer.ToString())
            e.Handled = True
            ' After a cut, rows left with no visible values are removed, but only when
            ' AllowRowDelete is set.
            If e.KeyCode = Keys.X AndAlso dgvRules.AllowRowDelete Then
                RemoveEmptyRows(dgv)
            End If
        ElseIf e.Control AndAlso e.KeyCode = Keys.V Then
            Dim rows() As String
            If dgvRules.AllowWhiteSpaceCells Then
                ' Rows are split on CR, the terminator written by copy, after CR LF pairs are
                ' folded to CR. With AllowWhiteSpaceCells, empty lines are kept so they take up
                ' target rows.
                rows = Clipboard.GetText().Replace(vbCrLf, vbCr).Split(vbCr)
            Else
                ' CR LF pairs are folded to CR, then empty pieces are dropped, so blank lines in
                ' the clipboard never take up rows here.
                rows = Clipboard.GetText().Replace(vbCrLf, vbCr).Split(New String() {vbCr}, StringSplitOptions.RemoveEmptyEntries) 'remove empty entries
            End If
            If (rows.Length > 0 AndAlso String.IsNullOrEmpty(rows(rows.Length - 1))) Then
                'need to ignore the last one, it will always be a return character
                rows = rows.Take(rows.Length - 1).ToArray
            End If
            Dim pasteLines As List(Of String) = rows.ToList
            Dim pasteLinesNoNull() As String
            If dgvRules.AllowWhiteSpaceCells Then
                pasteLinesNoNull = pasteLines.ToArray
            Else
                ' Lines made only of whitespace are dropped as well unless AllowWhiteSpaceCells is
                ' set.
                pasteLinesNoNull = (From s As String In pasteLines Where Not String.IsNullOrWhiteSpace(s)).ToArray 'remove empty entries
            End If
            Dim selectionRowStart As Integer = Int32.MaxValue
            Dim selectionRowEnd As Integer = Int32.MinValue
            Dim selectionColStart As Integer = Int32.MaxValue
            Dim selectionColEnd As Integer = Int32.MinValue
            ' The top-left corner of the selection's bounding box is where the paste starts; with
            ' nothing selected the sentinels stay and the paste is skipped.
            DataGridViewSelectedRange(dgv, selectionRowStart, selectionRowEnd, selectionColStart, selectionColEnd)
            If selectionRowStart = Int32.MaxValue OrElse selectionRowEnd = Int32.MinValue OrElse selectionColStart = Int32.MaxValue OrElse selectionColEnd = Int32.MinValue Then Return
            'Paste multi cells data
            If sortedByUser Then
                ' Sorting moves rows as values change, so the sorted paste removes and re-adds the
                ' target rows; the unsorted paste writes cells in place.
                dgvChanged = PasteSorted(dgvChanged, dgv, dt, dgvRules, pasteLinesNoNull, selectionRowStart, selectionColStart)
            Else
                dgvChanged = PasteUnsorted(dgvChanged, dgv, dt, pasteLinesNoNull, selectionRowStart, selectionColStart)
            End If
            e.Handled = True

        ElseIf e.KeyCode = Keys.Space Then
            ' Space toggles every visible Boolean column inside the selection's bounding box.
            If dgv.SelectedCells.Count <= 0 Then Return
            Dim selectionRowStart As Integer = Int32.MaxValue
            Dim selectionRowEnd As Integer = Int32.MinValue
            Dim selectionColStart As Integer = Int32.MaxValue
            Dim selectionColEnd As Integer = Int32.MinValue
            DataGridViewSelectedRange(dgv, selectionRowStart, selectionRowEnd, selectionColStart, selectionColEnd)
            If selectionRowStart = Int32.MaxValue OrElse selectionRowEnd = Int32.MinValue OrElse selectionColStart = Int32.MaxValue OrElse selectionColEnd = Int32.MinValue Then Return
            ' Clearing CurrentCell ends any edit in progress so its value is committed before the
            ' toggle reads it.
            dgv.CurrentCell = Nothing 'causes us to commit the value
            For col As Integer = selectionColStart To selectionColEnd
                If dgv.Columns(col).Visible AndAlso dgv.Columns(col).ValueType Is GetType(Boolean) Then
                    For row As Integer = selectionRowStart To selectionRowEnd
                        If row < dgv.Rows.Count Then
                            Dim dgvRow As DataGridViewRow = dgv.Rows(row)
                            Dim newVal As Boolean
                            ' Only the first row reads and inverts its value. newVal has no
                            ' initializer, so in VB it keeps that value across iterations, and
                            ' every later row in the column gets the same value; a DBNull first
                            ' row counts as False and becomes True.
                            If row = selectionRowStart Then 'we are using the first row to define the behavior
                                If IsDBNull(dgvRow.Cells(col).Value) Then
                                    newVal = False
                                Else
                                    newVal = CBool(dgvRow.Cells(col).Value)
                                End If
                                newVal = Not newVal
                            End If
                            dgvRow.Cells(col).Value = newVal
                        End If
                    Next
                End If
            Next
            e.Handled = True
            dgv.CurrentCell = Nothing 'causes us to commit the value
        End If
        dgv.ResumeLayout()
        If dgvChanged AndAlso dgvRules.DGVCellChangedHandler IsNot Nothing Then
            dgvRules.DGVCellChangedHandler.Invoke(sender, New DataGridViewCellEventArgs(0, 0))
        End If
    End Sub
    ''' <summary>
    ''' Writes tab-separated lines into DataTable rows starting at stRow and stCol, growing the
    ''' table first when the grid allows adding rows. Ten rows with four lines pasted at row 8 adds
    ''' 8+4-10 = 2 rows. Lines that still run past the end of the table are dropped.
    ''' </summary>
    Private Shared Function PasteUnsorted(changeMade As Boolean, dgv As DataGridView, dt As DataTable, pasteLines As String(), stRow As Integer, stCol As Integer) As Boolean
        'Figure out if we need to grow the table
        If stRow + pasteLines.Length >= dt.Rows.Count Then 'we need to grow the table
            If dgv.AllowUserToAddRows Then
                Dim rowsNeeded As Integer = stRow + pasteLines.Count - dt.Rows.Count
                If rowsNeeded > 0 Then
                    For i As Integer = 1 To rowsNeeded
                        dt.Rows.Add(dt.NewRow)
                        changeMade = True
                    Next
                End If
            End If
        End If
        'need to paste line by line
        Dim curRow As Integer = stRow
        For Each line As String In pasteLines
            ' Each pasted value is used for exactly one column: a value that lands on a read-only
            ' table column or read-only grid cell is dropped rather than shifted right, so the
            ' values that follow stay lined up with the copied layout.
            Dim pastelineComponents As String() = line.Split(vbTab)
            If curRow >= dt.Rows.Count Then Exit For
            Dim DataRow As DataRow = dt.Rows(curRow)
            Dim DGVRow As DataGridViewRow = dgv.Rows(curRow)
            Dim curCol As Integer = stCol
            For i As Integer = 0 To pastelineComponents.Length - 1
                'Find the next DataColumn
                If curCol >= dt.Columns.Count Then Exit For
                If dt.Columns(curCol).ReadOnly Then
                    curCol += 1
                Else
                    If curCol >= dt.Columns.Count Then Exit For
                    If Not DGVRow.Cells(curCol).ReadOnly Then
                        ' Numeric columns take the parsed value, and text that does not parse
                        ' stores DBNull; columns of other types are skipped but still use up their
                        ' value.
                        If dt.Columns(curCol).DataType Is GetType(Double) Then
                            Dim d As Double
                            If Double.TryParse(pastelineComponents(i), d) Then
                                DataRow.Item(curCol) = d
                            Else
                                DataRow.Item(curCol) = DBNull.Value
                            End If
                            changeMade = True
                        ElseIf dt.Columns(curCol).DataType Is GetType(Single) Then
                            Dim s As Single
                            If Single.TryParse(pastelineComponents(i), s) Then
                                DataRow.Item(curCol) = s
                            Else
                                DataRow.Item(curCol) = DBNull.Value
                            End If
                            changeMade = True
                        ElseIf dt.Columns(curCol).DataType Is GetType(Integer) Then
                            Dim integer1 As Integer
                            If Integer.TryParse(pastelineComponents(i), integer1) Then
                                DataRow.Item(curCol) = integer1
                            Else
                                DataRow.Item(curCol) = DBNull.Value
                            End If
                            changeMade = True
                        ElseIf dt.Columns(curCol).DataType Is GetType(String) Then
                            DataRow.Item(curCol) = pastelineComponents(i)
                            changeMade = True
                        Else
                            'ignore
                        End If
                    End If
                    curCol += 1
                End If
            Next
            curRow += 1
        Next
        Return changeMade
    End Function

    ''' <summary>
    ''' Because rows move as sorted values change, each target row's current values and read-only
    ''' flags are copied into a detached DataRow, the rows are deleted, the pasted text is written
    ''' into the copies, and the copies are added back. Lines past the grid's end become new rows
    ''' when adding is allowed. The cell-changed handler stays detached while rows are re-added.
    ''' </summary>
    Private Shared Function PasteSorted(changeMade As Boolean, dgv As DataGridView, dt As DataTable, dgvRules As DGVKeydownRules, pasteLines As String(), stRow As Integer, stCol As Integer) As Boolean
        'Figure out if we need to grow the table
        Dim rowsToAdd As Integer = 0
        If stRow + pasteLines.Length >= dgv.Rows.Count Then 'we need to grow the table
            If dgv.AllowUserToAddRows Then
                rowsToAdd = stRow + pasteLines.Count - dt.Rows.Count
            End If
        End If
        'Need to delete the rows we are modifying, and then re-add them.  This is because our sorted table is based on values in the table, which are changing.
        Dim rowsRemoved As New List(Of DataRow)
        Dim cellsPresentlyReadOnly As New List(Of Boolean())
        For i As Integer = 0 To pasteLines.Count - 1
            Dim curDgvRow As Integer = stRow + i
            ' The new-row placeholder and read-only rows are not captured; they are not re-added,
            ' and later lines pair with the captured rows in order.
            If curDgvRow < dgv.Rows.Count AndAlso Not dgv.Rows(curDgvRow).IsNewRow AndAlso Not dgv.Rows(curDgvRow).ReadOnly Then
                Dim row As DataRow = dt.NewRow
                Dim readOnlyBoolList(dgv.Columns.Count - 1) As Boolean
                For c As Integer = 0 To dgv.Columns.Count - 1
                    Dim dtColIndex As Integer = dgv.Columns(c).Index
                    row.Item(dtColIndex) = dgv.Rows(curDgvRow).Cells(dtColIndex).Value
                    readOnlyBoolList(dtColIndex) = dgv.Rows(curDgvRow).Cells(dtColIndex).ReadOnly
                Next
                rowsRemoved.Add(row)
                cellsPresentlyReadOnly.Add(readOnlyBoolList)
            End If
        Next
        'remove the rows
        Dim rowIndsToRemove As List(Of Integer) = (From idx As Integer In Enumerable.Range(stRow, pasteLines.Count) Select idx).ToList
        ' Every entry of this array is Nothing, so DeleteRangeSorted clears no cells and only
        ' removes the listed rows.
        Dim selectedCells(dgv.Rows.Count - 1) As List(Of Integer)
        ' Row indexes past the end of the grid are ignored by DeleteRangeSorted, and it removes
        ' from the highest index down so the remaining indexes stay valid.
        DeleteRangeSorted(dgv, dgvRules.DGVCellChangedHandler, True, rowIndsToRemove, selectedCells)
        'Add the rows back in
        If dgvRules.DGVCellChangedHandler IsNot Nothing Then RemoveHandler dgv.CellValueChanged, dgvRules.DGVCellChangedHandler
        For i As Integer = 0 To rowsRemoved.Count - 1 'need to add onto the existing rows
            Dim pastelineComponents As String() = pasteLines(i).Split(vbTab)
            Dim lastAddedCol As Integer = stCol - 1
            For c As Integer = 0 To pastelineComponents.Count - 1
                Dim curCol As Integer = lastAddedCol + 1 'this is index of column we are paste into
                ' Hidden columns are skipped without using up a pasted value, so the values fill
                ' the visible columns in order.
                While curCol < dt.Columns.Count AndAlso Not dgv.Columns(curCol).Visible
                    'look for next visible column
                    curCol += 1
                End While
                If curCol < dt.Columns.Count Then
                    Dim dtColIndex As Integer = dgv.Columns(curCol).Index
                    ' Cells that were read-only before the paste keep their captured value.
                    If Not cellsPresentlyReadOnly(i)(dtColIndex) Then
                        ' The raw text is stored and the DataTable column does the type
                        ' conversion.
                        rowsRemoved(i).Item(dtColIndex) = pastelineComponents(c)
                    End If
                End If
                lastAddedCol = curCol
            Next
            dt.Rows.Add(rowsRemoved(i))
            changeMade = True
        Next
        For i As Integer = 0 To rowsToAdd - 1 'need to add these as new rows
            Dim pastelineComponents As String() = pasteLines(rowsRemoved.Count + i).Split(vbTab)
            Dim row As DataRow = dt.NewRow
            Dim lastAddedCol As Integer = stCol - 1
            For c As Integer = 0 To pastelineComponents.Count - 1
                Dim curCol As Integer = lastAddedCol + 1 'the index of 
                While curCol < dt.Columns.Count AndAlso Not dgv.Columns(curCol).Visible
                    'look for next visible column
                    curCol += 1
                End While
                If curCol < dt.Columns.Count Then
                    ' New rows are addressed by header text as the DataTable column name, so
                    ' headers and column names have to match.
                    Dim colName As String = dgv.Columns(curCol).HeaderText
                    row.Item(colName) = pastelineComponents(c)
                End If
                lastAddedCol = curCol
            Next
            dt.Rows.Add(row)
            changeMade = True
        Next
        ' Rows left with no visible values after the re-add are removed, whatever AllowRowDelete
        ' says.
        RemoveEmptyRows(dgv)
        If dgvRules.DGVCellChangedHandler IsNot Nothing Then AddHandler dgv.CellValueChanged, dgvRules.DGVCellChangedHandler
        Return changeMade
    End Function

    ''' <summary>
    ''' Returns the bounding box of all selected cells: cells at (row 2, column 1) and (row 4,
    ''' column 3) give rows 2 to 4 and columns 1 to 3. With no selection the values stay at their
    ''' sentinels, which callers test for.
    ''' </summary>
    Public Shared Sub DataGridViewSelectedRange(ByVal dgv As DataGridView, ByRef stRow As Integer, ByRef enRow As Integer, ByRef stCol As Integer, ByRef enCol As Integer)
        stRow = [Integer].MaxValue
        enRow = [Integer].MinValue
        stCol = [Integer].MaxValue
        enCol = [Integer].MinValue
        For Each cell As DataGridViewCell In dgv.SelectedCells
            stRow = Math.Min(stRow, cell.RowIndex)
            enRow = Math.Max(enRow, cell.RowIndex)
            stCol = Math.Min(stCol, cell.ColumnIndex)
            enCol = Math.Max(enCol, cell.ColumnIndex)
        Next
    End Sub

    ''' <summary>
    ''' Gives one list of selected column indexes per grid row, never Nothing, plus the ascending
    ''' indexes of whole-row selections. Rows selected as rows get an empty cell list. With the flag
    ''' set, a row whose every cell is selected also counts as a row selection and its cell list is
    ''' cleared.
    ''' </summary>
    Public Shared Sub DataGridViewSelectedRange(ByVal dgv As DataGridView, markAllCellsInRowSelectedAsRowSelected As Boolean, ByRef selectedRows As List(Of Integer), ByRef cellsSelected() As List(Of Integer))
        Dim selectedRowsNoRepeats As New HashSet(Of Integer)
        ReDim cellsSelected(dgv.Rows.Count - 1)
        For r As Integer = 0 To dgv.Rows.Count - 1
            cellsSelected(r) = New List(Of Integer)
            If dgv.Rows(r).Selected Then
                selectedRowsNoRepeats.Add(r)
            Else
                Dim allCellsInRowSelected As Boolean = True
                For c As Integer = 0 To dgv.Rows(r).Cells.Count - 1
                    If Not dgv.Rows(r).Cells(c).Selected Then
                        allCellsInRowSelected = False
                    Else
                        cellsSelected(r).Add(c)
                    End If
                Next
                If allCellsInRowSelected Then
                    If markAllCellsInRowSelectedAsRowSelected Then
                        selectedRowsNoRepeats.Add(r)
                        cellsSelected(r).Clear() 'since we will just delete the whole row, don't delete individual cells
                    End If
                End If
            End If
        Next
        ' The ascending order lets callers delete from the end so earlier indexes stay valid.
        selectedRows = (From idx As Integer In selectedRowsNoRepeats Order By idx).ToList
    End Sub

    ''' <summary>
    ''' Uses grid row indexes directly as DataTable row indexes, which is why dgv_KeyDown only calls
    ''' this when no column is sorted. Selected cells are cleared to DBNull first, then whole
    ''' selected rows are removed when allowed.
    ''' </summary>
    Private Shared Function DeleteRangeUnsorted(dgv As DataGridView, allowRowDelete As Boolean, selectedRowsSortedAscending As List(Of Integer), selectedCells As List(Of Integer)()) As Boolean
        Dim changeMade As Boolean = False
        Dim dt As DataTable = dgv.DataSource

        For row As Integer = 0 To selectedCells.Length - 1
            If row < dt.Rows.Count AndAlso Not dgv.Rows(row).ReadOnly Then 'need to delete the row
                Dim dtRow As DataRow = dt.Rows(row)
                If selectedCells(row) IsNot Nothing Then
                    For i As Integer = 0 To selectedCells(row).Count - 1
                        Dim dtCol As Integer = selectedCells(row)(i)
                        ' A CustomDataColumn is cleared only in the FreeRange view state; any
                        ' other column is cleared only when it is not read-only.
                        If TypeOf dt.Columns(dtCol) Is CustomDataColumn AndAlso DirectCast(dt.Columns(dtCol), CustomDataColumn).ViewState = DataColumnViewState.FreeRange Then
                            dtRow.Item(dtCol) = DBNull.Value
                            changeMade = True
                        ElseIf Not TypeOf dt.Columns(dtCol) Is CustomDataColumn AndAlso Not dt.Columns(dtCol).ReadOnly Then
                            dtRow.Item(dtCol) = DBNull.Value
                            changeMade = True
                        End If
                    Next
                End If
            End If
        Next
        If allowRowDelete Then
            RemoveEmptyRows(dgv)
            'delete the rows
            For i As Integer = selectedRowsSortedAscending.Count - 1 To 0 Step -1
                Dim row As Integer = selectedRowsSortedAscending(i)
                If row < dt.Rows.Count AndAlso Not dgv.Rows(row).ReadOnly Then
                    'delete it
                    dt.Rows.RemoveAt(row)
                    changeMade = True
                End If
            Next
        End If

        Return changeMade
    End Function

    ''' <summary>
    ''' Clears and deletes through grid rows with the cell-changed handler detached, and reattaches
    ''' it before returning. Columns are matched to DataTable columns by header text.
    ''' </summary>
    Private Shared Function DeleteRangeSorted(dgv As DataGridView, cellValueChangedHandler As DataGridViewCellEventHandler, allowRowDelete As Boolean, selectedRowsSortedAscending As List(Of Integer), selectedCells As List(Of Integer)()) As Boolean
        If cellValueChangedHandler IsNot Nothing Then RemoveHandler dgv.CellValueChanged, cellValueChangedHandler
        Dim changeMade As Boolean = False
        Dim dt As DataTable = dgv.DataSource
        For row As Integer = 0 To selectedCells.Length - 1
            If row < dgv.Rows.Count AndAlso Not dgv.Rows(row).ReadOnly Then 'need to delete the row
                Dim dgvRow As DataGridViewRow = dgv.Rows(row)
                ' Clearing the sorted column re-sorts the grid and moves the row, so that cell is
                ' cleared last, after all other cells of the row are done.
                Dim sortedColumnString As String = Nothing 'if this is populated then the noise of the column will make our row move, so we will check/set it last
                If selectedCells(row) IsNot Nothing Then
                    For i As Integer = 0 To selectedCells(row).Count - 1
                        Dim dgvCol As Integer = selectedCells(row)(i)
                        If dgv.Columns(dgvCol).Name = dgv.SortedColumn.Name Then
                            sortedColumnString = dgv.Columns(dgvCol).HeaderText 'colname
                        Else : Dim colName As String = dgv.Columns(dgvCol).HeaderText
                            If TypeOf dt.Columns(colName) Is CustomDataColumn AndAlso DirectCast(dt.Columns(colName), CustomDataColumn).ViewState = DataColumnViewState.FreeRange Then
                                dgvRow.Cells(colName).Value = DBNull.Value
                                changeMade = True
                            ElseIf Not TypeOf dt.Columns(colName) Is CustomDataColumn AndAlso Not dt.Columns(colName).ReadOnly AndAlso Not dgvRow.Cells(colName).ReadOnly Then
                                dgvRow.Cells(colName).Value = DBNull.Value
                                changeMade = True
                            End If
                        End If
                    Next
                    If sortedColumnString IsNot Nothing Then
                        If TypeOf dt.Columns(sortedColumnString) Is CustomDataColumn AndAlso DirectCast(dt.Columns(sortedColumnString), CustomDataColumn).ViewState = DataColumnViewState.FreeRange Then
                            dgvRow.Cells(sortedColumnString).Value = DBNull.Value
                            changeMade = True
                        ElseIf Not TypeOf dt.Columns(sortedColumnString) Is CustomDataColumn AndAlso Not dt.Columns(sortedColumnString).ReadOnly AndAlso Not dgvRow.Cells(sortedColumnString).ReadOnly Then
                            dgvRow.Cells(sortedColumnString).Value = DBNull.Value
                            changeMade = True
                        End If
                    End If
                End If
            End If
        Next
        If allowRowDelete Then
            RemoveEmptyRows(dgv)
            'delete the rows
            For i As Integer = selectedRowsSortedAscending.Count - 1 To 0 Step -1
                Dim row As Integer = selectedRowsSortedAscending(i)
                ' The new-row placeholder cannot be removed, so it is skipped.
                If row < dgv.Rows.Count AndAlso Not dgv.Rows(row).ReadOnly AndAlso Not dgv.Rows(row).IsNewRow Then
                    'delete it
                    dgv.Rows.RemoveAt(row)
                    changeMade = True
                End If
            Next
        End If
        If cellValueChangedHandler IsNot Nothing Then AddHandler dgv.CellValueChanged, cellValueChangedHandler
        Return changeMade
    End Function

    ''' <summary>
    ''' Goes from the last row to the first so that removals do not shift rows still to be checked.
    ''' </summary>
    Public Shared Sub RemoveEmptyRows(dgv As DataGridView)
        'remove any empty rows - does not use dgvRules.AllowRowDelete
        For r As Integer = dgv.Rows.Count - 1 To 0 Step -1
            Dim row As DataGridViewRow = dgv.Rows(r)
            ' anyVals stays True only when every visible cell is DBNull; a cell holding Nothing
            ' counts as a value, so such a row is kept.
            Dim anyVals As Boolean = True
            For c As Integer = 0 To dgv.Columns.Count - 1
                If row.Cells(c).Visible AndAlso Not IsDBNull(row.Cells(c).Value) Then anyVals = False
            Next
            If anyVals AndAlso Not dgv.Rows(r).IsNewRow Then
                dgv.Rows.RemoveAt(r)
            End If
        Next
    End Sub

    ''' <summary>
    ''' ComboBox.RefreshItems is not public, so it is called by reflection to make the box re-read
    ''' its items' display text. The selection is cleared first and set back to the saved index
    ''' afterwards.
    ''' </summary>
    Public Shared Sub RefreshItems(ByVal cb As System.Windows.Forms.ComboBox)
        Dim si As Integer = cb.SelectedIndex
        cb.SelectedIndex = -1
        cb.GetType().GetMethod("RefreshItems", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(cb, Nothing)
        cb.SelectedIndex = si
    End Sub

    ''' <summary>
    ''' Same scaling as ScaleFontInLabel, but it measures with GDI+ on a 1x1 bitmap instead of
    ''' TextRenderer, so the resulting size can differ slightly between the two.
    ''' </summary>
    Public Shared Sub ScaleLabelFont(ByVal lab As System.Windows.Forms.Label)
        Dim g As Graphics = Graphics.FromImage(New Bitmap(1, 1))
        Dim scaleSize As Single
        Dim labelSize As SizeF = g.MeasureString(lab.Text, lab.Font)

        Dim wScale As Single = lab.Height / labelSize.Height
        Dim hScale As Single = lab.Width / labelSize.Width

        If wScale < hScale Then scaleSize = wScale Else scaleSize = hScale

        Dim fontSize As Single = lab.Font.Size * scaleSize

        lab.Font = New Font(lab.Font.FontFamily, fontSize, lab.Font.Style)
    End Sub

End Class

End Namespace
