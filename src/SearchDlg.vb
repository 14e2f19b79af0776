''' <summary>
''' A find-and-replace dialog that loads its controls from shared fields on Form1 when it opens and,
''' on Find or Find All, writes the chosen text, path, replace mode and node options back to those
''' same fields before closing. The load handler fills the path combo from Form1.PathList and the
''' two history combos from Form1.TextSearchItems and Form1.TextReplaceItems. The two button
''' handlers then update those lists as most-recent-last histories capped at 25 entries. The
''' selected tab decides whether the request is a replace. The path text box filters the path combo
''' by case-insensitive substring.
''' </summary>
Friend Class SearchDlg

    Friend Sub New()
        InitializeComponent()
    End Sub

#Region " Event handlers "
    Private Sub SearchDlg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' The text-node checkbox is hidden, but its Checked value is reloaded from Form1 further
        ' down and saved again on Find, so the setting still carries over between openings.
        chkText.Checked = False
        chkText.Visible = False
        CenterToParent()
        Dim i As Integer
        Dim pathText As String
        ' Path search is offered only when XML path processing is on and at least one path exists;
        ' otherwise all path controls are disabled.
        If Form1.ProcessXmlPaths AndAlso Form1.PathList.Count > 0 Then
            txtPath.Enabled = True
            ' The path checkbox starts ticked only if a search path was stored by a previous Find.
            If String.IsNullOrEmpty(Form1.textSearchPath) Then
                chkSearchPath.Checked = False
            Else
                chkSearchPath.Checked = True
            End If
            lblPathCount.Text = "(" & Form1.PathList.Count.ToString & " paths)"
            cboPath.Enabled = True
            For i = 0 To Form1.PathList.Count - 1
                ' Each PathList entry is an array of names in the reverse of display order. It is
                ' copied before reversing so Form1's own array is left untouched; for example,
                ' {"item","items","root"} becomes "/root/items/item".
                Dim parts(Form1.PathList(i).Length - 1) As String
                Form1.PathList(i).CopyTo(parts, 0)
                Array.Reverse(parts)
                pathText = "/" & String.Join("/", parts)
                cboPath.Items.Add(pathText)
            Next
            ' Both 0 and the -1 stored when path search was off fall through to selecting the
            ' first path.
            If Form1.textSearchPathIndex > 0 Then
                cboPath.SelectedIndex = Form1.textSearchPathIndex
            Else
                cboPath.SelectedIndex = 0
            End If
            ' Clears the text highlight that selecting an item leaves in the combo's edit box.
            cboPath.SelectionStart = 0 : cboPath.SelectionLength = 0
            lblPathMessage.Text = ""
        Else
            txtPath.Enabled = False
            chkSearchPath.Enabled = False
            cboPath.Enabled = False
            lblPathMessage.Text = "Path controls enabled if Process XML Paths is selected (options dialog)."
        End If

        tabControl1.SelectedIndex = 0
        chkCaseSensitive.Checked = Form1.textSearchCase
        chkText.Checked = Form1.textSearchXmlNodes.Text
        chkComment.Checked = Form1.textSearchXmlNodes.Comment
        chkCdata.Checked = Form1.textSearchXmlNodes.Cdata
        chkIgnoreTagnames.Checked = Form1.IgnoreTagNames
        chkIgnoreAttributes.Checked = Form1.IgnoreAttributes
        chkCount.Checked = Form1.findAllCountOnly
        ' Walks the history from its end so that RemoveAt never shifts an entry not yet visited,
        ' and so the combo lists the most recent search first. For example, history {"a","  ","b"}
        ' drops the blank entry and shows "b" then "a".
        If Form1.TextSearchItems.Count > 0 Then
            For i = Form1.TextSearchItems.Count - 1 To 0 Step -1
                If String.IsNullOrEmpty(Form1.TextSearchItems(i).ToString.Trim) Then
                    Form1.TextSearchItems.RemoveAt(i)
                Else
                    cboTextStrings.Items.Add(Form1.TextSearchItems(i).ToString)
                End If
            Next
        End If
        ' A blank entry is always added last; selecting index 0 shows the most recent search, or
        ' the blank entry when there is no history.
        cboTextStrings.Items.Add(String.Empty)
        cboTextStrings.SelectedIndex = 0
        If Form1.TextReplaceItems.Count > 0 Then
            For i = Form1.TextReplaceItems.Count - 1 To 0 Step -1
                If String.IsNullOrEmpty(Form1.TextReplaceItems(i).ToString.Trim) Then
                    Form1.TextReplaceItems.RemoveAt(i)
                Else
                    cboReplaceStrings.Items.Add(Form1.TextReplaceItems(i).ToString)
                End If
            Next
        End If
        cboReplaceStrings.Items.Add(String.Empty)
        cboReplaceStrings.SelectedIndex = 0
        txtMaxResults.Text = Form1.maxSearchRows.ToString
        ' txtPath's handlers are attached only after cboPath has been filled, because both
        ' handlers scan its items.
        AddHandler txtPath.KeyUp, AddressOf txtPath_KeyUp
        AddHandler txtPath.TextChanged, AddressOf txtPath_TextChanged

    End Sub

    ''' <summary>
    ''' Input is clamped to 5000. Text that does not parse leaves maxRows at 0 and the box
    ''' unchanged. Assigning "5000" raises this event once more, which parses to 5000 and stops.
    ''' </summary>
    Private Sub txtMaxResults_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim maxRows As Integer = 0
        Integer.TryParse(CType(sender, TextBox).Text, maxRows)
        If maxRows > 5000 Then txtMaxResults.Text = "5000"
    End Sub

    Private Sub SearchDlg_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Focus moves to the search text box each time the dialog is activated.
        cboTextStrings.Focus()
    End Sub

    Private Sub cancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Close()
    End Sub

    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Setting DialogResult to None keeps a modal dialog open after this click, so the user can
        ' type the missing text.
        If String.IsNullOrEmpty(cboTextStrings.Text) Then
            MessageBox.Show("Text to find is missing.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.DialogResult = System.Windows.Forms.DialogResult.None
            Exit Sub
        End If
        ' A trailing slash is trimmed, so "/root/items/" is stored as "/root/items". The stored
        ' index is the combo's SelectedIndex, which is -1 when the typed path matches no item.
        If chkSearchPath.Checked Then
            Form1.textSearchPathIndex = cboPath.SelectedIndex
            If cboPath.Text.EndsWith("/") Then cboPath.Text = cboPath.Text.Remove(cboPath.Text.Length - 1, 1)
            Form1.textSearchPath = cboPath.Text
        Else
            Form1.textSearchPath = String.Empty
            Form1.textSearchPathIndex = -1
        End If

        ' Tab index 1 is the replace page; any other tab clears the replace string and the flag.
        If tabControl1.SelectedIndex = 1 Then
            Form1.textReplaceString = cboReplaceStrings.Text
            Form1.textReplace = True
        Else
            Form1.textReplaceString = String.Empty
            Form1.textReplace = False
        End If

        Form1.textSearchString = cboTextStrings.Text
        Form1.textSearchCase = chkCaseSensitive.Checked
        ' Find Next always clears both findAll and the count-only flag, whatever chkCount shows.
        Form1.findAll = False
        Form1.findAllCountOnly = False
        Dim itemText As String = String.Empty
        ' The history is kept most-recent-last. New text is appended and the oldest entry at index
        ' 0 is dropped past 25, so a 26th search removes the first. Known text is moved to the
        ' end. ExistsCombo checks the combo's items, which mirror the list as loaded.
        If Not ExistsCombo(cboTextStrings.Text) Then
            Form1.TextSearchItems.Add(cboTextStrings.Text)
            If Form1.TextSearchItems.Count > 25 Then
                Form1.TextSearchItems.RemoveAt(0)
            End If
        Else
            itemText = cboTextStrings.Text
            Dim index As Integer = Form1.TextSearchItems.IndexOf(itemText, 0)
            If index >= 0 Then
                Form1.TextSearchItems.RemoveAt(index)
                Form1.TextSearchItems.Add(itemText)
            End If
        End If

        ' The replace combo always holds a blank entry, so an empty replace string counts as
        ' present and is never added. IndexOf then returns -1 for it, because blanks were pruned
        ' at load, so nothing is moved.
        If Not cboReplaceStrings.Items.Contains(cboReplaceStrings.Text) Then
            Form1.TextReplaceItems.Add(cboReplaceStrings.Text)
            If Form1.TextReplaceItems.Count > 25 Then
                Form1.TextReplaceItems.RemoveAt(0)
            End If
        Else
            itemText = cboReplaceStrings.Text
            Dim index As Integer = Form1.TextReplaceItems.IndexOf(itemText, 0)
            If index >= 0 Then
                Form1.TextReplaceItems.RemoveAt(index)
                Form1.TextReplaceItems.Add(itemText)
            End If
        End If
        ' Node-type and ignore options are saved the same way by both buttons.
        Form1.textSearchXmlNodes.Text = chkText.Checked
        Form1.textSearchXmlNodes.Comment = chkComment.Checked
        Form1.textSearchXmlNodes.Cdata = chkCdata.Checked
        Form1.IgnoreTagNames = chkIgnoreTagnames.Checked
        Form1.IgnoreAttributes = chkIgnoreAttributes.Checked
        Me.Close()
    End Sub

    ''' <summary>
    ''' Mirrors btnFind_Click, except that findAll is set, count-only comes from chkCount, and the
    ''' max-results box is read.
    ''' </summary>
    Private Sub btnFindAll_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If String.IsNullOrEmpty(cboTextStrings.Text) Then
            MessageBox.Show("Text to find is missing.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.DialogResult = System.Windows.Forms.DialogResult.None
            Exit Sub
        End If
        If chkSearchPath.Checked Then
            Form1.textSearchPathIndex = cboPath.SelectedIndex
            If cboPath.Text.EndsWith("/") Then cboPath.Text = cboPath.Text.Remove(cboPath.Text.Length - 1, 1)
            Form1.textSearchPath = cboPath.Text
        Else
            Form1.textSearchPath = String.Empty
            Form1.textSearchPathIndex = -1
        End If

        If tabControl1.SelectedIndex = 1 Then
            Form1.textReplaceString = cboReplaceStrings.Text
            Form1.textReplace = True
        Else
            Form1.textReplaceString = String.Empty
            Form1.textReplace = False
        End If

        Form1.textSearchCase = chkCaseSensitive.Checked
        Form1.findAll = True
        Form1.textSearchString = cboTextStrings.Text
        Form1.findAllCountOnly = chkCount.Checked
        ' When the text is not a number, TryParse stores 0 in maxSearchRows.
        Integer.TryParse(txtMaxResults.Text, Form1.maxSearchRows)
        Dim itemText As String = String.Empty
        If Not ExistsCombo(cboTextStrings.Text) Then
            Form1.TextSearchItems.Add(cboTextStrings.Text)
            If Form1.TextSearchItems.Count > 25 Then
                Form1.TextSearchItems.RemoveAt(0)
            End If
        Else
            itemText = cboTextStrings.Text
            Dim index As Integer = Form1.TextSearchItems.IndexOf(itemText, 0)
            If index >= 0 Then
                Form1.TextSearchItems.RemoveAt(index)
                Form1.TextSearchItems.Add(itemText)
            End If
        End If

        If Not cboReplaceStrings.Items.Contains(cboReplaceStrings.Text) Then
            Form1.TextReplaceItems.Add(cboReplaceStrings.Text)
            If Form1.TextReplaceItems.Count > 25 Then
                Form1.TextReplaceItems.RemoveAt(0)
            End If
        Else
            itemText = cboReplaceStrings.Text
            Dim index As Integer = Form1.TextReplaceItems.IndexOf(itemText, 0)
            If index >= 0 Then
                Form1.TextReplaceItems.RemoveAt(index)
                Form1.TextReplaceItems.Add(itemText)
            End If
        End If
        Form1.textSearchXmlNodes.Text = chkText.Checked
        Form1.textSearchXmlNodes.Comment = chkComment.Checked
        Form1.textSearchXmlNodes.Cdata = chkCdata.Checked
        Form1.IgnoreTagNames = chkIgnoreTagnames.Checked
        Form1.IgnoreAttributes = chkIgnoreAttributes.Checked
        Me.Close()
    End Sub

    Private Sub tabControl1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' The page is chosen by its Name, not its position. Switching to replace leaves
        ' txtMaxResults enabled or disabled as it already was.
        Dim pageName As String = tabControl1.TabPages(tabControl1.SelectedIndex).Name
        Select Case pageName
            Case "tabFind"
                btnFind.Text = "Find Next"
                btnFindAll.Text = "Find All"
                cboReplaceStrings.Enabled = False
                chkCount.Enabled = True
                txtMaxResults.Enabled = True
            Case "tabReplace"
                btnFind.Text = "Replace Next"
                btnFindAll.Text = "Replace All"
                cboReplaceStrings.Enabled = True
                chkCount.Enabled = False
        End Select

    End Sub

    Private Sub SearchDlg_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Each combo stretches so that its right margin equals its left offset within the form
        ' width; with a width of 500 and Left of 12, the width is 476.
        cboTextStrings.Width = Me.Width - cboTextStrings.Left * 2
        cboPath.Width = Me.Width - cboPath.Left * 2
        cboReplaceStrings.Width = Me.Width - cboReplaceStrings.Left * 2
    End Sub

    ''' <summary>
    ''' Selects the first path containing the typed text, ignoring case. Empty text matches every
    ''' item, so it selects the first path; no match leaves the selection as it was.
    ''' </summary>
    Private Sub txtPath_TextChanged(sender As Object, e As EventArgs)
        Dim index, count As Integer
        ' Scan for first path containing text in path box
        index = 0
        count = cboPath.Items.Count
        Dim found As Boolean = False
        For index = 0 To count - 1
            If cboPath.Items(index).ToString.ToLower.Contains(txtPath.Text.ToLower) Then
                found = True : Exit For
            End If
        Next
        If found Then
            cboPath.SelectedIndex = index
        End If
    End Sub

    ''' <summary>
    ''' Enter or Escape hands focus to the path combo. Down searches forward from the item after the
    ''' current one and Up searches backward from the item before it. Neither wraps, so nothing
    ''' happens at either end of the list.
    ''' </summary>
    Private Sub txtPath_KeyUp(sender As Object, e As KeyEventArgs)
        Dim start, index, count As Integer
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Escape Then
            cboPath.Focus() : Exit Sub
        End If
        If e.KeyCode = Keys.Down Then
            start = cboPath.SelectedIndex + 1
            If start >= cboPath.Items.Count Then Exit Sub
            ' Scan for first path containing text in path box
            index = 0
            count = cboPath.Items.Count
            Dim found As Boolean = False
            For index = start To count - 1
                If cboPath.Items(index).ToString.ToLower.Contains(txtPath.Text.ToLower) Then
                    found = True : Exit For
                End If
            Next
            If found Then
                cboPath.SelectedIndex = index
            End If
        ElseIf e.KeyCode = Keys.Up Then
            start = cboPath.SelectedIndex - 1
            If start < 0 Then Exit Sub
            ' Scan for next path upward containing text in path box
            index = 0
            Dim found As Boolean = False
            For index = start To 0 Step -1
                If cboPath.Items(index).ToString.ToLower.Contains(txtPath.Text.ToLower) Then
                    found = True : Exit For
                End If
            Next
            If found Then
                cboPath.SelectedIndex = index
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Enter and Escape are reported as handled here, so the form never treats them as accept or
    ''' cancel keys; all other keys get the default handling.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal key As Keys) As Boolean
        If key = Keys.Enter OrElse key = Keys.Escape Then Return True
        Return MyBase.ProcessDialogKey(key)
    End Function

    Private Sub chkCount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Max results can be edited only while count-only is off.
        If chkCount.Checked Then
            txtMaxResults.Enabled = False
        Else
            txtMaxResults.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The comparison is exact and case-sensitive against every combo item, including the blank
    ''' entry.
    ''' </summary>
    Private Function ExistsCombo(ByVal text As String) As Boolean
        Dim i As Integer
        Dim found As Boolean = False
        For i = 0 To cboTextStrings.Items.Count - 1
            If cboTextStrings.Items(i).ToString = text Then
                found = True : Exit For
            End If
        Next
        Return found
    End Function

End Class
