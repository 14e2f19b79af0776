' Keeps a window of an XML file's segments in topList and lays the window out as rows of the xtv
' tree view. NavigateList moves the window. Going forward, it writes the segments before
' currentSegment to swap files with WriteSegmentSwapFiles and appends later ones with FetchData.
' Going backward, it swaps out later segments and puts earlier ones in front, and after each read
' it lays out rows again with LoadTree or LoadTreeReverse until the view is full. FetchData reads
' a segment from the source file the first time and from its swap file after that. The shared
' storage table holds each segment's byte offset, line count and entry count (column 4), which tie
' list positions to segments; bufferedSegments names the segments now in topList, in list order.
' The later helpers turn list positions into file-wide keys and keep bufferedElementIndex, a
' sorted map from element start keys to end keys, in step with inserts and removals.
Imports System.IO

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Shadows the form's VScroll member. NavigateList sets its Value from vScrollOffset at the end
    ''' of a move, and Home and End put it at Minimum or Maximum.
    ''' </summary>
    Private Shadows vScroll As VScrollBar
    Private ep As Boolean
    ''' <summary>
    ''' The row LoadTree laid out for queryKey. After a completed move NavigateList selects it ahead
    ''' of any other row and then sets it back to Nothing.
    ''' </summary>
    Private eq As RichTextBox
    ' The tree scroll bar's position is one value with vScrollPosition (Form1.22), to which the bar's
    ' ValueChanged handler snaps it back.
    Private Property vScrollOffset As Integer
        Get
            Return vScrollPosition
        End Get
        Set(ByVal value As Integer)
            vScrollPosition = value
        End Set
    End Property
    ''' <summary>
    ''' Set when a Home move has begun at the top of the file. A backward move then returns at once
    ''' unless the key is End, and the backward read loop does not run.
    ''' </summary>
    Private scrollToTop As Boolean
    ''' <summary>
    ''' Set once End has loaded the last segment. A forward move then only reselects _endNode, and
    ''' neither read loop runs while it is set.
    ''' </summary>
    Private scrollToEOF As Boolean
    ''' <summary>
    ''' Rows laid out by the latest LoadTree or LoadTreeReverse call. It is compared with
    ''' xtv.VisibleCount to decide whether another segment must be read.
    ''' </summary>
    Private keyCount As Integer
    ' The source reader is sourceTreeReader (Form1.6; Form1.8's FinalizeTree renews it). Before a file has been
    ' read the tree stands in: its CloseSourceFile has nothing to close, and any TreeViewEx loads
    ' a segment from the stream it is given.
    Private ReadOnly Property bufferView As TreeViewEx
        Get
            Return If(sourceTreeReader, xtv)
        End Get
    End Property
    ''' <summary>
    ''' The last row LoadTree filled. A forward move at end of file reselects it, and a backward
    ''' move with no start key begins from its linked key when its text is not blank.
    ''' </summary>
    Private _endNode As RichTextBox
    Private eo As Boolean
    Private fl As Boolean
    ''' <summary>
    ''' After a layout, holds only the key of the next entry LoadTree would have shown, and is empty
    ''' when the list ran out. It is a fallback start key for backward moves.
    ''' </summary>
    Private addNodes As New ListBox
    ''' <summary>
    ''' Sorted map from an element's file-wide start key to its end key. The shift helpers below
    ''' rebuild it after rows are inserted or removed.
    ''' </summary>
    Private bufferedElementIndex As SortedList(Of Long, Long)
    ''' <summary>
    ''' Divisor that GetEndKeyBlockAtKey applies to the key it finds.
    ''' </summary>
    Private databandSize As Integer

    ''' <summary>
    ''' Writes whole segments out of localList to their swap files and drops them from the list and
    ''' from bufferedSegments. Direction 2 takes segments above currentSegment from the list's tail,
    ''' and direction 1 takes those below it from the head. With swapAll set, every buffered segment
    ''' is written and the list is emptied. Column 4 of storage gives how many entries each segment
    ''' owns, so the entries must lie segment after segment in bufferedSegments order for the slices
    ''' to line up.
    ''' </summary>
    Friend Shared Function WriteSegmentSwapFiles(ByVal navDirection As Integer, ByVal localList As ListBox) As Integer
        Dim j As Integer
        Dim listKey As Integer = 0
        Dim segment As Integer = 0
        Dim startIndex As Integer = 0
        Dim dString As String = String.Empty
        Dim nIndex As Integer = 0
        Dim sw As StreamWriter = Nothing
        Dim dataLine As String = String.Empty

        Try
            Dim div As String
            If navDirection = 2 Then '=== Navigate Down ===
                div = String.Empty
                ' The segment numbers are copied first because bufferedSegments.Remove runs inside
                ' the loop.
                Dim arScope As Integer() = bufferedSegments.ToArray()
                For Each val As Integer In bufferedSegments
                    div &= val.ToString & ", "
                Next
                Dim segCount As Integer = 0
                listKey = 0
                segment = 0
                ' The first buffered segment (index 0) is never written unless swapAll is set,
                ' because the loop stops at index 1.
                Dim swapTo As Integer = If(swapAll, 0, 1)
                Dim lcv1 As Integer = bufferedSegments.Count - 1
                For j = lcv1 To swapTo Step -1
                    nIndex = 0
                    'Write to swapfile
                    If (arScope(j) > currentSegment OrElse swapAll) Then
                        segment = arScope(j)
                        dString = SwapFileName(segment)
                        sw = New StreamWriter(dString)

                        'If dirty, there may be added blank lines
                        'which are not accounted for with offset.
                        'These blank lines are not handled by
                        'WriteSegmentSwapFiles

                        segCount = Convert.ToInt32(storage(segment, 4))
                        listKey += segCount
                        ' startIndex counts back from the end of topList, which is the list the
                        ' callers here pass as localList. Example: segments 3, 4 and 5 hold 100,
                        ' 120 and 80 entries and currentSegment is 3. Segment 5 is written from
                        ' entries 220 to 299, then segment 4 from entries 100 to 219.
                        startIndex = topList.Items.Count - listKey
                        For k = startIndex To startIndex + segCount - 1
                            dataLine = localList.Items(k).ToString
                            If Not String.IsNullOrEmpty(DirectCast(localList.Items(k), String)) AndAlso _
                                (dataLine.Contains(ControlChars.Lf) OrElse dataLine.Contains("\")) Then
                                ' Line feeds inside an item become "\N" so each item stays on one
                                ' line of the swap file, and a backslash becomes "\B" so the
                                ' text's own "\N" is kept. ReloadSegmentSwapFile turns them back.
                                dataLine = dataLine.Replace("\", "\B").Replace(ControlChars.Lf, "\N")
                            End If
                            sw.WriteLine(dataLine)
                            nIndex += 1
                        Next
                        sw.Close()
                        bufferedSegments.Remove(segment)
                        ' Column 4 now holds the number of lines in the swap file; GetSegment,
                        ' BufferSegmentIndex and xListKey2LinkedXMLKey add these counts up.
                        storage(segment, 4) = CStr(nIndex)
                    End If

                Next
                If swapAll = False Then
                    If listKey > 0 Then

                        'resize the list
                        Dim itemCount As Integer = 0
                        startIndex = 0
                        ' Only the first Count - listKey entries are kept. In the example, entries
                        ' 0 to 99, belonging to segment 3, remain.
                        Dim objArrcnt As Integer = localList.Items.Count - listKey
                        Dim objArr(objArrcnt - startIndex - 1) As Object
                        For k = startIndex To objArrcnt - 1
                            objArr(itemCount) = localList.Items(k)
                            itemCount += 1
                        Next

                        localList.Items.Clear()
                        localList.Items.AddRange(objArr)
                        div = String.Empty
                        For Each val As Integer In bufferedSegments
                            div &= val.ToString & ", "
                        Next

                    End If
                Else
                    ' With swapAll every segment has been written, so nothing stays in the list;
                    ' the caller then reads a single segment back.
                    localList.Items.Clear()
                End If

            ElseIf navDirection = 1 Then '=== Navigate Up ===
                div = String.Empty
                Dim arScope As Integer() = bufferedSegments.ToArray()
                For Each val As Integer In bufferedSegments
                    div &= val.ToString & ", "
                Next
                listKey = 0
                segment = 0
                ' The written segments are taken off with RemoveAt(0). This matches them when the
                ' segments below currentSegment lead the list, as forward appends and backward
                ' inserts at index 0 in NavigateList keep them.
                Dim lcv As Integer = bufferedSegments.Count
                For j = 0 To lcv - 1
                    nIndex = 0
                    If (arScope(j) < currentSegment OrElse swapAll) Then
                        startIndex = listKey
                        segment = arScope(j)
                        dString = SwapFileName(segment)
                        sw = New StreamWriter(dString)
                        ' Example: segments 2, 3 and 4 hold 50, 60 and 70 entries and
                        ' currentSegment is 4. Segment 2 is written from entries 0 to 49 and
                        ' segment 3 from entries 50 to 109, and listKey ends at 110.
                        listKey += Convert.ToInt32(storage(segment, 4))

                        For k = startIndex To listKey - 1
                            dataLine = localList.Items(k).ToString
                            If Not String.IsNullOrEmpty(DirectCast(localList.Items(k), String)) AndAlso _
                                (dataLine.Contains(ControlChars.Lf) OrElse dataLine.Contains("\")) Then
                                dataLine = dataLine.Replace("\", "\B").Replace(ControlChars.Lf, "\N")
                            End If
                            sw.WriteLine(dataLine)
                            nIndex += 1
                        Next
                        sw.Close()
                        bufferedSegments.RemoveAt(0)
                        storage(segment, 4) = CStr(nIndex)
                    End If
                Next
                If swapAll = False Then
                    If listKey > 0 Then

                        'resize the list
                        Dim itemCount As Integer = 0
                        ' Entries from listKey on are kept, so in the example entries 110 to 179
                        ' become entries 0 to 69.
                        startIndex = listKey
                        Dim objArrcnt As Integer = localList.Items.Count
                        Dim objArr(objArrcnt - startIndex - 1) As Object
                        For k = startIndex To objArrcnt - 1
                            objArr(itemCount) = localList.Items(k)
                            itemCount += 1
                        Next
                        localList.Items.Clear()
                        localList.Items.AddRange(objArr)
                        div = String.Empty
                        For Each val As Integer In bufferedSegments
                            div &= val.ToString & ", "
                        Next
                    End If
                Else
                    localList.Items.Clear()
                End If

                'update start key
                startNodeKey = Math.Max(0, startNodeKey - listKey)

                ' Every kept entry moved down by listKey, so startNodeKey was lowered by the same
                ' amount (130 becomes 20 in the example, floored at 0). collapsedKey is not
                ' shifted. When it now points past the list, at an expanded element or at
                ' something other than an element, it takes startNodeKey.
                If collapsedKey > -1 Then
                    If collapsedKey >= localList.Items.Count OrElse _
                        ExpandedState(collapsedKey) OrElse _
                        getnodeType(collapsedKey) <> "Element" Then
                        collapsedKey = startNodeKey
                    End If
                End If

            End If
        Catch ex As ArgumentOutOfRangeException
            ' An entry or storage index out of range lands here. The open writer is closed, the
            ' .stb file beside xmlfile is deleted, the message is left in errorTrace, and a new
            ' ArgumentOutOfRangeException goes up.
            If sw IsNot Nothing Then sw.Close()
            errorTrace = "This file must be re-opened because its meta file (.stb) format was created with an earlier version of this product." & _
                         Environment.NewLine & " WriteSegmentSwapFiles "
            If IO.File.Exists(Form1.xmlfile & ".stb") Then
                IO.File.Delete(Form1.xmlfile & ".stb")
            End If
            Throw New ArgumentOutOfRangeException("")
        Catch ex As Exception
            ' Any other failure closes the writer and is raised again as a plain Exception
            ' carrying the same message.
            If sw IsNot Nothing Then sw.Close()
            Throw New Exception(ex.Message)
        End Try

        ' nIndex is reset for each segment visited, so the value returned is the line count of the
        ' last segment visited, or 0 when that segment was kept.
        Return nIndex

    End Function

    ''' <summary>
    ''' Appends a swapped-out segment's lines to localList, undoing the escapes
    ''' WriteSegmentSwapFiles applied. It returns the list's whole count, not the lines read, so
    ''' entries already in the list count too. A missing swap file closes the source through
    ''' bufferView, removes all swap files and returns 0. FetchData passes that 0 on, and
    ''' NavigateList reports it as a loading error.
    ''' </summary>
    Private Function ReloadSegmentSwapFile(ByVal fileName As String, ByVal localList As ListBox) As Integer
        If Not IO.File.Exists(fileName) Then
            ShowMessage("A critical swap file(" & fileName & ") has been deleted by another process.", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand)
            bufferView.CloseSourceFile()
            DeleteSwapFiles()
            Return 0
        End If
        Dim dataLine As String = String.Empty
        Using sr As New StreamReader(fileName)
            Do
                dataLine = sr.ReadLine()
                If dataLine Is Nothing Then
                    Exit Do
                End If
                If dataLine.Contains("\") Then
                    ' \N is turned back first. For an item holding a backslash followed by a line
                    ' feed, the file line is \B\N; it becomes \B plus a line feed, then a
                    ' backslash plus a line feed.
                    dataLine = dataLine.Replace("\N", vbLf).Replace("\B", "\")
                End If
                localList.Items.Add(dataLine)
            Loop
            sr.Close()
        End Using
        Return localList.Items.Count
    End Function

    ''' <summary>
    ''' Adds count entries to topList, each holding only a line break; a count of 0 or less adds
    ''' nothing.
    ''' </summary>
    Private Sub AppendBlankRows(ByVal count As Integer)
        For i As Integer = 0 To count - 1
            topList.Items.Add(Environment.NewLine)
        Next
    End Sub

    ''' <summary>
    ''' Reads segment intSegment into topList after the entries already there, and returns the count
    ''' its source reports. That is LoadBufferFromSource's count on a first read, or
    ''' ReloadSegmentSwapFile's list count when storage column 0 names a swap file. segmentIndex
    ''' matters only in direction 2, where it names the segment whose offset bounds the read. A
    ''' return of 0 means nothing came in or an index was out of range, and callers then stop
    ''' navigating.
    ''' </summary>
    Private Function FetchData(ByVal segmentIndex As Integer, ByVal intSegment As Integer, ByVal navDirection As Integer) As Integer
        Dim dataCount As Integer
        ' Taking the count before reading lets the entries the segment adds be measured and stored
        ' in column 4.
        Dim datalistKey As Integer = topList.Items.Count
        Dim startOfBlock As Long = 0
        Dim endBlock As Long = 0
        Dim lineCount As Integer = 0
        lastMatchKey = -1


        Dim dString As String = storage(intSegment, 0)
        Try
            If String.IsNullOrEmpty(dString) Then
                ' Column 1 holds a segment's byte offset. The read is bounded by this segment's
                ' offset and the next one's; for the last segment (intSegment = segmentCount) both
                ' bounds are the same offset.
                If navDirection = 1 Then
                    endBlock = Convert.ToInt64(storage(intSegment, 1))
                    If intSegment < segmentCount Then
                        startOfBlock = Convert.ToInt64(storage(intSegment + 1, 1))
                    Else
                        startOfBlock = endBlock
                    End If
                ElseIf navDirection = 2 Then
                    endBlock = Convert.ToInt64(storage(intSegment, 1))
                    ' In direction 2 the second bound comes from segmentIndex. NavigateList passes
                    ' currentSegment + 1, which gives the same range as direction 1.
                    startOfBlock = Convert.ToInt64(storage(segmentIndex, 1))
                End If
                If intSegment = 0 AndAlso intSegment < segmentCount AndAlso enc Is System.Text.Encoding.Unicode Then
                    '1st byte/character from previous segment is a duplicate
                    startOfBlock += 1
                End If
                ' Column 2 supplies the line count, and column 3 is passed as preNodeCount for
                ' every segment except segment 0, which passes 0.
                lineCount = Convert.ToInt32(storage(intSegment, 2))
                Dim preNodeCount As Integer = 0
                If intSegment > 0 Then
                    preNodeCount = Convert.ToInt32(storage(intSegment, 3))
                End If
                Form1.errorTrace &= "FetchData "
                Using fs As New FileStream(xmlfile, FileMode.Open, FileAccess.Read)
                    dataCount = bufferView.LoadBufferFromSource(enc, fs, topList, endBlock, startOfBlock, lineCount, preNodeCount)
                    fs.Close()
                    fs.Dispose()
                End Using
                If dataCount > 0 Then
                    ' Example: 300 entries before the read and 420 after give 120 for column 4.
                    datalistKey = topList.Items.Count - datalistKey
                    storage(intSegment, 4) = datalistKey.ToString
                End If
            Else
                dataCount = ReloadSegmentSwapFile(dString, topList)
            End If

            'update last status line in segment when at end to display read/resend/validated status
            If dataCount > 0 AndAlso currentSegment = segmentCount Then
                ' ProgressIndex finds the last entry that has node fields, and its e=false becomes
                ' e=true. When it returns -1 nothing changes.
                Dim lastListIndex As Integer = ProgressIndex()
                If lastListIndex >= 0 Then
                    Dim readStatusRow As String = topList.Items(lastListIndex).ToString
                    readStatusRow = readStatusRow.Replace("e=false", "e=true")
                    topList.Items(lastListIndex) = readStatusRow
                End If


            End If
        Catch ex As IndexOutOfRangeException
            ' An out-of-range storage row or list index gives 0, which callers report as a loading
            ' error.
            Return 0
        End Try
        Return dataCount
    End Function

    ''' <summary>
    ''' Moves the window of segments and lays out the view again. Direction 1 fills the view forward
    ''' from startNode, reading later segments; direction 2 puts startNode on the bottom row and
    ''' reads earlier segments. Home and End jump to the first or last segment after swapping out
    ''' all the others. A startNode of -1 takes the position from the current view. On failure the
    ''' state is appended to errorTrace and the selection and scroll bar are left alone; on success
    ''' a row is selected and the scroll bar is set to that row's file-wide position.
    ''' </summary>
    Private Sub NavigateList(ByVal navDirection As Integer, ByVal curKey As Keys, ByVal startNode As Integer)
        Try
            ' A leftover "XML is well-formed" message in the error grid is blanked, and any
            ' failure while reading the grid is ignored.
            If errorGrid.Rows.Count >= 0 AndAlso errorGrid.Rows(0).Cells(0).Value.ToString = "XML is well-formed" Then
                errorGrid.Rows(0).Cells(0).Value = ""
            End If
        Catch ex As Exception

        End Try

        ' swapAll is set only around the full swaps done for Home and End.
        swapAll = False 'used to overwrite bufferedSegments

        startNodeKey = startNode
        Dim haltNav As Boolean = False

        Dim visibleCount As Integer = xtv.VisibleCount

        Dim dataCount As Integer = 0

        ' End, when the last segment is already shown and no start key is given, leaves everything
        ' as it is.
        If curKey = Keys.End AndAlso scrollToEOF AndAlso startNodeKey = -1 Then
            Return
        ElseIf curKey = Keys.Home Then
            navDirection = 1
            scrollToEOF = False
            vScroll.Value = vScroll.Minimum
        End If

        Try
            If navDirection = 1 Then
                scrollToTop = False
                If scrollToEOF Then
                    xtv.SelectedNode = _endNode
                    Me.Cursor = Cursors.Default
                    Return
                End If

                If Not ep Then
                    collapsedKey = -1
                End If

                If curKey = Keys.Home Then
                    'if hit top of file without going back
                    'will cause read to occur
                    collapsedKey = -1
                    queryState = QueryStatus.NONE
                    scrollToTop = True
                    scrollToEOF = False
                    startNodeKey = 0

                    ep = False
                    ' A reload happens unless segment 0 alone is buffered. The full swap empties
                    ' topList, then segment 0 is read back, and a read of 0 entries ends the move.
                    If currentSegment > 0 OrElse bufferedSegments.Count > 1 Then

                        Me.Cursor = Cursors.WaitCursor
                        swapAll = True
                        WriteSegmentSwapFiles(1, topList)
                        swapAll = False
                        topList.Items.Clear()
                        bufferedSegments.Clear()
                        bufferedSegments.Add(0)
                        currentSegment = 0
                        Form1.errorTrace = "navigate1 "
                        dataCount = FetchData(currentSegment, 0, 1)
                        If dataCount = 0 Then
                            ShowMessage("Segment loading error." & If(DataIsDirty, " Save and reload the file, then try again.", ""))
                            haltNav = True
                            Me.Cursor = Cursors.Default
                            GoTo exit_sub
                        End If


                        vScroll.Value = vScroll.Minimum
                        vScrollOffset = vScroll.Minimum
                    End If

                End If

                keyCount = 0

                If startNodeKey = -1 Then
                    ' With no start key, layout begins at the row just below the top row
                    ' (GetNextVisibleNodePos), which moves the view one row forward.
                    startNodeKey = CType(xtv.Controls(GetNextVisibleNodePos()), TalteNexTreeNode).linkedXmlKey
                End If
                Dim topNodePos As Integer

                If topList.Items.Count > 0 Then
                    topNodePos = 0
                    ' While an element is collapsing, the top row's key is used as the start so
                    ' the view keeps its place.
                    If collapsedKey > -1 Then
                        startNodeKey = CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey
                        topNodePos = GetTreeViewIndexForLinkedNode(startNodeKey)
                    Else
                        topNodePos = GetTreeViewIndexForLinkedNode(startNodeKey)
                    End If
                    If topNodePos >= 0 Then
                        xtv.SelectedNode = CType(xtv.Controls(topNodePos), RichTextBox)
                    End If
                End If

                addNodes = New ListBox
                If topList.Items.Count > 0 Then
                    ' LoadTree starts from 0 rows, so keyCount becomes the number of rows laid
                    ' out.
                    keyCount = LoadTree(startNodeKey, keyCount, -1)
                End If

                ' When the buffered segments cannot fill the view and more segments follow, the
                ' segments before currentSegment are swapped out before the reads begin.
                ' WriteSegmentSwapFiles also lowers startNodeKey to match.
                If keyCount < xtv.VisibleCount AndAlso Not scrollToEOF AndAlso segmentCount > 0 AndAlso currentSegment < segmentCount Then
                    Me.Cursor = Cursors.WaitCursor
                    WriteSegmentSwapFiles(1, topList)

                End If

                ' Each pass reads one more segment and lays out the view again, until the view is
                ' full, the last segment is reached or End has been hit.
                While currentSegment < segmentCount AndAlso (Not scrollToEOF AndAlso keyCount < xtv.VisibleCount)

                    ' While an element is collapsing, reading goes on from the segment that holds
                    ' collapsedKey.
                    If collapsedKey >= 0 Then
                        currentSegment = GetSegment(collapsedKey)
                    End If
                    Dim readSegment As Integer = currentSegment


                    Dim dbgStr As String = String.Empty
                    Dim collapsedParentBuffIndex As Integer
                    ' For a collapsing element, the next segment to read is the one holding its
                    ' end tag. That number is cached in the element's entry as ets=N&
                    ' (getBufferIndexOf_collapsedParentKey) or looked up through
                    ' FindEndTagSegment. When both give -1, the element is marked expanded again
                    ' and the move ends.
                    If collapsedKey >= 0 Then
                        If (eo = False OrElse ep = False) Then
                            If segmentCount > 0 AndAlso (scrollToEOF = False AndAlso keyCount < xtv.VisibleCount) Then
                                'definately a collapsed parent
                                'look to see if parent is first node in buffer
                                collapsedParentBuffIndex = -1
                                collapsedParentBuffIndex = getBufferIndexOf_collapsedParentKey(collapsedKey)
                                If collapsedParentBuffIndex = -1 Then
                                    'if not already buffered, not started collapsing 
                                    'will fetch parent segment from file
                                    collapsedParentBuffIndex = GetCollapsedParentBufferIndex(getnodeName(collapsedKey), collapsedKey)
                                End If
                                If collapsedParentBuffIndex = -1 Then
                                    If ep Then
                                        ShowMessage("Unable to collapse.", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                                    End If
                                    SetExpandedState(collapsedKey, True)
                                    ep = False
                                    collapsedKey = -1
                                    eo = False
                                    GoTo exit_sub
                                End If
                                dbgStr = topList.Items(collapsedKey).ToString 'debug after update
                                If Not dbgStr.Contains("&ets=") Then
                                    ' The ets field is added only once, so later passes read it
                                    ' back from the entry.
                                    dbgStr &= "ets=" & collapsedParentBuffIndex.ToString & "&"
                                    topList.Items(collapsedKey) = dbgStr
                                End If
                                ' When the end-tag segment lies beyond the last buffered one,
                                ' reading jumps straight to it and the collapse goes on. Otherwise
                                ' reading goes on after it, capped at segmentCount, and
                                ' collapsedKey is cleared. Example: with segments 2 and 3 buffered
                                ' and the end tag in 6, currentSegment becomes 6.
                                If Not bufferedSegments.Contains(collapsedParentBuffIndex) AndAlso collapsedParentBuffIndex > bufferedSegments(bufferedSegments.Count - 1) Then
                                    currentSegment = collapsedParentBuffIndex
                                Else
                                    If (collapsedParentBuffIndex + 1) <= segmentCount Then
                                        currentSegment = collapsedParentBuffIndex + 1
                                    Else
                                        currentSegment = collapsedParentBuffIndex
                                    End If
                                    collapsedKey = -1
                                End If
                            Else
                                If currentSegment < segmentCount Then
                                    currentSegment += 1
                                End If
                            End If

                        Else
                            If currentSegment < segmentCount Then
                                currentSegment += 1
                            End If
                        End If
                    Else
                        If currentSegment < segmentCount Then
                            currentSegment += 1
                        End If
                    End If

                    ' A segment already in the list is not read again; Continue While tests the
                    ' loop condition anew.
                    If bufferedSegments.Contains(currentSegment) Then
                        Continue While
                    End If

                    'FindNextNonEmptyElement( to handle containers with no data (already fully displayed)
                    While NodeSegmentTest(currentSegment)
                        currentSegment += 1
                    End While


                    If Not bufferedSegments.Contains(currentSegment) Then

                        ' The segment is appended to bufferedSegments before it is read.
                        ' GetListShift records how many entries follow collapsedKey before the new
                        ' entries arrive.
                        bufferedSegments.Add(currentSegment)
                        Dim listShift As Integer = GetListShift(collapsedKey)
                        Form1.errorTrace &= "FetchData NG "
                        Form1.errorTrace = "navigate2 "
                        dataCount = FetchData(readSegment, currentSegment, 1)
                        If dataCount = 0 Then
                            ShowMessage("Segment loading error." & If(DataIsDirty, " Save and reload the file, then try again.", ""))
                            haltNav = True
                            Me.Cursor = Cursors.Default
                            GoTo exit_sub
                        End If

                        ' Home and End skip the collapse check. For any other key, a collapsing
                        ' element must still nest over the new entries (CollapseElement);
                        ' otherwise it is marked expanded again and its ets field is removed.
                        If Not curKey = Keys.Home And Not curKey = Keys.End Then
                            If Not eo AndAlso collapsedKey <> -1 Then
                                'if same segment (view resized) or if adjacent segment(segment buffered)
                                eo = CollapseElement(BufferSegmentIndex(currentSegment), listShift, False, readSegment)
                            End If

                            If Not eo AndAlso collapsedKey <> -1 Then
                                'not collapsed and not collapsing
                                SetExpandedState(collapsedKey, True)
                                ClearCollapsedFlag(collapsedKey)
                                currentSegment = readSegment
                                If ep Then
                                    'if collapse pending, reload for expand
                                    WriteSegmentSwapFiles(2, topList)
                                    ShowMessage("Unable to collapse. Reload xml file.", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Hand)

                                    addNodes.Items.Clear()
                                    addNodes.Items.Add(collapsedKey)
                                    collapsedKey = -1
                                    ep = False
                                    eo = False
                                    Exit While
                                End If
                                collapsedKey = -1
                                ep = False
                                eo = False
                            End If
                        End If

                        ' After each read all collapse state is cleared and the view is laid out
                        ' from startNodeKey afresh.
                        ep = False
                        collapsedKey = -1
                        eo = False
                        keyCount = 0
                        addNodes.Items.Clear()
                        keyCount = LoadTree(startNodeKey, keyCount, -1)
                    End If

                End While 'up

                'scroll down enough lines to view 1st line

                keyCount = 0

                Dim dbgTh As Boolean = scrollToEOF
                ' NavigateTree(0) blanks the rows that were not laid out and redraws the expand
                ' buttons; scrollToEOF keeps the value it had before the call.
                NavigateTree(0)
                scrollToEOF = dbgTh

            ElseIf navDirection = 2 Then '=== Navigate Down ===
                If scrollToTop AndAlso curKey <> Keys.End Then
                    'stops at beginning of other direction scrolling
                    'but allow for here for final amt
                    Me.Cursor = Cursors.Default
                    Return
                End If

                scrollToTop = False
                scrollToEOF = False

                If Not ep Then
                    collapsedKey = -1
                End If


                ' End swaps out every segment, reads only the last one and puts startNodeKey on
                ' its last entry. A placeholder entry sits in the emptied list during the read and
                ' is removed only when data came in.
                If curKey = Keys.End Then
                    collapsedKey = -1
                    If currentSegment < segmentCount Then
                        Me.Cursor = Cursors.WaitCursor
                        swapAll = True
                        WriteSegmentSwapFiles(2, topList)
                        swapAll = False
                        topList.Items.Clear()
                        bufferedSegments.Clear()
                        bufferedSegments.Add(segmentCount)
                        currentSegment = segmentCount
                        topList.Items.Add("xx")
                        Form1.errorTrace = "navigate3 "
                        dataCount = FetchData(currentSegment, segmentCount, 1)
                        If dataCount > 0 Then topList.Items.RemoveAt(0)
                        If dataCount = 0 Then
                            ShowMessage("Segment loading error." & If(DataIsDirty, " Save and reload the file, then try again.", ""))
                            haltNav = True
                            Me.Cursor = Cursors.Default
                            GoTo exit_sub
                        End If
                    End If
                    ' With startNodeKey on the last entry, LoadTreeReverse below shows the file's
                    ' last screenful, and the scroll bar goes to its Maximum.
                    startNodeKey = topList.Items.Count - 1
                    vScroll.Value = vScroll.Maximum
                    vScrollOffset = vScroll.Maximum
                    scrollToEOF = True
                Else
                    'scroll down
                    If startNodeKey < 0 Then
                        ' Without a start key, the last row shown (_endNode) supplies it when that
                        ' row has text. Otherwise it comes from the entry LoadTree left in
                        ' addNodes, or else the first entry is used.
                        If Not String.IsNullOrEmpty(_endNode.Text.Trim) Then
                            startNodeKey = CType(_endNode, TalteNexTreeNode).linkedXmlKey
                        ElseIf addNodes.Items.Count > 0 Then
                            startNodeKey = CInt(addNodes.Items(0))
                        Else
                            startNodeKey = 0
                        End If

                    End If
                    If topList.Items.Count > 0 Then
                        Dim scrollBarMidPos As Integer = 0
                        ' While an element is collapsing its own row is selected, otherwise the
                        ' start key's row; a position of -1 selects nothing.
                        If collapsedKey > -1 Then
                            'diff taking into account the collapsed node
                            scrollBarMidPos = Me.GetTreeViewIndexForLinkedNode(collapsedKey)
                        Else
                            scrollBarMidPos = Me.GetTreeViewIndexForLinkedNode(startNodeKey)
                        End If
                        If scrollBarMidPos >= 0 Then
                            xtv.SelectedNode = CType(xtv.Controls(scrollBarMidPos), RichTextBox)
                        End If
                    End If
                End If


                addNodes = New ListBox
                keyCount = 0
                If topList.Items.Count > 0 Then
                    ' keyCount here is the number of rows up to startNodeKey, as LoadTreeReverse
                    ' counts them.
                    keyCount = LoadTreeReverse(startNodeKey, keyCount, -1)
                End If

                ' When the view is short of a screenful, the segments after currentSegment are
                ' swapped out before earlier ones are read. PageUp does this even while
                ' scrollToEOF is set.
                If keyCount < xtv.VisibleCount AndAlso (Not scrollToEOF OrElse curKey = Keys.PageUp) AndAlso currentSegment < segmentCount Then
                    Me.Cursor = Cursors.WaitCursor
                    WriteSegmentSwapFiles(2, topList)
                End If

                ' Each pass reads the segment before the first buffered one and lays out the view
                ' again, until the view fills, segment 0 is reached, or scrollToTop or scrollToEOF
                ' is set.
                While currentSegment > 0 AndAlso (Not scrollToTop AndAlso (keyCount < xtv.VisibleCount AndAlso Not scrollToEOF))

                    Dim collapsedParentBuffIndex As Integer
                    If collapsedKey >= 0 Then
                        'if already collapsed and download not in progress (collapsedKey <> segmentCount)
                        If eo = False OrElse ep = False Then
                            'definately a collapsed parent
                            If segmentCount > 0 AndAlso (scrollToTop = False AndAlso keyCount < xtv.VisibleCount) Then

                                collapsedParentBuffIndex = -1
                                ' A collapsing element's start segment is read from its entry's
                                ' sts=N& field. Without that field the move ends, and nothing is
                                ' logged.
                                Dim upLine As String = topList.Items(collapsedKey).ToString
                                If upLine.Contains("&sts=") Then
                                    upLine = upLine.Substring(upLine.IndexOf("&sts=") + 5)
                                    upLine = upLine.Substring(0, upLine.IndexOf("&"))
                                    Dim result As Long = 0
                                    Dim parseSuccess As Boolean = Long.TryParse(upLine, result)
                                    If parseSuccess Then
                                        collapsedParentBuffIndex = CInt(result)
                                    End If
                                End If

                                If collapsedParentBuffIndex = -1 Then
                                    GoTo exit_sub
                                End If

                                ' A start segment that is not buffered is read next. If it is
                                ' already buffered, reading goes on from the segment before it and
                                ' collapsedKey is cleared.
                                If Not bufferedSegments.Contains(collapsedParentBuffIndex) Then
                                    currentSegment = collapsedParentBuffIndex
                                Else
                                    currentSegment = collapsedParentBuffIndex - 1
                                    collapsedKey = -1
                                End If
                            Else
                                currentSegment -= 1
                            End If
                        Else
                            currentSegment -= 1
                        End If
                    Else
                        currentSegment -= 1
                    End If

                    'check to see if next segment is in the buffer
                    If bufferedSegments.Contains(currentSegment) Then
                        Continue While
                    End If

                    'FindNextNonEmptyElement( to handle containers with no data (already fully displayed)
                    While NodeSegmentTest(currentSegment)
                        currentSegment -= 1
                    End While

                    'segment is not buffered, so preppend to bufferedSegments and add to topList
                    bufferedSegments.Insert(0, currentSegment)
                    ' The existing entries are held aside so the earlier segment can be read into
                    ' an emptied list and they can be appended after it. The placeholder added
                    ' before the read is dropped only when data came in.
                    Dim localTopList((topList.Items.Count) - 1) As Object
                    topList.Items.CopyTo(localTopList, 0)
                    topList.Items.Clear()
                    topList.Items.Add("xx")
                    Form1.errorTrace = "navigate4 "
                    dataCount = FetchData(currentSegment + 1, currentSegment, 2)
                    If dataCount > 0 Then topList.Items.RemoveAt(0)
                    ' Every held entry now sits after the new ones, so startNodeKey moves up by
                    ' their number. Example: 200 held entries, startNodeKey 10 and a segment of
                    ' 150 entries give 160, which is the same entry.
                    startNodeKey = topList.Items.Count + startNodeKey

                    If collapsedKey > -1 Then
                        collapsedKey = startNodeKey
                    End If
                    topList.Items.AddRange(localTopList)

                    ' The held entries are put back before the failure check, so a failed read
                    ' still leaves the old entries in the list.
                    If dataCount = 0 Then
                        ShowMessage("Segment loading error." & If(DataIsDirty, " Save and reload the file, then try again.", ""))
                        haltNav = True
                        Me.Cursor = Cursors.Default
                        GoTo exit_sub
                    End If


                    ep = False
                    collapsedKey = -1
                    eo = False
                    keyCount = 0
                    addNodes.Items.Clear()
                    keyCount = LoadTreeReverse(startNodeKey, keyCount, -1)

                End While 'down

                ' If Home was reached with too few rows, fl is set and the file has more nodes
                ' than fit, the view is rebuilt forward from the top with NavigateList(1,
                ' Keys.Home, -1) and this call ends.
                If scrollToTop AndAlso keyCount < xtv.VisibleCount AndAlso fl AndAlso totalNodeCount > xtv.VisibleCount Then
                    keyCount = 0
                    addNodes.Items.Clear()
                    NavigateList(1, Keys.Home, -1)
                    GoTo exit_sub
                End If
                keyCount = 0
                Dim dbgTh As Boolean = scrollToTop
                NavigateTree(0)
                scrollToTop = dbgTh
            End If


        Catch ioex As IndexOutOfRangeException
            ' Every failure during the move is caught and only sets haltNav; the Finally block
            ' then logs the state.
            haltNav = True
        Catch axoor As ArgumentOutOfRangeException
            haltNav = True
        Catch bmref As NullReferenceException
            haltNav = True
        Catch instEx As KeyNotFoundException
            haltNav = True
        Catch exIO As IO.IOException
            haltNav = True
        Catch ex As Exception
            haltNav = True
        Finally
            ' GoTo exit_sub inside the Try also passes through here. The exits that set haltNav
            ' are logged, while the collapse exits leave haltNav False and log nothing.
            If haltNav Then

                Dim sb As New System.Text.StringBuilder
                sb.Append("visiblecount= " & Me.xtv.VisibleCount.ToString & Environment.NewLine)
                sb.Append("navDirection= " & navDirection.ToString & Environment.NewLine)
                sb.Append("startNodeKey= " & startNodeKey.ToString & Environment.NewLine)
                sb.Append("vScroll.Value= " & vScroll.Value.ToString & Environment.NewLine)
                sb.Append("vScroll.Maximumount= " & vScroll.Maximum.ToString & Environment.NewLine)
                sb.Append("currentSegment= " & currentSegment.ToString & Environment.NewLine)
                sb.Append("bufferedSegmentsCount= " & bufferedSegments.Count.ToString & Environment.NewLine)
                sb.Append("segmentCount= " & segmentCount.ToString & Environment.NewLine)
                sb.Append("totalNodeCount= " & totalNodeCount.ToString & Environment.NewLine)
                sb.Append("topList.Items.Count= " & topList.Items.Count.ToString & Environment.NewLine)
                sb.Append("addNodes.Items.Count= " & addNodes.Items.Count.ToString & Environment.NewLine)
                sb.Append("queryKey= " & queryKey.ToString & Environment.NewLine)
                sb.Append("XPathExpr= " & XPathExpr & Environment.NewLine)
                sb.Append("nodeCounter= " & keyCount.ToString & Environment.NewLine)
                sb.Append("dataCount= " & dataCount.ToString & Environment.NewLine)
                ' The state goes into the trace that an error report carries.
                errorTrace &= sb.ToString()
            End If

        End Try

        If haltNav = False Then
            ' After a completed move, the row LoadTree laid out for queryKey (eq) is selected
            ' first. Otherwise Up selects the top row at the file top and the bottom row
            ' elsewhere, End selects the bottom row, and any other key selects the top row.
            If Not eq Is Nothing Then
                xtv.SelectedNode = eq
            ElseIf curKey = Keys.Up Then
                If scrollToTop Then
                    xtv.SelectedNode = xtv.TopNode
                Else
                    xtv.SelectedNode = xtv.BottomNode
                End If
            ElseIf curKey = Keys.End Then
                xtv.SelectedNode = xtv.BottomNode
            Else
                xtv.SelectedNode = xtv.TopNode
            End If

            ' The scroll position is the node count before the first buffered segment
            ' (CumNodeCount) plus the selected row's key in the list. Example: 1000 and key 25
            ' give 1025. A value of 1990 with Maximum 2000 and LargeChange 30 is clamped to 1971.
            vScrollOffset = CInt(If(bufferedSegments.Count > 0, CumNodeCount(bufferedSegments(0)), 0)) + If(xtv.SelectedNode Is Nothing, 0, CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
            ' The value is clamped to Maximum - LargeChange + 1, the last one the bar keeps: Mono's bar
            ' moves a higher value down when its range changes, and the ValueChanged handler's snap back never ends.
            If vScrollOffset > vScroll.Maximum - vScroll.LargeChange + 1 Then vScrollOffset = vScroll.Maximum - vScroll.LargeChange + 1
            If vScrollOffset < vScroll.Minimum Then vScrollOffset = vScroll.Minimum
            vScroll.Value = vScrollOffset

        Else
            Me.Cursor = Cursors.Default
            ' A halted move leaves the selection, the scroll bar, eq and queryKey as they were.
            GoTo exit_sub
        End If
        Me.Cursor = Cursors.Default
        ' eq and queryKey are cleared only after a move that completed.
        eq = Nothing
        queryKey = -1
exit_sub:

    End Sub

#Region " SegmentManager "

    ''' <summary>
    ''' Lays out tree rows for the entries of topList from startKey down, after the rowCount rows
    ''' already shown, until the view is full or the list ends. A collapsed element's descendants and
    ''' its end tag are passed over. The next entry to show is left in addNodes and the last row
    ''' shown in _endNode. Returns the number of rows shown. direction is the navigation direction
    ''' of the caller (-1 when none).
    ''' </summary>
    Private Function LoadTree(ByVal startKey As Integer, ByVal rowCount As Integer, ByVal direction As Integer) As Integer
        ' A negative start is read as the first entry.
        Dim key As Integer = Math.Max(0, startKey)
        Dim row As RichTextBox = Nothing
        ' A start past the end of the last segment shows the last screenful instead of nothing.
        If rowCount = 0 AndAlso key >= topList.Items.Count AndAlso topList.Items.Count > 0 AndAlso
           bufferedSegments.Count > 0 AndAlso bufferedSegments(bufferedSegments.Count - 1) >= segmentCount Then
            ' LoadTreeReverse calls LoadTree only with a key inside the list, so this hand-off
            ' does not come back here again.
            Return LoadTreeReverse(topList.Items.Count - 1, 0, direction)
        End If
        If rowCount = 0 Then
            ' Expand buttons sit after the rows in xtv.Controls; they go first so the rows keep
            ' their positions.
            RemoveIcons()
        End If
        ' Entries with no type, and end tags of collapsed elements, get no row; end tags of
        ' expanded elements do get one. textBoxCount is set to the row about to be filled before
        ' each DisplayNode call, and a Nothing result takes no row.
        While key < topList.Items.Count AndAlso rowCount < xtv.VisibleCount
            Dim nodeType As String = getnodeType(key)
            If nodeType <> String.Empty AndAlso (nodeType <> "EndElement" OrElse ExpandedState(key)) Then
                textBoxCount = rowCount
                row = DisplayNode(key)
                If row IsNot Nothing Then
                    If key = queryKey Then
                        eq = row
                    End If
                    rowCount += 1
                End If
            End If
            ' getNextNodeIndex jumps over a collapsed element's descendants and its end tag.
            key = getNextNodeIndex(getNodeCount(key), key)
        End While
        textBoxCount = rowCount
        ' ClearUnusedNodes (after a delete) blanks the rows past shownRowCount, ShowNodes' count of rows shown.
        shownRowCount = rowCount
        ' _endNode keeps its old row when nothing was laid out.
        If row IsNot Nothing Then
            _endNode = row
        End If
        addNodes.Items.Clear()
        If key < topList.Items.Count Then
            addNodes.Items.Add(key)
        End If
        Return rowCount
    End Function

    ''' <summary>
    ''' Lays out the view so that startKey is on the bottom row, with the shown entries before it
    ''' above. When fewer than a screenful come before it, the view is filled downward from the first
    ''' entry. Returns the number of rows up to startKey, which the caller compares with the visible
    ''' count to decide whether to read the previous segment; at the top of the file, where there is
    ''' none, the number of rows laid out.
    ''' </summary>
    Private Function LoadTreeReverse(ByVal startKey As Integer, ByVal rowCount As Integer, ByVal direction As Integer) As Integer
        ' Clamping to the last entry lets a start past the end show the list's tail. A negative
        ' start finds no entries, so nothing is laid out and rowCount is returned.
        Dim lastKey As Integer = Math.Min(startKey, topList.Items.Count - 1)
        Dim shown As New List(Of Integer)
        Dim key As Integer = 0
        ' The entries that would get rows, from the first up to startKey, are found with the same
        ' tests and jumps as LoadTree uses.
        While key <= lastKey
            Dim nodeType As String = getnodeType(key)
            If nodeType <> String.Empty AndAlso (nodeType <> "EndElement" OrElse ExpandedState(key)) Then
                shown.Add(key)
            End If
            key = getNextNodeIndex(getNodeCount(key), key)
        End While
        Dim visible As Integer = xtv.VisibleCount
        Dim atFileTop As Boolean = bufferedSegments.Count > 0 AndAlso bufferedSegments(0) = 0
        If shown.Count = 0 Then
            Return rowCount
        End If
        ' Layout begins a screenful before the end of the collected entries. Example: 50 entries
        ' and 20 visible rows start at shown(30), so entries 30 to 49 fill the view. With 8
        ' entries it starts at shown(0), and LoadTree goes on past startKey to fill the view.
        Dim laidOut As Integer = LoadTree(shown(Math.Max(0, shown.Count - visible)), 0, direction)
        If atFileTop Then
            Return laidOut
        End If
        ' Away from the file top, the count is the number of entries up to startKey, capped at the
        ' visible count. With 8 entries and 20 rows it returns 8, so NavigateList reads the
        ' previous segment.
        Return rowCount + Math.Min(shown.Count, visible)
    End Function

    ''' <summary>
    ''' Finishes a layout: rows past the ones shown are blanked and unlinked (key -1), the view is
    ''' moved down by offset rows when offset is above 0, and the expand buttons are redrawn.
    ''' </summary>
    Private Sub NavigateTree(ByVal offset As Integer)
        ' A positive offset lays out the view again from the row at that position in xtv.Controls,
        ' when that row is among those shown and linked to an entry.
        If offset > 0 AndAlso offset < textBoxCount AndAlso offset < xtv.Controls.Count Then
            Dim firstKey As Integer = CType(xtv.Controls(offset), TalteNexTreeNode).linkedXmlKey
            If firstKey >= 0 Then
                LoadTree(firstKey, 0, 1)
            End If
        End If
        Dim row As Integer = 0
        ' Only TalteNexTreeNode controls count as rows; expand buttons and other controls are
        ' passed over. Rows from textBoxCount on are emptied, painted white and given key -1.
        For i As Integer = 0 To xtv.Controls.Count - 1
            If TypeOf xtv.Controls(i) Is TalteNexTreeNode Then
                If row >= textBoxCount Then
                    CType(xtv.Controls(i), TalteNexTreeNode).linkedXmlKey = -1
                    xtv.Controls(i).Text = ""
                    xtv.Controls(i).BackColor = Color.White
                End If
                row += 1
            End If
        Next
        AddExpandButtons()
    End Sub

    ''' <summary>
    ''' Gives the next entry to visit after key (whose level is given): the following entry, or for
    ''' a collapsed element the entry after its end tag, so its descendants are not shown. Blank
    ''' entries (level -1) are passed over while looking for the end.
    ''' </summary>
    Private Function getNextNodeIndex(ByVal level As Integer, ByVal key As Integer) As Integer
        Dim nextIndex As Integer = key + 1
        ' Example: a collapsed element at key 10 on level 2, with keys 11 to 14 on level 3 and its
        ' end tag at key 15 on level 2, gives 16. When the first entry back on level 2 is not an
        ' end tag, that entry is returned. Running off the list returns the list count.
        If level >= 0 AndAlso getnodeType(key) = "Element" AndAlso Not ExpandedState(key) Then
            While nextIndex < topList.Items.Count
                Dim nextLevel As Integer = getNodeCount(nextIndex)
                If nextLevel <> -1 AndAlso nextLevel <= level Then
                    If nextLevel = level AndAlso getnodeType(nextIndex) = "EndElement" Then
                        nextIndex += 1
                    End If
                    Exit While
                End If
                nextIndex += 1
            End While
        End If
        Return nextIndex
    End Function

    ''' <summary>
    ''' Position in xtv.Controls of the row one line below the top row, or of the top row when it is
    ''' the only one shown.
    ''' </summary>
    Private Function GetNextVisibleNodePos() As Integer
        Dim firstRow As Integer = -1
        ' Rows with empty text are left out; when no row has text, 0 is returned.
        For i As Integer = 0 To xtv.Controls.Count - 1
            If TypeOf xtv.Controls(i) Is TalteNexTreeNode AndAlso xtv.Controls(i).Text <> String.Empty Then
                If firstRow >= 0 Then
                    Return i
                End If
                firstRow = i
            End If
        Next
        Return Math.Max(0, firstRow)
    End Function

    ''' <summary>
    ''' Number of list entries after key, taken before a segment is appended, so the entries that
    ''' came before the new segment can be told from those it brought.
    ''' </summary>
    Private Function GetListShift(ByVal key As Integer) As Integer
        If key < 0 Then
            Return 0
        End If
        ' Example: key 40 in a list of 100 entries gives 59. A negative key, meaning no collapsing
        ' element, gives 0.
        Return Math.Max(0, topList.Items.Count - (key + 1))
    End Function

    ''' <summary>
    ''' Checks, once a segment has been read for the collapsed element (collapsedKey), that the
    ''' list still nests under it: the first entry after it that is back at its level must be its
    ''' end tag. The end tag may also lie in a later segment, in which case the element simply goes
    ''' on. A list that does not nest returns False and the caller expands the element again. The
    ''' whole list after the element is checked, so where the new segment starts (segmentStart),
    ''' how many entries came before it (listShift) and which segment was current (readSegment)
    ''' do not change the result. When keepState is False the element is marked collapsed.
    ''' </summary>
    Private Function CollapseElement(ByVal segmentStart As Integer, ByVal listShift As Integer, ByVal keepState As Boolean, ByVal readSegment As Integer) As Boolean
        ' A key outside the list, or one not on an element, fails at once.
        If collapsedKey < 0 OrElse collapsedKey >= topList.Items.Count OrElse getnodeType(collapsedKey) <> "Element" Then
            Return False
        End If
        Dim level As Integer = getNodeCount(collapsedKey)
        ' Blank entries (level -1) and deeper entries are passed over, and the first entry back at
        ' the element's level or above decides. Example: element at key 5 on level 1 with deeper
        ' entries up to key 30. An EndElement on level 1 at key 31 passes; a level-0 entry, or a
        ' level-1 Element, at key 31 fails.
        For i As Integer = collapsedKey + 1 To topList.Items.Count - 1
            Dim entryLevel As Integer = getNodeCount(i)
            If entryLevel <> -1 AndAlso entryLevel <= level Then
                If entryLevel < level OrElse getnodeType(i) <> "EndElement" Then
                    Return False
                End If
                Exit For
            End If
        Next
        ' Reaching the end of the list without such an entry also passes.
        If Not keepState Then
            SetExpandedState(collapsedKey, False)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Index of the last entry of topList that carries node fields, or -1 when there is none.
    ''' </summary>
    Private Function ProgressIndex() As Integer
        Dim i As Integer = topList.Items.Count - 1
        ' An empty list gives -1 at once.
        While i >= 0 AndAlso Not topList.Items(i).ToString.Contains("&v=")
            i -= 1
        End While
        Return i
    End Function



    ''' <summary>
    ''' Adds up column 4 of the buffered segments that come before segment, giving the list position
    ''' of its first entry. Example: segments 3, 4 and 5 with 100, 120 and 80 entries give 220 for
    ''' segment 5. A segment not in bufferedSegments gives the whole count, 300 here.
    ''' </summary>
    Friend Shared Function BufferSegmentIndex(ByVal segment As Integer) As Integer
        Dim idx As Integer = 0
        For i = 0 To bufferedSegments.Count - 1

            Dim readSegment As Integer = CInt(bufferedSegments(i))
            If readSegment = segment Then Exit For
            idx += Convert.ToInt32(storage(readSegment, 4))

        Next
        Return idx

    End Function

    ''' <summary>
    ''' Finds the buffered segment holding list position value by adding up column 4 in buffered
    ''' order. With the counts above, 150 gives segment 4, because 100 is not past 150 and 220 is. A
    ''' position past all of them gives the last buffered segment, and an empty bufferedSegments
    ''' gives -1.
    ''' </summary>
    Private Function GetSegment(ByVal value As Integer) As Integer
        Dim bytecnt As Long = 0
        Dim segment As Integer = -1
        For i As Integer = 0 To bufferedSegments.Count - 1
            segment = CInt(bufferedSegments(i))
            bytecnt += Convert.ToInt64(storage(segment, 4))
            If bytecnt > value Then

                Exit For
            End If

        Next
        Return segment

    End Function

#Region " Arraylist Compressors "

    ''' <summary>
    ''' Generate array of integers from a comma delimited string</summary>
    Private Function IntegerDelimList2Array(ByVal data As String, ByVal doSort As Boolean) As Integer()
        ' Empty pieces from doubled or trailing commas are dropped, and Integer.Parse accepts
        ' spaces around a number. So "3, ,1," gives 3 and 1, or 1 and 3 when doSort is set. Any
        ' other non-number throws FormatException, and an empty string gives an empty array.
        Dim stringArray As String() = data.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        Dim size As Integer = stringArray.Length
        Dim intArray(size - 1) As Integer
        For i As Integer = 0 To size - 1
            intArray(i) = Integer.Parse(stringArray(i))
        Next
        If doSort Then Array.Sort(intArray)
        Return intArray
    End Function

    Private Sub ClearCollapsedFlag(ByVal intpos As Integer)
        ' The entry edited is the one at collapsedKey, which is what NavigateList passes as
        ' intpos.
        If intpos < 0 OrElse intpos > topList.Items.Count Then Return

        Dim line As String = topList.Items(collapsedKey).ToString
        If line.Contains("&ets=") Then
            ' The cut starts after the & that precedes ets and runs through the next &, so that
            ' leading & stays. Example: "a=1&ets=7&b=2&" becomes "a=1&b=2&".
            Dim subLine As String = line.Substring(line.IndexOf("&ets=") + 1)
            subLine = subLine.Substring(0, subLine.IndexOf("&") + 1)
            line = line.Replace(subLine, String.Empty)
            topList.Items(collapsedKey) = line
        End If

    End Sub

    ''' <summary>
    ''' Keeps bufferedElementIndex in step after entries are removed. Pairs whose start key is in
    ''' the range threshold to eob are dropped, and pairs starting after eob have both start and end
    ''' lowered by shiftBy. Pairs starting before threshold stay unchanged, even when their end lies
    ''' in the range. Example: (5,8), (10,20) and (30,35) with threshold 10, eob 20 and shiftBy 11
    ''' become (5,8) and (19,24).
    ''' </summary>
    Private Sub shift_minusBI_updateEndRowForRemovedElement(ByVal threshold As Long, ByVal eob As Long, ByVal shiftBy As Long)
        Dim sl As New SortedList(Of Long, Long)
        Try
            ' An empty range or a shift of 0 or less changes nothing.
            If threshold > eob OrElse shiftBy <= 0 Then Return
            Dim cnt As Integer = Me.bufferedElementIndex.Count - 1
            Dim lcv As Integer = 0
            For lcv = cnt To 0 Step -1
                If bufferedElementIndex.Keys(lcv) < threshold OrElse bufferedElementIndex.Keys(lcv) > eob Then

                    If bufferedElementIndex.Keys(lcv) > threshold Then
                        Dim k1 As Long = CLng(bufferedElementIndex.Keys(lcv) - shiftBy)
                        Dim k2 As Long = CLng(bufferedElementIndex.Values(lcv) - shiftBy)
                        sl.Add(k1, k2)
                    Else
                        sl.Add(bufferedElementIndex.Keys(lcv), bufferedElementIndex.Values(lcv))
                    End If

                End If
            Next lcv
            ' The map is rebuilt from the copy only after every pair has been handled; a failure
            ' while building the copy leaves the map unchanged, and failures are not reported.
            bufferedElementIndex.Clear()
            cnt = sl.Count
            lcv = 0
            For lcv = 0 To cnt - 1
                bufferedElementIndex.Add(sl.Keys(lcv), sl.Values(lcv))
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Drops the pair that starts at the file-wide key of list position listkey, with icnt passed
    ''' as the segment. A key with no pair changes nothing.
    ''' </summary>
    Private Sub removeFromBufferedElementIndex(ByVal listkey As Long, ByVal icnt As Integer)
        Dim startkey As Long = xListKey2LinkedXMLKey(listkey, icnt)
        Try
            bufferedElementIndex.Remove(startkey)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Keeps bufferedElementIndex in step after an insert at threshold. Pairs starting at or after
    ''' threshold move by shiftVal at both ends, a pair ending exactly at threshold has only its end
    ''' moved, and the rest stay. Example: (5,10) and (10,20) with threshold 10 and shiftVal 3
    ''' become (5,13) and (13,23).
    ''' </summary>
    Private Sub shift_plusBI_updateStartRowKeyForInsertedElement(ByVal threshold As Long, ByVal shiftVal As Long)
        Dim sl As New SortedList(Of Long, Long)

        Try
            Dim i As Integer = 0
            Dim lastkey As Integer = bufferedElementIndex.Count - 1
            i = 0
            For i = lastkey To 0 Step -1
                If bufferedElementIndex.Keys(i) >= threshold Then
                    Dim k1 As Long = bufferedElementIndex.Keys(i)
                    Dim k2 As Long = bufferedElementIndex.Values(i)
                    k1 += shiftVal
                    k2 += shiftVal
                    sl.Add(k1, k2)
                ElseIf bufferedElementIndex.Values(i) = threshold Then
                    Dim k1 As Long = bufferedElementIndex.Keys(i)
                    Dim k2 As Long = bufferedElementIndex.Values(i)
                    k2 += shiftVal
                    sl.Add(k1, k2)
                Else
                    sl.Add(bufferedElementIndex.Keys(i), bufferedElementIndex.Values(i))
                End If
            Next
            ' Failures are not reported; one while building the copy leaves the map unchanged.
            bufferedElementIndex.Clear()
            lastkey = sl.Count
            i = 0
            For i = 0 To lastkey - 1
                bufferedElementIndex.Add(sl.Keys(i), sl.Values(i))
            Next

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Finds the pair whose range holds listkey, then follows pairs that start no more than one key
    ''' after the previous end, so touching or overlapping ranges count as one block. The key after
    ''' the block's end, capped at totalNodeCount, is divided by databandSize with integer division,
    ''' so databandSize must be above 0 whenever a pair matches. Example: (10,20), (21,30) and
    ''' (40,50) with listkey 15 and databandSize 10 give 31, then 3. With no pair holding listkey
    ''' the result is -1.
    ''' </summary>
    Private Function GetEndKeyBlockAtKey(ByVal listkey As Integer) As Integer
        Dim linkedXmlKey As Long = -1
        Dim match As Boolean = False
        Dim i As Integer = 0
        Dim cnt As Integer = bufferedElementIndex.Count
        For i = 0 To cnt - 1
            If listkey >= bufferedElementIndex.Keys(i) AndAlso listkey <= bufferedElementIndex.Values(i) Then
                match = True
                Exit For
            End If
        Next
        If match Then
            Dim xmlKey As Long = bufferedElementIndex.Values(i)
            i += 1
            While i < cnt
                If bufferedElementIndex.Keys(i) - xmlKey > 1 Then
                    Exit While
                Else
                    xmlKey = bufferedElementIndex.Values(i)
                    i += 1
                End If
            End While
            linkedXmlKey = xmlKey + 1
            If linkedXmlKey > totalNodeCount Then
                linkedXmlKey = totalNodeCount
            End If
        End If
        If linkedXmlKey >= 0 Then linkedXmlKey = CInt(linkedXmlKey \ databandSize)
        Return CInt(linkedXmlKey)
    End Function

    ''' <summary>
    ''' Stores the file-wide keys of a start and an end list position as a pair, each found with the
    ''' segment that holds it. A start key already in the map makes SortedList.Add throw; that is
    ''' ignored, so the first pair stays.
    ''' </summary>
    Private Sub addBufferedElementIndex(ByVal listkeyStart As Integer, ByVal listkeyEnd As Integer)
        Try
            bufferedElementIndex.Add(xListKey2LinkedXMLKey(listkeyStart, GetSegment(listkeyStart)), xListKey2LinkedXMLKey(listkeyEnd, GetSegment(listkeyEnd)))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Turns list position listkey in segment intSegment into a file-wide key. The entries of the
    ''' buffered segments before it are taken off, then column 4 of every segment before intSegment
    ''' is added, less column 8 where that is set. Example: segments 3 and 4 buffered with 100 and
    ''' 120 entries, segments 0 to 3 with 100 each, and listkey 130 in segment 4 give 30 + 400 =
    ''' 430. A failure, such as a column that does not convert, gives -1.
    ''' </summary>
    Private Function xListKey2LinkedXMLKey(ByVal listkey As Long, ByVal intSegment As Integer) As Long
        Dim linkedXmlKey As Long = -1
        Try
            Dim bIndex As Integer = BufferSegmentIndex(intSegment)
            ' A position before the segment's first entry is used as it stands.
            If bIndex <= listkey Then
                listkey -= bIndex
            End If
            Dim x_2linkedKey As Long = 0
            For i = 0 To intSegment - 1
                x_2linkedKey += Convert.ToInt32(storage(i, 4))
                If Not String.IsNullOrEmpty(storage(i, 8)) Then
                    x_2linkedKey -= Convert.ToInt32(storage(i, 8))
                End If
            Next
            linkedXmlKey = x_2linkedKey + listkey
        Catch ex As Exception
        End Try
        Return linkedXmlKey
    End Function


    ''' <summary>
    ''' Reads the segment number cached in entry nIndex as &amp;ets=N&amp;, the field NavigateList
    ''' adds; "…&amp;ets=6&amp;…" gives 6. No field, or a value that is not a number, gives -1, and
    ''' the field must be followed by an &amp;.
    ''' </summary>
    Private Function getBufferIndexOf_collapsedParentKey(ByVal nIndex As Integer) As Integer
        Dim pk As Integer = -1
        'get collapsedParentNodeKey sqlKey
        Dim ln As String = topList.Items(nIndex).ToString
        If ln.Contains("&ets=") Then
            ln = ln.Substring(ln.IndexOf("&ets=") + 5)
            ln = ln.Substring(0, ln.IndexOf("&"))
            Dim result As Long = 0
            Dim parseSuccess As Boolean = Long.TryParse(ln, result)
            If parseSuccess Then
                pk = CInt(result)
            End If
        End If
        Return pk
    End Function

    ''' <summary>
    ''' Searches for the end tag of element sName starting from the buffered segment that holds list
    ''' position nIndex, through FindEndTagSegment; NavigateList treats -1 as not found.
    ''' </summary>
    Private Function GetCollapsedParentBufferIndex(ByVal sName As String, ByVal nIndex As Integer) As Integer
        'get collapsedParentNodeKey if not already buffered
        Return FindEndTagSegment(sName, GetSegment(nIndex))

    End Function

#End Region

#End Region

End Class
