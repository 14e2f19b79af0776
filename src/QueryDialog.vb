' Collects an XPath query and its options in a modal dialog and exchanges them with Form1 through
' that form's fields, read on load and written back on OK. btnNext validates the input, warns when
' free memory looks short for the file, records the expression in Form1's history and closes with
' OK. Every other way out leaves queryState at 0 and DialogResult at Abort, with
' includeCancelEvent telling the two paths apart. F2 opens a multi-line box over the XPath combo
' for long expressions.
Imports System.ComponentModel
Imports System.IO


Public Class QueryDialog

    Private Enum Command
        None = 0
        INITIAL = 1
        [NEXT] = 2
        [ALL] = 3
        CANCEL = 4
    End Enum

    'excludes the restore if the close is Cancel out of this dialog
    Private includeCancelEvent As Boolean = True

    Private Sub dlgFind_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblMemory.Text = "XPath requires sufficient memory to load the entire XML into memory"
        ' KeyPreview lets the form-level KeyUp handler below see keys pressed inside child
        ' controls.
        KeyPreview = True
        CenterToParent()
        chkSaveQuery.Checked = False
        grpFilenames.Enabled = False

        If Form1.NameSpaceURIs IsNot Nothing Then
            lblXpath.Text = Form1.NameSpaceURIs.Count.ToString() & " namespace(s)"
            lblXpath.Text &= " declared in the root. There may be others in the document."
            lblXpath.Text &= Environment.NewLine

            ' if the root has no namespace declaration but the document has some declaration let the user know
            If String.IsNullOrEmpty(Form1.rootNodeNamespace) AndAlso Form1.NameSpaceURIs.Count > 0 Then
                lblXpath.Text &= " XML root has no declared namespace. There may be other namespaces."
            End If
        End If
        lblXpath.Text += "Tip: To query XML and ignore namespaces, use the local-name() function. //*[local-name()='title'] returns all title nodes" & Environment.NewLine & _
        " regardles what or where any namespace declarations occur."

        ' With no namespaces, the combo and its label are hidden; otherwise the first entry, the
        ' default namespace, is preselected.
        If cboNSURI.Items.Count = 0 Then
            cboNSURI.Visible = False
            lblNamespace.Visible = False
        Else
            cboNSURI.SelectedIndex = 0
        End If

        cboXPath.Items.Add(" ")
        If Form1.querySaveFile <> String.Empty Then
            txtQuerySaveFile.Text = Form1.querySaveFile
        End If

        ToolTip1.SetToolTip(cboNSURI, "First namespace is the default. Selecting a different namespace restricts nodeset result to that namespace.")
        ' The blank first entry lets the user clear the encoding, which btnNext turns back into
        ' utf-8; index 1 preselects utf-8.
        cboEncoding.Items.Add("")
        cboEncoding.Items.Add("utf-8")
        cboEncoding.Items.Add("utf-16")
        cboEncoding.Items.Add("iso-8859-1")
        cboEncoding.SelectedIndex = 1


        ' Node list wins when both flags are set and is the fallback when neither is, so treeview
        ' is chosen only when xpathNodeList is False and xpathTreeview is True.
        If Form1.xpathNodeList Then
            rbNodelist.Checked = True
        Else
            If Form1.xpathTreeview Then
                rbTreeview.Checked = True
            Else
                rbNodelist.Checked = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Checks in order and returns on the first failure with the dialog still open: OuterXml limit,
    ''' free memory, save-file name, then the expression. Only a non-blank expression reaches the
    ''' block that writes Form1's fields and closes with OK.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        Dim maxOuter As Integer
        If Not Integer.TryParse(txtMaxOuterXml.Text, maxOuter) Then
            lblMemory.Text = "Maximum OuterXml must be a whole number"
            lblMemory.ForeColor = Color.DarkRed
            Return
        End If
        ' The limit is enforced here only for node list output; for treeview a larger number
        ' passes and is clamped below, e.g. 25000 becomes 10000 silently.
        If rbNodelist.Checked = True AndAlso maxOuter > 10000 Then
            txtMaxOuterXml.Text = "10000"
            lblMemory.Text = "Maximum OuterXml cannot exceed 10,000 characters"
            lblMemory.ForeColor = Color.DarkRed
            Return
        End If

        Dim fi As FileInfo = New FileInfo(Form1.xmlfile)
        ' Integer division gives whole megabytes, remainder dropped: 2,500,000 bytes counts as 2,
        ' anything under 1,000,000 as 0.
        Dim doclength As Long = fi.Length \ 1000000

        ' Any exception from the counter lands in the empty Catch, so the memory check is skipped
        ' and the query goes ahead.
        Try
            Dim ramCount As perfCounter
            ramCount = New perfCounter
            Dim ram As Integer = ramCount.Ram()

            ' AndAlso binds tighter than OrElse, so there are two bands: with 1000 MB or less
            ' free, warn when the file exceeds a third of free memory; above that, a fifth. 900 MB
            ' free warns above 300 MB; 4000 MB free warns above 800 MB.
            If ram <= 1000 AndAlso doclength > ram \ 3 OrElse (ram > 1000 AndAlso doclength > ram \ 5) Then
                If (MessageBox.Show("There may be insufficient memory for XPath with this XML file. The query cannot be stopped unless it runs out of memory. Proceed anyway?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No) Then
                    Return
                End If
            End If

        Catch
            'unknown if performace counter available -- since Vista, a logical OS disk failure does not mean this is unavailable
        End Try

        ' Save file and encoding are stored on Form1 only when saving is ticked; otherwise Form1's
        ' existing values stay.
        If chkSaveQuery.Checked Then
            If String.IsNullOrEmpty(txtQuerySaveFile.Text) Then
                MessageBox.Show("Query Save file name is required.", "TALTENEX", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            Form1.querySaveFile = txtQuerySaveFile.Text.Trim()
            If Not String.IsNullOrEmpty(cboEncoding.Text.Trim()) Then
                Form1.outputFileEncoding = cboEncoding.Text.Trim()
            Else
                Form1.outputFileEncoding = "utf-8"
            End If
            Form1.querySaveFile = txtQuerySaveFile.Text.Trim()
        End If

        If String.IsNullOrEmpty(cboXPath.Text.Trim()) Then
            MessageBox.Show("XPATH expression required.", "TALTENEX", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            ' Clearing the flag before Close stops dlgFind_FormClosed from overwriting queryState
            ' and the OK result.
            Me.includeCancelEvent = False
            Form1.queryState = 1
            Form1.XPathExpr = cboXPath.Text.Trim()
            'add or move to the end of the list
            If txtXpath.Visible Then
                Dim newValue As String = txtXpath.Text
                If Form1.XpathItems.Items.IndexOf(newValue) = -1 Then Form1.XpathItems.Items.Add(newValue)
            Else
                ' From the top (no start index): Mono's FindStringExact(text, 0) never ends on a
                ' list of one item, as the history is on a first query.
                If cboXPath.FindStringExact(cboXPath.Text) = -1 Then
                    Form1.XpathItems.Items.Add(cboXPath.Text)
                    ' History is capped at 100; adding the 101st entry drops index 0, the oldest.
                    If Form1.XpathItems.Items.Count > 100 Then Form1.XpathItems.Items.RemoveAt(0)
                    Form1.queryState = 1
                Else
                    Dim restoreValue As String = cboXPath.Text
                    ' A start index of -1 searches all of Form1's list; a match is removed and
                    ' re-added so the latest expression sits at the end.
                    Dim index As Integer = Form1.XpathItems.FindStringExact(restoreValue, -1)
                    If index >= 0 Then
                        Form1.XpathItems.Items.RemoveAt(index)
                        Form1.XpathItems.Items.Add(restoreValue)
                    End If
                End If
            End If
            Form1.selectedNamespaceIndex = cboNSURI.SelectedIndex
            Form1.NSUri = cboNSURI.Text.Trim()
            If rbNodelist.Checked Then
                Form1.xpathNodeList = True
            Else
                Form1.xpathNodeList = False
            End If
            If rbTreeview.Checked Then
                Form1.xpathTreeview = True
            Else
                Form1.xpathTreeview = False
            End If

            ' Already parsed at the top, so Convert cannot fail; the clamp matters for treeview,
            ' which skipped the earlier check.
            Form1.maxOuterXml = Convert.ToInt32(txtMaxOuterXml.Text)
            If Form1.maxOuterXml > 10000 Then
                Form1.maxOuterXml = 10000
            End If
            DialogResult = System.Windows.Forms.DialogResult.OK
            Close()
        End If

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Form1.queryState = 0
        DialogResult = System.Windows.Forms.DialogResult.Abort
        Close()
    End Sub

    ''' <summary>
    ''' An open dialog used as a save picker: CheckFileExists is off so a new name can be typed, and
    ''' the loaded XML's folder is suggested when that file exists.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseQuerSave.Click
        Dim ofd As OpenFileDialog = New OpenFileDialog
        ofd.Title = "Select Query Save File"
        ofd.FileName = "XpathQuery.txt"
        If System.IO.File.Exists(Form1.xmlfile) Then
            Dim source As FileInfo = New FileInfo(Form1.xmlfile)
            ofd.InitialDirectory = source.DirectoryName
        End If
        ofd.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*"
        ofd.RestoreDirectory = True
        ofd.CheckFileExists = False
        If ofd.ShowDialog() = DialogResult.OK Then
            ' An existing file is deleted at once when the user agrees to replace it; declining or
            ' an IOException returns without changing the chosen name.
            If System.IO.File.Exists(ofd.FileName) Then
                Dim res As DialogResult = MessageBox.Show("File exists. OK to replace?", "TALTENEX", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If res = DialogResult.Yes Then
                    Try
                        System.IO.File.Delete(ofd.FileName)
                    Catch ex As IOException
                        MessageBox.Show(ex.Message, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End Try
                Else
                    Return
                End If
            End If
            txtQuerySaveFile.Text = ofd.FileName
            Form1.querySaveFile = ofd.FileName
        End If
    End Sub

    Private Sub chkTest_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTest.CheckedChanged
    End Sub

    ''' <summary>
    ''' Lays an 80-pixel multi-line box exactly over the combo, copies its text in and puts the
    ''' caret at the end.
    ''' </summary>
    Private Sub expandXPathForEdit()
        'expand the xpath editing control input.
        Dim temp As String = cboXPath.Text
        txtXpath.Text = temp
        txtXpath.Top = cboXPath.Top
        txtXpath.Left = cboXPath.Left
        txtXpath.Width = cboXPath.Width
        txtXpath.Height = 80
        txtXpath.Multiline = True
        txtXpath.Visible = True
        txtXpath.Focus()
        txtXpath.SelectionLength = 0
        txtXpath.SelectionStart = txtXpath.Text.Length
    End Sub

    ''' <summary>
    ''' Runs on every close; includeCancelEvent is still True unless btnNext passed validation, so
    ''' all other closes end as a cancel.
    ''' </summary>
    Private Sub dlgFind_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If Me.includeCancelEvent Then
            Form1.queryState = 0
            DialogResult = System.Windows.Forms.DialogResult.Abort 'does not pass current value of cboXPath as xpath
        End If
    End Sub

    Private Sub dlgFind_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        ' Keeps 25 pixels on each side: a 600-pixel form gives a 550-pixel combo.
        cboXPath.Left = 25
        cboXPath.Width = Me.Width - 50
    End Sub

 
    Private Sub cboXPath_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cboXPath.KeyUp
        If e.KeyCode = Keys.F2 Then
            ' AcceptButton is cleared so Enter in the multi-line box is not taken as a click on
            ' Next.
            Me.AcceptButton = Nothing
            btnNext.Enabled = False
            btnCancel.Enabled = False
            expandXPathForEdit()
            btnNext.Enabled = True
            btnCancel.Enabled = True
        End If

    End Sub

    Private Sub txtXpath_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtXpath.Leave
        txtXpath.Visible = False
    End Sub

    ''' <summary>
    ''' Wired to the form's KeyUp. While the editor has focus, Enter copies its trimmed text into
    ''' the combo and hides it; Escape moves focus away, and the Leave handler hides it without
    ''' copying.
    ''' </summary>
    Private Sub txtXpath_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If txtXpath.Focused Then
            e.Handled = True
            If e.KeyCode = Keys.Escape Then
                cboXPath.Focus()
            ElseIf e.KeyCode = Keys.Enter Then
                Dim temp As String = txtXpath.Text.Trim
                cboXPath.Text = temp
                txtXpath.Visible = False
            End If
        End If

        If e.KeyCode = Keys.F1 Then
            Me.SendToBack()
            System.Windows.Forms.Help.ShowHelp(New RichTextBox(), Application.StartupPath & "\taltenex.chm", HelpNavigator.KeywordIndex, "xpath")
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Escape is consumed so it never closes the dialog; it still reaches KeyUp to end editing.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal key As Keys) As Boolean
        If key = Keys.Escape Then Return True
        Return MyBase.ProcessDialogKey(key)
    End Function

    Private Sub cboXPath_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboXPath.Enter
    End Sub

    Private Sub chkSaveQuery_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSaveQuery.CheckedChanged
        If chkSaveQuery.Checked Then
            grpFilenames.Enabled = True
            txtQuerySaveFile.ReadOnly = False
        Else
            grpFilenames.Enabled = False
        End If
    End Sub

    Private Sub txtMaxOuterXml_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtMaxOuterXml.Validating
        Dim maxOuter As Integer
        ' Replaces a number above 10,000 with 10000 and cancels validation, keeping focus in the
        ' box; non-numbers are left for btnNext.
        If Integer.TryParse(CType(sender, TextBox).Text, maxOuter) AndAlso maxOuter > 10000 Then
            CType(sender, TextBox).Text = "10000"
            e.Cancel = True
        End If
    End Sub

End Class
