''' <summary>
''' Input dialog used in place of InputBox: a prompt, a text box, OK and Cancel. The answer is left
''' in Form1.inputBoxValue: the text on OK, "" on Cancel. A position of 0 or less centres the dialog
''' on its owner.
''' </summary>
Partial Public Class InBox
    Inherits Form

    Private xPos As Integer
    Private yPos As Integer

    Public Sub New(ByVal prompt As String, ByVal title As String, ByVal defaultResponse As String, ByVal xPos As Integer, ByVal yPos As Integer)
        InitializeComponent()
        Me.lblPrompt.Text = prompt
        Me.Text = title
        Me.txtInput.Text = If(defaultResponse, String.Empty)
        Me.xPos = xPos
        Me.yPos = yPos
        Form1.inputBoxValue = String.Empty
    End Sub

    Private Sub InBox_Load(ByVal sender As Object, ByVal e As EventArgs)
        If xPos > 0 OrElse yPos > 0 Then
            Me.StartPosition = FormStartPosition.Manual
            Dim area As Rectangle = Screen.FromPoint(New Point(xPos, yPos)).WorkingArea
            Me.Left = Math.Max(area.Left, Math.Min(xPos, area.Right - Me.Width))
            Me.Top = Math.Max(area.Top, Math.Min(yPos, area.Bottom - Me.Height))
        Else
            Me.CenterToParent()
        End If
        txtInput.SelectAll()
        txtInput.Focus()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        Form1.inputBoxValue = txtInput.Text
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Form1.inputBoxValue = String.Empty
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
