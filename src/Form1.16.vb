Imports System.IO
Imports System.Text
Imports System.Threading

Partial Public Class Form1
#Region ".Net"
    Inherits System.Windows.Forms.Form
#End Region

#Region "UI Controls"
#End Region

#Region "Class"
    Private es As Integer
    Private eu As Integer
#End Region

#Region "Search"
    Private ew As New List(Of SearchResults)
#End Region

#Region "Trial"
#End Region

#Region "Fields"
    Friend Shared fsQuery As System.IO.FileStream
    Friend Shared textQuery As TextSearch
#End Region

#Region "buffer segments"
#End Region

#Region "edit"
    Private Function EditNode(ByVal errorNodes As Long(), ByVal errorOffsets As Long()) As Boolean
        Dim result As Boolean = True
        ' Without the segment table there are no segments to reload after the dialog, so editing
        ' is refused up front.
        If storage Is Nothing Then
            ShowMessage("Unable to edit.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Dim dialog As XmlErrors = Nothing
        Try
            Me.Cursor = Cursors.WaitCursor
            dialog = New XmlErrors(errorNodes, errorOffsets)
            If dialog.ShowDialog() = System.Windows.Forms.DialogResult.Yes Then
                Me.Cursor = Cursors.WaitCursor
                CancelQueryOrXpath()
                ' Clearing the buffered list and setting currentSegment to -1 before the reload
                ' means no segment from before the edit is treated as already in memory.
                bufferedSegments = Nothing
                currentSegment = -1
                OpenFile()
            Else
                result = False
            End If

        Catch ex As UnauthorizedAccessException
            ShowMessage(ex.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            result = False
        Catch IndexOutOfRangeException As IndexOutOfRangeException
            ShowMessage("Internal error. Please report.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            result = False
        Catch ArgumentException As ArgumentException
            ShowMessage("Internal error. Please report.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            result = False
        Catch DivideByZeroException As DivideByZeroException
            ShowMessage("Internal error. Please report.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            result = False
        Catch ioEx As IOException
            ShowMessage(ioEx.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            result = False
        Finally
            ' The dialog's shared stream is closed and swap files are deleted on every path,
            ' including cancel and the caught errors. Uncaught exception types still pass through
            ' this block before they propagate.
            If Not (XmlErrors.fs Is Nothing) Then
                XmlErrors.fs.Close()
                XmlErrors.fs.Dispose()
            End If
            DeleteSwapFiles()

            Me.Cursor = Cursors.Default
        End Try

        If Not (dialog Is Nothing) Then
            dialog.Dispose()
        End If

        Return result
    End Function
#End Region

#Region "Goto"
    Private Sub GotoPosition(ByVal position As Object)

        Dim positionText As String = Convert.ToString(position)

        Dim target As Long = 0
        Try
            target = Convert.ToInt64(positionText)
        Catch ex As FormatException
            ShowMessage("Unable to locate element.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End Try

        Dim segment As Integer = 0
        Dim nodeSum As Long = 0

        segment = 0
        ' The running total stops at the first segment whose cumulative count reaches the target.
        ' A target beyond the total leaves segment at segmentCount + 1, which the next check
        ' rejects.
        While segment <= segmentCount
            nodeSum += Convert.ToInt64(storage(segment, 4))

            If Not String.IsNullOrEmpty(storage(segment, 8)) Then
                nodeSum -= Convert.ToInt64(storage(segment, 8))
            End If

            If nodeSum >= target Then
                Exit While
            End If
            segment += 1
        End While

        If segment < 0 OrElse segment > segmentCount Then
            Exit Sub
        End If

        Dim index As Integer = 0
        Dim loaded As Integer
        ' A reload happens unless the target segment is the only one buffered. Being buffered
        ' alongside others still forces a reload.
        If Not bufferedSegments.Contains(segment) OrElse bufferedSegments.Count > 1 Then
            swapAll = True
            ' swapAll is raised only for this call, so the current segments are written out before
            ' the buffer is replaced.
            WriteSegmentSwapFiles(1, topList)   'save current segments
            swapAll = False

            currentSegment = segment
            bufferedSegments.Clear()
            bufferedSegments.Add(currentSegment)
            topList.Items.Clear()
            ' A placeholder item keeps the list non-empty while the segment loads. It is removed
            ' only when the load reports success.
            topList.Items.Add("xx")
            errorTrace = "gotoposition "
            loaded = FetchData(currentSegment, currentSegment, 1)
            If loaded > 0 Then
                topList.Items.RemoveAt(0)
            End If
            ' An error should only occur if a large file's segment is edited, then gotoposition
            ' is called. For the buffering algorithm, segments must be buffered, utilizing virtual
            ' memory and Taltenex swap files. If the program fails with an out-of-memory exception,
            ' this is unrecoverable and unknown at the time the edit is made: that's why it could
            ' end up failing on .Net's side (almost definitely due to an insufficient pagefile size),
            ' in some other error handler (e.g. the most common one for exception for a node somewhere
            ' not in memory), or some other unknown.
            ' The best way to prevent this is to set the pagefile size in Windows to larger, or to
            ' increase total RAM.
            ' Attemps to recover gracefully are possible, but complicated as this buffering algorithm is complex
            ' when largeness/virtual memory is involved.
            If loaded = 0 Then
                ShowMessage("Segment loading error.")
                Exit Sub
            End If

            ' Converts the global node number into a position within the loaded segment. For
            ' example, with segments of 100 and 50 nodes and target 120, nodeSum is 150 and the
            ' list holds 50, so index = 120 - 100 - 1 = 19.
            index = CInt(target - (nodeSum - topList.Items.Count) - 1)
        Else
            currentSegment = segment
            Try
                index = CInt(target - (nodeSum - topList.Items.Count) - 1)
            Catch
                MessageBox.Show("Unable to display requested tree node. It may be in a collapsed node. Try expanding tree node, or re-open file, and validate again.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End Try
        End If

        ' The index is clamped into the list rather than rejected, so an out-of-range target lands
        ' on the first or last node.
        If index < 0 Then
            index = 0
        ElseIf index >= topList.Items.Count Then
            index = topList.Items.Count - 1
        End If

        Try
            If getNodeCount(index) > 1 Then
                If NodeHasEndTag(index) Then
                    SetExpandedState(index, True)
                    SetEndTagState(index, True)
                End If
                ExpandAncestors(index)
            End If
        Catch IndexOutOfRangeException As IndexOutOfRangeException
        Catch ArgumentOutOfRangeException As ArgumentOutOfRangeException
        Catch KeyNotFoundException As KeyNotFoundException
        Catch nullReferenceException As NullReferenceException
        End Try

        Dim scrolled As Integer = index
        scrolled = VisibleAncestorKey(index)

        ScrollToNode(scrolled)

        ' A different scroll result means the requested node is not the one on screen, so its
        ' control is selected directly when one exists.
        If Not scrolled = index Then
            Dim controlIndex As Integer = GetTreeViewIndexForLinkedNode(index)
            If Not controlIndex < 0 Then
                xtv.SelectedNode = xtv.Controls.Item(controlIndex)
            End If
            Tree_Enter(xtv, EventArgs.Empty)
        End If
    End Sub

    Private Sub GotoPosition(ByVal position As String)
        If position = "-1" Then
            Exit Sub
        End If

        Dim target As Long = 0
        Dim nodeSum As Long = 0 'sum of TalteNexTreeNodes in all segments (i.e. elements)

        Try
            ' Unparsable text leaves target at 0.
            Long.TryParse(position, target)
        Catch ex As FormatException
            ShowMessage("Unable to locate element.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End Try

        ' Targets past the known total are refused before any segment is swapped out.
        If target > totalNodeCount Then
            MessageBox.Show("Unable to locate tree node.  If extensive edits were made, reload the file.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim segment As Integer = 0

        Do While segment <= segmentCount
            nodeSum += Convert.ToInt64(storage(segment, 4))
            If nodeSum > target Then
                Exit Do
            End If
            segment += 1
        Loop

        If segment < 0 OrElse segment > segmentCount Then
            Exit Sub
        End If

        If Not String.IsNullOrEmpty(storage(segment, 8)) Then
            ' When column 8 equals column 4, every node counted in the segment is treated as
            ' deleted.
            If Convert.ToInt64(storage(segment, 4)) = Convert.ToInt64(storage(segment, 8)) Then
                ShowMessage("The node has been deleted.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If

        Dim index As Integer = 0
        Dim previousSegment As Integer = currentSegment
        ' The current buffer state is copied here so it can be restored if loading the new segment
        ' fails.
        Dim previousBuffered(bufferedSegments.Count - 1) As Integer
        bufferedSegments.CopyTo(previousBuffered)
        Dim loaded As Integer = 0
        Dim message As String
        If Not bufferedSegments.Contains(segment) OrElse bufferedSegments.Count > 1 Then
            'going to next segment
            swapAll = True
            WriteSegmentSwapFiles(1, topList)   'save current segments
            swapAll = False

            currentSegment = segment
            bufferedSegments.Clear()
            bufferedSegments.Add(currentSegment)
            topList.Items.Clear()
            topList.Items.Add("xx")
            errorTrace = "gotoposition2 "
            loaded = FetchData(currentSegment, currentSegment, 1)
            If loaded > 0 Then
                topList.Items.RemoveAt(0)
            End If
            ' An error should only occur if a large file's segment is edited, then gotoposition
            ' is called. For the buffering algorithm, segments must be buffered, utilizing virtual
            ' memory and Taltenex swap files. If the program fails with an out-of-memory exception,
            ' this is unrecoverable and unknown at the time the edit is made: that's why it could
            ' end up failing on .Net's side (almost definitely due to an insufficient pagefile size),
            ' in some other error handler (e.g. the most common one for exception for a node somewhere
            ' not in memory), or some other unknown.
            ' The best way to prevent this is to set the pagefile size in Windows to larger, or to
            ' increase total RAM.
            ' Attemps to recover gracefully are possible, but complicated as this buffering algorithm is complex
            ' when largeness/virtual memory is involved.
            If loaded = 0 Then
                message = "Error loading segment " + currentSegment.ToString + " of " + segmentCount.ToString
                message += Environment.NewLine + "If XML has been edited, save, re-open and validate it again."
                ShowMessage(message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Try
                    ' Clearing, pausing and then setting the clipboard gives other processes time
                    ' to release it. ExternalException, which is raised when the clipboard is in
                    ' use, is ignored because copying the message is optional.
                    Clipboard.Clear()
                    Thread.Sleep(500)
                    Clipboard.SetText(message, TextDataFormat.Text)
                Catch ex As System.Runtime.InteropServices.ExternalException
                End Try

                'rebuffer previous segments
                rollback(previousSegment, previousBuffered)

                Exit Sub
            End If

            ' Unlike the other overload there is no -1 here. With the same numbers (segments of
            ' 100 and 50, target 120), index = 120 - 100 = 20.
            index = CInt(target - (nodeSum - topList.Items.Count))
        Else
            currentSegment = segment
            index = CInt(target - (nodeSum - topList.Items.Count))
        End If

        If index < 0 OrElse index >= topList.Items.Count Then
            MessageBox.Show("Unable to locate tree node.  If extensive edits were made, reload the file.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            index = 0    'go to top
        Else
            ' An empty entry in the list marks a deleted node, so the view falls back to the top.
            If String.IsNullOrEmpty(topList.Items(index).ToString) Then
                MessageBox.Show("The node has been deleted.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                index = 0    'go to top
            End If
        End If

        Try
            If getNodeCount(index) > 1 Then
                If NodeHasEndTag(index) Then
                    SetExpandedState(index, True)
                    SetEndTagState(index, True)
                End If
                ExpandAncestors(index)
            End If
        Catch IndexOutOfRangeException As IndexOutOfRangeException
        Catch ArgumentOutOfRangeException As ArgumentOutOfRangeException
        Catch KeyNotFoundException As KeyNotFoundException
        Catch nullReferenceException As NullReferenceException
        End Try

        Dim scrolled As Integer = index
        scrolled = VisibleAncestorKey(index)

        ScrollToNode(scrolled)

        If Not scrolled = index Then
            Dim controlIndex As Integer = GetTreeViewIndexForLinkedNode(index)
            If Not controlIndex < 0 Then
                xtv.SelectedNode = xtv.Controls.Item(controlIndex)
            End If
            Tree_Enter(xtv, EventArgs.Empty)
        End If

        ' When the grid shows text-search matches, the match cursor is moved to this node and to
        ' the byte offset in column 1 of the selected row, so the next match continues from here.
        If Not String.IsNullOrEmpty(textSearchString) AndAlso errorGrid.Columns(0).HeaderText.ToLower.Contains("matches") Then
            lastMatchKeyOffset = 0
            replaceStartIndex = 0
            lastMatchKey = index
            Dim rowIndex As Integer = errorGrid.CurrentRow.Index
            lastMatchKeyOffset = Convert.ToInt32(errorGrid.Rows.Item(rowIndex).Cells(1).Value)
            scrollToTextMatch()
        End If

        ShowNodeDetail(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Makes the node at key reachable in the tree: every collapsed element that encloses it in the
    ''' buffered items is expanded, start tag and end tag, as GotoPosition does for the node itself.
    ''' </summary>
    Private Sub ExpandAncestors(ByVal key As Integer)
        Dim level As Integer = getNodeCount(key)
        Dim ancestor As Integer = key
        While level > 0 AndAlso ancestor > 0
            level -= 1
            ancestor = findprecedingrealnode(level, ancestor)
            If ancestor < 0 Then Exit While
            If getnodeType(ancestor) = "Element" AndAlso Not ExpandedState(ancestor) Then
                SetExpandedState(ancestor, True)
                SetEndTagState(ancestor, True)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Gives the key the tree shows for the node at key: key itself when every enclosing element
    ''' is expanded, otherwise the outermost collapsed ancestor. Ancestors are found by walking
    ''' back to the nearest item one level up, so only the buffered items are searched.
    ''' </summary>
    Private Function VisibleAncestorKey(ByVal key As Integer) As Integer
        Dim target As Integer = key
        Dim level As Integer = getNodeCount(key)
        Dim ancestor As Integer = key
        While level > 0 AndAlso ancestor > 0
            level -= 1
            ancestor = findprecedingrealnode(level, ancestor)
            If ancestor < 0 Then Exit While
            If getnodeType(ancestor) = "Element" AndAlso Not ExpandedState(ancestor) Then target = ancestor
        End While
        Return target
    End Function

#End Region

#Region "search"

    Private Sub StartSearch(ByVal text As String, ByVal matchCase As Boolean)
        If String.IsNullOrEmpty(text) Then
            Exit Sub
        End If
        ' The limit is shown in decimal units using integer division. For example, 5,000,000
        ' displays as "5 MB" and 500,000 as "500 Kb".
        If Not IsRegistered AndAlso IsTrialOver AndAlso ed > MAXBIGFILESIZE Then
            MessageBox.Show("Not available in trial if file size exceeds " + _
                            String.Format(If(MAXBIGFILESIZE >= 1000000, "{0:N0} MB", "{0:N0} Kb"), _
                                          If(MAXBIGFILESIZE >= 1000000, MAXBIGFILESIZE \ 1000000, MAXBIGFILESIZE \ 1000)), _
                            "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Both the rows already shown and the running hit counter are checked, so the limit holds
        ' across continued searches.
        If Not IsRegistered AndAlso IsTrialOver AndAlso (errorGrid.Rows.Count >= MAXTRIALERRORS OrElse _
                                                         eu >= MAXTRIALERRORS) Then
            MessageBox.Show("Trial period expired: limit is " + MAXTRIALERRORS.ToString + " search hits.")
            Exit Sub
        End If

        Dim newSearch As Boolean = True
        If textQuery Is Nothing Then
            textSearchPosition = 0
            lastMatchKey = -1
            lastMatchKeyOffset = 0
            replaceStartIndex = 0
        End If

        If Not (textQuery Is Nothing) Then
            ' An existing query is continued, keeping its position and results, unless it found no
            ' nodes and reached end of file.
            If Not (textQuery.NodeCount <= 0 AndAlso textQuery.IsEOF) Then
                newSearch = False
            End If
        End If

        If newSearch Then
            'reset for new search
            eu = 0
            replaceAll = False
            errorGrid.Rows.Clear()
        End If

        Dim nodeTotal As Long = 0

        ' disable all ui in case they allow further searches
        menuStrip1.Enabled = False
        ' Controls stay disabled until the async callback finishes, so a second search cannot
        ' start while one is running.
        toolStrip1.Enabled = False
        recentFilesCombo.Enabled = False
        FileMenuItem.Enabled = False
        EditMenuItem.Enabled = False
        nextPathtoolStripButton.Enabled = False

        If findAll Then
            ew.Clear()
            errorGrid.Rows.Clear()
        Else
            es = currentSegment
        End If

        statusStrip1.Items("LoadingIndicator").BackColor = Color.Red
        errorGrid.Columns(0).HeaderText = "Searching..."
        Me.UseWaitCursor = True

        searchInProgress = True

        'DoFind = async call
        Dim finder As New TextSearchDelegate(AddressOf DoFind)
        ' DoFind runs on a thread-pool thread, and DoFindCallback is called there when it
        ' completes.
        finder.BeginInvoke(text, newSearch, matchCase, New AsyncCallback(AddressOf DoFindCallback), CType(nodeTotal, Object))

    End Sub

    Private Function DoFind(ByVal text As String, ByVal initSearch As Boolean, ByVal matchCase As Boolean) As Long
        ' A fresh TextSearch is created only when there is none or its reader has ended, closed or
        ' failed. Otherwise the existing reader's position is kept.
        If textQuery Is Nothing OrElse textQuery.ReaderState = System.Xml.ReadState.EndOfFile OrElse textQuery.ReaderState = System.Xml.ReadState.Closed OrElse textQuery.ReaderState = System.Xml.ReadState.Error Then
            textQuery = New TextSearch
        End If
        Return 0
    End Function

    Private Sub ShowNode(ByVal nodeIndex As Integer)
        '  only jump to top of segment that contains the top of heap if not scrolling to
        ' a particular treenode
        atTopListEnd = False
        NavigateList(1, Keys.PageDown, Math.Max(0, nodeIndex))
        Dim controlIndex As Integer = GetTreeViewIndexForLinkedNode(nodeIndex)
        If controlIndex > 0 Then
            xtv.SelectedNode = xtv.Controls(controlIndex)
        End If
    End Sub

    Private Sub ScrollToNode(ByVal nodeIndex As Integer)

        '  only jump to top of segment that contains the top of heap if not scrolling to
        ' a particular treenode
        atTopListEnd = False
        NavigateList(1, Keys.PageDown, Math.Max(0, nodeIndex))

        Dim controlIndex As Integer = GetTreeViewIndexForLinkedNode(nodeIndex)
        If controlIndex > 0 Then
            xtv.SelectedNode = xtv.Controls(controlIndex)
        End If

        ShowNodeDetail(Nothing, Nothing)
    End Sub

#End Region

#Region "Custom Errorhandler"

    Friend Shared Sub UnhandledThreadExceptionHandler(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        Try
            ' The message, any inner message and the stack trace are appended to errorTrace for
            ' the report form.
            errorTrace = errorTrace + e.Exception.Message + Environment.NewLine
            If Not (e.Exception.InnerException Is Nothing) Then
                errorTrace = errorTrace + e.Exception.InnerException.Message + Environment.NewLine
            End If
            errorTrace = errorTrace + Environment.NewLine
            errorTrace = errorTrace + e.Exception.StackTrace
            Dim frm As ErrorReport = New ErrorReport
            frm.ShowDialog()

        Catch
        Finally
            ' The application exits even if showing the report fails.
            Application.Exit()
        End Try

    End Sub

#End Region

#Region "BigText search hits"

    Friend Shared Function MatchNotCaseSensitive(ByVal sourceByte As Integer, ByVal targetByte As Integer) As Boolean

        ' Only ASCII A–Z (0x41–0x5A) are folded, by adding 32: 'A' (65) becomes 'a' (97). Any
        ' other byte must match exactly.
        If sourceByte >= &H41 AndAlso sourceByte <= &H5A Then
            sourceByte += 32
        End If
        If targetByte >= &H41 AndAlso targetByte <= &H5A Then
            targetByte += 32
        End If
        If sourceByte = targetByte Then
            Return True
        End If

        Return False

    End Function

    Friend Shared Function getSegment(ByVal bytePos As Long) As Integer
        ' returns largest segment # that contains particular byte location
        Dim segment As Integer = -1
        ' Scanning from the last segment down returns the highest segment whose start offset is at
        ' or below bytePos. A position before segment 0's start returns -1.
        For i As Integer = segmentCount To 0 Step -1
            If bytePos >= Convert.ToInt64(storage(i, 1)) Then
                segment = i
                Exit For
            End If
        Next
        Return segment
    End Function

    Friend Shared Function ReadByte(ByVal offset As Integer, ByVal fs As FileStream) As Integer
        ' FileStream.ReadByte returns -1 at end of stream.
        Dim b As Integer = fs.ReadByte()
        Return b
    End Function

    Friend Shared Function SearchBytes(ByVal text As String, ByVal initialize As Boolean, ByVal caseSensitive As Boolean) As Long
        ' returns byte position of first occurrence if found
        ' returns 0 when not found
        Dim fileLength As Long = 0
        Dim found As Boolean = False
        Dim position As Long = 0
        Dim wordLength As Integer = 1
        queryState = QueryStatus.NONE

        ' search one byte at a time using current search position
        Try
            ' The query stream is reopened when the loaded file has changed, so a search never
            ' reads the previous file.
            If fsQuery Is Nothing OrElse (Not fsQuery.Name = xmlfile) Then
                If Not (fsQuery Is Nothing) Then
                    fsQuery.Close()
                End If
                fsQuery = New IO.FileStream(xmlfile, IO.FileMode.Open, FileAccess.Read)
            End If

            fileLength = fsQuery.Length

            ' In UTF-16 each character takes two bytes, which the end-of-file check below relies
            ' on.
            If enc.BodyName = "utf-16" OrElse enc.BodyName.ToUpper.StartsWith("UNICODE") Then
                wordLength = 2
            End If

            If initialize OrElse (Not initialize AndAlso textSearchPosition > 0 AndAlso textSearchPosition < fileLength) Then
                ' don't reset search pointer when tabbing through matches
                fsQuery.Seek(textSearchPosition, SeekOrigin.Begin)
            ElseIf (Not fsQuery Is Nothing) AndAlso fsQuery.Position = fsQuery.Length Then
                fsQuery.Seek(0, SeekOrigin.Begin)
            End If

            ' The pattern is the search text encoded with the file's encoding, so it is compared
            ' byte for byte with the raw file.
            Dim b() As Byte = Form1.enc.GetBytes(text.ToCharArray)
            ' searching manually for byte sequences
            position = textSearchPosition
            Dim current As Integer = 0
            ' The loop stops when too few bytes remain for a full match, when a match is found, or
            ' when queryState is set to 4 (stop).
            While (position <= (fileLength - b.Length) AndAlso Not found = True AndAlso Not queryState = QueryStatus.CANCEL)
                ' always search one byte at a time
                ' seek passing each character
                current = ReadByte(wordLength, fsQuery)

                position += 1

                If current = b(0) OrElse (Not caseSensitive AndAlso MatchNotCaseSensitive(current, b(0))) Then
                    ' found first byte match, try match whole search string
                    found = TextFind(b, caseSensitive, wordLength)
                    ' position is re-read from the stream after the full-match attempt so it
                    ' follows the actual file pointer.
                    position = fsQuery.Position
                    If found = True Then
                        ' found whole string match
                        textSearchPosition = position - b.Length
                        Exit While
                    End If
                End If

                ' after every megabyte check, do events for pause/cancel button
                If position Mod 1000000 = 0 Then
                    ' DoEvents lets pause and cancel clicks set queryState during long scans.
                    Application.DoEvents()
                    If queryState = QueryStatus.CANCEL Then Exit While
                End If
            End While

        Catch
            MessageBox.Show("Search error", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Any read error stops the search through the same state 4 used for cancel.
            queryState = QueryStatus.CANCEL
        End Try

        If found = False Then
            ' Reaching the end without a match resets the start to 0, so the next pass begins at
            ' the top of the file.
            If position >= (fileLength - (text.Length * wordLength)) Then
                ' scan reset for next pass at EOF
                textSearchPosition = 0
            End If
        End If

        Return textSearchPosition
    End Function


#End Region

#Region "Async DoFind Callback"
    Private Sub DoFindCallback(ByVal ar As IAsyncResult)
        Dim findResult As Long = 0
        Try
            ' invoke the delegate's return value w/t the asynchronous result
            Dim asyncResult As System.Runtime.Remoting.Messaging.AsyncResult = CType(ar, System.Runtime.Remoting.Messaging.AsyncResult)
            Dim finder As TextSearchDelegate = CType(asyncResult.AsyncDelegate, TextSearchDelegate)
            findResult = finder.EndInvoke(ar)

            searchInProgress = False
        Finally
            FinalizeTextSearch(findResult)
        End Try
    End Sub

#End Region

End Class
