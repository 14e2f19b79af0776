Public Partial Class FormText
    Inherits Form
    Private topLocation As Integer
    ''' <summary>
    ''' Set to True by any edit to txtText; btnClose_Click reads it to decide whether to report
    ''' Abort.
    ''' </summary>
    Private savedChanges As Boolean
    ''' <summary>
    ''' Offset where the next find starts: one past the last match's start, or 0 after a miss so the
    ''' next F3 starts again from the top.
    ''' </summary>
    Private selInt As Integer
    Private searchString As String = String.Empty

    Public Sub New(ByVal _topLocation As Integer)
        InitializeComponent()
        ' Callers reach the text box as splitContainer1.Controls(0).Controls("txtText"): Mono lists
        ' Panel2 first, so Panel1 is put back at index 0.
        splitContainer1.Controls.SetChildIndex(splitContainer1.Panel1, 0)
        topLocation = _topLocation
    End Sub
    #Region "Control/Button Clickevents"

    ''' <summary>
    ''' Unedited text closes with Abort so the caller can tell nothing changed; after an edit,
    ''' DialogResult keeps whatever value the form already had.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not savedChanges Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Abort
        End If
        Me.Close()

    End Sub

	Private Sub FormText_Load(ByVal sender As Object, ByVal e As EventArgs)
		Me.CenterToParent()
		Me.Top = Me.Top + 25
        ' KeyPreview routes keys to the form's KeyPress and KeyUp handlers before the focused
        ' control, so Esc and Ctrl+F work even while typing in the text box.
        Me.KeyPreview = True
		Me.txtText.DetectUrls = False
        AddHandler Me.KeyPress, AddressOf NoteEventDispatcher
        AddHandler Me.KeyUp, AddressOf FormKeyUp
    End Sub

    Private Sub FormKeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Any exception during a search is swallowed, leaving the selection as it was.
        Try
        ' Ctrl+F always prompts for a term; F3 repeats the last term and only reacts once a term
        ' exists.
        If (e.KeyCode = Keys.F AndAlso e.Modifiers = Keys.Control) OrElse (e.KeyCode = Keys.F3 AndAlso Not searchString = String.Empty) Then
            If Not (txtText.Text = String.Empty) Then

                If (e.KeyCode = Keys.F AndAlso e.Modifiers = Keys.Control) Then
                    ' The prompt is seeded from the shared Form1.textSearchString, and InBox's
                    ' answer is read back from Form1.inputBoxValue after the dialog closes.
                    searchString = Form1.textSearchString
                    Dim frm As Form = New InBox("Find: ", "Find", searchString, 0, 0)
                    frm.ShowDialog()
                    frm.Dispose()
                    searchString = Form1.inputBoxValue
                End If
                If Not (String.IsNullOrEmpty(searchString)) Then

                    txtText.WordWrap = True
                    ' If the caret was moved back before the last match, restart from the caret:
                    ' last match at 100 gives selInt 101, and a caret at 20 makes 101 > 21, so the
                    ' search starts at 20.
                    If selInt > (txtText.SelectionStart + 1) Then
                        selInt = txtText.SelectionStart
                    End If
                    ' Find returns -1 when the term does not occur from selInt to the end.
                    selInt = txtText.Find(searchString, selInt, txtText.TextLength, RichTextBoxFinds.None)
                    If selInt >= 0 Then
                        txtText.SelectionBackColor = Color.Green
                        txtText.Select(selInt, searchString.Length)
                        Me.Text = "Text position: " & selInt.ToString()
                        ' Moving one past the match start makes the next F3 find the following
                        ' occurrence instead of the same one.
                        selInt += 1
                        txtText.ScrollToCaret()
                    Else
                        selInt = 0
                    End If
                End If
            End If

            End If
        Catch
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    Private Sub chkWrap_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If chkWrap.Checked Then
            txtText.WordWrap = True
        Else
            txtText.WordWrap = False
        End If
        chkWrap.Refresh()
    End Sub

    ''' <summary>
    ''' ChrW(27) is the Escape key.
    ''' </summary>
    Private Sub NoteEventDispatcher(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        Select Case e.KeyChar
            Case ChrW(27)
                Me.Close()
        End Select
    End Sub

    Private Sub txtText_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        savedChanges = True
    End Sub

    Private Sub FormText_Shown(ByVal sender As Object, ByVal e As EventArgs)
        ' Initial focus goes to Cancel rather than the text box.
        Me.btnCancel.Focus()
    End Sub
    #End Region
End Class
