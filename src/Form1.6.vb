Imports System.Threading
Imports System.IO
Imports System.Xml
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.ComponentModel
Imports System.Management

Partial Public Class Form1
    Inherits Form


#Region "Variables"
    Private eg As Boolean
    Private fe As Form
    Private fi As Boolean
    Private fragmentReader As XmlTextReader
    Private atTopListStart As Boolean
    Private atTopListEnd As Boolean
    Private sourceTreeReader As TreeViewEx
    Private copyBuffer As System.Windows.Forms.ListBox
    Private copiedNodeCount As Integer
    Private fd As Integer = -1
    Private copiedNodeKey As Integer = -1 ' -1 until a copy succeeds, so an early paste does nothing
    Private Shared messageBoxCaption As String

#End Region

#Region "Methods"

#Region "Edit"

    Private Sub PlaceCaretAfterIndent(index As Integer)
        ' The caret is placed after the leading whitespace. Example: vbLf & "  <a>" puts
        ' SelectionStart at 3. The control must be a RichTextBox, or the cast throws.
        If gbx.Controls(index).Text.StartsWith(vbLf) Then
            Dim pos = 0
            Dim chars() As Char = gbx.Controls(index).Text.ToCharArray()
            pos = 0
            Do While pos < chars.Length
                If chars(pos) > " "c Then
                    Exit Do
                End If
                pos += 1
            Loop
            gbx.Controls(index).Focus()
            fi = False
            CType(gbx.Controls(index), RichTextBox).SelectionStart = pos
            Me.xtv.SelectedNode.Focus()
            Me.xtv.SelectedNode.BackColor = Color.LightSkyBlue
        End If
    End Sub


    Private Sub ShowDocumentType(index As Integer)

        Dim content As String = topList.Items(CType(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey).ToString()
        ' The item must contain "&v=". Otherwise Substring gets -1 and throws.
        content = content.Substring(0, content.IndexOf("&v="))
        fe = New FormText(0)
        fe.Controls("splitContainer1").Controls(0).Controls("txtText").Text = content
        fe.Text = "DocumentType (Read only)"
        CType(fe.Controls("splitContainer1").Controls(0).Controls("txtText"), RichTextBox).ReadOnly = True
        fe.Controls("splitContainer1").Controls(1).Controls(0).Controls("btnClose").Text = "Close"
        fe.Controls("splitContainer1").Controls(1).Controls(0).Controls("btnCancel").Visible = False

        fe.ShowDialog()

    End Sub

    Private Sub ExpandTextBox()
        Dim box As RichTextBox = Nothing
        Dim content As String = String.Empty
        For i As Integer = 0 To gbx.Controls.Count - 1
            ' The check compares the exact type name, so controls derived from RichTextBox are not
            ' matched.
            If gbx.Controls(i).Focused AndAlso gbx.Controls(i).GetType().Name = "RichTextBox" Then
                box = CType(gbx.Controls(i), RichTextBox)
                content = box.Text
                If box.Focused = True Then
                    fe = New FormText(0)
                    fe.BackColor = Color.White
                    fe.Controls("splitContainer1").Controls(0).Controls("txtText").Text = content
                    Dim result As DialogResult = fe.ShowDialog()
                    If result = Windows.Forms.DialogResult.Yes Then
                        ' An empty result leaves the box unchanged, so the text cannot be cleared
                        ' through this dialog.
                        If Not String.IsNullOrEmpty(fe.Controls("splitContainer1").Controls(0).Controls("txtText").Text) Then
                            fi = True
                            box.Text = fe.Controls("splitContainer1").Controls(0).Controls("txtText").Text
                        End If
                    End If
                    fe.Dispose()
                    fe = Nothing

                End If
            End If
        Next

    End Sub


#End Region


#Region "Insert"

    ''' <summary>
    ''' Copies the selected node and its content into copyBuffer and places the plain text on the clipboard.
    ''' Any failure leaves copiedNodeKey at -1.
    ''' </summary>
    Private Sub CopySelectedNode(ByVal sender As Object, ByVal e As EventArgs)

        If Not Me.xtv.SelectedNode Is Nothing Then
            copiedNodeKey = CType(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
            If Me.xtv.SelectedNode Is Nothing _
                       OrElse getnodeType(copiedNodeKey) = "XmlDeclaration" _
                       OrElse getnodeType(copiedNodeKey) = "EndElement" Then
                Exit Sub ' do not copy this node
            End If
        Else
            Exit Sub
        End If
        ' Segment 0 holds the document element, and the document element is never copied.
        If Me.xtv.Controls.Count = 0 OrElse (currentSegment = 0 AndAlso copiedNodeKey = docElemTreeNode.linkedXmlKey) Then
            ShowMessage("Unable to copy selected node", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        errorTrace = "Copy. "

        Dim depth As Integer = getNodeCount(copiedNodeKey)
        Dim loadResult As Integer = 0
        Dim buffer As New ListBox
        Dim endIndex As Integer = 0
        Dim segment As Integer = 0
        Dim itemIndex As Integer = 0
        Dim clipText As New System.Text.StringBuilder
        Try
            If NodeHasEndTag(copiedNodeKey) = False Then
                endIndex = copiedNodeKey
            Else
                endIndex = congenitor(getNodeCount(copiedNodeKey), copiedNodeKey)
            End If

            If endIndex < topList.Items.Count Then
                ' everything is easy here. either all fits in the topList or the parent tag is in topList and the rest can be buffered
                ' we should not have to buffer in a loop 
                segment = GetSegment(endIndex)
                If segment <> currentSegment OrElse segment - currentSegment > 1 Then
                    ' either the node spans 3 segments or no parent is visible
                    ' try to buffer and check
                    Dim prevIndex As Integer = bufferedSegments.IndexOf(currentSegment)
                    For seg As Integer = currentSegment + 1 To segment
                        ' Each segment after currentSegment, up to the end's segment, must be
                        ' buffered and must sit right after the previous one in bufferedSegments.
                        ' Example: {3,4,5} with currentSegment 3 and the end in 5 passes. {3,5,4}
                        ' fails, because 4 is not at the position after 3.
                        If Not bufferedSegments.Contains(seg) OrElse bufferedSegments.IndexOf(seg) <> prevIndex + 1 Then
                            ShowMessage("Unable to copy selected node because it is too large. ", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                            copiedNodeKey = -1
                            ' Setting copiedNodeKey to -1 makes PasteAfterSelectedNode and PasteReplace do nothing until a later copy
                            ' succeeds. Every failure path repeats this same reset.
                            If copyBuffer IsNot Nothing Then
                                copyBuffer.Items.Clear()
                            End If
                            pasteToolStripButton.BackColor = Color.FloralWhite
                            pasteToolStripButton.ToolTipText = "Paste "
                            Exit Sub
                        End If

                        prevIndex = bufferedSegments.IndexOf(seg)
                    Next
                End If
                Call CopyBufferedNode(copiedNodeKey, endIndex)
            Else
                ' The end lies past topList, so copying continues from the tail of topList into
                ' the next segment. That only lines up when currentSegment is the last buffered
                ' segment.
                If currentSegment <> bufferedSegments(bufferedSegments.Count - 1) Then
                    ShowMessage("Unable to copy selected node  because it is too large.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    copiedNodeKey = -1
                    If copyBuffer IsNot Nothing Then
                        copyBuffer.Items.Clear()
                    End If
                    pasteToolStripButton.BackColor = Color.FloralWhite
                    pasteToolStripButton.ToolTipText = "Paste "
                    Exit Sub
                End If
                ' this node spans segments
                'Get the real closing tag segment and item index
                segment = FindEndTagSegment(getnodeName(copiedNodeKey), GetSegment(copiedNodeKey))

                ' buffer until we are at this segment

                If segment = -1 Then
                    copiedNodeKey = -1
                    If copyBuffer IsNot Nothing Then
                        copyBuffer.Items.Clear()
                    End If
                    pasteToolStripButton.BackColor = Color.FloralWhite
                    pasteToolStripButton.ToolTipText = "Paste "
                    Exit Sub
                End If
                ' Only one further segment is read below, so an end more than one segment past the
                ' last buffered one is refused.
                If segment > bufferedSegments(bufferedSegments.Count - 1) + 1 Then
                    ShowMessage("Unable to copy selected node because it is too large.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    copiedNodeKey = -1
                    If copyBuffer IsNot Nothing Then
                        copyBuffer.Items.Clear()
                    End If
                    pasteToolStripButton.BackColor = Color.FloralWhite
                    pasteToolStripButton.ToolTipText = "Paste "
                    Exit Sub
                End If
                copiedNodeCount = 0
                copyBuffer = New ListBox
                ' get the closing tag item index
                itemIndex = copiedNodeKey
                Do While itemIndex < topList.Items.Count
                    copyBuffer.Items.Add(topList.Items(itemIndex))
                    If getnodeType(itemIndex) <> "EndElement" Then
                        copiedNodeCount += 1
                    End If
                    itemIndex += 1
                Loop
                ' The segment is read from column 0 of storage when that column holds text.
                ' Otherwise it is read from the file between the column 1 positions of this
                ' segment and the next one, with columns 2 and 3 as line bounds.
                segment = bufferedSegments(bufferedSegments.Count - 1) + 1
                Dim segmentData As String = storage(segment, 0)
                Dim fromPos As Int64 = 0
                Dim toPos As Int64 = 0

                If String.IsNullOrEmpty(segmentData) Then
                    fromPos = Convert.ToInt64(storage(segment, 1))
                    If segment < segmentCount Then
                        toPos = Convert.ToInt64(storage(segment + 1, 1))
                    Else
                        toPos = fromPos
                    End If
                    Dim lineStart As Integer = Convert.ToInt32(storage(segment, 2))
                    Dim lineEnd As Integer = Convert.ToInt32(storage(segment, 3))

                    ' The "xx" placeholder sits at position 0 and is removed only when the load
                    ' reports items. On failure the whole copy is abandoned.
                    buffer.Items.Add("xx")
                    If segment = 0 AndAlso segment < segmentCount AndAlso Form1.enc Is System.Text.Encoding.Unicode Then
                        toPos += 1
                    End If

                    Form1.errorTrace = "Copy "
                    Using stream As New FileStream(xmlfile, FileMode.Open, FileAccess.Read)

                        loadResult = sourceTreeReader.LoadBufferFromSource(Form1.enc, stream, buffer, fromPos, toPos, lineStart, lineEnd)
                        stream.Close()
                        stream.Dispose()
                    End Using
                    If loadResult > 0 Then
                        buffer.Items.RemoveAt(0)
                    End If
                Else
                    loadResult = ReloadSegmentSwapFile(segmentData, buffer)
                End If

                If loadResult <= 0 Then ' something went wrong with loadbuffer
                    ShowMessage("Unable to copy selected node", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    copiedNodeKey = -1
                    If copyBuffer IsNot Nothing Then
                        copyBuffer.Items.Clear()
                    End If
                    pasteToolStripButton.BackColor = Color.FloralWhite
                    pasteToolStripButton.ToolTipText = "Paste "
                    Exit Sub
                End If

                ' The copy ends at the first loaded item at the node's own depth or one level
                ' above it. Example: depth 2 searches for "&v=2&" or "&v=1&". The trailing "&"
                ' stops "&v=2" from also matching "&v=21".
                Dim searchKey As String = "&v=" & depth.ToString() & "&"
                Dim searchKeyPrev As String = "&v=" & (depth - 1).ToString() & "&"
                loadResult = 0
                Do While loadResult < buffer.Items.Count
                    If buffer.Items(loadResult).ToString.Contains(searchKey) OrElse
                       buffer.Items(loadResult).ToString.Contains(searchKeyPrev) Then
                        Exit Do
                    End If
                    loadResult += 1
                Loop

                If loadResult >= buffer.Items.Count Then
                    'copy item not found, cant copy
                    ShowMessage("Unable to copy selected node because it is too large. ", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    copiedNodeKey = -1
                    If copyBuffer IsNot Nothing Then
                        copyBuffer.Items.Clear()
                    End If
                    pasteToolStripButton.BackColor = Color.FloralWhite
                    pasteToolStripButton.ToolTipText = "Paste "
                    Exit Sub
                End If
                itemIndex = 0
                ' The matching item is included, because the loop stops only after passing
                ' loadResult.
                Do Until (itemIndex > loadResult)
                    copyBuffer.Items.Add(buffer.Items(itemIndex))
                    If Not buffer.Items(itemIndex).ToString.Contains("EndElement") Then
                        copiedNodeCount += 1
                    End If

                    itemIndex += 1
                Loop

            End If
            ' If the clipboard is busy, the ExternalException is ignored and the copy still counts
            ' as done. Pasting works from copyBuffer, not from the clipboard. Clipboard calls need an STA
            ' thread.
            Try
                Clipboard.Clear()
                Threading.Thread.Sleep(500)
                Dim line As String = String.Empty
                itemIndex = 0
                Do Until (itemIndex = copyBuffer.Items.Count)
                    line = copyBuffer.Items(itemIndex).ToString
                    ' Only the text before "&v=" is placed on the clipboard. Items without "&v="
                    ' are skipped.
                    If line.Contains("&v=") Then
                        line = line.Substring(0, line.IndexOf("&v="))
                        clipText.Append(line)
                        ' Only the clipboard text is cut off after 50000 characters. copyBuffer still
                        ' holds every copied item for pasting.
                        If clipText.Length > 50000 Then
                            Exit Do ' dont want to use too much memory
                        End If
                    End If
                    itemIndex += 1
                Loop
                ' Clipboard.SetText throws on an empty string, so nothing is set when no item had
                ' "&v=".
                If clipText.Length > 0 Then
                    Clipboard.SetText(clipText.ToString, TextDataFormat.UnicodeText)
                End If
            Catch ex As System.Runtime.InteropServices.ExternalException
            End Try
            Me.Edit_Paste.Enabled = True
            pasteToolStripButton.BackColor = Color.LightSeaGreen

        Catch ex As System.IndexOutOfRangeException
            copiedNodeKey = -1
            If copyBuffer IsNot Nothing Then
                copyBuffer.Items.Clear()
            End If
            pasteToolStripButton.BackColor = Color.FloralWhite
            pasteToolStripButton.ToolTipText = "Paste "
        Catch ex As ArgumentException
            copiedNodeKey = -1
            If copyBuffer IsNot Nothing Then
                copyBuffer.Items.Clear()
            End If
            pasteToolStripButton.BackColor = Color.FloralWhite
            pasteToolStripButton.ToolTipText = "Paste "
        End Try

    End Sub


    ''' <summary>
    ''' copiedNodeCount counts the copied items that are not EndElement. Example: "&lt;a&gt;", "&lt;b/&gt;",
    ''' "&lt;/a&gt;" is three items with a count of 2.
    ''' </summary>
    Private Sub CopyBufferedNode(ByVal startIndex As Integer, ByVal endIndex As Integer)
        'copy a simple, fully buffered node to clipboardspace
        copiedNodeCount = 0
        copyBuffer = New ListBox


        ' When NodeHasEndTag is false the node is a single item, so the range collapses to startIndex.
        If NodeHasEndTag(startIndex) = False Then ' not a parent tag
            endIndex = startIndex
        End If
        Try
            Dim i As Integer = startIndex
            Do While (i <= endIndex) ' not necessarily just 1 node to copy!
                ' Blank items, such as ones blanked by PasteReplace, are not copied.
                If topList.Items(i).ToString.Trim.Length > 0 Then

                    copyBuffer.Items.Add(topList.Items(i))
                    ' Items end with "&", so the appended text forms "&i&".
                    If (getnodeType(i) = "Element") AndAlso Not HasChildNodes(i) Then
                        copyBuffer.Items(copyBuffer.Items.Count - 1) &= "i&"
                    End If
                    If getnodeType(i) <> "EndElement" Then
                        copiedNodeCount += 1
                    End If
                End If
                i += 1
            Loop
        Catch ex As IndexOutOfRangeException
            startIndex = -1
            If copyBuffer IsNot Nothing Then
                copyBuffer.Items.Clear()
            End If
            pasteToolStripButton.BackColor = Color.FloralWhite
        End Try
        pasteToolStripButton.ToolTipText = "Paste " + getnodeName(startIndex)
    End Sub
    ''' <summary>
    ''' Stamps the first item of copyBuffer with "ets=" and the last with "sts=", both set to
    ''' currentSegment, replacing any earlier value.
    ''' </summary>
    Private Sub StampCopyBufferSegment()
        Dim item As String = copyBuffer.Items(0).ToString
        Dim attr As String = String.Empty
        If Not item.Contains("&ets=") Then
            item &= "ets=" + currentSegment.ToString() + "&"c
            copyBuffer.Items(0) = item
        Else
            ' The old stamp is cut out as "ets=N&" and a new one is appended. Example:
            ' "...&ets=3&x=1&" with currentSegment 7 becomes "...&x=1&ets=7&". The appended text
            ' relies on the item already ending in "&".
            attr = item.Substring(item.IndexOf("&ets=") + 1)
            attr = attr.Substring(0, attr.IndexOf("&"c) + 1)
            item = item.Replace(attr, String.Empty)
            item &= "ets=" + currentSegment.ToString() + "&"c
            copyBuffer.Items(0) = item
        End If
        ' With a single item, the item gets both the ets and sts stamps.
        item = copyBuffer.Items(copyBuffer.Items.Count - 1).ToString
        attr = String.Empty
        If Not item.Contains("&sts=") Then
            item &= "sts=" + currentSegment.ToString() + "&"c
            copyBuffer.Items(copyBuffer.Items.Count - 1) = item
        Else
            attr = item.Substring(item.IndexOf("&sts=") + 1)
            attr = attr.Substring(0, attr.IndexOf("&"c) + 1)
            item = item.Replace(attr, String.Empty)
            item &= "sts=" + currentSegment.ToString() + "&"c
            copyBuffer.Items(copyBuffer.Items.Count - 1) = item
        End If

    End Sub


    ''' <summary>
    ''' Pastes copyBuffer as a block after the selected node's end item, re-basing the "&amp;v=" depths to
    ''' the selected node's depth.
    ''' </summary>
    Private Sub PasteAfterSelectedNode() ' insert child
        If Not Me.xtv.SelectedNode Is Nothing Then
            ' copiedNodeKey is -1 after a failed copy, so nothing is pasted.
            If copiedNodeKey >= 0 Then

                Dim loadResult As Integer = 0
                Dim nodeKey As Integer = CType(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
                Dim nodeType As String = getnodeType(copiedNodeKey)

                ' Items up to and including the document element in segment 0 cannot take a pasted
                ' child.
                If (nodeKey <= Form1.docElemTreeNode.linkedXmlKey AndAlso Form1.currentSegment = 0) Then
                    ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                If Not IsEditable() Then
                    Exit Sub
                End If


                Dim buffer As ListBox = Nothing

                Dim savedSegment As Integer = currentSegment


                Dim endIndex As Integer = 0
                Dim index As Integer = 0
                Dim depth As Integer = 0
                Dim newBlockIndex As Integer = 0

                Try


                    ' This is a snapshot for rollback, so the buffered segment list can be put back if
                    ' reloading fails.
                    Dim savedSegments(bufferedSegments.Count - 1) As Integer

                    bufferedSegments.CopyTo(savedSegments)
                    depth = getNodeCount(nodeKey)

                    If NodeHasEndTag(nodeKey) Then
                        endIndex = congenitor(depth, nodeKey)
                    Else
                        endIndex = nodeKey
                    End If

                    If endIndex >= topList.Items.Count Then
                        ' add a closing tag
                        index = FindEndTagSegment(getnodeName(nodeKey), GetSegment(nodeKey))
                        If index = -1 Then
                            ShowMessage("Unable to paste.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If
                        ' swapAll is true only for the duration of this write.
                        swapAll = True
                        WriteSegmentSwapFiles(1, Form1.topList)
                        swapAll = False

                        'reload the segments
                        If index >= 0 AndAlso index <= segmentCount Then
                            currentSegment = index
                            bufferedSegments.Clear()
                            bufferedSegments.Add(currentSegment)
                            topList.Items.Clear()
                            ' On a failed load, topList still holds only this placeholder when rollback
                            ' is called.
                            topList.Items.Add("xx")
                            errorTrace = "pasteinsert"
                            loadResult = FetchData(index, index, 1)
                            If loadResult > 0 Then
                                topList.Items.RemoveAt(0)
                            End If

                            If loadResult <= 0 Then
                                rollback(savedSegment, savedSegments)  ' put back original buffered segments
                                Exit Sub
                            End If

                            endIndex = congenitor(depth, 0)
                            If endIndex >= topList.Items.Count Then
                                ShowMessage("Cannot paste this node", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                rollback(savedSegment, savedSegments)  ' put back original buffered segments
                                Exit Sub
                            End If
                        End If

                    Else
                        index = GetSegment(endIndex)

                        If bufferedSegments.Contains(index) = False Then
                            ShowMessage("Cannot paste this node", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Exit Sub
                        End If
                        currentSegment = index
                    End If
                    If nodeType = "Element" Then
                        StampCopyBufferSegment()
                    End If
                    index = 0
                    buffer = New ListBox
                    index = 0

                    ' copy the opening tag to buffer
                    Do Until (index > endIndex)
                        buffer.Items.Add(topList.Items(index))
                        index += 1
                    Loop
                    ' offset for the values preceding the new nodes being pasted
                    Dim offset As Integer = 0
                    ' The first item's "&v=" value, up to "&e", is replaced with the target depth,
                    ' and the difference becomes the offset for the inner items. Example: a block
                    ' copied at depth 4 and pasted where depth is 2 gives offset -2, so a child at
                    ' 5 becomes 3. Every item must contain "&v=" followed later by "&e", or
                    ' Substring throws and the catch below rethrows.
                    Dim valueAttr As String = copyBuffer.Items(0).ToString
                    valueAttr = valueAttr.Substring(valueAttr.IndexOf("&v="))
                    valueAttr = valueAttr.Substring(0, valueAttr.IndexOf("&e"))
                    copyBuffer.Items(0) = copyBuffer.Items(0).ToString.Replace(valueAttr, "&v=" + depth.ToString())
                    If copyBuffer.Items.Count > 1 Then
                        copyBuffer.Items(copyBuffer.Items.Count - 1) = copyBuffer.Items(copyBuffer.Items.Count - 1).ToString.Replace(valueAttr, "&v=" + depth.ToString())
                        valueAttr = valueAttr.Substring(valueAttr.IndexOf("="c) + 1)
                        offset = depth - Convert.ToInt32(valueAttr)
                    End If
                    index = 0
                    Do While (index < copyBuffer.Items.Count)
                        buffer.Items.Add(copyBuffer.Items(index))
                        If index = 0 Then
                            ' set the item index of where the new block starts to finds the closing tag
                            newBlockIndex = buffer.Items.Count - 1
                        End If
                        ' Only the inner items are shifted, and only in the copies placed in
                        ' buffer. Item 0 and the last item were rewritten in copyBuffer itself, so copyBuffer now
                        ' holds the new depth on its first and last items but the original depths
                        ' in between.
                        If index > 0 And index < copyBuffer.Items.Count - 1 Then
                            valueAttr = copyBuffer.Items(index).ToString
                            valueAttr = valueAttr.Substring(valueAttr.IndexOf("&v="))
                            valueAttr = valueAttr.Substring(0, valueAttr.IndexOf("&e"))
                            Dim valueText As String = valueAttr.Substring(valueAttr.IndexOf("="c) + 1) ' value attribute
                            Dim newValue As String = "&v=" & (Convert.ToInt32(valueText) + offset).ToString()
                            buffer.Items(buffer.Items.Count - 1) = buffer.Items(buffer.Items.Count - 1).ToString.Replace(valueAttr, newValue)
                        End If
                        index += 1
                    Loop
                    ' copy the remainder to buffer
                    index = endIndex + 1
                    Do While (index < topList.Items.Count)
                        buffer.Items.Add(topList.Items(index))
                        index += 1
                    Loop

                    topList.Items.Clear()
                    index = 0
                    Do While (index < buffer.Items.Count)
                        topList.Items.Add(buffer.Items(index))
                        index += 1
                    Loop

                Catch ex As Exception ' handles ArgumentOutOfRangeException
                    ' Any failure, whatever its type, surfaces as a plain Exception carrying the
                    ' keys, depth and count. topList may already be cleared at that point.
                    Throw New Exception("PasteOver: " & nodeKey.ToString() & "-" & endIndex.ToString() & " depth=" _
                                        + depth.ToString() & " count= " & copyBuffer.Items.Count.ToString() + Environment.NewLine + ex.Message)
                End Try
                buffer.Items.Clear()
                buffer = Nothing
                DataIsDirty = True

                ' Column 4 and totalNodeCount count every pasted item, end tags included.
                ' xmlNodeCount adds copiedNodeCount instead.
                Dim nodeTotal As Integer = Convert.ToInt32(storage(currentSegment, 4)) + copyBuffer.Items.Count
                storage(currentSegment, 4) = nodeTotal.ToString()
                ' update total node count for file
                totalNodeCount += copyBuffer.Items.Count
                xmlNodeCount += copiedNodeCount


                ' update chidcount for parent node
                Call shift_plusBI_updateStartRowKeyForInsertedElement(xListKey2LinkedXMLKey(endIndex, currentSegment), copyBuffer.Items.Count)
                eg = True ' file changed
                If Me.xtv.SelectedNode IsNot Nothing Then Me.xtv.SelectedNode.Focus() ' set the current node to focus
                Call UpdateNodeCount(newBlockIndex, copyBuffer.Items.Count)
                DataIsDirty = True
                If nodeKey < Form1.docElemTreeNode.linkedXmlKey AndAlso currentSegment = 0 Then
                    Form1.docElemTreeNode.linkedXmlKey += 1
                End If

                atTopListEnd = False
                Call ScrollToNode(newBlockIndex)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Replaces the selected node with copyBuffer. A single item is blanked, and a larger node is passed to
    ''' Delete before the block is inserted after endIndex.
    ''' </summary>
    Private Sub PasteReplace(ByVal sender As Object, ByVal e As EventArgs)

        If Me.xtv.SelectedNode Is Nothing Then Exit Sub
        Dim nodeKey As Integer = CType(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        Dim depth As Integer = getNodeCount(nodeKey)
        Dim nodeTotal As Integer = 0
        Dim index As Integer = 0

        If Not Me.xtv.SelectedNode Is Nothing Then
            ' Only -1 blocks the paste here. PasteAfterSelectedNode requires copiedNodeKey to be zero or more.
            If copiedNodeKey = -1 Then
                Exit Sub
            End If
            Dim nodeType As String = getnodeType(nodeKey)
            ' Besides the prolog and the document element, end tags cannot be pasted over.
            If (nodeKey <= Form1.docElemTreeNode.linkedXmlKey AndAlso Form1.currentSegment = 0) _
                   OrElse nodeType = "EndElement" Then
                ShowMessage("Operation not allowed on this node", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            If Not IsEditable() Then
                Exit Sub
            End If
            Dim buffer As ListBox = Nothing

            Dim endIndex As Integer = 0
            If NodeHasEndTag(nodeKey) Then
                endIndex = congenitor(depth, nodeKey)
            Else
                endIndex = nodeKey
            End If
            Dim endInList As Boolean = True
            Try

                If endIndex >= topList.Items.Count Then
                    endInList = False
                End If

                If endIndex = nodeKey Then ' single tag that appears in topList

                    ' The single selected item is blanked rather than removed, so later indexes
                    ' stay the same. CopyBufferedNode skips blank items when copying.
                    topList.Items(nodeKey) = String.Empty
                    ' Net change for a single tag is the pasted count minus the one blanked item, in column 4 and the total.
                    nodeTotal = Convert.ToInt32(storage(currentSegment, 4))
                    nodeTotal -= 1
                    storage(currentSegment, 4) = nodeTotal.ToString()
                    totalNodeCount -= 1

                    shift_minusBI_updateEndRowForRemovedElement(xListKey2LinkedXMLKey(nodeKey, currentSegment), xListKey2LinkedXMLKey(endIndex, currentSegment), 1)

                Else

                    Call Delete(True, False, CType(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)

                End If

                If endInList = False Then
                    index = 0
                    Do While index < topList.Items.Count
                        If String.IsNullOrEmpty(topList.Items(index).ToString) = False Then
                            Exit Do ' additional items deleted due to too large a block to be pasted so end tag must be appended manually 
                        End If
                        index += 1
                    Loop
                    ' Scanning stops at the first non-blank item, so the block is placed right
                    ' after the leading blanked items.
                    endIndex = index - 1
                End If

                If nodeType = "Element" Then
                    StampCopyBufferSegment()
                End If
                ' update nodecount
                nodeTotal = Convert.ToInt32(storage(currentSegment, 4))
                nodeTotal += copyBuffer.Items.Count
                ' The count is clamped at zero so column 4 never goes negative.
                If nodeTotal < 0 Then ' this should never happen, because the selected node is already verified as legal
                    nodeTotal = 0
                End If
                storage(currentSegment, 4) = nodeTotal.ToString()
                buffer = New ListBox

                ' copy up to the segmentindex to buffer
                index = 0
                Do Until (index > endIndex)
                    buffer.Items.Add(topList.Items(index))
                    index += 1
                Loop

                ' nodeKey is reused here as the index where the pasted block starts. It equals
                ' endIndex + 1, the same value passed to UpdateNodeCount below.
                nodeKey = buffer.Items.Count ' this retrieves the index for the beginning of the pasted block

                Dim offset As Integer = 0
                ' Update delta values that change for this insert
                Dim valueAttr As String = copyBuffer.Items(0).ToString
                valueAttr = valueAttr.Substring(valueAttr.IndexOf("&v="))
                valueAttr = valueAttr.Substring(0, valueAttr.IndexOf("&e"))
                copyBuffer.Items(0) = copyBuffer.Items(0).ToString.Replace(valueAttr, "&v=" + depth.ToString())
                If copyBuffer.Items.Count > 1 Then
                    copyBuffer.Items(copyBuffer.Items.Count - 1) = copyBuffer.Items(copyBuffer.Items.Count - 1).ToString.Replace(valueAttr, "&v=" + depth.ToString())
                    valueAttr = valueAttr.Substring(valueAttr.IndexOf("="c) + 1)
                    offset = depth - Convert.ToInt32(valueAttr)
                End If

                ' copy the clipboard lines to buffer
                index = 0
                Do Until (index = copyBuffer.Items.Count)
                    buffer.Items.Add(copyBuffer.Items(index))
                    If index > 0 And index < copyBuffer.Items.Count - 1 Then
                        valueAttr = copyBuffer.Items(index).ToString
                        valueAttr = valueAttr.Substring(valueAttr.IndexOf("&v="))
                        valueAttr = valueAttr.Substring(0, valueAttr.IndexOf("&e"))
                        Dim valueText As String = valueAttr.Substring(valueAttr.IndexOf("="c) + 1) ' value attribute
                        Dim newValue As String = "&v=" & (Convert.ToInt32(valueText) + offset).ToString()
                        buffer.Items(buffer.Items.Count - 1) = buffer.Items(buffer.Items.Count - 1).ToString.Replace(valueAttr, newValue)
                    End If
                    index += 1
                Loop
                ' copy the remaining topList lines to  buffer
                index = endIndex + 1
                Do While (index < topList.Items.Count)
                    buffer.Items.Add(topList.Items(index))
                    index += 1
                Loop

                ' write the buffer back to topList

                topList.Items.Clear()
                index = 0
                Do Until (index = buffer.Items.Count)
                    topList.Items.Add(buffer.Items(index))
                    index += 1
                Loop

            Catch ex As Exception ' handles ArgumentOutOfRangeException
                Throw New Exception("PasteOver: " & nodeKey.ToString() & "-" & endIndex.ToString() & " depth=" _
                                    + depth.ToString() & " count= " & copyBuffer.Items.Count.ToString() + Environment.NewLine + ex.Message)
            End Try
            buffer.Items.Clear()
            buffer = Nothing
            DataIsDirty = True
            ' update total node count for file
            totalNodeCount += copyBuffer.Items.Count
            xmlNodeCount += copiedNodeCount


            Call UpdateNodeCount(endIndex + 1, copyBuffer.Items.Count) ' moves the select item to the inserted block!
            DataIsDirty = True
            ' update chidcount for parent node
            Call shift_plusBI_updateStartRowKeyForInsertedElement(xListKey2LinkedXMLKey(endIndex, currentSegment), copyBuffer.Items.Count)

            eg = True ' file changed
            If Me.xtv.SelectedNode IsNot Nothing Then Me.xtv.SelectedNode.Focus()
            atTopListEnd = False
            Call ScrollToNode(nodeKey)


        End If
    End Sub


#End Region

#Region "Append"
    Private Function ᡆ(ByVal index As Integer, ByVal text As String) As String
        Return text
    End Function

    ''' <summary>
    ''' Appends a new child item one level deeper than the selected node. A self-closing or one-line
    ''' node gets a separate closing item.
    ''' </summary>
    Private Sub AppendChildNode(ByVal nodeText As String, ByVal nodeType As String)
        Dim closeSegment As Integer = -1
        Dim savedSegments() As Integer = New Integer(bufferedSegments.Count - 1) {}
        bufferedSegments.CopyTo(savedSegments)
        Dim nodeKey As Integer = CType(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey

        Dim depth As Integer = getNodeCount(nodeKey)
        Dim savedSegment As Integer = 0
        Dim newDepth As Integer = 0

        Dim closeTag As String = "</" + getnodeName(nodeKey) + ">"
        ' The closing tag gets a leading line feed only when nodeKey is below GetTopListEnd().
        If nodeKey < GetTopListEnd() Then
            closeTag = ControlChars.Lf & closeTag
        End If

        Dim item As String = String.Empty

        item = topList.Items(nodeKey).ToString


        Dim original As String = item
        item = item.Replace("&e=false", "&e=true")

        Dim isParent As Boolean = NodeHasEndTag(nodeKey)

        If isParent = False Then
            ' If GetParentText returns text or OpenElementNodeType is false, the closing tag is removed from the selected line.
            ' That tag is added back below as its own item after the new child.
            If (String.IsNullOrEmpty(GetParentText(nodeKey)) = False _
                OrElse OpenElementNodeType(nodeKey) = False) Then
                item = item.Replace(closeTag.TrimStart(ControlChars.Lf), "") ' the row holds the tag without the line feed added above
            Else
                ' " />" is checked first so the space goes too: "<a />" becomes "<a>", not "<a >".
                If item.Contains(" />") Then
                    item = item.Replace(" />", ">")
                ElseIf item.Contains("/>") Then
                    item = item.Replace("/>", ">")
                End If
            End If
        End If
        ' items may be deleted from the set so do all this to get the index right
        topList.Items(nodeKey) = item

        newDepth = getNodeCount(nodeKey) + 1

        Dim indent As String = GetNodeSpaceIndent(nodeKey, newDepth)

        ' The indent goes after the callers' leading line feed, so the new row starts on its own indented line.
        item = If(nodeText.StartsWith(ControlChars.Lf), ControlChars.Lf & indent & nodeText.Substring(1), indent & nodeText) + "&v=" + newDepth.ToString & "&e=true&nodetype=" + nodeType _
            & "&t=false&a=false&"

        item = ᡆ(nodeKey, item)

        If nodeType = "Element" Then
            item += "&i&"
        End If


        Dim parentIndent As String = GetNodeSpaceIndent(nodeKey, getNodeCount(nodeKey))
        savedSegment = currentSegment

        Dim insertIndex As Integer = 0
        Dim loadResult As Integer = 0

        If isParent = False Then
            insertIndex = nodeKey + 1
        Else
            insertIndex = congenitor(depth, nodeKey)
        End If

        If insertIndex >= topList.Items.Count AndAlso currentSegment < segmentCount Then
            ' search for the segment containing the closing tag
            closeSegment = 0
            ' At depth 0 the closing tag is looked for in the last segment.
            If getNodeCount(nodeKey) = 0 Then
                closeSegment = segmentCount
            Else
                closeSegment = FindEndTagSegment(getnodeName(nodeKey), GetSegment(nodeKey))
            End If

            If closeSegment = -1 Then ' a problem occured with searching for a closing tag so exit
                ShowMessage("Append failed.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            swapAll = True
            WriteSegmentSwapFiles(1, Form1.topList)
            swapAll = False

            'reload the segments
            If closeSegment >= 0 AndAlso closeSegment <= segmentCount Then
                currentSegment = closeSegment
                bufferedSegments.Clear()
                bufferedSegments.Add(currentSegment)
                topList.Items.Clear()
                topList.Items.Add("xx")
                errorTrace = "appendchild"
                loadResult = FetchData(closeSegment, closeSegment, 1)
                If loadResult > 0 Then
                    topList.Items.RemoveAt(0)
                    insertIndex = congenitor(depth, 0)
                    If insertIndex >= topList.Items.Count Then
                        ' When the end is not found in the reloaded segment, the child is inserted
                        ' before the last item.
                        insertIndex = topList.Items.Count - 1 ' add new content as last child of docElem
                    End If
                End If
            End If
            If loadResult <= 0 OrElse closeSegment = -1 OrElse insertIndex = -1 Then
                rollback(savedSegment, savedSegments)  ' put back original buffered segments
                ' Reverts the &e and closing-tag edit already written to the selected item.
                topList.Items(nodeKey) = original
                Exit Sub
            End If
        Else
            currentSegment = GetSegment(insertIndex)
        End If

        nodeKey = insertIndex


        If isParent Then
            Dim endItem As String = topList.Items(insertIndex).ToString
            endItem = endItem.Replace("&e=false", "&e=true")
            ' The item at insertIndex receives the new child in front of it. Its sts stamp records
            ' the segment the append started in.
            If Not endItem.Contains("&sts=") Then
                endItem += "sts=" & CStr(savedSegment) & "&"c
            End If

            topList.Items(insertIndex) = endItem

        End If

        If insertIndex >= topList.Items.Count Then
            topList.Items.Add(item)
        Else
            topList.Items.Insert(insertIndex, item)
        End If
        ' Column 4 of storage holds the item count for the segment. Every insert and removal here
        ' keeps it in step.
        storage(currentSegment, 4) = (Convert.ToInt32(storage(currentSegment, 4)) + 1).ToString()
        If Not isParent Then
            newDepth -= 1

            item = If(closeTag.StartsWith(ControlChars.Lf), ControlChars.Lf & parentIndent & closeTag.Substring(1), parentIndent + closeTag) + "&v=" + newDepth.ToString & "&e=true&nodetype=EndElement&t=false&a=false&"

            If insertIndex >= topList.Items.Count Then
                item = ᡆ(insertIndex, item)
                topList.Items.Add(item)
            Else
                ' For a leaf at 10, the new child goes to 11 and the close tag to 12. insertIndex
                ' is then stepped back to 11, so fd and queryKey point at the child.
                If Not isParent Then
                    insertIndex += 1
                Else
                    insertIndex = congenitor(depth, nodeKey)
                End If

                item = ᡆ(insertIndex, item)
                If insertIndex >= topList.Items.Count Then
                    topList.Items.Add(item)
                Else
                    topList.Items.Insert(insertIndex, item)
                End If
                insertIndex -= 1
            End If

            totalNodeCount += 1
            xmlNodeCount += 1
            storage(currentSegment, 4) = (Convert.ToInt32(storage(currentSegment, 4)) + 1).ToString()

        End If
        fd = insertIndex

        Form1.queryKey = insertIndex
        atTopListStart = False
        atTopListEnd = False
        If segmentCount = 0 AndAlso CType(Me.xtv.TopNode, TalteNexTreeNode).linkedXmlKey < nodeKey _
             AndAlso nodeKey <= CType(Me.xtv.BottomNode, TalteNexTreeNode).linkedXmlKey Then

            NavigateList(1, Keys.Next, CType(Me.xtv.TopNode, TalteNexTreeNode).linkedXmlKey)
        Else
            ' adjust the topnode to show the appended 
            Dim previousCount As Integer = Me.topList.Items.Count
            NavigateList(2, Keys.Prior, insertIndex + 1)
            ' If NavigateList loaded items ahead of the new child, fd is moved by the growth. Example: a
            ' count going from 500 to 620 moves fd from 11 to 131.
            If Me.topList.Items.Count > previousCount Then
                fd += (Me.topList.Items.Count - previousCount)
            End If
        End If

    End Sub
#End Region

#Region "File Save"
    ''' <summary>
    ''' Reads text as an XML fragment in element context, not as a file path. Any XmlException
    ''' returns False and shows the same message unless silent. Other exception types propagate
    ''' after the reader is closed.
    ''' </summary>
    Private Function IsValidFragment(ByVal text As String, ByVal silent As Boolean) As Boolean
        'verifies validity of tag names in buffer
        Dim valid As Boolean = True
        Try
            fragmentReader = New XmlTextReader(text, XmlNodeType.Element, Nothing)
            fragmentReader.Namespaces = False ' DO NOT REMOVE, marks tags as invalid when there is a namespace prefix
            Do Until fragmentReader.EOF
                fragmentReader.Read()
            Loop
        Catch ex As System.Xml.XmlException
            valid = False
            If Not silent Then
                MessageBox.Show("Illegal character in tag name", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Finally
            fragmentReader.Close()
        End Try
        Return valid
    End Function

#End Region

#End Region

End Class
