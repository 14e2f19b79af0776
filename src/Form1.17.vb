' Ends a text search or replace on the UI thread and moves the tree view to the match or restores
' it. FinalizeTextSearch handles, in order, a cancel, the trial cutoff, no match, a query error, a
' find-all count and a single match. For a single match it lists the match in errorGrid, selects
' and scrolls to it, and for a replace asks through ReplaceDlg. It then runs StartSearch again or
' calls itself for Replace All. The state it shares with its helpers is lastMatchKey,
' lastMatchKeyOffset, replaceStartIndex and currentSegment. BackgroundWorkerDone restores the
' window after a background tool, and TextFind and targetPosition match search bytes against a
' stream or buffer.
Imports System.ComponentModel
Imports System.Xml

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private toolStrip1 As System.Windows.Forms.ToolStrip
    ''' <summary>
    ''' Segment that the trial-cutoff and not-found exits reload when the search has left the view
    ''' on a different segment.
    ''' </summary>
    Private searchStartSegment As Integer
    ''' <summary>
    ''' Character index in the matched node's value where replaceText starts looking. It is reset to
    ''' 0 whenever the match moves to another key, and set just past the replaced occurrence after a
    ''' single replacement.
    ''' </summary>
    Private replaceStartIndex As Integer
    ''' <summary>
    ''' Counts replacements made here. When it is above zero, the find-all summary reports
    ''' replacements instead of matches.
    ''' </summary>
    Private replaceAllCount As Integer
    ''' <summary>
    ''' Set by Replace All, or by a find-all started while textReplace is on. While it is true, the
    ''' per-match edit of the visible row text is skipped, and so is the summary message.
    ''' </summary>
    Private replaceAll As Boolean
    ''' <summary>
    ''' Read-only FormText window that scrollToTextMatch opens when the match lies beyond the
    ''' visible width of the row.
    ''' </summary>
    Private textEditor As System.Windows.Forms.Form
    ''' <summary>
    ''' Written by selectControl: True when the key had a row on screen at the time of the call.
    ''' </summary>
    Private alreadySelectedControl As Boolean
    ''' <summary>
    ''' Row whose displayed text is edited in place right after a single replacement.
    ''' </summary>
    Private currentNode As TalteNexTreeNode
    Private trialDialog As IndexDialog
    Private resultList As List(Of SearchResults)
    ' The open document's file, node count and encoding while Remove Illegal XML Characters or Convert DateTime
    ' works on another file through xmlfile; BackgroundWorkerDone puts them back.
    Private toolOpenDocument As String = String.Empty
    Private toolNodeCount As Long
    Private toolEncoding As System.Text.Encoding

#Region "finaljob"
    ''' <summary>
    ''' Called once the query has moved on. Each early exit re-enables the menus and tool strips,
    ''' which the search had disabled. The Replace All choice re-enters this method with findAll
    ''' set, so one call can run both the single-match and the find-all branch.
    ''' </summary>
    Private Sub FinalizeTextSearch(ByVal lastKey As Long)
        ' Worker threads re-invoke this method on the UI thread. If the form can no longer be
        ' invoked, the InvalidOperationException is dropped and nothing is updated.
        If Me.InvokeRequired Then
            Dim d As New PositionDelegate(AddressOf FinalizeTextSearch)
            Try
                Me.Invoke(d, New Object() {lastKey})
            Catch ex As InvalidOperationException

            End Try
        Else
            Me.UseWaitCursor = False
            ' A find-all sets the indicator green only after its counting has finished.
            If Not findAll Then
                statusStrip1.Items("LoadingIndicator").BackColor = Color.LimeGreen
            End If
            ' Never reassigned here, so the find-all and replace repositioning always works
            ' relative to the first row, key 0.
            Dim startSegment As Integer = 0
            Me.findStripButton.BackColor = Color.FromKnownColor(KnownColor.Control)
            Me.FindTexttoolStripButton.BackColor = Color.FromKnownColor(KnownColor.Control)
            errorTrace = "Begin FinalizeTextSearch"
            Try
                ' Cancel path: clears the search position so the next search starts fresh.
                If queryState = QueryStatus.CANCEL Then
                    If textReplace Then
                        ' A replace may already have edited the row text in place, so the row is
                        ' rebuilt from the stored node value.
                        Dim oldKey As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
                        CType(xtv.SelectedNode, TalteNexTreeNode).Text = ShortenXml(getnodeValue(oldKey), oldKey)
                    End If
                    statusStrip1.Items("LoadingIndicator").BackColor = Color.LimeGreen
                    textSearchPosition = -1
                    lastMatchKey = -1
                    ShowMessage("Search Cancelled.", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    queryState = QueryStatus.INITIAL
                    errorGrid.Columns(0).HeaderText = "Messages"
                    menuStrip1.Enabled = True
                    toolStrip1.Enabled = True
                    recentFilesCombo.Enabled = True
                    FileMenuItem.Enabled = True
                    EditMenuItem.Enabled = True
                    nextPathtoolStripButton.Enabled = True
                    CancelQueryOrXpath()
                    Exit Sub
                End If
                If Not findAll Then
                    ' NextMatch may move lastMatchKey. A match in a different node means the
                    ' replace must start at the beginning of that node's value.
                    Dim previousLastMatchKey As Integer = lastMatchKey
                    textQuery.NextMatch(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
                    textSearchResult = textQuery.MatchValue
                    If textReplace AndAlso Not replaceAll AndAlso lastMatchKey <> previousLastMatchKey Then
                        replaceStartIndex = 0
                    End If
                    ' Trial cutoff: with a fraction of 0.25 and 1000 nodes, the search stops once
                    ' NodeCount reaches 250, and the message says 25 percent.
                    If Not IsRegistered AndAlso (textQuery.NodeCount >= totalNodeCount * maxTrialValidationFraction) Then
                        MessageBox.Show(" Trial version searches only the first " & CInt(Fix(maxTrialValidationFraction * 100)).ToString & " percent of the XML file.")
                        menuStrip1.Enabled = True
                        toolStrip1.Enabled = True
                        recentFilesCombo.Enabled = True
                        FileMenuItem.Enabled = True
                        EditMenuItem.Enabled = True
                        nextPathtoolStripButton.Enabled = True
                        If currentSegment <> searchStartSegment Then
                            EnsureSegmentLoaded(searchStartSegment)
                        End If
                        If errorGrid.Rows.Count > 0 Then
                            errorGrid.Columns(0).HeaderText = Convert.ToString(errorGrid.Rows.Count) & " matches"
                        End If
                        Exit Sub
                    End If
                End If
                If Not findAll AndAlso textSearchResult = "" Then
                    ' NodeCount at or past totalNodeCount, or -1, means the query reached the end
                    ' without a match. Any other empty result falls through and is not treated as
                    ' "not found".
                    If CType(textQuery.NodeCount, Long) >= totalNodeCount OrElse textQuery.NodeCount = -1 Then
                        If textReplace Then
                            Dim oldKey As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
                            CType(xtv.SelectedNode, TalteNexTreeNode).Text = ShortenXml(getnodeValue(oldKey), oldKey)
                        End If
                        statusStrip1.Items("LoadingIndicator").BackColor = Color.LimeGreen
                        textSearchPosition = -1
                        lastMatchKey = -1
                        lastMatchKeyOffset = 0
                        replaceStartIndex = 0
                        MessageBox.Show("'" & textSearchString & "' not found.")
                        If errorGrid.Rows.Count > 0 Then
                            errorGrid.Columns(0).HeaderText = Convert.ToString(errorGrid.Rows.Count) & " matches"
                        Else
                            errorGrid.Columns(0).HeaderText = "Messages"
                        End If
                        ' Placeholder rows keep Rows(0) readable for the match-listing step, which
                        ' overwrites a blank first row instead of appending.
                        If errorGrid.Rows.Count = 0 Then
                            errorGrid.Rows.Add(New String() {""})
                            errorGrid.Rows.Add(New String() {""})
                        End If
                        menuStrip1.Enabled = True
                        toolStrip1.Enabled = True
                        recentFilesCombo.Enabled = True
                        FileMenuItem.Enabled = True
                        EditMenuItem.Enabled = True
                        nextPathtoolStripButton.Enabled = True
                        If currentSegment <> searchStartSegment Then
                            EnsureSegmentLoaded(searchStartSegment)
                        End If
                        Exit Sub
                    End If
                End If
                If Not findAll Then
                    ' A query error during a single step is logged and reported, and nothing is
                    ' selected.
                    If queryState = QueryStatus.[ERROR] Then
                        WriteErrorFile(New Exception("FinalizeTextSearch; FinalAll false."))
                        Dim eR As New ErrorReport
                        eR.ShowDialog()
                        menuStrip1.Enabled = True
                        toolStrip1.Enabled = True
                        recentFilesCombo.Enabled = True
                        FileMenuItem.Enabled = True
                        EditMenuItem.Enabled = True
                        nextPathtoolStripButton.Enabled = True
                        If errorGrid.Rows.Count > 0 Then
                            errorGrid.Columns(0).HeaderText = Convert.ToString(errorGrid.Rows.Count) & " matches"
                        Else
                            errorGrid.Columns(0).HeaderText = "Messages"
                        End If
                        Exit Sub
                    End If
                    ' A single match is listed once. The tag NodeCount - 1 and the character
                    ' offset in Cells(1) together identify it, and IsErrorRow compares both.
                    If Not String.IsNullOrEmpty(textSearchResult) Then
                        menuStrip1.Enabled = True
                        toolStrip1.Enabled = True
                        recentFilesCombo.Enabled = True
                        FileMenuItem.Enabled = True
                        EditMenuItem.Enabled = True
                        nextPathtoolStripButton.Enabled = True
                        'dedup
                        If Not IsErrorRow(textQuery.NodeCount - 1, lastMatchKeyOffset) Then
                            If errorGrid.Rows.Count = 0 Then
                                errorGrid.Rows.Add(New String() {""})
                            End If
                            Dim matchRow As Integer
                            ' With one blank placeholder row, the first match fills row 0 as "1.
                            ' ...". With three listed matches, the next is appended as "4. ...".
                            If errorGrid.Rows(0).Cells(0).Value.ToString = String.Empty Then
                                matchRow = 0
                                errorGrid.Rows(0).Cells(0).Value = Convert.ToString(errorGrid.Rows.Count) & ". " & displayNodeValue(textSearchResult)
                            Else
                                Dim row() As String = {Convert.ToString(errorGrid.Rows.Count + 1) & ". " & displayNodeValue(textSearchResult)}
                                matchRow = errorGrid.Rows.Add(row)
                            End If
                            errorGrid.Rows(matchRow).Tag = textQuery.NodeCount - 1
                            errorGrid.Rows(matchRow).Cells(1).Value = lastMatchKeyOffset
                            errorTrace = errorTrace & " key added. "
                        End If
                        errorGrid.Columns(0).HeaderText = Convert.ToString(errorGrid.Rows.Count) & " matches"
                    End If
                ElseIf findAll Then
                    errorGrid.Columns(0).HeaderText = "Searching..."
                    If textReplace Then
                        replaceAll = True
                    End If
                    ' Remembers the segment shown before the pass, so that FinalAll can tell
                    ' whether the pass loaded other segments and reload this one.
                    Dim i As Integer = currentSegment
                    Dim searchStartNode As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
                    searchStartNode -= BufferSegmentIndex(currentSegment)
                    Dim result As Integer = 0
                    Me.Cursor = Cursors.WaitCursor
                    Me.UseWaitCursor = True
                    If findAllCountOnly Then
                        errorTrace = errorTrace & " AddSearchItemsToList"
                        ' Unsaved edits (DataIsDirty) send the count through
                        ' AddSearchItemsToList(0) instead of textQuery.FindAllCountOnly.
                        If Not DataIsDirty Then
                            result = textQuery.FindAllCountOnly()
                        Else
                            result = AddSearchItemsToList(0)
                        End If
                    Else
                        errorTrace = errorTrace & " AddSearchGridRows"
                        result = AddSearchGridRows(1, False, False)
                    End If
                    Me.Cursor = Cursors.Default
                    Me.UseWaitCursor = False
                    statusStrip1.Items("LoadingIndicator").BackColor = Color.LimeGreen
                    menuStrip1.Enabled = True
                    toolStrip1.Enabled = True
                    recentFilesCombo.Enabled = True
                    FileMenuItem.Enabled = True
                    EditMenuItem.Enabled = True
                    nextPathtoolStripButton.Enabled = True
                    If queryState = QueryStatus.[ERROR] Then
                        WriteErrorFile(New Exception("FinalizeTextSearch: " & findAll.ToString & ", " & findAllCountOnly.ToString & ", " & textReplace.ToString))
                        Dim eR As New ErrorReport
                        eR.ShowDialog()
                        Exit Sub
                    ElseIf (result > 0 AndAlso textQuery.NodeCount >= totalNodeCount) OrElse (Not IsRegistered AndAlso findAllCountOnly AndAlso textQuery.NodeCount >= totalNodeCount * maxTrialValidationFraction) Then
                        If Not IsRegistered Then
                            MessageBox.Show(result.ToString & " Matches. " & If(IsRegistered, "", " Trial version searches only the first " & CInt(Fix(maxTrialValidationFraction * 100)).ToString & " percent of the XML file."), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                        If errorGrid.Rows.Count <= 0 Then
                            errorGrid.Columns(0).HeaderText = "Messages"
                        End If
                        statusStrip1.Items("LoadingIndicator").BackColor = Color.LimeGreen
                    ElseIf findAll AndAlso queryState = QueryStatus.CANCEL Then
                        ShowMessage("Search cancelled.", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        CancelQueryOrXpath()
                        ew.Clear()
                        result = -1
                    End If
                    ' Summary message, shown only when not replacing all: for example result 12
                    ' with no replacements gives "12 matches.", and 5 replacements give "5
                    ' replacements.". The jump to FinalAll skips "No matches".
                    If Not replaceAll Then
                        If Not findAll OrElse findAllCountOnly Then
                            If result >= 1 OrElse replaceAllCount > 0 Then
                                Dim m As String = result.ToString
                                If replaceAllCount > 0 Then
                                    m = replaceAllCount.ToString & " replacements."
                                Else
                                    m = m & " matches."
                                End If
                                If Not findAllCountOnly Then
                                    errorGrid.Columns(0).HeaderText = m
                                Else
                                    MessageBox.Show(m)
                                End If
                                errorGrid.Columns(0).HeaderText = "Messages"
                                GoTo FinalAll
                            End If
                        End If
                    End If
                    ' Inside this branch findAll is always True, so this fires only when the pass
                    ' returned exactly 0.
                    If Not findAll OrElse (findAll AndAlso result = 0) Then
                        ShowMessage("No matches.", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        errorGrid.Columns(0).HeaderText = "Messages"
                    End If
FinalAll:
                    ' If the pass moved to another segment, the current one is written out and
                    ' segment i is reloaded alone. The "xx" entry keeps topList non-empty during
                    ' the fetch and is dropped once rows arrive; if none arrive, segment 0 is
                    ' fetched instead.
                    If findAll AndAlso i <> currentSegment Then
                        ' swapAll is True only for the duration of this WriteSegmentSwapFiles
                        ' call.
                        swapAll = True
                        WriteSegmentSwapFiles(1, topList)
                        swapAll = False
                        currentSegment = i
                        bufferedSegments.Clear()
                        bufferedSegments.Add(currentSegment)
                        topList.Items.Clear()
                        topList.Items.Add("xx")
                        errorTrace = "finalizetextsearch1 "
                        Dim retVal As Integer = FetchData(i, i, 1)
                        If retVal > 0 Then
                            topList.Items.RemoveAt(0)
                        End If
                        If retVal = 0 Then
                            errorTrace = "finalizetextsearch2 "
                            FetchData(0, 0, 1)
                        End If
                        Dim visibleCtl As Integer = startSegment
                        ' For key 0, getDisplayStartNode gives 0 when the list fills the view and
                        ' a negative start otherwise. A start different from 0 leads to the row
                        ' for key 0 being selected explicitly.
                        visibleCtl = getDisplayStartNode(startSegment)
                        NavigateList(1, Keys.PageDown, visibleCtl)
                        If visibleCtl <> startSegment Then
                            'show the node selected
                            Dim f As Integer = GetTreeViewIndexForLinkedNode(startSegment)
                            If f >= 0 Then
                                xtv.SelectedNode = xtv.Controls(f)
                            End If
                            ShowNodeCountInfo()
                        End If
                    ElseIf textReplace Then
                        Dim visibleCtl As Integer = startSegment
                        visibleCtl = getDisplayStartNode(startSegment)
                        NavigateList(1, Keys.PageDown, visibleCtl)
                        If visibleCtl <> startSegment Then
                            'show the node selected
                            Dim f As Integer = GetTreeViewIndexForLinkedNode(startSegment)
                            If f >= 0 Then
                                xtv.SelectedNode = xtv.Controls(f)
                            End If
                            ShowNodeCountInfo()
                        End If
                    End If '; findAll
                    Exit Sub
                End If 'not FindAll
                If Not String.IsNullOrEmpty(textSearchResult) Then

                    ' The match may lie in a segment that is not loaded. It is loaded before its
                    ' key is used as a row index.
                    Dim resultSegment As Integer = findSegment(textQuery.NodeCount)
                    If resultSegment <> currentSegment Then
                        EnsureSegmentLoaded(resultSegment)
                    End If
                    Dim nextCtl As Integer = textQuery.LastMatchKey
                    lastMatchKey = nextCtl
                    ' selectControl finds the row only if it is on screen. When isFirstViewed
                    ' shows it is not, scrollDowncontrols pages to the key and selects it.
                    alreadySelectedControl = False
                    selectControl(nextCtl, True)
                    If isFirstViewed(nextCtl) Then
                        selectControl(nextCtl, True)
                        scrollDowncontrols(nextCtl, True)
                    End If
                    ShowNode(nextCtl)
                    Dim visibleCtl As Integer = nextCtl
                    ' Places the match about mid-screen. With 500 rows, 20 visible and key 300,
                    ' the start is 290. With key 495, only 5 rows remain, so the start is 480 and
                    ' the last page stays full.
                    visibleCtl = getDisplayStartNode(nextCtl)
                    NavigateList(1, Keys.PageDown, visibleCtl)
                    If visibleCtl <> nextCtl Then
                        'show the node selected
                        Dim f As Integer = GetTreeViewIndexForLinkedNode(nextCtl)
                        If f >= 0 Then
                            xtv.SelectedNode = xtv.Controls(f)
                        End If
                        ShowNodeCountInfo()
                    End If
                    FindTexttoolStripButton.BackColor = Color.FromKnownColor(KnownColor.Control)
                    If textSearchPosition > 0 Then findStripButton.BackColor = Color.DeepSkyBlue
                    If Not textReplace Then

                        ' An offset of 0 means the query gave no character position. The match is
                        ' located in the row text, and the new offset is written into the last
                        ' grid row, the one just listed, so de-duplication sees the real offset.
                        If lastMatchKeyOffset = 0 Then
                            selectTextMatch(textSearchString, textSearchCase)
                            If lastMatchKeyOffset > 0 Then
                                errorGrid.Rows(errorGrid.Rows.Count - 1).Cells(1).Value = lastMatchKeyOffset
                            End If
                        End If
                        scrollToTextMatch()
                    End If
                    ' Interactive replace: shows the match, asks through ReplaceDlg, and reads
                    ' ReplaceOption after the dialog closes.
                    If Not findAll AndAlso textReplace Then
                        If Not replaceAll Then
                            If lastMatchKey <> nextCtl Then
                                replaceStartIndex = 0
                            End If
                            If lastMatchKeyOffset = 0 Then
                                selectTextMatch(textSearchString, textSearchCase)
                                If lastMatchKeyOffset > 0 Then
                                    errorGrid.Rows(errorGrid.Rows.Count - 1).Cells(1).Value = lastMatchKeyOffset
                                End If
                            End If
                            scrollToTextMatch()
                            ShowNodeDetail(Nothing, Nothing)
                            Dim question As String = "Replace " & textSearchString & " with " & textReplaceString & "?"
                            ' Puts the dialog below the selected row: form top, two menu heights,
                            ' the tool strip, the row's bottom edge and 25 more pixels.
                            Dim intendTop As Integer = Me.Top + menuStrip1.Height * 2 + toolStrip1.Height + xtv.SelectedNode.Top + xtv.SelectedNode.Height + 25
                            Dim matchFound As Boolean = False
                            ' Case-sensitive test on the node's name, passed to the dialog.
                            If getnodeName(nextCtl).Contains(textSearchString) Then
                                matchFound = True
                            End If
                            Dim replaceDialog As New ReplaceDlg(question, intendTop, matchFound, "", 0)
                            replaceDialog.ShowDialog()
                            replaceDialog.Dispose()
                            Dim formList As FormCollection
                            formList = Application.OpenForms()
                            ' Closes the first open FormText, which scrollToTextMatch shows
                            ' without blocking during a replace, so it does not outlive the
                            ' question.
                            For Each currentForm As System.Windows.Forms.Form In formList
                                If currentForm.Name = "FormText" Then
                                    currentForm.Close()
                                    Exit For
                                End If
                            Next
                        End If
                        If ReplaceOption = ReplaceAction.CANCEL Then
                            CancelQueryOrXpath()
                            errorGrid.Columns(0).HeaderText &= " (Cancelled)"
                            Exit Sub
                        ElseIf ReplaceOption = ReplaceAction.FINDNEXT Then
                            StartSearch(textSearchString, textSearchCase)
                            Exit Sub
                        ElseIf ReplaceOption = ReplaceAction.REPLACEALL Then
                            replaceAll = True
                            findAll = True
                        End If

                        ' Edits the stored row. The return value is the index in the node value
                        ' where the occurrence was found, or -1.
                        Dim lastOffset As Integer = replaceText(nextCtl)
                        ' Mirrors the edit in the visible row, starting at the selected match
                        ' (offset minus search length). The offset is then shifted by the length
                        ' difference: "cat" to "tiger" at offset 10 gives 10 - 3 + 5 = 12, just
                        ' past the inserted text.
                        If Not replaceAll Then
                            Dim stxt As String = textSearchString
                            If Not textSearchCase Then stxt = stxt.ToLower
                            currentNode = CType(xtv.SelectedNode, TalteNexTreeNode)
                            Dim tx As String = currentNode.Text
                            Dim ndx As Integer = tx.IndexOf(stxt, lastMatchKeyOffset - stxt.Length, If(textSearchCase, StringComparison.CurrentCulture, StringComparison.CurrentCultureIgnoreCase))
                            If ndx >= 0 Then
                                tx = tx.Remove(ndx, stxt.Length)
                                tx = tx.Insert(ndx, textReplaceString)
                                currentNode.Text = tx
                            End If
                            lastMatchKeyOffset -= stxt.Length
                            lastMatchKeyOffset = lastMatchKeyOffset + textReplaceString.Length
                            lastMatchKeyOffset = Math.Max(0, lastMatchKeyOffset)
                            ' The next replaceText in this node resumes after this spot. A match
                            ' at 7 for "cat" resumes at 10.
                            replaceStartIndex = lastOffset + stxt.Length
                        End If
                        ' DataIsDirty also routes later find-all counts through
                        ' AddSearchItemsToList instead of the query.
                        DataIsDirty = True
                        replaceAllCount += 1
                        If ReplaceOption = ReplaceAction.REPLACEALL Then
                            ' The listed matches are copied as text, tag and offset before the
                            ' re-entry runs the find-all branch with replaceAll set.
                            ew.Clear()
                            For i As Integer = 0 To errorGrid.Rows.Count - 1
                                ew.Add(New SearchResults(errorGrid.Rows(i).Cells(0).Value.ToString, CType(errorGrid.Rows(i).Tag, Long),
                                CType(errorGrid.Rows(i).Cells(1).Value, Integer)))
                            Next
                            FinalizeTextSearch(textQuery.NodeCount)
                        Else
                            ' Any choice other than Replace All restarts the search after this
                            ' replacement.
                            StartSearch(textSearchString, textSearchCase)
                        End If
                    End If 'replacing

                End If 'found
            Catch ex As Exception
                ' Any failure is logged and reported, and the cursor, indicator and menus are put
                ' back so the form stays usable.
                errorTrace = errorTrace & " FinalizeTextSearch"
                WriteErrorFile(ex)
                Dim EF As New ErrorReport
                EF.ShowDialog()
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
                statusStrip1.Items("LoadingIndicator").BackColor = Color.LimeGreen
                menuStrip1.Enabled = True
                toolStrip1.Enabled = True
                recentFilesCombo.Enabled = True
                FileMenuItem.Enabled = True
                EditMenuItem.Enabled = True
                nextPathtoolStripButton.Enabled = True
            Finally
                ' Runs on every exit, including each Exit Sub inside the Try, so the detail panel
                ' always reflects the final selection.
                ShowNodeDetail(Nothing, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces one occurrence of the search text in node searchKey's value, starting at
    ''' replaceStartIndex, or at 0 once that index is past the end. Without matchCase, lowered
    ''' copies locate the occurrence but the edit is made on the original value. So "Red red" with
    ''' "red" replaced by "blue" from 0 becomes "blue red".
    ''' </summary>
    Private Function replaceText(ByVal searchKey As Integer) As Integer
        Dim tx As String = String.Empty
        Dim stxt As String = textSearchString
        tx = getnodeValue(searchKey)
        Dim ntext As String = tx
        If Not textSearchCase Then
            stxt = stxt.ToLower
            tx = tx.ToLower
        End If
        Dim ndx As Integer = 0
        If replaceStartIndex >= tx.Length Then replaceStartIndex = 0
        Dim retVal As Integer = tx.IndexOf(stxt, replaceStartIndex)
        If retVal >= 0 Then
            Dim textval As String = topList.Items(searchKey).ToString
            ndx = 0
            ' Starting from retVal, this finds the same position again.
            ndx = tx.IndexOf(stxt, retVal)
            If ndx >= 0 Then
                tx = ntext.Remove(ndx, stxt.Length)
                tx = tx.Insert(ndx, textReplaceString)
                ' Every occurrence of the whole old value inside the stored row string is swapped
                ' for the edited value.
                textval = textval.Replace(ntext, tx)
                ' Emptying a row whose string starts with "&v=" removes the row. It lowers
                ' totalNodeCount and raises the per-segment counter in storage(currentSegment, 8),
                ' where an empty entry is read as 0.
                If textReplaceString = String.Empty AndAlso textval.TrimStart.StartsWith("&v=") Then
                    textval = ""
                    totalNodeCount -= 1
                    Dim trimcnt As Integer = 0
                    If Not String.IsNullOrEmpty(storage(currentSegment, 8)) Then
                        trimcnt = Convert.ToInt32(storage(currentSegment, 8))
                    End If
                    trimcnt += 1
                    storage(currentSegment, 8) = trimcnt.ToString
                End If
            End If
            topList.Items(searchKey) = textval
            ' For a node with empty parent text, "&t=true" flags in its row string become
            ' "&t=false".
            If GetParentText(searchKey) = String.Empty Then
                textval = topList.Items(searchKey).ToString.Replace("&t=true", "&t=false")
                topList.Items(searchKey) = textval
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Values up to 100 characters are returned whole. A longer value is cut to start at the first
    ''' match and keep at most 100 characters: a 250-character value matching at 180 yields
    ''' characters 180 to 249, and one matching at 20 yields 20 to 119. A long value with no match
    ''' is returned whole.
    ''' </summary>
    Private Function displayNodeValue(ByVal tx As String) As String
        Dim ndx As Integer = 0
        Dim maxLen As Integer = 100
        If tx.Length > maxLen Then
            If Not textSearchCase Then
                ndx = tx.ToLower.IndexOf(textSearchString.ToLower)
                If ndx >= 0 Then
                    tx = tx.Substring(ndx)
                    If tx.Length > maxLen Then tx = tx.Substring(0, maxLen)
                End If
            Else
                ndx = tx.IndexOf(textSearchString)
                If ndx >= 0 Then
                    tx = tx.Substring(ndx)
                    If tx.Length > maxLen Then tx = tx.Substring(0, maxLen)
                End If
            End If
        End If
        Return tx
    End Function

    ''' <summary>
    ''' True when any grid row has both this tag and this offset. A row whose tag or cell cannot be
    ''' converted ends the scan, and the result found so far is kept.
    ''' </summary>
    Private Function IsErrorRow(ByVal rowTag As Long, ByVal rowOffset As Integer) As Boolean
        Dim retVal As Boolean = False
        Try
            Dim i As Integer
            For i = 0 To errorGrid.Rows.Count - 1
                If Convert.ToInt64(errorGrid.Rows(i).Tag) = rowTag AndAlso
                CType(errorGrid.Rows(i).Cells(1).Value, Integer) = rowOffset Then
                    retVal = True
                    Exit For
                End If
            Next i
        Catch

        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Returns the row index to page to so that givenControl shows. Near the end, the view is
    ''' filled back from the last row; otherwise the row sits half a page down. Rows in the first
    ''' page start at 0, and an out-of-range key is returned unchanged.
    ''' </summary>
    Private Function getDisplayStartNode(ByVal givenControl As Integer) As Integer
        Dim firstNode As Integer = givenControl
        Try
            Dim remainderNodes As Integer = (topList.Items.Count - givenControl)
            If remainderNodes < xtv.VisibleCount Then
                firstNode = givenControl - (xtv.VisibleCount - remainderNodes)
            Else
                If givenControl >= xtv.VisibleCount Then
                    firstNode = givenControl - (xtv.VisibleCount \ 2)
                Else
                    firstNode = 0
                End If
            End If
        Catch
            firstNode = givenControl
        End Try
        If givenControl < 0 OrElse givenControl >= topList.Items.Count Then
            firstNode = givenControl
        End If
        Return firstNode
    End Function

    Private Sub scrollToTextMatch()
        ' lastMatchKeyOffset points just past the match, so this is the match's start. A negative
        ' value means no position, and nothing happens.
        Dim ndx As Integer = lastMatchKeyOffset - textSearchString.Length
        If ndx >= 0 Then
            Dim pos As System.Drawing.Point = CType(xtv.SelectedNode, TalteNexTreeNode).GetPositionFromCharIndex(ndx)
            Dim treenodePosition As Point
            treenodePosition = New Point(pos.X, CType(xtv.SelectedNode, TalteNexTreeNode).GetPositionFromCharIndex(ndx).Y)
            CType(xtv.SelectedNode, TalteNexTreeNode).Select(ndx, textSearchString.Length)
            xtv.SelectedNode.HideSelection = False
            CType(xtv.SelectedNode, TalteNexTreeNode).BackColor = Color.LightSkyBlue
            'jump to details dialog whether horiz scroll is needed
            If treenodePosition.X >= CType(xtv.SelectedNode, TalteNexTreeNode).Width OrElse (treenodePosition.X = 0 AndAlso ndx > 0 AndAlso CType(xtv.SelectedNode, TalteNexTreeNode).SelectionLength > 0) Then
                textEditor = New FormText(0)
                textEditor.Text = getnodeName(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey) & " position: " & ndx.ToString
                textEditor.Top += 50
                CType(textEditor.Controls("splitContainer1").Controls(0).Controls("txtText"), RichTextBox).ReadOnly = True
                CType(textEditor.Controls("splitContainer1").Controls(0).Controls("txtText"), RichTextBox).BackColor = Color.LightGray
                textEditor.Controls("splitContainer1").Controls(0).Controls("txtText").Text = xtv.SelectedNode.Text
                CType(textEditor.Controls("splitContainer1").Controls(0).Controls("txtText"), RichTextBox).Select(ndx, textSearchString.Length)
                CType(textEditor.Controls("splitContainer1").Controls(0).Controls("txtText"), RichTextBox).HideSelection = False
                CType(textEditor.Controls("splitContainer1").Controls(0).Controls("txtText"), RichTextBox).WordWrap = False
                CType(textEditor.Controls("splitContainer1").Controls(0).Controls("txtText"), RichTextBox).ScrollToCaret()
                Dim sc As SplitContainer = CType(textEditor.Controls("splitContainer1"), SplitContainer)
                sc.Panel2.Controls("panelGroup").Controls("chkWrap").Visible = False
                sc.Panel2.Controls("panelGroup").Controls("btnClose").Visible = False
                sc.Panel2.Controls("panelGroup").Controls("btnCancel").Text = "Close"
                sc.Panel2.Controls("panelGroup").Controls("btnCancel").Focus()
                ' During a replace the window is shown without blocking, so that ReplaceDlg can
                ' follow and FinalizeTextSearch can close it afterwards.
                If textReplace Then
                    textEditor.Show(Me)
                Else
                    textEditor.ShowDialog()
                End If
                Exit Sub
            ElseIf treenodePosition.X + textSearchString.Length + xtv.Left + 11 + getNodeCount(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey) * 7 < xtv.Width Then
                Exit Sub
            End If
            hScroll.Value = treenodePosition.X
            Dim ctl As Control
            For Each ctl In xtv.Controls
                ' At index 0 every row returns to its indented home position; otherwise all rows
                ' shift left by the match's X position.
                If ndx = 0 Then
                    ctl.Left = xtv.Left + 11
                    If ctl.GetType.Name = "TalteNexTreeNode" Then
                        ctl.Left += getNodeCount(CType(ctl, TalteNexTreeNode).linkedXmlKey) * 7
                    End If
                Else
                    ctl.Left = -treenodePosition.X - textSearchString.Length + 20
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Makes segment current and reloads the segments of sequence into topList in that order:
    ''' rollback(3, {3, 4}) fetches 3, then 4. The "xx" entry is removed only when the first fetch
    ''' returns rows.
    ''' </summary>
    Private Sub rollback(ByVal segment As Integer, ByVal sequence() As Integer)
        currentSegment = segment
        bufferedSegments.Clear()
        bufferedSegments.AddRange(sequence)
        topList.Items.Clear()
        topList.Items.Add("xx")
        errorTrace = "rollback "
        Dim i As Integer
        For i = 0 To bufferedSegments.Count - 1
            segment = bufferedSegments(i)
            Dim retVal As Integer = FetchData(segment, segment, 1)
            If i = 0 AndAlso retVal > 0 Then
                topList.Items.RemoveAt(0)
            End If
        Next
    End Sub

#End Region

#Region "backgroundworker"
    ''' <summary>
    ''' Runs when a background tool ends. It resets progress, closes indexingDialog, restores the
    ''' window frame and menus, reports an error, cancel or completion count, and puts back the
    ''' document that was open before the tool.
    ''' </summary>
    Public Sub BackgroundWorkerDone(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If errorGrid.Rows.Count > 0 Then
            errorGrid.Rows(0).Cells(0).Value = ""
        End If
        toolStripProgressBar.Value = 0
        toolStripProgressBar.Maximum = 0
        indexingDialog.Close()
        Me.ControlBox = True
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        If xtv.Controls.Count > 0 Then SetMenuState(False)
        FileMenuItem.Enabled = True
        EditMenuItem.Enabled = True
        recentFilesCombo.Enabled = True
        nextPathtoolStripButton.Enabled = True
        Edit_Cut.Enabled = True
        If Not e.Error Is Nothing Then
            Dim errorMessage As String = "Error. Procesing stopped."
            ' The exact type name is compared, so only System.Xml.XmlException adds the
            ' well-formedness text, and a derived exception type does not.
            If e.Error.GetType.FullName = "System.Xml.XmlException" Then
                errorMessage = errorMessage & Environment.NewLine & "Xml is not well-formed. " & e.Error.Message
            End If
            ShowMessage(errorMessage, appTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' An error is recorded as a cancel, so the rest of the code treats the run as not
            ' finished.
            indexingCancelled = True
            If xtv.Controls.Count = 0 Then
                xmlfile = String.Empty
            End If
        ElseIf e.Error Is Nothing AndAlso indexingCancelled Then
            ShowMessage("Processing Cancelled.", appTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
            queryState = QueryStatus.NONE
            indexingCancelled = False
            If xtv.Controls.Count = 0 Then
                xmlfile = String.Empty
            End If
        ElseIf e.Error Is Nothing AndAlso e.Result Is Nothing Then
            If Not IsRegistered Then
                MessageBox.Show("Done. " & fragmentCounter.ToString & " Items found: trial is limited to changing first " & MAXTRIALERRORS.ToString & " items.")
            Else
                MessageBox.Show("Done. " & fragmentCounter.ToString & " Items processed.")
            End If
        End If
        fragCounter.Text = String.Empty
        statusStrip1.Items.Remove(fragCounter)
        fragmentCounter = 0
        If statusStrip1.Items("Nodes").Text.Trim = String.Empty Then
            statusStrip1.Items("Filename").Text = ""
            statusStrip1.Items("Filename").ToolTipText = ""
            statusStrip1.Items("Filesize").Text = ""
        End If
        ' With no rows loaded, xmlfile is cleared so no file is treated as open.
        If xtv.Controls.Count = 0 Then
            xmlfile = String.Empty
        End If
        ' With a document open, the tool's file had taken its place in xmlfile (and its node count and
        ' encoding): a later save would have written the document over the tool's file.
        If xtv.Controls.Count > 0 AndAlso Not String.IsNullOrEmpty(toolOpenDocument) Then
            xmlfile = toolOpenDocument
            totalNodeCount = toolNodeCount
            enc = toolEncoding
            statusStrip1.Items("Filename").Text = New System.IO.FileInfo(xmlfile).Name
            ' Formats the restored file's size with N0, for example 1234567 becomes "1,234,567
            ' bytes" with separators that follow the current culture.
            statusStrip1.Items("Filesize").Text = String.Format("{0:N0}", New System.IO.FileInfo(xmlfile).Length) + " bytes"
        End If
        ' Cleared so that a later completion does not restore the same document again.
        toolOpenDocument = String.Empty
        If xtv.Controls.Count > 1 AndAlso xtv.SelectedNode IsNot Nothing Then
            xtv.SelectedNode.Focus()
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Public Sub IllegalCharsProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' The progress value carries a count in thousands: a report of 42 shows "42000 bytes
        ' read".
        fragmentCounter = e.ProgressPercentage
        fragCounter.Text = fragmentCounter.ToString & "000 bytes read"
    End Sub

    Public Sub ConvertDatesProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        fragmentCounter = e.ProgressPercentage
        fragCounter.Text = fragmentCounter.ToString & "000 nodes read"
    End Sub
#End Region

#Region "Textmatch"
    ''' <summary>
    ''' Called after the first target byte has been matched. Each following byte read from fsQuery
    ''' is compared with target(1) onward. On a mismatch that equals target(0), matching restarts
    ''' recursively from that byte; any other mismatch fails. For target "abc", the bytes "b", "c"
    ''' give True, and "b", "a", "b", "c" succeed through the recursion. A one-byte target returns
    ''' True without reading.
    ''' </summary>
    Friend Shared Function TextFind(ByVal target() As Byte, ByVal caseSensitive As Boolean, ByVal offset As Integer) As Boolean
        Dim j As Integer = 0
        Dim i As Integer = 0
        Dim nextreadbyte As Integer = 0
        Dim readresult As Boolean = False
        Dim targetmax As Integer = target.Length - 1
        j = 1
        While j <= targetmax
            nextreadbyte = fsQuery.ReadByte()
            If (caseSensitive AndAlso nextreadbyte = target(j)) OrElse (Not caseSensitive AndAlso MatchNotCaseSensitive(nextreadbyte, target(j))) Then
                i += 1
            ElseIf nextreadbyte = target(0) OrElse (Not caseSensitive AndAlso MatchNotCaseSensitive(nextreadbyte, target(0))) Then
                readresult = TextFind(target, caseSensitive, offset)
                Exit While
            Else
                Exit While
            End If
            j += 1
        End While
        If i = target.Length - 1 Then readresult = True
        Return readresult
    End Function

    ''' <summary>
    ''' Scans bytes from bufferPos for target(targetNdx) and then compares the following bytes. It
    ''' returns -1 if bufferPos is already past the end, and bufferMax if the byte is never found,
    ''' with found unchanged. A full match returns the index of its last byte with found True. For
    ''' "xxabc" and "abc" from 0, it returns 4.
    ''' </summary>
    Friend Shared Function targetPosition(ByVal bytes() As Byte, ByVal target() As Byte, ByVal bufferPos As Integer, ByRef targetNdx As Integer, ByVal caseSensitive As Boolean, ByRef found As Boolean) As Integer
        Dim position As Integer = -1
        Dim bufferDisplay As Integer = 0
        Dim bufferMax As Integer = bytes.Length
        Dim targetMax As Integer = target.Length
        If bufferPos >= bufferMax Then
            Return position
        End If
        bufferDisplay = bufferPos
        While bufferDisplay < bufferMax
            If (caseSensitive AndAlso bytes(bufferDisplay) = target(targetNdx)) OrElse (Not caseSensitive AndAlso MatchNotCaseSensitive(bytes(bufferDisplay), target(targetNdx))) Then Exit While
            bufferDisplay += 1
        End While
        ' From here on found is set and targetNdx advanced, so the caller keeps the partial
        ' progress through the ByRef arguments.
        If bufferDisplay >= bufferMax Then
            Return bufferDisplay
        End If
        bufferPos = bufferDisplay + 1
        found = True
        targetNdx += 1
        While targetNdx < targetMax
            ' The buffer ran out mid-match: found goes False, targetNdx stays at the next byte
            ' still needed, and bufferMax + 1 is returned. For "xxab" and "abc", it returns 5 with
            ' targetNdx 2.
            If bufferPos >= bufferMax Then
                If bufferPos = bufferMax Then bufferPos += 1
                found = False
                Exit While
            End If
            ' A mismatch returns the index of the mismatching byte, and targetNdx is left where
            ' the comparison stopped.
            If (caseSensitive AndAlso bytes(bufferPos) <> target(targetNdx)) OrElse (Not caseSensitive AndAlso Not MatchNotCaseSensitive(bytes(bufferPos), target(targetNdx))) Then
                found = False
                Exit While
            End If
            If targetNdx = targetMax - 1 Then Exit While
            bufferPos += 1
            targetNdx += 1
        End While
        Return bufferPos
    End Function 'find text offset
#End Region

    ''' <summary>
    ''' Selects the tree row linked to key when it is on screen. With focus, the row also gets the
    ''' focus. alreadySelectedControl tells whether the row was found.
    ''' </summary>
    Private Sub selectControl(ByVal key As Integer, ByVal focus As Boolean)
        Dim index As Integer = GetTreeViewIndexForLinkedNode(key)
        alreadySelectedControl = index >= 0
        If index < 0 Then Exit Sub
        xtv.SelectedNode = CType(xtv.Controls(index), RichTextBox)
        If focus Then xtv.SelectedNode.Focus()
    End Sub

    ''' <summary>
    ''' True when no tree row shows key yet, so the view has to be moved before it can be seen.
    ''' </summary>
    Private Function isFirstViewed(ByVal key As Integer) As Boolean
        Return GetTreeViewIndexForLinkedNode(key) < 0
    End Function

    ''' <summary>
    ''' Pages the tree so that key is shown, placed as getDisplayStartNode places it, and optionally
    ''' selects its row.
    ''' </summary>
    Private Sub scrollDowncontrols(ByVal key As Integer, ByVal selectRow As Boolean)
        ' getDisplayStartNode can go negative when the list is shorter than the view. With 5 rows,
        ' 20 visible and key 2, it gives -15, which is clamped to 0.
        NavigateList(1, Keys.PageDown, Math.Max(0, getDisplayStartNode(key)))
        If selectRow Then selectControl(key, True)
    End Sub

    ''' <summary>
    ''' Finds text in the selected row, from replaceStartIndex during a replace and from the start
    ''' otherwise, and sets lastMatchKeyOffset just past the match. No match leaves it unchanged.
    ''' </summary>
    Private Sub selectTextMatch(ByVal text As String, ByVal matchCase As Boolean)
        If xtv.SelectedNode Is Nothing OrElse String.IsNullOrEmpty(text) Then Exit Sub
        Dim nodeText As String = xtv.SelectedNode.Text
        ' Clamping keeps IndexOf within 0 to the text length: a replaceStartIndex of 40 on 30
        ' characters becomes 30 and finds nothing. The comparison here is ordinal, unlike the
        ' culture-based matching used when replacing.
        Dim startIndex As Integer = If(textReplace, Math.Min(Math.Max(replaceStartIndex, 0), nodeText.Length), 0)
        Dim ndx As Integer = nodeText.IndexOf(text, startIndex, If(matchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
        If ndx >= 0 Then lastMatchKeyOffset = ndx + text.Length
    End Sub

End Class
