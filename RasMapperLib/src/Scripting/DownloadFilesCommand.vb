Imports Utility
Imports Utility.Files
Imports System.Net
Imports System.Net.Http.Headers

Namespace Scripting

    ''' <summary>
    ''' Script command that checks a list of URLs, asks how to handle name clashes in the download
    ''' folder, then downloads every remaining URL at once, each on its own WebClient.
    ''' ValidateArguments trims _requestURIs in place and rebuilds _requestURIFilenames so that both
    ''' lists share the same indexes. ExecuteInternal, the monitor task and the WebClient handlers
    ''' all rely on that shared index.
    ''' </summary>
    Public Class DownloadFilesCommand : Inherits Command

        ''' <summary>
        ''' XML element names read by XMLLoadTags and written by XMLSaveTags; sURI and sURIFilenames
        ''' are written once per list entry, in list order.
        ''' </summary>
        Public Const sURI As String = "URI"
        Public Const sURIFilenames As String = "URIFilenames"
        Public Const sDownloadDirectory As String = "DownloadDirectory"
        Public Const sOpenInComputeWindowOutOfProcess As String = "OpenInComputeWindowOutOfProcess"
        Public Const sOpenFolderAfterDownload As String = "OpenFolderAfterDownload"
        Public Const sFilesAlreadyValidated As String = "FilesAlreadyValidated"
        Public Const sAuthenticationScheme As String = "AuthenticationScheme"
        Public Const sAuthenticationParameter As String = "AuthenticationParameter"

        Private _downloadDirectory As String
        ''' <summary>
        ''' Nothing until set by the constructor or XML. ValidateArguments removes entries that fail
        ''' or are declined, so after it runs the list holds only URLs to fetch.
        ''' </summary>
        Private _requestURIs As List(Of String)
        ''' <summary>
        ''' Full output paths, one per entry of _requestURIs and at the same index; ExecuteInternal
        ''' reads both lists with the same index.
        ''' </summary>
        Private _requestURIFilenames As New List(Of String)
        Private _openFolderAfterDownload As Boolean
        ''' <summary>
        ''' When True, ValidateArguments returns right after its null and empty checks, with no HEAD
        ''' requests and no dialogs. A successful validation sets it, so a later validation in
        ''' ExecuteInternal does not prompt the user again.
        ''' </summary>
        Private _filesAlreadyValidated As Boolean = False
        ''' <summary>
        ''' The scheme and parameter are joined as "scheme parameter" into the Authorization header
        ''' of both the HEAD probes and the downloads.
        ''' </summary>
        Private _authenticationScheme As String
        Private _authenticationParameter As String

        Public Overrides ReadOnly Property CommandName As String = "DownloadFiles"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' ToList builds a new list, so removals made during validation do not change the caller's
        ''' array. Only the header's Scheme and Parameter are kept; passing Nothing leaves both
        ''' empty, so no Authorization header is sent.
        ''' </summary>
        Public Sub New(downloadDirectory As String, requestURIs() As String, openFolderAfterDownload As Boolean, Optional authentication As AuthenticationHeaderValue = Nothing)
            _downloadDirectory = downloadDirectory
            _requestURIs = requestURIs.ToList
            _openFolderAfterDownload = openFolderAfterDownload
            If authentication IsNot Nothing Then
                _authenticationScheme = authentication.Scheme
                _authenticationParameter = authentication.Parameter
            End If
        End Sub


        ''' <summary>
        ''' Set by ExecuteOutOfProcessShowComputeWindow or loaded from XML; when True, Execute
        ''' validates first and then runs the downloads through ComputeWindowMultipleProgress.
        ''' </summary>
        Private _openInComputeWindowOutOfProcess As Boolean = False

        ''' <summary>
        ''' Both flags are set before ExecuteOutOfProcessAsync is called, so Execute takes the
        ''' compute-window branch and can skip validation when the caller has already done it.
        ''' </summary>
        Public Sub ExecuteOutOfProcessShowComputeWindow(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing, Optional filesAlreadyValidated As Boolean = False)
            _filesAlreadyValidated = filesAlreadyValidated
            _openInComputeWindowOutOfProcess = True
            ExecuteOutOfProcessAsync(prog)
        End Sub

        ''' <summary>
        ''' Runs validation, which is skipped if it has already happened, and copies the surviving
        ''' URLs out. If validation fails, the method returns False and leaves validatedURLs
        ''' unchanged; with no URL list it returns False and an empty array.
        ''' </summary>
        Public Function TryGetValidatedURLs(ByRef validatedURLs As String(), Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
            If _requestURIs IsNot Nothing Then
                If ValidateArguments(prog) = False Then
                    Return False
                End If

                ' Sized after validation, because validation may have removed entries; for
                ' example, 5 URLs with 1 failing gives a 4-slot array.
                ReDim validatedURLs(_requestURIs.Count - 1)
                For i As Integer = 0 To _requestURIs.Count - 1
                    validatedURLs(i) = _requestURIs(i)
                Next
                Return True
            Else
                ' ReDim to -1 gives a zero-length array rather than Nothing, so callers can read
                ' Length safely.
                ReDim validatedURLs(-1)
                Return False
            End If
        End Function


        Public Overrides Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)

            If _openInComputeWindowOutOfProcess Then
                Dim validatedURLs As String() = Nothing
                If TryGetValidatedURLs(validatedURLs, prog) Then
                    Dim filenames(validatedURLs.Length - 1) As String
                    For i As Integer = 0 To filenames.Length - 1
                        filenames(i) = System.IO.Path.GetFileName(validatedURLs(i))
                    Next
                    ' The lambda passes _filesAlreadyValidated, which TryGetValidatedURLs has just
                    ' set to True, so ExecuteInternal does not repeat the HEAD requests or the
                    ' replace prompts.
                    ComputeWindowMultipleProgress.Compute(Sub(progInner As Global.Utility.Progress.ProgressReporter, subProg As Global.Utility.Progress.ProgressReporter())
                                                              ExecuteMultiProgress(progInner, subProg, _filesAlreadyValidated)
                                                          End Sub,
                                      filenames, "Downloading Files", CType(Nothing, System.Windows.Forms.Control), True)
                    Exit Sub
                Else
                    ' If validation fails or no URLs are left, the command ends without
                    ' downloading anything.
                    Exit Sub
                End If
            End If

            ' Plain path: ExecuteInternal validates the arguments itself and fills the missing
            ' per-file reporters with None.
            ExecuteInternal(prog)
        End Sub

        ''' <summary>
        ''' The argument overwrites the stored flag, so passing False forces a full validation here
        ''' even if one has already run.
        ''' </summary>
        Public Overloads Sub ExecuteMultiProgress(ByVal prog As Global.Utility.Progress.ProgressReporter, ByVal progPerFile() As Global.Utility.Progress.ProgressReporter, Optional filesAlreadyValidated As Boolean = False)
            _filesAlreadyValidated = filesAlreadyValidated
            ExecuteInternal(prog, progPerFile)
        End Sub

        ''' <summary>
        ''' prog is ByRef, so a Nothing argument is replaced with None in the caller's variable as
        ''' well. mainProg holds a copy because VB lambdas cannot capture ByRef parameters.
        ''' </summary>
        Private Overloads Sub ExecuteInternal(ByRef prog As Global.Utility.Progress.ProgressReporter, Optional ByVal progPerFile() As Global.Utility.Progress.ProgressReporter = Nothing)

            If prog Is Nothing Then
                prog = Global.Utility.Progress.ProgressReporter.None
            End If
            Dim mainProg As Global.Utility.Progress.ProgressReporter = prog

            ' Validation fixes _requestURIs and _requestURIFilenames; every array sized below
            ' follows their count.
            If ValidateArguments(prog) Then

                ' ReDim without Preserve throws away the passed reporters when the counts differ.
                ' For example, 3 URLs with 2 reporters gives 3 empty slots, which the next loop
                ' fills with None.
                If progPerFile Is Nothing OrElse progPerFile.Length <> _requestURIs.Count Then
                    ReDim progPerFile(_requestURIs.Count - 1)
                End If
                For i As Integer = 0 To progPerFile.Length - 1
                    If progPerFile(i) Is Nothing Then
                        progPerFile(i) = Global.Utility.Progress.ProgressReporter.None
                    End If
                Next

                ' Per-client state is rebuilt on every run; slot i belongs to _requestURIs(i) and
                ' is shared by the monitor task, the download tasks and the WebClient event
                ' handlers.
                ReDim _reentrantLocksPerClient(_requestURIs.Count - 1)
                ReDim _lastUpdatesPerClient(_requestURIs.Count - 1)
                ReDim _totalBytesToDownloadPerClient(_requestURIs.Count - 1)
                ReDim _timersPerClient(_requestURIs.Count - 1)
                ReDim _bytesPerSecondPerClient(_requestURIs.Count - 1)
                ReDim _bytesRecievedPerClient(_requestURIs.Count - 1)
                ReDim _clientArr(_requestURIs.Count - 1)
                ReDim _cancellationTokenArr(_requestURIs.Count - 1)
                ReDim _finishedClients(_requestURIs.Count - 1)

                ' Local captured by the monitor lambda; the calling thread sets it once every
                ' client is finished, which ends the monitor loop.
                Dim isCompletedAllClients As Boolean = False
                ' Monitor task: every 100 ms it totals the per-client byte counts, updates the
                ' per-file and overall reporters, and turns cancel requests into token
                ' cancellations.
                Task.Run(Sub()
                             While isCompletedAllClients = False
                                 Threading.Thread.Sleep(100)
                                 Dim totalBytesRecieved As Int64 = 0
                                 Dim totalBytesToDownload As Int64 = 0
                                 Dim totalBPS As Double = 0
                                 For indClient As Integer = 0 To _requestURIs.Count - 1

                                     ' A zero total means either that no progress event has
                                     ' arrived yet or that a failure or cancellation cleared the
                                     ' slot; such clients are left out of the totals and get no
                                     ' per-file report.
                                     If _totalBytesToDownloadPerClient(indClient) <> Nothing Then
                                         totalBytesToDownload += _totalBytesToDownloadPerClient(indClient)
                                         totalBytesRecieved += _bytesRecievedPerClient(indClient)
                                         Dim count As Integer = 0
                                         ' Averages the speed over clients that are still running
                                         ' or that show a nonzero speed; with no client counted,
                                         ' 0/0 gives NaN, which is reset to 0.
                                         For i As Integer = 0 To _bytesPerSecondPerClient.Length - 1
                                             If _finishedClients(i) = False OrElse _bytesPerSecondPerClient(i) <> Nothing Then
                                                 count += 1
                                                 totalBPS += _bytesPerSecondPerClient(i)
                                             End If
                                         Next
                                         totalBPS = totalBPS / count
                                         If Double.IsNaN(totalBPS) Then
                                             totalBPS = 0
                                         End If
                                         If progPerFile IsNot Nothing Then
                                             ' If received equals total, the row shows 100 and
                                             ' "Finished". Otherwise it shows a percentage and
                                             ' text; 25 MB of 100 MB reports 25 and "25 MB / 100
                                             ' MB, x/s".
                                             If _bytesRecievedPerClient(indClient) = _totalBytesToDownloadPerClient(indClient) Then
                                                 progPerFile(indClient).ReportProgress(100)
                                                 progPerFile(indClient).ReportMessage("Finished", Global.Utility.Progress.MessageType.Information)
                                             Else
                                                 progPerFile(indClient).ReportProgress(CInt(100 * (_bytesRecievedPerClient(indClient) / _totalBytesToDownloadPerClient(indClient))))
                                                 progPerFile(indClient).ReportMessage(StringHelpers.FormatBytes(_bytesRecievedPerClient(indClient)) & " / " & StringHelpers.FormatBytes(_totalBytesToDownloadPerClient(indClient)) & ", " & StringHelpers.FormatBytes(CLng(_bytesPerSecondPerClient(indClient))) & "/s", Global.Utility.Progress.MessageType.Information)
                                             End If
                                         End If
                                     End If
                                 Next

                                 ' Overall percentage comes from the summed bytes: 30 MB of 120 MB
                                 ' across all clients gives 25. It is no longer reported once
                                 ' completion has been flagged.
                                 If totalBytesToDownload <> Nothing AndAlso isCompletedAllClients = False Then
                                     mainProg.ReportProgress(CInt(100 * (totalBytesRecieved / totalBytesToDownload)))
                                     mainProg.ReportMessage(StringHelpers.FormatBytes(totalBytesRecieved) & " / " & StringHelpers.FormatBytes(totalBytesToDownload) & ", " & StringHelpers.FormatBytes(CLng(totalBPS)) & "/s", Global.Utility.Progress.MessageType.Information)
                                 End If

                                 ' Cancelling the main reporter cancels every token, and each
                                 ' token calls its client's CancelAsync. Every row is then marked
                                 ' finished and its request cleared, and all clients are flagged
                                 ' finished so the wait loop below can end.
                                 If mainProg.CancelRequested = True Then
                                     mainProg.ReportProgress(100)
                                     mainProg.ReportMessage("Finished", Global.Utility.Progress.MessageType.Information)
                                     For indTokens As Integer = 0 To _cancellationTokenArr.Length - 1
                                         _cancellationTokenArr(indTokens).Cancel()
                                         progPerFile(indTokens).ReportProgress(100)
                                         progPerFile(indTokens).ReportMessage("Finished", Global.Utility.Progress.MessageType.Information)
                                         progPerFile(indTokens).ClearCancellationRequest()
                                         _finishedClients(indTokens) = True
                                     Next
                                     mainProg.ClearCancellationRequest()
                                 Else
                                     ' Without a global cancel, a cancel request on one row
                                     ' cancels only that client.
                                     For indTokens As Integer = 0 To _cancellationTokenArr.Length - 1
                                         If progPerFile(indTokens).CancelRequested Then
                                             _cancellationTokenArr(indTokens).Cancel()
                                             progPerFile(indTokens).ReportProgress(100)
                                             progPerFile(indTokens).ReportMessage("Finished", Global.Utility.Progress.MessageType.Information)
                                             progPerFile(indTokens).ClearCancellationRequest()
                                             _finishedClients(indTokens) = True
                                         End If
                                     Next
                                     ' When every token is cancelled, by the user or by the
                                     ' completion handler after an error, the code requests a
                                     ' cancel on the main reporter, so the next pass takes the
                                     ' cancel-all branch.
                                     Dim someFilesRemaining As Boolean = False
                                     For indTokens As Integer = 0 To _cancellationTokenArr.Length - 1
                                         If _cancellationTokenArr(indTokens).IsCancellationRequested = False Then
                                             someFilesRemaining = True
                                             Exit For
                                         End If
                                     Next
                                     If someFilesRemaining = False Then
                                         mainProg.RequestCancel()
                                     End If
                                 End If

                             End While
                         End Sub)

                For indClient As Integer = 0 To _requestURIs.Count - 1
                    ' A copy made on each pass, so every task captures its own index instead of
                    ' the shared loop variable.
                    Dim clientIndex As Integer = indClient
                    Dim requestURI As String = _requestURIs(indClient)
                    Dim outFilename As String = _requestURIFilenames(indClient)
                    Dim uri As New Uri(requestURI)
                    Task.Run(Async Function()
                                 Dim client As New WebClient
                                 ' The header is added only when both scheme and parameter are
                                 ' non-empty. ServicePointManager.SecurityProtocol is
                                 ' process-wide, so this setting also applies to later connections
                                 ' elsewhere in the process.
                                 If String.IsNullOrEmpty(_authenticationScheme) = False AndAlso String.IsNullOrEmpty(_authenticationParameter) = False Then
                                     ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                                     client.Headers(HttpRequestHeader.Authorization) = _authenticationScheme & " " & _authenticationParameter
                                 End If
                                 Dim cancellationSource As New Threading.CancellationTokenSource
                                 ' Cancelling the token calls CancelAsync, and WebClient then
                                 ' raises DownloadFileCompleted with Cancelled set, which deletes
                                 ' the partial file.
                                 cancellationSource.Token.Register(AddressOf client.CancelAsync)
                                 ' The client is stored before the handlers are attached, because
                                 ' both handlers find their slot by matching the sender against
                                 ' _clientArr.
                                 _clientArr(clientIndex) = client
                                 _timersPerClient(clientIndex) = Stopwatch.StartNew
                                 ' Minus one marks "no update yet". The first progress event only
                                 ' records a baseline, because the total for this slot is still
                                 ' zero at that point.
                                 _lastUpdatesPerClient(clientIndex) = -1
                                 _cancellationTokenArr(clientIndex) = cancellationSource
                                 Try
                                     Dim outFile As String = outFilename
                                     ' Every client shares the same two handlers, and each handler
                                     ' tells clients apart only by the sender.
                                     AddHandler client.DownloadProgressChanged, AddressOf client_DownloadProgressChanged
                                     AddHandler client.DownloadFileCompleted, AddressOf client_DownloadFileCompleted
                                     ' Failures and cancellations come back here as exceptions and
                                     ' are reported on mainProg; DownloadFileCompleted is what
                                     ' marks those clients finished.
                                     Await client.DownloadFileTaskAsync(uri, outFile)
                                     _finishedClients(clientIndex) = True
                                 Catch ex As Exception
                                     mainProg.ReportError("Couldn't download " & System.IO.Path.GetFileName(outFilename) & " : " & ex.Message)
                                 End Try
                             End Function)
                Next

                ' Blocks the calling thread and polls every 100 ms until every slot of
                ' _finishedClients is True.
                Dim countFinishedClients As Integer = 0
                Do
                    Threading.Thread.Sleep(100)
                    countFinishedClients = 0
                    For indClient As Integer = 0 To _finishedClients.Length - 1
                        If _finishedClients(indClient) Then
                            countFinishedClients += 1
                        End If
                    Next
                Loop Until countFinishedClients = _finishedClients.Length
                isCompletedAllClients = True

                ' A file counts as downloaded when its token was never cancelled. For example,
                ' with 3 files and 1 cancelled, the success message is shown.
                Dim someFilesDownloaded As Boolean = False
                For i As Integer = 0 To _cancellationTokenArr.Length - 1
                    If _cancellationTokenArr(i).IsCancellationRequested = False Then
                        someFilesDownloaded = True
                        Exit For
                    End If
                Next
                If someFilesDownloaded Then

                    MessageBox.Show("Files were downloaded to: " & _downloadDirectory, "Download Complete")
                    ' Opens the folder in Explorer only if it exists.
                    If _openFolderAfterDownload Then
                        If System.IO.Directory.Exists(_downloadDirectory) Then
                            Dim psi As New System.Diagnostics.ProcessStartInfo
                            psi.Arguments = _downloadDirectory
                            psi.FileName = "explorer.exe"
                            Process.Start(psi)
                        End If
                    End If
                Else
                    MessageBox.Show("Download Cancelled", "Download Cancelled")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Progress handler. The reentrancy flag skips an event while an earlier one for the same
        ''' client is still being handled. Speed is the bytes since the last event divided by the
        ''' seconds since then; 512,000 bytes over 250 ms gives 2,048,000 bytes per second.
        ''' </summary>
        Private Sub client_DownloadProgressChanged(sender As Object, e As System.Net.DownloadProgressChangedEventArgs)
            Dim client = DirectCast(sender, WebClient)
            For indClient As Integer = 0 To _requestURIs.Count - 1
                If _clientArr(indClient).Equals(client) AndAlso _reentrantLocksPerClient(indClient) = False Then
                    _reentrantLocksPerClient(indClient) = True
                    If _totalBytesToDownloadPerClient(indClient) <> Nothing Then
                        Dim msElapsed As Int64 = _timersPerClient(indClient).ElapsedMilliseconds - _lastUpdatesPerClient(indClient)
                        Dim bytesCompleted As Int64 = e.BytesReceived - _bytesRecievedPerClient(indClient)
                        ' A zero interval is skipped so that no division by zero occurs.
                        If msElapsed <> Nothing Then
                            Dim bytesPerSecond As Double = bytesCompleted / (msElapsed / 1000.0)
                            _bytesPerSecondPerClient(indClient) = bytesPerSecond
                        End If
                    End If
                    _lastUpdatesPerClient(indClient) = _timersPerClient(indClient).ElapsedMilliseconds
                    ' WebClient reports -1 here when the server sends no length.
                    _totalBytesToDownloadPerClient(indClient) = e.TotalBytesToReceive
                    _bytesRecievedPerClient(indClient) = e.BytesReceived
                    _reentrantLocksPerClient(indClient) = False
                End If
            Next
        End Sub


        ''' <summary>
        ''' Completion handler. On an error or a cancellation it cancels the token, so the file
        ''' counts as not downloaded. It also zeroes the counters, so the monitor drops the client,
        ''' and deletes the partial file. Either way the slot is marked finished.
        ''' </summary>
        Private Sub client_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
            Dim index As Integer
            Dim client = DirectCast(sender, WebClient)
            For indClient As Integer = 0 To _requestURIs.Count - 1
                If _clientArr(indClient).Equals(client) Then
                    index = indClient
                    Exit For
                End If
            Next
            If e.Error IsNot Nothing OrElse e.Cancelled = True Then
                _cancellationTokenArr(index).Cancel()
                _totalBytesToDownloadPerClient(index) = Nothing
                _bytesRecievedPerClient(index) = Nothing
                _bytesPerSecondPerClient(index) = Nothing
                Dim fileInfo As String = _requestURIFilenames(index)
                If FileExistsLong(fileInfo) Then
                    System.IO.File.Delete(fileInfo)
                End If
            End If
            _finishedClients(index) = True
        End Sub

        ''' <summary>
        ''' Steps in order: basic checks, a probe of the directory, a HEAD request per URL, a
        ''' summary of failures with a continue prompt, replace decisions, and then the rebuilt
        ''' filename list. The method changes _requestURIs in place.
        ''' </summary>
        Public Overrides Function ValidateArguments(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
            If _requestURIs Is Nothing Then Return False
            If String.IsNullOrEmpty(_downloadDirectory) Then Return False

            If _filesAlreadyValidated Then Return True

            If prog Is Nothing Then prog = Global.Utility.Progress.ProgressReporter.None
            Try
                ' GetAccessControl serves as a probe: a missing or unreadable directory throws,
                ' and the generic catch then returns False.
                Dim acl As System.Security.AccessControl.FileSystemSecurity = System.IO.Directory.GetAccessControl(_downloadDirectory)
            Catch ex As PlatformNotSupportedException
                ' Mono has no access control lists: the folder need only be there.
                If Not System.IO.Directory.Exists(_downloadDirectory) Then Return False
            Catch ex As Exception
                Return False
            End Try

            Dim totalFiles As Integer = _requestURIs.Count
            Dim failedFiles As New Dictionary(Of String, String)
            Dim fileSizes As New Dictionary(Of String, Int64)
            Dim remoteFilenames As New Dictionary(Of String, String)

            ' Walks backward so that RemoveAt(ind) does not shift the entries still to be visited.
            For ind As Integer = _requestURIs.Count - 1 To 0 Step -1

                Dim requestURI As String = _requestURIs(ind)

                Try
                    Dim Request As HttpWebRequest = DirectCast(WebRequest.Create(requestURI), HttpWebRequest)
                    ' HEAD returns only the status and headers (length and Content-Disposition),
                    ' without the file body.
                    Request.Method = "HEAD"

                    If _authenticationParameter IsNot Nothing AndAlso _authenticationScheme IsNot Nothing Then
                        Request.PreAuthenticate = True
                        Request.Headers.Add("Authorization", _authenticationScheme & " " & _authenticationParameter)
                    End If

                    Using webResponse As WebResponse = Request.GetResponse()
                        If TypeOf webResponse Is HttpWebResponse Then
                            Dim updateResponse As HttpWebResponse = CType(webResponse, HttpWebResponse)
                            ' Accepts a 200 response whose length is unknown (-1) or above 200
                            ' bytes. A response of 150 bytes, for example, is recorded as "File
                            ' does not exist." and removed.
                            If updateResponse.StatusCode = HttpStatusCode.OK AndAlso (webResponse.ContentLength = -1 OrElse webResponse.ContentLength > 200) Then 'KNOWN_OBJECT_SIZE_IN_BYTES (based on successful downloads with Cloud Saved Models)
                                ' Dictionary.Add throws on a URL seen twice; the catch below then
                                ' records the later copy as failed and removes it, leaving one
                                ' entry.
                                fileSizes.Add(requestURI, webResponse.ContentLength)
                                Dim header = updateResponse.Headers("Content-Disposition")
                                If header IsNot Nothing Then
                                    ' Strips the "attachment; filename=" prefix and the
                                    ' surrounding quotes, then GetFileName keeps only the last
                                    ' segment, so any directory part is dropped. For example,
                                    ' attachment; filename="model.zip" gives model.zip; "." and
                                    ' ".." are rejected.
                                    Dim filename As String = System.IO.Path.GetFileName(header.Replace("attachment; filename=", "").Trim({""""c}))
                                    If String.IsNullOrEmpty(filename) = False AndAlso filename <> "." AndAlso filename <> ".." Then
                                        remoteFilenames.Add(requestURI, filename)
                                    End If
                                End If
                            Else
                                failedFiles(requestURI) = "File does not exist."
                                _requestURIs.RemoveAt(ind)
                            End If
                        End If
                    End Using
                Catch ex As Exception
                    failedFiles(requestURI) = ex.Message
                    _requestURIs.RemoveAt(ind)
                End Try
                ' Counts down: with 4 files, ind 3 reports 25 and "1 / 4", and ind 0 reports 100
                ' and "4 / 4".
                prog.ReportProgress(CInt(100 * (1 - (ind) / (totalFiles))))
                prog.ReportMessage("Retrieving files " & (totalFiles - ind).ToString & " / " & totalFiles.ToString, Global.Utility.Progress.MessageType.Information)
            Next

            ' Lists up to four failed names, then "and N others"; 6 failures give four lines plus
            ' "and 2 others". No aborts the command, and Yes continues with the URLs that remain.
            If failedFiles.Count > 0 Then
                Dim messageString As String = "Couldn't retrieve " & failedFiles.Count.ToString & " files:" & Environment.NewLine & Environment.NewLine
                Dim count As Integer = 0
                For Each kvp As KeyValuePair(Of String, String) In failedFiles
                    If count = 4 Then
                        messageString &= "and " & (failedFiles.Count - count).ToString & " others" & Environment.NewLine
                        Exit For
                    Else
                        messageString &= System.IO.Path.GetFileName(kvp.Key) & " : " & kvp.Value & Environment.NewLine
                        count += 1
                    End If
                Next
                messageString &= Environment.NewLine & "Continue with download?"
                If MessageBox.Show(messageString, "Couldn't retrieve " & failedFiles.Count.ToString & " files", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = System.Windows.Forms.DialogResult.No Then
                    Return False
                End If
            End If

            ' Holds the last dialog answer. The dialog is shown when no answer is stored yet or
            ' the last one was No; otherwise the stored answer (YesToAll, NoToAll or AutoRename)
            ' decides without asking.
            Dim resultPrev As ConfirmFileReplaceForm.DialogResult = ConfirmFileReplaceForm.DialogResult.NotSet
            Dim fileDownloadLocations As New Dictionary(Of String, String)
            For i As Integer = _requestURIs.Count - 1 To 0 Step -1
                Dim outFileProposed As String = System.IO.Path.GetFileName(_requestURIs(i))
                If remoteFilenames.ContainsKey(_requestURIs(i)) Then outFileProposed = remoteFilenames(_requestURIs(i))
                ' Uses the Content-Disposition name when there is one, and otherwise the last
                ' segment of the URL.
                Dim outFilePath As String = _downloadDirectory & System.IO.Path.DirectorySeparatorChar & outFileProposed
                If Global.Utility.Files.Paths.FileExistsLong(outFilePath) Then
                    ' Every URL left at this point passed the HEAD check, so it has an entry in
                    ' fileSizes.
                    Dim fileSize As Int64 = fileSizes(_requestURIs(i))
                    Dim confirmFileReplace As New ConfirmFileReplaceForm(outFilePath, fileSize)
                    If resultPrev = ConfirmFileReplaceForm.DialogResult.NotSet OrElse
                                    resultPrev = ConfirmFileReplaceForm.DialogResult.No OrElse
                                    resultPrev = 0 Then 'when merging multiple ras results, the 0 value sneaks in
                        confirmFileReplace.ShowDialog()
                        Select Case confirmFileReplace.CustomDialogResult
                            Case ConfirmFileReplaceForm.DialogResult.Yes, ConfirmFileReplaceForm.DialogResult.YesToAll
                                fileDownloadLocations.Add(_requestURIs(i), outFilePath)
                            Case ConfirmFileReplaceForm.DialogResult.No, ConfirmFileReplaceForm.DialogResult.NoToAll
                                _requestURIs.RemoveAt(i)
                            Case ConfirmFileReplaceForm.DialogResult.AutoRename
                                fileDownloadLocations.Add(_requestURIs(i), ConfirmFileReplaceForm.AutoRename(outFilePath))
                            Case ConfirmFileReplaceForm.DialogResult.Cancel
                                ' Cancel empties the list, so validation ends by returning False.
                                _requestURIs.Clear()
                                Exit For
                        End Select
                        resultPrev = confirmFileReplace.CustomDialogResult
                    Else
                        Select Case resultPrev
                            Case ConfirmFileReplaceForm.DialogResult.YesToAll
                                fileDownloadLocations.Add(_requestURIs(i), outFilePath)
                            Case ConfirmFileReplaceForm.DialogResult.NoToAll
                                _requestURIs.RemoveAt(i)
                            Case ConfirmFileReplaceForm.DialogResult.AutoRename
                                fileDownloadLocations.Add(_requestURIs(i), ConfirmFileReplaceForm.AutoRename(outFilePath))
                        End Select
                    End If
                End If
            Next

            ' Rebuilt in forward order so that index i matches _requestURIs(i). An explicit choice
            ' from fileDownloadLocations wins; otherwise the default path is used, which
            ' overwrites any file already there.
            _requestURIFilenames.Clear()
            For i As Integer = 0 To _requestURIs.Count - 1
                Dim outFileProposed As String = System.IO.Path.GetFileName(_requestURIs(i))
                If remoteFilenames.ContainsKey(_requestURIs(i)) Then outFileProposed = remoteFilenames(_requestURIs(i))
                Dim outFilePath As String = _downloadDirectory & System.IO.Path.DirectorySeparatorChar & outFileProposed
                If fileDownloadLocations.ContainsKey(_requestURIs(i)) Then
                    _requestURIFilenames.Add(fileDownloadLocations(_requestURIs(i)))
                Else
                    _requestURIFilenames.Add(outFilePath)
                End If
            Next

            ' Later calls skip all checks. The result is False when every URL was removed.
            _filesAlreadyValidated = True
            Return (_requestURIs.Count > 0)
        End Function


        ''' <summary>
        ''' Elements never returns Nothing, so URIs and directory are loaded whenever the directory
        ''' element exists. With no URI elements, the result is an empty list.
        ''' </summary>
        Protected Overrides Sub XMLLoadTags(parentEle As System.Xml.Linq.XElement)
            Dim requestURIEles = parentEle.Elements(sURI)
            Dim downloadDirectoryEle = parentEle.Element(sDownloadDirectory)
            If requestURIEles IsNot Nothing AndAlso downloadDirectoryEle IsNot Nothing Then
                _requestURIs = New List(Of String)
                For Each requestURIEle As Xml.Linq.XElement In requestURIEles
                    _requestURIs.Add(requestURIEle.Value)
                Next
                _downloadDirectory = downloadDirectoryEle.Value
            End If

            Dim openInComputeWindowOutOfProcessEle = parentEle.Element(sOpenInComputeWindowOutOfProcess)
            If openInComputeWindowOutOfProcessEle IsNot Nothing Then
                ' TryParse sets False on a malformed value, so bad text turns the option off
                ' rather than keeping its previous value.
                Boolean.TryParse(openInComputeWindowOutOfProcessEle.Value, _openInComputeWindowOutOfProcess)
            End If

            Dim openFolderAfterDownloadEle = parentEle.Element(sOpenFolderAfterDownload)
            If openFolderAfterDownloadEle IsNot Nothing Then
                Boolean.TryParse(openFolderAfterDownloadEle.Value, _openFolderAfterDownload)
            End If

            Dim filesAlreadyValidatedEle = parentEle.Element(sFilesAlreadyValidated)
            If filesAlreadyValidatedEle IsNot Nothing Then
                Boolean.TryParse(filesAlreadyValidatedEle.Value, _filesAlreadyValidated)
            End If

            Dim URIFilenameEles = parentEle.Elements(sURIFilenames)
            If URIFilenameEles IsNot Nothing Then
                ' The filename list is always cleared and refilled, and it may end up empty when
                ' the XML has no such elements.
                _requestURIFilenames.Clear()
                For Each URIFilenameEle As Xml.Linq.XElement In URIFilenameEles
                    _requestURIFilenames.Add(URIFilenameEle.Value)
                Next
            End If

            ' Scheme and parameter load independently, but downloads use them only when both are
            ' non-empty.
            Dim authenticationSchemeEle = parentEle.Element(sAuthenticationScheme)
            If authenticationSchemeEle IsNot Nothing Then
                _authenticationScheme = authenticationSchemeEle.Value
            End If
            Dim authenticationParameterEle = parentEle.Element(sAuthenticationParameter)
            If authenticationParameterEle IsNot Nothing Then
                _authenticationParameter = authenticationParameterEle.Value
            End If
        End Sub

        ''' <summary>
        ''' URIs and directory are written only together, the three flags are always written, and
        ''' authentication is written only when both parts are set, the same rule the download
        ''' header uses.
        ''' </summary>
        Protected Overrides Sub XMLSaveTags(parentEle As System.Xml.Linq.XElement)
            If _requestURIs IsNot Nothing AndAlso _downloadDirectory IsNot Nothing Then
                parentEle.Add(New XElement(sDownloadDirectory, _downloadDirectory))
                For Each requestURI As String In _requestURIs
                    parentEle.Add(New XElement(sURI, requestURI))
                Next
            End If
            parentEle.Add(New XElement(sOpenFolderAfterDownload, _openFolderAfterDownload))
            parentEle.Add(New XElement(sOpenInComputeWindowOutOfProcess, _openInComputeWindowOutOfProcess))
            parentEle.Add(New XElement(sFilesAlreadyValidated, _filesAlreadyValidated))
            For Each URIFilename As String In _requestURIFilenames
                parentEle.Add(New XElement(sURIFilenames, URIFilename))
            Next
            If String.IsNullOrEmpty(_authenticationScheme) = False AndAlso String.IsNullOrEmpty(_authenticationParameter) = False Then
                parentEle.Add(New XElement(sAuthenticationScheme, _authenticationScheme))
                parentEle.Add(New XElement(sAuthenticationParameter, _authenticationParameter))
            End If
        End Sub

        ''' <summary>
        ''' Per-client arrays, sized to the URL count by ExecuteInternal. The reentrancy flags guard
        ''' the progress handler, and the last-update values hold stopwatch milliseconds at each
        ''' client's previous event.
        ''' </summary>
        Private _reentrantLocksPerClient As Boolean()
        Private _lastUpdatesPerClient As Int64()
        Private _timersPerClient As System.Diagnostics.Stopwatch()
        Private _bytesPerSecondPerClient As Double()
        Private _totalBytesToDownloadPerClient As Int64()
        Private _bytesRecievedPerClient As Int64()
        Private _clientArr As System.Net.WebClient()
        ''' <summary>
        ''' One source per client; its cancellation state is what separates downloaded files from
        ''' failed or cancelled ones.
        ''' </summary>
        Private _cancellationTokenArr As System.Threading.CancellationTokenSource()
        ''' <summary>
        ''' Set by the download task, the completion handler or the monitor; the wait loop in
        ''' ExecuteInternal ends when every entry is True.
        ''' </summary>
        Private _finishedClients As Boolean()
    End Class

End Namespace
