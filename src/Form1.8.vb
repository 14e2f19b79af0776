' Edits an XML document held as encoded rows in the shared topList ListBox, where each row is an
' indented tag followed by "&"-separated fields such as v= (nesting level), nodetype=, l=, p= and
' b= (byte offset). Large files are split into segments whose bookkeeping lives in the storage
' array, one row per segment: column 0 swap-file name, 1 source offset, 2 start node index, 3
' level offset, 4 node count, 5 and 6 name caches, 8 a blanked-row total. The insert and delete
' handlers here splice rows into topList, load or swap segments, and adjust these counts. After
' each splice, UpdateBytesArray drops offsets that no longer hold, the parent's count is updated,
' and RenderScreen redraws the tree. FinalizeTree runs when the background read ends. It moves
' itself onto the UI thread, then sets up the scroll range, status bar and validation messages.
Imports System.IO
Imports System.Xml
Imports System.Text


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code"

	''' <summary>
	''' SetMenuState enables and disables this item together with the other edit commands.
	''' </summary>
	Private db As ToolStripMenuItem

#End Region

	''' <summary>
	''' DeleteRange starts at segment ej: it flushes segments from ej up to rangeEndSegment, then
	''' loads ej if it is not already the loaded segment.
	''' </summary>
	Private ej As Integer
	''' <summary>
	''' Last segment of a Delete Range; DeleteRange stops once it is in this segment and past row
	''' ei.
	''' </summary>
	Private rangeEndSegment As Integer
	Private el As Integer
	Private fa As ToolStripMenuItem
	''' <summary>
	''' Cleared by ReadDone only when EndInvoke returns without throwing.
	''' </summary>
	Private searchInProgress As Boolean
	''' <summary>
	''' Set from the tree's visible row count in FinalizeTree and used as the scroll bar's
	''' LargeChange.
	''' </summary>
	Private scrollPageSize As Integer
	' The validating reader is openValidator (Form1.vb), which ProcessLoad creates; closing it here
	' releases the file it read, which a later open of that file needs.
	Private ReadOnly Property LoadValidator As ValidateOpen
		Get
			Return openValidator
		End Get
	End Property
	' Load state: 0 none, 1 new document held in the list only, 2 file read from disk. The same
	' state is processingState (Form1.11), which OpenFile sets to 2, so both names share it.
	Private Property loadState As Integer
		Get
			Return processingState
		End Get
		Set(ByVal value As Integer)
			processingState = value
		End Set
	End Property
	Private eh As Integer = -1 ' -1 = no Delete Range mark (Form1.24); 0 marked row 0
	Private ei As Integer = -1 ' -1 = no Delete Range mark (Form1.24); 0 marked row 0
	Private previousXmlFile As String
	''' <summary>
	''' Cleared by DeleteRoot once segment state has been reset to a single segment 0.
	''' </summary>
	Private ᡈᙂ As New SortedList(Of Long, Long)
	Private scrollDivisor As Integer = 1 ' divisor of the scroll range; left at 0, FinalizeTree divided by zero

	''' <summary>
	''' Inserts a user-chosen XML file before the selected row. The list is split into rows before
	''' the selection and rows from it on. The file is parsed into a third list, and the shared list
	''' is rebuilt as prefix plus fragment, with the original tail merged back after them.
	''' </summary>
	Private Sub InsertFragment_Click(ByVal sender As Object, ByVal e As EventArgs)


		' linkedXmlKey is the selected tree node's row index in topList.
		Dim currentRowIndex As Integer = DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
		Dim currentColumnIndex As Integer = getNodeCount(currentRowIndex) 'returns 0 if missing (node has not been loaded yet)

		' Level 0 covers both the document element and rows that are not loaded, so neither those
		' nor end tags can take a fragment in front of them.
		If currentColumnIndex = 0 OrElse getnodeType(currentRowIndex) = "EndElement" Then
			ShowMessage("Operation not allowed on or before root nor on EndElement", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
			Exit Sub
		End If

		' The dialog's starting folder falls back first to the MRU value and then to the Recent
		' folder, so it is never empty.
		If String.IsNullOrEmpty(recentDirectory) OrElse recentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Recent) Then
			recentDirectory = GetMRU()
			If String.IsNullOrEmpty(recentDirectory) Then recentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Recent)
		End If
		Dim MyFilePath As String = String.Empty
		Dim openFileDlg As New OpenFileDialog
		openFileDlg.InitialDirectory = recentDirectory
		openFileDlg.Filter = "xml files (*.xml)|*.xml|All files (*.*)|*.*"
		openFileDlg.RestoreDirectory = True
		openFileDlg.CheckFileExists = True
		If openFileDlg.ShowDialog() = DialogResult.OK Then
			MyFilePath = openFileDlg.FileName
		Else
			Return
		End If

		errorTrace = "InsertFragment. "
		Dim p As Integer = 0
		Dim newNodeCount As Integer = 0
		Try
			' This local list shadows the shared Form1.topList. With currentRowIndex 3, rows 0–2
			' are copied here and rows 3 onward go to bottomList.
			Dim topList As New ListBox

			p = 0
			While p < currentRowIndex
				topList.Items.Add(Form1.topList.Items(p))
				p += 1
			End While

			Dim bottomList As New ListBox
			p = currentRowIndex
			While p < Form1.topList.Items.Count
				bottomList.Items.Add(Form1.topList.Items(p))
				p += 1
			End While

			Dim MiddleList As New ListBox
			errorTrace = "InsertFragment "
			Using sr As New FileStream(MyFilePath, FileMode.Open, FileAccess.Read)
				' The selected row's nesting level is passed as the last argument. A return of 0
				' is treated below as a file that did not parse, and the shared list is left
				' untouched.
				newNodeCount = sourceTreeReader.LoadBufferFromSource(enc, sr, MiddleList, 0, 0, 0, currentColumnIndex)
				sr.Close()
				sr.Dispose()
			End Using
			If newNodeCount = 0 Then
				MessageBox.Show(MyFilePath + " is not well-formed XML.")
				Return
			End If

			' The shared list is refilled as the saved prefix followed by the fragment rows, so
			' the first fragment row lands at currentRowIndex.
			Form1.topList.Items.Clear()
			p = 0
			While p < topList.Items.Count
				Form1.topList.Items.Add(topList.Items(p))
				p += 1
			End While
			topList.Items.Clear()

			p = 0
			While p < MiddleList.Items.Count
				Form1.topList.Items.Add(MiddleList.Items(p))
				p += 1
			End While
			MiddleList.Items.Clear()

			' Row currentRowIndex is now the first fragment row; the leading line feed starts it
			' on a new line.
			Form1.topList.Items(currentRowIndex) = Chr(10) & Form1.topList.Items(currentRowIndex)

			' A trailing fragment row whose level reads as 0 is dropped before the original rows
			' are merged back after the fragment.
			If getNodeCount(Form1.topList.Items.Count - 1) = 0 Then Form1.topList.Items.RemoveAt(Form1.topList.Items.Count - 1)
			MergeList(bottomList, 2)
		Catch ex As System.IndexOutOfRangeException
			ShowMessage(ex.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
		Catch ex As System.ArgumentOutOfRangeException
			ShowMessage(ex.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
		Catch ex As System.ArgumentException
			ShowMessage(ex.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
		Finally
			' Finally also runs after the early Return for a bad file. With newNodeCount 0, the
			' counts stay the same and only the menus, offsets and screen are refreshed.
			If newNodeCount > 0 Then DataIsDirty = True
			totalNodeCount = totalNodeCount + newNodeCount
			xmlNodeCount = xmlNodeCount + newNodeCount

			' Column 4 keeps the segment's node count as a string, so it is parsed, increased and
			' stored back. For example, "120" plus 15 inserted nodes becomes "135".
			storage(currentSegment, 4) = (Convert.ToInt32(storage(currentSegment, 4)) + newNodeCount).ToString()

			SetMenuState(False)
			atTopListEnd = False
			' Rows from the insertion point on have moved, so their byte offsets are dropped.
			UpdateBytesArray(currentRowIndex)
			RenderScreen()
			If newNodeCount > 0 Then
				' GetParentRowIndex finds the nearest earlier row one level shallower, and that
				' row's count grows by the inserted nodes.
				UpdateNodeCount(GetParentRowIndex(currentRowIndex), newNodeCount)
				eg = True
				CheckForSwap()
				ShowNodeCountInfo() ' the status bar's node count, as after the other inserts
			End If
		End Try
	End Sub

	''' <summary>
	''' Wraps the current document element in a new root. The new start tag is inserted before the
	''' old root row. The matching end tag goes after the document's last row, and when the file is
	''' segmented, the last segment is loaded first to find that row. The file is then saved, closed
	''' and optionally reopened.
	''' </summary>
	Private Sub InsertRoot_Click(ByVal sender As Object, ByVal e As EventArgs)
		Try
			' The path is kept here because the reload at the end runs after FileClose_Click.
			previousXmlFile = xmlfile

			Dim currentRowIndex As Integer = DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
			' Allowed only while segment 0 is loaded and the selection is the document element's
			' row.
			If currentSegment > 0 OrElse currentRowIndex <> docElemTreeNode.linkedXmlKey Then
				MessageBox.Show("The current root element must be the selected tree node.")
				Exit Sub
			End If

			Dim title As String = "Node name:"
			Dim instructions As String = ""
			Dim defaultresponse As String = ""
			Dim xpos As Integer = 300
			Dim ypos As Integer = xtv.SelectedNode.Bounds.Bottom
			Dim repsonse As String = ShowInputBox(title, instructions, defaultresponse, xpos, ypos)
			If repsonse = "" Then
				Exit Sub
			End If

			Dim x As String
			' Wrapping the name in a dummy root lets IsValidFragment check it as an element name;
			' "catalog" is checked as "<root><catalog/></root>".
			x = "<root><" + repsonse + "/></root>"
			If Not IsValidFragment(x, False) Then
				Exit Sub
			End If

			Dim ncol As Integer = getNodeCount(currentRowIndex)
			Dim newTabs As String = GetNodeSpaceIndent(currentRowIndex, ncol)

			' The start row takes the old root's level in v= and is marked nodetype=Element.
			' AddRowNumberHashKey then copies the old root row's l= and p= fields onto it.
			Dim newRowS As String = If(InsertNewline, vbLf, "") & newTabs & "<" & repsonse & ">" & "&v=" & ncol.ToString & "&e=true&nodetype=Element&t=false&a=false&&i&"
			newRowS = AddRowNumberHashKey(currentRowIndex, newRowS)

			' Inserting at the old root's index pushes that row down one place, so the new start
			' tag comes before it.
			Form1.topList.Items.Insert(currentRowIndex, newRowS)
			fd = currentRowIndex
			If fd >= 0 Then
				storage(currentSegment, 4) = (Convert.ToInt32(storage(currentSegment, 4)) + 1).ToString 'increment current segment node count
			End If
			UpdateNodeCount(GetParentRowIndex(fd), 1)

			'if we have a current file create root element in that file
			If segmentCount > 0 Then
				swapAll = True
				WriteSegmentSwapFiles(1, Form1.topList)
				swapAll = False

				currentSegment = segmentCount
				bufferedSegments.Clear()
				bufferedSegments.Add(currentSegment)
				Form1.topList.Items.Clear()
				Form1.topList.Items.Add("xx")
				errorTrace = "insertroot "
				' FetchData fills rows after the dummy "xx" row. A positive count removes the
				' dummy; 0 aborts with a message.
				Dim p As Integer = FetchData(currentSegment, currentSegment, 1)
				If p > 0 Then Form1.topList.Items.RemoveAt(0)
				If p = 0 Then
					ShowMessage("Segment loading error.")
					Exit Sub
				End If

				currentRowIndex = 0
				Dim itemCount As Integer = Form1.topList.Items.Count
				' Walks forward to the first row whose level reads as 0, or to the end of the
				' loaded rows; the end tag goes after that row.
				While getNodeCount(currentRowIndex) > 0 AndAlso currentRowIndex < itemCount
					currentRowIndex += 1
				End While

			Else
				' Unsegmented: lastBufferedKey supplies the row after which the end tag is placed.
				currentRowIndex = lastBufferedKey()
			End If

			' The end tag carries the same level ncol as the start tag, so the two rows pair up.
			newRowS = If(InsertNewline, vbLf, "") & newTabs & "</" & repsonse & ">" & "&v=" & ncol.ToString & "&e=true&nodetype=EndElement&t=false&a=false&&i&"
			' On the last row the end tag is appended. Otherwise it is inserted right after
			' currentRowIndex, which is then advanced to point at it.
			If currentRowIndex = Form1.topList.Items.Count - 1 Then
				Form1.topList.Items.Add(newRowS)
				currentRowIndex += 1
			Else
				currentRowIndex += 1
				Form1.topList.Items.Insert(currentRowIndex, newRowS)
			End If

			storage(currentSegment, 4) = (Convert.ToInt32(storage(currentSegment, 4)) + 1).ToString 'increment current segment node count

			Me.Cursor = Cursors.WaitCursor
			CancelQueryOrXpath()
			' Both readers release the source file before Save_Loaded_File writes to xmlfile, the
			' path they had open.
			sourceTreeReader.CloseSourceFile()
			If LoadValidator IsNot Nothing Then
				LoadValidator.CloseSourceFile()
			End If

			Save_Loaded_File(xmlfile)
			' Cleared after the save so that FileClose_Click finds no pending changes.
			DataIsDirty = False
			FileClose_Click(Nothing, Nothing)
			Dim out As DialogResult = MessageBox.Show("File saved OK. Reload it now?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
			If out = Windows.Forms.DialogResult.Yes Then
				' The path copied to previousXmlFile at entry is what gets reopened.
				xmlfile = previousXmlFile
				OpenFile()
			End If
		Catch
			errorTrace = "Insert Root"
			ShowMessage("Insert Root")
		End Try
	End Sub

	''' <summary>
	''' Reads the text as an element fragment and returns the LinePosition (the column) of the first
	''' XmlException, or -1 if reading completes. Text node values are passed through
	''' ContractEntities and read again with a second reader.
	''' </summary>
	Private Function GetErrorPosition(ByVal xmlText As String) As Integer
		Dim badLineNumber As Integer = -1

		Dim r As XmlTextReader = Nothing
		Dim iChildReader As XmlTextReader
		r = New XmlTextReader(xmlText, XmlNodeType.Element, Nothing)
		Using r
			Try
				While r.Read()

					Select Case r.NodeType
						Case XmlNodeType.Text
							xmlText = ContractEntities(r.Value)
							iChildReader = New XmlTextReader(xmlText, XmlNodeType.Element, Nothing)
							Do
							Loop While iChildReader.Read()
					End Select

				End While
			Catch ex As XmlException
				badLineNumber = ex.LinePosition
			End Try
		End Using
		Return badLineNumber
	End Function

	''' <summary>
	''' "&amp;amp;" is replaced last, so "&amp;amp;lt;" becomes "&amp;lt;" and not "&lt;".
	''' </summary>
	Friend Shared Function ExpandGeneralEntities(ByVal text As String) As String
		text = text.Replace("&lt;", "<")
		text = text.Replace("&gt;", ">")
		text = text.Replace("&quot;", Chr(34))
		text = text.Replace("&apos;", "'")
		text = text.Replace("&amp;", "&")
		Return text
	End Function

	''' <summary>
	''' Swap files are deleted and both readers closed before Application.Exit; the function always
	''' returns True.
	''' </summary>
	Private Function ExitApplication() As Boolean
		DataIsDirty = False
		DeleteSwapFiles()
		If sourceTreeReader IsNot Nothing Then
			sourceTreeReader.CloseSourceFile()
		End If
		If LoadValidator IsNot Nothing Then
			LoadValidator.CloseSourceFile()
		End If
		CancelQueryOrXpath()
		Application.Exit()
		Return True
	End Function

	''' <summary>
	''' Replaces the document element and everything inside it with an empty element of the same
	''' name. The new list is the non-blank rows before the root row, the root's end tag rewritten
	''' as an empty element, then the non-blank rows after it. Segment state is then reset to a
	''' single segment 0. The function returns the old totalNodeCount minus the rows left.
	''' </summary>
	Private Function DeleteRoot(ByVal currentRowIndex As Integer) As Long 'num of nodes deleted

		errorTrace = "DeleteRoot. "
		Dim oldTotalNodeCount As Long = totalNodeCount
		Dim indexOfEndElement As Integer = 0
		Dim newLine As String = String.Empty
		Dim p As Integer = 0
		Try
			BuildLine(currentRowIndex, False)
			Dim top As New ListBox
			p = 0
			While p < currentRowIndex
				If Not String.IsNullOrEmpty(Convert.ToString(topList.Items(p))) Then
					top.Items.Add(topList.Items(p))
				End If
				p += 1
			End While

			'replace rootelement EndElement with Element
			If segmentCount = 0 Then
				indexOfEndElement = lastBufferedKey()
				newLine = topList.Items(indexOfEndElement).ToString
				newLine = newLine.Replace("</", "<")
				newLine = newLine.Replace(">", "/>")
				newLine = newLine.Replace("EndElement", "Element")
				top.Items.Add(newLine)
				p = indexOfEndElement + 1
				While p < topList.Items.Count
					If Not String.IsNullOrEmpty(Convert.ToString(topList.Items(p))) Then
						top.Items.Add(topList.Items(p))
					End If
					p += 1
				End While
			Else
				'segmented file: load only the last segment
				Form1.topList.Items.Clear()
				Dim thissegment As Integer = segmentCount
				bufferedSegments.Clear()
				bufferedSegments.Add(segmentCount)
				Dim elementCount As Integer = 0
				Dim usNodeName As String = storage(thissegment, 0)
				' An empty swap-file name means the segment was never swapped out. It is then read
				' from the source file using its offset (column 1), start node index (column 2)
				' and level offset (column 3); otherwise its swap file is reloaded.
				If String.IsNullOrEmpty(usNodeName) Then
					Form1.topList.Items.Add("xx") 'dummy row for prepending lines
					Dim startpos As Long = 0
					Dim len As Long = Convert.ToInt64(storage(thissegment, 1))
					startpos = len
					Dim startNodeIndex As Integer = Convert.ToInt32(storage(thissegment, 2))
					Dim bufferLevelOffset As Integer = Convert.ToInt32(storage(thissegment, 3))
					errorTrace = "DeleteRoot "
					Using sr As New FileStream(xmlfile, FileMode.Open, FileAccess.Read)
						elementCount = sourceTreeReader.LoadBufferFromSource(enc, sr, Form1.topList, len, startpos, startNodeIndex, bufferLevelOffset)
						sr.Close()
						sr.Dispose()
					End Using
					If elementCount > 0 Then
						Form1.topList.Items.RemoveAt(0) 'delete DUMMY entry
					End If

				Else
					elementCount = ReloadSegmentSwapFile(usNodeName, Form1.topList)
				End If
				' Returns 0 here without changing counts or segment state.
				If elementCount = 0 Then
					ShowMessage("Unable to delete the root.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
					Return 0
				End If

				'handle rootelement endelement
				indexOfEndElement = lastBufferedKey()
				newLine = Form1.topList.Items(indexOfEndElement).ToString
				newLine = newLine.Replace("</", "<")
				newLine = newLine.Replace(">", "/>")
				newLine = newLine.Replace("EndElement", "Element")
				top.Items.Add(newLine)
				p = indexOfEndElement + 1
				While p < Form1.topList.Items.Count
					If Not String.IsNullOrEmpty(Convert.ToString(Form1.topList.Items(p))) Then
						top.Items.Add(Form1.topList.Items(p))
					End If

					p += 1
				End While
			End If

			Form1.topList.Items.Clear()
			p = 0
			While p < top.Items.Count
				Form1.topList.Items.Add(top.Items(p))
				p += 1
			End While

		Catch ex As System.IndexOutOfRangeException
			ShowMessage(ex.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
		End Try

		' From here the list is a single segment: storage shrinks to one row, swap files are
		' deleted, and both node counts equal the row count.
		bufferedSegments.Clear()
		bufferedSegments.Add(0) 'current segment 0 loaded
		totalNodeCount = Form1.topList.Items.Count
		xmlNodeCount = Form1.topList.Items.Count
		SetMenuState(False)
		' -1 leaves the document element tree node linked to no row.
		docElemTreeNode.linkedXmlKey = -1

		DeleteSwapFiles()
		ReDim storage(0, Storage_Size - 1)
		storage(0, 4) = Form1.topList.Items.Count.ToString
		segmentCount = 0
		currentSegment = 0
		atTopListEnd = False
		atTopListStart = False

		UpdateBytesArray(0)

		' With 500 nodes before and 3 rows left, 497 is returned.
		oldTotalNodeCount = oldTotalNodeCount - Form1.topList.Items.Count
		bufferedSegments.Clear()
		bufferedSegments.Add(0) 'current segment 0 loaded
		ᡈᙂ.Clear()

		Return oldTotalNodeCount
	End Function
	''' <summary>
	''' Searches upward for the nearest row containing "&amp;v=" plus the level minus one, plus
	''' "&amp;". For a level-3 row, that is the closest earlier row with "&amp;v=2&amp;". The
	''' trailing "&amp;" keeps "&amp;v=21" from matching. Returns -1 when the level is 0 or no such
	''' row is found.
	''' </summary>
	Private Function GetParentRowIndex(ByVal currentRowIndex As Integer) As Integer
		'return -1 if error, else parent row
		If getNodeCount(currentRowIndex) = 0 Then Return -1
		Dim nestLevel As Integer = getNodeCount(currentRowIndex) - 1
		Dim parentNestLevelStr As String = "&v=" & Convert.ToString(nestLevel) + "&"
		Dim n As Integer = currentRowIndex - 1
		While n >= 0
			If Convert.ToString(Form1.topList.Items(n)).Contains(parentNestLevelStr) Then
				Exit While
			End If
			n -= 1
		End While
		Return n
	End Function

	''' <summary>
	''' Blanks rows from startRowIndex up to and including the first EndElement at
	''' endElementStartTabLevel, and returns how many rows it blanked. Rows that are already blank
	''' are passed over without being counted. The blanked count for each segment is added to that
	''' segment's column 8, and currentSegment follows the scan across segment boundaries.
	''' </summary>
	Private Function BlankRowsToEndElement(ByVal startRowIndex As Integer, ByVal endElementStartTabLevel As Integer, ByVal p_List As ListBox, ByRef bln_segmented As Boolean) As Integer
		bln_segmented = False
		Dim counter As Integer = 0
		Dim currentNodeLevel As Integer = endElementStartTabLevel
		Dim nodeType As String = String.Empty
		Dim startSegmentIndex As Integer = BufferSegmentIndex(currentSegment)
		' Last list row of the current segment: its first buffer row plus its node count minus
		' one. A start of 100 with 50 nodes gives 149.
		Dim endSegmentIndex As Integer = startSegmentIndex + Convert.ToInt32(storage(currentSegment, 4)) - 1
		Dim tp As Integer = 0
		Dim runningTotal As Integer = 0
		While startRowIndex <= p_List.Items.Count AndAlso currentNodeLevel >= endElementStartTabLevel
			' On passing the segment's last row, the rows blanked there (tp) are added to its
			' column 8. The scan then switches to the segment holding startRowIndex.
			If startRowIndex > endSegmentIndex Then
				runningTotal = 0
				If Not String.IsNullOrEmpty(storage(currentSegment, 8)) Then runningTotal = Convert.ToInt32(storage(currentSegment, 8))
				runningTotal = runningTotal + tp
				storage(currentSegment, 8) = runningTotal.ToString
				tp = 0
				If startRowIndex >= p_List.Items.Count Then
					Exit While
				End If
				currentSegment = GetSegment(startRowIndex)
				startSegmentIndex = BufferSegmentIndex(currentSegment)
				endSegmentIndex = startSegmentIndex + System.Convert.ToInt32(storage(currentSegment, 4)) - 1
			End If

			If startRowIndex >= p_List.Items.Count Then
				Exit While
			End If
			If p_List.Items(startRowIndex).ToString.Trim() = String.Empty Then
				startRowIndex += 1
			Else
				nodeType = getnodeType(startRowIndex, p_List)
				currentNodeLevel = getNodeCount(startRowIndex, p_List)
				' The matching end tag is blanked and counted, bln_segmented is set, column 8 gets
				' the final tally, and the scan stops.
				If currentNodeLevel = endElementStartTabLevel AndAlso nodeType = "EndElement" Then
					counter = counter + 1
					tp = tp + 1
					p_List.Items(startRowIndex) = ""
					bln_segmented = True
					runningTotal = 0
					If Not String.IsNullOrEmpty(storage(currentSegment, 8)) Then runningTotal = Convert.ToInt32(storage(currentSegment, 8))
					runningTotal = runningTotal + tp
					storage(currentSegment, 8) = runningTotal.ToString
					Exit While
				Else
					' Any other non-blank row is blanked and counted. The loop condition ends the
					' scan after a row shallower than the start level.
					counter = counter + 1
					tp = tp + 1
					p_List.Items(startRowIndex) = ""
					startRowIndex += 1
				End If
			End If
		End While
		Return counter
	End Function

	''' <summary>
	''' Empties the file name, tree, row list and status bar fields; loadState 0 records that
	''' nothing is loaded.
	''' </summary>
	Private Sub ClearDisplay()
		xmlfile = String.Empty
		xtv.Controls.Clear()
		Form1.topList.Items.Clear()
		statusStrip1.Items("Filename").Text = ""
		statusStrip1.Items("Filename").ToolTipText = ""
		statusStrip1.Items("Filesize").Text = ""
		statusStrip1.Items("Nodes").Text = "              "
		statusStrip1.Items("EncodingName").Text = "           "
		statusStrip1.Items("LoadingIndicator").BackColor = Color.FloralWhite
		statusStrip1.Items("LoadingIndicator").Text = "  "
		statusStrip1.Items("Deleted").Text = String.Empty
		loadState = 0

		Me.PerformLayout()

	End Sub

	''' <summary>
	''' True disables everything except FileMenuItem, which stays enabled. fa depends only on ProcessXmlPaths
	''' and a non-empty PathList.
	''' </summary>
	Private Sub SetMenuState(ByVal bln As Boolean)
		FileMenuItem.Enabled = True
		File_Close.Enabled = Not bln
		File_Save.Enabled = Not bln
		File_SaveAs.Enabled = Not bln
		InsertMenuItem.Enabled = Not bln
		SchemaMenuItem.Enabled = Not bln

		XpathMenuItem.Enabled = Not bln
		toolsViewPaths.Enabled = Not bln
		db.Enabled = Not bln
		tools_ViewSource.Enabled = Not bln

		saveToolStripButton.Enabled = Not bln
		cutToolStripButton.Enabled = Not bln
		copyToolStripButton.Enabled = Not bln
		pasteToolStripButton.Enabled = Not bln
		FindTexttoolStripButton.Enabled = Not bln

		findStripButton.Enabled = Not bln
		ExpandtoolStripButton.Enabled = Not bln
		CollapsetoolStripButton.Enabled = Not bln

		SaveFragmenttoolStripButton.Enabled = Not bln
		If ProcessXmlPaths AndAlso PathList IsNot Nothing AndAlso PathList.Count > 0 Then
			fa.Enabled = True
		Else
			fa.Enabled = False
		End If

	End Sub

	''' <summary>
	''' Completion callback for the IndexFileDelegate. EndInvoke yields the node count or rethrows
	''' the worker's exception, which is reported here. An XmlException is also stored for
	''' FinalizeTree. FinalizeTree always runs, with 0 when EndInvoke threw.
	''' </summary>
	Public Sub ReadDone(ByVal result As IAsyncResult)
		Dim pp As Long = 0
		Try
			Dim ar As System.Runtime.Remoting.Messaging.AsyncResult = DirectCast(result, System.Runtime.Remoting.Messaging.AsyncResult)
			Dim Worker As IndexFileDelegate = CType(ar.AsyncDelegate, IndexFileDelegate)
			pp = Worker.EndInvoke(result)
			searchInProgress = False
		Catch ex As System.Xml.XmlException
			fatalError = True
			fatalXmlException = ex
			MessageBox.Show(ex.Message, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Information)
		Catch ex As System.OutOfMemoryException
			MessageBox.Show(ex.Message)
		Catch ex As System.Exception
			MessageBox.Show(ex.Message & Environment.NewLine & errorTrace)
		Finally
			FinalizeTree(pp)
		End Try
	End Sub

	''' <summary>
	''' Completes a load on the UI thread, calling itself through Invoke when reached from the
	''' worker. After a fatal XML error, the reader is replaced and the error is loaded into the
	''' grid. Otherwise menus are enabled, counts and encoding shown, the scroll bar sized, and
	''' validation results listed.
	''' </summary>
	Public Sub FinalizeTree(ByVal nodecount As Long)
		Dim callback As NodeCountDelegate
		Dim s As String
		If InvokeRequired Then
			callback = New NodeCountDelegate(AddressOf FinalizeTree)
			Try
				' Exceptions of these three types from Invoke are ignored.
				Invoke(callback, New Object() {nodecount})
			Catch ex As InvalidOperationException
			Catch ex As ArgumentException
			Catch ex As NullReferenceException
			End Try
		Else
			Me.ControlBox = True
			Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
			If fatalError Then
				fatalError = False
				sourceTreeReader.CloseSourceFile()
				sourceTreeReader.Dispose()
				' A fresh TreeViewEx replaces the disposed reader so later reads have one.
				sourceTreeReader = New TreeViewEx
				If fatalXmlException IsNot Nothing Then
					LoadErrorInGrid(fatalXmlException)
				End If
			Else
				Schema_Validate.Enabled = True
				ReadOnlySegments()
				If loadState <> 0 Then
					SetMenuState(False)
					Edit_Cut.Enabled = True
				End If
				sourceTreeReader.Dispose()

				' When killAsync is set, the partial load is discarded and the display cleared.
				If killAsync Then
					errorGrid.Rows(0).Cells(0).Value = ""
					ClearDisplay()
				Else

					totalNodeCount = nodecount
					If statusStrip1.Items("Nodes").Text.Trim = String.Empty Then
						statusStrip1.Items("Nodes").Text = "1 of " & String.Format("{0:N0}", totalNodeCount) & " Nodes"
					Else
						ShowNodeCountInfo()
					End If

					If enc IsNot Nothing Then
						statusStrip1.Items("EncodingName").Text = enc.BodyName
						statusStrip1.Items("EncodingName").ToolTipText = "Encoding: " & enc.EncodingName
					End If
					' The scroll bar's Maximum is an Integer. With 5,000,000,000 nodes, the
					' divisor is 5,000,000,000 \ 2,147,483,647 + 1 = 3, so Maximum is
					' 1,666,666,666.
					If totalNodeCount > 2147483647 Then
						scrollDivisor = CInt(totalNodeCount \ 2147483647 + 1)
					End If
					vScroll.Minimum = 0
					vScroll.Maximum = CInt(totalNodeCount \ scrollDivisor)
					' One scroll step and one page both equal the number of tree rows visible.
					vScroll.SmallChange = xtv.VisibleCount
					scrollPageSize = xtv.VisibleCount
					vScroll.LargeChange = scrollPageSize
					vScroll.Visible = True

					statusStrip1.Items("LoadingIndicator").BackColor = Color.LimeGreen
					' Replaced only while the grid still shows the "Reading..." placeholder.
					If DirectCast(errorGrid.Rows(0).Cells(0).Value, String) = "Reading..." Then
						errorGrid.Rows(0).Cells(0).Value = "XML is well-formed"
					End If
					sourceTreeReader = New TreeViewEx(xmlfile)

					If IsValidateOnOpen Then
						errorGrid.Rows.Clear()
						errorGrid.Columns(0).HeaderText = "Messages"
						' With no errors, registered mode lists "Document is Valid". Otherwise a
						' message gives the checked share as a percent, so a fraction of 0.25
						' shows 25.
						If errorGridList.Count = 0 Then
							If IsRegistered = True Then
								Dim row As String() = New String() {"Document is Valid"}
								errorGrid.Rows.Add(row)
								row = New String() {""}
								errorGrid.Rows.Add(row)
							Else
								MessageBox.Show("Trial version validates only the first " & CInt(Fix(maxTrialValidationFraction * 100)) & " percent of the XML file: no validation errors occurred up to that point.")
							End If
						Else
							loadStringListToErrorGrid()
							If IsRegistered = True Then
								If errorGridList.Count >= MAXTRIALVALIDATIONERRORS Then
									MessageBox.Show("A maxium of " & MAXTRIALVALIDATIONERRORS.ToString & " validation errors are added to the list, there may be more.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
								End If

							ElseIf Not IsRegistered Then
								If IsTrialOver Then
									ShowMessage("Trial is limited to listing the first " + MAXTRIALERRORS.ToString + " validation errors." + Environment.NewLine + " Select error message then double-click to go to it.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
								Else
									ShowMessage("Trial is limited to validating the top " & Convert.ToString(maxTrialValidationFraction * 100) & " % of the file or " + MAXTRIALVALIDATIONERRORS.ToString + " validation errors, whichever is less." + Environment.NewLine + " Select error message then double-click to go to it.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
								End If
							End If
						End If
					End If
					' When both cached values are positive, "ets=<size>&" is appended to the row
					' at firstL1NodeIndex.
					If ValidateOpen.firstL1NodeIndex > 0 AndAlso ValidateOpen.firstL1ETS > 0 Then
						s = Form1.topList.Items(ValidateOpen.firstL1NodeIndex).ToString
						s = s & "ets=" + ValidateOpen.firstL1ETS.ToString + "&"
						Form1.topList.Items(ValidateOpen.firstL1NodeIndex) = s 'add back cached elementTextSize
					End If


				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the number of deleted nodes. The loop's only exit is being in segment rangeEndSegment with
	''' prevRowIndex past ei.
	''' </summary>
	Private Function DeleteRange() As Long 'return num deleted nodes
		Dim nodeCount As Long = 0
		Dim prevRowIndex As Integer = eh
		Dim newTotalCount As Integer = 0
		' When the range spans segments, FlushSegments runs first and its count is added to the
		' total.
		If ej < rangeEndSegment Then nodeCount += FlushSegments(ej, rangeEndSegment)
		'delete from beginning of node to candidate parent startelement
		' FlushSegments empties topList when it blanks segments, so segment ej is then read again too.
		If currentSegment <> ej OrElse Form1.topList.Items.Count = 0 Then
			currentSegment = ej
			bufferedSegments.Clear()
			bufferedSegments.Add(currentSegment)
			Form1.topList.Items.Clear()
			Form1.topList.Items.Add("xx") 'dummy row for prepending lines
			errorTrace = "deleterange "
			newTotalCount = FetchData(currentSegment, currentSegment, 1)
			If newTotalCount > 0 Then Form1.topList.Items.RemoveAt(0)
		End If
		While True
			' Each pass deletes from the row after the previous one and adds the number of nodes
			' Delete removed.
			nodeCount += Delete(True, False, prevRowIndex)

			' el was never set: Delete leaves the last row it blanked in lastOpenDeletedNode (0 when it deleted nothing,
			' so the range goes on after the row tried rather than starting over at the root).
			prevRowIndex = Math.Max(lastOpenDeletedNode, prevRowIndex)

			prevRowIndex = prevRowIndex + 1 'advance to the next row below the end node
			If currentSegment = rangeEndSegment AndAlso prevRowIndex > ei Then Exit While 'done

			' Near the end of the list, when the range spans segments, all swap files are written
			' and segment rangeEndSegment is loaded, restarting at row 0.
			If prevRowIndex >= Form1.topList.Items.Count - 1 Then
				If ej < rangeEndSegment Then
					swapAll = True
					WriteSegmentSwapFiles(2, Form1.topList)
					currentSegment = rangeEndSegment
					bufferedSegments.Clear()
					bufferedSegments.Add(currentSegment)
					Form1.topList.Items.Clear()
					Form1.topList.Items.Add("xx") 'dummy row for prepending lines
					errorTrace = "deleterange2 "
					newTotalCount = FetchData(currentSegment, currentSegment, 1)
					If newTotalCount > 0 Then Form1.topList.Items.RemoveAt(0)
					prevRowIndex = 0
				End If
			End If
		End While

		' If the loop ended in another segment, the buffer is written out and segment 0 is loaded
		' again.
		If currentSegment <> ej Then
			WriteSegmentSwapFiles(1, Form1.topList)
			currentSegment = 0
			bufferedSegments.Clear()
			bufferedSegments.Add(currentSegment)
			Form1.topList.Items.Clear()
			Form1.topList.Items.Add("xx") 'dummy row for prepending lines
			errorTrace = "deleterange3 "
			newTotalCount = FetchData(currentSegment, 0, 1)
			If newTotalCount > 0 Then Form1.topList.Items.RemoveAt(0)
		End If

		atTopListEnd = False
		atTopListStart = False

		' Home navigation redraws the tree from the document's first row.
		NavigateList(1, Keys.Home, 0)

		ShowMessage(nodeCount.ToString & " nodes deleted.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
		ShowNodeCountInfo()
		Return nodeCount
	End Function

	Private Function IsEditable() As Boolean
		' Returns True unconditionally.
		Dim IsDirty As Boolean = True
		Return IsDirty
	End Function

	''' <summary>
	''' Cuts column 6 to the text after the first "&lt;/name&gt;": "&lt;/a&gt;&lt;/b&gt;&lt;/c&gt;"
	''' with name b becomes "&lt;/c&gt;".
	''' </summary>
	Private Sub TrimChildOfCache(ByVal currentSegment As Integer, ByVal itemName As String)

		'In this sub we remove the search child cache at and after node X. 
		Try
			Dim startPOS As Integer = -1
			Dim tmpStorageRow6 As String = storage(currentSegment, 6) 'isChildOf cache
			Dim searchStr As String = "</" & itemName & ">"
			If Not String.IsNullOrEmpty(tmpStorageRow6) AndAlso tmpStorageRow6.Contains(searchStr) Then
				startPOS = tmpStorageRow6.IndexOf(searchStr) 'start of nodeName value
				tmpStorageRow6 = tmpStorageRow6.Substring(startPOS + searchStr.Length)
				storage(currentSegment, 6) = tmpStorageRow6
			End If
		Catch
			'return and deliberately leave cache untouched
		End Try
	End Sub
	''' <summary>
	''' Cuts column 5 before the first "&lt;name&gt;" and lowers column 3 by the number of
	''' "&gt;"-separated entries removed. "&lt;a&gt;&lt;b&gt;&lt;c&gt;" with name b becomes
	''' "&lt;a&gt;", 3 entries drop to 1, and column 3 falls by 2.
	''' </summary>
	Private Sub TrimChildCache(ByVal currentSegment As Integer, ByVal itemName As String)
		'In this sub we remove the child cache beyond the last occurrence of this node Name and correct the node count.
		Try
			Dim startPOS As Integer = -1
			Dim tmpStorageRow5 As String = storage(currentSegment, 5)
			If Not String.IsNullOrEmpty(tmpStorageRow5) AndAlso tmpStorageRow5.Contains("<" & itemName & ">") Then
				Dim intIndex As Integer = tmpStorageRow5.Split(">".ToCharArray, StringSplitOptions.RemoveEmptyEntries).GetLength(0)
				startPOS = tmpStorageRow5.IndexOf("<" & itemName & ">") 'start of nodeName value
				tmpStorageRow5 = tmpStorageRow5.Substring(0, startPOS)
				storage(currentSegment, 5) = tmpStorageRow5
				Dim intIndexR As Integer = tmpStorageRow5.Split(">".ToCharArray, StringSplitOptions.RemoveEmptyEntries).GetLength(0)

				If intIndexR < intIndex Then 'truncated child count so correct node count
					Dim tmpValue1 As Integer = Convert.ToInt32(storage(currentSegment, 3))
					tmpValue1 = tmpValue1 - (intIndex - intIndexR)
					storage(currentSegment, 3) = tmpValue1.ToString
				End If
			End If
		Catch
			'return and deliberately leave cache untouched
		End Try
	End Sub

	''' <summary>
	''' Ends the background scan of segment offsets that ProcessLoad started: the source now counts
	''' as read, and the stop-loading item and wait cursor are turned off.
	''' </summary>
	Private Sub ReadOnlySegments()
		sourceRead = True
		backgroundReadStarted = False
		If stopLoadToolStripMenuItem IsNot Nothing Then stopLoadToolStripMenuItem.Enabled = False
		Me.Cursor = Cursors.Default
	End Sub

	''' <summary>
	''' Rows from rowIndex on no longer sit at the byte offsets recorded when the file was read, so
	''' their "&amp;b=" fields are dropped: "...&amp;p=5&amp;b=120&amp;" becomes "...&amp;p=5&amp;".
	''' </summary>
	Private Sub UpdateBytesArray(ByVal rowIndex As Integer)
		For i As Integer = Math.Max(rowIndex, 0) To Form1.topList.Items.Count - 1
			Dim row As String = Convert.ToString(Form1.topList.Items(i))
			Dim start As Integer = row.IndexOf("&b=")
			If start >= 0 Then
				' finish is the next "&" after the field, so the span removed is "&b=120" and the
				' "&" after it stays.
				Dim finish As Integer = row.IndexOf("&", start + 1)
				If finish > start Then
					Form1.topList.Items(i) = row.Remove(start, finish - start)
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' Lays the tree out again from the node now at its top, so rows changed in topList are shown.
	''' </summary>
	Private Sub RenderScreen()
		Dim startKey As Integer = 0
		If xtv.TopNode IsNot Nothing Then startKey = DirectCast(xtv.TopNode, TalteNexTreeNode).linkedXmlKey
		' A TopNode with key -1, which is linked to no row, falls back to row 0.
		If startKey < 0 Then startKey = 0
		NavigateList(1, Keys.None, startKey)
	End Sub

	''' <summary>
	''' After rows were added, segments buffered after the current one are written to their swap
	''' files once topList holds more than twice the buffer size.
	''' </summary>
	Private Sub CheckForSwap()
		' For example, with bufferSize 1000, swapping happens once more than 2000 rows are held
		' and more than one segment is buffered.
		If bufferedSegments.Count > 1 AndAlso bufferSize > 0 AndAlso Form1.topList.Items.Count > bufferSize * 2 Then
			WriteSegmentSwapFiles(2, Form1.topList)
		End If
	End Sub

	''' <summary>
	''' Gives newRow the source line and position ("l=" and "p=" fields) of the row at rowIndex, so
	''' a row inserted in front of that row points at the same place in the file.
	''' </summary>
	Private Function AddRowNumberHashKey(ByVal rowIndex As Integer, ByVal newRow As String) As String
		If rowIndex < 0 OrElse rowIndex >= Form1.topList.Items.Count Then Return newRow
		Dim row As String = Convert.ToString(Form1.topList.Items(rowIndex))
		Dim key As String = String.Empty
		' For a row "...&l=12&p=5&", each field is copied without its leading "&" but with its
		' closing one, giving the key "l=12&p=5&". The key is appended after newRow is made to end
		' with "&".
		For Each field As String In New String() {"&l=", "&p="}
			Dim start As Integer = row.IndexOf(field)
			If start >= 0 Then
				Dim finish As Integer = row.IndexOf("&", start + 1)
				If finish > start Then key &= row.Substring(start + 1, finish - start)
			End If
		Next
		If key.Length = 0 Then Return newRow
		If Not newRow.EndsWith("&") Then newRow &= "&"
		Return newRow & key
	End Function

	''' <summary>
	''' Rebuilds the start row at rowIndex from its element name. Without attributes, "&lt;doc x='1'&gt;"
	''' becomes "&lt;doc&gt;" and the row's a= flag becomes false; the fields after &amp;v= stay.
	''' </summary>
	Private Sub BuildLine(ByVal rowIndex As Integer, ByVal withAttributes As Boolean)
		If withAttributes OrElse rowIndex < 0 OrElse rowIndex >= Form1.topList.Items.Count Then Exit Sub
		Dim row As String = Convert.ToString(Form1.topList.Items(rowIndex))
		Dim tagStart As Integer = row.IndexOf("<")
		Dim fields As Integer = row.IndexOf("&v=")
		If tagStart < 0 OrElse fields < tagStart Then Exit Sub
		Dim tag As String = row.Substring(tagStart, fields - tagStart)
		' The name ends at the first space, tab, CR, LF, "/" or ">" after "<". A tag ending in
		' "/>" keeps it, so "<doc x='1'/>" becomes "<doc/>".
		Dim nameEnd As Integer = tag.IndexOfAny(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, "/"c, ">"c}, 1)
		If nameEnd < 0 Then Exit Sub
		Dim newTag As String = tag.Substring(0, nameEnd) & If(tag.TrimEnd().EndsWith("/>"), "/>", ">")
		Form1.topList.Items(rowIndex) = row.Substring(0, tagStart) & newTag & row.Substring(fields).Replace("&a=true&", "&a=false&")
	End Sub

End Class
