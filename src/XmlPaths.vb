' Shows every path in Form1.PathList in a list box, lets the user find and copy entries, and
' reports the chosen one back to Form1. Load builds the context menu, and Shown fills the list and
' preselects the index given to the constructor. Typing in the search box selects the first entry
' that contains the text, ignoring case, and the Up and Down keys step to the previous or next
' match. Going to a path writes the selected index to Form1.textSearchPathIndex and closes the
' form.
Public Partial Class XmlPaths : Inherits Form
    #Region " fields "

    ''' <summary>
    ''' Index of the entry to preselect once the list has been filled.
    ''' </summary>
    Private _keyIndex As Integer
    ''' <summary>
    ''' Built in Load but only attached to the list after Shown has filled it.
    ''' </summary>
    Private _cms As ContextMenuStrip

    #End Region

    Public Sub New(ByVal _key As Integer)
        InitializeComponent()
        Me._keyIndex = _key
    End Sub

    Private Sub frmXmlPaths_Load(ByVal sender As Object, ByVal e As EventArgs)
        ' create context menu
        If Form1.PathList.Count = 0 Then
            ' With no paths there is nothing to show, so the form is closed.
            Me.Close()
        End If
        Me.CenterToParent()
        Me.Text = "XML Path Navigator  " & Form1.PathList.Count.ToString() & " Paths"
        ' Both items share one handler, which tells them apart by their text.
        Dim _copy As New ToolStripMenuItem("Copy", Nothing, New EventHandler(AddressOf XmlPathCopy_Click))
        Dim _copyAll As New ToolStripMenuItem("Copy All", Nothing, New EventHandler(AddressOf XmlPathCopy_Click))
        Me._cms = New ContextMenuStrip()
        Me._cms.Items.Add(_copy)
        Me._cms.Items.Add(_copyAll)
    End Sub

    Private Sub frmXmlPaths_Shown(ByVal sender As Object, ByVal e As EventArgs)
        ' Stays 0 unless the loop reaches the field's index, so an index outside the list selects
        ' the first entry instead.
        Dim _keyIndex As Integer = 0
        Try
            lstPaths.BeginUpdate()
            Dim len As Integer = Form1.PathList.Count
            Dim _path As New System.Text.StringBuilder()
            For i As Integer = 0 To len - 1
                Dim _pathLen As Integer = Form1.PathList(i).Length
                ' Clears the reused builder for each path.
                _path.Length = 0
                ' Segments are read from last to first, each followed by "/", so {"b","a"} is
                ' shown as "a/b/".
                For n As Integer = _pathLen - 1 To 0 Step -1
                    _path.Append(Form1.PathList(i)(n) & "/")
                Next
                lstPaths.Items.Add(_path.ToString())
                If i = Me._keyIndex Then
                    _keyIndex = i
                End If
                ' Every 500 entries (500, 1000, …) the count is shown and pending events are run,
                ' so the window stays responsive during a long fill.
                If i > 0 AndAlso i Mod 500 = 0 Then
                    Me.lblProgress.Text = i.ToString()
                    System.Windows.Forms.Application.DoEvents()
                End If
            Next
            Me.lblProgress.Text = String.Empty
            lstPaths.EndUpdate()
            lstPaths.SelectedIndex = _keyIndex
            lstPaths.ContextMenuStrip = Me._cms
        Catch ex As Exception
            MessageBox.Show("Error loading paths.")
        End Try

    End Sub

    Private Sub txtPath_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim _startIndex As Integer = 0
        Dim i As Integer = 0
        Dim len As Integer = lstPaths.Items.Count
        Dim _found As Boolean = False
        ' Always searches from the top, so each edit selects the first match, and with no match
        ' the selection is left as it was.
        For i = _startIndex To len - 1
            If lstPaths.Items(i).ToString().ToLower().Contains(txtPath.Text.ToLower()) Then
                _found = True
                Exit For
            End If
        Next
        If _found Then
            lstPaths.SelectedIndex = i
        End If
    End Sub

    Private Sub txtPath_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Escape Then
            lstPaths.Focus()
        ElseIf e.KeyCode = Keys.Down Then
            ' With nothing selected, SelectedIndex is -1, so the forward search starts at 0.
            Dim _startIndex As Integer = lstPaths.SelectedIndex + 1
            If _startIndex >= lstPaths.Items.Count Then
                Return
            End If
            Dim i As Integer = 0
            Dim len As Integer = lstPaths.Items.Count
            Dim _found As Boolean = False
            For i = _startIndex To len - 1
                If lstPaths.Items(i).ToString().ToLower().Contains(txtPath.Text.ToLower()) Then
                    _found = True
                    Exit For
                End If
            Next
            If _found Then
                lstPaths.SelectedIndex = i
            End If
            Return
        ElseIf e.KeyCode = Keys.Up Then
            ' Searches backward, starting at the entry above the current selection.
            Dim _startIndex As Integer = lstPaths.SelectedIndex - 1
            If _startIndex < 0 Then
                Return
            End If
            Dim i As Integer = 0
            Dim _found As Boolean = False
            For i = _startIndex To 0 Step -1
                If lstPaths.Items(i).ToString().ToLower().Contains(txtPath.Text.ToLower()) Then
                    _found = True
                    Exit For
                End If
            Next
            If _found Then
                lstPaths.SelectedIndex = i
            End If
        End If
    End Sub

    Protected Overrides Function ProcessDialogKey(ByVal key As Keys) As Boolean
        ' Enter and Escape are consumed here so the form's own dialog key handling does not act on
        ' them, and txtPath_KeyUp handles them instead.
        If key = Keys.Enter OrElse key = Keys.Escape Then
            Return True
        End If

        Return MyBase.ProcessDialogKey(key)
    End Function

    Private Sub btnGoto_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Gives Form1 the selected index, which is -1 when no entry is selected.
        Form1.textSearchPathIndex = lstPaths.SelectedIndex
        Me.Close()
    End Sub

    Private Sub lstPaths_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        Form1.textSearchPathIndex = lstPaths.SelectedIndex
        Me.Close()
    End Sub

    Private Sub XmlPathCopy_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The menu item that raised the event tells which copy to do.
        Try
            ' A ToolStripMenuItem's ToString returns its Text, so this matches the captions set in
            ' Load.
            Select Case sender.ToString()
                Case "Copy"
                    ' The list's Text is the text of the selected entry.
                    Clipboard.SetText(lstPaths.Text, TextDataFormat.Text)
                    Exit Select
                Case "Copy All"
                    Dim _text As String = String.Empty
                    Dim numItems As Integer = lstPaths.Items.Count
                    Dim j As Integer = 0
                    Do While j < numItems
                        ' Every entry is added with a line break after it, including the last one.
                        _text &= lstPaths.Items(j).ToString() & Environment.NewLine
                        j += 1
                    Loop
                    Clipboard.SetText(_text, TextDataFormat.Text)
                    Exit Select
            End Select
        Catch ex As ArgumentNullException
        End Try
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub
End Class
