' Drives keyboard navigation, validation and editing for a paged view of XML nodes. The rows in
' xtv are RichTextBox controls, each cast to a node type that carries linkedXmlKey, and gbx holds
' the edit boxes for the selected row. frmEditor_KeyDown handles shortcuts and moves the selection
' among the visible rows, and Form1_KeyUp does the paging, Tab focus, F2 and font zoom, calling
' NavigateList to reload rows and ShowNodeDetail to refresh the panel. An edit box records itself
' as focused in cb_Enter and is checked in cb_Leave by parsing its text inside a small wrapper
' element; only text that parses reaches newFormatValue, which commits it. Shared flags such as
' falseEntry, moveDownToNextNode, enterKeyDown and enterKeyUpDown carry the result of a leave into
' the next xTextBox_KeyDown.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml

Partial Public Class Form1
  Inherits Form

#Region "Vars"

  ''' <summary>
  ''' A menu item held by this form; cb_ModifiedChanged disables it whenever an edit box reports a
  ''' modification.
  ''' </summary>
  Private UndoToolStripMenuItem As New System.Windows.Forms.ToolStripMenuItem
  ''' <summary>
  ''' Paired with downArrowTextIndex: Form1_KeyUp paints the selected row yellow only when both the
  ''' row key and the current segment match the pair.
  ''' </summary>
  Private downArrowSegmentIndex As Integer
  Private upArrowSegmentIndex As Integer
  ''' <summary>
  ''' Cleared after xTextBox_KeyDown moves the selection up or down.
  ''' </summary>
  Private shiftKeyDown As Boolean
  ''' <summary>
  ''' Set by newFormatValue when the box just left is the last one in gbx, so the next Down, Enter
  ''' or PageDown in xTextBox_KeyDown moves to the next row.
  ''' </summary>
  Private enterKeyDown As Boolean
  ''' <summary>
  ''' Set by newFormatValue when the box just left is at index 2 in gbx, so the next Up or PageUp in
  ''' xTextBox_KeyDown moves to the previous row.
  ''' </summary>
  Private enterKeyUpDown As Boolean
  ''' <summary>
  ''' Read and cleared by the Tab branch of Form1_KeyUp, which then sends focus back to the selected
  ''' row.
  ''' </summary>
  Private eventSelectedTextChanged As Boolean
  ''' <summary>
  ''' Set by cb_ModifiedChanged; newFormatValue commits the panel only while it is True and then
  ''' clears it.
  ''' </summary>
  Private containsEditedData As Boolean
  ''' <summary>
  ''' True after cb_Leave rejects a value. Later rejections then only beep instead of showing a
  ''' dialog, and the selection will not move, until newFormatValue clears it.
  ''' </summary>
  Private falseEntry As Boolean
  ''' <summary>
  ''' Set on every cb_Leave and checked in xTextBox_KeyDown before paging past the bottom row.
  ''' </summary>
  Private moveDownToNextNode As Boolean
  ''' <summary>
  ''' Cleared at the start of each key down and set when Up lands on the top row, so the matching
  ''' key up does not also scroll the page.
  ''' </summary>
  Private upArrowPush As Boolean
  ''' <summary>
  ''' Reader rebuilt by each cb_Leave check and closed in its Finally block.
  ''' </summary>
  Private textChecker As XmlTextReader
  ''' <summary>
  ''' Cleared before each repaging; frmEditor_KeyDown scrolls one line at the bottom row only while
  ''' this is False.
  ''' </summary>
  Private pageMove As Boolean
  ''' <summary>
  ''' The row that was selected or on top at the last scroll; an Up with this row still selected
  ''' does not scroll again.
  ''' </summary>
  Private nodeTemp As System.Windows.Forms.RichTextBox
  Private upArrowTextIndex As Integer
  Private downArrowTextIndex As Integer
  ''' <summary>
  ''' While False, frmEditor_KeyDown drops most keys early, and Form1_KeyUp refreshes the panel
  ''' instead of paging for most keys.
  ''' </summary>
  Private disableEvent As Boolean
  Private prevFile As String
  ''' <summary>
  ''' Row height for the current font, recomputed by getHeader after each change of fontSize.
  ''' </summary>
  Private headerHeight As Integer
  Private segmentElements As Integer
  ''' <summary>
  ''' Shared, so the last non-minimized window state is kept across form instances.
  ''' </summary>
  Private Shared persistedWindowState As Integer
  Private Shared frmTitle As String = "TalteNex" ' message caption, as appTitle (Form1.25)
  ''' <summary>
  ''' Set in cb_Enter; indexOfLastControlFocused looks up its position in gbx.
  ''' </summary>
  Private lastFocusedEditBox As Control
#End Region
  ''' <summary>
  ''' The order matters because each shortcut exits at once. Modifiers is compared for equality, so
  ''' Ctrl+Shift+P matches neither the Shift+P nor the Ctrl+P shortcut.
  ''' </summary>
  Private Sub frmEditor_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.T Then
      e.SuppressKeyPress = True
      e.Handled = True
      ViewEditSourceClick(Nothing, Nothing)
      Exit Sub
    End If
    If e.Modifiers = Keys.Shift AndAlso e.KeyCode = Keys.P Then
      e.SuppressKeyPress = True
      e.Handled = True
      PrecedingPath_Click(Nothing, Nothing)
      Exit Sub
    End If
    If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.P Then
      e.SuppressKeyPress = True
      e.Handled = True
      NextPath_Click(Nothing, Nothing)
      Exit Sub
    End If
    upArrowPush = False
    ' AndAlso binds tighter than OrElse, so this swallows PageUp, Ctrl+Home and Delete, each on
    ' its own.
    If e.KeyCode = Keys.PageUp OrElse e.KeyCode = Keys.Home AndAlso e.Modifiers = Keys.Control OrElse e.KeyCode = Keys.Delete Then
      e.Handled = True
      Exit Sub
    End If
    If xtv.Controls.Count = 0 Then
      Exit Sub
    End If
    If disableEvent = False Then
      ' With disableEvent False, every key except Up and Down returns here. So the Enter, PageDown
      ' and Ctrl+End branches below run only while disableEvent is True. Down on the document
      ' element in segment 0 is also stopped once its key reaches the last buffered key.
      If ((e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down)) = False OrElse
      (e.KeyCode = Keys.Down AndAlso CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = docElemTreeNode.linkedXmlKey AndAlso currentSegment = 0 AndAlso CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey >= lastBufferedKey()) Then
        e.Handled = True
        Return
      End If
    End If
    If e.KeyCode = Keys.End AndAlso e.Modifiers = Keys.Control AndAlso totalNodeCount = 0 Then
      e.Handled = True
      Return
    End If
    If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.PageDown Then
      ' At the last segment, with the last buffered node selected, there is nothing further to
      ' move to.
      If currentSegment = segmentCount AndAlso CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = lastBufferedKey() Then
        Return
      End If
    End If
    ' Paging itself is done in Form1_KeyUp; here the key is only consumed.
    If e.KeyCode = Keys.PageDown Then
      'we don't want the scrollbar moving
      e.Handled = True
      Return
    ElseIf e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Enter Then
      If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Enter Then
        ' The selection is on the last visible row and not every node fits on screen. The view is
        ' reloaded from the selected key instead of moving the selection past the page.
        If pageMove = False AndAlso xtv.SelectedNodeIndex = GetLastTreeViewIndex() AndAlso totalNodeCount > xtv.VisibleCount Then
          e.Handled = True
          'move view window down one line
          NavigateList(1, Keys.PageDown, CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
          GoTo exitProc
        End If
      End If
      If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Enter Then
        ' Within the page, the selection simply moves to the next row control by index, for
        ' example from index 4 to index 5.
        If xtv.SelectedNodeIndex < GetLastTreeViewIndex() Then
          'setting this to the same value again resets the text name
          xtv.SelectedNode = CType(xtv.Controls(xtv.SelectedNodeIndex + 1), System.Windows.Forms.RichTextBox)
          e.Handled = True
          GoTo exitProc
        End If
      End If
      ' Example: the selection is at index 1 and Up moves it to index 0, the top row, which sets
      ' upArrowPush so KeyUp does not scroll. The next Up finds index 0, upArrowPush stays False,
      ' and KeyUp scrolls.
      If e.KeyCode = Keys.Up AndAlso xtv.SelectedNodeIndex > 0 Then
        xtv.SelectedNode = CType(xtv.Controls(xtv.SelectedNodeIndex - 1), System.Windows.Forms.RichTextBox)
        If e.KeyCode = Keys.Up AndAlso xtv.SelectedNode Is xtv.TopNode Then
          upArrowPush = True
        End If
        e.Handled = True
      Else
        e.Handled = True
      End If
    End If

' Both GoTo exits end here so the cursor is restored.
exitProc:
    Me.Cursor = Cursors.Default
  End Sub

  Private Sub Form1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    If xtv.Controls.Count = 0 Then
      Exit Sub
    End If
    ' Keys typed in a node panel box reach the form through KeyPreview; they are the box's own
    ' (its KeyUp/KeyDown handlers), and handling them here rebuilt the panel under the typing.
    If sender Is Me AndAlso gbx.ContainsFocus Then
      Exit Sub
    End If
    ' F3 is consumed so it has no further effect here.
    If e.KeyCode = Keys.F3 Then
      e.Handled = True
      Exit Sub
    End If
    If e.KeyCode = Keys.F2 Then
      ' DocumentType nodes are shown through ShowDocumentType. If that throws, the raw list text
      ' is shown in a message box instead.
      If getnodeType(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey) = "DocumentType" Then
        Try
          ShowDocumentType(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
        Catch
          MessageBox.Show(topList.Items(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey).ToString(), "DocumentType node may not be edited", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

        Exit Sub
      Else
        ' Focuses the last panel box first, marks the row, expands it, and then returns focus to
        ' the row.
        Me.gbx.Controls(Me.gbx.Controls.Count - 1).Focus()
        xtv.SelectedNode.BackColor = Color.LightSkyBlue
        'revision 2006-01-10
        ExpandTextBox()
        xtv.SelectedNode.Focus()
        e.Handled = True

      End If
      Exit Sub
    End If
    If e.KeyCode <> Keys.PageDown And e.KeyCode <> Keys.PageUp And
            e.KeyCode <> Keys.Home And e.KeyCode <> Keys.Tab And e.KeyCode <> Keys.End And
            e.KeyCode <> Keys.Up And e.KeyCode <> Keys.Down And e.KeyCode <> Keys.Enter And
            e.KeyCode <> Keys.Add And e.KeyCode <> Keys.Subtract And
            (e.KeyCode = Keys.Add AndAlso e.Modifiers <> Keys.Control) Then
      Exit Sub
    End If
    'handles the end of the ui
    If e.KeyCode = Keys.PageDown OrElse e.KeyCode = Keys.PageUp AndAlso CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey = GetTopListStart() OrElse e.KeyCode = Keys.End AndAlso e.Modifiers = Keys.Control Then
      If (totalNodeCount <= xtv.VisibleCount) Then
        e.Handled = True
        Exit Sub
      End If
    End If
    ' Caret moves inside a row (Left, Right, Home and End without Ctrl) never change the page.
    If e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.Right _
    OrElse e.KeyCode = Keys.Home AndAlso e.Modifiers <> Keys.Control OrElse
      e.KeyCode = Keys.End AndAlso e.Modifiers <> Keys.Control Then
      Exit Sub
    End If
    If Not disableEvent Then
      If (e.KeyCode = Keys.Home AndAlso e.Modifiers = Keys.Control OrElse
          e.KeyCode = Keys.PageUp OrElse e.KeyCode = Keys.Up) Then
        If docElemTreeNode.linkedXmlKey = 0 AndAlso currentSegment = 0 Then 'maybe root element should be loaded to root node
          e.Handled = True
          Exit Sub
        End If
      End If
    End If
    ' While events are enabled, keys such as Down, End, Enter, + and - only refresh the detail
    ' panel here. The paging and font code below is reached for them only while disableEvent is
    ' True.
    If Not disableEvent AndAlso Not (e.KeyCode = Keys.Tab OrElse e.KeyCode = Keys.Home OrElse e.KeyCode = Keys.PageUp OrElse e.KeyCode = Keys.Up OrElse
            e.KeyCode = Keys.PageDown) Then
      e.Handled = True
      ShowNodeDetail(Nothing, Nothing)
      Exit Sub
    End If
    ' Ctrl+End is refused with a beep until sourceRead is True.
    If e.KeyCode = Keys.End AndAlso e.Modifiers = Keys.Control AndAlso sourceRead = False Then
      e.Handled = True
      Console.Beep()
      Exit Sub
    End If
    ' Down on the closing root tag at the last buffered key leaves nothing to show in the panel.
    If e.KeyCode = Keys.Down AndAlso xtv.SelectedNode.Text = "</" & rootNode & ">" AndAlso CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = lastBufferedKey() Then
      Me.gbx.Controls.Clear()
    End If

    ' Up or PageUp at the very first key of segment 0 cannot page further back, so only the panel
    ' is refreshed.
    If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.PageUp Then
      If currentSegment = 0 AndAlso CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = GetTopListStart() Then
        ShowNodeDetail(Nothing, Nothing)
        Exit Sub
      End If
    End If

    e.Handled = True
    ' Tab switches between a row and its panel. EndElement rows are skipped. A row in edit
    ' (Cornsilk is set by cb_Enter) gets the focus back; otherwise a panel with more than one
    ' control takes the focus.
    If e.KeyCode = Keys.Tab Then

      e.Handled = True
      If getnodeType(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey) = "EndElement" Then
        Exit Sub
      End If
      If xtv.SelectedNode.BackColor = Color.Cornsilk OrElse eventSelectedTextChanged Then
        eventSelectedTextChanged = False
        xtv.SelectedNode.Focus()
        xtv.SelectedNode.BackColor = Color.LightSkyBlue
        xtv.SelectedNode.SelectionStart = 0
        xtv.SelectedNode.SelectionLength = 0

      ElseIf gbx.Controls.Count > 1 Then
        gbx.Focus()
        Exit Sub

      Else
        xtv.SelectedNode.Focus()
        xtv.SelectedNode.BackColor = Color.LightSkyBlue
        Exit Sub

      End If
    End If
    ' A direction code for NavigateList: 1 for PageDown and Ctrl+Home, 2 for PageUp, Ctrl+End and
    ' Up, and 0 otherwise.
    Dim trueValue As Integer
    If e.KeyCode = Keys.PageDown OrElse e.KeyCode = Keys.PageUp OrElse
     e.KeyCode = Keys.Home AndAlso e.Modifiers = Keys.Control OrElse
     e.KeyCode = Keys.End AndAlso e.Modifiers = Keys.Control OrElse e.KeyCode = Keys.Up Then
      ' Any of these keys except Up pages at once. Up scrolls only when the top row is past the
      ' list start, upArrowPush is clear, and the selection is the top row but not the row
      ' remembered in nodeTemp.
      If e.KeyCode <> Keys.Up OrElse
        (e.KeyCode = Keys.Up AndAlso CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey > GetTopListStart()) AndAlso Not upArrowPush AndAlso
        (Not xtv.TopNode Is Nothing AndAlso (xtv.SelectedNode Is xtv.TopNode AndAlso Not xtv.SelectedNode Is nodeTemp)) Then
        trueValue = 0
        If e.KeyCode = Keys.PageDown OrElse e.KeyCode = Keys.Home AndAlso e.Modifiers = Keys.Control Then
          trueValue = 1
        End If
        If e.KeyCode = Keys.PageUp OrElse e.KeyCode = Keys.End AndAlso e.Modifiers = Keys.Control OrElse e.KeyCode = Keys.Up Then
          trueValue = 2
        End If
        ' Integer division, for example 1000 nodes with scrollDivisor 10 gives a maximum of 100.
        vScroll.Maximum = CInt(totalNodeCount \ scrollDivisor) ' same divisor as FinalizeTree (Form1.8); segmentElements was never set
        ' When the selection is below the top row, its key anchors the reload. Otherwise -1 is
        ' passed and the top row is remembered.
        If Not xtv.SelectedNode Is Nothing AndAlso CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey <> CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey Then
          nodeTemp = xtv.SelectedNode
          NavigateList(trueValue, e.KeyCode, CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
        Else
          If xtv.TopNode IsNot Nothing Then
            nodeTemp = xtv.TopNode
          End If
          NavigateList(trueValue, e.KeyCode, -1)
        End If
      End If
    End If

    Dim key As Integer = 0
    ' The same zoom as RepageAfterFontChange. Math.Max keeps a negative key from anchoring the
    ' reload. At size 24 the branch is skipped and the key falls through to the common tail.
    If e.KeyCode = Keys.Add OrElse e.KeyCode = Keys.Oemplus Then
      If fontSize < 24 Then
        fontSize = fontSize + 1
        headerHeight = getHeader()
        key = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        pageMove = False
        NavigateList(1, Keys.PageDown, Math.Max(0, key))
        ' The reload rebuilds the row controls, so the same node is found again by its key.
        xtv.SelectedNode = CType(xtv.Controls(xtv.ControlWithKey(key)), System.Windows.Forms.RichTextBox)
        ShowNodeDetail(Nothing, Nothing)
        Exit Sub
      End If
    ElseIf e.KeyCode = Keys.Subtract OrElse e.KeyCode = Keys.OemMinus Then
      If fontSize > 6 Then
        fontSize = fontSize - 1
        headerHeight = getHeader()
        key = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        pageMove = False
        NavigateList(1, Keys.PageDown, Math.Max(0, key))
        xtv.SelectedNode = CType(xtv.Controls(xtv.ControlWithKey(key)), System.Windows.Forms.RichTextBox)
        ShowNodeDetail(Nothing, Nothing)
        Exit Sub
      End If
    End If
    ' Common tail: refresh the panel, recolour the bookmark rows, then apply the arrow highlights
    ' on top.
    ShowNodeDetail(Nothing, Nothing)
    upArrowPush = False
    bookMarkColor()
    If CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = upArrowTextIndex AndAlso currentSegment = upArrowSegmentIndex Then
      xtv.SelectedNode.BackColor = Color.Yellow
    ElseIf CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = downArrowTextIndex AndAlso currentSegment = downArrowSegmentIndex Then
      xtv.SelectedNode.BackColor = Color.Yellow
    End If

    Me.Cursor = Cursors.Default
    If Not textQuery Is Nothing Then
      textQuery.IsEOF = False
    End If
  End Sub

#Region "Error Grid"

  ''' <summary>
  ''' Counts empty entries of topList in the range from beginKey up to, but not including, endKey.
  ''' Example: keys 10 to 15 with items 12 and 13 empty gives 2. An out-of-range request gives 0,
  ''' and an exception keeps the count reached so far.
  ''' </summary>
  Private Function GetHiddenLineCount(ByVal beginKey As Integer, ByVal endKey As Integer) As Integer
    'finds lines that could not be displayed because line break in text node
    Dim newlineCount As Integer = 0
    If beginKey < 0 OrElse endKey >= Form1.topList.Items.Count Then
      Return 0
    End If
    Try
      For segIndex As Integer = beginKey To endKey - 1
        If Form1.topList.Items(segIndex).ToString() = String.Empty Then
          newlineCount += 1
        End If
      Next
    Catch
    End Try
    Return newlineCount
  End Function

  ''' <summary>
  ''' Line number = (selected key - first key of the current segment) + the line counts of all
  ''' earlier segments, less their extra break counts, - hidden empty lines + 1. Example: segment
  ''' start 500, selected 520, storage(0,4)=300, storage(1,4)=250, storage(1,8)=5, 2 hidden: 20 +
  ''' 545 - 2 + 1 = 564.
  ''' </summary>
  Private Function getlineNumber() As Long
    Dim lnCount As Long = 0
    Dim selectedIndex As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
    Dim bufferkey As Integer = BufferSegmentIndex(currentSegment)
    Dim diff As Integer = selectedIndex - bufferkey
    Dim newlineCount As Integer = GetHiddenLineCount(bufferkey, selectedIndex)

    Dim delta As Long = 0
    For segIndex As Integer = 0 To currentSegment - 1
      delta += Convert.ToInt64(storage(segIndex, 4))
      If storage(segIndex, 8) <> "" Then
        delta -= Convert.ToInt64(storage(segIndex, 8))     'additional break chars     
      End If
    Next

    lnCount = diff + delta - newlineCount + 1
    getlineNumber = lnCount
  End Function

  ''' <summary>
  ''' The header count is read after the add, so it includes the new row.
  ''' </summary>
  Private Sub addToErrorGridList(ByVal ss() As String)
    Try
      errorGrid.Rows.Add(ss)
      errorGrid.Columns(0).HeaderText = "Messages (" & Convert.ToString(errorGrid.Rows.Count) & ")   Escape key cancels"
    Catch e As InvalidOperationException    'invalid thread call

    End Try
  End Sub

  ''' <summary>
  ''' Each entry is split at its first "~". The text before it is shown, and the text after it is
  ''' stored in the row Tag; for example "Bad tag~Element" shows "Bad tag" with Tag "Element". The
  ''' escape hint is removed from the header because this list is already complete.
  ''' </summary>
  Private Sub loadStringListToErrorGrid()
    Dim segType As String
    Dim s As String()
    For Each values As String In errorGridList
      segType = values.Substring(values.IndexOf("~") + 1)
      s = {values.Substring(0, values.IndexOf("~"))}
      addToErrorGridList(s)
      errorGrid.Rows(errorGrid.Rows.Count - 1).Tag = segType
      errorGrid.Columns(0).HeaderText = errorGrid.Columns(0).HeaderText.Replace("Escape key cancels", "")
    Next
  End Sub

  Private Sub msctlVSplitContainer1_SplitterMoved(ByVal sender As Object, ByVal e As System.EventArgs)

    ' Keeps the grid as wide as the panel it sits in.
    errorGrid.Width = splitContainer1.Panel2.Width
  End Sub

  ''' <summary>
  ''' Reloads forward, anchored at the key of the current top row.
  ''' </summary>
  Private Sub btnNextSegment_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    If xtv.Controls.Count > 0 AndAlso xtv.TopNode IsNot Nothing Then
      NavigateList(1, Keys.Down, CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey)
    End If
  End Sub

  Private Sub recentFilesCombo_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
    ' The form's key handlers must not take keys typed into the combo; KeyPreview is restored on
    ' leave.
    Me.KeyPreview = False
  End Sub
  Private Sub recentFilesCombo_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
    Me.KeyPreview = True
  End Sub

#End Region

  Private Sub recentFilesCombo_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs)
    ' Acts only on a pick made from the open drop-down. A path whose file no longer exists is
    ' removed from the list instead of being opened.
    If Debugger.IsAttached OrElse NativeMethods.unmanagedDebuggerPresent() Then Exit Sub
    If Not recentFilesCombo.DroppedDown Then Exit Sub
    If Not IsCloseTraversable() Then Exit Sub
    If Not File.Exists(Convert.ToString(recentFilesCombo.SelectedItem)) Then
      recentFilesCombo.Items.RemoveAt(recentFilesCombo.SelectedIndex)
      Exit Sub
    End If
    ' Abort is the starting value, so a clean document skips the prompt. Only Cancel stops the
    ' switch, and No loads without saving.
    Dim result As DialogResult = DialogResult.Abort
    If DataIsDirty Then
      result = MessageBox.Show("The text has changed in " & xmlfile & ". Save changes?", frmTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
      If result = DialogResult.Yes Then
        Save_Xml_File(Nothing, Nothing)
      End If
    End If
    If result = DialogResult.Cancel Then
      Exit Sub
    End If
    DataIsDirty = False 'because if save was ignored, we still load the control with the values
    'Have a file open
    prevFile = xmlfile
    xmlfile = Convert.ToString(recentFilesCombo.SelectedItem)
    recentDirectory = New FileInfo(xmlfile).DirectoryName
    Me.Cursor = Cursors.WaitCursor
    OpenFile()
    Me.Cursor = Cursors.Default
  End Sub

  ''' <summary>
  ''' Return opens the selected entry with the same save prompt as a drop-down pick; Escape returns
  ''' focus to the rows.
  ''' </summary>
  Private Sub recentFilesCombo_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    If Debugger.IsAttached OrElse NativeMethods.unmanagedDebuggerPresent() Then Exit Sub
    If Not IsCloseTraversable() Then Exit Sub
    If e.KeyCode = Keys.Escape Then
      xtv.Focus()
    End If
    If e.KeyCode = Keys.Return Then
      Dim result As DialogResult = DialogResult.Abort
      If DataIsDirty Then
        result = MessageBox.Show("The text has changed in " & xmlfile & ". Save changes?", frmTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then
          Save_Xml_File(Nothing, Nothing)
        End If
      End If
      If result = DialogResult.Cancel Then
        Exit Sub
      End If
      DataIsDirty = False 'because if save was ignored, we still load the control with the values
      'Have a file open
      prevFile = xmlfile
      xmlfile = Convert.ToString(recentFilesCombo.SelectedItem)
      recentDirectory = New FileInfo(xmlfile).DirectoryName
      Me.Cursor = Cursors.WaitCursor
      OpenFile()
      Me.Cursor = Cursors.Default
    End If
  End Sub

  Private Sub splitContainer2_SplitterMoved(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs)
    Dim topObject As Control
    ' Panel boxes are kept 10 pixels narrower than gbx, and rows are kept the width of xtv less
    ' its Left.
    For Each topObject In gbx.Controls
      topObject.Width = gbx.Width - 10
    Next topObject

    Dim xmlObject As Control
    For Each xmlObject In xtv.Controls
      xmlObject.Width = xtv.Width - xtv.Left
    Next xmlObject

  End Sub

  Private Sub cb_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
    'always move the begining of the text when it has focus
    If CType(sender, System.Windows.Forms.RichTextBox).Text.StartsWith(ControlChars.Lf) Then
      Dim ix As Integer = 0
      Dim trimText() As Char = CType(sender, System.Windows.Forms.RichTextBox).Text.ToCharArray()
      For ix = 0 To trimText.Length - 1
        If trimText(ix) > Chr(32) Then
          Exit For
        End If
      Next
      CType(sender, System.Windows.Forms.RichTextBox).SelectionStart = ix
    Else
      CType(sender, System.Windows.Forms.RichTextBox).SelectionStart = 0
      CType(sender, System.Windows.Forms.RichTextBox).SelectionLength = 0
    End If
    ' Attribute boxes enable rename, and delete too except on an XmlDeclaration.
    If CType(sender, System.Windows.Forms.RichTextBox).Tag.ToString().StartsWith("Attribute") Then
      Edit_RenameAttribute.Enabled = True
      'Cannot remove attributes from xmlDeclaration
      If getnodeType(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey) = "XmlDeclaration" Then
        Edit_DeleteAttribute.Enabled = False
      Else
        Edit_DeleteAttribute.Enabled = True
      End If
    Else
      Edit_RenameAttribute.Enabled = False
      Edit_DeleteAttribute.Enabled = False
    End If
    ' Cornsilk marks the box as being edited; the Tab handler in Form1_KeyUp tests for this
    ' colour.
    CType(sender, System.Windows.Forms.RichTextBox).BackColor = Color.Cornsilk
    lastFocusedEditBox = CType(sender, Control)
  End Sub

  Private Sub xTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
  End Sub

  ''' <summary>
  ''' Ctrl+Add and Ctrl+Subtract zoom. Apart from those, only Backspace, Home, End, Delete, Insert,
  ''' the Left and Right arrows and Control chords pass; every other key is marked handled.
  ''' </summary>
  Private Sub filterTextKeys_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.Add Then
      e.Handled = True
      IncreaseFontSizeToolStripMenuItem_Click(Nothing, Nothing)
      Exit Sub
    End If
    If e.Modifiers = Keys.Control AndAlso e.KeyCode = Keys.Subtract Then
      e.Handled = True
      DecreaseFontSizeToolStripMenuItem_Click(Nothing, Nothing)
      Exit Sub
    End If
    'No reason to enter text into the form
    If e.KeyCode <> Keys.Back AndAlso e.Modifiers <> Keys.Control AndAlso
              e.KeyCode <> Keys.Home AndAlso e.KeyCode <> Keys.End AndAlso
              e.KeyCode <> Keys.Delete AndAlso e.KeyCode <> Keys.Insert AndAlso
              e.KeyCode <> Keys.Right AndAlso e.KeyCode <> Keys.Left Then
      e.Handled = True
    End If
  End Sub

  Private Sub xTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    'set shift key flag to false if either enter or up or down occurred
    If e.KeyCode = Keys.F2 Then
      ExpandTextBox()
      Exit Sub
    End If
    ' enterKeyDown means the last panel box was just left cleanly. Down, Enter or PageDown then
    ' move the selection to the next row, paging first when it is the bottom row and more data
    ' remains.
    If enterKeyDown Then
      If (e.KeyCode = Keys.Down) OrElse (e.KeyCode = Keys.Enter) OrElse (e.KeyCode = Keys.PageDown) Then
        'xtv scroll down
        If moveDownToNextNode AndAlso falseEntry = False AndAlso xtv.SelectedNode Is xtv.BottomNode Then

          'here is the question, do we scrollCV if we are at the end of the display?
          If currentSegment < segmentCount OrElse CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey < lastBufferedKey() Then
            NavigateList(1, Keys.Down, CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
          End If
        End If
        xtv.SelectedNode.Focus()

        ' A rejected value keeps the selection where it is and cancels the pending move.
        If falseEntry Then
          moveDownToNextNode = False
          Exit Sub
        Else
          Dim newkey As System.Windows.Forms.RichTextBox = Nothing
          If currentSegment < segmentCount OrElse CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey < lastBufferedKey() Then
            'always keep the current field in focus unless there is an error 
            'point properties to next textbox
            newkey = xtv.SelectedNodeNextNode
            If Not newkey Is Nothing Then
              xtv.SelectedNode = newkey
            Else
              'will only be called when data runs out and weve reached the end
              If CType(xtv.BottomNode, TalteNexTreeNode).linkedXmlKey < lastBufferedKey() Then
                NavigateList(1, Keys.Down, CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
                newkey = xtv.SelectedNodeNextNode
                If Not newkey Is Nothing Then
                  xtv.SelectedNode = newkey
                End If
              End If
            End If
          End If
          ShowNodeDetail(Nothing, Nothing)
          gbx.Focus()
          shiftKeyDown = False
          Exit Sub
        End If
      End If
    End If
    '
    If enterKeyUpDown Then
      ' enterKeyUpDown means the first panel box was just left. Up or PageUp then select the
      ' previous row, paging back when the top row is reached.
      If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.PageUp Then
        If moveDownToNextNode AndAlso falseEntry Then
          Exit Sub
        End If
        If currentSegment = 0 AndAlso CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = GetTopListStart() Then
          CType(sender, System.Windows.Forms.RichTextBox).Focus()
          Exit Sub
        End If
        'save old keyselected before THIS xtv.SelectedNodeMOVES because of a transition to next page
        Dim newkey As System.Windows.Forms.RichTextBox = Nothing
        If xtv.SelectedNode IsNot xtv.TopNode Then
          xtv.SelectedNode.Focus()
          newkey = xtv.SelectedNodePrevNode
          If Not newkey Is Nothing Then
            xtv.SelectedNode = newkey
          End If
        End If


        ' The selection is still the top row, or there was no previous row, so the page scrolls up
        ' with the old key as the anchor.
        If (xtv.SelectedNode Is xtv.TopNode AndAlso Not xtv.TopNode Is newkey) OrElse newkey Is Nothing Then
          'oldkey was on the screen and on the first segment if the upkey could be applied
          Dim tempsegment As Integer = currentSegment
          Dim cvtopkey As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
          'code is in scrollCV
          NavigateList(2, Keys.Up, CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)

          ' Still in segment 0: if the old key now lies below the top row and no lower than the
          ' bottom row, the row before it is selected; otherwise the top row is. When the segment
          ' changed, the bottom row is selected.
          If tempsegment = currentSegment AndAlso tempsegment = 0 Then
            If cvtopkey > CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey AndAlso cvtopkey <= CType(xtv.BottomNode, TalteNexTreeNode).linkedXmlKey Then
              'see if the selectedNode is on screen
              xtv.SelectedNode = CType(xtv.Controls(xtv.ControlWithKey(cvtopkey)), System.Windows.Forms.RichTextBox)
              'because key is in the bindings record, this sets selectedNode.KEY = oldkey.linkedXmlKey
              xtv.SelectedNode = xtv.SelectedNodePrevNode
            Else
              xtv.SelectedNode = xtv.TopNode
            End If
          Else 'scrollcv has triggered a page down
            'handles upAfterSegmentdown.avi
            xtv.SelectedNode = xtv.BottomNode
          End If
        End If

        ShowNodeDetail(Nothing, Nothing)

        If gbx.Controls.Count > 1 Then
          gbx.Focus()
        Else
          xtv.SelectedNode.Focus()
        End If
        shiftKeyDown = False
      End If
    End If
  End Sub

  ''' <summary>
  ''' Every change marks the panel for commit in newFormatValue.
  ''' </summary>
  Private Sub cb_ModifiedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    containsEditedData = True
    If UndoToolStripMenuItem IsNot Nothing Then UndoToolStripMenuItem.Enabled = False
  End Sub

  ''' <summary>
  ''' Setting Cancel keeps the focus in the box. Only Element and Text nodes are checked; other node
  ''' types go straight to newFormatValue.
  ''' </summary>
  Private Sub cb_Leave(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    'EventArgs Is expected by the delegate for this event.
    moveDownToNextNode = True
    Dim textValue As String = CType(sender, System.Windows.Forms.RichTextBox).Text

    Dim quotesType As String = String.Empty
    Dim nodeType As String = getnodeType(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
    Dim errorAt As Integer = -1
    If nodeType = "Element" OrElse nodeType = "Text" Then
      errorAt = FindIllegalXmlChar(textValue)
    End If
    If errorAt >= 0 Then
      If falseEntry = False Then
        MessageBox.Show("Text has illegal XML character at position " & errorAt.ToString(), "", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Else
        System.Media.SystemSounds.Beep.Play()
        toolTip1.SetToolTip(CType(sender, System.Windows.Forms.RichTextBox), "Text has illegal XML character at position " & errorAt.ToString())
      End If
      e.Cancel = True
      falseEntry = True
    ElseIf nodeType = "Element" OrElse nodeType = "Text" Then
      'gbx.Controls(2) is the attirbute type
      'this really belongs in xtextbox_leave
      Dim nodeLastPane As String = gbx.Controls(2).Tag.ToString()
      Dim ndContent As String = String.Empty
      If nodeLastPane.StartsWith("Attribute") Then
        ' The quote character stored with the node is used, so a value holding the other quote can
        ' still parse.
        quotesType = GetEndTag(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey, 1)
      End If
      ndContent = textValue
      If nodeLastPane.StartsWith("Attribute") Then
        If quotesType = "'" Then
          ndContent = "<e i='" & textValue & "' />"
        Else
          ndContent = "<e i=" & Chr(34) & textValue & Chr(34) & " />"
        End If
      Else
        ndContent = "<e>" & textValue & "</e>"
      End If
      Try
        ' Reads the whole wrapped fragment; any well-formedness error raises XmlException.
        textChecker = New XmlTextReader(ndContent, XmlNodeType.Element, Nothing)
        textChecker.Namespaces = False
        Do
        Loop While textChecker.Read()
      Catch ex As XmlException
        'find line number
        Dim errorMessage As String = ex.Message
        If errorMessage.ToLower().Contains("line") Then
          errorMessage = errorMessage.Substring(0, errorMessage.ToLower().IndexOf("line"))
          ' LinePosition counts the wrapper, which is 6 characters before an attribute value and 3
          ' before text. Example: position 7, the first value character, becomes 1.
          Dim errorPos As Integer = ex.LinePosition
          If nodeLastPane.StartsWith("Attribute") Then
            errorPos = errorPos - 6
          Else
            errorPos = errorPos - 3
          End If
          errorMessage = errorMessage & " Position " & errorPos.ToString()
        End If
        ' Only the first failure shows a dialog; repeated failures while falseEntry is set only
        ' beep.
        If falseEntry = False Then
          showMessage(errorMessage, frmTitle, MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Error)
        Else
          'e.cancel was set to false but since it wasrecalled it has to be true
          System.Media.SystemSounds.Beep.Play()
        End If
        e.Cancel = True
        falseEntry = True
      Finally
        textChecker.Close()
      End Try
    End If
    ' Commits only when neither the character check nor the parse rejected the value.
    If e.Cancel = False AndAlso errorAt < 0 Then
      newFormatValue(sender)
    End If
  End Sub

  Private Sub newFormatValue(ByVal sender As Object)
    falseEntry = False
    CType(sender, System.Windows.Forms.RichTextBox).BackColor = Color.White
    Edit_RenameAttribute.Enabled = False
    Edit_DeleteAttribute.Enabled = False
    ' -1 (no box recorded) sets neither flag.
    Dim index As Integer = indexOfLastControlFocused()
    If index = gbx.Controls.Count - 1 Then
      enterKeyDown = True
    Else
      enterKeyDown = False
    End If
    If index = 2 Then
      enterKeyUpDown = True
    Else
      enterKeyUpDown = False
    End If

    ' Unmodified boxes are not written back.
    If containsEditedData Then
      UpdateNodeFromEditPanel()
    End If
    containsEditedData = False
  End Sub

  Private Sub frmEditor_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
    ' A minimized state is never stored, so the last normal or maximized state is kept.
    If Me.WindowState <> FormWindowState.Minimized Then
      persistedWindowState = CType(Me.WindowState, Integer)
    End If
  End Sub

  ''' <summary>
  ''' Height of one tree row in the current font size, measured in the tree's fixed-width font.
  ''' </summary>
  Private Function getHeader() As Integer
    Using rowFont As New Font("Courier New", fontSize, FontStyle.Regular)
      ' "Xg" spans both the ascender and the descender, so the height covers a full row.
      Return TextRenderer.MeasureText("Xg", rowFont).Height
    End Using
  End Function

  ''' <summary>
  ''' Colours the Delete Range begin and end marks (eh in segment ej, ei in segment rangeEndSegment) yellow
  ''' among the rows shown, and returns rows that are no longer marks to white.
  ''' </summary>
  Private Sub bookMarkColor()
    For Each ctl As Control In xtv.Controls
      Dim node As TalteNexTreeNode = TryCast(ctl, TalteNexTreeNode)
      ' Only row controls with a real key take part.
      If node Is Nothing OrElse node.linkedXmlKey < 0 Then Continue For
      If (node.linkedXmlKey = eh AndAlso currentSegment = ej) OrElse (node.linkedXmlKey = ei AndAlso currentSegment = rangeEndSegment) Then
        node.BackColor = Color.Yellow
      ElseIf node.BackColor = Color.Yellow Then
        node.BackColor = Color.White
      End If
    Next
  End Sub

  ''' <summary>
  ''' Ctrl + Add: one point larger, up to 24, and the page is laid out again from the selected node.
  ''' </summary>
  Private Sub IncreaseFontSizeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    ' At 24 nothing changes and no repaging is done.
    If fontSize < 24 Then
      fontSize = fontSize + 1
      RepageAfterFontChange()
    End If
  End Sub

  ''' <summary>
  ''' Ctrl + Subtract: one point smaller, down to 6, and the page is laid out again.
  ''' </summary>
  Private Sub DecreaseFontSizeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    If fontSize > 6 Then
      fontSize = fontSize - 1
      RepageAfterFontChange()
    End If
  End Sub

  ''' <summary>
  ''' What the + and - keys do in frmEditor_KeyUp after a font change: rows are rebuilt from the
  ''' selected key so their heights match, and the same node is selected again.
  ''' </summary>
  Private Sub RepageAfterFontChange()
    ' The row height is updated even when there are no rows, so the next layout already uses it.
    headerHeight = getHeader()
    If xtv.Controls.Count = 0 OrElse xtv.SelectedNode Is Nothing Then Exit Sub
    Dim key As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
    pageMove = False
    NavigateList(1, Keys.PageDown, Math.Max(0, key))
    Dim index As Integer = xtv.ControlWithKey(key)
    ' The node may not be on the rebuilt page, in which case the selection is left as the reload
    ' set it.
    If index >= 0 AndAlso index < xtv.Controls.Count Then
      xtv.SelectedNode = CType(xtv.Controls(index), System.Windows.Forms.RichTextBox)
    End If
    ShowNodeDetail(Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' Index in gbx of the edit box that last had the focus (cb_Enter records it), or -1.
  ''' </summary>
  Private Function indexOfLastControlFocused() As Integer
    If lastFocusedEditBox Is Nothing OrElse gbx Is Nothing Then Return -1
    ' IndexOf gives -1 when the recorded box is no longer in gbx, for example after the panel was
    ' rebuilt.
    Return gbx.Controls.IndexOf(lastFocusedEditBox)
  End Function

End Class
