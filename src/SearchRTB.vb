''' <summary>
''' Find dialog of the source text editor (XmlErrors). On Find it leaves the text in
''' XmlErrors.searchText and the case choice in XmlErrors.caseSensitive and in its own
''' caseSensitive, which the editor reads while it searches, and marks the next search as a new one
''' that starts at the caret.
''' </summary>
Public Class SearchRTB
    Inherits Form

    Private cboSearchText As System.Windows.Forms.ComboBox
    Private lblFind As System.Windows.Forms.Label
    Private chkCaseSensitive As System.Windows.Forms.CheckBox
    Private btnFind As System.Windows.Forms.Button
    Private btnCancel As System.Windows.Forms.Button
    Private components As System.ComponentModel.IContainer

    ' Texts searched for before in this session, newest first.
    Private Shared recentTexts As New List(Of String)

    ''' <summary>
    ''' Whether the search matches case. The editor reads it for every search.
    ''' </summary>
    Friend caseSensitive As Boolean

    ''' <param name="matchCase">Starting state of the Match case box.</param>
    Public Sub New(ByVal matchCase As Boolean)
        InitializeComponent()
        caseSensitive = matchCase OrElse XmlErrors.caseSensitive
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.lblFind = New System.Windows.Forms.Label()
        Me.cboSearchText = New System.Windows.Forms.ComboBox()
        Me.chkCaseSensitive = New System.Windows.Forms.CheckBox()
        Me.btnFind = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblFind
        '
        Me.lblFind.Location = New System.Drawing.Point(12, 15)
        Me.lblFind.Name = "lblFind"
        Me.lblFind.Size = New System.Drawing.Size(62, 18)
        Me.lblFind.TabIndex = 0
        Me.lblFind.Text = "Find what:"
        '
        'cboSearchText
        '
        Me.cboSearchText.Location = New System.Drawing.Point(80, 12)
        Me.cboSearchText.Name = "cboSearchText"
        Me.cboSearchText.Size = New System.Drawing.Size(240, 21)
        Me.cboSearchText.TabIndex = 1
        '
        'chkCaseSensitive
        '
        Me.chkCaseSensitive.Location = New System.Drawing.Point(80, 42)
        Me.chkCaseSensitive.Name = "chkCaseSensitive"
        Me.chkCaseSensitive.Size = New System.Drawing.Size(160, 22)
        Me.chkCaseSensitive.TabIndex = 2
        Me.chkCaseSensitive.Text = "Match case"
        '
        'btnFind
        '
        Me.btnFind.Location = New System.Drawing.Point(332, 11)
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Size = New System.Drawing.Size(75, 23)
        Me.btnFind.TabIndex = 3
        Me.btnFind.Text = "Find"
        Me.btnFind.UseVisualStyleBackColor = True
        AddHandler Me.btnFind.Click, AddressOf Me.btnFind_Click
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(332, 40)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        AddHandler Me.btnCancel.Click, AddressOf Me.btnCancel_Click
        '
        'SearchRTB
        '
        Me.AcceptButton = Me.btnFind
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(419, 76)
        Me.Controls.Add(Me.lblFind)
        Me.Controls.Add(Me.cboSearchText)
        Me.Controls.Add(Me.chkCaseSensitive)
        Me.Controls.Add(Me.btnFind)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SearchRTB"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Find"
        AddHandler Me.Load, AddressOf Me.SearchRTB_Load
        Me.ResumeLayout(False)

    End Sub

    Private Sub SearchRTB_Load(ByVal sender As Object, ByVal e As EventArgs)
        Me.CenterToParent()
        For Each text As String In recentTexts
            cboSearchText.Items.Add(text)
        Next
        cboSearchText.Text = XmlErrors.searchText
        chkCaseSensitive.Checked = caseSensitive
        cboSearchText.SelectAll()
        cboSearchText.Focus()
    End Sub

    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As EventArgs)
        If String.IsNullOrEmpty(cboSearchText.Text) Then
            MessageBox.Show("Text to find is missing.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        caseSensitive = chkCaseSensitive.Checked
        XmlErrors.caseSensitive = caseSensitive
        XmlErrors.searchText = cboSearchText.Text
        ' The search starts again at the caret.
        XmlErrors.IsInitialSearch = True
        recentTexts.Remove(cboSearchText.Text)
        recentTexts.Insert(0, cboSearchText.Text)
        If recentTexts.Count > 25 Then recentTexts.RemoveAt(recentTexts.Count - 1)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
