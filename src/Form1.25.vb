' Handles several form actions: starting a background date conversion on a chosen file, opening
' the source viewer for the current or a chosen file, jumping to the first node that carries a
' chosen XML path, and paging through search results in errorGrid. It also declares the form's
' shared settings and state. Search paging starts in ErrorGridKeyDown, which calls
' AddSearchGridRows. When the cached list ew runs short, AddSearchGridRows pulls more matches from
' textQuery through AddSearchItemsToList, and it maps shown rows back to ew through
' FindSearchResultIndex. Most state lives in Shared fields, so xmlfile, currentSegment,
' lastMatchKey and queryState are read and written across these methods and by the dialogs they
' open.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.Management
Imports System.Security
Imports System.Security.Permissions
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Asks for an XML file and date options, then converts the file on a BackgroundWorker.
    ''' ConvertDates does the work, ConvertDatesProgressChanged handles progress and
    ''' BackgroundWorkerDone runs at the end. Each early Return leaves the open document and the UI
    ''' untouched.
    ''' </summary>
    Private Sub ConvertDatesClick(ByVal sender As Object, ByVal e As EventArgs)
        If sender IsNot Nothing Then
            ' errorTrace takes the sender's text, so the last action taken is recorded.
            errorTrace = sender.ToString()
        End If
        ' An unset directory, or one equal to the Recent folder default, is replaced by GetMRU() when
        ' that returns a path.
        If String.IsNullOrEmpty(recentDirectory) OrElse recentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Recent) Then
            recentDirectory = GetMRU()
            If String.IsNullOrEmpty(recentDirectory) Then
                recentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Recent)
            End If
        End If
        Dim openDialog As New OpenFileDialog()
        openDialog.InitialDirectory = recentDirectory
        openDialog.Filter = "xml files (*.xml)|*.xml|All files (*.*)|*.*"
        openDialog.RestoreDirectory = True
        openDialog.CheckFileExists = True
        If openDialog.ShowDialog() <> DialogResult.OK Then
            Return
        End If
        ' The file that is currently open cannot be the conversion target; a match ends the click
        ' before anything changes.
        If xmlfile <> String.Empty AndAlso openDialog.FileName = xmlfile Then
            ShowMessage("The selected file must be closed.", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' When the program is not registered and the trial is over, files larger than
        ' MAXBIGFILESIZE bytes are refused.
        If Not IsRegistered AndAlso IsTrialOver AndAlso New FileInfo(openDialog.FileName).Length > MAXBIGFILESIZE Then
            ' The limit is shown in MB from 1,000,000 bytes up and in Kb below that, using integer
            ' division: 5,000,000 shows as 5 MB, 1,500,000 as 1 MB and 500,000 as 500 Kb.
            MessageBox.Show("Not available in trial if file size exceeds " & String.Format(If(MAXBIGFILESIZE >= 1000000L, "{0:N0} MB", "{0:N0} Kb"), If(MAXBIGFILESIZE >= 1000000L, MAXBIGFILESIZE \ 1000000L, MAXBIGFILESIZE \ 1000L)), "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Return
        End If
        ' A cancelled date dialog also leaves everything as it was.
        Dim dateDialog As New DateTimeDialog()
        Dim result As DialogResult = dateDialog.ShowDialog()
        If result <> DialogResult.OK Then
            Return
        End If
        Edit_Cut.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        ' The open document's file name, node count and encoding are copied into the tool fields
        ' before xmlfile is replaced by the chosen file, so those values are kept.
        toolOpenDocument = xmlfile : toolNodeCount = totalNodeCount : toolEncoding = enc
        xmlfile = openDialog.FileName
        If errorGrid.Rows.Count > 0 Then
            errorGrid.Rows(0).Cells(0).Value = "Processing..."
        End If
        ' While the worker runs, the close box, resizing and the File, Edit and Insert menus are
        ' disabled, so no other document action can start.
        ControlBox = False
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        SetMenuState(True)
        InsertMenuItem.Enabled = False
        FileMenuItem.Enabled = False
        EditMenuItem.Enabled = False
        recentFilesCombo.Enabled = False
        nextPathtoolStripButton.Enabled = False
        statusStrip1.Items("Deleted").Text = String.Empty
        ' The fragCounter label is added to the status strip on each run, and its count restarts
        ' at zero.
        statusStrip1.Items.Add(fragCounter)
        fragmentCounter = 0
        statusStrip1.Items("Filename").Text = New FileInfo(xmlfile).Name
        indexingCancelled = False
        ' indexingCancelled is cleared, and the progress dialog is shown and painted before the
        ' worker starts, so the dialog is on screen before any progress arrives.
        indexingDialog = New IndexDialog()
        indexingDialog.Show()
        indexingDialog.Refresh()
        ' A new worker is created for each run, with progress reporting and cancellation turned on
        ' and the three handlers attached before RunWorkerAsync.
        bw = New BackgroundWorker()
        bw.WorkerReportsProgress = True
        bw.WorkerSupportsCancellation = True
        AddHandler bw.ProgressChanged, AddressOf ConvertDatesProgressChanged
        AddHandler bw.RunWorkerCompleted, AddressOf BackgroundWorkerDone
        AddHandler bw.DoWork, AddressOf ConvertDates
        bw.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Opens the XmlErrors dialog as a source viewer for the open document, or for a file picked
    ''' here when none is open. When the program is not registered, ᢄ() is called first.
    ''' </summary>
    Private Sub ViewEditSourceClick(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsRegistered Then
            ᢄ()
        End If
        If sender IsNot Nothing Then
            errorTrace = sender.ToString()
        End If
        Dim openDialog As OpenFileDialog
        Dim result As DialogResult
        If xmlfile = String.Empty Then
            If String.IsNullOrEmpty(recentDirectory) OrElse recentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Recent) Then
                recentDirectory = GetMRU()
                If String.IsNullOrEmpty(recentDirectory) Then
                    recentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Recent)
                End If
            End If
            openDialog = New OpenFileDialog()
            openDialog.InitialDirectory = recentDirectory
            openDialog.DefaultExt = ".xml"
            ' With CheckFileExists and CheckPathExists off, the dialog can return a name that does
            ' not exist yet, and DefaultExt adds .xml when no extension is typed.
            openDialog.CheckFileExists = False
            openDialog.CheckPathExists = False
            openDialog.Filter = "xml files (*.xml)|*.xml|xsl files (*.xsl;*.xslt)|*.xsl;*.xslt|xsd files (*.xsd)|*.xsd|wsdl files (*.wsdl)|*.wsdl|All files (*.*)|*.*"
            openDialog.FilterIndex = 0
            result = openDialog.ShowDialog()
            If result = DialogResult.OK Then
                xmlfile = openDialog.FileName
            Else
                Return
            End If
        End If
        Dim sourceDialog As XmlErrors
        ' With no text search and no validation result pending, the message grid is reset to blank
        ' rows. The header is set between the two Adds, so it reads Messages (1) even though the
        ' grid ends up with two rows.
        If String.IsNullOrEmpty(textSearchString) AndAlso validateNodeCount = 0L Then
            errorGrid.Rows.Clear()
            errorGrid.Rows.Add(New String() {""})
            errorGrid.Columns(0).HeaderText = "Messages (" & Convert.ToString(errorGrid.Rows.Count) & ")"
            errorGrid.Rows.Add(New String() {""})
        End If
        sourceDialog = Nothing
        ' The viewer lays the file out in Form1.storage and segmentCount and sets enc for itself: the open
        ' document's are kept here and put back when it closes.
        Dim documentStorage As String(,) = storage
        Dim documentSegmentCount As Integer = segmentCount
        Dim documentEncoding As Encoding = enc
        Try
            ' The editor opens at errorByteOffset when it is set; with no parse error pending it opens
            ' at the top.
            If fatalXmlException Is Nothing Then errorByteOffset = 0
            sourceDialog = New XmlErrors(New Long() {0L, 0L}, New Long() {0L, 0L}, True)
            Me.Cursor = Cursors.WaitCursor
            ' ShowDialog blocks until the viewer closes, so the Finally block restores the
            ' document state only after the viewer is done.
            sourceDialog.ShowDialog()
        Catch ex As UnauthorizedAccessException
            ShowMessage(ex.Message, appTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Catch ex As IndexOutOfRangeException
            ShowMessage("Internal error. Please report.", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Catch ex As ArgumentException
            ShowMessage("Internal error. Please report.", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Catch ex As DivideByZeroException
            ShowMessage("Internal error. Please report.", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Catch ex As IOException
            ShowMessage(ex.Message, appTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Finally
            storage = documentStorage
            segmentCount = documentSegmentCount
            enc = documentEncoding
            ' xmlfile is cleared whenever loadState is 0, including for a file picked in this method.
            If loadState = 0 Then
                xmlfile = String.Empty
            End If
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick an XML path, then scrolls the tree list to the first node that carries
    ''' it, loading the right segment first when it is not buffered.
    ''' </summary>
    Private Sub XmlPathsClick(ByVal sender As Object, ByVal e As EventArgs)
        ' The path list exists only when ProcessXmlPaths was on while the file was opened and at
        ' least one path was recorded.
        If Not ProcessXmlPaths OrElse PathList.Count = 0 Then
            MessageBox.Show("Path list not created. Check the Process XML Paths option before opening the file.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Return
        End If
        ' textSearchPathIndex is set to -1, so a value of 0 or more after the dialog closes means
        ' a path was chosen.
        textSearchPathIndex = -1
        Dim pathsDialog As New XmlPaths(getUniqueElemKey(DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey))
        pathsDialog.ShowDialog()
        If textSearchPathIndex >= 0 Then
            Me.Cursor = Cursors.WaitCursor
            Try
                Dim startIndex As Integer = 0
                Dim segment As Integer = -1
                Dim savedSegment As Integer = currentSegment
                Dim i As Integer
                ' Column 9 of each storage row holds path indexes wrapped in semicolons. Searching
                ' for ;7; rather than 7 keeps index 7 from matching 17 or 70. The first segment
                ' that lists the path is used.
                For i = 0 To storage.GetUpperBound(0)
                    If storage(i, 9).Contains(";" & textSearchPathIndex.ToString() & ";") Then
                        segment = i
                        Exit For
                    End If
                Next
                Dim loaded As Integer
                ' A buffered segment needs no reload; BufferSegmentIndex gives the position in
                ' topList where its rows start.
                If segment >= 0 AndAlso bufferedSegments.Contains(segment) Then
                    startIndex = BufferSegmentIndex(segment)
                Else
                    ' Otherwise the buffered rows are written out to swap files with swapAll set,
                    ' and the buffer is reduced to the target segment alone.
                    swapAll = True
                    WriteSegmentSwapFiles(1, topList)
                    swapAll = False
                    currentSegment = segment
                    bufferedSegments.Clear()
                    bufferedSegments.Add(currentSegment)
                    topList.Items.Clear()
                    ' A placeholder item stays in topList during the fetch and is removed only
                    ' when rows were loaded.
                    topList.Items.Add("xx")
                    errorTrace = "pathnavigator1 "
                    loaded = FetchData(currentSegment, currentSegment, 1)
                    If loaded > 0 Then
                        topList.Items.RemoveAt(0)
                    End If
                    ' When nothing loads, the previously current segment is fetched again and
                    ' restored, and the method returns without a message.
                    If loaded = 0 Then
                        errorTrace = "pathnavigator2 "
                        FetchData(savedSegment, savedSegment, 1)
                        currentSegment = savedSegment
                        Return
                    End If
                End If
                Dim foundIndex As Integer = -1
                ' Each row carries its path index as &p=N& in the item text. The scan starts at
                ' the segment's first row, so the node scrolled to is the first match.
                For index As Integer = startIndex To topList.Items.Count - 1
                    Dim item As String = topList.Items(index).ToString()
                    If item.Contains("&p=" & textSearchPathIndex.ToString() & "&") Then
                        foundIndex = index
                        Exit For
                    End If
                Next
                If foundIndex >= 0 Then
                    ScrollToNode(foundIndex)
                Else
                    MessageBox.Show("Unable to locate any node with selected path. Have they been deleted?", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                End If
            Catch
                MessageBox.Show("Unable to locate path.", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            End Try
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Pages the search results in errorGrid from the keyboard, calling AddSearchGridRows with
    ''' direction 1 for the next page and 2 for the previous one. Keys that do not reach a page edge
    ''' are left for the grid to handle.
    ''' </summary>
    Private Sub ErrorGridKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Nothing is done when the grid has no displayed row or no current row.
        If errorGrid.FirstDisplayedScrollingRowIndex < 0 OrElse errorGrid.CurrentRow Is Nothing Then
            Return
        End If
        ' Enter goes to the current row's node, as a double click does.
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            DataGridError_CellEnter(errorGrid, Nothing)
            Return
        End If
        Dim visibleRows As Integer = errorGrid.DisplayedRowCount(False)
        ' Ctrl+PageUp jumps to the first page and Ctrl+PageDown to the last.
        If e.KeyCode = Keys.Prior AndAlso e.Modifiers = Keys.Control Then
            e.Handled = True
            AddSearchGridRows(2, True, False)
            Return
        End If
        If e.KeyCode = Keys.Next AndAlso e.Modifiers = Keys.Control Then
            e.Handled = True
            AddSearchGridRows(1, False, True)
            Return
        End If
        ' PageDown turns the page only when the last row is already in view. With 100 rows, 20
        ' visible and row 80 shown first, 80 + 20 >= 100, so the next page loads.
        If e.KeyCode = Keys.Next Then
            If errorGrid.FirstDisplayedScrollingRowIndex + visibleRows >= errorGrid.Rows.Count Then
                e.Handled = True
                AddSearchGridRows(1, False, False)
                Return
            End If
        ElseIf e.KeyCode = Keys.Down AndAlso errorGrid.CurrentRow.Index = errorGrid.Rows.Count - 1 Then
            e.Handled = True
            AddSearchGridRows(1, False, False)
            Return
        ElseIf e.KeyCode = Keys.Prior Then
            If errorGrid.FirstDisplayedScrollingRowIndex = 0 Then
                e.Handled = True
                AddSearchGridRows(2, False, False)
                Return
            End If
        ElseIf e.KeyCode = Keys.Up AndAlso errorGrid.CurrentRow.Index = 0 Then
            e.Handled = True
            AddSearchGridRows(2, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Refills errorGrid with one page of up to maxSearchRows matches from ew, fetching more
    ''' matches first when the page would run past the list. Direction 1 moves forward from the last
    ''' shown row and direction 2 moves back from the first; firstPage and lastPage jump to either
    ''' end. Returns the loop counter after the fill, one past the last row shown, or 0 when it
    ''' exits early.
    ''' </summary>
    Private Function AddSearchGridRows(ByVal direction As Integer, ByVal firstPage As Boolean, ByVal lastPage As Boolean) As Integer
        Dim startRow As Integer = 0
        Dim row As Integer = 0
        Try
            Dim resultIndex, remainder As Integer
            If ew.Count > 0 Then
                If direction = 1 Then
                    startRow = errorGrid.Rows.Count - 1
                ElseIf direction = 2 Then
                    startRow = 0
                End If
                If Not firstPage AndAlso Not lastPage Then
                    ' For plain paging, the Tag key of the edge row is looked up in ew, so paging
                    ' continues from that result's position in the full list.
                    resultIndex = FindSearchResultIndex(startRow)
                    If resultIndex >= 0 Then
                        startRow = resultIndex
                    End If
                ElseIf firstPage Then
                    startRow = 0
                ElseIf lastPage Then
                    ' The last page starts at a multiple of maxSearchRows. With 250 results and
                    ' 100 per page the remainder is 50, so the page starts at 200; with 200
                    ' results it starts at 100.
                    remainder = ew.Count Mod maxSearchRows
                    If remainder > 0 Then
                        startRow = ew.Count - remainder
                    Else
                        startRow = ew.Count - maxSearchRows
                    End If
                End If
                ' Going back from the first row of the first page, or forward from the last result
                ' once the reader is at end of file, changes nothing.
                If direction = 2 AndAlso startRow = 0 AndAlso errorGrid.CurrentRow.Index = 0 AndAlso Not firstPage Then
                    Return 0
                End If
                If direction = 1 AndAlso startRow = ew.Count - 1 AndAlso textQuery.ReaderState = ReadState.EndOfFile Then
                    Return 0
                End If
            End If
            ' Backward paging steps one page back from the found start and is clamped at 0: from a
            ' page that starts at 100, the previous page starts at 0.
            If direction = 2 Then
                startRow -= maxSearchRows
            End If
            If startRow < 0 Then
                startRow = 0
            End If
            Dim savedHeader As String
            Dim added As Integer
            ' More matches are read when the page would run past ew and the search has not reached
            ' end of file, or when there are no results yet. The header shows Searching... during
            ' the read, and DoEvents lets the header repaint.
            If (startRow + maxSearchRows > ew.Count AndAlso textQuery.ReaderState <> ReadState.EndOfFile) OrElse ew.Count = 0 Then
                savedHeader = errorGrid.Columns(0).HeaderText
                errorGrid.Columns(0).HeaderText = "Searching..."
                Application.DoEvents()
                added = AddSearchItemsToList(ew.Count)
                If queryState = QueryStatus.[ERROR] Then
                    If errorGrid.Columns(0).HeaderText = "Searching..." Then
                        errorGrid.Columns(0).HeaderText = ""
                    End If
                    Return 0
                End If
                ' An error clears that header. When no new matches are found, the old header comes
                ' back and the grid is left as it was.
                If added <= 0 Then
                    errorGrid.Columns(0).HeaderText = savedHeader
                    Return 0
                End If
            End If
            ' After a replace-all the grid shows the first page, and ReplaceOption becomes CANCEL,
            ' so the reset happens only once.
            If ReplaceOption = ReplaceAction.REPLACEALL Then
                startRow = 0
                ReplaceOption = ReplaceAction.CANCEL
            End If
            errorGrid.Rows.Clear()
            ' Forward paging from a found index moves one row past it, because that result is
            ' already shown: a page that ends at index 99 is followed by one that starts at 100.
            If ew.Count > maxSearchRows AndAlso direction = 1 AndAlso Not lastPage Then
                startRow += 1
            End If
            ' Start and end are clamped to the list. With 150 results, a page that starts at 100
            ' ends at 149.
            If startRow >= ew.Count Then
                startRow = ew.Count - 1
            End If
            Dim endRow As Integer = startRow + maxSearchRows - 1
            If endRow >= ew.Count Then
                endRow = ew.Count - 1
            End If
            Dim values As String()
            Dim cell As DataGridViewCell
            ' When the page reaches the last result and the query has passed nearly every node,
            ' the header gives the total. Otherwise it gives the shown range, and adds "of N" only
            ' when the search is complete or NodeCount is -1.
            If endRow >= ew.Count - 1 AndAlso textQuery.NodeCount >= totalNodeCount - 1L Then
                errorGrid.Columns(0).HeaderText = ew.Count.ToString() & " Total Matches " & If(IsRegistered, "", "(Trial version searches only the first " & CInt(Math.Truncate(maxTrialValidationFraction * 100.0)) & " percent of the XML file).")
            Else
                errorGrid.Columns(0).HeaderText = " Matches " & Convert.ToString(startRow + 1) & "-" & Convert.ToString(endRow + 1) & If(textQuery.NodeCount >= totalNodeCount - 1L OrElse textQuery.NodeCount = -1L, " of " & ew.Count.ToString(), " (incomplete: Page to end of list or hit F3 to resume search/replace)")
            End If
            If queryState = QueryStatus.CANCEL Then
                errorGrid.Columns(0).HeaderText &= " (Cancelled)"
            End If
            ' When the program is not registered, a second trial note is added to the header in
            ' both cases.
            If Not IsRegistered Then
                errorGrid.Columns(0).HeaderText &= " (Trial searches only top half of file)"
            End If
            errorGrid.SuspendLayout()
            ' With findAllCountOnly set, the loop adds no rows, so only the header reports the
            ' matches. Each row keeps its result's offset in cell 1 and its key in the Tag, which
            ' FindSearchResultIndex reads back.
            For row = startRow To endRow
                If Not findAllCountOnly Then
                    values = New String() {ew(row).result}
                    errorGrid.Rows.Add(values)
                    errorGrid.Rows(errorGrid.Rows.Count - 1).Cells(1).Value = ew(row).offset
                    errorGrid.Rows(errorGrid.Rows.Count - 1).Tag = ew(row).key
                End If
            Next
            errorGrid.ResumeLayout()
            ' After paging backward, the current cell moves to the top of the last screenful, so
            ' the view shows the end of the previous page.
            If direction = 2 AndAlso Not firstPage Then
                cell = errorGrid.Rows(errorGrid.Rows.Count - errorGrid.DisplayedRowCount(False)).Cells(0)
                errorGrid.FirstDisplayedCell = cell
                errorGrid.CurrentCell = cell
            End If
        Catch ex As Exception
            errorTrace = "AddSearchGridRows. " & ex.Message
            queryState = QueryStatus.[ERROR]
        End Try
        Return row
    End Function

    ''' <summary>
    ''' Pulls matches from textQuery and appends them to ew, returning how many were taken.
    ''' startCount is checked only for a negative value, which returns -1. The loop stops at end of
    ''' file, when NodeCount reaches totalNodeCount, after maxSearchRows matches unless only
    ''' counting, or on cancel or error.
    ''' </summary>
    Private Function AddSearchItemsToList(ByVal startCount As Integer) As Integer
        Dim matchCount As Integer = 0
        If startCount < 0 Then
            Return -1
        End If
        Dim loopCount As Integer = 0
        Dim matchKey As Integer = 0
        Try
            While textQuery.ReaderState <> ReadState.EndOfFile AndAlso textQuery.NodeCount < totalNodeCount
                If findAll AndAlso Not textReplace AndAlso Not replaceAll AndAlso loopCount Mod 100 = 0 Then
                    Application.DoEvents()
                End If
                Dim previousSegment As Integer = currentSegment
                ' NextMatch searches from the key linked to the selected tree node. With findAll
                ' set, DoEvents then lets the UI respond, so a cancel made meanwhile shows up in
                ' queryState.
                textQuery.NextMatch(DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
                If findAll Then
                    Application.DoEvents()
                End If
                ' On a cancel or an error, the matches found so far are kept and
                ' counted.
                If queryState = QueryStatus.CANCEL OrElse queryState = QueryStatus.[ERROR] Then
                    Return matchCount
                End If
                ' A NodeCount of -1 or an empty match ends the search. When the program is not
                ' registered, the search also stops at maxTrialValidationFraction of the nodes:
                ' with 1000 nodes and 0.5, it stops at node 500.
                If textQuery.NodeCount = -1L OrElse textQuery.MatchValue = "" OrElse (Not IsRegistered AndAlso textQuery.NodeCount >= totalNodeCount * maxTrialValidationFraction) Then
                    Exit While
                End If
                Dim segment As Integer
                ' During replace-all, a match in another segment loads that segment first and
                ' resets the match key and offset, so offsets from the old segment are not reused;
                ' then the match is replaced in its row.
                If findAll AndAlso textReplace AndAlso replaceAll Then
                    segment = findSegment(textQuery.NodeCount)
                    If segment <> currentSegment Then
                        EnsureSegmentLoaded(segment)
                        lastMatchKey = 0
                        lastMatchKeyOffset = 0
                        replaceStartIndex = 0
                    End If
                    matchKey = textQuery.LastMatchKey
                    If lastMatchKey <> matchKey OrElse previousSegment <> currentSegment Then
                        replaceStartIndex = 0
                    End If
                    lastMatchKey = matchKey
                    If lastMatchKeyOffset >= textSearchString.Length Then
                        lastMatchKeyOffset -= textSearchString.Length
                    End If
                    selectTextMatch(textSearchString, textSearchCase)
                    replaceText(matchKey)
                    DataIsDirty = True
                End If
                If Not findAllCountOnly Then
                    ' For display, a long match value is cut to start at the match, at
                    ' lastMatchKeyOffset minus the search length, and then to at most column 1's
                    ' Width in characters. With offset 40 and a 5-character search, the text
                    ' starts at index 35.
                    If findAll AndAlso textQuery.MatchValue.Length > errorGrid.Columns(1).Width AndAlso lastMatchKeyOffset - textSearchString.Length >= 0 AndAlso lastMatchKeyOffset < textQuery.MatchValue.Length Then
                        textQuery.MatchValue = textQuery.MatchValue.Substring(lastMatchKeyOffset - textSearchString.Length)
                        If textQuery.MatchValue.Length > errorGrid.Columns(1).Width Then
                            textQuery.MatchValue = textQuery.MatchValue.Substring(0, errorGrid.Columns(1).Width)
                        End If
                    End If
                    ' The result text is numbered from 1 using ew's count, and the node count is
                    ' stored one lower.
                    ew.Add(New SearchResults(Convert.ToString(ew.Count + 1) & " " & displayNodeValue(textQuery.MatchValue), textQuery.NodeCount - 1L, lastMatchKeyOffset))
                End If
                matchCount += 1
                If Not findAllCountOnly AndAlso matchCount >= maxSearchRows Then
                    Exit While
                End If
            End While
        Catch
            errorTrace = "AddSearchItemsToList " & matchCount.ToString()
            queryState = QueryStatus.[ERROR]
        End Try
        Return matchCount
    End Function

    ''' <summary>
    ''' Finds the ew index whose key equals the Tag of the given grid row by a linear scan. If no
    ''' entry matches, the loop runs to the end and ew.Count is returned; a negative row index
    ''' returns -1.
    ''' </summary>
    Private Function FindSearchResultIndex(ByVal rowIndex As Integer) As Integer
        If rowIndex < 0 OrElse rowIndex > errorGrid.Rows.Count Then
            Return -1
        End If
        Dim index As Integer = 0
        Dim count As Integer = ew.Count
        Dim key As Integer = Convert.ToInt32(errorGrid.Rows(rowIndex).Tag)
        For index = 0 To count - 1
            If ew(index).key = key Then
                Exit For
            End If
        Next
        Return index
    End Function

    ''' <summary>
    ''' The three line-ending items act as one choice. Checking one unchecks the other two and sets
    ''' lineEndings, and unchecking any of them falls back to Unix with the Unix item checked.
    ''' </summary>
    Private Sub WindowsLineEndingsClick(ByVal sender As Object, ByVal e As EventArgs)
        If Edit_Eol_win.Checked Then
            lineEndings = LineEndingType.WIN
            Edit_Eol_unix.CheckState = CheckState.Unchecked
            Edit_Eol_remove.CheckState = CheckState.Unchecked
        Else
            lineEndings = LineEndingType.UNIX
            Edit_Eol_unix.CheckState = CheckState.Checked
        End If
    End Sub

    ''' <summary>
    ''' Unix stays checked when it is clicked off, because it is the fallback choice.
    ''' </summary>
    Private Sub UnixLineEndingsClick(ByVal sender As Object, ByVal e As EventArgs)
        If Edit_Eol_unix.Checked Then
            lineEndings = LineEndingType.UNIX
            Edit_Eol_win.CheckState = CheckState.Unchecked
            Edit_Eol_remove.CheckState = CheckState.Unchecked
        Else
            lineEndings = LineEndingType.UNIX
            Edit_Eol_unix.CheckState = CheckState.Checked
        End If
    End Sub

    ''' <summary>
    ''' Removing line endings sets NONE; clicking the item off returns to Unix.
    ''' </summary>
    Private Sub NoLineEndingsClick(ByVal sender As Object, ByVal e As EventArgs)
        If Edit_Eol_remove.Checked Then
            lineEndings = LineEndingType.NONE
            Edit_Eol_unix.CheckState = CheckState.Unchecked
            Edit_Eol_win.CheckState = CheckState.Unchecked
        Else
            lineEndings = LineEndingType.UNIX
            Edit_Eol_unix.CheckState = CheckState.Checked
        End If
    End Sub

    Friend Shared showIntro As Boolean = True
    Private Shared pendingText As String = String.Empty
    Private Shared pendingCount As Integer = 0
    Friend Shared IsActivationOffline As Boolean = False
    Friend Shared storageStartbytes As Long() = Nothing
    Friend Shared bytesWrittenSaveFile As Long = 0L
    ''' <summary>
    ''' lineEndings starts at 1, the value of LineEndingType.UNIX, which is the fallback the three
    ''' handlers use.
    ''' </summary>
    Friend Shared lineEndings As Integer = 1
    Friend Shared errorReportsSent As Integer = 0
    ''' <summary>
    ''' errorTrace holds a short note of the last action or failure; click handlers and the search
    ''' code set it.
    ''' </summary>
    Friend Shared errorTrace As String = String.Empty
    Friend Shared errorPrivateString As String = String.Empty
    Friend Shared ReplaceIllegal As String = String.Empty
    Friend Shared EscapeIllegal As Boolean = False
    Friend Shared DTRDateOnly As Boolean = False
    Friend Shared DTRTimeOnly As Boolean = False
    Friend Shared DTRDateAndTime As Boolean = False
    Friend Shared DTRDateOrTime As Boolean = True
    Friend Shared DTRRemoveDate As Boolean = False
    Friend Shared DTRRemoveTime As Boolean = True
    Friend Shared extendTrial As Boolean = False
    Friend Shared IsRegistered As Boolean = False
    ''' <summary>
    ''' This is the fraction of nodes that a search covers when the program is not registered.
    ''' AddSearchItemsToList stops there, and the result header prints it as a percentage, 50 for
    ''' 0.5.
    ''' </summary>
    Friend Shared maxTrialValidationFraction As Double = 0.5
    Friend Shared MAXTRIALVALIDATIONERRORS As Integer = 1000
    Friend Shared maxTrialDays As Integer = 0
    Friend Shared IsTrialOver As Boolean = False
    Friend Shared trialComment As String = "<!--Edited With TalteNex(c)(this appears in Trial Version only)-->" & Environment.NewLine
    Friend Shared daysLeft As Integer = 0
    Friend Shared trialOfferHoursLeft As Integer = 0
    Friend Shared trialOfferStartTime As DateTime = DateTime.Now
    Friend Shared stopWatch As Stopwatch = New Stopwatch()
    Friend Shared elepasedTime As TimeSpan = Nothing
    Friend Shared trialOfferEnabled As Boolean = False
    Friend Shared MAXFILESIZE As Long = 0L
    ''' <summary>
    ''' ConvertDatesClick refuses files larger than this many bytes once the trial is over.
    ''' </summary>
    Friend Shared MAXBIGFILESIZE As Long = 0L
    Friend Shared MAXTRIALERRORS As Integer = 3
    Friend Shared HDID As String = String.Empty
    Friend Shared isSandBoxed As Boolean = False
    Friend Shared swapAll As Boolean = False
    Friend Shared startNodeKey As Integer = 0
    Friend Shared maxOuterXml As Integer = 500
    Friend Shared xpathNodeList As Boolean = False
    Friend Shared xpathTreeview As Boolean = False
    ''' <summary>
    ''' lastMatchKey and lastMatchKeyOffset track the node key and character offset of the last
    ''' match; replace-all resets both when it moves to another segment.
    ''' </summary>
    Friend Shared lastMatchKey As Integer = -1
    Friend Shared lastMatchKeyOffset As Integer = 0
    Friend Shared textReplace As Boolean = False
    Friend Shared textReplaceString As String = String.Empty
    Friend Shared textSearchString As String = String.Empty
    Friend Shared textSearchPosition As Long = 0L
    Friend Shared findContentOnly As Boolean = False
    Friend Shared textSearchCase As Boolean = True
    Friend Shared findAll As Boolean = False
    Friend Shared findAllCount As Integer = 0
    Friend Shared findAllCountOnly As Boolean = False
    Friend Shared findAllOffsets As List(Of Long) = New List(Of Long)()
    Friend Shared findReplaceText As String = String.Empty
    ''' <summary>
    ''' ReplaceOption holds a ReplaceAction value stored as an Integer.
    ''' </summary>
    Friend Shared ReplaceOption As Integer = 0
    Friend Shared textSearchPath As String = String.Empty
    Friend Shared textSearchPathNumber As Integer = 0
    ''' <summary>
    ''' A value of -1 means no path was chosen in XmlPathsClick.
    ''' </summary>
    Friend Shared textSearchPathIndex As Integer = 0
    Friend Shared textSearchResult As String = String.Empty
    Friend Shared IgnoreAttributes As Boolean = False
    Friend Shared IgnoreTagNames As Boolean = False
    ''' <summary>
    ''' maxSearchRows is the page size of the results grid and, unless only counting, the batch size
    ''' of one AddSearchItemsToList call.
    ''' </summary>
    Friend Shared maxSearchRows As Integer = 100
    Friend Shared validateNodeCount As Long = 0L
    ''' <summary>
    ''' Because this starts at the Recent folder, the first file dialog tries GetMRU() for a
    ''' directory instead.
    ''' </summary>
    Friend Shared recentDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.Recent)
    Friend Shared swapFileID As Integer = 0
    Friend Shared _DataIsDirty As Boolean = False
    Friend Shared trialReplaceCount As Integer = 0
    Friend Shared LocalAppDataFolder As String = String.Empty
    Friend Shared licenseFolder As String = String.Empty
    Friend Shared tempFolder As String = String.Empty
    Friend Shared licenseFile As String = String.Empty
    Friend Shared outputFileEncoding As String = "utf-8"
    Friend Shared InsertNewline As Boolean = True
    Friend Shared xpathTest As Boolean = False
    ''' <summary>
    ''' ConvertDatesClick adds this label to the status strip on each run and resets fragmentCounter
    ''' to 0.
    ''' </summary>
    Friend Shared fragCounter As ToolStripStatusLabel = New ToolStripStatusLabel()
    Friend Shared fragmentCounter As Integer = 0
    Friend Shared NSUri As String = String.Empty
    Friend Shared bypassUnique As Boolean = False
    Friend Shared addXMLDeclaration As Boolean = False
    Friend Shared XmlDeclarationText As String = String.Empty
    Friend Shared querySaveFile As String = String.Empty
    Friend Shared xslTransformedFile As String = String.Empty
    Friend Shared xslFile As String = String.Empty
    Friend Shared transformedFileRoot As String = String.Empty
    Friend Shared TextSearchItems As List(Of String) = New List(Of String)()
    Friend Shared TextReplaceItems As List(Of String) = New List(Of String)()
    Friend Shared queryFragmentFile As String = String.Empty
    Friend Shared queryFragmentRoot As String = String.Empty
    ''' <summary>
    ''' queryState holds a QueryStatus value; CANCEL and ERROR stop match collection in
    ''' AddSearchItemsToList.
    ''' </summary>
    Friend Shared queryState As Integer = 0
    Friend Shared killAsync As Boolean = False
    Friend Shared fatalError As Boolean = False
    Friend Shared errorMessage As String = String.Empty
    Friend Shared errorByteOffset As Long = 0L
    Friend Shared quoteChr As String = """"
    Friend Shared encNewFileutf8 As Boolean = True
    ''' <summary>
    ''' A UTF8Encoding made with the parameterless constructor emits no byte order mark.
    ''' </summary>
    Friend Shared defaultEnc As Encoding = New UTF8Encoding()
    Friend Shared OptimizeParsing As Boolean = False
    Friend Shared ProhibitDtd As Boolean = False
    Friend Shared IgnoreDtdValidate As Boolean = True
    Friend Shared ProcessInlineSchema As Boolean = False
    Friend Shared ProcessSchemaLocation As Boolean = False
    Friend Shared ProcessIdentityConstraints As Boolean = False
    Friend Shared AllowXmlAttributes As Boolean = True
    Friend Shared AllowUndeclaredEntity As Boolean = False
    Friend Shared AllowIllegalChars As Boolean = True
    Friend Shared IsValidateOnOpen As Boolean = False
    Friend Shared ProcessXmlPaths As Boolean = False
    Friend Shared ShowXmlPathTooltip As Boolean = False
    Friend Shared errorGridList As List(Of String) = New List(Of String)()
    Friend Shared dtdSubset As String = String.Empty
    Friend Shared XPathExpr As String = String.Empty
    Friend Shared segmentCount As Integer = 0
    Friend Shared hasBOM As Boolean = False
    Friend Shared segmentOneStartByte As Long = 0L
    Public Shared bufferSize As Integer = 10000
    Friend Shared storageSegments As Integer = 100000
    Friend Shared TalteNexTreeNodeHeight As Integer = 15
    Friend Shared rootNode As String = String.Empty
    Friend Shared rootNodeNamespace As String = String.Empty
    Friend Shared selectedNamespaceIndex As Integer = -1
    Friend Shared xmlfile As String = String.Empty
    Friend Shared DEChildCount As Long = 0L
    Friend Shared xmlNodeCount As Long = 0L
    Private Shared appTitle As String = "TalteNex"
    Friend Shared startElementOffset As Long = 0L
    Friend Shared queryKey As Integer = -1
    Friend Shared indexingCancelled As Boolean = False
    Friend Shared currentSegment As Integer = 0
    Friend Shared licenseType As Integer = 0
    Friend Shared fontSize As Single = 9.0F
    Friend Shared inputBoxValue As String = String.Empty
    Friend Shared xsdfile As String = ""
    Friend Shared Storage_Size As Integer = 11
    Friend Shared PathList As List(Of String()) = New List(Of String())()
    Friend Shared PathAxes As Stack(Of String) = New Stack(Of String)()
    Friend Shared WindowsVersion As String = String.Empty
    Friend Shared collapsedKey As Integer = -1

    Friend Structure XmlNodes
        Public Text As Boolean
        Public Comment As Boolean
        Public Cdata As Boolean
    End Structure

    ''' <summary>
    ''' none is -1, so the insert modes count from 0.
    ''' </summary>
    Private Enum InsertType As Integer
        none = -1
        append_child = 0
        insert_before = 1
        insert_after = 2
        insert_text = 3
        insert_attribute = 4
        insert_entity = 5
        insert_comment = 6
        insert_xmldeclaration = 7
    End Enum

    Private Enum ReplaceAction As Integer
        REPLACE = 0
        REPLACEALL = 1
        FINDNEXT = 2
        CANCEL = 3
    End Enum

    Private Delegate Function IndexFileDelegate(ByVal enc As Encoding, ByVal xmlFile As String) As Long
    Private Delegate Sub NodeCountDelegate(ByVal nodeCount As Long)
    Private Delegate Sub SearchFoundDelegate(ByVal found As Boolean)
    Private Delegate Function TextSearchDelegate(ByVal target As String, ByVal initializeSearch As Boolean, ByVal caseSensitive As Boolean) As Long
    Private Delegate Sub PositionDelegate(ByVal pos As Long)
    Private Delegate Function XPathQueryDelegate(ByVal XPathExpr As String) As Boolean
    Private Delegate Sub XPathFoundDelegate(ByVal found As Boolean)

    Private Enum LineEndingType As Integer
        WIN = 0
        UNIX = 1
        NONE = 2
    End Enum

    ''' <summary>
    ''' NONE is listed last but has the value 0, which is queryState's starting value.
    ''' </summary>
    Friend Enum QueryStatus As Integer
        INITIAL = 1
        [NEXT] = 2
        ALL = 3
        CANCEL = 4
        NONE = 0
        LOWMEMORY = 5
        [ERROR] = 6
    End Enum

    Private Enum FileOpenMode As Integer
        NONE = 0
        [NEW] = 1
        OPEN = 2
    End Enum

End Class
