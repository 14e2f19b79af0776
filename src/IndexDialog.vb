' Gives the progress dialog its cancel handling, which sets shared flags on Form1 instead of
' stopping work itself. Which flag is set depends on what is running, checked in a fixed order.
Option Strict On

Partial Friend Class IndexDialog

    Friend Sub New()
        MyBase.New()
        InitializeComponent()

    End Sub

    '----------------------------------------------------------------------
    Private Sub btnCancelKeyPress(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Escape only marks a running query as cancelled; it never stops indexing or sets
        ' killAsync.
        If e.KeyChar = ChrW(Keys.Escape) Then Form1.queryState = Form1.QueryStatus.CANCEL
    End Sub

    '----------------------------------------------------------------------
    Private Sub btnCancelClick(ByVal sender As System.Object, _
    ByVal e As System.EventArgs)
        ' A busy worker takes priority, so a search text left over during indexing does not
        ' prevent the indexing from being cancelled.
        If Form1.bw IsNot Nothing AndAlso Form1.bw.IsBusy Then
            Form1.indexingCancelled = True
            Form1.bw.CancelAsync()
        ElseIf Not String.IsNullOrEmpty(XmlErrors.searchText) Then
            Form1.queryState = Form1.QueryStatus.CANCEL
        Else
            Form1.killAsync = True
        End If
    End Sub

End Class
