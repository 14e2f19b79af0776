Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    Private saveToolStripButton As ToolStripButton
    'The validation errors grid
    'Status bar control to show load progress
    'The file length of the current XML file
    Private fileSize As Long
    Private cancelFileLoad As Boolean
    Private RichTextEditControl As RichTextBox
    Private loadedLineCount As Integer
    ' The source reader is sourceTreeReader (Form1.6; Form1.8's FinalizeTree renews it). Before a file has been
    ' read the tree stands in: its CloseSourceFile has nothing to close, and any TreeViewEx loads
    ' a segment from the stream it is given.
    Private ReadOnly Property hiddenTreeView As TreeViewEx
        Get
            Return If(sourceTreeReader, xtv)
        End Get
    End Property
    ' The validating reader is LoadValidator (Form1.8), closed with the source reader before the file is
    ' written or reopened.
    Private ReadOnly Property validator As ValidateOpen
        Get
            Return LoadValidator
        End Get
    End Property
    Private listBox1 As System.Windows.Forms.ListBox
    ' One load state with processingState (Form1.11): 0 none, 1 new document in the list only,
    ' 2 file read from disk.
    Private Property fileLoadState As Integer
        Get
            Return processingState
        End Get
        Set(ByVal value As Integer)
            processingState = value
        End Set
    End Property
    Private DeletedNodes As New SortedList(Of Long, Long)


    Private Shared msgCaption As String
    Friend Shared schemaSet As XmlSchemaSet

#Region " Scroll Down ..."
    ''' <summary>
    ''' Fills the screen with rich text boxes for the nodes after curNodeIndex, stopping once
    ''' loadedLineCount reaches xtv.VisibleCount.
    ''' </summary>
    Private Sub LoadNextScreen(ByVal curNodeIndex As Integer, ByVal screenlinecount As Integer)
        Dim treeView As System.Windows.Forms.ListBox = topList
        Dim tr As System.Windows.Forms.RichTextBox = Nothing
        Dim nodedata As String = String.Empty
        Dim nodeindex As Integer = curNodeIndex
        Dim whileBreaker As Integer = 0
        Dim [end] As Integer = getNodeCount(nodeindex)

        ' Nodes whose end value is -1 are skipped; the loop is capped at the list's item count so
        ' it always ends.
        While [end] = -1 And whileBreaker < treeView.Items.Count
            nodeindex += 1
            [end] = getNodeCount(nodeindex)
            whileBreaker += 1
        End While
        nodeindex += 1
        Dim nextEnd As Integer = getNodeCount(nodeindex)
        whileBreaker = 0
        While nextEnd = -1 And whileBreaker < treeView.Items.Count
            nodeindex += 1
            nextEnd = getNodeCount(nodeindex)
            whileBreaker += 1
        End While
        ' Keeps walking only while the next node's end value is greater than [end] and the screen
        ' still has room.
        While nextEnd > [end] AndAlso whileBreaker < treeView.Items.Count AndAlso
              loadedLineCount < xtv.VisibleCount
            nodedata = treeView.Items(nodeindex).ToString()
            ' End-element lines are shown only when ExpandedState is true for that index; every
            ' other node type is always shown.
            If (Not nodedata.Contains("nodetype=EndElement") OrElse
                (getnodeType(nodeindex) = "EndElement" AndAlso ExpandedState(nodeindex))) Then
                If (String.IsNullOrEmpty(dtdSubset) AndAlso nodedata = String.Empty) Then
                    nodedata = treeView.Items(nodeindex).ToString()
                End If
                ' For anything but a text node, text before the first "<" is dropped.
                If (Not getnodeType(nodeindex) = "Text" AndAlso nodedata.IndexOf("<") >= 0) Then
                    nodedata = nodedata.Substring(nodedata.IndexOf("<"))
                End If
                ' For comments, "&v=" is searched only after "-->", so an "&v=" inside the comment
                ' text is not taken as the start of the stored metadata.
                If (getnodeType(nodeindex) = "Comment") Then
                    nodedata = nodedata.Substring(0, nodedata.IndexOf("&v=", nodedata.IndexOf("-->")))
                Else
                    ' Each list item must contain "&v="; with no match IndexOf returns -1 and
                    ' Substring throws.
                    nodedata = nodedata.Substring(0, nodedata.IndexOf("&v="))
                End If
                tr = AddNewNode(nodedata, nodeindex, True)
                loadedLineCount += 1
                ' Keeps the text box of the queried node so the caller can focus or edit it.
                If nodeindex = queryKey Then
                    RichTextEditControl = tr
                End If
            End If
            ' Returns as soon as the screen is full, so ShowSwapIcons is not called for the node
            ' that filled the last line.
            If loadedLineCount >= xtv.VisibleCount Then
                Return
            End If
            ShowSwapIcons(nodeindex)
            nodeindex = getNextNodeIndex(nextEnd, nodeindex)
            nextEnd = getNodeCount(nodeindex)
        End While
        ' If the walk stopped on the end element that closes the starting node, its closing line
        ' is added when one line is still free.
        If (getNodeCount(curNodeIndex) > 0 AndAlso getNodeCount(nodeindex) = [end] AndAlso
            getnodeType(nodeindex) = "EndElement") Then
            If (loadedLineCount < xtv.VisibleCount) Then
                tr = DisplayNode(nodeindex)
                tr.Visible = True
                ShowSwapIcons(nodeindex, True)
                loadedLineCount += 1
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Adds the expand/collapse button beside the row of key when that element has child nodes.
    ''' The row of an end tag (isEndRow) gets none.
    ''' </summary>
    Private Sub ShowSwapIcons(ByVal key As Integer, Optional ByVal isEndRow As Boolean = False)
        If isEndRow OrElse getnodeType(key) <> "Element" OrElse Not HasChildNodes(key) Then
            Return
        End If
        Dim rowIndex As Integer = GetTreeViewIndexForLinkedNode(key)
        If rowIndex < 0 Then
            Return
        End If
        Dim row As Control = xtv.Controls(rowIndex)
        Dim button As Label = New ExpandButton(key)
        button.Text = If(ExpandedState(key), "-", "+")
        button.Tag = "icon"
        button.Location = New Point(Math.Max(0, row.Left - 13), row.Top)
        button.Height = row.Height
        AddHandler button.Click, AddressOf ToggleExpand_Click
        xtv.Controls.Add(button)
    End Sub

    ''' <summary>
    ''' Puts the markup of the selected node, through the line that closes it, into listBox1 as one
    ''' item (Form1.21's CreateFragmentFile builds it, reading on into the next segment when
    ''' needed). When the closing line cannot be found the list is left empty, as the node is too
    ''' large to fragment.
    ''' </summary>
    Private Sub FragmentSelectedNode(ByVal sender As Object, ByVal e As EventArgs)
        If listBox1 Is Nothing Then
            listBox1 = New ListBox
        End If
        listBox1.Items.Clear()
        If xtv.SelectedNode Is Nothing Then
            Return
        End If
        Dim fragment As String = CreateFragmentFile(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
        If Not String.IsNullOrEmpty(fragment) Then
            listBox1.Items.Add(fragment)
        End If
    End Sub

    Private Sub CreateFragmentFile(ByVal fragmentFileName As String)
        ' FragmentSelectedNode fills listBox1; an empty list is treated as a node too large to
        ' fragment.
        FragmentSelectedNode(Nothing, Nothing)

        If listBox1 IsNot Nothing AndAlso listBox1.Items.Count > 0 Then
            Dim xmlString As String = listBox1.Items(0).ToString()
            ' Only the first item has its CrLf pairs removed.
            xmlString = xmlString.Replace(vbCrLf, System.String.Empty)
            listBox1.Items(0) = xmlString
            ' A segment of -1 writes every item; the writer appends, so an existing file with this
            ' name is added to, not replaced.
            WriteListBoxToFile(fragmentFileName, listBox1, -1)
            listBox1.Items.Clear()
            ' The success message appears only if the file exists afterwards; otherwise nothing is
            ' reported.
            If System.IO.File.Exists(fragmentFileName) Then
                ShowMessage("Fragment File Created.", msgCaption, System.Windows.Forms.MessageBoxButtons.OK,
                            System.Windows.Forms.MessageBoxIcon.Asterisk)
                Return
            End If
        Else
            ShowMessage("Selected node is too large.", msgCaption, System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Asterisk)
        End If
    End Sub

    ''' <summary>
    ''' Purpose:save the entire file to user specified pathname
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub FileSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Saving does nothing while a managed or unmanaged debugger is attached.
        If Debugger.IsAttached OrElse NativeMethods.unmanagedDebuggerPresent() Then
            Return
        End If
        If Not IsRegistered Then
            USShowDialog()
        End If

        ' Nothing is shown, so there is nothing to save.
        If Not xtv.Visible OrElse xtv.Controls.Count <= 0 Then
            Return
        End If

        Dim fileDialog As New SaveFileDialog()


        ' State 2 starts the dialog in the folder of the current file; otherwise the most recent
        ' directory is used.
        If fileLoadState = 2 AndAlso System.IO.File.Exists(xmlfile) Then
            Dim finfo As New System.IO.FileInfo(xmlfile)
            fileDialog.InitialDirectory = finfo.DirectoryName
        Else
            fileDialog.InitialDirectory = recentDirectory
        End If

        fileDialog.FileName = New System.IO.FileInfo(xmlfile).Name

        fileDialog.DefaultExt = ".xml"
        fileDialog.OverwritePrompt = True
        fileDialog.CheckFileExists = False
        fileDialog.CheckPathExists = False
        fileDialog.Filter =
            "xml files (*.xml)|*.xml|xsl files (*.xsl;*.xslt)|*.xsl;*.xslt|xsd files (*.xsd)|*.xsd|wsdl files (*.wsdl)|*.wsdl|All files (*.*)|*.*"
        fileDialog.FilterIndex = 0

        Dim result As DialogResult = fileDialog.ShowDialog()

        If result <> System.Windows.Forms.DialogResult.OK Then
            Return
        End If
        ' Choosing the current path is handled as a plain save.
        If fileDialog.FileName = xmlfile Then
            Save_Xml_File(Nothing, Nothing)
            Return
        End If

        If (Not errorGrid.Rows.Count <= 0 AndAlso Not errorGrid.Rows(0).Tag Is Nothing AndAlso
             validateNodeCount = 0 AndAlso cancelFileLoad) Then
            result =
                System.Windows.Forms.MessageBox.Show(
                    "Note: after saving the file, the 'goto' function of the search list may be inaccurate unless a new search is started. OK to proceed?",
                    "",
                    System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Exclamation)
            If result = System.Windows.Forms.DialogResult.No Then
                Return
            End If
        End If
        ' Saving clears the validation results, so the user is asked first.
        If Not errorGrid.Rows.Count <= 0 AndAlso Not errorGrid.Rows(0).Tag Is Nothing AndAlso
           validateNodeCount > 0 Then
            result =
                System.Windows.Forms.MessageBox.Show(
                    "The validation results list is cleared when the file is saved. OK to proceed?", "",
                    System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Exclamation)
            If result = System.Windows.Forms.DialogResult.No Then
                Return
            End If
            ResetErrorGrid()
        End If

        Me.Cursor = Cursors.WaitCursor
        ' Pending loads are cancelled and the source readers closed so no reader holds the file
        ' while it is copied or rewritten.
        CancelQueryOrXpath()
        Try
            hiddenTreeView.CloseSourceFile()
            If Not validator Is Nothing Then
                validator.CloseSourceFile()
            End If
            Dim curDirty As String
            Dim restorePoint As System.Windows.Forms.DialogResult
            ' Unchanged data is copied byte for byte, which keeps the encoding and line endings as
            ' they are.
            If (Not DataIsDirty) Then
                System.IO.File.Copy(xmlfile, fileDialog.FileName, True)
            Else
                ' State 1 writes the nodes held in the list; otherwise the whole file is rebuilt
                ' from the swap segments, with the indicator red while that runs.
                If (fileLoadState = 1) Then
                    Save_Loaded_File(fileDialog.FileName)
                Else
                    statusStrip1.Items("LoadingIndicator").BackColor = System.Drawing.Color.Red
                    Save_Entire_File(fileDialog.FileName, True)
                    statusStrip1.Items("LoadingIndicator").BackColor = System.Drawing.Color.LimeGreen
                End If

                If String.IsNullOrEmpty(xmlfile) Then
                    Return
                End If
                ' Query state 4 ends the save here, so xmlfile and the status bar are not switched
                ' to the new path.
                If queryState = QueryStatus.CANCEL Then
                    queryState = QueryStatus.NONE
                    Return
                Else
                    ' Query state 6 closes the file and offers to reopen it; xmlfile is kept in
                    ' curDirty and restored before loading.
                    If (queryState = QueryStatus.[ERROR]) Then
                        queryState = QueryStatus.NONE
                        curDirty = xmlfile
                        FileClose_Click(Nothing, Nothing)

                        xtv.Controls.Clear()
                        restorePoint =
                            System.Windows.Forms.MessageBox.Show(
                                xmlfile +
                                "The XML file needs to be closed and re-opened. Open now?", msgCaption,
                                System.Windows.Forms.MessageBoxButtons.YesNo,
                                System.Windows.Forms.MessageBoxIcon.Question)
                        If restorePoint = System.Windows.Forms.DialogResult.Yes Then
                            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
                            xmlfile = curDirty
                            OpenFile()
                        End If
                        Me.Cursor = Cursors.Default
                        Return
                    End If
                End If
            End If

            InitializeBackUpFileInfo(fileDialog.FileName)

            'reset progress bar
            toolStripProgressBar.Value = 0
            toolStripProgressBar.Maximum = 0

            DataIsDirty = False
            xmlfile = fileDialog.FileName
            statusStrip1.Items("Filename").Text = New System.IO.FileInfo(xmlfile).Name
            ' Sizes over 1000 bytes use integer division by 1000: 2500 bytes shows "2 Kb", 1000
            ' bytes shows "1000 bytes".
            Dim fileSizeText As String = If(New System.IO.FileInfo(xmlfile).Length > 1000L,
                                            System.Convert.ToString(New System.IO.FileInfo(xmlfile).Length \ 1000L) +
                                            " Kb",
                                            System.Convert.ToString(New System.IO.FileInfo(xmlfile).Length) + " bytes")
            statusStrip1.Items("Filesize").Text = fileSizeText

            statusStrip1.Items("Filename").ToolTipText = xmlfile
            ' update the status bar to show the total number of node 
            ShowNodeCountInfo()
            statusStrip1.Items("EncodingName").Text = enc.BodyName
            statusStrip1.Items("Deleted").Text = String.Empty

            'update save button
            saveToolStripButton.ToolTipText = "Save " + New System.IO.FileInfo(xmlfile).Name

            ' The schema belonged to the previous file, so the next validation starts without one.
            xsdfile = ""
            schemaSet = Nothing

            'check file state then make a recovery file here
            If fileLoadState = 1 Then
                fileLoadState = 2
                reloadbuffer()
            End If
            fileLoadState = 2
        Catch ex As UnauthorizedAccessException
            ShowMessage(ex.Message, msgCaption, System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Hand)
        Catch ex As IOException
            ShowMessage(ex.Message, msgCaption, System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Exclamation)
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Purpose:save the loaded document over its own file, with the line ending option applied.
    ''' </summary>
    Private Sub Save_Xml_File(ByVal sender As Object, ByVal e As EventArgs)
        If String.IsNullOrEmpty(xmlfile) OrElse xtv.Controls.Count <= 0 Then
            Return
        End If
        ' A new document (still "temp.xml", in no folder) has never been written: it gets a name.
        If fileLoadState = 1 AndAlso Not System.IO.Path.IsPathRooted(xmlfile) Then
            FileSaveAs_Click(sender, e)
            Return
        End If
        If Not errorGrid.Rows.Count <= 0 AndAlso Not errorGrid.Rows(0).Tag Is Nothing AndAlso
           validateNodeCount > 0 Then
            If System.Windows.Forms.MessageBox.Show(
                    "The validation results list is cleared when the file is saved. OK to proceed?", "",
                    System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Exclamation) = System.Windows.Forms.DialogResult.No Then
                Return
            End If
            ResetErrorGrid()
        End If
        Me.Cursor = Cursors.WaitCursor
        CancelQueryOrXpath()
        Try
            hiddenTreeView.CloseSourceFile()
            If Not validator Is Nothing Then
                validator.CloseSourceFile()
            End If
            If fileLoadState = 1 Then
                Save_Loaded_File(xmlfile)
            Else
                statusStrip1.Items("LoadingIndicator").BackColor = System.Drawing.Color.Red
                Save_Entire_File(xmlfile, True)
                statusStrip1.Items("LoadingIndicator").BackColor = System.Drawing.Color.LimeGreen
            End If
            InitializeBackUpFileInfo(xmlfile)
            DataIsDirty = False
            statusStrip1.Items("Filesize").Text = String.Format("{0:N0}", fileSize) & " bytes"
            ShowNodeCountInfo()
            statusStrip1.Items("Deleted").Text = String.Empty
        Catch ex As UnauthorizedAccessException
            ShowMessage(ex.Message, msgCaption, System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Hand)
        Catch ex As IOException
            ShowMessage(ex.Message, msgCaption, System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Exclamation)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Purpose:write the whole document to full_pathname, segment by segment in file order: the
    ''' buffered segments from the list, swapped ones from their swap files, and the rest read
    ''' again from the source file. The output goes to a temp file that then replaces
    ''' full_pathname, and the meta file (.stb) of that path is removed. Writing drops the blank
    ''' rows of deleted nodes and recounts the segments, so the segment table no longer matches the
    ''' written file: with reloadAfter the written file is opened again (from its top) at once;
    ''' otherwise the caller must reopen it.
    ''' </summary>
    Private Sub Save_Entire_File(ByVal full_pathname As String, ByVal reloadAfter As Boolean)
        ' While the source is still being read the segment table is not complete, and the file
        ' would be cut short.
        If Not sourceRead Then
            Throw New IOException("The file is still being read. Save it once reading has finished.")
        End If
        Dim tempFileName As String = tempFolder + "\taltenex.xml"
        If System.IO.File.Exists(tempFileName) Then
            System.IO.File.Delete(tempFileName)
        End If
        Dim lastSegment As Integer = If(storage Is Nothing, 0, Math.Min(segmentCount, storage.GetUpperBound(0)))
        ' Segments are read from the source in its own encoding and written in the declared one.
        Dim sourceEncoding As System.Text.Encoding = enc
        Dim outputEncoding As System.Text.Encoding = DeclaredOutputEncoding()
        toolStripProgressBar.Maximum = lastSegment + 1
        toolStripProgressBar.Value = 0
        Try
            For segment As Integer = 0 To lastSegment
                If bufferedSegments Is Nothing OrElse bufferedSegments.Count = 0 OrElse storage Is Nothing OrElse
                   (lastSegment = 0 AndAlso bufferedSegments.Count = 1 AndAlso bufferedSegments(0) = 0) Then
                    enc = outputEncoding
                    WriteListBoxToFile(tempFileName, topList, -1)
                    Exit For
                End If
                If bufferedSegments.Contains(segment) Then
                    enc = outputEncoding
                    WriteListBoxToFile(tempFileName, topList, segment)
                ElseIf Not String.IsNullOrEmpty(storage(segment, 0)) AndAlso System.IO.File.Exists(storage(segment, 0)) Then
                    enc = outputEncoding
                    combineOneSwapFileIntoTempFile(storage(segment, 0), tempFileName, segment)
                Else
                    enc = sourceEncoding
                    Dim segmentList As ListBox = ReadSourceSegment(segment)
                    enc = outputEncoding
                    WriteListBoxToFile(tempFileName, segmentList, -1)
                End If
                toolStripProgressBar.Value = segment + 1
                Application.DoEvents()
            Next
        Catch
            ' A failed save leaves the document as it was read.
            enc = sourceEncoding
            Throw
        End Try
        ' A write that left no output leaves the file as it is.
        If Not System.IO.File.Exists(tempFileName) Then
            enc = sourceEncoding
            Throw New IOException("Unable to save in encoding " & outputEncoding.BodyName & ".")
        End If
        ' From here on the written file is the one read.
        enc = outputEncoding
        If System.IO.File.Exists(full_pathname) Then
            System.IO.File.Delete(full_pathname)
        End If
        System.IO.File.Move(tempFileName, full_pathname)
        If System.IO.File.Exists(full_pathname & ".stb") Then
            Dim stubInfo As New System.IO.FileInfo(full_pathname & ".stb")
            stubInfo.IsReadOnly = False
            System.IO.File.Delete(full_pathname & ".stb")
        End If
        fileSize = New System.IO.FileInfo(full_pathname).Length
        If reloadAfter Then
            ' The saved file is read as a new document. This reload is no user open, so it shows no
            ' FormNag (OpenFile shows it when parser is set).
            DataIsDirty = False
            xmlfile = full_pathname
            parser = Nothing
            OpenFile()
        End If
    End Sub

    ''' <summary>
    ''' The encoding a save writes: the one the XmlDeclaration names (the node panel accepts utf-8,
    ''' utf-16 and iso-8859-1 there), else the encoding the document was read in. The declaration is
    ''' looked for among the first entries of segment 0 when that segment is at the head of the list.
    ''' A name that only repeats the encoding read (utf-16 for a big-endian file too) keeps it.
    ''' </summary>
    Private Function DeclaredOutputEncoding() As System.Text.Encoding
        Dim result As System.Text.Encoding = enc
        If bufferedSegments Is Nothing OrElse bufferedSegments.Count = 0 OrElse bufferedSegments(0) <> 0 Then
            Return result
        End If
        For i As Integer = 0 To Math.Min(topList.Items.Count - 1, 5)
            If getnodeType(i) = "XmlDeclaration" Then
                Dim declaration As String = getnodeValue(i)
                Dim at As Integer = declaration.IndexOf("encoding")
                If at < 0 Then
                    Exit For
                End If
                Dim value As String = declaration.Substring(at + 8).TrimStart()
                If Not value.StartsWith("=") Then
                    Exit For
                End If
                value = value.Substring(1).TrimStart()
                If value.Length < 2 Then
                    Exit For
                End If
                Dim closing As Integer = value.IndexOf(value(0), 1)
                If closing < 0 Then
                    Exit For
                End If
                Try
                    Dim declared As System.Text.Encoding = System.Text.Encoding.GetEncoding(value.Substring(1, closing - 1).Trim())
                    If result Is Nothing OrElse (declared.WebName <> result.WebName AndAlso
                        Not (declared.BodyName = "utf-16" AndAlso result.BodyName.ToUpper().StartsWith("UNICODE"))) Then
                        result = declared
                    End If
                Catch ex As ArgumentException
                End Try
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reads a segment that is neither buffered nor swapped from the source file, the way
    ''' FetchData does, into a list of its own.
    ''' </summary>
    Private Function ReadSourceSegment(ByVal segment As Integer) As ListBox
        Dim segmentList As New ListBox
        ' FetchData's callers keep a placeholder at the head of the list while a segment loads.
        segmentList.Items.Add("xx")
        Dim startByte As Long = Convert.ToInt64(storage(segment, 1))
        Dim stopByte As Long = If(segment < segmentCount, Convert.ToInt64(storage(segment + 1, 1)), startByte)
        If segment = 0 AndAlso segment < segmentCount AndAlso enc Is System.Text.Encoding.Unicode Then
            stopByte += 1
        End If
        Dim preNodeCount As Integer = If(segment > 0, Convert.ToInt32(storage(segment, 3)), 0)
        Using fs As New FileStream(xmlfile, FileMode.Open, FileAccess.Read)
            hiddenTreeView.LoadBufferFromSource(enc, fs, segmentList, startByte, stopByte, Convert.ToInt32(storage(segment, 2)), preNodeCount)
        End Using
        segmentList.Items.RemoveAt(0)
        Return segmentList
    End Function

    ''' <summary>
    ''' The size kept for the open file is taken from the file just written, and the meta file
    ''' (.stb) beside it, which describes content that was replaced, is removed so the next open
    ''' reads the file afresh.
    ''' </summary>
    Private Sub InitializeBackUpFileInfo(ByVal savedFile As String)
        If String.IsNullOrEmpty(savedFile) OrElse Not System.IO.File.Exists(savedFile) Then
            Return
        End If
        fileSize = New System.IO.FileInfo(savedFile).Length
        If System.IO.File.Exists(savedFile & ".stb") Then
            Dim stubInfo As New System.IO.FileInfo(savedFile & ".stb")
            stubInfo.IsReadOnly = False
            System.IO.File.Delete(savedFile & ".stb")
        End If
    End Sub

    ''' <summary>
    ''' Purpose:get the swap file name of a segment, creating a new one if none is set
    ''' </summary>
    ''' <param name="curSegment"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Friend Shared Function SwapFileName(ByVal curSegment As Integer) As String
        ' Column 0 of storage holds the swap file path of each segment; it is created on first
        ' use, so storage must already be sized to include curSegment.
        Dim fileName As String = storage(curSegment, 0)
        If String.IsNullOrEmpty(fileName) Then
            fileName = NewSwapFileName()
            storage(curSegment, 0) = fileName
        End If
        Return fileName
    End Function

    ''' <summary>
    ''' Purpose:Return a new swap file name.
    ''' </summary>
    Friend Shared Function NewSwapFileName() As String
        Dim swapName As String = String.Empty
        ' The name is the temp folder, the file name up to its first dot, the running ID and
        ' ".tmp": "data.big.xml" with ID 3 gives "data3.tmp".
        Dim f1Name As String = New System.IO.FileInfo(xmlfile).Name
        Dim index As Integer = f1Name.IndexOf(".")
        ' A name that starts with a dot is used whole.
        If index > 0 Then
            f1Name = f1Name.Substring(0, index)
        End If
        swapName = String.Concat(tempFolder, "\", f1Name, swapFileID.ToString(), ".tmp")
        ' Each call advances the ID, so repeated calls give different names.
        swapFileID += 1
        Return swapName
    End Function

    ''' <summary>
    ''' Purpose:delete the swap files of the current XML file from the temp folder
    ''' </summary>
    Friend Shared Sub DeleteXmlFileSwapFiles()
        Dim strFileName As String = String.Empty
        Try
            strFileName = New System.IO.FileInfo(xmlfile).Name
            Dim index As Integer = strFileName.IndexOf(".")
            If index > 0 Then
                strFileName = strFileName.Substring(0, index)
            End If
            ' The pattern matches every .tmp file whose name starts with the prefix, including
            ' files of another XML file with the same prefix; any error ends the deletion without
            ' a message.
            For Each file As System.IO.FileInfo In New System.IO.DirectoryInfo(tempFolder).GetFiles(strFileName + "*.tmp")
                file.Delete()
            Next
        Catch
        End Try
    End Sub


    Friend Shared Sub DeleteSwapFiles()
        DeleteSwapFilesFromStorage()
    End Sub

    ''' <summary>
    ''' Purpose:delete the swap files listed in storage and clear their entries
    ''' </summary>
    Friend Shared Sub DeleteSwapFilesFromStorage()
        If storage Is Nothing Then
            Return
        End If
        Dim swapName As String = String.Empty
        For i As Integer = 0 To storage.GetUpperBound(0)
            swapName = storage(i, 0)
            If Not String.IsNullOrEmpty(swapName) Then
                Try
                    ' The entry is cleared before the delete, so a file that cannot be deleted
                    ' stays on disk but is no longer listed.
                    storage(i, 0) = String.Empty
                    If System.IO.File.Exists(swapName) Then
                        File.Delete(swapName)
                    End If
                Catch ex As UnauthorizedAccessException
                    System.Windows.Forms.MessageBox.Show(ex.Message, msgCaption,
                                                         System.Windows.Forms.MessageBoxButtons.OK,
                                                         System.Windows.Forms.MessageBoxIcon.Information)
                Catch ex As IOException
                    System.Windows.Forms.MessageBox.Show(ex.Message, msgCaption,
                                                         System.Windows.Forms.MessageBoxButtons.OK,
                                                         System.Windows.Forms.MessageBoxIcon.Information)
                Catch
                End Try
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns True if any listed swap file still exists; an exception while checking also counts
    ''' as True.
    ''' </summary>
    Private Function filedroped() As Boolean
        Dim gotit As Boolean = False
        If storage Is Nothing Then
            Return False
        End If
        Try
            Dim swapName As String = String.Empty
            For i As Integer = 0 To storage.GetUpperBound(0)
                swapName = storage(i, 0)
                If (Not String.IsNullOrEmpty(swapName)) AndAlso System.IO.File.Exists(swapName) Then
                    gotit = True
                    Exit For
                End If
            Next
        Catch
            gotit = True
        End Try
        Return gotit
    End Function
    Private Function loadfirstsegment() As Boolean
        Dim worked As Boolean = True
        Try
            ' UTF-8 is used when the reader reports no encoding or fails before the first element.
            enc = System.Text.Encoding.UTF8
            Using reader As XmlTextReader = New XmlTextReader(xmlfile)
                ' DTDs are allowed, but with no resolver external entities and DTDs are not
                ' fetched.
                reader.ProhibitDtd = False
                reader.XmlResolver = Nothing
                Try
                    ' Reading stops at the first element; its name and namespace become the root
                    ' values.
                    While (reader.Read())
                        If (reader.NodeType = System.Xml.XmlNodeType.Element) Then
                            enc = reader.Encoding
                            If enc Is Nothing Then
                                enc = System.Text.Encoding.UTF8
                            End If
                            docElemTreeNode = New TalteNexTreeNode()
                            rootNode = reader.Name
                            rootNodeNamespace = reader.NamespaceURI
                            Exit While
                        End If
                    End While
                Catch
                End Try
            End Using
            Dim segmentLoad As Integer = 0

            bufferedSegments.Clear()
            bufferedSegments.Add(segmentLoad)

            topList.Items.Clear()
            ' A placeholder item sits at index 0 during the load and is removed afterwards.
            topList.Items.Add("xx")

            errorTrace = "loadfirstsegment "
            ' LoadFileFragment returns the number of items added; 0 means the first segment could
            ' not be loaded.
            Dim lastAdded As Integer = FetchData(segmentLoad, segmentLoad, 1)
            ' docElemTreeNode is set only for the duration of this load.
            docElemTreeNode = Nothing
            If lastAdded = 0 Then
                Return False
            End If

            'remove the temp string
            topList.Items.RemoveAt(0)
            currentSegment = 0

        Catch
            worked = False
        End Try
        Return worked
    End Function
    ''' <summary>
    ''' Rebuilds the list from segment 0 after a save; if nothing loads, the file is closed and the
    ''' user is offered a reopen.
    ''' </summary>
    Private Sub reloadbuffer()
        Try
            Dim segmentLoad As Integer = 0

            bufferedSegments.Clear()
            bufferedSegments.Add(segmentLoad)

            topList.Items.Clear()
            topList.Items.Add("xx")

            errorTrace = "reloadbuffer "
            Dim lastAdded As Integer = FetchData(segmentLoad, segmentLoad, 1)
            If lastAdded = 0 Then
                Dim curDirty As String = xmlfile
                FileClose_Click(Nothing, Nothing)

                xtv.Controls.Clear()
                Dim restorePoint As System.Windows.Forms.DialogResult =
                        System.Windows.Forms.MessageBox.Show(
                            xmlfile +
                            "Unable to update the treeview. The XML file needs to be closed and re-opened. Open now?",
                            msgCaption, System.Windows.Forms.MessageBoxButtons.YesNo,
                            System.Windows.Forms.MessageBoxIcon.Question)
                If restorePoint = System.Windows.Forms.DialogResult.Yes Then
                    Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
                    xmlfile = curDirty
                    OpenFile()
                    Me.Cursor = Cursors.Default
                End If
                Return
            End If

            'remove the temp string
            topList.Items.RemoveAt(0)

            ' The deleted-node list referred to the old list positions and no longer applies after
            ' a reload.
            DeletedNodes.Clear()

            NavigateList(1, Keys.Home, 0)

            ShowNodeCountInfo()
        Catch
        End Try
    End Sub

    Private Function getFileLength(ByVal myFilePath As String) As Long
        Dim len As Long = 0
        ' get file path, open file, get file length
        Dim fI As FileStream = New FileStream(myFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
        len = fI.Length
        'close the file stream
        fI.Close()
        fI.Dispose()
        Return len
    End Function

    ''' <summary>
    ''' Returns 0 when no segments are buffered.
    ''' </summary>
    Private Function getMaxSegmentUsed() As Integer
        Dim maxSegmentUsed As Integer = 0
        If bufferedSegments Is Nothing Then
            Return 0
        End If
        For Each seg As Integer In bufferedSegments
            If seg > maxSegmentUsed Then
                maxSegmentUsed = seg
            End If
        Next
        Return maxSegmentUsed
    End Function

    ''' <summary>
    '''  Writes the loaded nodes to a temp file, moves it to the given path and reloads the buffer.
    ''' </summary>
    ''' <param name="full_pathname"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub Save_Loaded_File(ByVal full_pathname As String)
        ' The temp path is fixed and the writer appends, so any leftover file is deleted first.
        Dim tempFileName As String = tempFolder + "\taltenex.xml"
        If System.IO.File.Exists(tempFileName) Then
            System.IO.File.Delete(tempFileName)
        End If
        ' The whole document is in the list and is read back from the written file, so the
        ' declared encoding becomes the document's.
        enc = DeclaredOutputEncoding()
        WriteListBoxToFile(tempFileName, topList, 0)
        ' File.Move fails when the destination exists, so the target is deleted first.
        If System.IO.File.Exists(full_pathname) Then
            System.IO.File.Delete(full_pathname)
        End If
        ' Waits half a second between deleting the target and moving the temp file.
        System.Threading.Thread.Sleep(500)
        System.IO.File.Move(tempFileName, full_pathname)
        xmlfile = full_pathname
        fileSize = New System.IO.FileInfo(full_pathname).Length
        reloadbuffer()
    End Sub

    ''' <summary>
    ''' write each swap file fragment to an output file
    ''' </summary>
    ''' <param name="curSwapFile"></param>
    ''' <param name="writeFileName"></param>
    ''' <remarks></remarks>
    Private Sub combineOneSwapFileIntoTempFile(ByVal curSwapFile As String, ByVal writeFileName As String,
                                               ByVal segment As Integer)

        ' UTF-8 and UTF-16 get their own writers; any other encoding is written as it is.
        If enc.BodyName = "utf-8" Then
            ' UTF-8 is written with a byte order mark and appended to the output.
            Using writer As New StreamWriter(writeFileName, True, New UTF8Encoding(True, False))
                CombineOneSwapFile2(curSwapFile, writeFileName, writer, segment)
                writer.Close()
            End Using
        ElseIf enc.BodyName = "utf-16" OrElse enc.BodyName.ToUpper().StartsWith("UNICODE") Then
            ' A body name other than "utf-16" (the "unicodeFFFE" form) selects big-endian UTF-16;
            ' both forms write a byte order mark.
            Dim isByte As Boolean = (If(enc.BodyName = "utf-16", False, True))
            Using writer As New StreamWriter(writeFileName, True, New UnicodeEncoding(isByte, True))
                CombineOneSwapFile2(curSwapFile, writeFileName, writer, segment)
                writer.Close()
            End Using
        Else
            Using writer As New StreamWriter(writeFileName, True, enc)
                CombineOneSwapFile2(curSwapFile, writeFileName, writer, segment)
                writer.Close()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' write each swap file fragment to the writer
    ''' </summary>
    ''' <param name="readFilename"></param>
    ''' <param name="writeFileName"></param>
    ''' <param name="writer"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub CombineOneSwapFile2(ByVal readFilename As String, ByVal writeFileName As String,
                                    ByVal writer As System.IO.StreamWriter, ByVal currentSegment As Integer)
        ' Reads one swap file and appends its lines to the writer, updating the tag and node
        ' counts of the segment in storage.
        Dim alreadyAddedRestoreLine As Boolean = False
        Dim linendings As Integer = lineEndings

        Dim sr As New StreamReader(readFilename)
        Try
            Using sr

                Dim line As String = String.Empty
                Dim lastline As String = String.Empty
                Dim tagCount As Integer = 0
                Dim curTagCount As Integer = 0
                Dim nodeSize As Integer = 0

                While True
                    ' An empty line marks a removed node: the segment's stored size and the count
                    ' in column 4 both drop by one.
                    line = sr.ReadLine()
                    If line Is Nothing Then
                        Exit While
                    End If

                    If Not String.IsNullOrEmpty(line) Then
                        lastline = line

                        If (Not (IsRegistered) AndAlso line.Contains("With TalteNex")) Then
                            alreadyAddedRestoreLine = True
                        End If
                        If line.Contains("&nodetype=Element&") Then
                            tagCount += 1
                        End If

                        If (line.IndexOf("&v=") >= 0) Then
                            line = line.Substring(0, line.IndexOf("&v="))
                        End If
                        ' Stored "\N" becomes a line feed and "\B" a backslash; line ending 0
                        ' turns line feeds into CrLf, 2 removes them, any other value keeps them.
                        line = line.Replace("\N", vbLf).Replace("\B", "\")
                        If (linendings = 0) Then
                            line = line.Replace(vbLf, ControlChars.CrLf)
                        ElseIf (linendings = 2) Then
                            line = line.Replace(vbLf, "")
                        End If
                        ' Write, not WriteLine: line breaks come only from the node text.
                        writer.Write(line)
                        nodeSize += 1
                    Else
                        UpdateNodeCount(CLng(nodeSize), -1, currentSegment)
                        curTagCount = Convert.ToInt32(storage(currentSegment, 4)) - 1
                        storage(currentSegment, 4) = curTagCount.ToString()
                    End If
                End While
                ' Column 2 of storage receives the number of start and self-closed tags in this
                ' segment.
                storage(currentSegment, 2) = tagCount.ToString()
                ' in case this long line has no end tag such as a text or comment, need to add at least one line back with restore data.
                If Not IsRegistered AndAlso Not alreadyAddedRestoreLine AndAlso
                   currentSegment = segmentCount AndAlso Not lastline.Contains(trialComment.Trim()) Then
                    UpdateNodeCount(CLng(nodeSize), 1, currentSegment)
                    writer.Write(trialComment.Trim())
                    curTagCount = Convert.ToInt32(storage(currentSegment, 4)) + 1
                    storage(currentSegment, 4) = curTagCount.ToString()
                    totalNodeCount += 1
                End If
                sr.Close()
            End Using
            writer.Close()
        Catch ex As IOException
            Throw New IOException("Error saving to temp file from swap file " + readFilename)
        Finally
            sr.Close()
            writer.Close()
        End Try
    End Sub


#Region " Write ..."
    ''' <summary>
    ''' Purpose:write the content of a listbox to a file in the current encoding
    ''' </summary>
    ''' <param name="full_pathname"></param>
    ''' <param name="listboxPreview"></param>
    ''' <remarks></remarks>
    Private Sub WriteListBoxToFile(ByVal full_pathname As String, ByVal listboxPreview As ListBox, ByVal curSegment As Integer)
        If (enc.BodyName = "utf-8") Then
            Using writer As New StreamWriter(full_pathname, True, New UTF8Encoding(True, False))
                'start write
                CombineContentOfListboxToFile2(writer, listboxPreview, curSegment)

                writer.Close()
            End Using
        ElseIf (enc.BodyName = "utf-16" OrElse enc.BodyName.ToUpper().StartsWith("UNICODE")) Then
            Dim isByte As Boolean = (If(enc.BodyName = "utf-16", False, True))
            Using writer As New StreamWriter(full_pathname, True, New UnicodeEncoding(isByte, True))
                CombineContentOfListboxToFile2(writer, listboxPreview, curSegment)
                writer.Close()
            End Using
        Else
            Using writer As New StreamWriter(full_pathname, True, enc)
                CombineContentOfListboxToFile2(writer, listboxPreview, curSegment)
                writer.Flush()
                writer.Close()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Purpose:write the listbox lines of a segment to the stream writer
    ''' </summary>
    ''' <param name="writer"></param>
    ''' <param name="listboxPreview"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub CombineContentOfListboxToFile2(ByVal writer As System.IO.StreamWriter,
                                               ByVal listboxPreview As System.Windows.Forms.ListBox,
                                               ByVal curSegment As Integer)
        ' Used in for saving to file
        Dim linendings As Integer = lineEndings
        Dim startload As Integer = 0
        Dim endLoad As Integer = 0
        Dim curTotalNodes As Integer = 0
        Dim loadSegment As Integer = 0
        Dim counter As Integer = 0
        ' A segment of -1 writes the whole list; otherwise the range comes from adding the column
        ' 4 counts of the buffered segments in order.
        If (curSegment = -1 OrElse bufferedSegments Is Nothing OrElse bufferedSegments.Count = 0) Then
            startload = 0
            endLoad = listboxPreview.Items.Count - 1
        Else
            counter = 0
            ' With counts 100, 80 and 50 for buffered segments 0, 1 and 2, segment 1 covers items
            ' 100 to 179. A segment not in the list leaves endLoad at 0 and writes nothing.
            While (counter < bufferedSegments.Count)
                loadSegment = bufferedSegments(counter)
                curTotalNodes = curTotalNodes + Convert.ToInt32(storage(loadSegment, 4))
                If (curSegment = loadSegment) Then
                    endLoad = curTotalNodes - 1
                    Exit While
                End If
                startload = curTotalNodes
                counter += 1
            End While
            ' The range is cut to the items that are actually in the list.
            If (endLoad >= listboxPreview.Items.Count) Then
                endLoad = listboxPreview.Items.Count - 1
            End If
        End If

        Dim tline As String = String.Empty
        counter = 0
        Dim nodeSize As Integer = 0 ' count non blank lines 
        Dim singleTagCount As Integer = 0 'count newly filtered nodes
        Dim alreadyAddedRestoreLine As Boolean = False
        Try
            counter = startload
            While (counter <= endLoad)
                tline = listboxPreview.Items(counter).ToString()
                If Not String.IsNullOrEmpty(tline) Then

                    If (Not (IsRegistered) AndAlso tline.Contains("With TalteNex")) Then
                        alreadyAddedRestoreLine = True
                    End If
                    ' Within the first ten lines of the range, the first line marked
                    ' "&v=0&e=true&nodetype=Element" gets the trial comment written before it,
                    ' once per call.
                    If (Not IsRegistered AndAlso Not alreadyAddedRestoreLine AndAlso counter < (startload + 10) AndAlso
                        tline.Contains("&v=0&e=true&nodetype=Element")) Then
                        ' in case this long line has no end tag such as a text or comment, need to add at least one line back with restore data.
                        UpdateNodeCount(CLng(counter), 1, curSegment)
                        writer.Write(trialComment.Trim())
                        ' A segment of -1 (a list that is not the buffer) has no storage row to count in.
                        If curSegment >= 0 Then
                        Dim singleTagCntAlso As Integer = Convert.ToInt32(storage(curSegment, 4))
                        singleTagCntAlso += 1
                        singleTagCount = singleTagCntAlso
                        storage(curSegment, 4) = singleTagCntAlso.ToString()
                        totalNodeCount += 1
                        End If
                        alreadyAddedRestoreLine = True
                    End If

                    If tline.Contains("&nodetype=Element&") Then
                        nodeSize += 1
                    End If

                    If (tline.IndexOf("&v=") >= 0) Then
                        tline = tline.Substring(0, tline.IndexOf("&v="))
                    End If
                    ' Line ending 0 turns line feeds into CrLf, 2 removes them, any other value
                    ' keeps them.
                    If (linendings = 0) Then
                        tline = tline.Replace(vbLf, ControlChars.CrLf)
                    ElseIf (linendings = 2) Then
                        tline = tline.Replace(vbLf, "")
                    End If
                    'save the line to output file.
                    writer.Write(tline)
                ElseIf curSegment >= 0 Then
                    UpdateNodeCount(CLng(counter), -1, curSegment)
                    singleTagCount = Convert.ToInt32(storage(curSegment, 4))
                    singleTagCount -= 1
                    storage(curSegment, 4) = singleTagCount.ToString()
                End If
                counter += 1
            End While
            ' Storage is not updated for a segment of -1.
            If storage IsNot Nothing AndAlso curSegment >= 0 Then
                storage(curSegment, 2) = nodeSize.ToString()
            End If
        Catch ex As System.IO.IOException
            Throw New System.IO.IOException("Error saving to temp file.")
        Catch ex As System.ArgumentException
            Throw New System.ArgumentException("Error saving to temp file.")
        End Try
    End Sub
#End Region

End Class
