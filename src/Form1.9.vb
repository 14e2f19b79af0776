' Deletes nodes from a segmented XML entry list, loads the first screen of entries into tree-row
' controls, and formats each row's text. topList holds one string per node, with markers such as
' "&v=", "&a=true" and "&p="; storage keeps per-segment counts, and bufferedSegments lists the
' segments currently in memory. Delete blanks entries, writes and wipes swap segments, reloads a
' segment through FetchData, then fixes counts, moves the view with NavigateList and logs through
' TransLog. ProcessLoad fills topList from a stub or a fresh read and starts the background
' segment scan. It then builds rows with AddNewNode, which calls ShortenXml and ColorSyntax for
' each row's text.
Imports System.IO
Imports System.Text
Imports System.Xml

Partial Public Class Form1
	Inherits Form

	Private stopLoadToolStripMenuItem As ToolStripMenuItem
	''' <summary>
	''' A single tooltip shared by all rows; AddNewNode sets each row's XPath tip on it.
	''' </summary>
	Private dToolTip As New ToolTip
	''' <summary>
	''' Set to True after any delete that removed nodes, just before ClearUnusedNodes runs.
	''' </summary>
	Private newTopNodeKeySet As Boolean
	''' <summary>
	''' Paired with loadedNodeIndex: a row is painted yellow only when both its index and the
	''' current segment match, because entry indexes restart in every segment.
	''' </summary>
	Private loadedNodeSeg As Integer
	''' <summary>
	''' Paired with findLoadedNodeIndex in the same way, for the second yellow highlight in
	''' AddNewNode.
	''' </summary>
	Private findLoadedNodeSeg As Integer
	''' <summary>
	''' topList index of the last entry blanked by the most recent Delete; it is reset to 0 at the
	''' start of each call and is used for navigation and the log's end key.
	''' </summary>
	Private lastOpenDeletedNode As Integer
	Private popupMenuStrip As ContextMenuStrip
	''' <summary>
	''' Set when ProcessLoad starts the background SegmentStartBytes call.
	''' </summary>
	Private backgroundReadStarted As Boolean
	''' <summary>
	''' Shared by ColorSyntax and ShortenXml; each of them assigns a new reader before use and
	''' closes it afterwards.
	''' </summary>
	Private nodeReader As XmlTextReader
	''' <summary>
	''' Cleared by Delete after a change to the document.
	''' </summary>
	Private newxmltextupdated As Boolean
	Private xpathupdated As Boolean
	''' <summary>
	''' Next free row slot; AddNewNode derives a row's Top from it and reuses the control at that
	''' slot. ProcessLoad resets it to 0 so rows start at the top.
	''' </summary>
	Private textBoxCount As Integer
	Private readWrite As TreeViewEx
	''' <summary>
	''' When 1, Delete skips the end-tag segment lookup and, afterwards, returns the view to the old
	''' top row.
	''' </summary>
	Private nostubMode As Integer
	Private loadedNodeIndex As Integer
	Private findLoadedNodeIndex As Integer
	''' <summary>
	''' Collects the topList indexes of the rows that ProcessLoad adds.
	''' </summary>
	Private nodeIndexList As New ListBox
	''' <summary>
	''' RTF color table used by ColorSyntax: \cf1 dark red, \cf2 green, \cf3 blue, \cf4 red, \cf5
	''' gray; \cf0 selects the box's default color.
	''' </summary>
	Private rtfColorPreamble As String = "{\colortbl ;\red128\green0\blue0;\red0\green128\blue0;\red0\green0\blue255;\red255\green0\blue0;\red190\green190\blue190;}"
	''' <summary>
	''' Rows show at most this many characters of their text.
	''' </summary>
	Private charDisplayLen As Integer = 500
	''' <summary>
	''' Pixel width per character, used to size rows; ProcessLoad replaces it with spaceWidth when
	''' that is positive.
	''' </summary>
	Private charLen As Integer = 8
	''' <summary>
	''' Divisor from node count to vScroll.Maximum; at 1, each node is one scroll step.
	''' </summary>
	Private barScale As Integer = 1

	''' <summary>
	''' Returns the number of nodes removed, or 0 when nothing was removed or an error rolled the
	''' work back. toastMessage suppresses the status text and the navigation; confirm clears range
	''' marks first.
	''' </summary>
	Private Function Delete(toastMessage As Boolean, confirm As Boolean, nodeKey As Integer) As Long
		' The starting segment is kept for the rollback, for the log keys, and for deciding
		' whether the delete stayed inside one segment.
		Dim totBufSegIndex As Integer = currentSegment
		Dim newSegmentIndex As Integer = -1
		Dim controlLoc As Integer = 0
		Dim lastSegment As Integer = 0
		Dim done As Long = 0
		lastOpenDeletedNode = 0
		' Snapshot of the buffered segment list; the Catch block passes it to rollback.
		Dim bufSegStorage As Integer() = New Integer(bufferedSegments.Count - 1) {}
		If (xtv.Controls.Count > 0) AndAlso (xtv.SelectedNode IsNot Nothing) AndAlso (nodeKey >= 0) Then
			Dim topNodeKey As Integer
			Dim selectedNodeKey As Integer
			Dim deleteOK As Boolean
			Dim selNodeIndex As Integer
			Dim nodeDepth As Integer
			Dim parentNodeIndex As Integer
			Dim selectedNodeName As String
			Dim parentCurrentNodeNameCount As Integer
			Dim clearend As Boolean
			Dim segInx As Integer
			Dim siblingIndex As Integer
			Dim errorReportForm As ErrorReport
			Try
				' The top row's key decides where the view goes after the delete.
				topNodeKey = DirectCast(xtv.TopNode, TalteNexTreeNode).linkedXmlKey
				' The document element in segment 0 is never removed; only its attributes and
				' children go, through DeleteRoot.
				If nodeKey = docElemTreeNode.linkedXmlKey AndAlso currentSegment = 0 Then
					selectedNodeKey = nodeKey
					' An entry containing "/>&v=0" is taken as a root that is already
					' self-closing, so there is nothing left to remove.
					If selectedNodeKey >= 0 AndAlso topList.Items(selectedNodeKey).ToString().Contains("/>&v=0") Then
						MessageBox.Show("Xml must have a root element. It may be renamed (Edit menu).")
						Return 0
					End If
					If MessageBox.Show("Xml must have a root element. Do you want its attributes and all child nodes removed?", appTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3) <> DialogResult.Yes Then
						Return 0
					End If
					Cursor = Cursors.WaitCursor
					done = DeleteRoot(nodeKey)
					Cursor = Cursors.Default
					DataIsDirty = True
					newTopNodeKeySet = True
					' What is left of the document is shown again from the top.
					NavigateList(1, Keys.Home, 0)
					ClearUnusedNodes()
					Return done
				End If
				Cursor = Cursors.WaitCursor
				' True only when the element's end tag is a separate entry, so child entries
				' follow it and must be blanked too.
				deleteOK = NodeHasEndTag(nodeKey)
				If nostubMode <> 1 Then
					If deleteOK Then
						' When the stored end-tag segment is unknown (-1), it is searched for,
						' starting from the node's own segment.
						newSegmentIndex = GetEndTagSegment(nodeKey)
						If newSegmentIndex = -1 Then newSegmentIndex = FindEndTagSegment(getnodeName(nodeKey), GetSegment(nodeKey))
					End If
				End If
				bufferedSegments.CopyTo(bufSegStorage)
				selNodeIndex = nodeKey
				nodeDepth = getNodeCount(nodeKey)
				parentNodeIndex = GetParentRowIndex(nodeKey)
				' EndElement entries cannot be deleted on their own; they go only together with
				' their opening entry.
				If nodeKey < 0 OrElse getnodeType(nodeKey) = "EndElement" Then
					ShowMessage("Cannot delete this node", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
					Return 0
				End If
				If confirm Then
					ClearRangeMarksClick(Nothing, Nothing)
				End If
				selectedNodeName = getnodeName(nodeKey)
				parentCurrentNodeNameCount = 0
				' storage(seg, 8) counts blanked entries in a segment and storage(seg, 4) its
				' entry total; the two are compared below to see whether the segment is now fully
				' deleted.
				If Not String.IsNullOrEmpty(storage(currentSegment, 8)) Then
					parentCurrentNodeNameCount = Convert.ToInt32(storage(currentSegment, 8))
				End If
				parentCurrentNodeNameCount += 1
				storage(currentSegment, 8) = parentCurrentNodeNameCount.ToString()
				' An empty string marks a deleted entry; the blank-skipping loops in this file
				' pass over such entries.
				topList.Items(nodeKey) = ""
				lastOpenDeletedNode = nodeKey
				done = 1
				xmlNodeCount -= 1
				If deleteOK Then
					clearend = True
					' Blanks from the entry after the node through its end element; the call
					' returns a count. For a node at index 10 and a return of 4, entries 11 to 14
					' are counted and lastOpenDeletedNode becomes 14.
					nodeKey += 1
					If nodeKey < topList.Items.Count Then
						lastSegment = BlankRowsToEndElement(nodeKey, nodeDepth, topList, clearend)
						done += lastSegment
						lastOpenDeletedNode = nodeKey - 1 + lastSegment
						' Runs only when the end element was reached and currentSegment moved past
						' the starting segment while more than one segment was buffered.
						If clearend AndAlso bufferedSegments.Count > 1 AndAlso (currentSegment - totBufSegIndex > 0) Then
							swapAll = True
							' swapAll is on only for this write, so every buffered row is written
							' to the swap files.
							WriteSegmentSwapFiles(1, topList)
							swapAll = False
							' Segments lying wholly between the start and the end-tag segment are
							' wiped and their entries counted as deleted.
							done += FlushSegments(totBufSegIndex, currentSegment)
							' If every entry of the end-tag segment is now blank, the view falls
							' back to segment 0.
							If (Not String.IsNullOrEmpty(storage(currentSegment, 8))) AndAlso (Convert.ToInt32(storage(currentSegment, 4)) = Convert.ToInt32(storage(currentSegment, 8))) Then
								currentSegment = 0
							Else
								TrimChildCache(currentSegment, selectedNodeName)
							End If
							bufferedSegments.Clear()
							bufferedSegments.Add(currentSegment)
							' The "xx" placeholder holds index 0 while the segment loads and is
							' removed only when LoadSegment returns a positive result. FlushSegments
							' leaves the list as it was when no whole segment lies in between.
							topList.Items.Clear()
							topList.Items.Add("xx")
							errorTrace = "delete "
							controlLoc = FetchData(currentSegment, currentSegment, 1)
							If controlLoc > 0 Then
								topList.Items.RemoveAt(0)
							End If
						End If
					Else
						clearend = False
					End If
					' The end tag lies outside the loaded rows: write the rows out, wipe the
					' segments in between, then load the end-tag segment and blank its leading
					' rows.
					If Not clearend Then
						If newSegmentIndex = -1 Then
							' An unknown end-tag segment shows a message if the current segment
							' can be loaded; otherwise the throw sends control to the Catch block
							' and its rollback.
							If EnsureSegmentLoaded(currentSegment) Then
								ShowMessage("Delete Buffer Load Error.")
							Else
								Throw New Exception(" error loading segment")
							End If
						End If
						swapAll = True
						WriteSegmentSwapFiles(1, topList)
						swapAll = False
						segInx = FlushSegments(currentSegment, newSegmentIndex)
						done += segInx
						' A valid end-tag segment index, in the range 0 to segmentCount, is
						' required before the view switches to it.
						If newSegmentIndex >= 0 AndAlso newSegmentIndex <= segmentCount Then
							TrimChildOfCache(currentSegment, selectedNodeName)
							currentSegment = newSegmentIndex
							bufferedSegments.Clear()
							bufferedSegments.Add(currentSegment)
							topList.Items.Clear()
							topList.Items.Add("xx")
							errorTrace = "delete2 "
							controlLoc = FetchData(newSegmentIndex, newSegmentIndex, 1)
							If controlLoc > 0 Then
								topList.Items.RemoveAt(0)
								' Blanking starts at row 0 of the loaded segment. With a return of
								' 3, rows 0 to 2 are counted and lastOpenDeletedNode becomes 2.
								lastSegment = BlankRowsToEndElement(0, nodeDepth, topList, clearend)
								If lastSegment > 0 Then
									done += lastSegment
									lastOpenDeletedNode = lastSegment - 1
								End If
								TrimChildCache(newSegmentIndex, selectedNodeName)
							ElseIf lastSegment = 0 Then
								If EnsureSegmentLoaded(currentSegment) Then
									ShowMessage("Delete Buffer Load Error.")
								Else
									Throw New Exception("Delete Buffer Load Error.")
								End If
							End If
						End If
					End If
				End If
				' If the deleted node was the last child of an element in the starting segment,
				' IsParentClosable folds the parent into one closed entry and blanks its end-tag
				' entry, which counts as one more removed node.
				If (parentNodeIndex >= 0) AndAlso (bufferedSegments.Contains(totBufSegIndex)) AndAlso (getNodeCount(parentNodeIndex) = nodeDepth - 1) AndAlso (getnodeType(parentNodeIndex) = "Element") AndAlso (Not NodeHasEndTag(parentNodeIndex, getNodeCount(parentNodeIndex))) AndAlso (IsParentClosable(parentNodeIndex)) Then
					done += 1
				End If
				totalNodeCount -= done
				ShowNodeCountInfo()
				' Integer division keeps the scroll range in whole steps of barScale nodes.
				vScroll.Maximum = CInt(totalNodeCount \ barScale)
				statusStrip1.Items("Deleted").Text = String.Empty
				If (done > 0) AndAlso Not toastMessage Then
					statusStrip1.Items("Deleted").Text = String.Format("{0:N0}", done) & If(done = 1, " node ", " nodes ") & "deleted"
					Application.DoEvents()
				End If
				DataIsDirty = True
				If Not toastMessage Then
					File_Save.Enabled = True
					xpathupdated = False
					newxmltextupdated = False
					' The delete stayed in one segment with no reload. If the top row was deleted,
					' the view moves to its next sibling at the same depth, or else to the
					' following row.
					If currentSegment = totBufSegIndex AndAlso controlLoc = 0 Then
						If topNodeKey = selNodeIndex Then
							siblingIndex = NextSameLvlNdx(selNodeIndex, nodeDepth)
							If siblingIndex >= 0 Then
								NavigateList(1, Keys.Next, siblingIndex)
							Else
								NavigateList(1, Keys.Down, topNodeKey + 1)
							End If
						Else
							' When all remaining nodes fit on screen, the view shows them from the
							' start.
							If totalNodeCount <= xtv.VisibleCount Then
								NavigateList(1, Keys.Home, 0)
							Else
								NavigateList(1, Keys.Next, DirectCast(xtv.TopNode, TalteNexTreeNode).linkedXmlKey)
							End If
						End If
					Else
						If nostubMode = 1 AndAlso topNodeKey <> selNodeIndex Then
							NavigateList(1, Keys.Down, topNodeKey)
						Else
							' After a segment change, the view starts just past the last blanked
							' entry if that entry still holds a node; otherwise it starts from the
							' top.
							If (lastOpenDeletedNode + 1 < topList.Items.Count) AndAlso (Not String.IsNullOrEmpty(topList.Items(lastOpenDeletedNode + 1).ToString())) Then
								NavigateList(1, Keys.Next, lastOpenDeletedNode + 1)
							Else
								NavigateList(1, Keys.Home, 0)
							End If
						End If
					End If
					ShowNodeDetail(Nothing, Nothing)
				End If
				' The delete may have replaced large lists of entry strings; a collection is
				' requested now.
				GC.Collect()
				' Keys are converted to file-wide keys. With child entries, the range ends at the
				' last blanked entry in the final segment; otherwise both keys are the node
				' itself.
				If deleteOK Then
					TransLog(xListKey2LinkedXMLKey(selNodeIndex, totBufSegIndex), xListKey2LinkedXMLKey(lastOpenDeletedNode, currentSegment), done)
				Else
					TransLog(xListKey2LinkedXMLKey(selNodeIndex, totBufSegIndex), xListKey2LinkedXMLKey(selNodeIndex, totBufSegIndex), done)
				End If
			Catch ex1 As Exception
				' The error is written and shown; then the starting segment and buffer snapshot
				' are restored, and the result is forced to 0 so the Finally block does no
				' cleanup.
				WriteErrorFile(New Exception("Delete " & Environment.NewLine & ex1.Message))
				errorReportForm = New ErrorReport()
				errorReportForm.ShowDialog()
				Cursor = Cursors.Default
				rollback(totBufSegIndex, bufSegStorage)
				done = 0
			Finally
				Cursor = Cursors.Default
				If done > 0 Then
					newTopNodeKeySet = True
					ClearUnusedNodes()
				End If
			End Try
		End If
		Return done
	End Function

	''' <summary>
	''' Rewrites the parent entry as a closed one-line element and blanks its separate end-tag
	''' entry. It returns False, with the entry restored, when the end-tag index from congenitor is
	''' outside topList.
	''' </summary>
	Private Function IsParentClosable(nodeIndex As Integer) As Boolean
		Dim saveText As String = topList.Items(nodeIndex).ToString()
		Dim tempText As String = saveText
		If Not String.IsNullOrEmpty(GetParentText(nodeIndex)) Then
			' With parent text present, "</name>" is inserted right after the text before "&v=".
			' For example, "<a>" followed by "&v=..." becomes "<a></a>" followed by "&v=...".
			Dim openingtag As String = saveText.Substring(0, saveText.IndexOf("&v="))
			Dim closingtag As String = "</" & getnodeName(nodeIndex) & ">"
			saveText = saveText.Replace(openingtag, openingtag & closingtag)
		Else
			' Without parent text, the entry's ">" characters become "/>", making a self-closing
			' tag.
			saveText = saveText.Replace(">", "/>")
		End If
		topList.Items(nodeIndex) = saveText
		Dim tmp As Integer = congenitor(getNodeCount(nodeIndex), nodeIndex)
		If (tmp >= 0) AndAlso (tmp < topList.Items.Count) Then
			topList.Items(tmp) = ""
		Else
			topList.Items(nodeIndex) = tempText
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Wipes the segments strictly between the two indexes by overwriting each swap file with one
	''' empty line per entry, marks every such entry as deleted, and returns the total. For 3 and 6,
	''' segments 4 and 5 are wiped.
	''' </summary>
	Private Function FlushSegments(indexExpired As Integer, indexCurrent As Integer) As Integer
		Dim numNodes As Integer = 0
		Dim segmentLen As Integer
		Dim tempF As String
		' Adjacent or equal indexes leave no whole segment in between.
		If indexCurrent - indexExpired < 2 Then
			Return 0
		End If
		indexExpired += 1
		indexCurrent -= 1
		For i As Integer = indexExpired To indexCurrent
			tempF = SwapFileName(i)
			Using sw As New StreamWriter(tempF, False)
				segmentLen = Convert.ToInt32(storage(i, 4))
				For k As Integer = 0 To segmentLen - 1
					sw.WriteLine()
				Next

				sw.Close()
				numNodes += Convert.ToInt32(storage(i, 4))
				' Setting the deleted count equal to the entry count marks the whole segment as
				' empty.
				storage(i, 8) = storage(i, 4)
			End Using
		Next i
		' The loaded rows no longer match the swap files, so callers reload a segment next.
		topList.Items.Clear()
		Return numNodes
	End Function

	' topList->treeview.
	Private Function ProcessLoad() As Long
		' Returns the number of entries read, or 0 when nothing could be loaded or the stub was
		' rejected.
		Dim saveText As String = String.Empty
		Dim rCount As Long = 0
		' The stub sits beside the XML file; it is deleted when it cannot be read and before any
		' validating open.
		Dim fileName As String = xmlfile & ".stb"
		' readWrite is the same reader that FinalizeTree closes and renews once the load is done.
		If sourceTreeReader Is Nothing Then sourceTreeReader = New TreeViewEx
		readWrite = sourceTreeReader
		' Row width follows the measured character width of the tree font.
		If spaceWidth > 0 Then charLen = spaceWidth
		' Rows are placed from the top of the tree for each load.
		textBoxCount = 0
		' The stub is tried only when validation on open is off.
		If (Not IsValidateOnOpen) AndAlso readWrite.LoadFromStub(xmlfile) Then
			' read topList and storage from metafile
			If IsMetaFileReadSuccess() Then
				sourceRead = True
				' With a stub, totals come from the segment table, and the source reader is closed
				' because segment 0 is already in topList.
				rCount = totalNodeCount
				xmlNodeCount = topList.Items.Count
				readWrite.CloseSourceFile()
				FinalizeTree(totalNodeCount)
			Else
				If File.Exists(fileName) Then
					File.Delete(fileName)
				End If
				MessageBox.Show("Meta file is not valid and had to be deleted. Please open again.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
				Return 0
			End If
		Else
			' The validating reader is used when validation is on or undeclared entities are not
			' allowed; otherwise the plain reader fills topList.
			If IsValidateOnOpen OrElse (Not AllowUndeclaredEntity) Then
				If IsValidateOnOpen Then
					Try
						If File.Exists(fileName) Then
							File.Delete(fileName)
						End If
					Catch ioEx As IOException
						MessageBox.Show(ioEx.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
						Return 0
					End Try
				End If
				If openValidator IsNot Nothing Then
					openValidator = Nothing
				End If
				' Always create a new ValidateOpen.
				openValidator = New ValidateOpen(xmlfile)
				rCount = openValidator.InitialLoadList(xmlfile, topList)
			Else
				rCount = readWrite.InitialLoadList(xmlfile, topList)
			End If
		End If
		' An empty read leaves the tree and segment state untouched.
		If rCount = 0 Then
			Return rCount
		End If
		totalNodeCount = rCount
		' Segment 0 is always the first buffered segment.
		If bufferedSegments.Count = 0 Then
			bufferedSegments.Add(0)
		End If

		' On a fresh read, the form cannot be closed or resized, and the indicator turns red while
		' SegmentStartBytes runs asynchronously. The call goes to the same reader that filled
		' topList, and ReadDone is its callback.
		If Not sourceRead Then
			Me.ControlBox = False
			Me.FormBorderStyle = FormBorderStyle.FixedSingle
			statusStrip1.Items("LoadingIndicator").BackColor = Color.Red
			If stopLoadToolStripMenuItem IsNot Nothing Then stopLoadToolStripMenuItem.Enabled = True
			backgroundReadStarted = True
			If IsValidateOnOpen OrElse Not AllowUndeclaredEntity Then
				Dim readerDel As IndexFileDelegate = New IndexFileDelegate(AddressOf openValidator.SegmentStartBytes)
				readerDel.BeginInvoke(enc, xmlfile, AddressOf ReadDone, totalNodeCount)
			Else
				Dim readF As IndexFileDelegate = New IndexFileDelegate(AddressOf readWrite.SegmentStartBytes)
				readF.BeginInvoke(enc, xmlfile, AddressOf ReadDone, totalNodeCount)
			End If
		Else
			totalNodeCount = rCount
		End If
		Dim thisItem As TalteNexTreeNode = Nothing
		saveText = String.Empty
		Dim tryType As Integer = 0
		Dim inx As Integer = 0
		Dim itemCount As Integer = 0
		Dim visibleCount As Integer = xtv.VisibleCount
		' Only as many entries as the tree can show become row controls.
		Do While (inx < topList.Items.Count) AndAlso (itemCount < visibleCount)
			saveText = topList.Items(inx).ToString()
			If String.IsNullOrEmpty(dtdSubset) AndAlso saveText = String.Empty Then
				saveText = topList.Items(inx).ToString()
			End If
			' Non-text entries drop anything before their first "<". For example, "  <a>" followed
			' by "&v=..." leaves "<a>" once the marker is cut.
			If Not (getnodeType(inx) = "Text") Then
				If saveText.IndexOf("<") >= 0 Then
					saveText = saveText.Substring(saveText.IndexOf("<"))
				End If
			End If
			' For comments, the "&v=" marker is searched only after "-->", so the text "&v="
			' inside the comment is not mistaken for the marker.
			If getnodeType(inx) = "Comment" Then
				saveText = saveText.Substring(0, saveText.IndexOf("&v=", saveText.IndexOf("-->")))
			Else
				saveText = saveText.Substring(0, saveText.IndexOf("&v="))
			End If

			thisItem = AddNewNode(saveText, inx, False)
			nodeIndexList.Items.Add(inx)

			tryType = getNodeCount(inx)
			' The first depth-0 entry that is neither "<?" nor "<!" becomes the document element.
			If docElemTreeNode Is Nothing AndAlso tryType = 0 Then
				If (saveText.IndexOf("<?") = -1) AndAlso (saveText.IndexOf("<!") = -1) Then
					thisItem = New TalteNexTreeNode()
					thisItem.Text = saveText
					thisItem.linkedXmlKey = inx
					thisItem.Tag = "root"
					docElemTreeNode = thisItem
				End If
			End If
			inx += 1
			itemCount += 1
			textBoxCount += 1
		Loop
		vScroll.Value = vScroll.Minimum

		inx += 1
		' If no document element appeared among the visible rows, the search continues through the
		' rest of topList without creating rows.
		Do While docElemTreeNode Is Nothing AndAlso inx < topList.Items.Count
			saveText = topList.Items(inx).ToString()
			If (getNodeCount(inx) = 0) AndAlso (saveText.IndexOf("<?") = -1) AndAlso (saveText.IndexOf("<!") = -1) Then
				docElemTreeNode = New TalteNexTreeNode
				docElemTreeNode.linkedXmlKey = inx
				docElemTreeNode.Text = getnodeValue(inx)
			End If
			inx += 1
		Loop
		Return rCount
	End Function

	''' <summary>
	''' Recolors a row by editing its RTF. A color table is inserted after the "\rtf" header, and
	''' \cfN words are placed around markup. Each pair of inserts is done at the higher position
	''' first, so the lower index stays valid.
	''' </summary>
	Private Sub ColorSyntax(nodeIndex As Integer, box As RichTextBox)

		Dim textline As String = box.Rtf
		Dim textlineold As String = textline
		Dim tryValue As String = getnodeType(nodeIndex)
		Dim nodeName As String = getnodeName(nodeIndex)
		Dim linkValue As String = getnodeValue(nodeIndex)
		Dim tempCount As Integer = -1
		box.Clear()
		'Insert the default no-color RTF information at the beginning
		Try
			Dim start As Integer = textline.IndexOf("\rtf")
			Dim insert As Integer = textline.IndexOf("{"c, start)
			' With no "{" group after "\rtf", the table goes just before the first "}".
			If insert = -1 Then
				insert = textline.IndexOf("}"c, start) - 1
			End If
			textline = textline.Insert(insert, rtfColorPreamble)
		Catch indexEx As IndexOutOfRangeException
			Return
		End Try
		Try
			Select Case tryValue
				Case "Element"
					If textline.Contains("<" & nodeName & ">") Then
						tempCount = textline.IndexOf("<" & nodeName & ">")
						' For "<b>", "\cf1 " goes after "<" and then "\cf3 " before it, giving
						' "\cf3 <\cf1 b>". The next lines make "\cf3 <\cf1 b\cf3 >\cf0 ".
						textline = textline.Insert(tempCount + 1, "\cf1 ")
						textline = textline.Insert(tempCount, "\cf3 ")
						tempCount = textline.IndexOf(nodeName & ">", tempCount) + nodeName.Length
						textline = textline.Insert(tempCount + 1, "\cf0 ")
						textline = textline.Insert(tempCount, "\cf3 ")
						' A False result means the closing tag is in this same entry, so it is
						' colored too.
						If Not NodeHasEndTag(nodeIndex) Then
							tempCount = textline.IndexOf("</" & nodeName & ">", tempCount)
							If tempCount > -1 Then

								textline = textline.Insert(tempCount + nodeName.Length + 2, "\cf3 ")
								textline = textline.Insert(tempCount + 2, "\cf1 ")
								textline = textline.Insert(tempCount, "\cf3 ")
							End If
						End If
					ElseIf textline.Contains("<" & nodeName & " ") Then
						tempCount = textline.IndexOf("<" & nodeName & " ")
						textline = textline.Insert(tempCount + 1 + nodeName.Length, "\cf0 ")
						textline = textline.Insert(tempCount + 1, "\cf1 ")
						textline = textline.Insert(tempCount, "\cf3 ")
						' For entries flagged "&a=true", the node value is parsed as an element
						' fragment to list its attributes. Each name is colored red up to the "="
						' or space that follows it.
						If topList.Items(nodeIndex).ToString().Contains("&a=true") Then
							' attributes
							textlineold = textline
							Dim attName As String
							Try
								nodeReader = New XmlTextReader(linkValue, XmlNodeType.Element, Nothing)
								nodeReader.Namespaces = False
								Using nodeReader
									' Moves past any leading nodes to the element that carries the
									' attributes.
									While (Not nodeReader.EOF) And (nodeReader.NodeType <> XmlNodeType.Element)
										nodeReader.Read()
									End While
									If nodeReader.HasAttributes Then
										While nodeReader.MoveToNextAttribute()
											attName = nodeReader.Name
											tempCount = textline.IndexOf(" " & attName & "=")
											If tempCount = -1 Then
												tempCount = textline.IndexOf(" " & attName & " ")
											End If
											textline = textline.Insert(tempCount + 1 + attName.Length, "\cf0 ")
											textline = textline.Insert(tempCount + 1, "\cf4 ")

										End While
									End If
								End Using
							Catch xmlEx As XmlException
							Finally
								nodeReader.Close()
							End Try
						End If
						If Not NodeHasEndTag(nodeIndex) Then

							tempCount = textline.IndexOf("</" & nodeName & ">")
							If tempCount > -1 Then

								textline = textline.Insert(tempCount + nodeName.Length + 2, "\cf3 ")
								textline = textline.Insert(tempCount + 2, "\cf1 ")
								textline = textline.Insert(tempCount, "\cf3 ")
							End If
						End If
					ElseIf textline.Contains("<" & nodeName & "/>") Then
						tempCount = textline.IndexOf("<" & nodeName & "/>")
						textline = textline.Insert(tempCount + 1 + nodeName.Length, "\cf3 ")
						textline = textline.Insert(tempCount + 1, "\cf1 ")
						textline = textline.Insert(tempCount, "\cf3 ")
					End If
				Case "EndElement"
					tempCount = textline.IndexOf("</" & nodeName & ">")
					If tempCount > -1 Then

						textline = textline.Insert(tempCount + 2 + nodeName.Length, "\cf3 ")
						textline = textline.Insert(tempCount + 2, "\cf1 ")
						textline = textline.Insert(tempCount, "\cf3 ")
					End If
				Case "Comment"
					tempCount = textline.IndexOf("<!--")
					If tempCount > -1 Then

						textline = textline.Insert(tempCount + 4, "\cf2 ")
						textline = textline.Insert(tempCount, "\cf3 ")
						tempCount = textline.IndexOf("-->")
						If tempCount > -1 Then
							textline = textline.Insert(tempCount, "\cf3 ")
						End If
					End If
				Case "CDATA"
					tempCount = textline.IndexOf("<![CDATA[")
					If tempCount > -1 Then

						textline = textline.Insert(tempCount + 9, "\cf0 ")
						textline = textline.Insert(tempCount, "\cf3 ")
						tempCount = textline.IndexOf("]]>")
						If tempCount > -1 Then
							textline = textline.Insert(tempCount, "\cf3 ")
						End If
					End If
				Case "ProcessingInstruction"
					tempCount = textline.IndexOf("<?")
					If tempCount > -1 Then

						textline = textline.Insert(tempCount + 1, "\cf0 ")
						textline = textline.Insert(tempCount, "\cf3 ")
						tempCount = textline.IndexOf("?>")
						If tempCount > -1 Then
							textline = textline.Insert(tempCount, "\cf3 ")
						End If
					End If
				Case "XmlDeclaration"
					tempCount = textline.IndexOf("<?")
					If tempCount > -1 Then
						textline = textline.Insert(tempCount + 1, "\cf0 ")
						textline = textline.Insert(tempCount, "\cf3 ")
					End If
					tempCount = textline.IndexOf(" version=")
					If tempCount > -1 Then
						' " version=" is 9 characters, so the insert at +8 lands just before "=";
						' only the name turns red. The same applies to encoding (+9) and
						' standalone (+11).
						textline = textline.Insert(tempCount + 8, "\cf0 ")
						textline = textline.Insert(tempCount, "\cf4 ")
					End If
					tempCount = textline.IndexOf(" encoding=")
					If tempCount > -1 Then
						textline = textline.Insert(tempCount + 9, "\cf0 ")
						textline = textline.Insert(tempCount, "\cf4 ")
					End If
					tempCount = textline.IndexOf(" standalone=")
					If tempCount > -1 Then
						textline = textline.Insert(tempCount + 11, "\cf0 ")
						textline = textline.Insert(tempCount, "\cf4 ")
					End If
					tempCount = textline.IndexOf("?>")
					If tempCount > -1 Then
						textline = textline.Insert(tempCount, "\cf3 ")
					End If
				Case "DocumentType"
					tempCount = textline.IndexOf("<!DOCTYPE ")
					If tempCount > -1 Then

						tempCount = textline.IndexOf("!ENTITY ")
						' Each "!ENTITY" is colored red and the next word blue, then color resets
						' after the following space.
						While tempCount > 0
							textline = textline.Insert(tempCount, "\cf4 ")
							tempCount += 8
							tempCount = textline.IndexOf(" ", tempCount)
							If tempCount > 0 Then
								textline = textline.Insert(tempCount, "\cf3 ")
							End If
							tempCount += 6
							tempCount = textline.IndexOf(" ", tempCount)
							If tempCount > 0 Then
								textline = textline.Insert(tempCount, "\cf0 ")
							End If
							tempCount = textline.IndexOf("!ENTITY ", tempCount)
						End While

						textline = textline.Replace("<!", "\cf3 <!\cf0 ")
						textline = textline.Replace("[", "\cf3 [\cf0 ")
						textline = textline.Replace("]", "\cf3 ]\cf0 ")
						textline = textline.Replace("!DOCTYPE", "!\cf1 DOCTYPE\cf0 ")
						textline = textline.Replace(" DOCTYPE ", " \cf3 DOCTYPE \cf0 ")
						textline = textline.Replace("!ATTLIST", "!\cf1 ATTLIST\cf0 ")
						textline = textline.Replace("!NOTATION", "!\cf1 NOTATION\cf0 ")
						textline = textline.Replace(" PUBLIC ", " \cf1 PUBLIC \cf0 ")
						textline = textline.Replace(" SYSTEM ", " \cf1 SYSTEM \cf0 ")

						textline = textline.Replace("!ELEMENT", "!\cf1 ELEMENT\cf0 ")
						textline = textline.Replace(" ELEMENT ", " \cf1 ELEMENT \cf0 ")
					End If
			End Select
			' Assigning the edited string makes the box parse the RTF again.
			box.Rtf = textline
		Catch rangeEx As IndexOutOfRangeException
		Catch argEx As ArgumentException
			' If the box rejects the edited RTF, it gets the saved text instead: the original RTF,
			' or the text as it was before attribute coloring.
			box.Rtf = textlineold

		End Try
	End Sub

	''' <summary>
	''' Returns display text in which entities are resolved by parsing the row as XML. The input is
	''' returned unchanged when there is nothing that looks like an entity, when the node is neither
	''' Element nor Text, or when parsing fails.
	''' </summary>
	Private Function ShortenXml(originalText As String, nodeIndex As Integer) As String
		If Not (originalText.Contains("&") AndAlso originalText.Contains(";")) Then
			Return originalText
		End If

		Dim tryValue As String = getnodeType(nodeIndex)
		Dim linkXml As String = String.Empty
		Dim rootType As XmlNodeType = XmlNodeType.Document
		' Markup rows are parsed together with their parent text. Bare text is parsed as element
		' content unless a DTD subset exists.
		If originalText.TrimStart().StartsWith("<") Then
			linkXml = GetParentText(nodeIndex)
		Else
			linkXml = originalText
			If String.IsNullOrEmpty(dtdSubset) Then
				rootType = XmlNodeType.Element
			End If
		End If

		If tryValue <> "Element" AndAlso tryValue <> "Text" Then
			Return originalText
		End If
		Dim shortenedText As String = String.Empty
		Dim ending As String = String.Empty
		Dim shortenXmlSource As String = String.Empty
		Dim textToCheck As String = originalText
		Dim nodeName As String = getnodeName(nodeIndex)
		Dim endtagtext As String = String.Empty
		If (tryValue = "Element") AndAlso originalText.TrimStart().StartsWith("<") Then
			' An open tag with no closing part gets "</name>" appended so it parses, and that end
			' tag is stripped again afterwards.
			If (Not originalText.Contains("/>")) AndAlso (Not originalText.Contains("</")) Then
				If NodeHasEndTag(nodeIndex) Then
					endtagtext = "</" & nodeName & ">"
					textToCheck = originalText & endtagtext
				Else
					textToCheck = originalText.Replace(">", "></" & nodeName & ">")
				End If
			End If
		Else
			textToCheck = linkXml
		End If

		' The "a=true" flag means the original tag had a closing ">" or "/>" to restore.
		Dim wasminimized As Boolean = topList.Items(nodeIndex).ToString().Contains("a=true")
		If (Not getnodeValue(nodeIndex).Contains("&")) AndAlso (linkXml = String.Empty) AndAlso Not wasminimized Then
			Return originalText
		End If
		If String.IsNullOrEmpty(dtdSubset) Then
			shortenXmlSource = textToCheck
		Else
			' With a DTD subset, the text is wrapped in "<root>" after the DTD so declared
			' entities can expand.
			shortenXmlSource = dtdSubset & "<root>" & textToCheck & "</root>"
		End If

		nodeReader = New XmlTextReader(shortenXmlSource, rootType, Nothing)
		Using nodeReader
			Try
				If Not String.IsNullOrEmpty(dtdSubset) Then
					nodeReader.EntityHandling = EntityHandling.ExpandEntities
				End If
				' DTD processing is allowed so the subset's entities are read, and the null
				' resolver keeps external resources from being fetched.
				nodeReader.ProhibitDtd = False
				nodeReader.XmlResolver = Nothing
				While nodeReader.Read()
					Select Case nodeReader.NodeType
						Case XmlNodeType.Element
							If nodeReader.Name = nodeName Then
								If nodeReader.IsEmptyElement Then
									ending = " />"
								Else
									ending = ">"
								End If
								' The tag is rebuilt from parsed attribute values, so entity
								' references in them come out expanded.
								shortenedText = "<" & nodeReader.Name & If(nodeReader.HasAttributes, " ", ending)
								While nodeReader.MoveToNextAttribute()
									shortenedText &= nodeReader.Name & "=" & nodeReader.QuoteChar & nodeReader.Value & nodeReader.QuoteChar & " "
								End While
								shortenedText = shortenedText.TrimEnd()
								If wasminimized Then
									shortenedText &= ending
								End If
							End If
						Case XmlNodeType.Text
							' Text values come out expanded as well; for example, a Text row "x
							' &amp; y" yields "x & y".
							shortenedText &= nodeReader.Value
						Case XmlNodeType.EndElement

							If nodeReader.Name = nodeName Then
								shortenedText &= "</" & nodeReader.Name & ">"
							End If
						Case XmlNodeType.EntityReference

							shortenedText &= "&" & nodeReader.Name & ";"
						Case XmlNodeType.Attribute
						Case XmlNodeType.CDATA
						Case XmlNodeType.Whitespace
						Case XmlNodeType.SignificantWhitespace
					End Select
				End While
				If Not String.IsNullOrEmpty(endtagtext) Then
					shortenedText = shortenedText.Replace(endtagtext, "")
				End If
				originalText = shortenedText
			Catch xmlEx As XmlException
				Return originalText
			Finally
				nodeReader.Close()
			End Try
		End Using
		Return originalText
	End Function

	''' <summary>
	''' Creates or reuses the row control for one entry, places it by slot and depth, sets its
	''' shortened, colored text, and adds highlight and path tooltip.
	''' </summary>
	Private Function AddNewNode(nodeVal As String, nodeIndex As Integer, newNode As Boolean) As TalteNexTreeNode
		Dim testCount As Integer = xtv.Controls.Count
		Dim main As New TalteNexTreeNode()
		' An existing control is reused only for a new-node request when the slot holds a control
		' tagged "xmlmaxtreenode"; its text is cleared first.
		If xtv.Controls.Count > textBoxCount AndAlso xtv.Controls(textBoxCount).Tag.ToString() = "xmlmaxtreenode" AndAlso newNode <> False Then
			main = DirectCast(xtv.Controls(textBoxCount), TalteNexTreeNode)
			main.Text = ""
		Else
			main = New TalteNexTreeNode()
			xtv.Controls.Add(main)
			' A depth-0 Element row repoints the document element to this entry.
			If (getNodeCount(nodeIndex) = 0) AndAlso (getnodeType(nodeIndex) = "Element") AndAlso docElemTreeNode IsNot Nothing Then
				docElemTreeNode.linkedXmlKey = nodeIndex
			End If
			AddHandler main.KeyDown, AddressOf frmEditor_KeyDown
			AddHandler main.KeyUp, AddressOf Form1_KeyUp
			AddHandler main.Click, AddressOf Tree_SelectionChanged
			AddHandler main.Leave, AddressOf Tree_Leave
			AddHandler main.DoubleClick, AddressOf Node_DoubleClick
			AddHandler main.MouseWheel, AddressOf Tree_MouseWheel
			main.ContextMenuStrip = popupMenuStrip
		End If
		' Rows stack by slot index, with a 5-pixel top margin.
		main.Top = textBoxCount * main.Bounds.Height + 5
		' There are 11 pixels of margin plus 7 per depth level, so a node at depth 3 sits 32
		' pixels right of xtv.Left.
		main.Left = xtv.Left + 11 + getNodeCount(nodeIndex) * 7
		main.ForeColor = Color.Black
		main.BackColor = Color.White
		' Line breaks are removed so every row shows a single line.
		nodeVal = nodeVal.Replace(vbCrLf, "")
		nodeVal = nodeVal.Replace(vbLf, "")
		nodeVal = nodeVal.Replace(vbCr, "")
		nodeVal = ShortenXml(nodeVal, nodeIndex)
		' Text is cut to charDisplayLen characters, and the width follows from charLen; 40
		' characters at 8 pixels make 320 pixels. The horizontal scroll range grows to the widest
		' row.
		main.Text = nodeVal.Substring(0, If((nodeVal.Length <= charDisplayLen), nodeVal.Length, charDisplayLen))
		main.Width = main.Text.Length * charLen
		hScroll.Maximum = If((hScroll.Maximum < main.Width), main.Width, hScroll.Maximum)
		main.linkedXmlKey = nodeIndex
		ColorSyntax(nodeIndex, main)
		If (nodeIndex = loadedNodeIndex) AndAlso (currentSegment = loadedNodeSeg) Then
			main.BackColor = Color.Yellow
		ElseIf (nodeIndex = findLoadedNodeIndex) AndAlso (currentSegment = findLoadedNodeSeg) Then
			main.BackColor = Color.Yellow
		End If
		If PathList.Count > 0 AndAlso ShowXmlPathTooltip Then
			nodeVal = topList.Items(nodeIndex).ToString()
			' The number after "&p=" indexes PathList. The stored parts are reversed and joined,
			' so {"c","b","a"} becomes "/a/b/c".
			testCount = nodeVal.IndexOf("&p=")
			If testCount > 0 Then
				nodeVal = nodeVal.Substring(testCount + 3)
				nodeVal = nodeVal.Substring(0, nodeVal.IndexOf("&"))
				Dim pathIndex As Integer = 0
				If Integer.TryParse(nodeVal, pathIndex) AndAlso pathIndex >= 0 Then
					Dim thisPath As String() = New String(PathList(pathIndex).Length - 1) {}
					PathList(pathIndex).CopyTo(thisPath, 0)
					Array.Reverse(thisPath)
					Dim path As String = "/" & String.Join("/", thisPath)
					dToolTip.SetToolTip(main, path)
				End If
			End If
		End If
		Return main
	End Function

	''' <summary>
	''' True for an Element entry whose end tag is an entry of its own, that is, an entry that is
	''' neither self-closing ("&lt;a/&gt;") nor closed on its own line ("&lt;a&gt;x&lt;/a&gt;").
	''' </summary>
	Private Function NodeHasEndTag(ByVal key As Integer) As Boolean
		If getnodeType(key) <> "Element" Then Return False
		Dim value As String = getnodeValue(key)
		If value.Contains("/>") OrElse value.Contains("</") Then Return False
		Return True
	End Function

	''' <summary>
	''' True while the element at key, which sits at depth, still has a child entry before its end
	''' tag. Blank (deleted) entries are skipped. When the list ends first, the rest of the element
	''' lies in a later segment and it counts as having children.
	''' </summary>
	Private Function NodeHasEndTag(ByVal key As Integer, ByVal depth As Integer) As Boolean
		If Not NodeHasEndTag(key) Then Return False
		Dim i As Integer = key + 1
		While i < topList.Items.Count
			If topList.Items(i).ToString().Trim().Length > 0 Then
				' For a key at depth 2, a first non-blank follower at depth 3 gives True; a
				' sibling at depth 2 or a shallower entry gives False.
				Return getNodeCount(i) > depth
			End If
			i += 1
		End While
		Return True
	End Function

	''' <summary>
	''' The stub holds the segment table only. This reads segment 0 into topList from the source,
	''' using that table, and reports whether any entries were read.
	''' </summary>
	Private Function IsMetaFileReadSuccess() As Boolean
		' Only segment 0 is buffered, and it becomes current before the read.
		currentSegment = 0
		bufferedSegments.Clear()
		bufferedSegments.Add(0)
		topList.Items.Clear()
		topList.Items.Add("xx")
		errorTrace = "stub "
		Dim loaded As Integer = FetchData(0, 0, 1)
		If loaded > 0 Then
			topList.Items.RemoveAt(0)
			Return True
		End If
		' On failure topList is left empty, without the placeholder.
		topList.Items.Clear()
		Return False
	End Function

	''' <summary>
	''' Appends one line per delete to the run log in LocalAppDataFolder: the time, the file-wide
	''' keys of the first and last removed entries and the number of nodes removed. The log is
	''' created with its header when missing; a log that cannot be written is skipped.
	''' </summary>
	Private Sub TransLog(ByVal firstKey As Long, ByVal lastKey As Long, ByVal count As Long)
		' The log path is the folder string joined directly with the configured file name.
		Dim logfile As String = LocalAppDataFolder + TalteNexConfig.RunLogFile
		Try
			If Not File.Exists(logfile) Then
				If Not CreateLogFiles(LocalAppDataFolder) Then Return
			End If
			Using sw As New StreamWriter(logfile, True)
				' Each line reads like " delete 120-135 nodes=16 file=..." after a sortable local
				' timestamp.
				sw.WriteLine(DateTime.Now.ToString("s") & " delete " & firstKey.ToString() & "-" & lastKey.ToString() & " nodes=" & count.ToString() & " file=" & xmlfile)
			End Using
		Catch ex As IOException
		Catch ex As UnauthorizedAccessException
		End Try
	End Sub

End Class
