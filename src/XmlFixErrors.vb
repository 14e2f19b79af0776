''' <summary>
''' Lets the user pick the error line of the parse error to go to in the source editor: the
''' first line the error message names, or the second one when there is one. On OK the choice is
''' left in XmlErrors.gotoLine (0 first, 1 second).
''' </summary>
Partial Public Class XmlFixErrors
    Inherits Form

    Private lineNumbers As Long()

    Public Sub New(ByVal lineNumbers As Long())
        InitializeComponent()
        Me.lineNumbers = If(lineNumbers, New Long() {0L, 0L})
    End Sub

    Private Sub XmlFixErrors_Load(ByVal sender As Object, ByVal e As EventArgs)
        Me.CenterToParent()
        Dim firstLine As Long = If(lineNumbers.Length > 0, lineNumbers(0), 0L)
        Dim secondLine As Long = If(lineNumbers.Length > 1, lineNumbers(1), 0L)
        rbFirstLine.Text = "First error line" & If(firstLine > 0L, " (line " & firstLine.ToString() & ")", "")
        rbSecondLine.Text = "Second error line" & If(secondLine > 0L, " (line " & secondLine.ToString() & ")", "")
        rbSecondLine.Enabled = secondLine > 0L
        If XmlErrors.gotoLine = 1 AndAlso rbSecondLine.Enabled Then
            rbSecondLine.Checked = True
        Else
            rbFirstLine.Checked = True
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        XmlErrors.gotoLine = If(rbSecondLine.Checked, 1, 0)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
