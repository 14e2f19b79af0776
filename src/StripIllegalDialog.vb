''' <summary>
''' Asks what Remove Illegal XML Characters puts in place of each illegal character or illegal
''' character reference. The text is left in Form1.ReplaceIllegal on OK; an empty text removes the
''' characters. StripIllegalCharsPrivate writes each replacement character as one byte, so only
''' printable ASCII that is legal in XML text is accepted ("&lt;" and "&amp;" are not).
''' </summary>
Partial Public Class StripIllegalDialog
    Inherits Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub StripIllegalDialog_Load(ByVal sender As Object, ByVal e As EventArgs)
        Me.CenterToParent()
        txtReplace.Text = Form1.ReplaceIllegal
        txtReplace.SelectAll()
        txtReplace.Focus()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        For Each c As Char In txtReplace.Text
            If AscW(c) < 32 OrElse AscW(c) > 126 OrElse c = "<"c OrElse c = "&"c Then
                MessageBox.Show("The replacement may hold only printable ASCII characters other than < and &.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtReplace.Focus()
                Return
            End If
        Next
        Form1.ReplaceIllegal = txtReplace.Text
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
