' Shows a window of a large, segmented XML document as rows of controls inside xtv. It is driven
' by topList, where each node has one string entry carrying its level after "&v=", an expanded
' flag after "&e=", its node type after "&nodetype=", and optional "sts=" and "ets=" segment
' marks. FillUpwards prepends and DoCongenitors appends topList keys to shownRowKeys until the
' visible row count is met. ShowNodes then draws those rows, streams children of expanded elements
' through ShowChildren, blanks leftover row controls and adds expand buttons. Collapsing rewrites
' the e= flag on an element's start entry and on its end tag entry, which may sit in another
' segment held in topList or in a swap file, and FindEndTagSegment re-parses the source file from
' a segment's stored offset to learn which segment holds a closing tag.
Imports System.IO
Imports System.Text
Imports System.Xml

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Handed to TreeViewEx.FindEndTag each time FindEndTagSegment reads an end element.
    ''' </summary>
    Private ed As Long

    ''' <summary>
    ''' Rows used in xtv by the current ShowNodes pass; ShowChildren adds to it too, both stop at
    ''' xtv.VisibleCount, and ClearUnusedNodes blanks every row control past it.
    ''' </summary>
    Private shownRowCount As Integer
    ''' <summary>
    ''' Set after layout to the control at index shownRowCount - 1, taken as the last drawn row.
    ''' </summary>
    Private lastShownNode As RichTextBox
    Private shownRowKeys As New ListBox ' rows shown, as topList keys; never created before, so ShowNodes met Nothing

    ''' <summary>
    ''' Returns the segment holding the end tag named tagName by parsing forward from the byte
    ''' offset stored in storage(segment, 1). A second raw stream on the same file is handed to
    ''' TreeViewEx.FindEndTag so endPosition tracks a byte position, which getSegment turns into a
    ''' segment number. Returns -1 on a negative offset, on any exception, or when no match is read.
    ''' </summary>
    Private Function FindEndTagSegment(tagName As String, segment As Integer) As Integer
        ' Stays 0, so only an end element at reader depth 0 with the name tagName ends the search.
        Dim depth As Integer = 0
        Dim seg As Integer = 0
        Dim position As Long = 0
        Dim settings As New XmlReaderSettings()
        Dim reader As XmlReader = Nothing
        ' DTDs are allowed, no external resource is resolved and invalid characters do not stop
        ' the reader.
        settings.ProhibitDtd = False
        settings.XmlResolver = Nothing
        settings.CheckCharacters = False
        settings.CloseInput = True
        Dim found As Boolean = False
        seg = currentSegment
        Dim sourceReader As StreamReader = Nothing
        Dim sourceStream As FileStream = Nothing
        Dim endPosition As Long = 0
        ' UTF-16 encodings use two bytes per character; FindEndTag receives this width to step
        ' through the raw stream.
        Dim charWidth As Integer = 1
        If enc Is Encoding.Unicode OrElse enc Is Encoding.BigEndianUnicode Then
            charWidth = 2
        End If
        Try
            ' Two handles on one file: the StreamReader feeds the XML parser, and the FileStream
            ' is read by FindEndTag for byte positions.
            sourceReader = New StreamReader(xmlfile, enc, False)
            sourceStream = New FileStream(xmlfile, FileMode.Open, FileAccess.Read)
            ' A value that is not a number throws here and is caught below, giving -1.
            position = Convert.ToInt64(storage(segment, 1))
            If position < 0 Then
                Return -1
            End If
            ' For Encoding.Unicode the parser's stream starts one byte past the stored offset
            ' while the raw stream starts on it; a stored 100 puts the reader at 101 and
            ' sourceStream at 100.
            If enc Is Encoding.Unicode Then
                position += 1
            End If
            sourceReader.BaseStream.Seek(position, SeekOrigin.Begin)
            If enc Is Encoding.Unicode Then
                position -= 1
            End If
            sourceStream.Seek(position, SeekOrigin.Begin)
            Dim names As New NameTable()
            ' The root element's namespace declarations are loaded into the parser context so
            ' prefixed names in text that begins mid-document can still be read.
            Dim nsManager As XmlNamespaceManager = GetNamespaceManager(names)
            Dim context As New XmlParserContext(names, nsManager, "", XmlSpace.Default)
            reader = XmlReader.Create(sourceReader, settings, context)
            While reader.Read()
                If reader.NodeType = XmlNodeType.EndElement Then
                    ' Updated on every end element, so when the match is found it holds the
                    ' position for that tag.
                    endPosition = TreeViewEx.FindEndTag(sourceStream, charWidth, ed)
                    If reader.Depth = depth AndAlso reader.Name = tagName Then
                        found = True
                        Exit While
                    End If
                End If
            End While
        Catch ex As XmlException
        Catch ex As Exception
        End Try
        ' A failure before the reader or a stream was made leaves it Nothing.
        If reader IsNot Nothing Then reader.Close()
        If sourceReader IsNot Nothing Then sourceReader.Close()
        If sourceReader IsNot Nothing Then sourceReader.Dispose()
        If sourceStream IsNot Nothing Then sourceStream.Close()
        If sourceStream IsNot Nothing Then sourceStream.Dispose()
        ' found is set only just before leaving the loop, so an exception during parsing still
        ' yields -1.
        If found Then
            seg = getSegment(endPosition)
            Return seg
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Reads the root element's text (docElemTreeNode.Text) as an element fragment and copies its
    ''' xmlns declarations into a manager over table. Namespaces is turned off so xmlns attributes
    ''' come through as plain attributes. A malformed root text raises XmlException, which is
    ''' caught, and the manager is returned with whatever was added before the error.
    ''' </summary>
    Private Function GetNamespaceManager(table As NameTable) As XmlNamespaceManager
        Dim nsManager As New XmlNamespaceManager(table)
        Dim rootText As String = docElemTreeNode.Text
        Dim prefix As String = String.Empty
        Try
            ' fragmentReader is a field, not a local; the Using block disposes it on exit.
            fragmentReader = New XmlTextReader(rootText, XmlNodeType.Element, Nothing)
            fragmentReader.Namespaces = False
            Using fragmentReader
                ' Skips any leading non-element nodes so attributes are read from the first
                ' element.
                While Not fragmentReader.EOF AndAlso fragmentReader.NodeType <> XmlNodeType.Element
                    fragmentReader.Read()
                End While
                If fragmentReader.HasAttributes Then
                    While fragmentReader.MoveToNextAttribute()
                        If fragmentReader.Name.StartsWith("xmlns:") Then
                            ' For "xmlns:xs" the prefix becomes "xs"; the bare xmlns form below
                            ' maps the empty prefix, the default namespace.
                            prefix = fragmentReader.Name.Substring(fragmentReader.Name.IndexOf(":") + 1)
                            nsManager.AddNamespace(prefix, fragmentReader.Value)
                        ElseIf fragmentReader.Name.StartsWith("xmlns") Then
                            nsManager.AddNamespace("", fragmentReader.Value)
                        End If
                    End While
                End If
            End Using
        Catch ex As XmlException
        End Try
        Return nsManager
    End Function

    ''' <summary>
    ''' Copies list's items into topList: position 1 puts them in front, position 2 after the last
    ''' item, and any other value changes nothing.
    ''' </summary>
    Private Sub MergeList(list As ListBox, position As Integer)
        If position = 1 Then
            ' Inserting at 0 from the last item back keeps the original order; list a, b, c goes
            ' in as c, then b, then a, leaving a, b, c at the front.
            For i As Integer = list.Items.Count - 1 To 0 Step -1
                topList.Items.Insert(0, list.Items(i))
            Next
            Exit Sub
        End If
        If position = 2 Then
            Dim j As Integer = 0
            While j < list.Items.Count
                topList.Items.Add(list.Items(j))
                j += 1
            End While
        End If
    End Sub

    ''' <summary>
    ''' Finds the last displayable entry of segment segmentCount within topList, or -1 when that
    ''' segment is not buffered or no entry qualifies.
    ''' </summary>
    Private Function lastBufferedKey() As Integer
        If Not bufferedSegments.Contains(segmentCount) Then
            Return -1
        End If
        ' When segmentCount is not the last item of bufferedSegments, the search starts one key
        ' before BufferSegmentIndex of the item after it; with bufferedSegments 3, 5, 4 and
        ' segmentCount 5 that is BufferSegmentIndex(4) - 1. Otherwise it starts at topList's last
        ' key.
        Dim key As Integer = topList.Items.Count - 1
        Dim index As Integer
        If bufferedSegments.Count > 1 AndAlso bufferedSegments.IndexOf(segmentCount) < bufferedSegments.Count - 1 Then
            index = bufferedSegments.IndexOf(segmentCount) + 1
            key = BufferSegmentIndex(bufferedSegments(index))
            key -= 1
        End If
        Dim level As Integer = 0
        ' Walks back over level -1 entries and over level 0 entries other than Element and
        ' EndElement; the first entry above level 0, or a level 0 element or end tag, is returned.
        While key >= 0
            level = getNodeCount(key)
            If level = -1 Then
                key -= 1
            Else
                If level > 0 OrElse level = 0 AndAlso (getnodeType(key) = "EndElement" OrElse getnodeType(key) = "Element") Then
                    Exit While
                End If
                key -= 1
            End If
        End While
        Return key
    End Function

    ''' <summary>
    ''' Lays out rows from shownRowKeys starting at startIndex. shownRowCount counts rows used, and the loop stops at the
    ''' visible row count. Expanded elements stream their descendants while room remains.
    ''' </summary>
    Private Sub ShowNodes(startIndex As Integer)
        ' With no rows listed, the icons and row controls are left untouched.
        If shownRowKeys.Items.Count = 0 Then
            Exit Sub
        End If
        ' Old expand icons go first, since AddExpandButtons at the end adds a fresh set for the
        ' rows drawn now.
        RemoveIcons()
        hScroll.Maximum = 10
        ' Rows before startIndex count as already drawn, so the visible-count limit covers them
        ' too.
        shownRowCount = startIndex
        Dim node As RichTextBox = Nothing
        Dim key As Integer = 0
        Dim expanded As Boolean = False
        Dim endFound As Boolean = False
        Dim i As Integer = startIndex
        While i < shownRowKeys.Items.Count
            key = Convert.ToInt32(shownRowKeys.Items(i))
            expanded = ExpandedState(key)
            ' DisplayNode returns Nothing for an entry with no node type, and such a key uses no
            ' row.
            node = DisplayNode(key)
            If node IsNot Nothing Then
                shownRowCount += 1
                ' Children are streamed only while room remains after this row; ShowChildren
                ' raises shownRowCount itself, hence the second check after it.
                If shownRowCount < xtv.VisibleCount Then
                    If expanded AndAlso getnodeType(key) = "Element" Then
                        ShowChildren(key)
                    End If
                End If
                If shownRowCount >= xtv.VisibleCount Then
                    Exit While
                End If
                If key = queryKey Then
                    eq = node
                End If
                ' A level 0 end tag among the rows means the document's end is on screen, which
                ' rules out the tail fill below.
                If getNodeCount(key) = 0 AndAlso getnodeType(key) = "EndElement" Then
                    endFound = True
                End If
            End If
            i += 1
        End While
        ' Row controls are taken to occupy the first Controls slots in display order.
        lastShownNode = CType(xtv.Controls(shownRowCount - 1), TalteNexTreeNode)
        ClearUnusedNodes()
        ' Tail fill: when rows are still free, the first row is at level 0, no level 0 end tag was
        ' drawn and the last segment is current, buffered entries past lastBufferedKey are drawn
        ' in plain order up to limit.
        If xtv.Controls.Count < xtv.VisibleCount AndAlso getNodeCount(CInt(shownRowKeys.Items(0))) = 0 AndAlso Not endFound AndAlso currentSegment = segmentCount Then
            key = lastBufferedKey()
            ' Runs only when both the first row and the last drawn row come before that key.
            If CInt(shownRowKeys.Items(0)) < key AndAlso CType(node, TalteNexTreeNode).linkedXmlKey < key Then
                If fl Then
                    node = DisplayNode(key)
                    shownRowCount += 1
                End If
                ' limit is topList's end, or the start of the buffered segment that follows
                ' segmentCount in bufferedSegments, so rows do not run into that segment's
                ' entries.
                Dim limit As Integer = topList.Items.Count
                If bufferedSegments.Count > 1 AndAlso bufferedSegments(bufferedSegments.Count - 1) <> segmentCount Then
                    Dim nextIndex As Integer
                    nextIndex = bufferedSegments.IndexOf(segmentCount) + 1
                    limit = BufferSegmentIndex(bufferedSegments(nextIndex))
                End If
                key += 1
                While shownRowCount < xtv.VisibleCount AndAlso key < limit
                    node = DisplayNode(key)
                    shownRowCount += 1
                    key += 1
                End While
            End If
        End If
        ' Buttons are added after all rows are placed so each one can take its row's position.
        AddExpandButtons()
    End Sub

    ''' <summary>
    ''' Row controls are reused rather than removed: those tagged "xmlmaxtreenode" past the first
    ''' shownRowCount get key -1, no text and a white background.
    ''' </summary>
    Private Sub ClearUnusedNodes()
        Dim last As Integer = xtv.Controls.Count - 1
        Dim shown As Integer = shownRowCount
        Dim ctr As Integer = 0
        For i As Integer = 0 To last
            If xtv.Controls(i).Tag.ToString = "xmlmaxtreenode" Then
                ctr += 1
                If ctr > shown Then
                    CType(xtv.Controls(i), TalteNexTreeNode).linkedXmlKey = -1
                    xtv.Controls(i).Text = ""
                    CType(xtv.Controls(i), TalteNexTreeNode).BackColor = Color.White
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks Controls from the end and removes those tagged "icon", stopping at the first tagged
    ''' "TalteNexTreeNode"; this relies on AddExpandButtons adding icons after the row controls.
    ''' </summary>
    Private Sub RemoveIcons()
        Dim last As Integer = xtv.Controls.Count - 1
        For i As Integer = last To 0 Step -1
            If xtv.Controls(i).Tag.ToString = "icon" Then
                ' Walking backwards keeps the indexes of unvisited controls valid after each
                ' RemoveAt.
                xtv.Controls.RemoveAt(i)
            ElseIf xtv.Controls(i).Tag.ToString = "TalteNexTreeNode" Then
                Exit Sub
            End If
        Next
    End Sub

    Private Sub AddExpandButtons()
        ' The count is read once, so buttons added during the loop are not visited.
        Dim cm As Integer = xtv.Controls.Count - 1
        For i As Integer = 0 To cm
            ' Controls that are not TalteNexTreeNode, such as existing icons, fail the cast and
            ' are skipped by the empty Catch.
            Try
                Dim key As Integer = CType(xtv.Controls(i), TalteNexTreeNode).linkedXmlKey
                If getnodeType(key) = "Element" AndAlso HasChildNodes(key) Then

                    Dim button As Label = New ExpandButton(key)
                    ' "-" marks an expanded element and "+" a collapsed one.
                    button.Text = If(ExpandedState(key), "-", "+")
                    button.Tag = "icon"
                    ' The button sits 13 pixels left of its row, clamped at 0; a row at Left 40
                    ' gives x 27, a row at Left 5 gives x 0.
                    button.Location = New Point(Math.Max(0, xtv.Controls(i).Left - 13), CType(xtv.Controls(i), RichTextBox).Location.Y)
                    button.Height = CType(xtv.Controls(i), RichTextBox).Height
                    AddHandler button.Click, AddressOf ToggleExpand_Click
                    xtv.Controls.Add(button)
                End If
            Catch ex As Exception
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Draws the direct children of the expanded element at key, recursing into expanded children,
    ''' until xtv is full or the element's content ends.
    ''' </summary>
    Private Sub ShowChildren(key As Integer)
        If getnodeType(key) <> "Element" OrElse Not ExpandedState(key) Then Exit Sub

        ' stoppingKey holds the element's level, not a key.
        Dim stoppingKey As Integer = getNodeCount(key)
        key = key + 1

        ' Entries at level -1 are skipped here and after each step.
        Dim compkey As Integer = getNodeCount(key)
        While compkey = -1 AndAlso key < topList.Items.Count

            key = key + 1
            compkey = getNodeCount(key)

        End While

        ' A level at or above the element's own means its end tag or a later entry outside it has
        ' been reached.
        While compkey > stoppingKey AndAlso key < topList.Items.Count AndAlso shownRowCount < xtv.VisibleCount

            ' Only entries one level deeper are children; deeper ones belong to a collapsed child
            ' or were drawn by the recursion.
            If compkey = stoppingKey + 1 Then
                DisplayNode(key)
                shownRowCount += 1
                If shownRowCount < xtv.VisibleCount AndAlso ExpandedState(key) Then
                    ShowChildren(key)
                End If
            End If

            ' congenitor moves to the next entry at the child's level or one above; for children
            ' at level 3 it stops at the next "&v=3&" or "&v=2&". If that is the child's end tag,
            ' the step below passes over it.
            key = congenitor(compkey, key)

            If key >= topList.Items.Count Then
                Exit Sub
            End If
            If getnodeType(key) = "EndElement" Then
                key = key + 1
            End If
            compkey = getNodeCount(key)

            While compkey = -1 AndAlso key < topList.Items.Count

                key = key + 1
                compkey = getNodeCount(key)

            End While
        End While

    End Sub

    ''' <summary>
    ''' Builds the row list upwards. Walks back from key, prepending keys to shownRowKeys until topList's
    ''' start or until vls reaches the visible row count. Returns the new row count. Sets atTopListStart when
    ''' the first row is topSegmentFirstKey.
    ''' </summary>
    Private Function FillUpwards(key As Integer, vls As Integer, attType As Integer) As Integer

        Dim nodet As String = String.Empty
        Dim expState As Boolean = False
        Dim ky As Integer = key
        Dim ct As Integer = 0
        Dim ctr As Integer = 0
        Dim prnt As Integer = 0
        Dim ctr2 As Integer = 0
        ' vsls is the row limit; vls arrives with the rows already counted.
        Dim vsls As Integer = xtv.VisibleCount
        Dim prntKey As Integer = 0
        While ky >= 0 And vls < vsls
            nodet = getnodeType(ky)
            ' Entries with no node type take no row.
            If nodet = String.Empty Then
                ky -= 1
                Continue While
            End If
            expState = ExpandedState(ky)
            If nodet = "Element" Then
                ' For an expanded ancestor, rows already prepended at its child level are removed
                ' from shownRowKeys and from the local counters before its descendants are counted.
                If expState Then
                    If ky <> key Then
                        If ct > 0 Then
                            Dim delct As Integer = DeleteAttBuffer(getNodeCount(ky) + 1)
                            If vls < 0 Then
                                vls = 0
                            End If
                            ct -= delct
                            ctr -= delct
                            If ctr < 0 Then ctr = 0
                        End If
                        If vls >= vsls Then

                            Exit While
                        End If
                    End If

                    prnt = ky
                    ctr2 = 0
                    CountDescendants(ky, ctr2, False)
                    ky = prnt
                    ctr += ctr2

                ElseIf shownRowKeys.Items.Count > 1 AndAlso getNodeCount(ky) < getNodeCount(CInt(shownRowKeys.Items(1))) Then
                    Dim dl As Integer = DeleteAttBuffer(getNodeCount(ky) + 1)
                    vls -= dl
                    If vls < 0 Then
                        vls = 0
                    End If

                End If
                ' If the first row is an end tag whose entry has "&v=" and this element's level,
                ' it is dropped before the element is prepended, and vls drops by one more when
                ' the element is collapsed. The level 0 end tag is kept when the last segment is
                ' current.
                If shownRowKeys.Items.Count > 0 Then

                    If currentSegment <> segmentCount OrElse getNodeCount(CInt(shownRowKeys.Items(0))) <> 0 OrElse Not getnodeType(CInt(shownRowKeys.Items(0))) = "EndElement" Then
                        Dim aStr As String = topList.Items(CInt(shownRowKeys.Items(0))).ToString
                        If aStr.Contains("&v=" & getNodeCount(ky).ToString) AndAlso aStr.Contains("&nodetype=EndElement") Then
                            shownRowKeys.Items.RemoveAt(0)

                            If ExpandedState(ky) = False Then
                                vls -= 1
                            End If
                        End If

                    End If
                End If
                ct += 1
                vls += 1
                shownRowKeys.Items.Insert(0, ky)
                ky -= 1
            ElseIf nodet = "EndElement" Then
                ' End tags get a row only when expanded, or when at level 0 while the last segment
                ' is current.
                If currentSegment = segmentCount AndAlso getNodeCount(ky) = 0 OrElse expState Then

                    ct += 1
                    vls += 1
                    shownRowKeys.Items.Insert(0, ky)

                End If
                ' A collapsed end tag sends the walk straight back to the previous entry at its
                ' level, its element's start, skipping the hidden content; collapsedKey records it
                ' unless ep is set.
                If expState = False Then
                    If ep = False Then
                        collapsedKey = ky
                    End If
                    prntKey = getNodeCount(ky)
                    ky = findprecedingrealnode(prntKey, ky)
                    If ky <> -1 Then
                        Continue While
                    Else
                        Exit While
                    End If
                Else
                    ky -= 1
                End If

            Else
                ' Text, comments and other node kinds always take a row.
                ct += 1
                vls += 1
                shownRowKeys.Items.Insert(0, ky)
                ky -= 1

            End If
        End While

        ' atTopListStart is only set here, never cleared.
        If shownRowKeys.Items.Count > 0 Then
            If CInt(shownRowKeys.Items(0)) = GetTopListStart() Then
                atTopListStart = True
            End If
        End If

        Return vls

    End Function

    ''' <summary>
    ''' Collapses the element whose opening entry is startKey and whose closing entry is endKey:
    ''' both carry e=false afterwards, so the rows between are skipped when the tree is laid out.
    ''' </summary>
    Private Sub CollapseRange(startKey As Integer, endKey As Integer)
        ' The check rejects keys outside topList or a reversed range; callers in this file wrap
        ' the call in an empty Catch.
        If startKey < 0 OrElse endKey >= topList.Items.Count OrElse startKey > endKey Then
            Throw New ArgumentOutOfRangeException("startKey")
        End If
        SetExpandedState(startKey, False)
        SetExpandedState(endKey, False)
    End Sub

    Private Sub SetExpandedState(ky As Integer, expstate As Boolean)
        ' Out-of-range keys are ignored. The change is plain text replacement, so every "e=false"
        ' or "e=true" in the entry flips, and setting true only changes an entry that says
        ' "e=false".
        If ky < 0 OrElse ky >= topList.Items.Count Then Exit Sub
        Dim stng As String = topList.Items(ky).ToString
        If expstate Then
            stng = stng.Replace("e=false", "e=true")
        Else
            stng = stng.Replace("e=true", "e=false")
        End If
        topList.Items(ky) = stng
    End Sub

    ''' <summary>
    ''' key is a level here. Removes head rows of shownRowKeys whose entry is at that level and stops at the
    ''' first that is not. The bound is the starting count, so Items(0) exists on every pass.
    ''' Returns how many were removed.
    ''' </summary>
    Private Function DeleteAttBuffer(key As Integer) As Integer

        Dim ctr As Integer = 0
        Dim cnt As Integer = shownRowKeys.Items.Count
        ' The trailing "&" keeps level 1 from matching "&v=12&"; for key 2 the pattern is "&v=2&".
        Dim ky As String = "&v=" & Convert.ToString(key) & "&"

        For i As Integer = 0 To cnt - 1
            If Convert.ToString(topList.Items(CInt(shownRowKeys.Items(0)))).Contains(ky) = False Then Exit For
            shownRowKeys.Items.RemoveAt(0)
            ctr += 1
        Next

        Return ctr

    End Function

    ''' <summary>
    ''' Fills the row list downwards from key, appending to shownRowKeys until vls reaches the visible row
    ''' count or topList ends. attType -1 means start at the first entry whose level is not -1. The
    ''' first loop handles levels above 1, the second levels 0 to 2. Sets atTopListEnd when the last row is
    ''' topSegmentLastKey.
    ''' </summary>
    Private Function DoCongenitors(key As Integer, vls As Integer, attType As Integer) As Integer

        Dim nodet As String = String.Empty
        Dim expState As Boolean = False
        Dim parentkey As Integer = 0
        Dim ctr As Integer = 0
        Dim stopcondition As Integer = xtv.VisibleCount
        Dim firstOrder As Integer = 0
        ' With attType -1, entries at level -1 are skipped and the first real level becomes both
        ' the target level and the starting level.
        If attType = -1 Then

            attType = getNodeCount(key)
            While attType = -1 AndAlso attType < 1 AndAlso key < topList.Items.Count

                key = key + 1
                attType = getNodeCount(key)

            End While
            firstOrder = attType
        Else
            firstOrder = getNodeCount(key)
        End If

        ' First pass, for levels above 1. attType is the shallowest level met so far; an entry at
        ' that level or shallower is listed, and deeper ones are passed over.
        While firstOrder > 1 And key < topList.Items.Count And vls < stopcondition
            nodet = getnodeType(key)
            If nodet = String.Empty Then
                key += 1
                Continue While
            End If
            expState = ExpandedState(key)
            If firstOrder = attType Then
                ' End tags are listed only when expanded and not directly after their own start
                ' row, as checkParentEndTagCongenitor reports, or when the key is lastBufferedKey
                ' in the last segment.
                If nodet <> "EndElement" OrElse (expState AndAlso checkParentEndTagCongenitor(firstOrder) OrElse currentSegment = segmentCount AndAlso key = lastBufferedKey()) Then
                    vls += 1
                    shownRowKeys.Items.Add(key)
                End If
                ' Descendants of an expanded element are not listed, but their rows are reserved
                ' in vls, since ShowNodes draws them via ShowChildren; CountDescendants moves key,
                ' so it is restored.
                If nodet = "Element" AndAlso HasChildNodes(key) Then
                    If expState Then
                        parentkey = key
                        ctr = 0
                        CountDescendants(key, ctr, False)
                        vls += ctr
                        key = parentkey
                    Else
                        If ep = False Then
                            collapsedKey = key
                        End If
                    End If
                End If
            ElseIf firstOrder < attType Then
                If nodet <> "EndElement" OrElse (expState AndAlso checkParentEndTagCongenitor(firstOrder) OrElse currentSegment = segmentCount AndAlso key = topList.Items.Count - 1) Then
                    vls += 1
                    shownRowKeys.Items.Add(key)
                    attType = firstOrder
                End If
            End If
            key += 1
            If key < topList.Items.Count Then
                firstOrder = getNodeCount(key)
            End If

            ' Level -1 entries are stepped over before the next test.
            While firstOrder = -1 And key <= topList.Items.Count - 1
                key += 1
                If key < topList.Items.Count Then
                    firstOrder = getNodeCount(key)
                End If
            End While
        End While

        ' Second pass, from wherever the first stopped, while the level is 0 to 2 and rows remain.
        While firstOrder >= 0 And firstOrder <= 2 And key < topList.Items.Count And vls < stopcondition
            nodet = getnodeType(key)
            If nodet = String.Empty Then
                key += 1
                Continue While
            End If
            expState = ExpandedState(key)
            If nodet <> "EndElement" OrElse (expState AndAlso checkParentEndTagCongenitor(firstOrder) OrElse currentSegment = segmentCount AndAlso key = lastBufferedKey()) Then
                vls += 1
                shownRowKeys.Items.Add(key)
                ' A collapsed level 0 element jumps via congenitor(0, key) to the next entry at
                ' level 0 or -1, skipping its hidden content, and nodet is re-read there.
                If expState = False AndAlso firstOrder = 0 Then

                    If ep = False AndAlso nodet = "Element" Then
                        collapsedKey = key
                    End If

                    If nodet = "Element" Then
                        key = congenitor(0, key)
                        If key < topList.Items.Count Then nodet = getnodeType(key)
                    End If
                End If
            End If
            If firstOrder >= 0 AndAlso nodet = "Element" AndAlso HasChildNodes(key) Then
                If expState Then
                    parentkey = key
                    ctr = 0
                    CountDescendants(key, ctr, False)
                    vls += ctr
                    If firstOrder >= 1 Then
                        key = parentkey
                    ElseIf firstOrder = 0 Then
                        ' For level 0, key is not restored and stays where CountDescendants
                        ' stopped; key - 1 offsets the key += 1 below so that entry is examined
                        ' next. For lastBufferedKey in the last segment the key is listed instead
                        ' when room remains.
                        If currentSegment = segmentCount AndAlso key = lastBufferedKey() Then
                            If vls < stopcondition Then
                                shownRowKeys.Items.Add(key)
                                vls += 1
                            End If
                        Else
                            key -= 1
                        End If

                        ' Stops when the entry where counting ended is not expanded.
                        If ExpandedState(key) = False Then
                            Exit While
                        End If
                    End If

                    If vls >= stopcondition Then Exit While
                Else
                    If ep = False Then
                        collapsedKey = key
                    End If
                End If
            End If

            ' After a level 1 entry, entries deeper than level 1 are skipped, since their rows are
            ' already reserved or hidden.
            If firstOrder = 1 Then

                key += 1
                If key < topList.Items.Count Then
                    firstOrder = getNodeCount(key)
                End If

                While (firstOrder = -1 OrElse firstOrder > 1) And key < topList.Items.Count
                    key += 1
                    If key < topList.Items.Count Then
                        firstOrder = getNodeCount(key)
                    End If
                End While
            Else
                key += 1
            End If

            If key < topList.Items.Count Then
                firstOrder = getNodeCount(key)
            End If
            While firstOrder = -1 And key < topList.Items.Count
                key += 1
                If key < topList.Items.Count Then
                    firstOrder = getNodeCount(key)
                End If
            End While
        End While

        ' atTopListEnd is only set here.
        If shownRowKeys.Items.Count > 0 AndAlso CInt(shownRowKeys.Items(shownRowKeys.Items.Count - 1)) = GetTopListEnd() Then
            atTopListEnd = True
        End If

        Return vls

    End Function

    ''' <summary>
    ''' Returns False when the last listed row is an Element entry whose text has "&amp;v=" followed
    ''' by keySegment, so an end tag right after its own start is not listed; an empty list gives
    ''' True.
    ''' </summary>
    Private Function checkParentEndTagCongenitor(keySegment As Integer) As Boolean
        If shownRowKeys.Items.Count = 0 Then Return True
        Dim compStr As String = topList.Items(CInt(shownRowKeys.Items(shownRowKeys.Items.Count - 1))).ToString

        If compStr.Contains("&v=" & keySegment.ToString) AndAlso compStr.Contains("&nodetype=Element") Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Searches forward from key + 1 for an entry at level or level - 1 and returns
    ''' topList.Items.Count when none is found, a bound callers check.
    ''' </summary>
    Private Function congenitor(level As Integer, key As Integer) As Integer
        Dim levelStr As String = "&v=" & level.ToString & "&"
        Dim parentLevel As Integer = level - 1
        Dim parentStr As String = "&v=" & parentLevel.ToString & "&"
        key += 1
        While key < topList.Items.Count
            If topList.Items(key).ToString.Contains(levelStr) OrElse topList.Items(key).ToString.Contains(parentStr) Then
                Exit While
            End If
            key += 1
        End While
        Return key
    End Function

    ''' <summary>
    ''' Searches backward from key - 1 for an entry at level; returns -1 when none exists.
    ''' </summary>
    Private Function findprecedingrealnode(level As Integer, key As Integer) As Integer
        Dim levelStr As String = "&v=" & level.ToString & "&"
        key -= 1
        While key >= 0
            If topList.Items(key).ToString.Contains(levelStr) Then
                Exit While
            End If
            key -= 1
        End While
        Return key
    End Function

    ''' <summary>
    ''' Like findprecedingrealnode, but returns -1 as soon as an entry at level - 1 comes first, so
    ''' the search stays inside the parent.
    ''' </summary>
    Private Function findPrecedingNodeInParent(level As Integer, key As Integer) As Integer
        Dim levelStr As String = "&v=" & level.ToString & "&"
        Dim parentLevel As Integer = level - 1
        Dim parentStr As String = "&v=" & parentLevel.ToString & "&"
        key -= 1
        While key >= 0
            If topList.Items(key).ToString.Contains(levelStr) Then
                Exit While
            End If
            If topList.Items(key).ToString.Contains(parentStr) Then
                Return -1
            End If
            key -= 1
        End While
        Return key
    End Function

    ''' <summary>
    ''' Sets the expanded flag of the end tag that closes the element at key, marks collapsed end
    ''' tags with "sts=" and a segment, and on collapse clears the start entry too. Returns False
    ''' for a bad key, when the end tag cannot be found or loaded, or when the scan runs past
    ''' topList.
    ''' </summary>
    Private Function SetEndTagState(key As Integer, expand As Boolean) As Boolean
        If key < 0 OrElse key >= topList.Items.Count Then
            Return False
        End If
        Dim startKey As Integer = key
        Dim level As Integer = getNodeCount(key)
        Dim lastKey As Integer = lastBufferedKey()
        ' With the source read and a level 0 key, the end tag is taken to be lastBufferedKey: it
        ' is set expanded, and on collapse CollapseRange clears both it and the start. Errors from
        ' a reversed range are swallowed.
        If sourceRead AndAlso level = 0 AndAlso lastKey >= 0 Then
            SetExpandedState(lastKey, True)
            Try
                If Not expand Then
                    CollapseRange(startKey, lastKey)
                End If
            Catch ex As Exception
            End Try
            Return True
        End If
        Dim seg As Integer
        Dim levelStr As String, stng As String
        Dim startIndex As Integer
        Dim swapFile As String
        Dim segmentList As ListBox
        Dim loaded As Integer, savedSegment As Integer
        ' When level is 1, segments exist and DEChildCount is 1, the end tag is sought in segment
        ' segmentCount as the last level 1 EndElement, scanning backward.
        If level = 1 AndAlso segmentCount > 0 AndAlso DEChildCount = 1 Then
            seg = segmentCount
            levelStr = "&v=" & level.ToString & "&"
            stng = String.Empty
            If bufferedSegments.Contains(seg) Then
                ' The buffered case scans topList from its last key down to the segment's first
                ' key.
                startIndex = BufferSegmentIndex(seg)
                key = topList.Items.Count - 1
                While key >= startIndex
                    If topList.Items(key).ToString.Contains(levelStr) AndAlso topList.Items(key).ToString.Contains("&nodetype=EndElement&") Then
                        Exit While
                    End If
                    key -= 1
                End While
                If key < 0 Then
                    Return False
                End If
                stng = topList.Items(key).ToString
                If expand Then
                    stng = stng.Replace("e=false", "e=true")
                Else
                    stng = stng.Replace("e=true", "e=false")
                End If
                topList.Items(key) = stng
                If Not expand Then
                    stng = topList.Items(key).ToString
                    ' "sts=" is appended only once, so collapsing again keeps the first mark.
                    If Not stng.Contains("&sts=") Then
                        stng = stng & "sts=" & seg.ToString & "&"
                        topList.Items(key) = stng
                    End If
                End If
            Else
                ' Not buffered: the segment's entries are loaded into a scratch ListBox, edited
                ' the same way and written back to its swap file, storage(seg, 0), or
                ' SwapFileName(seg) when that is empty.
                swapFile = storage(seg, 0)
                segmentList = New ListBox
                loaded = LoadSegmentList(segmentList, seg)
                If loaded <= 0 Then
                    Return False
                End If
                key = segmentList.Items.Count - 1
                While key >= 0
                    If segmentList.Items(key).ToString.Contains(levelStr) AndAlso segmentList.Items(key).ToString.Contains("&nodetype=EndElement&") Then
                        Exit While
                    End If
                    key -= 1
                End While
                If key < 0 Then
                    Return False
                End If
                stng = segmentList.Items(key).ToString
                If expand Then
                    stng = stng.Replace("e=false", "e=true")
                Else
                    stng = stng.Replace("e=true", "e=false")
                End If
                segmentList.Items(key) = stng
                If Not expand Then
                    stng = segmentList.Items(key).ToString
                    If Not stng.Contains("&sts=") Then
                        ' Here the mark is "sts=0" rather than the segment number.
                        stng &= "sts=0&"
                        segmentList.Items(key) = stng
                    End If
                End If
                ' currentSegment points at seg only for the WriteTempFile call and is restored
                ' after it.
                savedSegment = currentSegment
                If String.IsNullOrEmpty(swapFile) Then
                    swapFile = SwapFileName(seg)
                End If
                currentSegment = seg
                WriteTempFile(swapFile, 0, segmentList)
                currentSegment = savedSegment
            End If
            ' "ets=" on the start entry records the segment that holds its end tag and is added
            ' once.
            stng = topList.Items(startKey).ToString
            If Not stng.Contains("&ets=") Then
                stng = stng & "ets=" & seg.ToString & "&"
                topList.Items(startKey) = stng
            End If
            Return True
        End If
        ' General case: the first EndElement at or above the start level from key onward is taken
        ' as the closing tag, and only one at exactly that level is changed. Collapsing adds
        ' "sts=" with currentSegment and clears the start via CollapseRange.
        Dim compLevel As Integer = 0
        If key < topList.Items.Count Then
            compLevel = getNodeCount(key)
            While key < topList.Items.Count
                If compLevel <= level AndAlso getnodeType(key) = "EndElement" Then
                    Exit While
                End If
                key += 1
                compLevel = getNodeCount(key)
            End While
        End If
        If key < topList.Items.Count AndAlso compLevel = level Then
            SetExpandedState(key, expand)
            If Not expand Then
                Dim endStr As String = topList.Items(key).ToString
                If Not endStr.Contains("&sts=") Then
                    endStr = endStr & "sts=" & currentSegment.ToString & "&"
                    topList.Items(key) = endStr
                End If
                Try
                    CollapseRange(startKey, key)
                Catch ex As Exception
                End Try
            End If
        End If
        If Not (key >= 0 And key < topList.Items.Count) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same search as the general case of SetEndTagState, but the start level comes from level,
    ''' "sts=" uses segment, and the collapse range starts at collapsedKey instead of key, in the
    ''' level 0 shortcut too.
    ''' </summary>
    Private Function SetEndTagStateAt(key As Integer, level As Integer, expand As Boolean, segment As Integer) As Boolean
        If key < 0 OrElse key >= topList.Items.Count Then
            Return False
        End If
        Dim startLevel As Integer = level
        Dim lastKey As Integer = lastBufferedKey()
        If sourceRead AndAlso startLevel = 0 AndAlso lastKey >= 0 Then
            SetExpandedState(lastKey, True)
            Try
                If Not expand Then
                    CollapseRange(collapsedKey, lastKey)
                End If
            Catch ex As Exception
            End Try
            Return True
        End If
        If key < topList.Items.Count Then
            level = getNodeCount(key)
            While key < topList.Items.Count
                If level <= startLevel AndAlso getnodeType(key) = "EndElement" Then
                    Exit While
                End If
                key += 1
                level = getNodeCount(key)
            End While
        End If
        If key < topList.Items.Count AndAlso level = startLevel Then
            SetExpandedState(key, expand)
            If Not expand Then
                Dim stng As String = topList.Items(key).ToString
                If Not stng.Contains("&sts=") Then
                    stng = stng & "sts=" & segment.ToString & "&"
                    topList.Items(key) = stng
                End If
                Try
                    CollapseRange(collapsedKey, key)
                Catch ex As Exception
                End Try
            End If
        End If
        If Not (key >= 0 And key < topList.Items.Count) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds to count the rows the element at key shows below itself and moves key forward (ByRef)
    ''' past what it counted. Expanded children count with their own descendants and end tags, while
    ''' collapsed children count as one row and their content is skipped. Counting stops early at
    ''' xtv.VisibleCount, leaving key mid-content.
    ''' </summary>
    Private Sub CountDescendants(ByRef key As Integer, ByRef count As Integer, nested As Boolean)
        Dim level As Integer = getNodeCount(key)
        If level = -1 Then
            Exit Sub
        End If
        key = key + 1
        If key >= topList.Items.Count Then
            Exit Sub
        End If
        Dim childLevel As Integer = getNodeCount(key)
        While childLevel = -1
            key = key + 1
            If key >= topList.Items.Count Then
                Exit Sub
            End If
            childLevel = getNodeCount(key)
        End While
        While childLevel >= level And key < topList.Items.Count
            ' A level equal to the element's own is its end tag, counted only in the top call
            ' where nested is False; an expanded element with two collapsed child elements ends a
            ' top call with count 3, one per child plus this end tag.
            If childLevel = level Then
                If Not nested Then
                    count = count + 1
                End If
                Exit Sub
            End If
            If ExpandedState(key) Then
                count = count + 1
                ' The recursion leaves key on the child's end tag; if it ends on an Element, key
                ' returns to the child.
                If HasChildNodes(key) Then
                    Dim parentKey As Integer = key
                    CountDescendants(key, count, True)
                    If getnodeType(key) = "Element" Then
                        key = parentKey
                    End If
                End If
                If count >= xtv.VisibleCount Then
                    Exit While
                End If
                If key >= topList.Items.Count Then
                    Exit Sub
                End If
                ' The expanded child's end tag is counted here, since the nested call does not
                ' count it.
                If getnodeType(key) = "EndElement" Then
                    count = count + 1
                End If
                key = key + 1
            Else
                ' A collapsed child counts once, and its end tag does not count.
                If getnodeType(key) <> "EndElement" Then
                    count = count + 1
                    If Not ep Then
                        collapsedKey = key
                    End If
                    If count >= xtv.VisibleCount Then
                        Exit Sub
                    End If
                End If
                If HasChildNodes(key) Then
                    key = key + 1
                    If key >= topList.Items.Count Then
                        Exit Sub
                    End If
                    Dim nextLevel As Integer = getNodeCount(key)
                    While nextLevel = -1
                        key = key + 1
                        If key >= topList.Items.Count Then
                            Exit Sub
                        End If
                        nextLevel = getNodeCount(key)
                    End While
                    ' Entries deeper than the collapsed child are skipped, landing on its end tag
                    ' at childLevel.
                    While nextLevel > childLevel
                        key = key + 1
                        If key >= topList.Items.Count Then
                            Exit Sub
                        End If
                        nextLevel = getNodeCount(key)
                        While nextLevel = -1
                            key = key + 1
                            If key >= topList.Items.Count Then
                                Exit Sub
                            End If
                            nextLevel = getNodeCount(key)
                        End While
                    End While
                Else
                    key = key + 1
                End If
            End If
            If key >= topList.Items.Count Then
                Exit Sub
            End If
            childLevel = getNodeCount(key)
            While childLevel = -1
                key = key + 1
                If key >= topList.Items.Count Then
                    Exit Sub
                End If
                childLevel = getNodeCount(key)
            End While
        End While
    End Sub

    ''' <summary>
    ''' Reads the text between "&amp;e=" and the next "&amp;"; only exactly "true" counts as
    ''' expanded, and out-of-range keys or blank entries give False. It is Shared, so it is callable
    ''' without a form instance.
    ''' </summary>
    Friend Shared Function ExpandedState(key As Integer) As Boolean
        If key < 0 OrElse key >= topList.Items.Count Then
            Return False
        End If
        Dim stng As String = String.Empty
        stng = topList.Items(key).ToString
        If String.IsNullOrEmpty(stng.Trim) Then
            Return False
        End If
        stng = stng.Substring(stng.IndexOf("&e=") + 3)
        stng = stng.Substring(0, stng.IndexOf("&"))
        If Not stng = "true" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a row for the entry at key with AddNewNode and returns it, or Nothing when the entry
    ''' has no node type.
    ''' </summary>
    Private Function DisplayNode(key As Integer) As RichTextBox
        Dim nodet As String = getnodeType(key)
        If String.IsNullOrEmpty(nodet) Then
            Return Nothing
        End If
        getNodeCount(key)
        Dim nodeText As String = topList.Items(key).ToString
        If String.IsNullOrEmpty(dtdSubset) AndAlso nodeText = String.Empty Then
            nodeText = topList.Items(key).ToString
        End If
        ' Except for Text nodes, the text starts at the first "<"; it then ends before the first
        ' "&v=", so "x<a b='1'>&v=2&e=true&" gives "<a b='1'>".
        If nodet <> "Text" AndAlso nodeText.IndexOf("<") >= 0 Then
            nodeText = nodeText.Substring(nodeText.IndexOf("<"))
        End If
        ' For comments the cut uses the first "&v=" after "-->", so "&v=" inside the comment text
        ' survives.
        If getnodeType(key) = "Comment" Then
            nodeText = nodeText.Substring(0, nodeText.IndexOf("&v=", nodeText.IndexOf("-->")))
        Else
            nodeText = nodeText.Substring(0, nodeText.IndexOf("&v="))
        End If
        Dim node As TalteNexTreeNode = AddNewNode(nodeText, key, True)
        Return node
    End Function

End Class
