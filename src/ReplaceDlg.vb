Public Partial Class ReplaceDlg
    Inherits Form
    Private dialogChoice As Integer
    Private message As String = String.Empty
    Private topPos As Integer
    Private isWarning As Boolean
    Private selectStart As Integer
    Private datastring As String = String.Empty

    ''' <summary>
    ''' Arguments are only stored here; ReplaceDlg_Load applies them once the controls exist.
    ''' </summary>
    Public Sub New(ByVal msg As String, ByVal topPosition As Integer, ByVal warning As Boolean, ByVal data As String, ByVal selectStart As Integer)
        message = msg
        topPos = topPosition
        isWarning = warning
        datastring = data
        Me.selectStart = selectStart
        InitializeComponent()

    End Sub

    Private Sub ReplaceDlg_Load(ByVal sender As Object, ByVal e As EventArgs)
        Me.KeyPreview = True
        Me.txtReplaceMsg.Text = message
        Me.txtReplaceMsg.SelectionStart = 0
        Me.txtReplaceMsg.SelectionLength = 0
        Me.btnReplace.Focus()
        Me.Top = topPos
        ' Places the dialog 10 pixels right of the main form's left edge, so an open form named
        ' "Form1" is required.
        Me.Left = Application.OpenForms("Form1").Left + 10
    End Sub

    Private Sub btnReplace_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The choice goes back through the shared Form1.ReplaceOption, not DialogResult; the
        ' caller reads it after the dialog closes.
        Form1.ReplaceOption = CDialogResult.REPLACE
        Me.Close()
    End Sub

    Private Sub btnReplaceAll_Click(ByVal sender As Object, ByVal e As EventArgs)
        Form1.ReplaceOption = CDialogResult.REPLACEALL
        Me.Close()
    End Sub

    Private Sub btnFindNext_Click(ByVal sender As Object, ByVal e As EventArgs)
        Form1.ReplaceOption = CDialogResult.FINDNEXT
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Form1.ReplaceOption = CDialogResult.CANCEL
        Me.Close()
    End Sub

    ''' <summary>
    ''' Escape closes without writing ReplaceOption, so it keeps its previous value.
    ''' </summary>
    Private Sub ReplaceEscapeCloseDispatcher(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        Select Case e.KeyChar
            Case ChrW(27)
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' These numeric values are what ReplaceOption receives, so the caller must read them as the
    ''' same numbers.
    ''' </summary>
    Private Enum CDialogResult
        REPLACE = 0
        REPLACEALL = 1
        FINDNEXT = 2
        CANCEL = 3
    End Enum

    Private Sub ReplaceDlg_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        If dialogChoice = CDialogResult.CANCEL Then
            Form1.ReplaceOption = CDialogResult.CANCEL
        End If
    End Sub

End Class
