' Holds the main editor window's event logic: startup and shutdown, the find and clear-messages
' actions on the message grid, attribute renaming, expanding and collapsing tree rows, and wheel
' and focus handling for the tree. The tree xtv is made of RichTextBox rows (TalteNexTreeNode).
' Each row's linkedXmlKey indexes topList, the in-memory list of encoded lines for the current
' segment. A segment that is not in memory is reread either from the source file or from a swap
' file, as recorded in storage. Form1_Load builds the context menus and grid columns that later
' handlers index by position, so it must run before them.
Imports System.IO
Imports System.Text

Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' Context menu for tree rows. Form1_Load fills it with Copy, Cut, Paste and Copy Path, all
    ''' routed to TreeContextMenu_ItemClick, and assigns it to popupMenuStrip.
    ''' </summary>
    Dim ex As ContextMenuStrip
    Dim treeCopyItem As ToolStripMenuItem
    Dim ey As ToolStripMenuItem
    Dim ez As ToolStripMenuItem
    ''' <summary>
    ''' Text context menu built in Form1_Load. Its Copy, Cut and Paste items all go to
    ''' CutCopyPaste_Clicked.
    ''' </summary>
    Dim fb As ContextMenuStrip
    ''' <summary>
    ''' Set True by Tree_Leave when the row being left was highlighted LightSkyBlue or Yellow.
    ''' </summary>
    Dim ff As Boolean
    ''' <summary>
    ''' Taken from xtv.VisibleCount when the form loads.
    ''' </summary>
    Dim lastVisibleCount As Integer
    ''' <summary>
    ''' Scroll value computed by ToggleExpand_Click: the current position plus the selected row's
    ''' key, capped at vScroll.Maximum.
    ''' </summary>
    Dim vScrollPosition As Integer


    ''' <summary>
    ''' The tree row whose text and colouring RenameAttribute_Click last rewrote.
    ''' </summary>
    Dim renamedNodeRow As TalteNexTreeNode

    Dim spaceWidth As Integer

    ''' <summary>
    ''' Form bounds as "left,top,width,height", for example "120,80,703,504". The string is captured
    ''' in Form1_Load after the size is forced to 703x504 and is parsed back in Form1_Shown.
    ''' </summary>
    Private Shared eb As String
    ''' <summary>
    ''' WindowState stored as an integer in Form1_Load and cast back to FormWindowState in
    ''' Form1_Shown.
    ''' </summary>
    Private Shared ec As Integer
    Friend Shared textSearchXmlNodes As TalteNex.Form1.XmlNodes
    ''' <summary>
    ''' Courier New at fontSize, created as the last step of Form1_Load.
    ''' </summary>
    Friend Shared TalteNexTreeNodeFont As System.Drawing.Font

    ''' <summary>
    ''' Empties the message grid. A confirmation is asked only when validation results are showing,
    ''' meaning validateNodeCount is positive and the first row carries a Tag. Answering No leaves
    ''' the grid and the count untouched.
    ''' </summary>
    Private Sub ClearMessages_Click(sender As Object, e As EventArgs)
        If sender IsNot Nothing Then
            errorTrace = sender.ToString()
        End If
        If validateNodeCount > 0 AndAlso errorGrid.Rows.Count > 0 AndAlso errorGrid.Rows(0).Tag IsNot Nothing Then
            Dim result As DialogResult = MessageBox.Show("Validation messages will be cleared. OK to proceed?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If result = DialogResult.No Then
                Return
            End If
            ' Zeroing the count means later clears or finds do not ask again until another
            ' validation fills the grid.
            validateNodeCount = 0
        End If
        ClearErrorGrid()
        ' Puts the find button back to the plain Control colour, dropping any highlight it had.
        findStripButton.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    ''' <summary>
    ''' Opens SearchDlg and starts a text search whose hits go into the message grid. Nothing
    ''' happens while a search is running or when loadState is anything but 2. Any validation
    ''' results are cleared first, with the same Yes/No confirmation ClearMessages_Click uses.
    ''' </summary>
    Private Sub Find_Click(sender As Object, e As EventArgs)
        If sender IsNot Nothing Then
            errorTrace = sender.ToString()
        End If
        If searchInProgress Then
            Return
        End If
        If loadState <> 2 Then
            Return
        End If
        If Not IsRegistered Then
            ᢄ()
        End If
        Dim result As DialogResult
        If validateNodeCount > 0 AndAlso errorGrid.Rows.Count > 0 AndAlso errorGrid.Rows(0).Tag IsNot Nothing Then
            result = MessageBox.Show("Validation messages will be cleared. OK to proceed?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If result = System.Windows.Forms.DialogResult.No Then
                Return
            End If
        End If
        ' This reset runs whenever validation rows exist, including when no confirmation was
        ' needed because the first row had no Tag.
        If validateNodeCount > 0 AndAlso errorGrid.Rows.Count > 0 Then
            ResetErrorGrid()
        End If
        ' Defaults are set before the dialog. textSearchPathNumber -1 means the search is not
        ' limited to a path.
        findAll = False
        textSearchPathNumber = -1
        textReplaceString = String.Empty
        Dim searchDialog As New SearchDlg()
        Dim dialogResult As DialogResult = searchDialog.ShowDialog()
        If dialogResult = DialogResult.OK Then
            queryState = QueryStatus.INITIAL
            ' A path entered in the dialog must resolve through CompareTextSearchPath. A result of
            ' -1 aborts with a message, before the grid is touched.
            If Not String.IsNullOrEmpty(textSearchPath) Then
                textSearchPathNumber = CompareTextSearchPath()
                If textSearchPathNumber = -1 Then
                    MessageBox.Show("Unable to locate the specified path.", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    Return
                End If
            Else
                textSearchPathNumber = -1
            End If
            ' Items 2 and 3 of the grid menu are SaveAll and Clear, in the order Form1_Load added
            ' them. They are hidden while the grid holds search output.
            errorGrid.ContextMenuStrip.Items(2).Visible = False
            errorGrid.ContextMenuStrip.Items(3).Visible = False
            errorGrid.Rows.Clear()
            errorGrid.Columns(0).HeaderText = "Searching..."
            errorGrid.Columns(0).HeaderCell.ToolTipText = "Double-click to go to selected item."
            ' One blank placeholder row under the "Searching..." header.
            errorGrid.Rows.Add(New String() {""})
            ' Any running query or XPath evaluation is cancelled before the text search starts.
            CancelQueryOrXpath()
            Me.Cursor = Cursors.WaitCursor
            textSearchPosition = 0
            FindTexttoolStripButton.BackColor = Color.FromKnownColor(KnownColor.Control)
            ' The wait cursor covers only the time until StartSearch returns. textSearchPosition
            ' was reset to 0 just above.
            StartSearch(textSearchString, textSearchCase)
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Passes on to InsertXmlDeclaration only when the selected row's node type is exactly
    ''' "XmlDeclaration". Any other node shows a message.
    ''' </summary>
    Private Sub EditDeclaration_Click(sender As Object, e As EventArgs)
        If xtv.SelectedNode Is Nothing Then
            Return
        End If
        Dim key As Integer = DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        Dim nodeType As String = getnodeType(key)
        If nodeType <> "XmlDeclaration" Then
            MessageBox.Show("The selected node must be XmlDeclaration.")
            Return
        End If
        InsertXmlDeclaration()
    End Sub

    ''' <summary>
    ''' Fills list with the encoded lines of one segment and returns how many were loaded. An empty
    ''' storage(segment, 0) means the segment has no swap file and is read from xmlfile. Its byte
    ''' range runs from storage(segment, 1) to the next segment's start, and its lines from
    ''' storage(segment, 2) to storage(segment, 3). For example, segment 1 with storage(1, 1)=4000
    ''' and storage(2, 1)=9000 reads bytes 4000 to 9000. A non-empty name reloads that swap file
    ''' instead.
    ''' </summary>
    Private Function LoadSegmentList(ByRef list As ListBox, segment As Integer) As Integer
        Dim fileName As String = storage(segment, 0)
        Dim startPosition As Long = 0
        Dim endPosition As Long = 0
        Dim count As Integer = 0
        If String.IsNullOrEmpty(fileName) Then
            startPosition = Convert.ToInt64(storage(segment, 1))
            ' The last segment has no following start, so its end position equals its start
            ' position.
            If segment < segmentCount Then
                endPosition = Convert.ToInt64(storage(segment + 1, 1))
            Else
                endPosition = startPosition
            End If
            Dim startLine As Integer = Convert.ToInt32(storage(segment, 2))
            Dim endLine As Integer = Convert.ToInt32(storage(segment, 3))
            ' A placeholder "xx" is added before reading and removed only when count is positive.
            ' When nothing loads, the list is left holding just "xx".
            list.Items.Add("xx")
            ' Only segment 0, only when more segments follow, and only under UTF-16
            ' (Encoding.Unicode), gets its end position moved out by one.
            If segment = 0 AndAlso segment < segmentCount AndAlso enc Is Encoding.Unicode Then
                endPosition += 1
            End If
            errorTrace = "LoadTempList "
            Using stream As New FileStream(xmlfile, FileMode.Open, FileAccess.Read)
                count = sourceTreeReader.LoadBufferFromSource(enc, stream, list, startPosition, endPosition, startLine, endLine)
                stream.Close()
                stream.Dispose()
            End Using
            If count > 0 Then
                list.Items.RemoveAt(0)
            End If
        Else
            count = ReloadSegmentSwapFile(fileName, list)
        End If
        Return count
    End Function

    ''' <summary>
    ''' Rewrites the EndElement line for one key in the last segment (index segmentCount), replacing
    ''' oldText with newText, and writes the segment back to its swap file. It returns False when
    ''' the segment loads empty or no matching line exists, and True otherwise.
    ''' </summary>
    Private Function ReplaceInLastSegment(key As Integer, oldText As String, newText As String) As Boolean
        Dim result As Boolean = True
        Dim segment As Integer = segmentCount
        Dim fileName As String = storage(segment, 0)
        Dim list As New ListBox()
        Dim count As Integer = LoadSegmentList(list, segment)
        If count <= 0 Then
            Return False
        End If
        Dim index As Integer = list.Items.Count - 1
        ' For key 57 the marker is "&v=57&". The search runs from the bottom of the list up, so
        ' the last EndElement line carrying that key wins.
        Dim keyText As String = "&v=" & key.ToString() & "&"
        Do While index >= 0
            If list.Items(index).ToString().Contains(keyText) AndAlso list.Items(index).ToString().Contains("&nodetype=EndElement&") Then
                Exit Do
            End If
            index -= 1
        Loop
        If index < 0 Then
            Return False
        End If
        Dim line As String = list.Items(index).ToString()
        ' String.Replace changes every occurrence of oldText in that line, not only the first.
        line = line.Replace(oldText, newText)
        list.Items(index) = line
        ' currentSegment points at the target segment only for the WriteTempFile call and is
        ' restored right after it.
        Dim savedSegment As Integer = currentSegment
        ' A segment that was still read from the source file gets a swap file name from
        ' SwapFileName, so the edit is written out to a swap file either way.
        If String.IsNullOrEmpty(fileName) Then
            fileName = SwapFileName(segment)
        End If
        currentSegment = segment
        WriteTempFile(fileName, 0, list)
        currentSegment = savedSegment
        Return result
    End Function

    ''' <summary>
    ''' Renames the attribute whose box has focus in gbx. The box's Tag looks like "Attribute:name",
    ''' and the new name comes from an input box. The topList line at index gbx.Tag is edited as
    ''' text, after which the tree row's text and colouring are rebuilt and DataIsDirty is set.
    ''' </summary>
    Private Sub RenameAttribute_Click(sender As Object, e As EventArgs)
        If sender IsNot Nothing Then
            errorTrace = sender.ToString()
        End If
        If getnodeType(DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey) = "XmlDeclaration" Then
            Return
        End If
        Dim i As Integer = 0
        Do While i < gbx.Controls.Count
            If gbx.Controls(i).Focused AndAlso gbx.Controls(i).Tag.ToString().StartsWith("Attribute") Then
                Try
                    Dim box As RichTextBox = DirectCast(gbx.Controls(i), RichTextBox)
                    ' The old name is the text after the first ':' in the Tag. For example,
                    ' "Attribute:id" gives "id".
                    Dim oldName As String = box.Tag.ToString().Substring(box.Tag.ToString().IndexOf(":") + 1)
                    Dim newName As String = ShowInputBox("New name:", "", oldName, 300, xtv.SelectedNode.Bounds.Bottom)
                    ' An empty answer, or a name equal to the old one once spaces are trimmed,
                    ' ends the loop with no change.
                    If String.IsNullOrEmpty(newName) OrElse oldName.Trim() = newName.Trim() Then
                        Exit Do
                    End If
                    ' The new name is checked by using it as an element name inside a small
                    ' fragment. A name that does not parse ends the loop.
                    Dim testXml As String = "<root><" & newName & "/></root>"
                    If Not IsValidFragment(testXml, False) Then
                        Exit Do
                    End If
                    Dim listIndex As Integer = DirectCast(gbx.Tag, Integer)
                    Dim line As String = topList.Items(listIndex).ToString()
                    Dim attributeText As String = String.Empty
                    ' The attribute text starts at the first "old=" in the line. If there is none,
                    ' it starts at the first "old " instead. If neither is found, nothing is
                    ' renamed.
                    If line.IndexOf(oldName & "=") >= 0 Then
                        attributeText = line.Substring(line.IndexOf(oldName & "="))
                    ElseIf line.IndexOf(oldName & " ") >= 0 Then
                        attributeText = line.Substring(line.IndexOf(oldName & " "))
                    End If
                    If String.IsNullOrEmpty(attributeText) Then
                        Exit Do
                    End If
                    Dim nextText As String = String.Empty
                    ' The text that follows this attribute sets where its text is cut off. If the
                    ' control two places on is another attribute, that text is the next control's
                    ' text minus its first two characters. If it is a Text box, it is that box's
                    ' text with entities contracted.
                    If gbx.Controls.Count > i + 2 Then
                        If gbx.Controls(i + 2).Tag.ToString().StartsWith("Attribute") Then
                            nextText = gbx.Controls(i + 1).Text.Substring(2).Trim()
                        ElseIf gbx.Controls(i + 2).Tag.ToString().StartsWith("Text") Then
                            nextText = gbx.Controls(i + 2).Text
                            nextText = ContractEntities(nextText)
                        End If
                    End If
                    Dim cutIndex As Integer
                    ' When the following text is not found, the cut falls back to the first '>'.
                    ' With no following text, the cut is made at "/>" or else at '>'.
                    If Not String.IsNullOrEmpty(nextText) Then
                        cutIndex = attributeText.IndexOf(nextText)
                        If cutIndex = -1 Then
                            cutIndex = attributeText.IndexOf(">")
                        End If
                        attributeText = attributeText.Substring(0, cutIndex)
                    ElseIf attributeText.Contains("/>") Then
                        attributeText = attributeText.Substring(0, attributeText.IndexOf("/>"))
                    ElseIf attributeText.Contains(">") Then
                        attributeText = attributeText.Substring(0, attributeText.IndexOf(">"))
                    End If
                    ' Only the name part changes. For example, 'id="5" ' renamed to key becomes
                    ' 'key="5" ', with the rest kept from just after the old name.
                    Dim newAttributeText As String = newName.Trim() & attributeText.Substring(attributeText.IndexOf(oldName) + oldName.Length)
                    line = line.Replace(attributeText, newAttributeText)
                    topList.Items(listIndex) = line
                    ' If ShortenXml returns an empty string, the node text falls back to the plain getnodeValue
                    ' result.
                    Dim nodeText As String = getnodeValue(listIndex)
                    nodeText = ShortenXml(nodeText, listIndex)
                    If nodeText = String.Empty Then
                        nodeText = getnodeValue(listIndex)
                    End If
                    ' The tree row linked to listIndex gets the shortened node text and fresh
                    ' syntax colouring.
                    renamedNodeRow = CType(xtv.Controls(GetTreeViewIndexForLinkedNode(listIndex)), TalteNexTreeNode)
                    renamedNodeRow.Text = nodeText
                    ColorSyntax(listIndex, renamedNodeRow)
                    DataIsDirty = True
                    ShowNodeDetail(Nothing, Nothing)
                Catch exc As IndexOutOfRangeException
                    ShowMessage(exc.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Catch exc As ArgumentOutOfRangeException
                    ShowMessage(exc.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Catch exc As NullReferenceException
                    ShowMessage(exc.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Catch exc As KeyNotFoundException
                    ShowMessage(exc.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                End Try
            End If
            i += 1
        Loop
    End Sub

    ' Kept out of the build: nothing hooks or calls it, and the action it runs exists nowhere.
#If False Then
    Private Sub RunAction_Click(sender As Object, e As EventArgs)
        If sender IsNot Nothing Then
            errorTrace = sender.ToString()
        End If
        Try
            ᢚ()
        Catch exc As IndexOutOfRangeException
            ShowMessage(exc.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Catch exc As ArgumentOutOfRangeException
            ShowMessage(exc.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Catch exc As NullReferenceException
            ShowMessage(exc.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Catch exc As KeyNotFoundException
            ShowMessage(exc.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End Try
    End Sub
#End If

    ''' <summary>
    ''' Sets up the window. The first part is guarded by a Try: it handles licence and trial state,
    ''' folder permissions, a forced 703x504 size, history settings, and, for unregistered use, the
    ''' optional intro. In the intro, Ignore shows FormExit and exits. The menus, grid, tree and
    ''' scroll bars are then built whether or not that block threw.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs)
        If Debugger.IsAttached OrElse NativeMethods.unmanagedDebuggerPresent() Then
            Application.Exit()
        End If
        Dim trialForm As FormTrial
        Dim introForm As Intro
        Dim introResult As DialogResult
        Dim exitForm As FormExit
        Dim textCopyItem, textCutItem, textPasteItem, gridCopyItem, gridGoToItem, gridSaveItem, gridClearItem As ToolStripMenuItem
        Dim gridMenu As ContextMenuStrip
        Try
            AddHandler Me.Resize, AddressOf frmEditor_Resize
            DateFromEncoded()
            ' A stored licence counts only when its key validates again.
            Load_CU_License_Settings()
            If IsTrialExpired(False) Then
                IsTrialOver = True
            End If
            SetFolderPermission(licenseFolder)
            SetFolderPermission(licenseFolder & "\GarnolorTemp")
            SetFolderPermission(LocalAppDataFolder)
            ' An expired trial without registration shows FormTrial and caps both file size limits
            ' at 500000.
            If IsTrialOver AndAlso Not IsRegistered Then
                trialForm = New FormTrial()
                trialForm.ShowDialog()
                MAXBIGFILESIZE = 500000
                MAXFILESIZE = 500000
            End If
            Size = New Size(703, 504)
            ' Bounds and window state are captured right after the forced size and before
            ' ReadHistorySettings, for Form1_Shown to reapply.
            eb = Me.Bounds.Left.ToString() & "," & Me.Bounds.Top.ToString() & "," & Me.Bounds.Width.ToString() & "," & Me.Bounds.Height.ToString()
            ec = CInt(WindowState)
            ReadHistorySettings()
            If Not IsRegistered Then
                GetWindowsVersion()
                If showIntro Then
                    introForm = New Intro()
                    introResult = introForm.ShowDialog()
                    If introResult = DialogResult.Ignore Then
                        exitForm = New FormExit()
                        exitForm.ShowDialog()
                        Application.Exit()
                        Return
                    End If
                End If
            End If
        Catch exc As Exception
            ' A missing tempFolder gets its own message naming the folder. Other failures show
            ' only the exception text.
            If Not Directory.Exists(tempFolder) Then
                MessageBox.Show("Unable to create required temporary folder: " & tempFolder & Environment.NewLine & exc.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show(exc.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
        XpathItems = New ListBox()
        PopulateMRU()
        statusStrip1.CanOverflow = True
        StartPosition = FormStartPosition.CenterScreen
        treeCopyItem = New ToolStripMenuItem("Copy", Nothing, New EventHandler(AddressOf TreeContextMenu_ItemClick))
        ey = New ToolStripMenuItem("Cut", Nothing, New EventHandler(AddressOf TreeContextMenu_ItemClick))
        ez = New ToolStripMenuItem("Paste", Nothing, New EventHandler(AddressOf TreeContextMenu_ItemClick))
        fa = New ToolStripMenuItem("Copy Path", Nothing, New EventHandler(AddressOf TreeContextMenu_ItemClick))
        ex = New ContextMenuStrip()
        ' The order of items is Copy, Cut, Paste, Copy Path, all handled by
        ' TreeContextMenu_ItemClick.
        ex.Items.Add(treeCopyItem)
        ex.Items.Add(ey)
        ex.Items.Add(ez)
        ex.Items.Add(fa)
        ' The tree rows (AddNewNode) take their context menu from popupMenuStrip.
        popupMenuStrip = ex
        AddHandler ex.Opening, AddressOf TreeContextMenu_Opening
        textCopyItem = New ToolStripMenuItem("Copy", Nothing, New EventHandler(AddressOf CutCopyPaste_Clicked))
        textCutItem = New ToolStripMenuItem("Cut", Nothing, New EventHandler(AddressOf CutCopyPaste_Clicked))
        textPasteItem = New ToolStripMenuItem("Paste", Nothing, New EventHandler(AddressOf CutCopyPaste_Clicked))
        fb = New ContextMenuStrip()
        fb.Items.Add(textCopyItem)
        fb.Items.Add(textCutItem)
        fb.Items.Add(textPasteItem)
        SetMenuState(True)
        errorGrid.Width = Me.Width
        ' A second, hidden column is added. The grid starts with two blank rows under the
        ' "Messages" header.
        errorGrid.Columns.Add("", "")
        errorGrid.Columns(1).Visible = False
        errorGrid.Rows.Add(New String() {""})
        errorGrid.Rows.Add(New String() {""})
        AddHandler splitContainer1.Panel1.Resize, AddressOf ResetSmallChange
        gridCopyItem = New ToolStripMenuItem("Copy", Nothing, New EventHandler(AddressOf ErrorGridContextMenu_ItemClick))
        gridGoToItem = New ToolStripMenuItem("Go To", Nothing, New EventHandler(AddressOf ErrorGridContextMenu_ItemClick))
        gridSaveItem = New ToolStripMenuItem("SaveAll", Nothing, New EventHandler(AddressOf ErrorGridContextMenu_ItemClick))
        gridClearItem = New ToolStripMenuItem("Clear", Nothing, New EventHandler(AddressOf ErrorGridContextMenu_ItemClick))
        ' The order here fixes the indices other handlers use: 0 Copy, 1 Go To, 2 SaveAll, 3
        ' Clear. Find_Click hides items 2 and 3 by index.
        gridMenu = New ContextMenuStrip()
        gridMenu.Items.Add(gridCopyItem)
        gridMenu.Items.Add(gridGoToItem)
        gridMenu.Items.Add(gridSaveItem)
        gridMenu.Items.Add(gridClearItem)
        errorGrid.ContextMenuStrip = gridMenu
        errorGrid.Columns(0).HeaderText = "Messages"
        gridCopyItem.ToolTipText = "Copy selected item to the clipboard."
        gridGoToItem.ToolTipText = "Go to the selected item."
        gridSaveItem.ToolTipText = "Save all messages to a file"
        gridClearItem.ToolTipText = "Clear all items."
        ' The tree height follows the splitter distance, and the wheel handler is attached to the
        ' tree.
        xtv.Height = splitContainer5.SplitterDistance
        xtv.TabIndex = 0
        AddHandler xtv.MouseWheel, AddressOf Tree_MouseWheel
        lastVisibleCount = xtv.VisibleCount
        ' vScroll starts with a Maximum of 0 and hScroll with 10.
        vScroll.Maximum = 0
        hScroll.Maximum = 10
        spaceWidth = GetSpaceWidth()
        textSearchXmlNodes.Text = True
        TalteNexTreeNodeFont = New Font("Courier New", fontSize, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Reapplies the bounds and window state saved in Form1_Load, sets the title to the trial text,
    ''' and then either opens xmlfile, when it is set, or puts focus on the recent-files box.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs)
        ' Application.Exit in Form1_Load (the intro closed early, FormExit) has already closed the
        ' window; Mono raises Shown on it all the same.
        If IsDisposed Then Return
        If Debugger.IsAttached OrElse NativeMethods.unmanagedDebuggerPresent() Then
            Return
        End If
        Try
            If eb.Contains(",") Then
                ' Bounds are applied only when the string splits into exactly four parts. Each
                ' part is parsed on its own, so "120,x,703,504" sets Left, Width and Height and
                ' leaves Top alone.
                Dim parts As String() = eb.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 4 Then
                    Dim value As Integer = 0
                    If Integer.TryParse(parts(0), value) Then
                        Me.Left = value
                    End If
                    If Integer.TryParse(parts(1), value) Then
                        Me.Top = value
                    End If
                    If Integer.TryParse(parts(2), value) Then
                        Me.Width = value
                    End If
                    If Integer.TryParse(parts(3), value) Then
                        Me.Height = value
                    End If
                End If
                ' The window state is restored whenever the string contains a comma, even when the
                ' part count was not four. Any exception in this block is ignored.
                WindowState = CType(ec, FormWindowState)
            End If
        Catch
        End Try
        ' Mono laid the strip out before its buttons had their image sizes, and left the later ones
        ' with the bounds of the overflow drop-down, under New and Open.
        toolStrip1.PerformLayout()
        ' Both titles carry the trial notice. The wording depends only on IsTrialOver.
        If Not IsTrialOver Then
            Me.Text = Application.ProductName & " " & Application.ProductVersion & "     " & maxTrialDays.ToString() & " Day Trial: for evaluation use only. "
        Else
            Me.Text = Application.ProductName & " " & Application.ProductVersion & " " & maxTrialDays.ToString() & " Day Trial period has expired. Features are limited."
        End If
        ' Opening a preset file also records it as the previous file and as the recent directory.
        ' A SecurityException only leaves recentDirectory as it was.
        If xmlfile <> String.Empty Then
            previousXmlFile = xmlfile
            Try
                recentDirectory = New FileInfo(xmlfile).DirectoryName
            Catch securityError As System.Security.SecurityException
            End Try
            OpenFile()
            Return
        End If
        ' With no rows in the tree, focus goes to the recent-files box with the caret at the start
        ' and nothing selected.
        If xtv.Controls.Count = 0 Then
            recentFilesCombo.Focus()
            recentFilesCombo.SelectionStart = 0
            recentFilesCombo.SelectionLength = 0
        End If
    End Sub

    ''' <summary>
    ''' Help > License: the licence key entry form. A licence it registers shows in the title.
    ''' </summary>
    Private Sub Register_Click(sender As Object, e As EventArgs)
        Using regDialog As New RegForm()
            regDialog.ShowDialog(Me)
        End Using
        ' UpdateCU runs whatever the dialog returned.
        UpdateCU()
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs)
        Try
            ' The save prompt appears only when there are unsaved edits and a source has been
            ' read. Yes saves, No closes without saving, and Cancel stops the close and returns
            ' before the checks below.
            If DataIsDirty AndAlso sourceRead Then
                Dim result As DialogResult = MessageBox.Show("The text has changed in " & xmlfile & ". Save changes?", messageBoxCaption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                If result = DialogResult.Yes Then
                    ' Saving goes through Save_Xml_File whether or not the tree is visible.
                    If xtv.Visible Then
                        Save_Xml_File(Nothing, Nothing)
                    Else
                        Save_Xml_File(Nothing, Nothing)
                    End If
                ElseIf result = DialogResult.Cancel Then
                    e.Cancel = True
                    Return
                End If
            End If
            ' SaveConfiguration runs even when the close is cancelled here. Exceptions are swallowed, so the close
            ' proceeds unless e.Cancel was already set.
            If Not IsCloseTraversable() Then
                e.Cancel = True
            End If
            SaveConfiguration()
        Catch exc As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows message in a small modeless window, processes pending messages once so the window
    ''' paints, and then blocks the calling thread for 10 seconds before closing it. The UI does not
    ''' respond during that wait.
    ''' </summary>
    Private Sub ShowTimedMessage(message As String)
        Dim messageForm As New Form()
        messageForm.ControlBox = False
        messageForm.Text = "TalteNex"
        messageForm.Width = 500
        Dim box As New TextBox()
        messageForm.Controls.Add(box)
        box.ReadOnly = True
        box.Multiline = True
        box.MaxLength = 500
        box.Height = 100
        box.Width = 450
        box.Top = 100
        box.Left = 25
        box.Font = New Font("Tahoma", 10.0F, FontStyle.Bold)
        box.Text = message
        box.Select(0, 0)
        messageForm.Show()
        Application.DoEvents()
        System.Threading.Thread.Sleep(10000)
        messageForm.Close()
    End Sub

    ''' <summary>
    ''' Reads ProductName from the registry key for the Windows NT current version. Any failure
    ''' leaves WindowsVersion as it was, and an opened key is always closed in Finally.
    ''' </summary>
    Private Function GetWindowsVersion() As String
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Try
            Try
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion", False)
                WindowsVersion = DirectCast(key.GetValue("ProductName"), String)
            Catch exc As Exception
            End Try
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try
        Return WindowsVersion
    End Function

    ''' <summary>
    ''' Returns xtv.Controls.Count, never -1, when control is not among xtv.Controls.
    ''' </summary>
    Private Function IndexOfControl(control As Object) As Integer
        Dim index As Integer = -1
        index = 0
        Do While index < xtv.Controls.Count
            If xtv.Controls(index) Is control Then
                Exit Do
            End If
            index += 1
        Loop
        Return index
    End Function

    Private Sub ToggleExpand_Click(sender As Object, e As EventArgs)
        If Not sourceRead Then
            Return
        End If
        ' A sender that is not in xtv.Controls yields xtv.Controls.Count, not -1. The cast below
        ' then throws inside the Try, which sets key to -1 and ends the handler.
        Dim index As Integer = IndexOfControl(sender)
        If index < 0 Then
            Return
        End If
        ' The wait cursor is used only for large lists. With bufferSize 1000, that means more than
        ' 2000 lines.
        If topList.Items.Count > bufferSize * 2 Then
            Me.Cursor = Cursors.WaitCursor
        End If
        Dim key As Integer = 0
        Try
            ' The key is read according to the sender's runtime type name. A sender of any other
            ' type leaves key at 0.
            If sender.GetType().Name = "ExpandButton" Then
                key = DirectCast(xtv.Controls(index), ExpandButton).linkedXmlKey
            ElseIf sender.GetType().Name = "TalteNexTreeNode" Then
                key = DirectCast(xtv.Controls(index), TalteNexTreeNode).linkedXmlKey
            End If
        Catch exc As Exception
            key = -1
        End Try
        If key < 0 OrElse key >= topList.Items.Count Then
            Me.Cursor = Cursors.Default
            Return
        End If
        ' An expanded node is collapsed here. If it is the document element in segment 0,
        ' shownRowKeys is reset to that key alone and its line gets "ets=<segmentCount>&" appended
        ' once. For example, with segmentCount 3 it gets "ets=3&". Lines already containing
        ' "&ets=" are left alone.
        If ExpandedState(key) Then
            If key = docElemTreeNode.linkedXmlKey AndAlso currentSegment = 0 Then
                fl = False
                shownRowKeys.Items.Clear()
                shownRowKeys.Items.Add(key)
                Dim line As String = topList.Items(key).ToString()
                If Not line.Contains("&ets=") Then
                    line = line & "ets=" & segmentCount.ToString() & "&"
                    topList.Items(key) = line
                End If
            End If
            eo = False
            eo = SetEndTagState(key, False)
            ' ep ends up False only when SetEndTagState returned True, the node count is 1, there
            ' is more than one segment, and DEChildCount is 1. In every other case it is True.
            If eo AndAlso getNodeCount(key) = 1 AndAlso segmentCount > 0 AndAlso DEChildCount = 1 Then
                ep = False
            Else
                ep = True
            End If
            SetExpandedState(key, False)
            ' collapsedKey holds the collapsed key only while NavigateList runs and is -1 at all other times.
            collapsedKey = key
            atTopListEnd = False
            NavigateList(1, Keys.Next, key)
            collapsedKey = -1
        Else
            ' A collapsed node is expanded here. Its segment is loaded first, the state flags are
            ' set, row 0 is selected, the segment swap files are written, and the view is redrawn
            ' from the current top row's key.
            If key = docElemTreeNode.linkedXmlKey AndAlso currentSegment = 0 Then
                fl = True
            End If
            EnsureSegmentLoaded(GetSegment(key))
            SetExpandedState(key, True)
            eo = False
            SetEndTagState(key, True)
            eo = True
            ep = False
            collapsedKey = -1
            xtv.SelectedNode = DirectCast(xtv.Controls(0), RichTextBox)
            WriteSegmentSwapFiles(2, topList)
            atTopListEnd = False
            NavigateList(1, Keys.Next, DirectCast(xtv.TopNode, TalteNexTreeNode).linkedXmlKey)
        End If
        ' The toggled node is reselected if it is still shown. Otherwise row 0 is selected.
        index = GetTreeViewIndexForLinkedNode(key)
        If index >= 0 And index < xtv.Controls.Count Then
            xtv.SelectedNode = DirectCast(xtv.Controls(index), RichTextBox)
        Else
            xtv.SelectedNode = DirectCast(xtv.Controls(0), RichTextBox)
        End If
        ShowNodeDetail(Nothing, Nothing)
        ' For example, position 500 and selected key 12 give 512, which is capped to a
        ' vScroll.Maximum of 510.
        vScrollPosition = getCurrentPosition() + If(xtv.SelectedNode Is Nothing, 0, DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
        If vScrollPosition > vScroll.Maximum Then
            vScrollPosition = vScroll.Maximum
        End If
        vScroll.Value = vScrollPosition
        ShowNodeCountInfo()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Each time the Edit menu opens, KeyPreview is turned on and Ctrl+C, Ctrl+V and Ctrl+X are
    ''' assigned to Copy, Paste and Cut.
    ''' </summary>
    Private Sub EditMenu_Opened(sender As Object, e As EventArgs)
        KeyPreview = True
        Edit_Copy.ShortcutKeys = Keys.C Or Keys.Control
        Edit_Paste.ShortcutKeys = Keys.V Or Keys.Control
        Edit_Cut.ShortcutKeys = Keys.X Or Keys.Control
    End Sub

    ''' <summary>
    ''' The selected row turns Cornsilk while the tree has focus.
    ''' </summary>
    Private Sub Tree_Enter(sender As Object, e As EventArgs)
        If xtv.SelectedNode IsNot Nothing Then
            xtv.SelectedNode.BackColor = Color.Cornsilk
        End If
    End Sub

    ''' <summary>
    ''' A wheel notch of 120 or more scrolls. Downward, unless at the list end, it moves three rows
    ''' below the top row and navigates forward from there. Upward, unless at the list start, it
    ''' moves three rows above the bottom row and navigates back. Smaller deltas change nothing
    ''' except the reselection and detail refresh at the end.
    ''' </summary>
    Private Sub Tree_MouseWheel(sender As Object, e As MouseEventArgs)
        If xtv.Controls.Count = 0 Then
            Return
        End If
        Dim key As Integer = DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        Dim index As Integer = 0
        If e.Delta <= -120 Then
            If atTopListEnd Then
                Return
            End If
            xtv.SelectedNode = xtv.TopNode
            For i As Integer = 0 To 2
                xtv.SelectedNode = xtv.SelectedNodeNextNode
            Next
            NavigateList(1, Keys.Next, DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
        ElseIf e.Delta >= 120 Then
            If atTopListStart Then
                Return
            End If
            ' Scrolling up stops once the top node of segment 0 is the node returned by GetTopListStart().
            If currentSegment = 0 AndAlso DirectCast(xtv.TopNode, TalteNexTreeNode).linkedXmlKey = GetTopListStart() Then
                Return
            End If
            xtv.SelectedNode = xtv.BottomNode
            For i As Integer = 0 To 2
                xtv.SelectedNode = xtv.SelectedNodePrevNode
            Next
            NavigateList(2, Keys.Prior, DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
        End If
        ' The row that was selected before scrolling is reselected only when it is still shown at
        ' an index above 0.
        index = GetTreeViewIndexForLinkedNode(key)
        If index > 0 Then
            xtv.SelectedNode = DirectCast(xtv.Controls(index), TalteNexTreeNode)
        End If
        ShowNodeDetail(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' On leaving the tree, the selected row stays Yellow when it matches either of the two
    ''' key/segment pairs tested below, and turns White otherwise.
    ''' </summary>
    Private Sub Tree_Leave(sender As Object, e As EventArgs)
        If xtv.SelectedNode Is Nothing Then
            Return
        End If
        ' ff records that the row had a highlight before this recolouring.
        If xtv.SelectedNode.BackColor = Color.LightSkyBlue OrElse xtv.SelectedNode.BackColor = Color.Yellow Then
            ff = True
        End If
        If DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = eh AndAlso currentSegment = ej Then
            xtv.SelectedNode.BackColor = Color.Yellow
            Return
        End If
        If DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = ei AndAlso currentSegment = rangeEndSegment Then
            xtv.SelectedNode.BackColor = Color.Yellow
            Return
        End If
        If xtv.SelectedNode IsNot Nothing Then
            xtv.SelectedNode.BackColor = Color.White
        End If
    End Sub

    Private Sub Tree_SelectionChanged(sender As Object, e As EventArgs)
        ' Under Mono the first click after a dialog reaches the row before its focus does.
        DirectCast(sender, Control).Focus()
        ' The colouring here applies to whatever xtv.SelectedNode is before it is reread from the
        ' focused control.
        If DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = eh AndAlso currentSegment = ej Then
            xtv.SelectedNode.BackColor = Color.Yellow
        ElseIf DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = ei AndAlso currentSegment = rangeEndSegment Then
            xtv.SelectedNode.BackColor = Color.Yellow
        Else
            xtv.SelectedNode.BackColor = Color.White
        End If
        xtv.SelectedNode = DirectCast(xtv.FocusedControl(), RichTextBox)
        ShowNodeCountInfo()
        ShowNodeDetail(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A double-click on a row takes the same path as its expand button, with the row itself as the
    ''' sender.
    ''' </summary>
    Private Sub Node_DoubleClick(sender As Object, e As EventArgs)
        ToggleExpand_Click(sender, e)
    End Sub

End Class
