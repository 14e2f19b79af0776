' Resets the form for a new document, detects a file's text encoding from its first bytes, takes
' the namespace prefix out of an XPath expression, and runs XPath queries against the XML file on
' disk. A query passes from the dialog to FormatTree, which runs ProcessQuery on a thread-pool
' thread and polls it from the UI thread every 100 ms. killAsync is shared across threads: a
' 10-second timer raises it when perfTimer reports little memory, ProcessQuery raises it on
' OutOfMemoryException, and FormatTree then stops waiting and tries to recover. Matches go either
' to errorGridList as text lines or, through a walk of the whole document, into
' CurrentXpathNoIndex as item keys that DisplayXPathResults turns into errorGrid rows. Scroll and
' collapse helpers work on segments buffered in topList, whose item counts sit in storage column
' 4.
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Threading
Imports System.Security.Permissions
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.ComponentModel
Imports System.Resources
Imports System.Text


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Set while an XPath query runs.
    Private xpathRunning As Boolean
    ' State that initAll resets for a new document.
    Private searchDirection As Integer
    ''' <summary>
    ''' topView starts True and bottomView False, matching what initAll sets; the scroll code
    ''' recomputes both, topView only for segment 0 at position 0, bottomView only in the last
    ''' segment near the end.
    ''' </summary>
    Private bottomView As Boolean
    Private topView As Boolean = True
    Private selectionMode As Integer
    Private allowWrites As Boolean = True
    Private leftClicked As Boolean
    Private rightClicked As Boolean
    ''' <summary>
    ''' leftRightLocation, leftRightButtonNodeKey and selectedLeftRightKey all start at -1, here and
    ''' again in initAll.
    ''' </summary>
    Private leftRightLocation As Integer = -1
    Private postQueryView As Boolean
    Private hideNSNodes As Boolean
    Private leftRightButtonNodeKey As Integer = -1
    Private leftRightSelectedCount As Integer
    Private selectedLeftRightKey As Integer = -1
    Private errorVisible As Integer
    Private replaceCount As Integer
    Private bufferManualEdit As Boolean
    ''' <summary>
    ''' litems is created once with the form and only emptied by initAll, never replaced.
    ''' </summary>
    Private litems As New List(Of String)
    Private letter As Boolean
    Private visibleSetStartIndex As Integer

#Region "Methods - initialization"
    ''' <summary>
    ''' Returns the form to a no-document state: counters and byte offsets to zero, keys to -1,
    ''' search, replace and query state emptied, status bar and error grid blanked, and the list box
    ''' and source reader replaced with new instances.
    ''' </summary>
    Private Sub initAll()
        ' The old list box is emptied before a new one takes its place below.
        If topList IsNot Nothing Then
            topList.Items.Clear()
        End If

        ToolTip1.RemoveAll()
        queryState = QueryStatus.NONE
        rootNode = String.Empty
        rootNodeNamespace = String.Empty
        selectedNamespaceIndex = -1
        swapFileID = 0
        searchDirection = 0
        killAsync = False
        xpathRunning = False
        fatalError = False
        ' A new ListBox replaces the old one, so any reference still held to the previous instance
        ' sees only an empty list.
        topList = New ListBox()
        xtv.Controls.Clear()
        ' The previous reader's source file is closed before the reader is replaced, so its file
        ' handle does not stay open with the discarded object.
        If sourceTreeReader IsNot Nothing Then sourceTreeReader.CloseSourceFile()
        sourceTreeReader = New TreeViewEx()
        sourceRead = False
        currentSegment = 0
        segmentCount = 0
        bottomView = False
        topView = True
        docElemTreeNode = Nothing
        totalNodeCount = 0
        segmentOneStartByte = 0
        selectionMode = 0
        statusStrip1.Items("Filename").Text = ""
        statusStrip1.Items("Filename").ToolTipText = ""
        statusStrip1.Items("Filesize").Text = ""
        statusStrip1.Items("Nodes").Text = "      "
        statusStrip1.Items("EncodingName").Text = "           "
        statusStrip1.Items("LoadingIndicator").Text = ""
        statusStrip1.Items("Deleted").Text = String.Empty
        errorGrid.Rows.Clear()
        validateNodeCount = 0
        errorGrid.Columns(0).HeaderText = "Messages"
        ' Two empty rows are put back after clearing; FormatTree writes its "Searching..." note
        ' into row 0, cell 0, which therefore has to exist.
        errorGrid.Rows.Add("")
        errorGrid.Rows.Add("")
        gbx.Controls.Clear()
        allowWrites = True
        leftClicked = False
        rightClicked = False
        leftRightLocation = -1
        resetSelectionState()
        textSearchPosition = -1
        enc = Nothing
        If bufferedSegments IsNot Nothing Then
            bufferedSegments.Clear()
        End If
        ' bufferedSegments is emptied and then replaced, so no segment counts as buffered for the
        ' new document.
        bufferedSegments = New List(Of Integer)()
        swapAll = False
        collapsedKey = -1
        startNodeKey = 0
        postQueryView = True
        hideNSNodes = False
        NameSpaceURIs = Nothing
        ' Both search buttons go back to the plain control color; FormatTree paints the find
        ' button blue while XPath results are shown.
        FindTexttoolStripButton.BackColor = Color.FromKnownColor(System.Drawing.KnownColor.Control)
        findStripButton.BackColor = Color.FromKnownColor(System.Drawing.KnownColor.Control)
        transformedFileRoot = String.Empty
        DEChildCount = 0
        NSUri = String.Empty
        leftRightButtonNodeKey = -1
        leftRightSelectedCount = 0
        selectedLeftRightKey = -1
        errorVisible = 0
        fatalXmlException = Nothing
        dtdSubset = String.Empty
        trialReplaceCount = 0
        findAll = False
        findAllCountOnly = False
        findAllOffsets = New List(Of Long)()
        findAllCount = 0
        PathList.Clear()
        findContentOnly = False
        findReplaceText = String.Empty
        replaceCount = 0
        ReplaceOption = ReplaceAction.REPLACE
        bufferManualEdit = False
        textSearchPath = String.Empty
        textSearchPathNumber = 0
        textSearchPathIndex = 0
        litems.Clear()
        storageStartbytes = Nothing
        bytesWrittenSaveFile = 0
        letter = False
        bufferSize = 10000
        errorByteOffset = 0
        visibleSetStartIndex = 0
        XmlDeclarationText = String.Empty
    End Sub


    ''' <summary>
    ''' No node is selected any more: the node panel shows none and holds no pending edit.
    ''' </summary>
    Private Sub resetSelectionState()
        currentVisibleNode = Nothing
        containsEditedData = False
    End Sub

#End Region

#Region "Methods-Scroll and Buffer"
    ' Kept out of the build: nothing calls this code, and it needs fields and helpers of another layout (README, "Kept out of the build").
#If False Then
    ''' <summary>
    ''' Maps a scroll position to a segment, swaps that segment into topList when it is not already
    ''' buffered, finds the item's offset in the list, sets topView and bottomView, and selects the
    ''' item in the list and the tree.
    ''' </summary>
    Private Sub scrolltopbuffer(ByVal pos As Integer)
        ' Within one large scroll step of the end, counted in sets of setSize items, the position
        ' is pushed forward by LargeChange; the next test pulls anything past totalNodeCount back.
        If (pos > 0) AndAlso ((totalNodeCount \ setSize) - pos < ScrollBar1.LargeChange) Then
            pos = pos + ScrollBar1.LargeChange
        End If
        If pos > totalNodeCount Then
            pos = CInt(totalNodeCount - ScrollBar1.LargeChange)
        End If

        Dim scrollSegment As Integer = 0
        Dim extraNodes As Integer
        extraNodes = getSegmentNumberForItem(scrollSegment, pos)

        ' While the source is still being read, a request for the last or a later segment falls
        ' back one segment.
        If (Not sourceRead) AndAlso (scrollSegment >= segmentCount - 1) Then
            scrollSegment = scrollSegment - 1
        End If
        If scrollSegment > segmentCount Then scrollSegment = segmentCount
        Me.Cursor = Cursors.WaitCursor


        ' activate the intended segment into topList 
        Dim nodesRead As Integer = 0

        currentSegment = scrollSegment
        ' A segment not yet buffered replaces everything in topList: the current contents are
        ' written to the swap files first, with swapAll set only for that write, and the buffer
        ' list is reset to hold just the new segment.
        If Not bufferedSegments.Contains(scrollSegment) Then
            swapAll = True
            ' save current segment before overwriting it
            WriteSegmentSwapFiles(1, topList)
            swapAll = False

            ' now do the swapin of the intended segment
            currentSegment = scrollSegment
            bufferedSegments.Clear()
            bufferedSegments.Add(currentSegment)

            topList.Items.Clear()
            ' A placeholder item sits in the list during the load and is removed once at least one
            ' node has been read; with none read, a message is shown and the cursor restored
            ' before leaving.
            topList.Items.Add("xx")
            errorTrace = "scrolldrag "
            nodesRead = SegmentToTopView(currentSegment, currentSegment, 1)
            If nodesRead > 0 Then
                topList.Items.RemoveAt(0)
            End If
            If nodesRead = 0 Then
                MessageBoxEx("Segment loading error.")
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

        ElseIf bufferedSegments.Count > 1 Then
            If currentSegment <> bufferedSegments.Item(0) Then
                ' not the first cached segment, get extra nodes to skip
                Dim extraSegmentNodes = 0
                For k As Integer = 0 To bufferedSegments.Count - 1
                    If bufferedSegments.Item(k) = currentSegment Then
                        Exit For
                    End If
                    extraSegmentNodes = extraSegmentNodes + Convert.ToInt32(storage(bufferedSegments.Item(k), 4))
                Next

                extraNodes = extraNodes + extraSegmentNodes
            End If
        End If

        ' if item is > items in topList, make it last topList item
        If extraNodes >= topList.Items.Count Then
            extraNodes = topList.Items.Count - 1
        ElseIf extraNodes < 0 Then
            extraNodes = 0
        End If

        ' bottomView needs the last segment and a position within one large scroll step of the
        ' end; topView needs segment 0 at position 0. The view decides whether the item is
        ' selected as if by End or by Down.
        If (currentSegment = segmentCount) And (totalNodeCount \ setSize) - pos <= ScrollBar1.LargeChange Then
            bottomView = True
        Else
            bottomView = False
        End If
        If (currentSegment = 0) And pos = 0 Then

            topView = True
        Else
            topView = False
        End If
        If bottomView Then
            SelectItemInList(2, Keys.End, extraNodes)
        Else
            SelectItemInList(1, Keys.Down, extraNodes)
        End If

        ' now select node and highlight node in tree view
        Dim j = adjustNodeKeyfromVisibleItems(extraNodes)
        If j > 0 Then
            xtv.SelectedNode = CType(xtv.Controls(j), TalteNexTreeNode)
            xtv.SelectedNode.BackColor = Color.LightSkyBlue
        End If
        ScrollBar1_Scroll(Nothing, Nothing)
        Me.Cursor = Cursors.Default
        If textQuery IsNot Nothing Then
            textQuery.IsEOF = False
        End If
    End Sub

    ''' <summary>
    ''' Collapses the ancestor chain of an item: the item getNextHigher returns for the parent level
    ''' is collapsed in the list and the tree, and the same is repeated from that item until level
    ''' 1. Returns False for an index outside topList or when the item found is not at the parent
    ''' level; an item at level 1 returns True with nothing changed.
    ''' </summary>
    Private Function collapseNode(ByVal itemNum As Integer) As Boolean

        If (itemNum < 0) OrElse (itemNum >= topList.Items.Count) Then Return False

        ' collapse children of parent
        ' parent must be first level of children

        Dim lResult As Boolean = False
        Dim parentLevel As Integer = getnodeLevel(itemNum) - 1
        If parentLevel = 0 Then
            Return True
        End If

        ' if parent is not first child of this node, then error - balnced structure is required
        ' therefore if node at parent level is not first paren, then node does not get collapsed - return false
        Dim parentIndex As Integer = getNextHigher(parentLevel, itemNum)

        If (parentIndex >= 0) Then
            If (getnodeLevel(parentIndex) = parentLevel) Then
                CollapseSegment(parentIndex, True)
                lResult = True
                collapseTreeViewNode(parentIndex, True)
                If parentLevel > 1 Then
                    parentLevel -= 1
                    collapseNode(parentIndex)
                End If
            End If
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' Walks forward from the item after itemNum and collapses every EndElement item at the parent
    ''' level; the walk stops at the first item on level 1 or at the end of the list.
    ''' </summary>
    Private Sub collapseChildren(ByVal itemNum As Integer)
        Dim parentLevel = getnodeLevel(itemNum) - 1
        itemNum = itemNum + 1
        While (itemNum < topList.Items.Count)
            If (getnodeType(itemNum) = "EndElement") AndAlso (getnodeLevel(itemNum) = parentLevel) Then
                CollapseSegment(itemNum, True)
            End If
            If getnodeLevel(itemNum) = 1 Then Exit While ' stop if get order > root node- this is error condition
            itemNum = itemNum + 1
        End While
    End Sub
    ''' <summary>
    ''' Returns the next sibling of an item, or failing that the next qualifying item at its
    ''' parent's level; when both give an index outside topList, the item itself is the result.
    ''' </summary>
    Private Function getNextLocalElement(itemNum As Integer) As Integer
        Dim saveItemNum = itemNum
        itemNum = getNextLocalSibling(saveItemNum)

        If itemNum >= topList.Items.Count Then
            itemNum = getNextLocalSiblingParent(saveItemNum)
        End If
        If (itemNum < 0) OrElse (itemNum >= topList.Items.Count) Then
            itemNum = saveItemNum
        End If
        Return itemNum
    End Function
    ''' <summary>
    ''' Level-1 items return themselves; others return what getNextLower finds for the parent level,
    ''' which may lie outside topList.
    ''' </summary>
    Private Function getNextLocalSibling(itemNum As Integer) As Integer
        Dim nodeLevel As Integer = getnodeLevel(itemNum)
        If nodeLevel = 1 Then
            Return itemNum
        End If

        Dim parentLevel = nodeLevel - 1
        itemNum = getNextLower(parentLevel, itemNum)

        Return itemNum
    End Function
    ''' <summary>
    ''' Finds an item at the parent level through getNextHigher and accepts it when it is expanded
    ''' or the parent level is 1; otherwise it repeats from the item found, climbing one level each
    ''' time. Index 0 and indexes past the list are returned as they are.
    ''' </summary>
    Private Function getNextLocalSiblingParent(itemNum As Integer) As Integer
        Dim nodeLevel As Integer = getnodeLevel(itemNum)
        If nodeLevel = 1 Then
            Return itemNum
        End If

        Dim parentLevel = nodeLevel - 1
        itemNum = getNextHigher(parentLevel, itemNum)

        If itemNum > 0 And itemNum < topList.Items.Count Then
            If ExpandedState(itemNum) OrElse parentLevel = 1 Then
                Return itemNum
            End If
            ' try again
            itemNum = getNextLocalSiblingParent(itemNum)
        End If
        Return itemNum
    End Function

#End If
    ''' <summary>
    ''' Returns True when the segment's item count in storage column 4 equals its column-8 value, an
    ''' empty column 8 counting as -1. Any conversion failure or bad segment number is swallowed and
    ''' gives False. The local segmentCount hides the form field of the same name, which this method
    ''' leaves alone.
    ''' </summary>
    Private Function NodeSegmentTest(ByVal segmentNumber As Integer) As Boolean
        Dim result As Boolean = False
        Dim startLevel = -1
        Dim segmentCount = 0
        Try
            segmentCount = Convert.ToInt32(storage(segmentNumber, 4))
            If Not String.IsNullOrEmpty(storage(segmentNumber, 8)) Then startLevel = Convert.ToInt32(storage(segmentNumber, 8))
            result = (segmentCount = startLevel)
        Catch
        End Try
        Return result
    End Function


#End Region


    ' Kept out of the build: nothing calls this code, and it needs fields and helpers of another layout (README, "Kept out of the build").
#If False Then
#Region "Methods-Search"
    ''' <summary>
    ''' Counts the items of all segments before currentSegment, each as column 4 minus column 8 when
    ''' column 8 is filled, and divides by setSize. With 1000 items in segment 0 and 1200 items less
    ''' 2 in segment 1, the total is 2198, and a setSize of 100 gives 21.
    ''' </summary>
    Private Function getSegmentSetIndex() As Integer
        ' count the items of the segments before the current one
        Dim totalItems As Long = 0
        For segment As Integer = 0 To currentSegment - 1
            totalItems = totalItems + Convert.ToInt32(storage(segment, 4))
            If Not String.IsNullOrEmpty(storage(segment, 8)) Then totalItems = totalItems - Convert.ToInt32(storage(segment, 8))
        Next
        Return CInt(totalItems \ setSize)
    End Function
#End Region
#End If

#Region "Methods-General-static"

    ''' <summary>
    ''' Reads from the stream's current position and counts consecutive bytes above 128; the first
    ''' byte at or below 128, or the end of the stream where ReadByte gives -1, stops the count. For
    ''' EF BB BF followed by '&lt;' the result is 3. The stream is left one byte past the byte that
    ''' stopped the count.
    ''' </summary>
    Friend Shared Function getBOMLength(ByVal fs As FileStream) As Integer
        Dim leng = 0

        Dim tte = fs.ReadByte()
        While (tte > 128)
            leng = leng + 1
            tte = fs.ReadByte()
        End While

        Return leng
    End Function

    ''' <summary>
    ''' Reads the first three bytes of xmlfile, sets the shared hasBOM and enc from them and returns
    ''' the encoding's name. EF BB BF gives UTF-8 with a mark, FE FF and FF FE give UTF-16, and any
    ''' other start is taken as UTF-8 without a mark unless one of its first two bytes is zero,
    ''' which throws.
    ''' </summary>
    Friend Shared Function GetBOM() As String
        hasBOM = False
        Const numItems As Integer = 3
        Dim buffer(numItems - 1) As Byte
        Using bomStream As New FileStream(xmlfile, FileMode.Open, FileAccess.Read)
            ' A file shorter than three bytes leaves the remaining buffer entries at zero; an
            ' empty file therefore reaches the zero test in Case Else and throws.
            bomStream.Read(buffer, 0, numItems)
            bomStream.Close()
            bomStream.Dispose()
        End Using

        Select Case buffer(0)
            Case 239
                If buffer(1) = &HBB And buffer(2) = &HBF Then hasBOM = True
                If hasBOM Then
                    enc = New UTF8Encoding()
                End If
            ' After FE FF, the third byte picks the byte order passed to UnicodeEncoding: zero
            ' gives big-endian, anything else little-endian. The second argument makes the
            ' encoding emit a byte-order mark.
            Case 254
                If buffer(1) = &HFF Then
                    hasBOM = True
                    If buffer(2) = &H0 Then
                        enc = New UnicodeEncoding(True, True)
                    Else
                        enc = New UnicodeEncoding(False, True)
                    End If
                End If
                ' UTF-16 BE
            Case 255
                If buffer(1) = 254 Then
                    hasBOM = True
                    ' UTF-16 LE
                    enc = New UnicodeEncoding(False, True)
                End If
            Case Else
                If (buffer(0) = 0) OrElse (buffer(1) = 0) Then
                    Throw New System.Exception("File has bad encoding or an encoding not supported.")
                End If
                hasBOM = False
                enc = New UTF8Encoding()
        End Select
        Return enc.EncodingName
    End Function

    ' this utility method returns the namespace prefix of a path
    ' - only meant for xpaths having an unambiguous last element as the last node in the path so first ':' should not be ':: sequence, except maybe in last element or predicate
    Friend Shared Function NSPrefix(ByVal xPath As String) As String
        If Not xPath.Contains(":") Then
            Return String.Empty
        End If
        Dim result As String = String.Empty
        Dim x = xPath.ToCharArray()
        Dim y = 0
        '  We have to assume the a path like x://xxx in the first predicate is an error - 
        ' so the first ':' will be the lastElement ':' unless there are predicates after the first one (wrong).

        For y = 0 To x.Length - 1
            If x(y) = ":"c Then
                If (y + 1 >= x.Length OrElse x(y + 1) <> ":"c) Then
                    Exit For
                End If
                y = y + 1
            End If
        Next
        ' y is 0 only when the colon is the first character, which gives an empty prefix.
        If y > 0 Then
            Dim ir As Integer
            ' Walks left from the colon, gathering ASCII letters and digits, and stops at any
            ' other character. Index 0 is examined too. "//ns:item" gives "ns".
            For ir = y - 1 To 0 Step -1
                ' Only ASCII digits and letters pass, so '-', '_' and '.' end the prefix:
                ' "//my-ns:item" yields "ns".
                If (x(ir) < "0"c) OrElse (x(ir) > "9"c And x(ir) < "A"c) OrElse (x(ir) > "Z"c And x(ir) < "a"c) OrElse (x(ir) > "z"c) Then
                    Exit For
                End If
                result = result & (x(ir)).ToString()
            Next
            ' The characters were gathered right to left, so they are reversed to restore their
            ' order.
            Dim x2 = result.ToCharArray()
            result = String.Empty
            For y = x2.GetLength(0) - 1 To 0 Step -1
                result = result & (x2(y)).ToString()
            Next
        End If
        Return result

    End Function

#End Region

#Region "Actions - XPath Operations"
    ' Kept out of the build: nothing calls this code, and it needs fields and helpers of another layout (README, "Kept out of the build").
#If False Then
    ''' <summary>
    ''' Refuses to start while a query is running or while modified data is unsaved and letter is
    ''' set; only selectionMode 2 opens the query dialog.
    ''' </summary>
    Private Sub SelectLocation()
        If xpathRunning Then Exit Sub

        If DataIsDirty AndAlso letter Then
            MessageBoxEx("The document has been modified. It must be saved before XPath query.", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If selectionMode = 2 Then
            ' display XPath selection dialog
            dispQueryDialog()
            Me.Cursor = Cursors.Default
        End If

    End Sub
#End If

    ''' <summary>
    ''' Rebuilds NameSpaceURIs: rootNodeNamespace first when it is set, then the value of each
    ''' attribute whose name starts with "xmlns" on the element text held by docElemTreeNode,
    ''' skipping values already listed. docElemTreeNode must be set, since its Text is read outside
    ''' the Try. An XmlException ends the scan and keeps what was gathered; the result is True
    ''' whenever the method returns.
    ''' </summary>
    Private Function getNamespaceURIs() As Boolean
        NameSpaceURIs = New List(Of String)()
        If Not String.IsNullOrEmpty(rootNodeNamespace) Then
            NameSpaceURIs.Add(rootNodeNamespace)
        End If

        Dim s As String = docElemTreeNode.Text
        Try
            ' The text is parsed as an element-content fragment, and with Namespaces off the xmlns
            ' declarations come back as ordinary attributes that can be matched by name.
            Dim XTR2 As XmlTextReader = New XmlTextReader(s, XmlNodeType.Element, Nothing)
            XTR2.Namespaces = False
            Using XTR2
                ' The reader starts before any node, so it reads until it stands on the first
                ' element.
                While Not XTR2.EOF AndAlso XTR2.NodeType <> XmlNodeType.Element
                    XTR2.Read()
                End While
                If XTR2.HasAttributes = True Then

                    While XTR2.MoveToNextAttribute()


                        If XTR2.Name.StartsWith("xmlns") AndAlso Not NameSpaceURIs.Contains(XTR2.Value) Then NameSpaceURIs.Add(XTR2.Value)
                    End While


                End If
            End Using
        Catch ex As XmlException
        End Try


        Return True
    End Function


    ''' <summary>
    ''' Reads the document element of the file on disk, which the query runs against, and sets
    ''' rootNode and rootNodeNamespace from it. A file that cannot be read leaves both as they were.
    ''' </summary>
    Private Sub updateRootNodeNamespace()
        If String.IsNullOrEmpty(xmlfile) OrElse Not File.Exists(xmlfile) Then Return
        Dim xs As New XmlReaderSettings()
        ' A DOCTYPE is allowed, and with no resolver, external DTDs and entities are not fetched.
        xs.ProhibitDtd = False
        xs.XmlResolver = Nothing
        Try
            Using xreader As XmlReader = XmlReader.Create(xmlfile, xs)
                ' MoveToContent skips the declaration, comments, processing instructions, DOCTYPE
                ' and whitespace, so the element it stops on is the document element.
                If xreader.MoveToContent() = XmlNodeType.Element Then
                    rootNode = xreader.Name
                    rootNodeNamespace = xreader.NamespaceURI
                End If
            End Using
        Catch ex As XmlException
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' Collapses every expanded element one level below the document element in the buffered
    ''' items, start tag and end tag, the way a node's expand button does, then shows the tree
    ''' from the top. Elements without an end-tag item of their own are skipped. Deeper elements are
    ''' hidden under them and keep their own state.
    ''' </summary>
    Private Sub collapseAllTreeViewNodes()
        If topList Is Nothing OrElse topList.Items.Count = 0 OrElse xtv.Controls.Count = 0 Then Return
        For key As Integer = topList.Items.Count - 1 To 0 Step -1
            If getnodeType(key) = "Element" AndAlso getNodeCount(key) = 1 AndAlso ExpandedState(key) AndAlso NodeHasEndTag(key) Then
                SetEndTagState(key, False)
                SetExpandedState(key, False)
            End If
        Next
        NavigateList(1, Keys.Home, 0)
    End Sub

    ''' <summary>
    ''' Shows the query dialog with past expressions and known namespace URIs filled in, and runs
    ''' the query unless the dialog returns Abort. Errors while filling the dialog are ignored, so
    ''' it still opens with whatever was added; errors from the query become a message.
    ''' </summary>
    Private Sub dispQueryDialog()
        ' display XPath selection dialog

        Dim fq = New QueryDialog()

        ' initialize paths in the combobox if there are any
        ' queryDialog initialization does not chage when queryDialog is displayed modally
        ' we want to persist any selected item from dialog parent from previous invocations
        Try
            If XpathItems.Items.Count > 0 Then
                Dim cbox = CType(fq.Controls("cboXPath"), ComboBox)
                ' History is walked from the last XpathItems entry to the first, so the combo
                ' lists it in reverse order; blank entries are deleted from XpathItems as they are
                ' met, and walking backward keeps each removal from shifting the entries still to
                ' visit.
                Dim jf As Integer = XpathItems.Items.Count - 1
                While jf >= 0
                    If String.IsNullOrEmpty(XpathItems.Items(jf).ToString().Trim()) Then
                        XpathItems.Items.RemoveAt(jf)
                    Else
                        cbox.Items.Add(XpathItems.Items(jf).ToString())
                    End If
                    jf -= 1
                End While
                cbox.SelectedIndex = 0
            End If
            Dim cbox2 = CType(fq.Controls("cboNSURI"), ComboBox)
            cbox2.Items.Clear()

            getNamespaceURIs()
            For Each nsuri As String In NameSpaceURIs
                cbox2.Items.Add(nsuri)
            Next
            ' An empty entry is added after the URIs so that no namespace URI can be chosen.
            cbox2.Items.Add(String.Empty)


        Catch
        End Try
        fq.Text = "XPATH Query"
        fq.Top = Me.Top + 150
        fq.Left = Me.Left + 200

        Dim dr As DialogResult = fq.ShowDialog()

        xtv.Refresh()
        If dr = DialogResult.Abort Then
            Exit Sub
        End If

        ' With a node selected, the tree's leave handler runs first, as it would if focus left the
        ' tree.
        If xtv.SelectedNode IsNot Nothing Then Tree_Leave(xtv, EventArgs.Empty)


        Try

            errorTrace = "XPath query " + XPathExpr.Trim()
            FormatTree()
        Catch
            ShowMessage("Error processing query.")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the current XPathExpr: collapses the tree, reloads the root name and namespace from the
    ''' file, runs ProcessQuery on a worker thread and waits on the UI thread, then shows the result
    ''' either as a node-list text window or as rows in errorGrid. Search buttons and menus are
    ''' disabled and xpathRunning is set while the query runs.
    ''' </summary>
    Private Sub FormatTree()
        ' process segments

        Me.Cursor = Cursors.WaitCursor
        XPathExpr = XPathExpr.Trim()

        ' start at selected node
        Dim rootKey As Integer = (CType(xtv.SelectedNode, TalteNexTreeNode)).linkedXmlKey

        collapseAllTreeViewNodes()
        updateRootNodeNamespace()

        findStripButton.Enabled = False
        textSearchPosition = 0
        textSearchString = String.Empty

        Try
            ' If the performance counter cannot be created, perfTimer keeps its previous value;
            ' memoryException does nothing while it is Nothing.
            perfTimer = New perfCounter()
        Catch

        End Try


        ' Every 10 seconds the timer calls memoryException on a thread-pool thread, which sets
        ' killAsync when perfTimer.Ram() reads below 200.
        Dim aTimer As New System.Timers.Timer
        AddHandler aTimer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf memoryException)
        aTimer.Enabled = False
        aTimer.Interval = 10000

        errorGrid.Rows(0).Cells(0).Value = "Searching..."
        ' DoEvents lets the grid paint "Searching..." before the UI thread is held in the wait
        ' loop.
        Application.DoEvents()


        ' disable other select nodes methods
        xpathRunning = True
        FindTexttoolStripButton.Enabled = False
        menuStrip1.Enabled = False

        aTimer.Enabled = True


        Dim check2 As Boolean = False
        Dim myAsyncQuery As XPathQueryDelegate = New XPathQueryDelegate(AddressOf ProcessQuery)
        ' BeginInvoke runs ProcessQuery on a thread-pool thread; the UI thread waits in 100 ms
        ' steps so that it can leave early once killAsync is set, by the timer or by ProcessQuery
        ' on OutOfMemoryException.
        Dim asyncResult As IAsyncResult = myAsyncQuery.BeginInvoke(XPathExpr, Nothing, Nothing)

        While Not asyncResult.IsCompleted
            asyncResult.AsyncWaitHandle.WaitOne(100, False)
            If killAsync Then
                Exit While
            End If
        End While
        aTimer.Enabled = False
        errorGrid.Rows(0).Cells(0).Value = ""
        If killAsync = True Then

            MessageBox.Show("Insufficient memory to complete this operation. The program will attempt to recover memory -this might take awhile.")

            ' EndInvoke blocks until the query thread returns, so the empty loop that follows
            ' finds the call already complete.
            myAsyncQuery.EndInvoke(asyncResult)

            Do
            Loop While Not asyncResult.IsCompleted
            GC.Collect()

            Dim newRightAway As Boolean = True
            Try
                ' Waits in 3-second sleeps until perfTimer.Ram() reads 500 or more. Any exception
                ' here, including a Nothing perfTimer, ends the application.
                While perfTimer.Ram() < 500
                    System.Threading.Thread.Sleep(3000)

                End While

            Catch

                newRightAway = False

            End Try
            If newRightAway = False Then
                MessageBox.Show("Unable to recover memory. This application must shut down.")
                Application.Exit()
            Else
                MessageBox.Show("Memory recovered.")
            End If


        Else
            Try
                ' EndInvoke returns ProcessQuery's Boolean or rethrows its exception, which
                ' becomes a message and a False result.
                check2 = myAsyncQuery.EndInvoke(asyncResult)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                check2 = False
            End Try

        End If

        killAsync = False
        xpathRunning = False
        findStripButton.Enabled = True
        menuStrip1.Enabled = True
        FindTexttoolStripButton.Enabled = True


        ' False covers an empty node set, a load or compile error, and a non-node-set result whose
        ' value ProcessQuery has already shown, so each of these also brings this message.
        If check2 = False Then
            MessageBox.Show("Expression returned no nodes.", "XPath")
            Me.Cursor = Cursors.Default
            Exit Sub
        End If
        If xpathNodeList Then
            ' display nodelist log dialog
            Dim ShowNodeList As New FormText(0)
            ShowNodeList.Text = "XPath Query Nodelist"
            ShowNodeList.Height = Me.Height - 50
            ShowNodeList.Width = Me.Width - 50

            DirectCast(ShowNodeList.Controls("splitContainer1").Controls(0).Controls("txtText"), RichTextBox).ReadOnly = True
            DirectCast(ShowNodeList.Controls("splitContainer1").Controls(0).Controls("txtText"), RichTextBox).BackColor = Color.LightGray
            DirectCast(ShowNodeList.Controls("splitContainer1").Controls(0).Controls("txtText"), RichTextBox).WordWrap = False
            Dim sp As SplitContainer = DirectCast(ShowNodeList.Controls("splitContainer1"), SplitContainer)
            DirectCast(sp.Panel2.Controls("panelGroup").Controls("chkWrap"), CheckBox).Checked = False
            sp.Panel2.Controls("panelGroup").Controls("btnClose").Visible = False
            sp.Panel2.Controls("panelGroup").Controls("btnCancel").Text = "Close"

            Dim sbtp As New StringBuilder()
            ' Unregistered use shows only part of the list: the larger of MAXTRIALERRORS and the
            ' truncated share given by maxTrialValidationFraction, never more than the list holds.
            ' With 1000 entries, a fraction of 0.1 and a minimum of 20, 100 lines are shown; with
            ' 10 entries, all 10 are.
            Dim nodeListCount As Integer = errorGridList.Count
            If IsRegistered = False Then
                If IsTrialOver = False Then
                    nodeListCount = Math.Max(MAXTRIALERRORS, CInt(Fix(errorGridList.Count * maxTrialValidationFraction)))
                ElseIf IsTrialOver Then
                    nodeListCount = MAXTRIALERRORS

                End If
                If nodeListCount > errorGridList.Count Then nodeListCount = errorGridList.Count

            End If
            sbtp.Append("XPath Query Expression: " & XPathExpr & Environment.NewLine)
            ' The header reports the full count even when fewer lines follow.
            sbtp.Append("Nodelist count: " & errorGridList.Count.ToString() & Environment.NewLine & Environment.NewLine)

            If IsRegistered = False Then

                sbtp.Append("Trial is limited to showing the first " & Convert.ToString(maxTrialValidationFraction * 100) & "%" & Environment.NewLine & Environment.NewLine)
            End If
            Dim jj As Integer

            For jj = 0 To nodeListCount - 1
                sbtp.Append(Convert.ToString(jj + 1) & ". " & errorGridList(jj) & Environment.NewLine)
            Next

            ShowNodeList.Controls("splitContainer1").Controls(0).Controls("txtText").Text = sbtp.ToString()
            ShowNodeList.ShowDialog()
            ShowNodeList.Focus()


        ElseIf xpathTreeview AndAlso CurrentXpathNoIndex IsNot Nothing Then
            If CurrentXpathNoIndex.MatchCount = 0 Then
                If errorGrid.Rows(0).Cells(0).Value.ToString.Contains("Searching") Then
                    MessageBox.Show("Expression returned no Results.")
                End If
                CurrentXpathNoIndex.Clear()
                Return
            End If
            Try
                ' The find button turns blue while XPath results fill the grid, and the text-find
                ' button goes back to the plain color.
                findStripButton.BackColor = Color.DeepSkyBlue
                FindTexttoolStripButton.BackColor = Color.FromKnownColor(System.Drawing.KnownColor.Control)
                DisplayXPathResults()

            Catch ex As Exception

                MessageBox.Show("Error processing query." & Environment.NewLine & ex.Message)
            End Try

        End If


        Me.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' Runs on a thread-pool thread and only raises killAsync, which the wait loop in FormatTree
    ''' and the node-list loop in ProcessQuery check.
    ''' </summary>
    Private Sub memoryException(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        ' need to check memory demand to see if we should stop this query
        If perfTimer Is Nothing Then Exit Sub
        If perfTimer.Ram() < 200 Then
            killAsync = True

        End If


    End Sub


    ''' <summary>
    ''' Turns the entries of CurrentXpathNoIndex into errorGrid rows. Each entry reads
    ''' "&lt;key&gt;&amp;x=&lt;text&gt;" as written by recurseNodes; the row shows "n. text" and its
    ''' Tag holds key - 1, so "57&amp;x=Widget" as the third entry gives row "3. Widget" with Tag
    ''' 56. Entries without "&amp;x=" or with a non-numeric key are skipped, leaving a gap in the
    ''' numbering. A queryState of CANCEL stops the loop.
    ''' </summary>
    Private Sub DisplayXPathResults()
        Dim matchCount As Integer = CurrentXpathNoIndex.MatchCount

        If matchCount <= 0 Then
            Exit Sub
        End If
        ' Unregistered use is limited in the same way as the node-list window.
        If IsRegistered = False Then
            If IsTrialOver = False Then
                matchCount = Math.Max(MAXTRIALERRORS, CInt(Fix(CurrentXpathNoIndex.MatchCount * maxTrialValidationFraction)))

            ElseIf IsTrialOver Then
                matchCount = MAXTRIALERRORS
            End If
            If matchCount > CurrentXpathNoIndex.MatchCount Then matchCount = CurrentXpathNoIndex.MatchCount
        End If

        errorGrid.Rows.Clear()

        If Not IsRegistered Then

            errorGrid.Columns(0).HeaderText = CurrentXpathNoIndex.MatchCount.ToString() _
                & "  Total Matches (trial shows only the first " & Convert.ToString(maxTrialValidationFraction * 100) & "% (" & matchCount.ToString() & "). Double-click item to view it."
        Else
            errorGrid.Columns(0).HeaderText = matchCount.ToString + " Total Matches. Double-click item to view it. "

        End If
        errorGrid.SuspendLayout()
        Dim nexta As String = String.Empty
        Dim nodeKey As Integer = -1

        ' The progress bar runs from 0 to the number of rows to add and is reset at the end; a
        ' failed Value assignment is ignored.
        toolStripProgressBar.Maximum = matchCount

        toolStripProgressBar.Value = 0
        For j As Integer = 1 To matchCount
            If queryState = QueryStatus.CANCEL Then Exit For
            Try
                nexta = CurrentXpathNoIndex.Next
                If nexta.Contains("&x=") = False Then Continue For
                Dim jkl As String = nexta.Substring(0, nexta.IndexOf("&x="))
                If (Int32.TryParse(jkl, nodeKey)) = False Then
                    Continue For
                End If
                nexta = nexta.Substring(nexta.IndexOf("&x=") + 3)
            Catch
            End Try

            errorGrid.Rows.Add(j.ToString() & ". " & nexta)


            errorGrid.Rows(errorGrid.Rows.Count - 1).Tag = (nodeKey - 1)

            Try
                toolStripProgressBar.Value = j
            Catch
            End Try

        Next

        errorGrid.ResumeLayout()
        toolStripProgressBar.Value = 0
        toolStripProgressBar.Maximum = 0
        Application.DoEvents()
    End Sub



    ''' <summary>
    ''' Runs on the worker thread started by FormatTree. Loads the whole of xmlfile into an
    ''' XPathDocument, binds the expression's prefix, compiles and evaluates the expression, and for
    ''' a node set either records matches for the tree view or lists them as text, optionally
    ''' writing them to querySaveFile. Returns False on a load, compile or evaluation error and for
    ''' a non-node-set result, which is shown in a message instead.
    ''' </summary>
    Private Function ProcessQuery(ByVal xpathExpression As String) As Boolean
        ' save command history of query
        Dim pem As String = xpathExpression

        Dim xd = New XmlTextReader(xmlfile)
        xd.ProhibitDtd = False
        xd.XmlResolver = Nothing

        Dim nsmgr As XmlNamespaceManager = Nothing
        Dim expr As XPathNavigator = Nothing
        Dim iter As XPathNodeIterator = Nothing
        Dim selectIter As XPathNodeIterator = Nothing
        Dim compileError As Boolean = False

        Try
            ' add ns prefix if it's not in the path
            ' 9/4/2006 - failes to try to infer namespace for paths like /*:envelops/x -as explained in Xpath 1.0 spec., 
            ' the user needs to pass "" in the namespace uri parameter.
            nsmgr = New XmlNamespaceManager(xd.NameTable)
            ' The prefix is bound to NSUri when one was chosen in the dialog, otherwise to the
            ' document element's namespace; an expression without a prefix registers nothing.
            Dim pNS = NSPrefix(pem)

            If Not String.IsNullOrEmpty(pNS) Then
                If Not String.IsNullOrEmpty(NSUri) Then
                    nsmgr.AddNamespace(pNS, NSUri)

                Else
                    nsmgr.AddNamespace(pNS, rootNodeNamespace)

                End If
            End If

            ' The XPathDocument holds the entire file in memory; running out sets killAsync and
            ' compileError, so FormatTree starts its memory recovery.
            Dim xPathDoc As New XPathDocument(CType(xd, XmlReader))
            expr = xPathDoc.CreateNavigator()
            xd.Close()

            If killAsync Then Return False
        Catch ex As OutOfMemoryException
            killAsync = True
            compileError = True

        Catch ex2 As XmlException

            MessageBox.Show(ex2.Message)
            compileError = True

        Finally
            ' The reader is closed on every path, including after the close above.
            xd.Close()
        End Try

        If compileError Then

            Return False
        End If
        CurrentXpathNoIndex = New XPathNoIndex()
        ' save xpath to file if option is set to save it
        Dim sw As StreamWriter = Nothing
        Dim sv = trialComment
        If Not String.IsNullOrEmpty(querySaveFile) Then
            Dim enc2 As Encoding
            Try

                ' "utf-16" selects UTF-16, any name starting with "iso" selects ISO-8859-1, and
                ' everything else UTF-8. An IOException while opening leaves sw as Nothing, so no
                ' results are written.
                Select Case outputFileEncoding
                    Case "utf-16"
                        enc2 = New System.Text.UnicodeEncoding()
                    Case Else
                        If outputFileEncoding.StartsWith("iso") Then
                            enc2 = System.Text.Encoding.GetEncoding("iso-8859-1")

                        Else
                            enc2 = New System.Text.UTF8Encoding()
                        End If

                End Select
                sw = New StreamWriter(querySaveFile, False, enc2)
            Catch exx As IOException
                MessageBox.Show(exx.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        End If

        Dim nsexpr As XPathExpression
        ' need to catch exception in expression is not valid
        Dim rType As XPathResultType
        Dim xResult As String = String.Empty
        Dim row As Integer, rowNumber As Integer
        Try

            nsexpr = expr.Compile(pem)
            rType = nsexpr.ReturnType

            xResult = String.Empty

            ' Evaluate runs the expression once for its value; for anything other than a node set,
            ' that value is shown and the method returns False.
            xResult = expr.Evaluate(pem, CType(nsmgr, IXmlNamespaceResolver)).ToString()

            If rType <> XPathResultType.NodeSet Then
                MessageBox.Show("Return value is:" & Environment.NewLine & xResult, "Xpath Evaluation", MessageBoxButtons.OK, MessageBoxIcon.Information)
                If sw IsNot Nothing Then sw.Close()
                Return False
            End If
            selectIter = expr.Select(pem, CType(nsmgr, IXmlNamespaceResolver))

            If (xpathTreeview) Then
                ' The navigator moves to the root's first child; when that is not an element, the
                ' iterator over all elements is advanced until its current node is one, giving the
                ' document element as the start of the walk.
                iter = expr.Select("//*")
                iter.Current.MoveToRoot()
                iter.Current.MoveToFirstChild()
                While iter.Current.NodeType <> XPathNodeType.Element
                    iter.MoveNext()
                End While
                ' row starts at the number of non-whitespace nodes before the document element and
                ' rowNumber at -1; recurseNodes advances both by reference while walking, and
                ' selectIter is put on its first match before the walk.
                row = getLineNumber(xmlfile)
                rowNumber = -1
                selectIter.MoveNext()
                recurseNodes(iter.Current.Clone(), row, rowNumber, selectIter)
            ElseIf xpathNodeList Then
                errorGridList.Clear()
                ' The listing stops early once killAsync is raised; each description is also
                ' written as a line to the save file when one is open.
                While selectIter.MoveNext() AndAlso killAsync = False
                    errorGridList.Add(tryNameNode(selectIter.Current))
                    If sw IsNot Nothing AndAlso Not String.IsNullOrEmpty(querySaveFile) Then
                        sw.WriteLine(errorGridList(errorGridList.Count - 1))
                    End If

                End While

            End If

        Catch exe As XPathException
            MessageBox.Show(exe.Message)
            If sw IsNot Nothing Then sw.Close()
            Return False

        End Try

        If sw IsNot Nothing AndAlso Not String.IsNullOrEmpty(querySaveFile) Then
            ' Unregistered use appends trialComment to the end of the save file.
            If IsRegistered = False Then sw.Write(sv.Trim())
            sw.Close()
        End If
        ' For the tree view, success means at least one recorded match; for the list, it is the
        ' size of the selected node set.
        If (xpathTreeview) Then
            Return CurrentXpathNoIndex.MatchCount > 0
        End If
        Return selectIter.Count > 0

    End Function


    ''' <summary>
    ''' Walks the subtree under node depth-first in document order. da grows for each element,
    ''' comment and processing instruction met and for each match; dq grows for each non-empty
    ''' element with element children and for each matched non-empty node without children. When
    ''' node is cv's current node, the key da + dq minus its depth (ancestor elements less one) is
    ''' recorded with up to 20 characters of its typed value, or its name if reading that fails. cv
    ''' advances only when its current node is met, so matches are found in the order the walk
    ''' reaches them.
    ''' </summary>
    Private Sub recurseNodes(ByVal node As XPathNavigator, ByRef da As Integer, ByRef dq As Integer, ByVal cv As XPathNodeIterator)
        Dim nodeValue As String = String.Empty


        Dim nodeLevel As Integer = 0
        If node.ComparePosition(cv.Current) = XmlNodeOrder.Same Then
            da = da + 1
            If Not node.IsEmptyElement AndAlso node.SelectChildren(XPathNodeType.All).Count = 0 Then

                dq = dq + 1

            End If


            nodeLevel = node.SelectAncestors(XPathNodeType.Element, False).Count - 1
            Dim v = da + dq - nodeLevel
            Try

                nodeValue = node.TypedValue.ToString()

                If nodeValue.Length > 20 Then nodeValue = nodeValue.Substring(0, 20)

            Catch


                nodeValue = node.Name
            End Try

            CurrentXpathNoIndex.AddItem(v.ToString() & "&x=" & nodeValue)

            ' When cv is on its last node, the walk returns here without visiting this node's
            ' children.
            If cv.CurrentPosition < cv.Count Then
                cv.MoveNext()
            Else
                Return

            End If

        ElseIf node.NodeType = XPathNodeType.Element OrElse node.NodeType = XPathNodeType.Comment OrElse node.NodeType = XPathNodeType.ProcessingInstruction Then
            da = da + 1
        End If
        If Not node.IsEmptyElement AndAlso (node.SelectChildren(XPathNodeType.Element).Count > 0 OrElse node.IsEmptyElement) Then
            dq = dq + 1
        End If

        ' The same navigator is moved through the children and each recursive call moves it
        ' further down, so MoveToParent puts it back on this node before the caller's MoveToNext
        ' continues at this level.
        If node.MoveToFirstChild() Then
            Do

                recurseNodes(node, da, dq, cv)

            Loop While node.MoveToNext()
            node.MoveToParent()
        End If


    End Sub
    ''' <summary>
    ''' Counts the nodes read before the first element, skipping whitespace: with an XML
    ''' declaration, a DOCTYPE and one comment ahead of the document element, the result is 3.
    ''' </summary>
    Private Function getLineNumber(ByVal sourceUri As String) As Integer
        Dim lnum As Integer = 0

        Dim xs As New XmlReaderSettings()
        xs.ProhibitDtd = False
        xs.XmlResolver = Nothing
        Using xreader As XmlReader = XmlReader.Create(sourceUri, xs)
            While Not xreader.EOF
                xreader.Read()
                If xreader.NodeType <> XmlNodeType.SignificantWhitespace AndAlso (xreader.NodeType <> XmlNodeType.Whitespace) Then
                    If xreader.NodeType = XmlNodeType.Element Then Exit While
                    lnum = lnum + 1
                End If
            End While
        End Using

        Return lnum
    End Function

    ''' <summary>
    ''' Describes a node for the node list: elements give type and name, plus a tab, a label, a line
    ''' feed and the first maxOuterXml characters of OuterXml; other nodes give type and value. An
    ''' exception leaves whatever text was built so far.
    ''' </summary>
    Private Function tryNameNode(ByVal node As XPathNavigator) As String
        Dim nodeValue = String.Empty

        Dim nodeType = node.NodeType
        Try
            If nodeType = XPathNodeType.Element Then
                nodeValue = "Nodetype: " & nodeType.ToString() & "   Name: " & node.Name

                ' Elements named like rootNode get no excerpt; for the document element, OuterXml
                ' would hold the whole document.
                If node.Name <> rootNode AndAlso (Not String.IsNullOrEmpty(node.OuterXml)) Then
                    nodeValue = nodeValue & ControlChars.Tab _
                    & "   OuterXml.Substring(0, " & maxOuterXml.ToString() & "): " & ControlChars.Lf _
                    & node.OuterXml.Substring(0, Math.Min(node.OuterXml.Length, maxOuterXml))
                End If
            Else
                nodeValue = nodeValue & nodeType.ToString() & " Value: " & node.Value
            End If
        Catch
        End Try

        Return nodeValue

    End Function

#End Region


End Class
