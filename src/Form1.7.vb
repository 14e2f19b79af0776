' Inserts items into the segmented list behind the XML tree view: elements, attributes, comments,
' processing instructions, CDATA sections and the XML declaration. Most of these go in as first
' child, before or after the selected node, as insertCommentType selects. Each item is a line of
' XML followed by an &-separated metadata suffix that holds its level and node type. When the
' target index lies beyond the loaded list, the loaded segments are written out and the needed
' segment is fetched alone, with rollback if that fails. After an insert, errorRow holds the new
' item's index, storage counters rise, later keys are shifted and NavigateList re-pages the tree.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Flags shared by the insert methods. isLocationChanged and IsXmlNodeChanged are raised after
    ''' a successful insert, and IsXmlNodeChanged also makes the menu handler mark the data dirty.
    ''' ResetTreeStatus is cleared before the tree is re-paged, and caretPlacement is cleared once
    ''' focus moves to the attribute editor.
    ''' </summary>
    Dim isLocationChanged, IsXmlNodeChanged, caretPlacement, ResetTreeStatus As Boolean
    ' The Insert menu handlers set the mode in insertMode; this reads the same field.
    Private Property insertCommentType As Integer
        Get
            Return insertMode
        End Get
        Set(ByVal value As Integer)
            insertMode = value
        End Set
    End Property
    ' The text-search results (ew in Form1.16); an insert shifts their keys.
    Private ReadOnly Property searchList As List(Of SearchResults)
        Get
            Return ew
        End Get
    End Property

    ' The list index of the last inserted item, -1 when none; AppendChildNode and InsertNodeMode use it as fd.
    Private Property errorRow As Integer
        Get
            Return fd
        End Get
        Set(ByVal value As Integer)
            fd = value
        End Set
    End Property
    ''' <summary>
    ''' Width per character of tree-node text: after an attribute insert, the node's width is its
    ''' text length times this value.
    ''' </summary>
    Dim textWidth As Integer
    ''' <summary>
    ''' Passed to ShowMessage with several insert errors and warnings, in the same argument position
    ''' as the empty string used elsewhere.
    ''' </summary>
    Private Shared cdataTitle As String

    ''' <summary>
    ''' Keeps error-grid row tags and text-search keys in step after nodesAdded items were inserted
    ''' at list index nodeTag of the current segment. The segment's count in storage(currentSegment,
    ''' 7) is adjusted first, even when nodesAdded is zero or negative. Keys are shifted only when
    ''' the count is positive and the first grid row carries a tag. The list index is turned into a
    ''' document-wide key through CumNodeCount, and every key strictly greater than that key moves
    ''' up by nodesAdded. Any exception is swallowed.
    ''' </summary>
    Private Sub UpdateNodeCount(ByVal nodeTag As Long, ByVal nodesAdded As Integer)
        Try
            Dim segCount As Integer = Convert.ToInt32(storage(currentSegment, 7))
            segCount += nodesAdded
            storage(currentSegment, 7) = segCount.ToString

            If errorGrid.Rows.Count = 0 OrElse errorGrid.Rows(0).Tag Is Nothing Then Return
            If nodesAdded <= 0 Then Return

            Dim ct As Integer
            If bufferedSegments.Count = 1 Then
                ' Example: CumNodeCount(currentSegment) = 100 and nodeTag = 5 give key 104. With
                ' one node added, a row tagged 106 becomes 107 and a row tagged 104 keeps its tag.
                ' With no buffered segments, nodeTag is used as it is.
                nodeTag = CumNodeCount(currentSegment) + nodeTag - 1
            ElseIf bufferedSegments.Count > 1 Then
                ct = BufferSegmentIndex(currentSegment)
                ' With several segments buffered, the list index is first made relative to the
                ' start of the current segment, BufferSegmentIndex(currentSegment), and then
                ' converted as for one segment.
                nodeTag = nodeTag - ct
                nodeTag = CumNodeCount(currentSegment) + nodeTag - 1
            End If

            Dim ni As Long
            Dim rowCount As Integer = errorGrid.Rows.Count
            Dim k As Integer
            k = 0
            While k < rowCount
                ' A tag that does not parse leaves ni at 0, so that row is not shifted unless
                ' nodeTag is negative. A later row whose Tag is Nothing throws, and the empty
                ' Catch then ends the whole update.
                Long.TryParse(errorGrid.Rows(k).Tag.ToString, ni)
                If ni > nodeTag Then
                    ni += nodesAdded
                    errorGrid.Rows(k).Tag = ni.ToString
                End If
                k += 1
            End While

            ' lastMatchKey moves whenever a search position is set, whether or not the last match
            ' lies after the insert point.
            If textSearchPosition >= 0 Then
                lastMatchKey += nodesAdded
            End If

            rowCount = searchList.Count
            k = 0
            While k < rowCount
                ' Search-result keys use the same document-wide numbering as the grid tags and are
                ' shifted by the same rule.
                ni = searchList(k).key
                If ni > nodeTag Then
                    ni += nodesAdded
                    searchList(k).key = ni
                End If
                k += 1
            End While
        Catch
        End Try
    End Sub

    ' This update method is for tagging nodes after loading another segment
    ' nodeTag is the node index in the errorGrid to update after operation.
    ' For example, loading another segment pushes this index out
    ' of sync with the errorGrid, so nodeTag needs to be set to
    ' the correct index of the NEXT node after the operation, otherwise the 
    ' tags on nodes will be off by the number of nodes inserted or deleted.

    Private Sub UpdateNodeCount(ByVal nodeTag As Long, ByVal nodesAdded As Integer, ByVal segNumber As Integer)
        Try
            If errorGrid.Rows.Count = 0 OrElse errorGrid.Rows(0).Tag Is Nothing Then Return
            If nodesAdded <= 0 Then Return

            ' Example: if CumNodeCount(segNumber) is 200 and nodeTag is 1, the key is 200, so rows
            ' tagged 201 and above move up by nodesAdded.
            nodeTag = CumNodeCount(segNumber) + nodeTag - 1

            Dim existingTag As Integer
            Dim rowCount As Integer = errorGrid.Rows.Count
            Dim k As Integer = 0
            While k < rowCount
                Integer.TryParse(errorGrid.Rows(k).Tag.ToString, existingTag)
                If existingTag > nodeTag Then
                    existingTag += nodesAdded
                    errorGrid.Rows(k).Tag = existingTag.ToString
                End If
                k += 1
            End While

            If textSearchPosition >= 0 Then
                lastMatchKey += nodesAdded
            End If

        Catch
        End Try
    End Sub


    ''' <summary>
    ''' True when an error in an edit is only logged: the error report has already been shown
    ''' more than three times this session, after which ErrorReport sends nothing. False shows the
    ''' error report and clears the tree.
    ''' </summary>
    Private Function ExceptionFilter() As Boolean
        Return errorReportsSent > 3
    End Function

    ''' <summary>
    ''' After a child element is appended to the element at key, its item is marked expanded so
    ''' the new child shows under it. Nothing is done when the segment that held key is no longer
    ''' the current one.
    ''' </summary>
    Private Sub UpdateElementTreeNode(ByVal key As Integer, ByVal segment As Integer)
        ' Keys outside topList are ignored, so getnodeType is never given a stale index.
        If segment <> currentSegment OrElse key < 0 OrElse key >= topList.Items.Count Then Return
        If getnodeType(key) = "Element" Then SetExpandedState(key, True)
    End Sub

    ''' <summary>
    ''' Appends a warning to the first grid column's header while a text search is shown. The header
    ''' test is case-insensitive, and the appended text itself contains "Delete", so the warning is
    ''' added only once. Errors, such as a grid with no columns, are ignored.
    ''' </summary>
    Private Sub CheckSearchStatus()
        Try
            If String.IsNullOrEmpty(textSearchString) = False AndAlso
                errorGrid.Columns(0).HeaderText.ToLower.Contains("matches") AndAlso
                errorGrid.Columns(0).HeaderText.ToLower.Contains("delete") = False Then
                errorGrid.Columns(0).HeaderText &= " Delete and Insert may alter accuracy of the Go-to feature"
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Menu handler for the Insert commands on the selected tree node. insertCommentType picks the
    ''' action: 0 adds an element as first child, 1 an element before the node, 2 an element after
    ''' it at the index congenitor returns, and 4 an attribute. tc and the copied segment list
    ''' record the state before the insert, for the count delta and for rollback. The shared tail
    ''' after the Try updates counts, the dirty flag, selection and focus only when errorRow is set.
    ''' </summary>
    Private Sub InsertCommentToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not IsEditable() Then Return

        ' A negative linkedXmlKey cannot serve as a topList index, so such nodes are left alone.
        If xtv.SelectedNode Is Nothing OrElse
            CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey < 0 Then Return

        Dim tc As Long = totalNodeCount
        Dim dirtyFlag As Boolean
        Dim currentIndex As Integer = currentSegment
        ' Snapshot of the buffered segment numbers, handed to rollback if loading another segment
        ' for the insert fails.
        Dim beforeIndexArray As Integer() = New Integer(bufferedSegments.Count - 1) {}
        bufferedSegments.CopyTo(beforeIndexArray)

        Try
            Dim nodename As String = String.Empty
            Dim preInserted As String = String.Empty
            Dim XNIndex As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
            Dim XNlevel As Integer = getNodeCount(XNIndex)
            Dim whitespaces As Integer = 0
            Dim NodeType As String = getnodeType(XNIndex)
            Dim insertedText As String

            Dim rootedString As String = String.Empty

            Select Case insertCommentType
                Case 0 'INSERT FIRST
                    If NodeType <> "Element" Then
                        ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If
                    nodename = ShowInputBox("Node name:", "", "", 300, xtv.SelectedNode.Bounds.Bottom)
                    If String.IsNullOrEmpty(nodename) Then Return

                    ' The leading line feed puts the new element on its own line. Wrapping it in
                    ' <root> gives IsValidFragment a single-rooted document in which to check the
                    ' name.
                    Dim segmentCheck As String = vbLf & "<" & nodename & "/>"
                    rootedString = "<root>" & segmentCheck & "</root>"
                    If IsValidFragment(rootedString, False) = False Then Return
                    ' tc is read again just before the append, so the count delta covers only what
                    ' AppendChildNode changes.
                    tc = totalNodeCount
                    AppendChildNode(segmentCheck, "Element")

                    If errorRow = -1 Then Return
                    UpdateElementTreeNode(XNIndex, currentIndex)
                    ' The shift count is the change in totalNodeCount across the append plus one
                    ' for the new element. If AppendChildNode does not change totalNodeCount, the
                    ' count is 1.
                    shift_plusBI_updateStartRowKeyForInsertedElement(xListKey2LinkedXMLKey(errorRow, currentSegment), totalNodeCount - tc + 1)
                    isLocationChanged = True
                    CheckSearchStatus()
                    If errorRow >= 0 Then IsXmlNodeChanged = True

                Case 2
                    ' Refused after any level-0 node once the document element has a key, because
                    ' an element there would sit beside the root. Also refused on end tags.
                    If (XNlevel = 0 AndAlso docElemTreeNode.linkedXmlKey >= 0) OrElse
                        NodeType = "EndElement" Then
                        ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If

                    nodename = ShowInputBox("Node name:", "", "", 300, xtv.SelectedNode.Bounds.Bottom)
                    ' An empty or cancelled name ends the Select without touching topList.
                    If nodename = "" Then Exit Select

                    preInserted = GetNodeSpaceIndent(XNIndex, XNlevel)
                    ' The item text is built from the optional line feed, the indentation for the
                    ' level, the empty element and then the metadata suffix. In the suffix, v is
                    ' the level and nodetype names the item kind; e, t, a and i are flags kept
                    ' with the item, and the attribute case switches a to true.
                    insertedText = If(InsertNewline, vbLf, "") & preInserted & "<" & nodename & "/>&v=" & XNlevel.ToString & "&e=true&nodetype=Element&t=false&a=false&&i&"

                    rootedString = "<root><" & nodename & "/></root>"
                    If IsValidFragment(rootedString, False) = False Then Return

                    Dim savedIndex As Integer = currentSegment

                    ' congenitor gives the list index where the new element belongs after the
                    ' selected node. The code treats a value at or past the end of topList as a
                    ' position inside a segment that is not loaded.
                    whitespaces = congenitor(XNlevel, XNIndex)
                    Dim success As Integer = 0
                    Dim foundSegment As Integer = -1

                    If whitespaces >= topList.Items.Count Then
                        foundSegment = GetEndTagSegment(XNIndex)
                        If foundSegment >= 0 AndAlso foundSegment <= segmentCount Then
                            ' The loaded segments are written out first, and then only the segment
                            ' holding the end tag is loaded. The single "xx" item is added before
                            ' FetchData and removed only when FetchData reports success;
                            ' congenitor is then run again from index 0 of the fresh list.
                            WriteSegmentSwapFiles(1, topList)
                            currentSegment = foundSegment

                            bufferedSegments.Clear()
                            bufferedSegments.Add(currentSegment)
                            topList.Items.Clear()
                            topList.Items.Add("xx")

                            errorTrace = "insert "
                            success = FetchData(foundSegment, foundSegment, 1)

                            If success > 0 Then
                                topList.Items.RemoveAt(0)

                                whitespaces = congenitor(XNlevel, 0)
                            End If
                        End If
                        ' Any failure (no segment found, a failed fetch, or congenitor returning
                        ' -1) restores the segments buffered before the click, navigates back to
                        ' the original node and aborts with nothing inserted.
                        If success <= 0 OrElse foundSegment = -1 OrElse whitespaces = -1 Then
                            rollback(currentIndex, beforeIndexArray)
                            NavigateList(1, Keys.Next, XNIndex)

                            ShowMessage("Unable to insert.")
                            Return
                        End If
                    Else
                        ' Within the loaded list, currentSegment becomes the segment that holds
                        ' the target index.
                        currentSegment = GetSegment(whitespaces)
                    End If

                    XNIndex = whitespaces
                    ' If the target is the closing tag at the selected node's own level, the new
                    ' element goes after that end tag. Example: when congenitor returns 40 and
                    ' index 40 is that end tag, the insert is made at 41.
                    If getnodeType(whitespaces) = "EndElement" AndAlso getNodeCount(whitespaces) = XNlevel Then
                        whitespaces += 1
                    End If
                    insertedText = ᡆ(XNIndex, insertedText)

                    ' With no document-element key, this branch inserts relative to XNIndex, which
                    ' holds the value from before the end-tag step, so that step has no effect
                    ' here. Otherwise the adjusted target index is used.
                    If docElemTreeNode.linkedXmlKey = -1 Then
                        If topList.Items.Count > XNIndex + 1 Then
                            topList.Items.Insert(XNIndex + 1, insertedText)
                            XNIndex += 1
                        Else
                            topList.Items.Add(insertedText)
                            XNIndex = topList.Items.Count - 1
                        End If
                    Else
                        topList.Items.Insert(whitespaces, insertedText)
                        XNIndex = whitespaces
                    End If
                    errorRow = XNIndex
                    If errorRow >= 0 Then IsXmlNodeChanged = True

                    ' storage(currentSegment, 4) is a per-segment count kept as text and raised by
                    ' one for each inserted item. totalNodeCount itself is raised later, in the
                    ' shared tail.
                    storage(currentSegment, 4) = (Convert.ToInt32(storage(currentSegment, 4)) + 1).ToString
                    shift_plusBI_updateStartRowKeyForInsertedElement(xListKey2LinkedXMLKey(errorRow, currentSegment), 1)

                    isLocationChanged = True
                    CheckSearchStatus()
                    ResetTreeStatus = False
                    ' Re-paging: when every node is visible, the tree restarts at the top. If no
                    ' segment was swapped and the new item falls below the top row and at or above
                    ' the bottom row, the current top row is kept so the view does not jump.
                    ' Otherwise the view starts one item above the new one.
                    If totalNodeCount <= Me.xtv.VisibleCount Then
                        NavigateList(1, Keys.Home, 0)
                    Else
                        If foundSegment = -1 AndAlso CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey < XNIndex AndAlso XNIndex <= CType(xtv.BottomNode, TalteNexTreeNode).linkedXmlKey AndAlso currentSegment = savedIndex Then
                            NavigateList(1, Keys.Next, CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey)
                        Else
                            NavigateList(1, Keys.Next, Math.Max(0, XNIndex - 1))
                        End If
                    End If
                    If errorRow = -1 Then Return

                Case 1
                    ' A before-insert is refused on level-0 nodes, so no new element can precede
                    ' the document element at top level, and on end tags.
                    If XNlevel = 0 OrElse NodeType = "EndElement" Then
                        ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If

                    'insert a node
                    nodename = ShowInputBox("Node name:", "", "", 300, xtv.SelectedNode.Bounds.Bottom)

                    If nodename = "" Then Exit Select
                    rootedString = "<root><" & nodename & "/></root>"
                    If IsValidFragment(rootedString, False) = False Then Return

                    preInserted = GetNodeSpaceIndent(XNIndex, XNlevel)
                    insertedText = If(InsertNewline, vbLf, "") & preInserted & "<" & nodename & "/>&v=" & XNlevel.ToString & "&e=true&nodetype=Element&t=false&a=false&&i&"
                    insertedText = ᡆ(XNIndex, insertedText)

                    ' Inserting at XNIndex pushes the selected item down one place; the new
                    ' element takes its index and its level.
                    topList.Items.Insert(XNIndex, insertedText)
                    errorRow = XNIndex
                    If errorRow >= 0 Then storage(currentSegment, 4) = (Convert.ToInt32(storage(currentSegment, 4)) + 1).ToString
                    shift_plusBI_updateStartRowKeyForInsertedElement(xListKey2LinkedXMLKey(errorRow, currentSegment), 1)

                    isLocationChanged = True
                    CheckSearchStatus()
                    If errorRow >= 0 Then IsXmlNodeChanged = True
                    ResetTreeStatus = False

                    If totalNodeCount <= Me.xtv.VisibleCount Then
                        NavigateList(1, Keys.Home, 0)
                    ElseIf CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey < XNIndex AndAlso XNIndex <= CType(xtv.BottomNode, TalteNexTreeNode).linkedXmlKey Then
                        NavigateList(1, Keys.Next, CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey)
                    Else
                        NavigateList(1, Keys.Next, XNIndex)
                    End If
                    If errorRow = -1 Then Return

                Case 4
                    ' Attributes can go only on elements and on the XML declaration. The
                    ' declaration accepts only encoding and standalone, each of them once.
                    If NodeType <> "Element" AndAlso NodeType <> "XmlDeclaration" Then
                        ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If
                    Dim buffAttName As String = ShowInputBox("Attribute name:", "", "", 300, xtv.SelectedNode.Bounds.Bottom)
                    If String.IsNullOrEmpty(buffAttName) Then Return

                    IsXmlNodeChanged = True
                    If NodeType = "XmlDeclaration" Then
                        If buffAttName <> "encoding" And buffAttName <> "standalone" Then
                            ShowMessage("'encoding' or 'standalone' only. Lower-case only.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return
                        End If

                        ' The duplicate test is a case-insensitive substring search over the whole
                        ' item text, metadata included.
                        If topList.Items(XNIndex).ToString.ToUpper.Contains(buffAttName.ToUpper) Then
                            ShowMessage("XmlDeclaration already has attribute: " & buffAttName, "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return
                        End If
                    Else
                        ' An element's attribute name is checked by using it as an element name,
                        ' which applies the same XML naming rules.
                        rootedString = "<root><" & buffAttName & "/></root>"
                        If IsValidFragment(rootedString, False) = False Then Return
                    End If

                    Dim attInsertedText As String = String.Empty

                    ' The encoding text has no leading space. When the declaration already has
                    ' standalone, a trailing space is added at that branch below. Example: <?xml
                    ' version="1.0" standalone="yes"?> becomes <?xml version="1.0"
                    ' encoding="UTF-8" standalone="yes"?>. Other attributes start with a space and
                    ' an empty value.
                    If buffAttName = "encoding" Then
                        attInsertedText = buffAttName & "=" & quoteChr & "UTF-8" & quoteChr
                    ElseIf buffAttName = "standalone" Then
                        attInsertedText = " " & buffAttName & "=" & quoteChr & "yes" & quoteChr
                    Else
                        attInsertedText = " " & buffAttName & "=" & quoteChr & quoteChr
                    End If

                    Try
                        Dim clickedItemIndex As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
                        Dim itemText As String = topList.Items(clickedItemIndex).ToString
                        ' The node value is the text that gets edited. When the item has parent
                        ' text, the search for the insertion point covers only the part before
                        ' that text, while the insertion itself is made in the full value.
                        Dim pattern As String = getnodeValue(clickedItemIndex)

                        Dim nodeText As String = xtv.SelectedNode.Text
                        Dim originalPattern As String = pattern
                        Dim j As Integer = 0

                        If getnodeType(clickedItemIndex) <> "XmlDeclaration" AndAlso GetParentText(clickedItemIndex) <> String.Empty Then
                            pattern = pattern.Substring(0, pattern.IndexOf(GetParentText(clickedItemIndex)))
                        End If

                        ' Insertion points are tried in this order: before standalone; before "
                        ' />"; before "/>" (using the tree text's index) for items flagged
                        ' t=false; before "?>"; before " >"; then before the first ">". If none is
                        ' found, j stays 0.
                        If pattern.Contains("standalone") Then
                            j = pattern.IndexOf("standalone")
                            attInsertedText &= " "
                        ElseIf pattern.Contains(" />") Then
                            j = pattern.IndexOf(" />")
                        ElseIf itemText.Contains("&t=false") AndAlso nodeText.Contains("/>") Then
                            j = nodeText.IndexOf("/>")
                        ElseIf pattern.Contains("?>") Then
                            j = pattern.IndexOf("?>")
                        ElseIf pattern.Contains(" >") Then
                            j = pattern.IndexOf(" >")
                        ElseIf pattern.Contains(">") Then
                            j = pattern.IndexOf(">")
                        End If
                        pattern = originalPattern.Insert(j, attInsertedText)

                        ' The tree text shows parent text with entities expanded and CRLFs turned
                        ' into spaces, so it is searched in that form. If it is not found, the
                        ' text is cut at the first ">".
                        If GetParentText(clickedItemIndex) <> String.Empty Then
                            Dim k As Integer = nodeText.IndexOf(ExpandGeneralEntities(GetParentText(clickedItemIndex)).Replace(vbCrLf, " "))
                            If k = -1 Then
                                k = nodeText.IndexOf(">")
                            End If
                            nodeText = nodeText.Substring(0, k)
                        End If

                        ' The search is repeated on the shortened tree text, because its insertion
                        ' index can differ from the index in the value. This j is used only for
                        ' the displayed text.
                        If nodeText.Contains("standalone") Then
                            j = nodeText.IndexOf("standalone")
                        ElseIf nodeText.Contains(" />") Then
                            j = nodeText.IndexOf(" />")
                        ElseIf nodeText.Contains("/>") Then
                            j = nodeText.IndexOf("/>")
                        ElseIf nodeText.Contains("?>") Then
                            j = nodeText.LastIndexOf("?>")
                        ElseIf nodeText.Contains(">") Then
                            j = nodeText.LastIndexOf(">")
                        ElseIf nodeText.Contains(" >") Then
                            j = nodeText.LastIndexOf(" >")
                        End If

                        ' Replace swaps every occurrence of the old value in the item text, and
                        ' the a flag in the metadata is set to true.
                        itemText = itemText.Replace(originalPattern, pattern)
                        itemText = itemText.Replace("a=false", "a=true")
                        topList.Items(clickedItemIndex) = itemText
                        errorRow = clickedItemIndex

                        ' The text is inserted at j in the full displayed text, not in the
                        ' shortened copy. The node is then resized to text length times textWidth;
                        ' for example, 30 characters at a textWidth of 7 give a width of 210.
                        xtv.SelectedNode.Text = xtv.SelectedNode.Text.Insert(j, attInsertedText)
                        CType(xtv.SelectedNode, TalteNexTreeNode).Width = CType(xtv.SelectedNode, TalteNexTreeNode).Text.Length * textWidth
                    Catch ex As System.IndexOutOfRangeException
                        ShowMessage("Error inserting attribute. Try again.", cdataTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
            End Select

        Catch ex As Exception
            ' After more than three error reports, the error is logged without the exception
            ' message. Otherwise the message is logged, the report dialog is shown and the display
            ' is cleared.
            If ExceptionFilter() Then
                WriteErrorFile(New Exception("Insert " & insertCommentType.ToString))
            Else
                WriteErrorFile(New Exception("Insert " & insertCommentType.ToString & ":" & ex.Message))

                Dim form As New ErrorReport
                form.ShowDialog()

                Me.Cursor = Cursors.Default
                ClearDisplay()
            End If
        End Try

        ' A value of -1 marks a cancelled or failed insert, and in that case counters, grid tags
        ' and selection stay as they were.
        If dirtyFlag OrElse errorRow = -1 Then Return
        If IsXmlNodeChanged Then DataIsDirty = True
        ' Every case that reaches this point, the attribute case included, adds one to both node
        ' counters.
        totalNodeCount += 1
        xmlNodeCount += 1

        ' tc was taken before the change, so a single insert gives a delta of 1 and shifts every
        ' later grid tag and search key by one.
        UpdateNodeCount(errorRow, CInt(totalNodeCount - tc))
        ShowNodeCountInfo()

        If errorRow >= 0 Then
            Dim tempIndex As Integer
            tempIndex = GetTreeViewIndexForLinkedNode(errorRow)
            ' The selection moves only for a positive tree-control index; a result of 0 leaves it
            ' where it is.
            If tempIndex > 0 Then
                xtv.SelectedNode = CType(xtv.Controls(tempIndex), TalteNexTreeNode)
                ' Rows the tree was re-paged to keep no highlight (focus coloured them as the tree was entered).
                For Each row As Control In xtv.Controls
                  If row IsNot xtv.SelectedNode AndAlso row.BackColor = Color.Cornsilk Then row.BackColor = Color.White
                Next
                xtv.SelectedNode.BackColor = Color.Cornsilk
            End If
        End If

        ShowNodeDetail(Nothing, Nothing)

        ' For an attribute, focus goes to the control three from the end of the detail panel when
        ' at least five controls exist. Otherwise it goes to the third control once an item was
        ' inserted.
        If insertCommentType = 4 Then
            If gbx.Controls.Count - 3 >= 2 Then
                gbx.Controls(gbx.Controls.Count - 3).Focus()
                caretPlacement = False
            End If
        Else
            If errorRow >= 0 AndAlso gbx.Controls.Count > 2 Then
                gbx.Controls(2).Focus()
            End If
        End If
        ' Returns errorRow to its no-insert state; later callers treat -1 after AppendChildNode as
        ' a failed insert.
        errorRow = -1
        Tree_Enter(xtv, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Inserts a prepared item (text plus metadata suffix) after the selected node, at the index
    ''' congenitor returns; the comment, processing-instruction and CDATA after-inserts use it.
    ''' Returns False without inserting when editing is off, the end-tag segment cannot be found or
    ''' loaded, or congenitor gives -1. It does not change totalNodeCount or grid tags.
    ''' </summary>
    Private Function SaveFragment_Click(ByVal insertedComment As String) As Boolean
        SaveFragment_Click = True
        If Not IsEditable() Then Return False

        Dim currentTreeIndex As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        getNodeCount(currentTreeIndex)
        Dim LevelIndex As Integer = getNodeCount(currentTreeIndex)
        Dim XNlevel As Integer = 0
        Dim index_state, foundXmlDeclaration As Integer
        Dim beforeIndexArray As Integer() = New Integer(bufferedSegments.Count - 1) {}
        bufferedSegments.CopyTo(beforeIndexArray)

        index_state = currentSegment
        Dim foundSegment As Integer = -1
        ' From here on, XNlevel holds the target list index from congenitor, while LevelIndex
        ' holds the selected node's level.
        XNlevel = congenitor(LevelIndex, currentTreeIndex)
        If XNlevel < topList.Items.Count Then
            currentSegment = GetSegment(XNlevel)
        End If
        ' currentSegment < segmentCount means later segments exist in which to look for the end
        ' tag. In the last segment, an index past the end becomes an append at
        ' topList.Items.Count.
        If XNlevel >= topList.Items.Count AndAlso currentSegment < segmentCount Then
            foundSegment = GetEndTagSegment(currentTreeIndex)
            If foundSegment = -1 Then
                ShowMessage("Insert failed.", cdataTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            ' swapAll is raised only for this write and lowered right after it.
            swapAll = True
            WriteSegmentSwapFiles(1, topList)
            swapAll = False

            If foundSegment >= 0 AndAlso foundSegment <= segmentCount Then
                currentSegment = foundSegment

                bufferedSegments.Clear()
                bufferedSegments.Add(currentSegment)
                topList.Items.Clear()
                topList.Items.Add("xx")

                errorTrace = "insertafter "
                ' foundXmlDeclaration receives FetchData's result; a positive value means the
                ' segment loaded.
                foundXmlDeclaration = FetchData(foundSegment, foundSegment, 1)

                If foundXmlDeclaration > 0 Then
                    topList.Items.RemoveAt(0)

                    XNlevel = congenitor(LevelIndex, 0)
                End If
            End If
            If foundXmlDeclaration <= 0 OrElse foundSegment = -1 OrElse XNlevel = -1 Then
                rollback(index_state, beforeIndexArray)
                NavigateList(1, Keys.Next, currentTreeIndex)

                ShowMessage("Unable to insert.")
                Return False
            End If
        ElseIf XNlevel >= topList.Items.Count Then
            XNlevel = topList.Items.Count
        End If

        If XNlevel = -1 Then
            ShowMessage("Error inserting node. Operation cancelled. Try again")
            Return False
        Else
            currentTreeIndex = XNlevel
        End If

        ' An insert at or before the document element in the first segment moves it down one
        ' place, so its key is raised to keep pointing at it.
        If currentTreeIndex <= docElemTreeNode.linkedXmlKey AndAlso currentSegment = 0 Then docElemTreeNode.linkedXmlKey += 1
        If getnodeType(XNlevel) = "EndElement" AndAlso getNodeCount(XNlevel) = LevelIndex Then
            XNlevel += 1
        End If

        insertedComment = ᡆ(XNlevel, insertedComment)

        If docElemTreeNode.linkedXmlKey = -1 Then
            If topList.Items.Count > currentTreeIndex + 1 Then
                topList.Items.Insert(currentTreeIndex + 1, insertedComment)
                currentTreeIndex += 1
            Else
                topList.Items.Add(insertedComment)
                currentTreeIndex = topList.Items.Count - 1
            End If
        Else
            topList.Items.Insert(XNlevel, insertedComment)
            currentTreeIndex = XNlevel
        End If

        errorRow = currentTreeIndex
        ' The same per-segment count in column 4 that the element inserts raise.
        If errorRow >= 0 Then storage(currentSegment, 4) = (Convert.ToInt32(storage(currentSegment, 4)) + 1).ToString
        shift_plusBI_updateStartRowKeyForInsertedElement(xListKey2LinkedXMLKey(errorRow, currentSegment), 1)

        isLocationChanged = True
        CheckSearchStatus()
        ResetTreeStatus = False

        ' The same re-paging rule as the element after-insert: the top row is kept when the new
        ' item is on screen and the segment did not change; otherwise the view starts just above
        ' the new item.
        If totalNodeCount <= Me.xtv.VisibleCount Then
            NavigateList(1, Keys.Home, 0)
        Else
            If CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey < currentTreeIndex AndAlso currentTreeIndex <= CType(xtv.BottomNode, TalteNexTreeNode).linkedXmlKey AndAlso currentSegment = index_state Then
                NavigateList(1, Keys.Next, CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey)
            Else
                NavigateList(1, Keys.Next, Math.Max(0, currentTreeIndex - 1))
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' There is no segment lookup: the item goes in at the selected node's index, so the
    ''' selected item moves down one. The bookkeeping otherwise matches SaveFragment_Click.
    ''' </summary>
    Private Function InsertNodeBefore(ByVal insertedComment As String) As Boolean
        InsertNodeBefore = True
        If Not IsEditable() Then Return False

        Dim currentTreeIndex As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        getNodeCount(currentTreeIndex)
        Dim LevelIndex As Integer = getNodeCount(currentTreeIndex)

        ' There is no range check; the selected key is used directly as the insert index.
        insertedComment = ᡆ(currentTreeIndex, insertedComment)
        topList.Items.Insert(currentTreeIndex, insertedComment)

        ' The same document-element key adjustment as in SaveFragment_Click, applied here after
        ' the insert.
        If currentTreeIndex <= docElemTreeNode.linkedXmlKey AndAlso currentSegment = 0 Then docElemTreeNode.linkedXmlKey += 1

        errorRow = currentTreeIndex
        If errorRow >= 0 Then storage(currentSegment, 4) = (Convert.ToInt32(storage(currentSegment, 4)) + 1).ToString
        shift_plusBI_updateStartRowKeyForInsertedElement(xListKey2LinkedXMLKey(errorRow, currentSegment), 1)

        isLocationChanged = True
        CheckSearchStatus()
        ResetTreeStatus = False

        If totalNodeCount <= Me.xtv.VisibleCount Then
            NavigateList(1, Keys.Home, 0)
        Else
            ' The segment never changes here, so no segment test is needed, and the view starts at
            ' the new item rather than one above it.
            If CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey < currentTreeIndex AndAlso currentTreeIndex <= CType(xtv.BottomNode, TalteNexTreeNode).linkedXmlKey Then
                NavigateList(1, Keys.Next, CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey)
            Else
                NavigateList(1, Keys.Next, currentTreeIndex)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Inserts an empty comment relative to the selected node: after it through SaveFragment_Click,
    ''' before it through InsertNodeBefore, or as first child through AppendChildNode, as
    ''' insertCommentType selects. This method updates no node counters or grid tags itself.
    ''' </summary>
    Private Sub InsertComment()
        If xtv.SelectedNode Is Nothing Then Return

        Dim XNIndex As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        getNodeCount(XNIndex)
        Dim NodeType As String = getnodeType(XNIndex)
        Dim tagged As String = Nothing
        Dim insertedValue As String = String.Empty
        Dim XNlevel As Integer = getNodeCount(XNIndex)

        Select Case insertCommentType
            Case 2 'insert after elem node
                ' Nothing may follow the first segment's document element while it is expanded;
                ' once it is collapsed, the insert is allowed.
                If XNIndex = docElemTreeNode.linkedXmlKey AndAlso currentSegment = 0 AndAlso ExpandedState(XNIndex) Then
                    ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                tagged = "<!---->"

                insertedValue = If(InsertNewline, vbLf, "") & GetNodeSpaceIndent(XNIndex, XNlevel) & tagged & "&v=" & XNlevel.ToString & "&e=false&nodetype=Comment&t=false&a=false&"
                If SaveFragment_Click(insertedValue) = False Then Return

            Case 1 'insert before
                ' AndAlso binds tighter than OrElse, so the second test means segment 0 and the
                ' start index together. Nothing may precede the XML declaration or the first list
                ' item of the document.
                If NodeType = "XmlDeclaration" OrElse
                currentSegment = 0 AndAlso XNIndex = GetTopListStart() Then
                    ShowMessage("Operation not allowed before this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                tagged = "<!---->"

                insertedValue = If(InsertNewline, vbLf, "") & GetNodeSpaceIndent(XNIndex, XNlevel) & tagged & "&v=" & XNlevel.ToString & "&e=false&nodetype=Comment&t=false&a=false&"
                If InsertNodeBefore(insertedValue) = False Then Return

            Case 0 'insert right after
                If NodeType <> "Element" Then
                    ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                ' The leading line feed puts the comment on its own line inside the element.
                AppendChildNode(vbLf & "<!---->", "Comment")
                If errorRow = -1 Then Return

                shift_plusBI_updateStartRowKeyForInsertedElement(xListKey2LinkedXMLKey(errorRow, currentSegment), 1)
                isLocationChanged = True
                CheckSearchStatus()
        End Select
    End Sub


    ''' <summary>
    ''' Inserts a processing instruction of the form &lt;?name ?&gt;, with a name the user enters,
    ''' in the same three positions as comments. The name is checked with the element-name rules.
    ''' </summary>
    Private Sub InsertProcessingInstruction()
        If xtv.SelectedNode Is Nothing Then Return

        Dim XNIndex As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        Dim NodeType As String = getnodeType(XNIndex)
        Dim tagged As String = String.Empty
        getNodeCount(XNIndex)
        Dim insertedValue As String = String.Empty
        Dim XNlevel As Integer = getNodeCount(XNIndex)
        Dim nodename As String = String.Empty
        Dim rootedString As String = String.Empty

        Select Case insertCommentType
            Case 2
                ' Unlike comments, nothing may follow the first segment's document element,
                ' whether or not it is expanded.
                If XNIndex = docElemTreeNode.linkedXmlKey AndAlso currentSegment = 0 Then
                    ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                nodename = ShowInputBox("Processing Instruction name:", "", "", 300, xtv.SelectedNode.Bounds.Bottom)
                If String.IsNullOrEmpty(nodename) Then Return

                ' Only the after-insert refuses the target xml, and only as an exact lower-case
                ' match.
                If nodename = "xml" Then
                    ShowMessage(nodename & " not allowed.", cdataTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                rootedString = "<root><" & nodename & "/></root>"
                If IsValidFragment(rootedString, False) = False Then Return

                tagged = "<?" & nodename & " ?>"

                insertedValue = If(InsertNewline, vbLf, "") & GetNodeSpaceIndent(XNIndex, XNlevel) & tagged & "&v=" & XNlevel.ToString & "&e=false&nodetype=ProcessingInstruction&t=false&a=false&"
                If SaveFragment_Click(insertedValue) = False Then Return

            Case 1
                ' Only the XML declaration is refused here; the first item of segment 0 is not.
                If NodeType = "XmlDeclaration" Then
                    ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                nodename = ShowInputBox("Processing Instruction name:", "", "", 300, xtv.SelectedNode.Bounds.Bottom)
                If String.IsNullOrEmpty(nodename) Then Return

                rootedString = "<root><" & nodename & "/></root>"
                If IsValidFragment(rootedString, False) = False Then Return

                tagged = "<?" & nodename & " ?>"

                insertedValue = If(InsertNewline, vbLf, "") & GetNodeSpaceIndent(XNIndex, XNlevel) & tagged & "&v=" & XNlevel.ToString & "&e=false&nodetype=ProcessingInstruction&t=false&a=false&"
                If InsertNodeBefore(insertedValue) = False Then Return

            Case 0 'insert right after
                If NodeType <> "Element" Then
                    ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                nodename = ShowInputBox("Processing Instruction name:", "", "", 300, xtv.SelectedNode.Bounds.Bottom)
                If String.IsNullOrEmpty(nodename) Then Return

                rootedString = "<root><" & nodename & "/></root>"
                If IsValidFragment(rootedString, False) = False Then Return

                tagged = vbLf & "<?" & nodename & " ?>"

                AppendChildNode(tagged, "ProcessingInstruction")
                If errorRow = -1 Then Return

                shift_plusBI_updateStartRowKeyForInsertedElement(xListKey2LinkedXMLKey(errorRow, currentSegment), 1)
                isLocationChanged = True
                CheckSearchStatus()
        End Select
    End Sub

    ''' <summary>
    ''' Adds or edits the XML declaration at the selected item. The item must be in the first
    ''' segment and at level 0, with only blank items before it. The dialog opens with the current
    ''' item text, and the new text is read from XmlDeclarationText. A new declaration goes in
    ''' before the selected item and moves the document-element key and grid tags by one; an
    ''' existing declaration is replaced in place.
    ''' </summary>
    Private Sub InsertXmlDeclaration()
        If xtv.SelectedNode Is Nothing Then Return

        Dim XNIndex As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        Dim NodeType As String = getnodeType(XNIndex)
        Dim TL_start As String = System.String.Empty
        Dim insertedValue As String = System.String.Empty
        Dim XNlevel As Integer = getNodeCount(XNIndex)

        ' Any non-blank item before the selection forces XNlevel to 1, which the test below
        ' refuses. Example: selecting index 2 with items 0 and 1 blank keeps the level from
        ' getNodeCount.
        If XNIndex > 0 Then
            Dim indent As Integer = XNIndex
            Do While indent > 0
                indent -= 1

                If topList.Items(indent).ToString.Trim.Length > 0 Then
                    XNlevel = 1
                    Exit Do
                End If
            Loop
        End If

        ' A level of -1 or an empty node type is refused along with any later segment.
        If currentSegment > 0 OrElse XNlevel > 0 OrElse XNlevel = -1 OrElse NodeType = System.String.Empty Then
            ShowMessage("Not allowed here.", cdataTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim form As New Xmldeclaration(topList.Items(XNIndex).ToString)
        Dim dr As DialogResult = form.ShowDialog
        If dr = DialogResult.Cancel Then Return

        TL_start = XmlDeclarationText

        ' The l=1 field appears only on declaration items among those built here.
        insertedValue = TL_start & "&v=" & XNlevel.ToString & "&e=false&nodetype=XmlDeclaration&t=false&a=false&l=1"

        If NodeType <> "XmlDeclaration" Then
            topList.Items.Insert(XNIndex, insertedValue)
        Else
            topList.Items(XNIndex) = insertedValue
        End If

        If NodeType <> "XmlDeclaration" Then
            docElemTreeNode.linkedXmlKey += 1
        End If

        ResetTreeStatus = False
        ' The tree is re-paged from the top, because the change sits at the start of the document.
        NavigateList(1, Keys.Home, 0)

        ' With one buffered segment, nodeTag 0 becomes CumNodeCount(currentSegment) - 1, so
        ' every tagged row from the segment start onward shifts by one. A declaration replaced
        ' in place adds no node.
        If NodeType <> "XmlDeclaration" Then UpdateNodeCount(0, 1)
        Tree_Enter(xtv, EventArgs.Empty)

        ShowNodeDetail(Nothing, Nothing)
        DataIsDirty = True

        ' The per-segment count rises only when an item was added, not when one was replaced.
        If NodeType <> "XmlDeclaration" Then storage(currentSegment, 4) = (Convert.ToInt32(storage(currentSegment, 4)) + 1).ToString
    End Sub

    ''' <summary>
    ''' Inserts an empty CDATA section, with one space between the markers, in the three positions.
    ''' Before and after inserts are refused at level 0 and on end tags, because CDATA may only
    ''' appear inside an element.
    ''' </summary>
    Private Sub InsertCData()
        If xtv.SelectedNode Is Nothing Then Return

        Dim XNIndex As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        Dim XNlevel As Integer = getNodeCount(XNIndex)
        Dim NodeType As String = getnodeType(XNIndex)
        Dim tagged As String = "<![CDATA[ ]]>"

        Dim insertedValue As String = String.Empty
        ' valueLevel equals XNlevel; it is the level written into the item's v field and used for
        ' its indent.
        Dim valueLevel As Integer = getNodeCount(XNIndex)

        Select Case insertCommentType
            Case 2 'insert after
                If XNlevel = 0 OrElse NodeType = "EndElement" Then
                    ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                insertedValue = If(InsertNewline, vbLf, "") & GetNodeSpaceIndent(XNIndex, valueLevel) & tagged & "&v=" & valueLevel.ToString & "&e=false&nodetype=CDATA&t=false&a=false&"
                If SaveFragment_Click(insertedValue) = False Then Return

            Case 1 'insert before
                If XNlevel = 0 OrElse NodeType = "EndElement" Then
                    ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                insertedValue = If(InsertNewline, vbLf, "") & GetNodeSpaceIndent(XNIndex, valueLevel) & tagged & "&v=" & valueLevel.ToString & "&e=false&nodetype=CDATA&t=false&a=false&"
                If InsertNodeBefore(insertedValue) = False Then Return

            Case 0 'insert right after
                If NodeType <> "Element" Then
                    ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' The leading line feed puts the CDATA section on its own line as the element's
                ' first child.
                AppendChildNode(vbLf & tagged, "CDATA")
                If errorRow = -1 Then Return

                shift_plusBI_updateStartRowKeyForInsertedElement(xListKey2LinkedXMLKey(errorRow, currentSegment), 1)
                isLocationChanged = True
                CheckSearchStatus()
        End Select
    End Sub

End Class
