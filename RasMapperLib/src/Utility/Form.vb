' Shared helpers for a WinForms desktop UI. They cover clearing event handlers by reflection, text
' formatting of memory, times and paths, comma-separated conversions between strings and arrays,
' DataRow readers that tolerate DBNull, screen-aware window placement, a file picker, and
' spreadsheet-style editing of DataGridViews bound to DataTables. The class is MustInherit and
' every member is Shared, so it works as a grouping of functions rather than an instance type.
' Most helpers stand alone. The editing group forms one flow: DataGridViewSetupForEditing attaches
' the private handlers, and the key handler reduces the selection to a bounding rectangle through
' DataGridViewSelectedRange before it edits the bound table directly. The comma-separated writers
' and readers are meant as pairs; for example, colors are written as ToArgb integers, which
' CSSToColorArray turns back into colors.
Imports System.Text
Imports System.Reflection

Namespace Utility
'''<summary>Useful structures for manipulating forms, parameters, datagridviews, datasets, etc</summary>
Public MustInherit Class Form

    ''' <summary>
    ''' Declare without an Ansi or Unicode modifier marshals the String as ANSI, which matches the
    ''' "A" entry point named in the Alias.
    ''' </summary>
    Private Declare Function SetConsoleTitle Lib "kernel32" Alias "SetConsoleTitleA" (ByVal lpConsoleTitle As String) As Long

    '''<summary>EventHandlers are found on whatever object they are declared.
    ''' A Button with EventHandlers is found in System.Windows.Forms.Components.
    ''' Form has no base EventHandlers, but some eventhandlers are created with the derived class
    ''' This allows removing certain/all EventHandlers for an event such as Changed.
    ''' Good for clearing other EventHandlers so current Event is the only handler.</summary>
    ''' 
    '''This one-line clears all EventHandlers for the Click Event of a Button named "Button1"
    '''ClearEventHandlers(Button1, "Click")
    Public Shared Sub ClearEventHandlers(ByVal obj As Object, ByVal eventName As String)
        ' The located field is set to Nothing on obj. For a delegate-typed backing field this
        ' drops every subscriber in one step. When no matching field exists anywhere in the type
        ' chain, the object is left untouched.
        Dim field As System.Reflection.FieldInfo = GetEventField(obj.GetType, eventName)
        If Not field Is Nothing Then
            field.SetValue(obj, Nothing)
        End If
    End Sub
    ''' <summary>use the Reflection class to obtain the FieldInfo object for the event. 
    ''' Click events in controls are declared as type System.EventHandler, 
    ''' but you should not assume this. </summary>
    Private Shared Function GetEventField(ByVal type As Type, ByVal eventName As String) As FieldInfo
        Dim field As FieldInfo = Nothing
        ' The search climbs from the runtime type through each BaseType, because the backing field
        ' lives on whichever class declared the event, not necessarily on the most derived type.
        While Not type Is Nothing
            ' Only non-public fields are searched, instance or static. This is where
            ' compiler-generated event backing fields are kept.
            field = type.GetField(eventName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Static)
            ' A field with the event's own name is accepted only if its type is a delegate. A
            ' same-named field of another type is ignored and the EVENT_ lookup is tried next.
            If Not field Is Nothing AndAlso ((field.FieldType Is GetType(MulticastDelegate)) OrElse (field.FieldType.IsSubclassOf(GetType(MulticastDelegate)))) Then
                Exit While
            End If
            ' Second pattern: a field named "EVENT_" plus the upper-cased event name, e.g. "Click"
            ' becomes "EVENT_CLICK". Any field type is accepted here.
            field = type.GetField(String.Concat("EVENT_", eventName.ToUpper), BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Static)
            If Not field Is Nothing Then
                Exit While
            End If
            ' Once the chain runs past System.Object, BaseType is Nothing, the loop ends, and
            ' field still holds Nothing from the last failed lookup.
            type = type.BaseType
        End While
        Return field
    End Function

    Public Shared Function MemoryUse() As String
        Dim myProcess As Process = Process.GetCurrentProcess
        ' Each figure is bytes divided by 1024^2 and shown with one decimal, e.g. 157286400 bytes
        ' becomes "150.0". GC.GetTotalMemory(True) forces a collection before measuring, so the
        ' call can pause the program briefly.
        Return ("Mem Usage (Working Set): " & Format(myProcess.WorkingSet64 / (1024 ^ 2), "0.0") & "MB   VM Size (Private Bytes): " & Format(myProcess.PagedMemorySize64 / (1024 ^ 2), "0.0") & "MB  GC TotalMemory: " & Format(GC.GetTotalMemory(True) / (1024 ^ 2), "0.0") & "MB")
    End Function

    Public Shared Function ObjectIsOfType(ByVal obj As Object, ByVal type As Type) As Boolean
        Dim t As Type = obj.GetType
        Do
            ' Types are compared by reference, so only an exact match of obj's type or one of its
            ' base classes counts; interfaces are not checked.
            If Object.ReferenceEquals(t, type) Then Return True
            t = t.BaseType
        Loop Until Object.ReferenceEquals(t, GetType(Object))
        Return False
    End Function

    'for joining multi-select values in a single textbox
    Public Shared Function AppendStringWithComma(ByVal existingString As String, ByVal newString As String) As String
        ' Length is used as a Boolean, so any non-zero length counts as True. "a" and "b" give "a,
        ' b", while "" and "b" give just "b".
        If existingString.Length Then
            Return existingString & ", " & newString
        Else
            Return newString
        End If
    End Function

    Public Shared Function AbbreviatedPath(ByVal path As String, ByVal form As Windows.Forms.Form, ByVal ctrl As Windows.Forms.Control) As String
        ' The path is split on backslashes, so "C:\a\b\c\file.txt" gives five parts: "C:", "a",
        ' "b", "c", "file.txt".
        Dim sArr() As String = path.Split("\")
        Dim cnt As Integer = sArr.Count
        ' With two parts or fewer, such as "C:\file.txt", there is no middle folder to drop, so
        ' the path is returned unchanged.
        If cnt <= 2 Then Return path

        Dim StrHead As String = sArr.First
        Dim StrTail As String = "\" & sArr.Last
        Dim curFont As Font = ctrl.Font
        Dim gr As Graphics = form.CreateGraphics
        Dim MaxLength As Single = ctrl.Width - 2
        Dim someOmitted As Boolean = False
        ' Middle folders are added from the innermost outward, so the folders nearest the file
        ' name survive and those nearest the root are replaced by the ellipsis first.
        Dim i As Integer = cnt - 2
        While i >= 1
            ' Each candidate is measured in the control's font against the control width minus 2
            ' pixels. In the example, "C: ...\c\file.txt" is tested first; if it fits, the tail
            ' becomes "\c\file.txt" and "b" is tried next.
            Dim sLen As System.Drawing.SizeF = gr.MeasureString(StrHead & " ...\" & sArr(i) & StrTail, curFont)
            If sLen.Width < MaxLength Then
                StrTail = "\" & sArr(i) & StrTail
            Else
                someOmitted = True
                Exit While
            End If
            i -= 1
        End While
        gr.Dispose()
        ' Only after a folder failed to fit is the ellipsis inserted, e.g. "C:\ ...\c\file.txt".
        ' If every folder fit, the full path is rebuilt from its head and tail.
        If someOmitted Then
            Return StrHead & "\ ..." & StrTail
        Else
            Return StrHead & StrTail
        End If
    End Function

    Public Shared Function MillisecondsToString(ByVal milliseconds As Integer) As String
        ' VB "/" is floating-point division. The thresholds pick the precision: 450 gives "0.45
        ' sec", 5300 gives "5.3 sec", 42000 gives "42 sec", and 90000 gives "1.5 min".
        Dim seconds As Double = (milliseconds / 1000)
        If seconds < 1 Then
            Return (Format(seconds, "0.00") & " sec")
        ElseIf seconds < 10 Then
            Return (Format(seconds, "0.0") & " sec")
        ElseIf seconds < 60 Then
            Return (Format(seconds, "0") & " sec")
        Else
            Return (Format((seconds / 60), "0.0") & " min")
        End If
    End Function

    '''<summary>Enforces military time, so "2400" lines actually turn into the next rational day at "0000"</summary>  
    ''' <returns>DateTime which is DateTimePicker.MinimumDateTime if parse failed</returns>
    Public Shared Function StringToDateTime(ByVal sDate As String) As DateTime
        Dim dt As DateTime
        Dim prov As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
        Dim style As System.Globalization.DateTimeStyles = System.Globalization.DateTimeStyles.None
        ' A trailing "2400" is turned into "0000" of the same day and parsed recursively, then one
        ' day is added, so midnight at the end of a day becomes midnight at the start of the next.
        If sDate.EndsWith("2400") Then
            dt = StringToDateTime(sDate.Substring(0, sDate.Length - 4) & "0000")
            dt = dt.AddDays(1)
            Return dt
        End If
        ' The exact pattern is a two-digit day, an en-US three-letter month, a four-digit year, a
        ' space and a four-digit 24-hour time. Any other shape falls through to
        ' DateTimePicker.MinimumDateTime.
        If DateTime.TryParseExact(sDate, "ddMMMyyyy HHmm", prov, style, dt) Then
            Return dt
        Else
            Return DateTimePicker.MinimumDateTime
        End If
    End Function

    Public Shared Function ElapsedTimeToString(ByVal stopwatch As Stopwatch) As String
        Return ElapsedTimeToString(stopwatch.Elapsed)
    End Function

    Public Shared Function ElapsedTimeToString(ByVal ts As TimeSpan) As String
        ' Hours come from Floor(TotalHours), so they keep counting past 24 instead of wrapping.
        ' For example, 26 h 3 min 4.5 s prints "26:03:04.500".
        Return String.Format("{0:00}:{1:00}:{2:00}.{3:000}", System.Math.Floor(ts.TotalHours), ts.Minutes, ts.Seconds, ts.Milliseconds)
    End Function

    Public Shared Sub RichTextBoxAppendTextColor(ByVal rtb As RichTextBox, ByVal text As String, ByVal color As Color)
        ' The caret is moved to the end with an empty selection so that SelectionColor applies to
        ' the text about to be appended and recolors nothing already there.
        rtb.SelectionStart = rtb.TextLength
        rtb.SelectionLength = 0
        rtb.SelectionColor = color
        rtb.AppendText(text)
        ' The selection color is put back to the box's ForeColor, so later appends or typing
        ' without a color are not tinted.
        rtb.SelectionColor = rtb.ForeColor
    End Sub

    Public Shared Sub SetScrollbarMax(ByVal hsb As HScrollBar, ByVal desiredMaximum As Integer)
        ' A scroll bar's highest reachable Value is Maximum - LargeChange + 1. Adding LargeChange
        ' - 1 makes desiredMaximum the reachable top, e.g. desired 100 with LargeChange 10 sets
        ' Maximum to 109.
        hsb.Maximum = (desiredMaximum + hsb.LargeChange - 1)
    End Sub

    '''<summary>Sends the text to the clipboard</summary>
    Public Shared Sub SendTextToClipboard(ByVal msg As String)
        ' SetData with only a String argument stores the text in the string clipboard format.
        Dim d As New Windows.Forms.DataObject()
        d.SetData(msg)
        Clipboard.SetDataObject(d)
    End Sub
    Public Shared Sub SendArrayToClipboard(ByVal ColumLabel As String, ByVal x As Byte())
        ' The label goes on the first line, then one value per line in index order; each line ends
        ' with CR LF.
        Dim msg As String = ColumLabel & vbCrLf
        Dim i As Integer
        For i = 0 To x.Length - 1
            msg = msg & x(i) & vbCrLf
        Next
        SendTextToClipboard(msg)
    End Sub
    Public Shared Sub SendArrayToClipboard(ByVal ColumLabel As String, ByVal x As Integer())
        Dim msg As String = ColumLabel & vbCrLf
        Dim i As Integer
        For i = 0 To x.Length - 1
            msg = msg & x(i) & vbCrLf
        Next
        SendTextToClipboard(msg)
    End Sub
    Public Shared Sub SendArrayToClipboard(ByVal ColumLabel As String, ByVal x As Double())
        ' Same layout as the other overloads, built with a StringBuilder; AppendLine ends each
        ' line with Environment.NewLine.
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine(ColumLabel)
        For i As Integer = 0 To x.Length - 1
            sb.AppendLine(x(i).ToString)
        Next
        SendTextToClipboard(sb.ToString)
    End Sub
    Public Shared Sub SendArrayToClipboard(ByVal ColumLabel As String, ByVal x As Single())
        Dim msg As String = ColumLabel & vbCrLf
        Dim i As Integer
        For i = 0 To x.Length - 1
            msg = msg & x(i) & vbCrLf
        Next
        SendTextToClipboard(msg)
    End Sub

#Region "Methods for string and cStringStorage interaction"

    'Use to enforce single spacing for stuff like paths and such, it just helps
    Public Shared Function StripExtraSpaces(ByVal line As String) As String
        ' Replace works on non-overlapping pairs, so one pass only halves a run of spaces. Four
        ' spaces become two, then one on the next pass; the loop repeats until no double space is
        ' left.
        Do While (line.IndexOf("  ") >= 0)
            line = line.Replace("  ", " ")
        Loop
        Return line
    End Function

    Public Shared Function ListToCSS(ByVal list As List(Of String)) As String
        ' A null list and an empty list both yield "".
        If list Is Nothing Then Return ""

        Dim sb As New StringBuilder
        Dim i As Integer = 0
        ' The counter puts commas only between items, e.g. {"a","b"} gives "a,b". Items are not
        ' escaped, so a round trip through CSSToStringList holds only when no item contains a
        ' comma.
        For Each item As String In list
            If i > 0 Then
                sb.Append(",")
            End If
            sb.Append(item)
            i += 1
        Next
        Return sb.ToString
    End Function
    Public Shared Function ListToCrSS(ByVal list As List(Of String)) As String
        If list Is Nothing Then Return ""

        Dim sb As New StringBuilder
        For Each item As String In list
            ' Every item, including the last, is followed by a line break.
            sb.AppendLine(item)
        Next
        Return sb.ToString
    End Function
    Public Shared Function CSSToStringList(ByVal csbuffer As String) As List(Of String)
        ' String.Split always returns at least one element, so "" gives a list holding one empty
        ' string, and "a,,b" keeps the empty middle entry.
        Dim strList() As String = csbuffer.Split(",")
        Dim list As New List(Of String)
        For Each item As String In strList
            list.Add(item)
        Next
        Return list
    End Function
    Public Shared Function CSSToDoubleArray(ByVal csbuffer As String) As Double()
        Dim sArr() As String = csbuffer.Split(",")
        If sArr.Count = 0 Then
            Dim tmp(0) As Double
            Double.TryParse(csbuffer, tmp(0))
            Return tmp
        Else
            Dim ret(sArr.Count - 1) As Double
            For i As Integer = 0 To sArr.Count - 1
                ' TryParse uses the current culture and leaves 0 for entries it cannot parse, so
                ' "1.5,x,3" gives {1.5, 0, 3}; the result always has one element per
                ' comma-separated field.
                Double.TryParse(sArr(i), ret(i))
            Next
            Return ret
        End If
    End Function
    'For 1D byte arrays
    Public Shared Function CSSToByteArray(ByVal csbuffer As String) As Byte()
        Dim sArr() As String = csbuffer.Split(",")
        If sArr.Count = 0 Then
            Dim tmp(0) As Byte
            Byte.TryParse(csbuffer, tmp(0))
            Return tmp
        Else
            Dim ret(sArr.Count - 1) As Byte
            For i As Integer = 0 To sArr.Count - 1
                ' Entries outside 0 to 255 or not numeric become 0, e.g. "10,300,7" gives {10, 0,
                ' 7}.
                Byte.TryParse(sArr(i), ret(i))
            Next
            Return ret
        End If
    End Function
    'for reading in colormaps
    Public Shared Function CSSToColorArray(ByVal csbuffer As String) As Color()
        ' Null or empty input returns Nothing rather than an empty array, so callers must test for
        ' Nothing.
        If String.IsNullOrEmpty(csbuffer) Then Return Nothing
        Dim sArr() As String = csbuffer.Split(",")
        Dim cArr(sArr.Count - 1) As Color
        For i As Integer = 0 To sArr.Count - 1
            Dim argb As Integer
            ' Each field is a signed 32-bit ARGB value as written by ArrayToCSS for colors. An
            ' unparseable field leaves argb at 0, which is fully transparent black.
            Integer.TryParse(sArr(i), argb)
            cArr(i) = Color.FromArgb(argb)
        Next
        Return cArr
    End Function
    ''' <summary>Seperator is ","</summary>
    ''' <returns>A CSS string "value1,value2,value3"</returns>
    Public Shared Function ArrayToCSS(Of T)(a As T()) As String
        ' An empty array gives "". Otherwise each element's ToString is joined with commas and no
        ' trailing separator.
        If a.Count = 0 Then Return ""
        Dim sb As New StringBuilder
        For i As Integer = 0 To a.Count - 1
            If i > 0 Then
                sb.Append(",")
            End If
            sb.Append(a(i).ToString)
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Colors are written as ToArgb integers, which may be negative when alpha is 128 or more, so
    ''' CSSToColorArray can read them back exactly.
    ''' </summary>
    Public Shared Function ArrayToCSS(ByVal a As System.Drawing.Color()) As String
        If a.Count = 0 Then Return ""
        Dim sb As New StringBuilder
        For i As Integer = 0 To a.Count - 1
            If i > 0 Then
                sb.Append(",")
            End If
            sb.Append(a(i).ToArgb.ToString)
        Next
        Return sb.ToString
    End Function
    Public Shared Function ArrayToCSS(ByVal a As ICollection(Of Color)) As String
        ' Output matches the Color array overload: comma-joined ToArgb integers, or "" when the
        ' collection is empty.
        If a.Count = 0 Then Return ""

        Dim sb As New StringBuilder
        For i As Integer = 0 To a.Count - 1
            If i > 0 Then
                sb.Append(",")
            End If
            sb.Append(a(i).ToArgb.ToString)
        Next
        Return sb.ToString
    End Function
    Public Shared Function ArrayToCSS(ByVal a As String()) As String
        ' Strings are joined as they are, without escaping, so an element that contains a comma
        ' will split into extra fields when read back.
        If a.Count = 0 Then Return ""
        Dim sb As New StringBuilder
        For i As Integer = 0 To a.Count - 1
            If i > 0 Then
                sb.Append(",")
            End If
            sb.Append(a(i))
        Next
        Return sb.ToString
    End Function

#End Region

#Region "DataTable and DataGridView interactions"
    ''' <summary>Replace normal spaces with underscores so text can be used in dataset column names with spaces, ex rainfall names</summary>
    Public Shared Function ReplaceSpaceWithUnderscore(ByVal line As String) As String
        Return line.Replace(" ", "_")
    End Function

    Public Shared Function TableContainColumns(ByVal dt As DataTable, ByVal ParamArray colnames As String()) As Boolean
        For Each item As String In colnames
            ' Returns False at the first missing name. With no names passed, the loop does nothing
            ' and the result is True.
            If Not dt.Columns.Contains(item) Then Return False
        Next
        Return True
    End Function

    Public Shared Function FindDataGridViewRow(ByVal dtRowIndex As Integer, ByVal dgv As DataGridView) As DataGridViewRow
        For Each row As DataGridViewRow In dgv.Rows
            ' The match is on the grid row's position, so the index must be a position in the
            ' DataGridView; the first match is returned, or Nothing if none.
            If row.Index = dtRowIndex Then Return row
        Next
        Return Nothing
    End Function

    Public Shared Sub DataTableToImmediateWindow(ByVal dt As DataTable)
        For row As Integer = 0 To dt.Rows.Count - 1
            Dim r As DataRow = dt.Rows(row)
            Dim rowstring As String = "(row:" & row.ToString & ") "
            For col As Integer = 0 To dt.Columns.Count - 1
                Try
                    ' DBNull cells are skipped, and a cell whose read or ToString throws adds "
                    ' err" in its place, so one bad cell does not stop the row.
                    If Not TypeOf r(col) Is DBNull Then
                        Dim d As Object = r(col)
                        rowstring &= " " & d.ToString
                    End If
                Catch ex As Exception
                    rowstring &= " err"
                End Try
            Next
        Next
    End Sub

    Public Shared Function DataTableColumns(ByVal dt As DataTable) As List(Of String)
        Dim cols As New List(Of String)
        ' Names are returned in the table's column order.
        For Each col As DataColumn In dt.Columns
            cols.Add(col.ColumnName)
        Next
        Return cols
    End Function

    'For getting table values by column number instead of literal references by name
    'If c=-1 or the cell is DBNull, doesn't throw an error, it returns a default value instead
    'DBNull should never be returned to calling function

    ''' <summary>Returns True if DataRow has a value other than DBNull for c</summary>
    Public Shared Function DataRowItemExists(ByVal row As DataRow, ByVal c As Integer) As Boolean
        ' A column index of -1, the value Columns.IndexOf gives for a missing name, is treated
        ' like an empty cell, so callers can pass a lookup result without checking it first.
        If c = -1 Then Return False
        If TypeOf row(c) Is DBNull Then Return False
        Return True
    End Function
    ''' <summary>If cell is DBNull returns ""</summary>
    Public Shared Function DataRowItemToString(ByVal row As DataRow, ByVal c As Integer) As String
        If c = -1 Then Return ""
        If TypeOf row(c) Is DBNull Then Return ""
        Return row(c).ToString
    End Function
    ''' <summary>If cell is DBNull returns defaultValue, default=Null value for Integer</summary>
    Public Shared Function DataRowItemToInteger(ByVal row As DataRow, ByVal c As Integer, Optional ByVal defaultValue As Integer = Integer.MinValue) As Integer 'Integer.NaN does not exist
        If c = -1 Then Return defaultValue
        If TypeOf row(c) Is DBNull Then Return defaultValue
        ' CInt converts with VB rules, so a Double cell of 2.5 rounds to even (2) and a numeric
        ' string is parsed. A value that cannot be converted still throws.
        Return CInt(row(c))
    End Function
    ''' <summary>If cell is DBNull returns defaultValue, default=Null value for Double</summary>
    Public Shared Function DataRowItemToDouble(ByVal row As DataRow, ByVal c As Integer, Optional ByVal fallbackValue As Double = Double.NaN) As Double
        If c = -1 Then Return fallbackValue
        If TypeOf row(c) Is DBNull Then Return fallbackValue
        ' Besides -1 and DBNull, NaN is the default fallback, so callers can test with
        ' Double.IsNaN instead of comparing to a sentinel.
        Return CDbl(row(c))
    End Function
    ''' <summary>If cell is DBNull returns defaultValue, default=Null value for Single</summary>
    Public Shared Function DataRowItemToSingle(ByVal row As DataRow, ByVal c As Integer, Optional ByVal fallbackValue As Single = Single.NaN) As Single
        If c = -1 Then Return fallbackValue
        If TypeOf row(c) Is DBNull Then Return fallbackValue
        Return CSng(row(c))
    End Function

#End Region

#Region "Forms Sizes and Positions"

    Public Shared Sub PositionDialog(ByVal parent As System.Windows.Forms.Form, ByVal dialog As System.Windows.Forms.Form)
        Dim lp As System.Drawing.Point
        ' Centers the dialog on the parent. For a parent at (100,100) sized 800x600 and a dialog
        ' sized 200x100, the result is (100+400-100, 100+300-50) = (400,350).
        lp.X = CInt(parent.Location.X + (parent.Size.Width / 2) - (dialog.Width / 2))
        lp.Y = CInt(parent.Location.Y + ((parent.Size.Height / 2) - (dialog.Height / 2)))
        PositionForm(dialog, lp, dialog.Size)
    End Sub
    Public Shared Sub PositionDialog(ByVal parent As System.Windows.Forms.Form, ByVal dialog As System.Windows.Forms.Form, ByVal size As Size)
        ' A requested size under 10 pixels on either side is treated as unset and replaced by the
        ' dialog's current size. The center is then computed with integer division.
        If (size.Width < 10) Or (size.Height < 10) Then size = dialog.Size
        Dim lp As System.Drawing.Point
        lp.X = (parent.Location.X + ((parent.Size.Width \ 2) - (size.Width \ 2)))
        lp.Y = (parent.Location.Y + ((parent.Size.Height \ 2) - (size.Height \ 2)))
        PositionForm(dialog, lp, size)
    End Sub

    'Great for making sure forms show back up if monitors have changed
    Public Shared Sub PositionForm(ByVal form As System.Windows.Forms.Form, ByVal location As System.Drawing.Point)
        PositionForm(form, location, form.Size)
    End Sub
    Public Shared Sub PositionForm(ByVal form As System.Windows.Forms.Form, ByVal location As System.Drawing.Point, ByVal size As System.Drawing.Size)
        '
        ' set size
        '
        Dim scr As System.Windows.Forms.Screen = System.Windows.Forms.Screen.PrimaryScreen
        Dim item As System.Windows.Forms.Screen
        ' The target screen is the first one whose working area contains the requested top-left
        ' corner. If none does, for example after a monitor was removed, the primary screen is
        ' used.
        For Each item In System.Windows.Forms.Screen.AllScreens
            If item.WorkingArea.Contains(location) Then
                scr = item
                Exit For
            End If
        Next item
        ' The size is shrunk to fit the chosen screen's working area. The clamped size is also
        ' used below when keeping the form on screen.
        If (size.Width > scr.WorkingArea.Width) OrElse (size.Height > scr.WorkingArea.Height) Then
            size.Width = System.Math.Min(size.Width, scr.WorkingArea.Width)
            size.Height = System.Math.Min(size.Height, scr.WorkingArea.Height)
        End If
        'For short term positional messages, < 10 pixels it doesn't make any sense to run
        If (size.Width > 10) And (size.Height > 10) Then form.Size = size

        '
        ' set position
        '
        location.X = System.Math.Max(location.X, scr.WorkingArea.Left)
        ' Max then Min keeps the whole form inside the working area. With an area 1920 wide at
        ' Left 0, a location X of 1800 and a width of 400, X becomes Min(1800, 1520) = 1520.
        location.X = System.Math.Min(location.X, (scr.WorkingArea.Right - size.Width))
        location.Y = System.Math.Max(location.Y, scr.WorkingArea.Top)
        location.Y = System.Math.Min(location.Y, (scr.WorkingArea.Bottom - size.Height))
        ' The start position is set to Manual so the assigned Location is honored when the form is
        ' first shown, instead of being overridden by a default placement.
        form.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        form.Location = location
    End Sub

#End Region

#Region "Multi-Purpose OpenFileDialogs"

    Public Shared Function BrowseForFile(ByVal title As String, ByVal filter As String) As String
        Using Browse As New OpenFileDialog()
        With Browse
            .Title = title
            Dim initialDir As String
            Try
                ' The start folder is the shared AddDataFolder when it exists, otherwise the
                ' folder of the shared RasMapFilename. If either lookup throws, the user's
                ' Documents folder is used.
                If IO.Directory.Exists(SharedData.AddDataFolder) Then
                    initialDir = SharedData.AddDataFolder
                Else
                    initialDir = IO.Path.GetDirectoryName(SharedData.RasMapFilename)
                End If
            Catch
                initialDir = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            End Try
            .InitialDirectory = initialDir
            .Filter = filter
            .Multiselect = False
            .FilterIndex = 1
            .RestoreDirectory = False
        End With

        If Browse.ShowDialog = DialogResult.OK Then
            ' On OK the chosen file's folder is saved back to AddDataFolder, so the next browse
            ' starts where this one ended. Cancel returns "".
            SharedData.AddDataFolder = IO.Path.GetDirectoryName(Browse.FileName)
            Return Browse.FileName
        Else
            Return ""
        End If
        End Using

    End Function

#End Region

#Region "Data Editing by DataGridView"
    Public Shared Sub DataGridViewSetupForEditing(ByVal dgv As DataGridView, ByVal allowAddRow As Boolean, Optional NumberRows As Boolean = False)
        dgv.ReadOnly = False
        dgv.AllowUserToAddRows = allowAddRow
        dgv.AllowUserToDeleteRows = True
        ' Fixed column order and no sorting keep grid row and column positions equal to DataTable
        ' positions; the handlers below rely on this when they index dt.Rows and dt.Columns with
        ' grid indices.
        dgv.AllowUserToOrderColumns = False
        dgv.AllowUserToResizeRows = False
        dgv.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        dgv.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        ' Precondition for the handlers: the grid's DataSource must be a DataTable. Each call adds
        ' the handlers again, so call this once per grid.
        For Each col As DataGridViewColumn In dgv.Columns
            col.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        AddHandler dgv.KeyDown, AddressOf dgv_KeyDown
        AddHandler dgv.CellValidating, AddressOf dgv_CellValidating
        If NumberRows Then
            AddHandler dgv.RowPostPaint, AddressOf dgv_RowPostPaint
        End If
    End Sub

    Private Shared Sub dgv_RowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs)
        Dim gdv As DataGridView = TryCast(sender, DataGridView)
        Dim dt As DataTable = CType(gdv.DataSource, DataTable)
        ' Rows at or past the table's row count, such as the new-row placeholder, get no number.
        ' Numbers are zero-based row positions.
        If e.RowIndex < dt.Rows.Count Then
            Dim s As String = e.RowIndex.ToString
            Dim sf As New StringFormat
            sf.Alignment = StringAlignment.Far
            sf.LineAlignment = StringAlignment.Center
            ' The number is drawn right-aligned and vertically centered inside the row header,
            ' with a 2-pixel margin from the header's right edge.
            Dim r As New Rectangle(e.RowBounds.Left, e.RowBounds.Top, gdv.RowHeadersWidth - 2, e.RowBounds.Height)
            e.Graphics.DrawString(s, gdv.Font, SystemBrushes.ControlText, r, sf)
            sf.Dispose()
        End If
    End Sub

    Private Shared Sub dgv_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs)
        Dim gdv As DataGridView = CType(sender, DataGridView)
        Dim dt As DataTable = CType(gdv.DataSource, DataTable)
        If e.RowIndex >= gdv.Rows.Count Then Exit Sub 'I don't know why this is needed, but
        ''got exceptions often in this procedure when row was expanded a lot and was at the end.
        If e.RowIndex >= dt.Rows.Count Then Exit Sub
        If gdv.Rows(e.RowIndex).IsNewRow Then Exit Sub
        ' Validation is chosen by the bound column's data type. If text does not parse as Int32,
        ' Single or Double, the cell is set to DBNull right away instead of cancelling validation.
        Dim dc As Type = dt.Columns(e.ColumnIndex).DataType
        If dc Is GetType(Int32) Then
            Dim ival As Integer
            If Not Integer.TryParse(e.FormattedValue.ToString(), ival) Then
                dt.Rows(e.RowIndex)(e.ColumnIndex) = DBNull.Value
                Exit Sub
            End If
        ElseIf dc Is GetType(Single) Then
            Dim sVal As Single
            If Not Single.TryParse(e.FormattedValue.ToString(), sVal) Then
                dt.Rows(e.RowIndex)(e.ColumnIndex) = DBNull.Value
                Exit Sub
            End If
        ElseIf dc Is GetType(Double) Then
            Dim dVal As Double
            If Not Double.TryParse(e.FormattedValue.ToString(), dVal) Then
                dt.Rows(e.RowIndex)(e.ColumnIndex) = DBNull.Value
                Exit Sub
            End If
        ElseIf dc Is GetType(String) Then

        End If
    End Sub

    '''<summary>Handles Delete, Cut, Copy, and Paste even with multiple selection</summary>
    Private Shared Sub dgv_KeyDown(sender As Object, e As KeyEventArgs)
        Dim dgv As DataGridView = CType(sender, DataGridView)
        Dim dt As DataTable = CType(dgv.DataSource, DataTable)
        ' Layout stays suspended while the table is edited. Every early exit below calls
        ' ResumeLayout itself before leaving.
        dgv.SuspendLayout()
        If e.KeyCode = Keys.Delete Then
            If dgv.SelectedRows.Count > 0 Then
                Dim DeleteTheseRows As New List(Of Integer)
                For Each row As DataGridViewRow In dgv.SelectedRows
                    DeleteTheseRows.Add(row.Index)
                Next
                ' An index equal to the row count is the grid's new-row placeholder, which has no
                ' DataTable row, so it is dropped from the list.
                If DeleteTheseRows.Contains(dt.Rows.Count) Then DeleteTheseRows.Remove(dt.Rows.Count)
                ' Rows are removed from the highest index down, so each RemoveAt leaves the lower
                ' indices still to be removed unchanged. For example, a selection of 2, 5 and 3
                ' removes 5, then 3, then 2.
                DeleteTheseRows = DeleteTheseRows.OrderByDescending(Function(i As Integer) i).ToList
                For Each idx As Integer In DeleteTheseRows
                    dt.Rows.RemoveAt(idx)
                Next
            Else
                Dim StR As Integer : Dim EnR As Integer : Dim StC As Integer : Dim EnC As Integer
                ' Without whole-row selection, the bounding rectangle of the selected cells is
                ' cleared. This includes unselected cells inside the rectangle.
                DataGridViewSelectedRange(dgv, StR, EnR, StC, EnC)
                DeleteRange(dt, StR, EnR, StC, EnC)
            End If
            e.Handled = True
        ElseIf e.Control AndAlso (e.KeyCode = Keys.C Or e.KeyCode = Keys.X) Then
            Dim allText As New StringBuilder
            Dim StR As Integer : Dim EnR As Integer : Dim StC As Integer : Dim EnC As Integer
            ' Copy and cut use the bounding rectangle. Selecting cells (1,0) and (3,2) copies rows
            ' 1 to 3 and columns 0 to 2, with tabs between cells and a CR after each row.
            DataGridViewSelectedRange(dgv, StR, EnR, StC, EnC)
            For r As Integer = StR To EnR
                If r < dt.Rows.Count Then
                    Dim dtr As DataRow = dt.Rows(r)
                    Dim tt As String = ""
                    For c As Integer = StC To EnC
                        tt &= dtr(c).ToString
                        If c < EnC Then
                            tt &= vbTab
                        Else
                            tt &= vbCr
                        End If

                        ' For cut, the value is read into the text before the cell is nulled. The
                        ' placeholder row is skipped by the row-count check above.
                        If e.KeyCode = Keys.X Then dtr(c) = DBNull.Value
                    Next
                    allText.Append(tt)
                End If
            Next
            If allText.Length > 0 Then Clipboard.SetText(allText.ToString)
            e.Handled = True

            If e.KeyCode = Keys.X Then
                ' After a cut, every fully empty row in the whole table is removed, not only rows
                ' inside the cut range.
                RemoveEmptyRows(dt)
            End If
        ElseIf e.Control AndAlso e.KeyCode = Keys.V Then
            If dgv.SelectedCells.Count = 0 Then
                dgv.ResumeLayout()
                Exit Sub
            End If
            ' The text is split on carriage returns and line feeds, so both the row terminator the
            ' copy branch writes and CR LF line endings are handled. Blank and whitespace-only
            ' lines are discarded.
            Dim s As String() = Clipboard.GetText.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).ToList.Where(Function(v) Not String.IsNullOrWhiteSpace(v)).ToArray
            ' The paste anchor is the top-left of the selection; the pasted block's own size
            ' decides how far it reaches.
            Dim StR As Integer : Dim EnR As Integer : Dim StC As Integer : Dim EnC As Integer
            DataGridViewSelectedRange(dgv, StR, EnR, StC, EnC)
            ' Rows are added only when the grid allows adding rows. With 5 rows, an anchor of 3
            ' and 4 lines, 3 + 4 - 5 = 2 new rows are added, so rows 3 to 6 exist.
            If (StR + s.Length) >= dt.Rows.Count Then
                If dgv.AllowUserToAddRows Then
                    Dim NumNewRows As Integer = (StR + s.Count - dt.Rows.Count)
                    If NumNewRows > 0 Then
                        For i As Integer = 1 To NumNewRows
                            dt.Rows.Add(dt.NewRow)
                        Next
                    End If
                End If
            End If
            Dim rIdx As Integer = StR
            For Each line As String In s
                ' Each line is split on tabs into cell values written left to right from the
                ' anchor column. Lines past the last row and values past the last column are
                ' dropped.
                Dim cells As String() = line.Split(CChar(vbTab))
                If rIdx >= dt.Rows.Count Then Exit For
                Dim dtr As DataRow = dt.Rows(rIdx)
                Dim cIdx As Integer = StC
                For w As Integer = 0 To cells.Length - 1
                    If cIdx >= dt.Columns.Count Then Exit For
                    ' A read-only column still consumes the clipboard value at that position,
                    ' because the loop advances w along with cIdx, so later values stay aligned
                    ' with their source columns.
                    If dt.Columns(cIdx).ReadOnly Then
                        cIdx += 1
                        Continue For
                    End If
                    If cIdx >= dt.Columns.Count Then Exit For
                    ' Numeric text that does not parse becomes DBNull. Columns of types other than
                    ' Double, Single, Int32 and String keep their old value, but still use up a
                    ' clipboard value.
                    If dt.Columns(cIdx).DataType Is GetType(Double) Then
                        Dim d As Double
                        If Double.TryParse(cells(w), d) Then
                            dtr(cIdx) = d
                        Else
                            dtr(cIdx) = DBNull.Value
                        End If
                    ElseIf dt.Columns(cIdx).DataType Is GetType(Single) Then
                        Dim f As Single
                        If Single.TryParse(cells(w), f) Then
                            dtr(cIdx) = f
                        Else
                            dtr(cIdx) = DBNull.Value
                        End If
                    ElseIf dt.Columns(cIdx).DataType Is GetType(Int32) Then
                        Dim i As Int32
                        If Int32.TryParse(cells(w), i) Then
                            dtr(cIdx) = i
                        Else
                            dtr(cIdx) = DBNull.Value
                        End If
                    ElseIf dt.Columns(cIdx).DataType Is GetType(String) Then
                        dtr(cIdx) = cells(w)
                    Else
                        'okay, we tried everything else
                    End If
                    cIdx += 1
                Next
                rIdx += 1
            Next
            e.Handled = True
        ElseIf e.KeyCode = Keys.Space Then
            'if we have selectedCells, check for boolean columns and toggle values
            If dgv.SelectedCells.Count = 0 Then
                dgv.ResumeLayout()
                Exit Sub
            End If
            Dim StR As Integer : Dim EnR As Integer : Dim StC As Integer : Dim EnC As Integer
            DataGridViewSelectedRange(dgv, StR, EnR, StC, EnC)
            Dim b As Boolean
            ' The grid's current cell is cleared before the values are toggled.
            dgv.CurrentCell = Nothing
            For c As Integer = StC To EnC
                ' Grid column indices are used directly as table column indices, so only visible
                ' Boolean columns of the table are toggled.
                If dgv.Columns(c).Visible AndAlso dt.Columns(c).DataType Is GetType(Boolean) Then
                    For r As Integer = StR To EnR
                        If r < dt.Rows.Count Then
                            Dim dtr As DataRow = dt.Rows(r)
                            ' The new value is taken from the first row of the range, negated, and
                            ' written to every row of that column, so mixed values become uniform.
                            ' For example, True, False, True become all False; DBNull at the top
                            ' counts as False, so everything becomes True.
                            If r = StR Then
                                If IsDBNull(dtr(c)) Then
                                    b = False
                                Else
                                    b = CBool(dtr(c))
                                End If
                                b = Not b
                            End If
                            dtr(c) = b
                        End If
                    Next
                End If
            Next
            e.Handled = True
        End If
        ' The final ResumeLayout covers every branch that did not exit early, including keys that
        ' were not handled.
        dgv.ResumeLayout()
    End Sub

    Private Shared Sub DataGridViewSelectedRange(ByVal dgv As DataGridView, ByRef stRow As Integer, ByRef enRow As Integer, ByRef stCol As Integer, ByRef enCol As Integer)
        ' The starting values make an empty selection produce stRow > enRow and stCol > enCol, so
        ' For loops over the range run zero times.
        stRow = Int32.MaxValue : enRow = Int32.MinValue : stCol = Int32.MaxValue : enCol = Int32.MinValue
        Dim c As DataGridViewCell
        ' The result is the bounding rectangle of all selected cells, not the exact cell set; a
        ' selection of separate cells spans every cell between them.
        For Each c In dgv.SelectedCells
            stRow = System.Math.Min(stRow, c.RowIndex)
            enRow = System.Math.Max(enRow, c.RowIndex)
            stCol = System.Math.Min(stCol, c.ColumnIndex)
            enCol = System.Math.Max(enCol, c.ColumnIndex)
        Next
    End Sub

    Private Shared Sub DeleteRange(ByVal dt As DataTable, ByVal stRow As Integer, ByVal enRow As Integer, ByVal stCol As Integer, ByVal enCol As Integer)
        ' When the range spans every column, whole rows are removed from the bottom up, which
        ' keeps the remaining indices valid. Rows past the table's end, such as the placeholder,
        ' are skipped.
        If (stCol = 0) AndAlso (enCol = dt.Columns.Count - 1) Then
            'Then we can just remove rows at a time, so do this to start with
            For row As Integer = enRow To stRow Step -1
                If row < dt.Rows.Count Then dt.Rows.RemoveAt(row)
            Next
            Exit Sub
        End If
        ' For a partial-width range, only the cells are set to DBNull, and the rows stay until the
        ' cleanup below.
        For row As Integer = stRow To enRow
            If row < dt.Rows.Count Then
                Dim dtr As DataRow = dt.Rows(row)
                For c As Integer = stCol To enCol
                    dtr(c) = DBNull.Value
                Next
            End If
        Next

        RemoveEmptyRows(dt) 'removes empty rows that were part of a larger selection
    End Sub

    Private Shared Sub RemoveEmptyRows(ByVal dt As DataTable)
        ' The loop runs backward so that RemoveAt does not shift rows still to be visited.
        For row As Integer = dt.Rows.Count - 1 To 0 Step -1
            Dim dtr As DataRow = dt.Rows(row)
            Dim rowIsEmpty As Boolean = True
            For c As Integer = 0 To dt.Columns.Count - 1
                ' A row counts as empty only if every column is DBNull; a single value keeps the
                ' row.
                If Not IsDBNull(dtr(c)) Then
                    rowIsEmpty = False
                End If
            Next
            If rowIsEmpty Then
                dt.Rows.RemoveAt(row)
            End If
        Next
    End Sub
#End Region

End Class
End Namespace
