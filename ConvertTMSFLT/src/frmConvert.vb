Imports System.IO

Public Class frmConvert

    Private Sub frmConvert_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        ' Command() gives the arguments without the program name; splitting on "/" makes each
        ' piece start with a switch name, and the text before the first "/" matches nothing.
        ' Only a "/" at the start or after a space and followed by one word is a switch, so the
        ' "/" inside a path such as /tmp/x/a.flt does not split it.
        Dim strcmdline As String = Command()

        Dim strargs As String() = System.Text.RegularExpressions.Regex.Split(strcmdline, "(?<=^|\s)/(?=[^\s/]+(?:\s|$))")
        Dim valuename As String = ""
        Dim valueunits As String = ""
        Dim valuetolerance As Single = Single.NaN
        Dim filename As String = ""

        For linenumber = 0 To strargs.Count - 1
            Dim strline As String = strargs(linenumber)

            ' Any piece longer than one character that starts with "h" prints help and ends the
            ' process before the form shows.
            If (strline.Length > 1 AndAlso strline.Substring(0, 1).ToLower() = "h") Then
                Console.WriteLine("Command line parameters for converting flt to tms:")
                Console.WriteLine("  /var   = variable name")
                Console.WriteLine("  /units = variable units")
                Console.WriteLine("  /tol   = storage tolerance skip for undefined")
                Console.WriteLine("  /file  = flt filename")
                Console.WriteLine(" ")
                Console.WriteLine("    example ConvertTMSFLT /var ""Stage"" /units ""Feet"" /tol .01 /file ""dtm2.flt""")
                Console.WriteLine(" ")
                Console.WriteLine("Command line parameters for converting tms to flt:")
                Console.WriteLine("  /file  = tms filename")
                Console.WriteLine(" ")
                Console.WriteLine("    example ConvertTMSFLT /file ""dtm2.tms""")
                Console.WriteLine(" ")
                Console.WriteLine(" ")

                End
            ElseIf (strline.Length > 4 AndAlso strline.Substring(0, 4).ToLower() = "var ") Then
                valuename = strline.Substring(4).Trim().Replace("""", String.Empty)
            ElseIf (strline.Length > 6 AndAlso strline.Substring(0, 6).ToLower() = "units ") Then
                valueunits = strline.Substring(6).Trim().Replace("""", String.Empty)
            ElseIf (strline.Length > 4 AndAlso strline.Substring(0, 4).ToLower() = "tol ") Then
                ' A failed parse sets the tolerance to 0, not NaN, so a bad /tol value still
                ' passes a number on.
                Single.TryParse(strline.Substring(4).Trim().Replace("""", String.Empty), valuetolerance)
            ElseIf (strline.Length > 5 AndAlso strline.Substring(0, 5).ToLower() = "file ") Then
                filename = strline.Substring(5).Trim().Replace("""", String.Empty)
            End If
        Next

        ' The form only closes here when /file names an existing file; otherwise it stays open for
        ' drag and drop.
        If (File.Exists(filename)) Then
            Me.Convert(filename, valuename, valueunits, valuetolerance)
            End
        End If

    End Sub

    Private Sub frmConvert_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        ' Without setting an effect the DragDrop event never fires.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.All
    End Sub

    Private Sub frmConvert_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop

        ' this is a list from win explorer of each filename drag dropped onto the window
        Dim aryFileNames() As String = e.Data.GetData(DataFormats.FileDrop)

        ' loop through the list converting each
        For Each strfilename In aryFileNames
            ' Dropped files always get an empty name, "Feet" and a 0.01 tolerance.
            Convert(strfilename, "", "Feet", 0.01F)
        Next

    End Sub

    ''' <summary>
    ''' Writes beside the input with the extension swapped; missing files and other extensions are
    ''' skipped without a message.
    ''' </summary>
    Private Sub Convert(ByVal filename As String, Optional ByVal valuename As String = "", Optional ByVal valueunits As String = "", Optional ByVal tolerance As Single = Single.NaN)

        If (File.Exists(filename)) Then

            ' get the extension to determine what op to perform
            Dim strExt As String = Path.GetExtension(filename).ToLower()

            ' if it is a tms file then convert it to flt
            If (strExt = ".tms") Then

                ' use same name changing .tms to .flt
                Dim strFLTfilename As String = Path.ChangeExtension(filename, "flt")

                ' load the TMS file
                Dim tmsdata As RasMapperLib.GridReader = New RasMapperLib.GridReader(filename)

                ' write the data to a flt file
                RasMapperLib.GridWriter.ConvertTMStoflt(tmsdata, strFLTfilename)

                lst.Items.Add("TMS->FLT file:" + filename)
                ' Conversions run on the UI thread, so the list is repainted after each file.
                lst.Refresh()

            ElseIf (strExt = ".flt") Then

                ' use same name changing .flt to .tms
                Dim flt_filename As String = filename
                Dim tms_filename As String = Path.ChangeExtension(flt_filename, "tms")
                Dim gridparameters As RasMapperLib.GridWriterParameters = New RasMapperLib.GridWriterParameters(tms_filename, valuename, valueunits, tolerance)

                ' ask the user for the parameters if necessary
                If (gridparameters.AllParametersSet() = False) Then
                    gridparameters.PromptForParameters()
                End If

                ' convert the FLT file to TMS
                RasMapperLib.GridWriter.ConvertfltToTMS(flt_filename, gridparameters)

                lst.Items.Add("FLT->TMS file:" + filename)
                lst.Refresh()

            End If
        End If

    End Sub

End Class
