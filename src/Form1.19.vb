#Region " Imports "

Imports System.IO
Imports System.Collections.Generic
Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml
Imports System.Resources
Imports System.Security.Permissions
Imports System.Xml.XPath
Imports Microsoft.Win32
Imports System.Xml.Schema
#End Region 'Imports

#Region " Main form code "

Partial Public Class Form1 : Inherits System.Windows.Forms.Form

#Region " Member Variables "
  'Main form class member variables.

  Private insertMode As Integer

  Private pasteOverwrites As Boolean = True ' Starts as Edit_PasteOption, which the designer checks; it started False, so Paste appended under a checked "Paste Overwrites".

#End Region 'Main form class member variables

#Region " File menu event procedures: New, Open, Close, Save, Schema "
  'This form's file menu and Treeview event procedures.

  'Check for unsaved text, then reset.
  Private Sub Exit_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    ' errorTrace is overwritten with the sender's text, so an error report shows the last command
    ' run.
    If IsNothing(sender) = False Then errorTrace = sender.ToString

    'If the current file has been modified, prompt for save before closing.
    If DataIsDirty = True AndAlso sourceRead = True Then
      Dim response As DialogResult
      response = MessageBox.Show("The text has changed in " & xmlfile & ". Save changes?", messageBoxCaption _
      , MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

      ' On Yes, the save routine depends on whether the tree view is visible. Cancel returns
      ' before the reset below, and No discards the changes.
      If response = DialogResult.Yes Then
        If xtv.Visible = True Then : Save_Xml_File(Nothing, Nothing)
        Else : Save_Xml_File(Nothing, Nothing)
        End If
      ElseIf response = DialogResult.Cancel Then : Return 'Truncate execution.
      End If 'response=yes else do nothing
    End If 'DataIsDirty

    ExitApplication()
    DeleteSwapFiles()

  End Sub 'Exit_Clicked

  'Copies the selected node.
  Private Sub Copy_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    ' This does nothing when the tree has no nodes loaded.
    If xtv.Controls.Count > 0 Then : CopySelectedNode(Nothing, Nothing)
    End If

  End Sub 'Copy_Clicked

  Private Sub Cut_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    ' Calls made from code pass Nothing as sender and leave errorTrace unchanged.
    If IsNothing(sender) = False AndAlso IsNothing(sender) = False Then
      errorTrace = sender.ToString
    End If

    ' This acts only on a selected node that has a linked key of 0 or more and the LightSkyBlue
    ' highlight.
    If xtv.Controls.Count > 0 AndAlso xtv.Controls.Count > 0 AndAlso xtv.SelectedNode IsNot Nothing _
    AndAlso DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey >= 0 AndAlso xtv.SelectedNode.BackColor = Color.LightSkyBlue Then
      Delete(False, True, DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
    End If

  End Sub 'Cut_Clicked

  Private Sub Paste_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If IsNothing(sender) = False AndAlso IsNothing(sender) = False Then
      errorTrace = sender.ToString
    End If

    If xtv.Controls.Count > 0 Then

      Try
        ' pasteOverwrites mirrors the check state of Edit_PasteOption, which PasteOption_Clicked sets, and that state picks
        ' the save routine.
        If pasteOverwrites = True Then
          Me.PasteReplace(Nothing, Nothing)
        Else
          Me.PasteAfterSelectedNode()
        End If
        ' The scroll bar and the status bar take the pasted rows, as after the other inserts.
        InitializeDataGrid(True)
        ShowNodeCountInfo()
      Catch ex As Exception
        ' ExceptionFilter() decides whether the failure is only shown as a message or reported through
        ' ErrorReport followed by ClearDisplay().
        If ExceptionFilter() Then
          Me.ShowMessage(ex.Message)
        Else
          WriteErrorFile(New Exception(ex.Message))
          Dim errorDialog As New ErrorReport
          errorDialog.ShowDialog()
          Me.Cursor = Cursors.Default
          ClearDisplay()

        End If

      End Try

    End If

  End Sub 'Paste_Clicked

  Private Sub PasteOption_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    pasteOverwrites = Edit_PasteOption.Checked

  End Sub 'PasteOption_Clicked


#End Region 'File menu event handlers

#Region " Edit menu event procedures "

#Region " Insert "
  Private Sub InsertCommentAfter_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString
    InsertNodeMode("InsertComment", 2)

  End Sub 'InsertCommentAfter_Clicked

  Private Sub InsertCommentBefore_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString
    InsertNodeMode("InsertComment", 1)

  End Sub 'InsertCommentBefore_Clicked

  Private Sub InsertCommentChild_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString
    InsertNodeMode("InsertComment", 0)

  End Sub 'InsertCommentChild_Clicked

#Region " Start Tag / Element """
  Private Sub InsertElementAfter_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    insertCommentType = 2
    InsertCommentToolStripMenuItem_Click(Nothing, Nothing)

    Me.Cursor = Cursors.Default

  End Sub 'InsertElementAfter_Clicked

  Private Sub InsertElementBefore_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    insertCommentType = 1
    InsertCommentToolStripMenuItem_Click(Nothing, Nothing)

    Me.Cursor = Cursors.Default

  End Sub 'InsertElementBefore_Clicked

  Private Sub InsertElementChild_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    insertCommentType = 0
    InsertCommentToolStripMenuItem_Click(Nothing, Nothing)

    Me.Cursor = Cursors.Default

  End Sub 'InsertElementChild_Clicked

  Private Sub InsertAttribute_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    insertCommentType = 4
    InsertCommentToolStripMenuItem_Click(Nothing, Nothing)

  End Sub 'InsertAttribute_Clicked

#End Region 'Start Tag

  Private Sub InsertCdataAfter_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString
    InsertNodeMode("InsertCDATA", 2)

  End Sub 'InsertCdataAfter_Clicked

  Private Sub InsertCdataBefore_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString
    InsertNodeMode("InsertCDATA", 1)

  End Sub 'InsertCdataBefore_Clicked

  Private Sub InsertCdataChild_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString
    InsertNodeMode("InsertCDATA", 0)

  End Sub 'InsertCdataChild_Clicked

  Private Sub InsertPIAfter_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString
    InsertNodeMode("InsertPI", 2)

  End Sub 'InsertPIAfter_Clicked

  Private Sub InsertPIBefore_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString
    InsertNodeMode("InsertPI", 1)

  End Sub 'InsertPIBefore_Clicked

  Private Sub InsertPIChild_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString
    InsertNodeMode("InsertPI", 0)

  End Sub 'InsertPIChild_Clicked

  Private Sub InsertXmlDeclaration_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    insertCommentType = 7
    Me.InsertXmlDeclaration()

    Me.Cursor = Cursors.Default

  End Sub 'InsertXmlDeclaration_Clicked

  'Inserts an empty comment, CDATA or processing instruction node in the chosen input mode.
  Private Sub InsertNodeMode(ByVal Status As String, ByVal mode As Integer)
    insertCommentType = mode
    Dim fatal As Boolean = False
    Try
      Select Case Status
        Case "InsertComment" : Me.InsertComment()
        Case "InsertPI" : Me.InsertProcessingInstruction()
        Case "InsertCDATA" : Me.InsertCData()
        Case Else
      End Select
    Catch ex As Exception
      If ExceptionFilter() Then
        Me.ShowMessage("Insert " & Status & ": ")
      Else
        WriteErrorFile(New Exception("Insert " & Status & ":" & ex.Message))
        Dim errorDialog As New ErrorReport
        errorDialog.ShowDialog()
        Me.Cursor = Cursors.Default
        ClearDisplay()
      End If
    Finally
      ' This block sits in Finally, so it also runs after an exception was caught above. Only fd =
      ' -1 keeps it from marking the data dirty and adding one to both node counts.
      If Not fd = -1 AndAlso Not fatal Then
        DataIsDirty = True
        totalNodeCount += 1
        xmlNodeCount += 1
        UpdateNodeCount(CLng(fd), 1)
        InitializeDataGrid(True)
        ' Index 0 is never selected and highlighted, only indexes above 0.
        If fd >= 0 Then
          Dim flatIndex As Integer = GetTreeViewIndexForLinkedNode(fd)
          If flatIndex > 0 Then
            xtv.SelectedNode = DirectCast(xtv.Controls(flatIndex), TalteNexTreeNode)
            ' Rows the tree was re-paged to keep no highlight (focus coloured them as the tree was entered).
            For Each row As Control In xtv.Controls
              If row IsNot xtv.SelectedNode AndAlso row.BackColor = Color.Cornsilk Then row.BackColor = Color.White
            Next
            xtv.SelectedNode.BackColor = Color.Cornsilk
          End If

        End If
        ShowNodeDetail(Nothing, Nothing)
        ' Focus goes to the third control in gbx, and only when that control exists.
        If fd >= 0 AndAlso gbx.Controls.Count > 2 Then : gbx.Controls(2).Focus()
        End If
        ' Setting fd back to -1 makes the next Finally a no-op unless an insert sets fd again.
        ' Without it, the counts would be raised a second time.
        fd = -1
        ShowNodeCountInfo()
      End If
      Me.Cursor = Cursors.Default
    End Try

  End Sub 'InsertNodeMode

  'Renames the selected element: its start tag and the matching end tag, which may sit in the
  'same entry, later in the buffered list, or in a segment that is not buffered.
  Private Sub RenameElement_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    If xtv.Controls.Count = 0 OrElse xtv.SelectedNode Is Nothing Then Return
    Dim key As Integer = DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
    If key < 0 OrElse key >= topList.Items.Count Then Return
    If getnodeType(key) <> "Element" Then
      ShowMessage("Select the start tag of the element to rename.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
      Return
    End If

    Dim oldName As String = getnodeName(key)
    Dim newName As String = ShowInputBox("New name:", "", oldName, 300, xtv.SelectedNode.Bounds.Bottom)
    If String.IsNullOrEmpty(newName) OrElse newName.Trim() = oldName Then Return
    newName = newName.Trim()
    ' As for Rename Attribute, the name must parse inside a small test document, e.g.
    ' "<root><item/></root>".
    If Not IsValidFragment("<root><" & newName & "/></root>", False) Then Return

    Try
      ' The markup is the part of the entry before "&v="; the fields after it are kept as they are.
      Dim line As String = topList.Items(key).ToString()
      Dim fieldStart As Integer = line.IndexOf("&v=")
      Dim tagStart As Integer = line.IndexOf("<")
      If fieldStart < 0 OrElse tagStart < 0 OrElse tagStart > fieldStart OrElse Not line.Substring(tagStart + 1).StartsWith(oldName) Then Return
      Dim markup As String = line.Substring(0, fieldStart)
      Dim fields As String = line.Substring(fieldStart)
      markup = markup.Substring(0, tagStart + 1) & newName & markup.Substring(tagStart + 1 + oldName.Length)

      ' A self-closing element ("/>&v=") has no end tag, and an element without child entries keeps
      ' its end tag in the same entry, e.g. "<a>text</a>".
      Dim endTag As Integer = markup.LastIndexOf("</" & oldName)
      Dim ownEndTag As Boolean = True
      If markup.TrimEnd().EndsWith("/>") Then
        ownEndTag = False
      ElseIf endTag > tagStart Then
        markup = markup.Substring(0, endTag + 2) & newName & markup.Substring(endTag + 2 + oldName.Length)
        ownEndTag = False
      End If
      topList.Items(key) = markup & fields

      If ownEndTag Then
        ' The end tag is the first later entry on the element's own level; the entries between
        ' are its descendants, one level deeper or more.
        Dim level As Integer = getNodeCount(key)
        Dim endKey As Integer = RenameEndTag(topList, key + 1, level, oldName, newName)
        If endKey = -2 Then
          ' Not in the buffered list: the following segments are read one at a time, and the
          ' segment holding the end tag is written back to its swap file, as ReplaceInLastSegment
          ' does for the last segment.
          Dim lastBuffered As Integer = currentSegment
          For Each buffered As Integer In bufferedSegments
            If buffered > lastBuffered Then lastBuffered = buffered
          Next
          Dim segment As Integer = lastBuffered + 1
          Do While endKey = -2 AndAlso segment <= segmentCount
            Dim list As New ListBox()
            If LoadSegmentList(list, segment) > 0 Then
              endKey = RenameEndTag(list, 0, level, oldName, newName)
              If endKey >= 0 Then
                Dim fileName As String = SwapFileName(segment)
                Dim savedSegment As Integer = currentSegment
                currentSegment = segment
                WriteTempFile(fileName, 0, list)
                currentSegment = savedSegment
              End If
            End If
            segment += 1
          Loop
        End If
        If endKey < 0 Then
          ShowMessage("The end tag of " & oldName & " was not found; only the start tag was renamed.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
      End If

      DataIsDirty = True

      ' The rows on screen are rebuilt from the same top row, and the element is selected again.
      Dim topKey As Integer = DirectCast(xtv.TopNode, TalteNexTreeNode).linkedXmlKey
      atTopListEnd = False
      NavigateList(1, Keys.Down, topKey)
      Dim n As Integer = GetTreeViewIndexForLinkedNode(key)
      If n >= 0 Then
        xtv.SelectedNode = DirectCast(xtv.Controls(n), TalteNexTreeNode)
        xtv.SelectedNode.BackColor = Color.LightSkyBlue
      End If
      ShowNodeDetail(Nothing, Nothing)

    Catch ex As IndexOutOfRangeException
      ShowMessage(ex.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
    Catch ex As ArgumentOutOfRangeException
      ShowMessage(ex.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
    Catch ex As NullReferenceException
      ShowMessage(ex.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
    End Try

  End Sub 'RenameElement_Click

  'Looks in list from startIndex for the end tag on the given level and renames it. Returns its
  'index, -1 when an entry on that level or above that is not the end tag comes first, and -2
  'when the list ends before any such entry.
  Private Function RenameEndTag(ByVal list As ListBox, ByVal startIndex As Integer, ByVal level As Integer, ByVal oldName As String, ByVal newName As String) As Integer
    For i As Integer = startIndex To list.Items.Count - 1
      Dim entryLevel As Integer = getNodeCount(i, list)
      If entryLevel < 0 OrElse entryLevel > level Then Continue For
      Dim line As String = list.Items(i).ToString()
      If entryLevel = level AndAlso line.Contains("&nodetype=EndElement&") AndAlso getnodeName(i, list) = oldName Then
        Dim fieldStart As Integer = line.IndexOf("&v=")
        Dim tagStart As Integer = line.IndexOf("</" & oldName)
        If tagStart < 0 OrElse tagStart > fieldStart Then Return -1
        list.Items(i) = line.Substring(0, tagStart + 2) & newName & line.Substring(tagStart + 2 + oldName.Length)
        Return i
      End If
      Return -1
    Next
    Return -2
  End Function

#End Region 'Edit menu

#Region " DTD/XSD/Schema & Validation menu event procedures "

  Private Sub Transform_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    ' Transforming needs the whole source read into the tree and a selected node.
    If sourceRead = False Then Return
    If xtv.SelectedNode Is Nothing Then Return

    Me.XsltTransformClick(sender, e)

  End Sub 'Transform_Clicked

  Private Sub CreateXSDSchema_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    ' ᢄ() must run before IsTrialOver is read below.
    If Not IsRegistered Then ᢄ() 'Recheck expiration dates.
    If Not IsNothing(sender) Then errorTrace = sender.ToString

    ' The size is shown in decimal units using integer division. 5,000,000 shows as "5 MB",
    ' 2,500,000 as "2 MB", and 500,000 as "500 Kb".
    If Not IsRegistered AndAlso IsTrialOver AndAlso ed > MAXBIGFILESIZE Then
      MessageBox.Show("Not available in trial if file size exceeds " _
      & String.Format(If(MAXBIGFILESIZE >= 1000000, "{0:N0} MB", "{0:N0} Kb") _
      , If(MAXBIGFILESIZE >= 1000000, MAXBIGFILESIZE \ 1000000, MAXBIGFILESIZE \ 1000)) _
      , String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Information)
      Return
    End If

    Me.SaveInferredSchema_Clicked(sender, e)

  End Sub 'CreateXSDSchema_Clicked

  'Finds the next occurrence, or all occurrences, of the search text.
  Private Sub FindNext_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    ' queryState is set to 1 before the guards below, so it is reset even when the method returns
    ' early.
    queryState = QueryStatus.INITIAL
    If searchInProgress = True Then Return
    If loadState <> 2 Then Return

    Me.Cursor = Cursors.WaitCursor

    If textSearchString <> String.Empty Then

      'Simply find the next occurrence of a text string.
      If findAll = False Then

        'Not searching past eof.
        If currentSegment = segmentCount AndAlso xtv.SelectedNode IsNot Nothing AndAlso DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = topList.Items.Count - 1 Then
          MessageBox.Show("Cannot search past end of file.") : Me.Cursor = Cursors.Default : Return
        ElseIf IsNothing(textQuery) = False AndAlso textQuery.IsEOF = True AndAlso errorGrid.Rows.Count > 1 Then
          MessageBox.Show(textSearchString & " not found.")
          Me.Cursor = Cursors.Default
          Return
        Else
          Me.StartSearch(textSearchString, textSearchCase)
          Me.Cursor = Cursors.Default
          Return
        End If

        'Find all occurences of the text string.
      ElseIf findAll = True AndAlso errorGrid.Rows.Count > 1 Then

        If IsRegistered = False AndAlso IsNothing(textQuery) = False Then
          ' The trial limit is a share of all nodes. With 10,000 nodes and a fraction of 0.25,
          ' find-all stops once textQuery.NodeCount reaches 2,500, and the message says 25
          ' percent. Fix truncates, so 0.333 shows as 33.
          Dim totalNumerator As Double = totalNodeCount * maxTrialValidationFraction
          If textQuery.NodeCount >= totalNumerator OrElse textQuery.ReaderState = ReadState.EndOfFile Then
            ShowMessage(String.Concat("Trial version searches only the first ", CInt(Fix(maxTrialValidationFraction * 100)), " percent of the XML file."), messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Cursor = Cursors.Default
            Return
          End If
        End If

        ' The search is complete once the reader reaches the end of file or has visited every
        ' node.
        If textQuery.ReaderState = ReadState.EndOfFile OrElse textQuery.NodeCount >= totalNodeCount Then
          ShowMessage("All matches were found: double-click a hit in the list to go to it.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
          Me.Cursor = Cursors.Default
          Return
        End If

        If findAll = True Then
          ' The menu, toolbar and combo box are disabled while id() runs, so no other command can
          ' start during the search. They are enabled again before queryState is checked.
          menuStrip1.Enabled = False
          toolStrip1.Enabled = False
          recentFilesCombo.Enabled = False
          Dim ctrList As Integer = AddSearchItemsToList(ew.Count)
          menuStrip1.Enabled = True
          toolStrip1.Enabled = True
          recentFilesCombo.Enabled = True

          ' id() leaves its outcome in queryState. A value of 6 is reported as an error, 4 returns
          ' quietly, and otherwise a positive count from id() leads to AddSearchGridRows.
          If queryState = QueryStatus.[ERROR] Then
            WriteErrorFile(New Exception("FindNext: "))
            Dim errorDialog As New ErrorReport
            errorDialog.ShowDialog()
            Me.Cursor = Cursors.Default
            Return
          ElseIf queryState = QueryStatus.CANCEL Then
            Me.Cursor = Cursors.Default
            Return
          ElseIf ctrList > 0 Then
            Me.AddSearchGridRows(1, False, True)
            Me.Cursor = Cursors.Default
            Return
          End If
        End If
      End If 'findAll
    ElseIf String.IsNullOrEmpty(textSearchString) Then
      Find_Click(Nothing, Nothing)
    End If 'textSearchString

    ' The progress bar is left empty with Maximum 0.
    toolStripProgressBar.Maximum = segmentCount
    toolStripProgressBar.Value = 0
    toolStripProgressBar.Maximum = 0
    toolStripProgressBar.Value = 0
    Me.Cursor = Cursors.Default

  End Sub 'FindNext_Clicked

  'Infers a schema from the current XML file and saves one xsd file per namespace.
  Private Sub SaveInferredSchema_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    If String.IsNullOrEmpty(xmlfile) Then Return

    Dim basePath As String = New FileInfo(xmlfile).FullName
    ' The extension is cut off the full path. "C:\docs\orders.xml" gives "C:\docs\orders", and the
    ' default schema name becomes "orders.xsd".
    basePath = basePath.Substring(0, basePath.IndexOf(New FileInfo(xmlfile).Extension))
    Dim schemaFile As String = basePath & ".xsd"

    Dim schemaDialog As New SaveFileDialog
    schemaDialog.InitialDirectory = New FileInfo(xmlfile).DirectoryName
    schemaDialog.FileName = New FileInfo(schemaFile).Name
    schemaDialog.DefaultExt = ".xsd"
    schemaDialog.CheckFileExists = False
    schemaDialog.CheckPathExists = False
    schemaDialog.Filter = "xsd files (*.xsd)|*.xsd|All files (*.*)|*.*"
    schemaDialog.FilterIndex = 0

    If schemaDialog.ShowDialog <> DialogResult.OK Then Return

    basePath = schemaDialog.FileName
    basePath = basePath.Substring(0, basePath.IndexOf(New FileInfo(basePath).Extension))
    statusStrip1.Items("Schemaname").Text = "Schema "

    Dim reader As XmlReader = Nothing
    ' The set is cleared before inference. If inference fails, the check below sees Nothing and
    ' resets the schema status.
    schemaSet = Nothing
    Dim inference As XmlSchemaInference
    ' Only XmlException, XmlSchemaInferenceException and ArgumentException are caught here. Any
    ' other exception leaves the method.
    Try
      reader = XmlReader.Create(xmlfile)
      schemaSet = New XmlSchemaSet
      inference = New XmlSchemaInference
      schemaSet = inference.InferSchema(reader)
    Catch ex As XmlException
      ShowMessage("Schema not created. " & ex.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
    Catch ex As XmlSchemaInferenceException
      ShowMessage("Schema not created. XmlSchemaInferenceException", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
    Catch ex As ArgumentException
      ShowMessage("Schema not created. ArgumentException", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try

    If schemaSet Is Nothing OrElse schemaSet.Count = 0 Then
      statusStrip1.Items("Schemaname").Text = ""
      xsdfile = String.Empty
      reader.Close()
      Return
    End If

    Dim fileList As New StringBuilder
    Dim schemaWriter As StreamWriter = Nothing
    Dim fileIndex As Integer = 0
    ' One file is written per namespace. For a base of "orders", the first is orders.xsd, then
    ' orders1.xsd, orders2.xsd and so on.
    For Each schema As XmlSchema In schemaSet.Schemas()
      If fileIndex = 0 Then
        schemaFile = basePath & ".xsd"
      Else
        schemaFile = basePath & fileIndex.ToString & ".xsd"
      End If
      schemaWriter = New StreamWriter(schemaFile, False)
      Using schemaWriter
        schema.Write(schemaWriter)
        schemaWriter.Close()
        fileList.Append(Environment.NewLine & schemaFile)
      End Using
      fileIndex += 1
      ' The schema whose target namespace equals the root element's namespace becomes the
      ' current xsdfile.
      If schema.TargetNamespace = rootNodeNamespace Then
        xsdfile = schemaFile
      End If
    Next schema
    reader.Close()

    ' If no schema matched, the name picked in the dialog is used.
    If xsdfile = String.Empty Then
      xsdfile = schemaDialog.FileName
    End If

    ShowMessage(schemaSet.Count.ToString & " schema sile(s) created, added to a SchemaSet and ready for validation. One for each namespace" & fileList.ToString, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Information)
    statusStrip1.Items("Schemaname").Text = "Schema " & New FileInfo(xsdfile).Name
    statusStrip1.Items("Schemaname").ToolTipText = "SchemaSet:" & Environment.NewLine & fileList.ToString.Trim

  End Sub 'SaveInferredSchema_Clicked

  Private Sub ClearSchema_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    statusStrip1.Items("Schemaname").Text = ""
    schemaSet = Nothing
    xsdfile = String.Empty
    errorGrid.Rows.Clear()
    errorGrid.Columns(0).HeaderText = "Messages"

  End Sub 'ClearSchema_Clicked

  'Adds a schema file to the SchemaSet, or selects a DTD file.
  Private Sub AddSchema_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)

    If Not IsNothing(sender) Then errorTrace = sender.ToString

    Dim failed As Boolean = False
    ' The Recent folder counts as having no directory, so GetMRU() is tried first and Recent is only a
    ' fallback.
    If String.IsNullOrEmpty(recentDirectory) OrElse recentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Recent) Then
      recentDirectory = GetMRU()
      If String.IsNullOrEmpty(recentDirectory) Then
        recentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Recent)
      End If
    End If

    Dim openDialog As New OpenFileDialog
    openDialog.InitialDirectory = recentDirectory
    openDialog.Filter = "xsd files (*.xsd)|*.xsd|All files (*.*)|*.*"
    openDialog.RestoreDirectory = True
    openDialog.CheckFileExists = True

    If openDialog.ShowDialog = DialogResult.OK Then

      ' A DTD and a schema set are exclusive. Choosing a DTD drops every loaded schema, and
      ' xsdfile then holds the DTD path.
      If openDialog.FileName.ToUpper.EndsWith(".DTD") Then
        schemaSet = Nothing
        xsdfile = openDialog.FileName
        statusStrip1.Items("Schemaname").Text = "DTD: " & New FileInfo(xsdfile).Name
        statusStrip1.Items("Schemaname").ToolTipText = xsdfile
        Return
      End If

      ' Schemas build up across calls. The set is only created when none exists, and only the DTD
      ' branch or ClearSchema empties it.
      If schemaSet Is Nothing Then schemaSet = New XmlSchemaSet

      Dim message As String
      Try
        For Each existing As XmlSchema In schemaSet.Schemas()
          ' Both sides with "\" separators: a path with "/" (Mono) never matched the converted URI. A schema
          ' Create Schema inferred has no SourceUri.
          If existing.SourceUri IsNot Nothing AndAlso existing.SourceUri.Replace("/", "\").Contains(openDialog.FileName.Replace("/", "\")) Then
            MessageBox.Show("SchemaSet already contains " & openDialog.FileName)
            Return
          End If
        Next existing
        ' Passing Nothing as the namespace makes XmlSchemaSet use the targetNamespace declared in
        ' the schema file.
        schemaSet.Add(Nothing, openDialog.FileName)
      Catch ex As XmlSchemaException
        message = ex.Message
        If ex.LineNumber > 0 Then
          message = message & Environment.NewLine & "Line " & ex.LineNumber.ToString
        End If
        If ex.LinePosition > 0 Then
          message = message & "; position " & ex.LinePosition.ToString
        End If
        ShowMessage(message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        failed = True
      Catch ex As XmlException
        ' A DTD-related XmlException returns without setting failed, so xsdfile and the status
        ' text keep their previous values.
        If ex.Message.Contains("DTD") Then
          ShowMessage("Do not select a schema for DTD validation.", messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
          Return
        End If
        ShowMessage("Schema is not well-formed." & Environment.NewLine & ex.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        failed = True
      Catch ex As ArgumentNullException
        ShowMessage(ex.Message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        failed = True
      End Try

      ' On failure, xsdfile and the status text stay as they were. The set may still hold schemas
      ' added earlier.
      If Not failed Then
        xsdfile = openDialog.FileName
        Dim sourceList As New StringBuilder
        For Each loaded As XmlSchema In schemaSet.Schemas()
          sourceList.Append(Environment.NewLine & loaded.SourceUri)
        Next loaded
        statusStrip1.Items("Schemaname").Text = "Schema " & New FileInfo(xsdfile).Name
        statusStrip1.Items("Schemaname").ToolTipText = "SchemaSet:" & Environment.NewLine & sourceList.ToString.Trim
      End If
    End If

  End Sub 'AddSchema_Clicked


#End Region 'Tools menu event procedures

#Region " Errors - error grid event procedures "

  Private Sub DataGridError_CellEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)

    ' Going to a row's Tag only happens after a validation, find or XPath query has filled the
    ' grid.
    If validateNodeCount > 0 OrElse findAllCount > 0 OrElse textSearchString <> String.Empty OrElse XPathExpr <> String.Empty Then
      If errorGrid.Rows.Count > 0 Then
        If errorGrid.CurrentRow.Tag IsNot Nothing Then
          Try
            GotoPosition(errorGrid.CurrentRow.Tag.ToString)
          Catch ex As Exception
            errorTrace = ex.Message & Environment.NewLine

            Me.ShowMessage("Error positioning query result.")
          End Try
        End If
      End If
    End If

  End Sub 'DataGridError_CellEnter 'Tag starts empty, used in Validation - select a row, go to the line number it refers to. 

  Private Sub ErrorGrid_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs)

    ' A cleared grid has no current cell.
    If validateNodeCount > 0 AndAlso findAll = False AndAlso errorGrid.CurrentCell IsNot Nothing Then
      ' The header shows a 1-based position. For row index 2 of 12 rows it reads "Messages (3 /
      ' 12)".
      errorGrid.Columns(0).HeaderText = "Messages (" & (CStr((errorGrid.CurrentCell.RowIndex + 1)) & " / " & Convert.ToString(errorGrid.Rows.Count)) & ")"
    End If

  End Sub 'ErrorGrid_CurrentCellChanged

  Private Sub ErrorGrid_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)

    ' The first cell must not be empty, so the placeholder rows left by Clear do not get a row
    ' count in the header.
    If validateNodeCount > 0 AndAlso findAll = False AndAlso errorGrid.Rows.Count > 0 AndAlso Convert.ToString(errorGrid.Rows(0).Cells(0).Value) <> "" Then
      errorGrid.Columns(0).HeaderText = "Messages (" & (CStr((errorGrid.CurrentCell.RowIndex + 1)) & " / " & Convert.ToString(errorGrid.Rows.Count)) & ")"

    End If

  End Sub 'ErrorGrid_CellClick

  'Rightmouse error grid menu: Save, clear, copy an error message.
  Private Sub ErrorGridContextMenu_ItemClick(ByVal sender As Object, ByVal e As EventArgs)

    If sender.ToString = "Copy" Then
      CopyToClipboard()

    ElseIf sender.ToString = "Go To" Then
      If (validateNodeCount > 0 OrElse findAllCount > 0 OrElse textSearchString <> String.Empty) _
        AndAlso errorGrid.Rows.Count > 0 Then
        If errorGrid.CurrentRow.Tag IsNot Nothing Then
          GotoPosition(errorGrid.CurrentRow.Tag.ToString)
        End If
      End If

    ElseIf sender.ToString = "SaveAll" Then
      ' Saving requires a loaded file and a validation that has run.
      If String.IsNullOrEmpty(xmlfile) OrElse validateNodeCount = 0 Then Return
      Dim myFileDialog As New SaveFileDialog
      myFileDialog.InitialDirectory = New FileInfo(xmlfile).DirectoryName
      myFileDialog.DefaultExt = ".txt"
      myFileDialog.CheckFileExists = False
      myFileDialog.CheckPathExists = True
      myFileDialog.Filter = "text files (*.txt)|*.txt|All files (*.*)|*.*"
      myFileDialog.FilterIndex = 0

      If myFileDialog.ShowDialog = DialogResult.OK Then
        Using errSr As New StreamWriter(myFileDialog.FileName, False)
          For Each errdgr As DataGridViewRow In errorGrid.Rows
            errSr.WriteLine(errdgr.Cells(0).Value.ToString)
          Next errdgr
          errSr.Close()
        End Using
      End If

    ElseIf sender.ToString = "Clear" Then
      errorGrid.Rows.Clear()
      errorGrid.Columns(0).HeaderText = "Messages"
      ' Clear leaves two empty rows instead of none. FindNext tests errorGrid.Rows.Count > 1, and
      ' these two rows satisfy that test.
      errorGrid.Rows.Add(New String() {""}) 'Kludge.  
      errorGrid.Rows.Add(New String() {""})

    End If

  End Sub 'ErrorGridContextMenu_ItemClick

#End Region 'Error grid procedures

#Region " TextBox menu copy/cut/paste events "
  'Right mouse menu copy/cut and paste for text box currently on top.
  Private Sub CutCopyPaste_Clicked(ByVal sender As Object, ByVal e As EventArgs)

    ' hy() gives the index in gbx of the text box that is on top. Every step below relies on that
    ' control being a RichTextBox.
    Dim str As String = CType(gbx.Controls(hy()), RichTextBox).SelectedText
    Dim wholeStr As String = CType(gbx.Controls(hy()), RichTextBox).Text
    Try
      Select Case sender.ToString
        Case "Copy"
          Try
            ' Copy returns if the clipboard throws ExternalException. Cut catches the same
            ' exception but still goes on to change the text.
            Clipboard.Clear() : Thread.Sleep(500)
            Clipboard.SetText(CType(gbx.Controls(hy()), RichTextBox).SelectedText, TextDataFormat.Text)
          Catch ex As ExternalException : Return
          End Try

        Case "Cut"
          Try
            Clipboard.Clear() : Thread.Sleep(500)
            Clipboard.SetText(CType(gbx.Controls(hy()), RichTextBox).SelectedText, TextDataFormat.Text)
          Catch ex As ExternalException
          End Try
          CType(gbx.Controls(hy()), RichTextBox).Text = wholeStr.Remove(CType(gbx.Controls(hy()), RichTextBox).SelectionStart, str.Length)

        Case "Paste"
          Dim pos As Integer = CType(gbx.Controls(hy()), RichTextBox).SelectionStart
          ' With no selection, the clipboard text goes in at the caret. Pasting "X" at position 3
          ' of "abcdef" gives "abcXdef".
          Dim pasted As String = Clipboard.GetText(TextDataFormat.Text)
          If CType(gbx.Controls(hy()), RichTextBox).SelectionLength = 0 Then
            CType(gbx.Controls(hy()), RichTextBox).Text = wholeStr.Insert(pos, pasted)
          Else
            CType(gbx.Controls(hy()), RichTextBox).Text = wholeStr.Remove(pos, str.Length).Insert(pos, pasted)

          End If

        Case Else : Return
      End Select

    Catch ex As ArgumentNullException 'Do nothing.
    End Try

  End Sub 'CutCopyPaste_Clicked


  'A right click leaves the focus where it was under Mono, so the menu's items would act on the node
  'selected before: the row the menu opens on is selected first, as a left click selects it.
  Private Sub TreeContextMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    Dim row As Control = popupMenuStrip.SourceControl
    If row Is Nothing OrElse row Is xtv.SelectedNode Then Return
    row.Focus()
    If row.Focused Then Tree_SelectionChanged(row, EventArgs.Empty)
  End Sub

  Private Sub TreeContextMenu_ItemClick(ByVal sender As Object, ByVal e As System.EventArgs)

    Select Case sender.ToString
      Case "Copy" : CopySelectedNode(Nothing, Nothing)
      Case "Cut"
        If Not xtv.Controls.Count <= 0 AndAlso xtv.SelectedNode IsNot Nothing _
        AndAlso DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey >= 0 Then
          Delete(False, True, DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
        End If
      ' Passing Nothing as sender keeps Paste_Clicked from overwriting errorTrace.
      Case "Paste" : Paste_Clicked(Nothing, Nothing)
      Case "Copy Path" : CopyNodePathToClipboard()
      Case Else
    End Select

  End Sub 'TreeContextMenu_ItemClick

#End Region 'Context menus on Text Box, Treeview and Error Grid

#End Region 'Code and event procedures


 End Class 'Form1 class

#End Region 'Main form class
