' Handles the main window's resizing, keyboard, scroll-bar and drag-and-drop events for a tree
' view (xtv) and a node-detail panel (gbx), and starts a background job that opens a file and
' strips illegal characters from it. The tree holds rows that each carry a linkedXmlKey. Resizing
' and scrolling ask NavigateList or GotoPosition for a new page of rows, then call ShowNodeDetail
' to refill the panel. Range marking stores a begin key and an end key, their segments and a
' confirmation text, and DeleteRange acts on them. The menu commands and the Ctrl+B, Ctrl+E and
' Ctrl+D shortcuts share that marking state. Panel focus moves in steps of two controls and is
' tracked through hy() and several Boolean flags.
Imports System
Imports System.ComponentModel
Imports System.Collections.Generic

Imports System.Timers
Imports System.IO
Imports System.Windows.Forms

Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.XPath


Imports System.Drawing.Printing
Imports System.Drawing

Imports System.Management.Instrumentation


Partial Public Class Form1
    Inherits Form

#Region "Member Variables"
    ''' <summary>
    ''' When set, NodePanelEnter does not move focus to the panel's third control and FormKeyDown
    ''' skips its forward moves; FormKeyDown clears it after each key that reaches its end.
    ''' </summary>
    Private fc As Boolean
    ''' <summary>
    ''' Set by FormKeyDown when a forward key reaches the last panel control; while it is set, Tab
    ''' returns focus to the selected tree row and forward keys leave focus where it is.
    ''' </summary>
    Private panelEndReached As Boolean
    ''' <summary>
    ''' Set when Up or PageUp puts focus on panel control 1; while it is set, further Up keys also
    ''' go to control 1.
    ''' </summary>
    Private fg As Boolean
    ''' <summary>
    ''' FormKeyDown sets this when Tab wraps focus from outside the panel to its last control.
    ''' </summary>
    Private fh As Boolean
    ''' <summary>
    ''' NodePanelEnter returns at once while this is set.
    ''' </summary>
    Private fj As Boolean


    ''' <summary>
    ''' Shown without blocking when the strip-illegal-characters job starts, and kept so the form
    ''' can refer to it while the worker runs.
    ''' </summary>
    Private indexingDialog As IndexDialog
    ''' <summary>
    ''' Confirmation text for a range delete: the begin row's text and a newline, followed by
    ''' "End:", a newline and the end row's text once an end mark is set.
    ''' </summary>
    Private ek As String


#End Region
#Region "Form and control handlers"
    ''' <summary>
    ''' Runs when a user drag-resize finishes. It first stores the bounds in Form1.eb as
    ''' "left,top,width,height", e.g. "10,20,800,600". Nothing else happens until a document has
    ''' been read.
    ''' </summary>
    Private Sub FormResizeEnd(ByVal sender As Object, ByVal e As EventArgs)
        Form1.eb = Me.Bounds.Left.ToString + "," + Me.Bounds.Top.ToString + "," + Me.Bounds.Width.ToString + "," + Me.Bounds.Height.ToString


        If Not Form1.sourceRead Then Return


        ' With no selected row the key stays 0, so the later restore looks up key 0.
        Dim selectedKey = 0
        If Me.xtv.SelectedNode IsNot Nothing Then
            selectedKey = DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        End If

        ' Each row is stretched to the tree's width less its left offset, so rows follow the new
        ' window width.
        For Each ctl As Control In xtv.Controls
            ctl.Width = xtv.Width - xtv.Left
        Next

        ' The tree height is tied to the splitter distance, and this is what changes VisibleCount
        ' for the check below.
        xtv.Height = splitContainer5.SplitterDistance

        Dim n As Integer

        ' Re-page only when the number of visible rows differs from lastVisibleCount, the count from the
        ' previous pass. Otherwise a resize only adjusts widths.
        If xtv.Controls.Count > 0 AndAlso xtv.VisibleCount <> lastVisibleCount Then

            atTopListEnd = False

            ' atTopListEnd is cleared first, then NavigateList gets the key of the current top
            ' row, so the new page is built from that row.
            NavigateList(1, Keys.Down, DirectCast(Me.xtv.TopNode, TalteNexTreeNode).linkedXmlKey)
            If selectedKey >= 0 Then
                ' The old selection is restored only at a tree index above 0. Index 0 and a key no
                ' longer on the page leave the selection as NavigateList set it.
                n = GetTreeViewIndexForLinkedNode(selectedKey)
                If n > 0 Then
                    xtv.SelectedNode = DirectCast(xtv.Controls(n), TalteNexTreeNode)
                    xtv.SelectedNode.BackColor = Color.LightSkyBlue
                End If
            End If
            ' The panel is refilled for the current selection, and its controls are resized to the
            ' panel width less 10 px.
            ShowNodeDetail(Nothing, Nothing)

            For Each c As Control In gbx.Controls
                c.Width = gbx.Width - 10
            Next
        End If
        ' Stored after every completed resize, even one that did not re-page, so the next resize
        ' is compared with the rows now shown.
        lastVisibleCount = xtv.VisibleCount
    End Sub

    ''' <summary>
    ''' Same steps as FormResizeEnd but without storing the window bounds. Re-paging happens only in
    ''' the maximized state, which catches maximizing, where no resize-end drag takes place.
    ''' </summary>
    Private Sub FormSizeChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not Form1.sourceRead Then Return

        Dim selectedKey = 0
        If Me.xtv.SelectedNode IsNot Nothing Then
            selectedKey = DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        End If

        For Each ctl As Control In xtv.Controls
            ctl.Width = xtv.Width - xtv.Left
        Next

        xtv.Height = splitContainer5.SplitterDistance

        ' Here the tree is re-paged only when the window is maximized; other size changes only
        ' adjust widths. Unlike FormResizeEnd, lastVisibleCount is updated before re-paging.
        If xtv.Controls.Count > 0 AndAlso xtv.VisibleCount <> lastVisibleCount AndAlso Me.WindowState = FormWindowState.Maximized Then
            lastVisibleCount = xtv.VisibleCount
            atTopListEnd = False

            NavigateList(1, Keys.Down, DirectCast(Me.xtv.TopNode, TalteNexTreeNode).linkedXmlKey)

            If selectedKey >= 0 Then
                Dim n = GetTreeViewIndexForLinkedNode(selectedKey)
                If n > 0 Then
                    xtv.SelectedNode = DirectCast(xtv.Controls(n), TalteNexTreeNode)
                    xtv.SelectedNode.BackColor = Color.LightSkyBlue
                End If
            End If

            ShowNodeDetail(Nothing, Nothing)

            For Each c As Control In gbx.Controls
                c.Width = gbx.Width - 10
            Next
        End If
    End Sub

    ''' <summary>
    ''' Puts SmallChange back to scrollPageSize.
    ''' </summary>
    Private Sub ResetSmallChange(ByVal sender As Object, ByVal e As EventArgs)
        vScroll.SmallChange = scrollPageSize
    End Sub

    ''' <summary>
    ''' When the panel is entered and has more than one control, focus goes to control 2 with the
    ''' edit colour, unless a later control already has it. In every case that gets past fj, the
    ''' Copy, Paste and Cut shortcuts are removed, so those key combinations are no longer taken by
    ''' the menu items.
    ''' </summary>
    Private Sub NodePanelEnter(ByVal sender As Object, ByVal e As EventArgs)
        If fj Then
            Return
        End If

        If gbx.Controls.Count > 1 AndAlso Not fc Then
            ' A focus index above 2 means a later control already has the focus, and it is left
            ' alone.
            If hy() > 2 Then Return
            ' Mono raises Enter before the clicked box has the focus: the box being entered is the
            ' form's active control, and a later box than the first keeps the focus it was given.
            Dim entered As Control = Me.ActiveControl
            While TypeOf entered Is ContainerControl AndAlso DirectCast(entered, ContainerControl).ActiveControl IsNot Nothing
                entered = DirectCast(entered, ContainerControl).ActiveControl
            End While
            If gbx.Controls.IndexOf(entered) > 2 Then Return


            ' Controls 0 and 1 are never given the focus here. With controls 0 to 5, entering the
            ' panel always lands on control 2.
            gbx.Controls(2).Focus()
            gbx.Controls(2).BackColor = Color.Cornsilk

            If xtv.LastSelectedNodeIndex + 1 < xtv.Controls.Count AndAlso Me.[GetType]().ToString() = "TalteNex.TalteNexTreeNode" Then
                DirectCast(xtv.Controls(xtv.LastSelectedNodeIndex + 1), RichTextBox).SelectionStart = 0
                DirectCast(xtv.Controls(xtv.LastSelectedNodeIndex + 1), RichTextBox).SelectionLength = 0
            End If

        End If

        Edit_Copy.ShortcutKeys = Keys.None
        Edit_Paste.ShortcutKeys = Keys.None

        Edit_Cut.ShortcutKeys = Keys.None

    End Sub

    ''' <summary>
    ''' Enter is marked handled so no Enter character reaches the focused control.
    ''' </summary>
    Private Sub FormKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Enter) Then
            e.Handled = True
        End If

        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Escape) Then

            ' Before a document is loaded, Escape goes through IsCloseTraversable(), and a False result leaves the
            ' key unhandled. After loading, it only sets queryState to 4.
            If Not sourceRead Then
                If Not IsCloseTraversable() Then Return
            Else
                queryState = QueryStatus.CANCEL
            End If

            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' While no panel control has the focus (hy() returns -1), the numeric-keypad and main-keyboard
    ''' plus and minus keys are reported handled and go no further. All other keys, and these keys
    ''' while a panel control has the focus, get the base processing.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal key As Keys) As Boolean
        Dim n = hy()
        If n = -1 Then
            Select Case key
                Case Keys.Add, Keys.Subtract, Keys.Oemplus, Keys.OemMinus
                    Return True
            End Select
        End If
        Return MyBase.ProcessDialogKey(key)
    End Function

    ''' <summary>
    ''' Sets the range begin to the selected row, the same steps as Ctrl+B in FormKeyDown. A
    ''' previous begin row that is still on screen is turned white, and the new one turns yellow. A
    ''' row must be selected, because SelectedNode is cast without a check.
    ''' </summary>
    Private Sub MarkRangeBeginClick(ByVal sender As Object, ByVal e As EventArgs)
        If Form1.xmlfile = String.Empty OrElse Me.xtv.Controls.Count = 0 Then
            Return
        End If

        If eh >= 0 Then
            Dim n As Integer = GetTreeViewIndexForLinkedNode(eh)
            If n >= 0 Then
                xtv.Controls(n).BackColor = Color.White
            End If
        End If

        ' The key, the current segment (into ej) and the confirmation text are replaced together.
        ' Restarting ek here drops any "End:" text from an earlier range.
        eh = DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        ej = currentSegment
        ek = DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).Text + Environment.NewLine
        DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).BackColor = Color.Yellow
    End Sub

    ''' <summary>
    ''' Sets the range end to the selected row, the same as Ctrl+E in FormKeyDown, and appends the
    ''' end row's text to ek.
    ''' </summary>
    Private Sub MarkRangeEndClick(ByVal sender As Object, ByVal e As EventArgs)
        If Form1.xmlfile = String.Empty OrElse Me.xtv.Controls.Count = 0 Then
            Return
        End If

        ' When an end mark is replaced, ek is rebuilt from the begin node's text so the old "End:"
        ' part is dropped; a begin node that is not on screen keeps the text stored with its mark.
        If ei >= 0 Then
            Dim n As Integer = GetTreeViewIndexForLinkedNode(ei)
            If n >= 0 Then
                xtv.Controls(n).BackColor = Color.White
            End If

            If eh >= 0 AndAlso GetTreeViewIndexForLinkedNode(eh) >= 0 Then
                ek = xtv.Controls(GetTreeViewIndexForLinkedNode(eh)).Text + Environment.NewLine
            ElseIf eh >= 0 Then
                ' Example: ek "A" & CrLf & "End:" & CrLf & "B" split on "End:" & CrLf gives "A" &
                ' CrLf, which keeps the begin part.
                ek = ek.Split(New String() {"End:" + Environment.NewLine}, StringSplitOptions.None)(0)
            Else
                ek = String.Empty

            End If
        End If

        ei = DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        rangeEndSegment = currentSegment
        ' Example: begin text "<a>" and end text "</a>" give the confirmation text "<a>", newline,
        ' "End:", newline, "</a>".
        ek = ek + "End:" + Environment.NewLine + DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).Text
        DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).BackColor = Color.Yellow

    End Sub

    ''' <summary>
    ''' Removes both marks. A mark's row colour is restored only when it was set in the current
    ''' segment. The selected row gets LightSkyBlue back and any other row turns white. Both keys
    ''' then go to -1, which every check here treats as no mark, and ek is emptied.
    ''' </summary>
    Private Sub ClearRangeMarksClick(ByVal sender As Object, ByVal e As EventArgs)
        If eh >= 0 AndAlso ej = currentSegment Then
            Dim n As Integer = GetTreeViewIndexForLinkedNode(eh)
            If n >= 0 Then
                If DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = n Then
                    DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).BackColor = Color.LightSkyBlue
                Else
                    xtv.Controls(n).BackColor = Color.White
                End If
            End If
        End If

        eh = -1

        If ei >= 0 AndAlso rangeEndSegment = currentSegment Then
            Dim m As Integer = GetTreeViewIndexForLinkedNode(ei)
            If m >= 0 Then
                If DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = m Then
                    DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).BackColor = Color.LightSkyBlue
                Else
                    xtv.Controls(m).BackColor = Color.White
                End If
            End If
        End If

        ei = -1
        ek = String.Empty
    End Sub

    ''' <summary>
    ''' Asks for confirmation with ek, then runs DeleteRange on OK. When not registered, db is
    ''' disabled after one run, and that also turns off the Ctrl+B, Ctrl+E and Ctrl+D shortcuts.
    ''' Both marks are reset to -1 whether OK or Cancel was chosen.
    ''' </summary>
    Private Sub DeleteRangeClick(ByVal sender As Object, ByVal e As EventArgs)
        If Form1.xmlfile = String.Empty OrElse Me.xtv.Controls.Count = 0 Then
            Return
        End If

        If eh >= 0 AndAlso ei > 0 Then
            Dim n As DialogResult = DialogResult.Cancel
            n = MessageBox.Show("Confirm delete range. Begin: " + Environment.NewLine + ek, messageBoxCaption, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
            If n = DialogResult.OK Then
                DeleteRange()
                If Not IsRegistered Then
                    ShowMessage("Done. Trial version executes this feature one time only per file.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    db.Enabled = False
                End If
            End If

            eh = -1
            ei = -1
        End If
    End Sub

    ''' <summary>
    ''' When not registered, ᢄ() runs before anything else. With unsaved changes, the message says
    ''' that the saved file is what gets transformed, and Cancel returns before the XSLT dialog
    ''' opens.
    ''' </summary>
    Private Sub XsltTransformClick(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsRegistered Then ᢄ()

        Dim n As DialogResult
        If DataIsDirty Then
            n = MessageBox.Show("The document has been modified. The last saved version will be transformed. OK to proceed?", messageBoxCaption, MessageBoxButtons.OKCancel, MessageBoxIcon.Information)

            If n = DialogResult.Cancel Then Return
        End If
        Dim xslt As XsltDialog = New XsltDialog()

        xslt.ShowDialog()

    End Sub

    ''' <summary>
    ''' Handles keys in a fixed order. First come the Ctrl+B, Ctrl+E and Ctrl+D range shortcuts,
    ''' gated by db.Enabled. Then come Tab handling, Enter while the find button is highlighted, F1
    ''' and Delete, each of which returns early. Only keys that pass all of these reach the panel
    ''' focus navigation at the end.
    ''' </summary>
    Private Sub FormKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.B AndAlso e.Modifiers = Keys.Control AndAlso db.Enabled Then
            If eh >= 0 Then
                Dim n As Integer = GetTreeViewIndexForLinkedNode(eh)
                If n >= 0 Then
                    xtv.Controls(n).BackColor = Color.White
                End If
            End If

            eh = DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
            ej = currentSegment
            ek = DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).Text + Environment.NewLine
            DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).BackColor = Color.Yellow
        End If

        ' Sets the range end like MarkRangeEndClick. When an end mark already exists, ek is
        ' rebuilt from the on-screen begin row, or emptied when there is no begin mark.
        If e.KeyCode = Keys.E AndAlso e.Modifiers = Keys.Control AndAlso db.Enabled Then
            If ei >= 0 Then
                Dim n As Integer = GetTreeViewIndexForLinkedNode(ei)
                If n >= 0 Then
                    xtv.Controls(n).BackColor = Color.White
                End If

                If eh >= 0 Then
                    ek = xtv.Controls(GetTreeViewIndexForLinkedNode(eh)).Text + Environment.NewLine
                Else
                    ek = String.Empty

                End If
            End If

            ei = DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
            rangeEndSegment = currentSegment
            ek = ek + "End:" + Environment.NewLine + DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).Text
            DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).BackColor = Color.Yellow
        End If

        ' Same as DeleteRangeClick: it needs both marks and resets both keys whatever the answer.
        If e.KeyCode = Keys.D AndAlso e.Modifiers = Keys.Control AndAlso db.Enabled AndAlso eh >= 0 AndAlso ei > 0 Then
            Dim n As DialogResult = DialogResult.Cancel
            n = MessageBox.Show("Confirm delete range. Begin: " + Environment.NewLine + ek, messageBoxCaption, MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
            If (n = DialogResult.OK) Then
                DeleteRange()
                If Not IsRegistered Then
                    ShowMessage("Done. Trial version executes this feature one time only per file.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    db.Enabled = False
                End If
            End If
            eh = -1
            ei = -1
        End If

        ' Tab on an EndElement row, or Shift+Tab anywhere, keeps the focus on the selected tree
        ' row and restores its selection colour, so focus never moves into the panel.
        If (e.KeyCode = Keys.Tab AndAlso xtv.SelectedNode IsNot Nothing AndAlso getnodeType(DirectCast(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey) = "EndElement") OrElse (e.KeyCode = Keys.Tab AndAlso e.Modifiers = Keys.Shift) Then
            e.Handled = True

            xtv.SelectedNode.Focus()
            xtv.SelectedNode.BackColor = Color.LightSkyBlue
            Return
        End If

        ' Enter is swallowed while the find button shows DeepSkyBlue and focus is not on a panel
        ' control past index 1.
        If e.KeyCode = Keys.Enter AndAlso hy() < 2 AndAlso findStripButton.BackColor = Color.DeepSkyBlue Then
            e.Handled = True
            Return
        End If

        ' When a search string is set and the message grid has rows, the form is sent back and
        ' help opens at a topic. The local help file opens at "Finding.htm"; the copy under
        ' Program Files opens at "Exitcodes.htm". Otherwise help opens at its default page.
        If e.KeyCode = Keys.F1 Then

            If Not String.IsNullOrEmpty(Form1.textSearchString) AndAlso errorGrid.Rows.Count > 0 Then
                Me.SendToBack()

                If IO.File.Exists(Application.StartupPath + "\taltenex.chm") Then
                    Help.ShowHelp(New RichTextBox(), Application.StartupPath + "\taltenex.chm", HelpNavigator.Topic, "Finding.htm")
                Else
                    Dim helpPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                    helpPath = helpPath + "\Garnolor\taltenex.chm"

                    If IO.File.Exists(helpPath) Then
                        Help.ShowHelp(New RichTextBox(), helpPath, HelpNavigator.Topic, "Exitcodes.htm")
                    Else
                        MessageBox.Show(Application.StartupPath + "\taltenex.chm not found.")
                    End If
                End If
                Return
            End If


            ' No existence check is made here, so a missing help file is left to Help.ShowHelp.
            Help.ShowHelp(New RichTextBox(), Application.StartupPath + "\taltenex.chm")

            e.Handled = True
            Return
        End If

        ' Delete acts on the node only while it shows the LightSkyBlue selection colour.
        ' The selected node is checked first: with no file loaded there is none, and Delete typed anywhere else threw.
        If e.KeyCode = Keys.Delete AndAlso xtv.SelectedNode IsNot Nothing AndAlso xtv.SelectedNode.BackColor = Color.LightSkyBlue Then
            Delete(False, True, DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
            e.Handled = True
            Return
        End If

        ' Keys not handled above are marked unhandled, so they also reach the focused control.
        e.Handled = False

        ' Focus moves index into gbx.Controls by offsets of ±2 and into xtv.Controls. When such an
        ' index or lookup fails, the listed exceptions are swallowed and focus stays where it was.
        Try
            ' n is the focused panel index, or -1 when the focus is outside the panel.
            Dim n As Integer = hy()
            If n > 0 OrElse fi OrElse panelEndReached Then

                ' Tab with fi set steps focus back two controls, or from outside the panel to the
                ' panel's last control. Then, unless ff is set, or when panelEndReached is set,
                ' focus returns to the selected tree row with the caret at its start.
                If e.KeyCode = Keys.Tab Then

                    If fi Then
                        If n > 0 Then
                            gbx.Controls(n - 2).Focus()
                        ElseIf n = -1 Then
                            fh = True
                            gbx.Controls(gbx.Controls.Count - 1).Focus()
                        End If
                    End If

                    If (n > 0 AndAlso Not ff) OrElse panelEndReached Then
                        xtv.SelectedNode.Focus()

                        xtv.SelectedNode.BackColor = Color.LightSkyBlue

                        xtv.SelectedNode.SelectionStart = 0
                        xtv.SelectedNode.SelectionLength = 0
                        ff = False
                    End If
                End If
            End If


            ' Down, Return and PageDown move focus forward two controls at a time. At the last
            ' control, or when the panel has 3 controls or fewer, focus stays and panelEndReached is set.
            If n > 0 AndAlso Not fc Then

                ' Keys.Next is PageDown, which always ends at the current control and sets
                ' panelEndReached. Example with controls 0 to 7: Down from 2 goes to 4 and then 6.
                ' From 6, which is neither at most Count-3 nor Count-1, focus goes back to 2.
                If ((e.KeyCode = Keys.Down) OrElse (e.KeyCode = Keys.Return)) OrElse (e.KeyCode = Keys.Next) Then
                    If ((gbx.Controls.Count <= 3) OrElse panelEndReached) OrElse ((n = gbx.Controls.Count - 1) OrElse (e.KeyCode = Keys.Next)) Then
                        panelEndReached = True
                        ' The caret of the last selected tree row is put at its start.
                        DirectCast(Me.xtv.Controls(Me.xtv.LastSelectedNodeIndex), RichTextBox).SelectionStart = 0
                        DirectCast(Me.xtv.Controls(Me.xtv.LastSelectedNodeIndex), RichTextBox).SelectionLength = 0
                    ElseIf n <= gbx.Controls.Count - 3 AndAlso Not (e.KeyCode = Keys.Next) Then
                        gbx.Controls((n + 2)).Focus()
                        panelEndReached = False
                    Else
                        gbx.Controls(2).Focus()
                    End If
                End If
            End If

            If n > 0 Then
                ' Keys.Prior is PageUp. Example with more than 3 controls and fg clear: Up from 6
                ' goes to 4, from 4 to 2, and from 2 to 1, which also sets fg. At index 3 neither
                ' branch applies and focus stays.
                If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Prior Then

                    If (gbx.Controls.Count <= 3) OrElse fg OrElse (n = 2) OrElse e.KeyCode = Keys.Prior Then
                        gbx.Controls(1).Focus()
                        fg = True
                    ElseIf n >= 4 AndAlso Not (e.KeyCode = Keys.Prior) Then
                        gbx.Controls(n - 2).Focus()
                        fg = False
                    End If
                End If
            End If

        Catch indexError As IndexOutOfRangeException
        Catch argumentError As ArgumentOutOfRangeException
        Catch nullError As NullReferenceException
        Catch keyError As KeyNotFoundException
        End Try

        ' Both flags are cleared after every key that gets this far. Keys that returned early
        ' above leave them as they were.
        ff = False
        fc = False

    End Sub

    ''' <summary>
    ''' Turns scroll-bar movement into paging of the tree. Steps page through NavigateList while
    ''' LargeChange equals scrollPageSize; otherwise, if fl is set, the code jumps through
    ''' GotoPosition. Thumb values are scaled by scrollDivisor.
    ''' </summary>
    Private Sub VerticalScrollBarScroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        If e.NewValue >= totalNodeCount Then Return

        ' The whole document is on screen: the top node has key GetTopListStart() and the bottom node is the
        ' last topList item. The bar is pinned to its minimum.
        If DirectCast(Me.xtv.TopNode, TalteNexTreeNode).linkedXmlKey = GetTopListStart() AndAlso DirectCast(Me.xtv.BottomNode, TalteNexTreeNode).linkedXmlKey = topList.Items.Count - 1 Then
            vScroll.Value = vScroll.Minimum
            vScrollPosition = vScroll.Minimum
            Return
        End If

        ' When the last topList row is already shown, a value in the final page of the bar does
        ' nothing.
        If e.NewValue >= vScroll.Maximum - vScroll.LargeChange AndAlso DirectCast(Me.xtv.BottomNode, TalteNexTreeNode).linkedXmlKey = topList.Items.Count - 1 Then Return

        If totalNodeCount = 0 Then Return

        ' Integer division: 10,000 nodes with a divisor of 100 give a Maximum of 100.
        vScroll.Maximum = CInt((totalNodeCount \ scrollDivisor))
        If e.OldValue <> e.NewValue Then


            If e.Type = ScrollEventType.LargeDecrement OrElse e.Type = ScrollEventType.SmallDecrement Then
                ' When LargeChange equals scrollPageSize, steps page through NavigateList. Otherwise, if fl is set, the
                ' new value is passed to GotoPosition.
                If vScroll.LargeChange = scrollPageSize Then

                    ' With no rows recorded as shown, an error message is shown and the tree pages
                    ' forward from the selected row.
                    If shownRowKeys.Items.Count = 0 Then
                        ShowMessage("Internal error.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        NavigateList(1, Keys.Next, DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
                        ShowNodeDetail(Nothing, Nothing)
                    Else
                        ' In segment 0 with the list start at the top there is nothing above, so
                        ' no paging is done.
                        If currentSegment = 0 AndAlso DirectCast(Me.xtv.TopNode, TalteNexTreeNode).linkedXmlKey = GetTopListStart() Then
                            Return
                        End If

                        ' Pages backward from the key of the first shown row.
                        NavigateList(2, Keys.Prior, CInt(shownRowKeys.Items(0)))
                        ShowNodeDetail(Nothing, Nothing)
                    End If

                ElseIf fl Then
                    GotoPosition(CObj(e.NewValue))
                End If

            ElseIf e.Type = ScrollEventType.LargeIncrement OrElse e.Type = ScrollEventType.SmallIncrement Then
                If vScroll.LargeChange = scrollPageSize Then
                    ' Pages forward from the key of the last row in the tree.
                    NavigateList(1, Keys.Next, DirectCast(xtv.Controls(GetLastTreeViewIndex()), TalteNexTreeNode).linkedXmlKey)
                    ShowNodeDetail(Nothing, Nothing)
                ElseIf fl Then
                    GotoPosition(CObj(e.NewValue))
                End If

            ElseIf e.Type = ScrollEventType.ThumbPosition AndAlso fl Then

                ' The thumb value is mapped through ThumbValueToNode; a negative result keeps the raw value.
                ' (ThumbValueToNode, missing: the thumb value times the scroll divisor scrollDivisor is the node number it stands for.)
                Dim p As Integer = CInt(Math.Min(CLng(e.NewValue) * scrollDivisor, CLng(Integer.MaxValue)))
                If p >= 0 Then
                    e.NewValue = p
                End If

                If e.NewValue >= vScroll.Maximum - vScroll.LargeChange AndAlso DirectCast(Me.xtv.BottomNode, TalteNexTreeNode).linkedXmlKey = topList.Items.Count - 1 Then Return

                GotoPosition(CObj(e.NewValue))
            End If

        Else

            ' An unchanged value still counts when the thumb is dropped at the minimum, which goes
            ' to the start of the list through NavigateList with Keys.Home and key -1.
            If e.Type = ScrollEventType.ThumbPosition Then

                If e.NewValue = vScroll.Minimum Then
                    NavigateList(2, Keys.Home, -1)
                    ShowNodeDetail(Nothing, Nothing)
                Else
                    If fl Then GotoPosition(CObj(e.NewValue))
                End If
            End If
        End If
        ' After handling, the bar shows vScrollPosition rather than the value the user moved it
        ' to. The early returns above skip this.
        vScroll.Value = vScrollPosition
    End Sub

    ''' <summary>
    ''' Example: with Maximum 100 and LargeChange 10, a vScrollPosition of 95 is above 91, so the
    ''' value is not snapped back.
    ''' </summary>
    Private Sub VerticalScrollBarValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Any value change other than to 0 snaps back to vScrollPosition while vScrollPosition is within the node count
        ' and a value the bar keeps: once a delete has shrunk the bar, a higher one is moved down again, and the
        ' snap back would never end.
        If vScroll.Value > 0 AndAlso vScroll.Value <> vScrollPosition AndAlso vScrollPosition <= totalNodeCount AndAlso
            vScrollPosition <= vScroll.Maximum - vScroll.LargeChange + 1 Then vScroll.Value = vScrollPosition
    End Sub
#End Region

    ''' <summary>
    ''' Replaces the five XML special characters with their entity references, e.g. a&lt;"b"&gt;
    ''' becomes a&amp;lt;&amp;quot;b&amp;quot;&amp;gt;. It is Shared, so it can be called without a
    ''' form instance.
    ''' </summary>
    Friend Shared Function ContractEntities(ByVal text As String) As String
        ' "&" must be replaced first; otherwise the "&" of the later entities would be escaped
        ' again. For example, "<" would become "&amp;lt;" instead of "&lt;".
        text = text.Replace("&", "&amp;")
        text = text.Replace("<", "&lt;")
        text = text.Replace(">", "&gt;")
        text = text.Replace(Microsoft.VisualBasic.ChrW(34), "&quot;")
        text = text.Replace("'", "&apos;")
        Return text
    End Function

    ''' <summary>
    ''' Ignored while a managed or unmanaged debugger is attached, or when IsCloseTraversable()
    ''' returns False. Only the first dropped path is used. Yes saves first, No discards changes and
    ''' Cancel stops. The previous file name is kept in previousXmlFile before OpenFile loads the
    ''' new one, and any exception is reported with the file name.
    ''' </summary>
    Private Sub FormDragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If Debugger.IsAttached OrElse NativeMethods.unmanagedDebuggerPresent() Then Return

        If Not IsCloseTraversable() Then Return

        Dim files As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())  ' Just deal with the first file.
        Dim droppedFile As String = files(0)
        Try
            If IO.File.Exists(droppedFile) Then

                Dim n As System.Windows.Forms.DialogResult = DialogResult.Abort
                If DataIsDirty Then
                    n = MessageBox.Show("The text has changed in " + Form1.xmlfile + ". Save changes?", messageBoxCaption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                    If n = DialogResult.Yes Then
                        Save_Xml_File(Nothing, Nothing)
                    End If
                End If

                ' n starts as Abort, so a document without changes never stops here.
                If n = DialogResult.Cancel Then Return

                DataIsDirty = False
                previousXmlFile = xmlfile
                xmlfile = droppedFile
                recentDirectory = New FileInfo(xmlfile).DirectoryName
                OpenFile()
            End If
        Catch loadError As Exception
            MessageBox.Show("Unable to load " & droppedFile & Environment.NewLine & loadError.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub

    ''' <summary>
    ''' Only file drops get an effect. Other data keeps the default of none, so those drops are
    ''' refused.
    ''' </summary>
    Private Sub FormDragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop, False) Then
            e.Effect = DragDropEffects.All          ' Ok, go ahead and accept the data that has been dropped.
        End If
    End Sub

    ''' <summary>
    ''' Moves every tree child horizontally. An unchanged value does nothing.
    ''' </summary>
    Private Sub HorizontalScrollBarScroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        If e.NewValue = e.OldValue Then Return

        For Each childControl As Control In xtv.Controls
            ' At position 0 the indentation is restored: 11 px plus 7 px per unit returned by getNodeCount.
            ' E.g. 3 gives xtv.Left + 32. At any other position, every child is shifted left by the
            ' scroll value and indentation is not applied.
            If e.NewValue = 0 Then
                childControl.Left = xtv.Left + 11
                If childControl.GetType().Name = "TalteNexTreeNode" Then
                    childControl.Left += getNodeCount(DirectCast(childControl, TalteNexTreeNode).linkedXmlKey) * 7
                End If
            Else
                childControl.Left = e.NewValue * -1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shows InBox modally at the given screen position and returns Form1.inputBoxValue, which is
    ''' read only after the dialog has closed, so the dialog has to set it first.
    ''' </summary>
    Private Function ShowInputBox(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal xPos As Integer, ByVal yPos As Integer) As String

        Dim inputDialog As Form = New InBox(prompt, title, defaultResponse, xPos, yPos)

        inputDialog.ShowDialog()
        Return Form1.inputBoxValue
    End Function

    ''' <summary>
    ''' Asks for a node number and jumps there with GotoPosition. The input box is placed below the
    ''' selected row, so a row must be selected.
    ''' </summary>
    Private Sub GoToNodeClick(ByVal sender As Object, ByVal e As EventArgs)
        If sender IsNot Nothing Then errorTrace = sender.ToString()

        Dim prompt As String = "Navigate to Node Number:" + Environment.NewLine + "(" + totalNodeCount.ToString + " nodes including End Elements."
        Dim n As String = ShowInputBox(prompt, "", "", 300, Me.xtv.SelectedNode.Bounds.Bottom)

        If String.IsNullOrEmpty(n.Trim()) Then Return

        Dim candidateNode As Integer = 0
        ' Text that is not a number fails TryParse and leaves candidateNode at 0, so "abc" goes to
        ' position 0. Only a parsed value below 0 or above totalNodeCount returns.
        If (Int32.TryParse(n, candidateNode)) Then
            If candidateNode < 0 OrElse candidateNode > totalNodeCount Then
                Return
            End If
        End If

        GotoPosition(CObj(candidateNode))

        ' A number equal to totalNodeCount also selects the bottom row.
        If candidateNode = totalNodeCount Then
            xtv.SelectedNode = xtv.BottomNode
        End If
    End Sub

#Region "File Menu handlers"
    ''' <summary>
    ''' Picks a file and strips illegal characters from it on a BackgroundWorker. The chosen file
    ''' must not be the open document.
    ''' </summary>
    Private Sub OpenAndStripIllegalClick(ByVal sender As Object, ByVal e As EventArgs)
        If sender IsNot Nothing Then errorTrace = sender.ToString()

        ' The Recent folder is treated like an unset directory: GetMRU() is asked first, and Recent is
        ' used only if it returns nothing.
        If String.IsNullOrEmpty(recentDirectory) OrElse recentDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Recent) Then
            recentDirectory = GetMRU()
            If String.IsNullOrEmpty(recentDirectory) Then
                recentDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Recent)
            End If
        End If

        Dim fd As New OpenFileDialog()
        fd.InitialDirectory = recentDirectory
        fd.Filter = "xml files (*.xml)|*.xml|All files (*.*)|*.*"
        fd.RestoreDirectory = True
        fd.CheckFileExists = True
        If fd.ShowDialog() = DialogResult.OK Then
            If xmlfile <> String.Empty AndAlso fd.FileName = xmlfile Then
                ShowMessage("The selected file must be closed.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        Else
            Return
        End If

        ' Example of the message: a limit of 5,000,000 shows "5 MB" and a limit of 500,000 shows
        ' "500 Kb". Division is by integers, so 2,500,000 shows "2 MB".
        If Not IsRegistered AndAlso IsTrialOver Then
            If New FileInfo(fd.FileName).Length > MAXBIGFILESIZE Then
                MessageBox.Show("Not available in trial if file size exceeds " & String.Format(If(MAXBIGFILESIZE >= 1000000, "{0:N0} MB", "{0:N0} Kb"), If(MAXBIGFILESIZE >= 1000000, MAXBIGFILESIZE \ 1000000, MAXBIGFILESIZE \ 1000)), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If

        Dim sicd As New StripIllegalDialog()
        Dim sir = sicd.ShowDialog()
        If sir <> DialogResult.OK Then Return

        ' The current document's name, node count and encoding are saved in the tool fields before
        ' xmlfile is replaced.
        toolOpenDocument = xmlfile : toolNodeCount = totalNodeCount : toolEncoding = enc
        xmlfile = fd.FileName
        Me.Edit_Cut.Enabled = False
        Me.Cursor = Cursors.WaitCursor

        If errorGrid.Rows.Count > 0 Then errorGrid.Rows(0).Cells(0).Value = "Processing..."

        ' While the job runs, the window cannot be closed or resized, and the menus and the
        ' recent-files combo are disabled.
        Me.ControlBox = False
        Me.FormBorderStyle = FormBorderStyle.FixedSingle

        SetMenuState(True)

        InsertMenuItem.Enabled = False
        FileMenuItem.Enabled = False
        EditMenuItem.Enabled = False

        recentFilesCombo.Enabled = False
        nextPathtoolStripButton.Enabled = False

        statusStrip1.Items("Deleted").Text = String.Empty
        ' fragCounter is added to the status strip and fragmentCounter starts at 0 for the new
        ' run.
        statusStrip1.Items.Add(fragCounter)
        fragmentCounter = 0

        statusStrip1.Items("Filename").Text = New FileInfo(xmlfile).Name

        Dim size As String = String.Format("{0:N0}", New FileInfo(xmlfile).Length) + " bytes"

        statusStrip1.Items("Filesize").Text = size

        ' Cleared so the new run does not start out cancelled.
        indexingCancelled = False

        indexingDialog = New IndexDialog()
        indexingDialog.Show()
        indexingDialog.Refresh()

        ' StripIllegalChars runs on the worker thread and reports through
        ' IllegalCharsProgressChanged, and BackgroundWorkerDone runs at the end. All handlers are
        ' attached before RunWorkerAsync, and this method returns without waiting for the worker.
        bw = New BackgroundWorker()

        bw.WorkerReportsProgress = True
        bw.WorkerSupportsCancellation = True

        AddHandler bw.ProgressChanged, AddressOf IllegalCharsProgressChanged
        AddHandler bw.RunWorkerCompleted, AddressOf BackgroundWorkerDone

        AddHandler bw.DoWork, AddressOf StripIllegalChars
        bw.RunWorkerAsync()


    End Sub
#End Region

    ''' <summary>
    ''' Index in the node panel of the control that has the focus, or -1 when none of its controls
    ''' has it (for example while the tree has the focus).
    ''' </summary>
    Private Function hy() As Integer
        ' Controls are checked from index 0 and the first match wins. ContainsFocus also counts a
        ' control whose child has the focus.
        If gbx Is Nothing Then Return -1
        For i As Integer = 0 To gbx.Controls.Count - 1
            If gbx.Controls(i).Focused OrElse gbx.Controls(i).ContainsFocus Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' A click in a node-panel box makes it the box being edited, like entering it does: it gets the
    ''' focus and the edit colour. Delete Attribute and Rename Attribute act on the focused box, so
    ''' they are enabled only for an attribute box; attributes of the XmlDeclaration cannot be removed.
    ''' </summary>
    Private Sub textBox2_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim box As Control = TryCast(sender, Control)
        If box Is Nothing Then Return
        If Not box.Focused Then box.Focus()
        box.BackColor = Color.Cornsilk

        ' A control counts as an attribute box when its Tag text begins with "Attribute". Rename
        ' follows this test directly.
        Dim isAttribute As Boolean = box.Tag IsNot Nothing AndAlso box.Tag.ToString().StartsWith("Attribute")
        Edit_RenameAttribute.Enabled = isAttribute
        If isAttribute AndAlso xtv.SelectedNode IsNot Nothing AndAlso getnodeType(DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey) = "XmlDeclaration" Then
            Edit_DeleteAttribute.Enabled = False
        Else
            Edit_DeleteAttribute.Enabled = isAttribute
        End If
    End Sub

    ''' <summary>
    ''' After the message grid changes size, the current row is scrolled back into view when it no
    ''' longer shows, e.g. when the grid is made smaller while a row near its bottom is selected.
    ''' </summary>
    Private Sub errorGrid_Resize(ByVal sender As Object, ByVal e As EventArgs)
        If errorGrid.Rows.Count = 0 OrElse errorGrid.CurrentRow Is Nothing Then Return
        Dim shownRows As Integer = errorGrid.DisplayedRowCount(False)
        ' With no room for a whole row there is nothing to scroll to.
        If shownRows <= 0 Then Return
        Dim firstRow As Integer = errorGrid.FirstDisplayedScrollingRowIndex
        Dim currentRow As Integer = errorGrid.CurrentRow.Index
        If firstRow < 0 OrElse currentRow < firstRow OrElse currentRow >= firstRow + shownRows Then
            Try
                ' Puts the current row at the bottom of the view. Example: current row 40 with 10
                ' rows shown sets the first displayed row to 31.
                errorGrid.FirstDisplayedScrollingRowIndex = Math.Max(0, currentRow - shownRows + 1)
            Catch ex As InvalidOperationException
                ' The grid refuses to scroll while it has no displayable area.
            End Try
        End If
    End Sub

#Region "Member variables for the sake of completion"

#End Region
End Class
