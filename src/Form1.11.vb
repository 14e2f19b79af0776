' Applies edits from the node panel to the loaded XML, opens a file into the tree view, and makes
' two load-time file checks. UpdateNodeFromEditPanel reads the panel's controls for the node whose
' topList index is in gbx.Tag. It rebuilds that node's markup in the list entry, keeping the
' fields from "&v=" on, rewrites the visible row's text, then trims, sizes and colours the row.
' OpenFile closes every reader of the previous document, resets shared lists and the status bar,
' and keeps or deletes the ".stb" stub file according to the validate settings and
' IsDestroyStubFile. It then runs ProcessLoad, reports the result in the message grid and status
' bar, and scales the vertical scroll bar to the node count. The fields reader, parser,
' processingState and openedXmlFile carry state between these methods and from one open to the
' next.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema

Partial Public Class Form1
    Inherits Form

    ' The node panel's edit flag (containsEditedData, Form1.23) tells whether its text was changed.
    Private ReadOnly Property isEditActivated As Boolean
        Get
            Return containsEditedData
        End Get
    End Property
    ''' <summary>
    ''' Set to the tree's visible row count on each open and used as the scroll bar's LargeChange.
    ''' </summary>
    Private scrollValue As Integer
    ''' <summary>
    ''' Shared by UpdateNodeFromEditPanel and isDtdExist; each assigns a new XmlTextReader here
    ''' before reading and closes it afterwards.
    ''' </summary>
    Private reader As XmlTextReader
    ''' <summary>
    ''' Nothing until the first open succeeds, then set to xtv; when it is set, the next OpenFile
    ''' shows the dialog and closes this reader's source first.
    ''' </summary>
    Private parser As TreeViewEx
    ' The validating reader is LoadValidator (Form1.8), closed with the source reader before the file is
    ' written or reopened.
    Private ReadOnly Property parserValidate As ValidateOpen
        Get
            Return LoadValidator
        End Get
    End Property
    ''' <summary>
    ''' Takes the tree's top row once a load finishes.
    ''' </summary>
    Private topTreeNode As RichTextBox
    ''' <summary>
    ''' The row rewritten by UpdateNodeFromEditPanel; it is the row linked to the edited list entry,
    ''' found again on every call.
    ''' </summary>
    Private currentVisibleNode As TalteNexTreeNode
    ''' <summary>
    ''' Set to 2 once a load completes; OpenFile's XmlException handler clears the status bar only
    ''' when it is not 2, so a parse error after a good load keeps the shown file details.
    ''' </summary>
    Private processingState As Integer
    ''' <summary>
    ''' Cleared at the start of every open.
    ''' </summary>
    Private CurrentXpathNoIndex As XPathNoIndex
    ''' <summary>
    ''' Empty until the first successful open.
    ''' </summary>
    Private openedXmlFile As String
    Private maxNodeTextLength As Integer
    Private nodeCharWidth As Integer
    ' The nodes per scroll bar unit, one value with scrollDivisor (Form1.8 FinalizeTree); at least 1, as the
    ' node count is divided by it.
    Private Property verticalScrollMax As Integer
        Get
            Return Math.Max(1, scrollDivisor)
        End Get
        Set(ByVal value As Integer)
            scrollDivisor = value
        End Set
    End Property
    ''' <summary>
    ''' Used as the caption of the message boxes raised in this file.
    ''' </summary>
    Private Shared rootName As String

    ''' <summary>
    ''' Returns False only when a declaration attribute value is rejected or a CDATA, comment or
    ''' processing instruction node cannot be parsed. Every other path returns True, including the
    ''' handled exceptions, and any changes made before an exception stay in place.
    ''' </summary>
    Private Function UpdateNodeFromEditPanel() As Boolean
        ' The document is being changed, so an earlier well-formed result no longer applies and
        ' its message is blanked.
        If errorGrid.Rows.Count > 0 AndAlso Convert.ToString(errorGrid.Rows(0).Cells(0).Value) = "XML is well-formed" Then
            errorGrid.Rows(0).Cells(0).Value = ""
        End If
        ' Saving is enabled as soon as an edit is applied, before any branch runs.
        File_Save.Enabled = True
        Dim nodeString As String = String.Empty
        Dim nodeIndex As Integer
        Dim nodeType As String
        Dim nodeData As String
        Dim originalData As String
        Dim newText As String
        Dim oldText As String
        Dim tagType As String
        Dim oldAttribute As String
        Dim newAttribute As String
        Dim editBox As RichTextBox
        Dim editTag As String
        Dim editValue As String
        Dim nodeText As String
        Dim controlIndex As Integer
        Dim attributeName As String
        Dim attributeText As String
        Dim quote As String
        Dim oldValue As String
        Dim valuePosition As Integer
        Dim attributeString As String
        Dim elementText As String
        Dim oldElementText As String

        Try
            ' gbx.Tag holds the index into topList of the node being edited.
            nodeIndex = DirectCast(gbx.Tag, Integer)
            ' The node kind picks one branch below, and each branch updates the list entry,
            ' nodeData and the visible row in its own way.
            nodeType = getnodeType(nodeIndex)
            ' The row shown for the edited entry is the one whose text the edit rewrites.
            Dim rowIndex As Integer = GetTreeViewIndexForLinkedNode(nodeIndex)
            If rowIndex >= 0 Then
                currentVisibleNode = CType(xtv.Controls(rowIndex), TalteNexTreeNode)
            End If
            ' nodeString is the whole list entry, holding markup plus fields; nodeData is only the
            ' node's markup as returned by getnodeValue.
            nodeString = topList.Items(nodeIndex).ToString()
            nodeData = getnodeValue(nodeIndex)
            ' originalData keeps the markup from before the edit, so the declaration branch can
            ' locate it inside the list entry after nodeData changes.
            originalData = nodeData
            newText = String.Empty
            oldText = String.Empty
            tagType = String.Empty
            Select Case nodeType
                Case "XmlDeclaration"
                    oldAttribute = String.Empty
                    newAttribute = String.Empty
                    ' Each control tagged "Attribute:encoding" or "Attribute:standalone" carries a
                    ' new value. Controls with other tags or no tag are left alone.
                    For Each ctl As Control In gbx.Controls
                        If ctl.Tag IsNot Nothing Then
                            Select Case Convert.ToString(ctl.Tag)
                                Case "Attribute:encoding"
                                    ' The old attribute runs from its name to the first space, or
                                    ' to "?" when no space follows. For example,
                                    ' encoding="utf-8"?> is cut at "?", giving encoding="utf-8",
                                    ' which is then replaced as a whole.
                                    oldAttribute = nodeData.Substring(nodeData.IndexOf("encoding="))
                                    If oldAttribute.Contains(" ") Then
                                        oldAttribute = oldAttribute.Substring(0, oldAttribute.IndexOf(" "))
                                    ElseIf oldAttribute.Contains("?") Then
                                        oldAttribute = oldAttribute.Substring(0, oldAttribute.IndexOf("?"))
                                    End If
                                    ' The trimmed value is wrapped in quoteChr. It is accepted
                                    ' when, compared in upper case, it contains UTF-8, UTF-16 or
                                    ' ISO-8859-1; otherwise the edit is refused and the method
                                    ' returns False.
                                    newAttribute = "encoding=" & quoteChr & ctl.Text.Trim() & quoteChr
                                    If Not newAttribute.ToUpper().Contains("UTF-8") AndAlso Not newAttribute.ToUpper().Contains("UTF-16") AndAlso Not newAttribute.ToUpper().Contains("ISO-8859-1") Then
                                        ShowMessage("utf-8, utf-16 or iso-8859-1", rootName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        Return False
                                    End If
                                    nodeData = nodeData.Replace(oldAttribute, newAttribute)
                                Case "Attribute:standalone"
                                    oldAttribute = nodeData.Substring(nodeData.IndexOf("standalone="))
                                    If oldAttribute.Contains(" ") Then
                                        oldAttribute = oldAttribute.Substring(0, oldAttribute.IndexOf(" "))
                                    ElseIf oldAttribute.Contains("?") Then
                                        oldAttribute = oldAttribute.Substring(0, oldAttribute.IndexOf("?"))
                                    End If
                                    ' The value is lower-cased before the check, so "YES" from the
                                    ' panel is stored as "yes".
                                    newAttribute = "standalone=" & quoteChr & ctl.Text.Trim().ToLower() & quoteChr
                                    If Not newAttribute.Contains("yes") AndAlso Not newAttribute.Contains("no") Then
                                        ShowMessage("yes or no only. Lower-case only.", rootName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        Return False
                                    End If
                                    nodeData = nodeData.Replace(oldAttribute, newAttribute)
                            End Select
                            ' nodeString is never reassigned in this loop and originalData never
                            ' changes. Each pass therefore replaces the original markup with the
                            ' nodeData built so far, and after the last attribute control the
                            ' entry holds every change.
                            If ctl.Tag.ToString().Contains("Attribute") Then
                                topList.Items(nodeIndex) = nodeString.Replace(originalData, nodeData)
                                currentVisibleNode.Text = nodeData.Trim()
                                If isEditActivated Then
                                    DataIsDirty = True
                                End If
                            End If
                        End If
                    Next

                Case "Text"
                    ' For single-value node kinds, the panel's third control (index 2) holds the
                    ' edited text.
                    newText = gbx.Controls(2).Text
                    oldText = nodeData
                    ' Only the text in front of "&v=" is replaced; the entry's fields stay as they are.
                    nodeString = newText & nodeString.Substring(nodeString.IndexOf("&v="))
                    topList.Items(nodeIndex) = nodeString
                    nodeData = newText
                    ' The list keeps the raw text, while the visible row shows what ᡆ returns for
                    ' this node.
                    newText = ᡆ(nodeIndex, newText)
                    currentVisibleNode.Text = newText
                    If isEditActivated Then
                        DataIsDirty = True
                    End If

                Case "CDATA"
                    newText = gbx.Controls(2).Text
                    Try
                        ' The stored markup is parsed as a fragment in element context, with
                        ' namespaces off so that prefixes need no declaration. The first Read
                        ' gives the node, and its Value is the content between the delimiters.
                        reader = New XmlTextReader(nodeData, XmlNodeType.Element, Nothing)
                        reader.Namespaces = False
                        reader.Read()
                        If Not String.IsNullOrEmpty(reader.Value) Then
                            oldText = reader.Value
                        End If
                    Catch xe As XmlException
                        ShowMessage(xe.Message, rootName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    Finally
                        reader.Close()
                    End Try
                    ' Wrapping in brackets ties the match to the CDATA body: old text "a" becomes
                    ' "[a]", which matches inside <![CDATA[a]]> and not another "a" elsewhere in
                    ' the entry.
                    oldText = "[" & oldText & "]"
                    newText = "[" & newText & "]"
                    nodeString = nodeString.Replace(oldText, newText)
                    topList.Items(nodeIndex) = nodeString
                    nodeData = nodeData.Replace(oldText, newText.Trim())
                    currentVisibleNode.Text = nodeData
                    If isEditActivated Then
                        DataIsDirty = True
                    End If

                Case "Comment"
                    newText = gbx.Controls(2).Text
                    Try
                        reader = New XmlTextReader(nodeData, XmlNodeType.Element, Nothing)
                        reader.Namespaces = False
                        reader.Read()
                        If Not String.IsNullOrEmpty(reader.Value) Then
                            oldText = reader.Value
                        End If
                    Catch xe As XmlException
                        ShowMessage(xe.Message, rootName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    Finally
                        reader.Close()
                    End Try
                    ' An empty comment has no old text to replace, so the new text goes straight
                    ' after "<!--"; for example, <!----> becomes <!--new-->.
                    If String.IsNullOrEmpty(oldText.Trim()) Then
                        nodeString = nodeString.Replace("<!--", "<!--" & newText)
                        nodeData = nodeData.Replace("<!--", "<!--" & newText)
                    Else
                        ' In the list entry the match includes both delimiters, so only this
                        ' comment's body changes; the markup for the row replaces the bare text.
                        nodeString = nodeString.Replace("<!--" & oldText & "-->", "<!--" & newText & "-->")
                        nodeData = nodeData.Replace(oldText, newText)
                    End If
                    ' Line breaks become spaces so the row shows the comment on one line.
                    nodeData = nodeData.Replace(vbCrLf, " ")
                    nodeData = nodeData.Replace(vbLf, " ")
                    topList.Items(nodeIndex) = nodeString
                    currentVisibleNode.Text = nodeData
                    If isEditActivated Then
                        DataIsDirty = True
                    End If

                Case "ProcessingInstruction"
                    newText = gbx.Controls(2).Text
                    Try
                        reader = New XmlTextReader(nodeData, XmlNodeType.Element, Nothing)
                        reader.Namespaces = False
                        reader.Read()
                        If Not String.IsNullOrEmpty(reader.Value) Then
                            oldText = reader.Value
                        End If
                    Catch xe As XmlException
                        ShowMessage(xe.Message, rootName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    Finally
                        reader.Close()
                    End Try
                    ' Value is the instruction's data after its target. Replacing it together with
                    ' "?>" changes only the data part, and the leading space keeps target and data
                    ' apart: with empty data, <?pi?> becomes <?pi new?>.
                    nodeString = nodeString.Replace(oldText & "?>", " " & newText & "?>")
                    topList.Items(nodeIndex) = nodeString
                    nodeData = nodeData.Replace(oldText & "?>", " " & newText & "?>")
                    currentVisibleNode.Text = nodeData
                    If isEditActivated Then
                        DataIsDirty = True
                    End If

                ' The start tag is rebuilt in nodeData: the entry's text up to and including the
                ' first "<", then the node name, then each attribute and finally the text or
                ' closing part.
                Case "Element"
                    editBox = Nothing
                    editTag = String.Empty
                    nodeString = topList.Items(nodeIndex).ToString()
                    editValue = String.Empty
                    nodeText = String.Empty
                    nodeData = nodeString.Substring(0, nodeString.IndexOf("<") + 1) & getnodeName(nodeIndex)
                    ' controlIndex starts at 1 and is raised once before each read and once at the
                    ' end of each pass, so the controls read are 2, 4, 6 and so on.
                    controlIndex = 1
                    Do While controlIndex < gbx.Controls.Count
                        controlIndex += 1
                        editBox = DirectCast(gbx.Controls(controlIndex), RichTextBox)
                        editTag = editBox.Tag.ToString()
                        If editTag.Contains(":") Then
                            tagType = editTag.Substring(0, editTag.IndexOf(":"))
                        Else
                            tagType = editTag.Substring(0)
                        End If
                        Select Case tagType
                            Case "Attribute"
                                ' The first attribute, at control 2, adds the space after the
                                ' element name and sets the entry's "&a=" flag to true.
                                If controlIndex = 2 Then
                                    nodeData &= " "
                                    nodeString = nodeString.Replace("&a=false", "&a=true")
                                End If
                                attributeName = editTag.Substring(editTag.IndexOf(":") + 1)
                                attributeText = editBox.Text
                                ' Halving the control index gives the attribute's ordinal: control
                                ' 2 is attribute 1 and control 6 is attribute 3. An empty result
                                ' falls back to quoteChr.
                                quote = GetEndTag(nodeIndex, controlIndex \ 2)
                                If quote = String.Empty Then
                                    quote = quoteChr
                                End If
                                editValue = attributeText
                                editValue = ᡆ(nodeIndex, editValue)
                                ' Entities are expanded only when there is no DTD subset. An empty
                                ' expansion result keeps the value as it was.
                                If String.Equals(dtdSubset, String.Empty) Then
                                    originalData = editValue
                                    editValue = ExpandGeneralEntities(editValue)
                                    If editValue = String.Empty Then
                                        editValue = originalData
                                    End If
                                End If
                                ' Line breaks are removed from the value shown in the row, not
                                ' from the text stored in the entry.
                                editValue = editValue.Replace(vbCrLf, "")
                                editValue = editValue.Replace(vbLf, "")
                                nodeText = currentVisibleNode.Text
                                ' The old value is found in the row text by attribute name and
                                ' quote character, removed, and the new value is inserted at the
                                ' same position, so the rest of the row stays as it was.
                                oldValue = GetQuoteChar(nodeText, attributeName, Convert.ToChar(quote))
                                valuePosition = GetSubstringIndex(nodeText, attributeName, oldValue, quote)
                                nodeText = nodeText.Remove(valuePosition, oldValue.Length)
                                nodeText = nodeText.Insert(valuePosition, editValue)
                                currentVisibleNode.Text = nodeText
                                ' The entry stores the raw panel text, not the display form built
                                ' above.
                                attributeString = attributeName & "=" & quote & attributeText & quote
                                ' A space separates this attribute from the next. With 8 controls,
                                ' attributes are read at 2, 4 and 6; only 2 and 4 are below 5, so
                                ' no space follows the last one.
                                If controlIndex < gbx.Controls.Count - 3 Then
                                    attributeString &= " "
                                End If
                                nodeData &= attributeString
                                If isEditActivated Then
                                    DataIsDirty = True
                                End If

                            Case "Text"
                                elementText = editBox.Text
                                editValue = elementText
                                editValue = ᡆ(nodeIndex, elementText)
                                editValue = editValue.Replace(vbCrLf, "")
                                editValue = editValue.Replace(vbLf, "")
                                GetParentText(nodeIndex)
                                oldElementText = GetParentText(nodeIndex)
                                oldElementText = oldElementText.Replace(vbCrLf, "")
                                oldElementText = oldElementText.Replace(vbLf, "")
                                If oldElementText <> String.Empty Then
                                    oldElementText = ᡆ(nodeIndex, oldElementText)
                                End If
                                nodeText = currentVisibleNode.Text
                                ' An element whose end tag is a row of its own has children too; only
                                ' inserted rows carry the "&i&" flag HasChildNodes reads.
                                If HasChildNodes(nodeIndex) OrElse NodeHasEndTag(nodeIndex) Then
                                    ' When the end tag has a row of its own, the entry gets ">"
                                    ' and the text with no closing tag, and the row's old text is
                                    ' swapped for the new or inserted after the first ">".
                                    If oldElementText <> String.Empty Then
                                        nodeText = nodeText.Replace(oldElementText, editValue)
                                    ElseIf editValue <> String.Empty Then
                                        nodeText = nodeText.Insert(nodeText.IndexOf(">") + 1, editValue)
                                    End If
                                    nodeData = nodeData & ">" & elementText
                                ElseIf editValue <> String.Empty Then
                                    If oldElementText <> String.Empty Then
                                        nodeText = nodeText.Replace(oldElementText, editValue)
                                        nodeData = nodeData & ">" & elementText & "</" & getnodeName(nodeIndex) & ">"
                                    Else
                                        ' A self-closing row is opened up for the text: <b/>
                                        ' becomes <b>, then <b></b>, then <b>x</b> with "x"
                                        ' inserted after the first ">".
                                        If nodeText.Contains("/>") Then
                                            If nodeText.EndsWith(" />") Then
                                                nodeText = nodeText.Replace(" />", ">")
                                            Else
                                                nodeText = nodeText.Replace("/>", ">")
                                            End If
                                            nodeText = nodeText & "</" & getnodeName(nodeIndex) & ">"
                                            nodeText = nodeText.Insert(nodeText.IndexOf(">") + 1, editValue)
                                        End If
                                        nodeData = nodeData & ">" & elementText & "</" & getnodeName(nodeIndex) & ">"
                                    End If
                                Else
                                    ' With the text cleared, the old text is removed and an empty
                                    ' pair is collapsed: <b>x</b> becomes <b></b>, then <b/>. The
                                    ' entry gets "/>" to match.
                                    If oldElementText <> String.Empty Then
                                        nodeText = nodeText.Replace(oldElementText, editValue)
                                        If nodeText.EndsWith("></" & getnodeName(nodeIndex) & ">") Then
                                            nodeText = nodeText.Replace("></" & getnodeName(nodeIndex) & ">", "/>")
                                        End If
                                    End If
                                    nodeData &= "/>"
                                End If
                                currentVisibleNode.Text = nodeText
                                ' The entry's "&t=" flag follows whether the element now has text.
                                If Not String.IsNullOrEmpty(elementText) Then
                                    nodeString = nodeString.Replace("&t=false", "&t=true")
                                Else
                                    nodeString = nodeString.Replace("&t=true", "&t=false")
                                End If
                                If isEditActivated Then
                                    DataIsDirty = True
                                End If
                        End Select
                        controlIndex += 1
                    Loop
                    ' The rebuilt markup replaces everything in front of "&v=", and the stored
                    ' fields are kept.
                    topList.Items(nodeIndex) = nodeData & nodeString.Substring(nodeString.IndexOf("&v="))
                    If reader IsNot Nothing Then reader.Close()
            End Select

            ' Every branch ends here: the row is cut to charDisplayLen characters, so with a limit
            ' of 200 a 250-character text shows 200 characters.
            newText = currentVisibleNode.Text
            currentVisibleNode.Text = newText.Substring(0, If(newText.Length <= charDisplayLen, newText.Length, charDisplayLen))
            ' The width is the character count times charLen, so it follows the cut text.
            currentVisibleNode.Width = currentVisibleNode.Text.Length * charLen
            ColorSyntax(nodeIndex, currentVisibleNode)
        Catch xe As XmlException
            If Not xe.Message.Contains("namespace") Then
                ShowMessage(xe.Message, rootName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As IndexOutOfRangeException
            Return True
        Catch ex As ArgumentOutOfRangeException
            Return True
        Catch ex As ArgumentException
            Return True
        Catch ex As NullReferenceException
            Return True
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Shows FormNag modally, with a notice when isSandBoxed is set and an empty prompt otherwise.
    ''' OpenFile calls it only when a document was loaded before.
    ''' </summary>
    Private Sub USShowDialog()
        Dim promptString As String = String.Empty
        If Form1.isSandBoxed Then
            promptString = "Trial has feature and file size limits in sandboxed or VM environment."
        End If

        Dim newForm As New FormNag(promptString)
        newForm.ShowDialog()

    End Sub

    ''' <summary>
    ''' Order matters: readers are closed before the file is opened exclusively, swap and stub files
    ''' are settled before initAll and ProcessLoad, and the status bar, grid and scroll bar are set
    ''' only after the load reports a node count. Early returns leave the current state, and the
    ''' Finally block restores the cursor.
    ''' </summary>
    Private Sub OpenFile()
        Try
            ' parser is set only after a successful open, so the dialog appears from the second
            ' open onwards.
            If Me.parser IsNot Nothing Then
                USShowDialog()
            End If
            textSearchString = String.Empty
            If Me.CurrentXpathNoIndex IsNot Nothing Then
                Me.CurrentXpathNoIndex = Nothing
            End If
            ' Each reader on the previous source is closed. The file is opened next with
            ' FileShare.None, which fails while any of them still holds it.
            If Me.parser IsNot Nothing Then
                Me.parser.CloseSourceFile()
            End If
            ' The source reader may still hold the previous file, which can be this one.
            Me.hiddenTreeView.CloseSourceFile()
            If Me.parserValidate IsNot Nothing Then
                Me.parserValidate.CloseSourceFile()
            End If

            Me.ReloadXMLDictionaries()
            ' The exclusive open gives the size and confirms that no other handle has the file
            ' open; a failure goes to the IOException handler.
            Using stream As New FileStream(xmlfile, FileMode.Open, FileAccess.Read, FileShare.None)
                fileSize = stream.Length()
                stream.Close()
                stream.Dispose()
            End Using

            ' Swap files are deleted, and those in storage are deleted too when a document was
            ' open in the tree.
            DeleteXmlFileSwapFiles()
            If Me.xtv.Controls.Count > 0 AndAlso String.IsNullOrEmpty(openedXmlFile) = False Then
                DeleteSwapFilesFromStorage()
            End If
            ' The stub file sits beside the XML file, with ".stb" added to its full name.
            Dim stubFile As String = xmlfile & ".stb"
            Dim response As DialogResult = System.Windows.Forms.DialogResult.Yes
            ' Reopening the same file with validate on open asks first: No returns and keeps the
            ' current document, while Yes deletes the stub when segments exist. Read-only is
            ' cleared first because File.Delete throws on a read-only file.
            If IsValidateOnOpen AndAlso Me.openedXmlFile = xmlfile AndAlso _
                validateNodeCount > 0 Then
                'for validate on open, no segments can be written until the
                'current source is completely read if last document was the same as this one.
                response = MessageBox.Show("Validate same file again?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If response = System.Windows.Forms.DialogResult.No Then
                    Return
                ElseIf Form1.segmentCount > 0 AndAlso _
                    File.Exists(stubFile) Then
                    Dim fileInfo As New FileInfo(stubFile)
                    fileInfo.IsReadOnly = False
                    File.Delete(stubFile)
                End If
            ElseIf Form1.IsValidateOnOpen AndAlso _
                    File.Exists(stubFile) Then
                Dim fileInfo As New FileInfo(stubFile)
                fileInfo.IsReadOnly = False
                File.Delete(stubFile)
            Else
                ' Otherwise the stub's stored marker, read by IsDestroyStubFile, decides whether
                ' it is kept.
                If Me.IsDestroyStubFile() Then
                    Dim fileInfo As New FileInfo(stubFile)
                    fileInfo.IsReadOnly = False
                    File.Delete(stubFile)
                End If
            End If

            Me.UpdateMRU()
            errorTrace = String.Empty
            If Not Form1.IsRegistered Then
                ' The limit is shown in thousands: a MAXFILESIZE of 5,000,000 reads "5,000 Kb".
                If Form1.IsTrialOver OrElse Me.fileSize > Form1.MAXFILESIZE Then
                    MessageBox.Show("Trial file size limit is " & String.Format("{0:N0} Kb", Form1.MAXFILESIZE \ 1000), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
            End If
            ' The previous document's list, rows, segments and messages are reset before loading.
            Me.initAll()
            textBoxCount = 0
            totalNodeCount = 0
            Me.statusStrip1.Items("Filename").Text = New FileInfo(xmlfile).Name
            Me.statusStrip1.Items("Filename").ToolTipText = xmlfile

            Dim fileSizeString As String = String.Format("{0:N0}", New FileInfo(xmlfile).Length) & " bytes"

            Me.statusStrip1.Items("Filesize").Text = fileSizeString
            Me.statusStrip1.Items("Filesize").ToolTipText = "File Size"
            Me.statusStrip1.Items("Nodes").Text = "              "
            Me.statusStrip1.Items("Nodes").ToolTipText = "Number of Tree Nodes"
            Me.statusStrip1.Items("EncodingName").Text = "           "
            Me.statusStrip1.Items("EncodingName").ToolTipText = "Encoding"
            Me.statusStrip1.Items("LoadingIndicator").Text = "  "
            Me.statusStrip1.Items("LoadingIndicator").BackColor = Color.Red
            Me.statusStrip1.Items("Deleted").Text = String.Empty
            ' "Reading..." is written only when the first message cell is empty, so an existing
            ' message stays.
            If String.Equals(DirectCast(Me.errorGrid.Rows(0).Cells(0).Value, String), String.Empty) Then
                Me.errorGrid.Rows(0).Cells(0).Value = "Reading..."
            End If
            ' The status bar and grid are repainted before the long load blocks the UI thread.
            Application.DoEvents()
            errorGridList.Clear()
            Me.File_OpenMenuItem.Enabled = False
            ' Larger files get a larger bufferSize: 20,000,000,000 bytes gives 20000, and files at
            ' or below 10 GB keep the current value.
            If fileSize > 100000000000 Then '100 GB
                bufferSize = 50000
            ElseIf fileSize > 10000000000 Then '10 GB
                bufferSize = 20000
            End If

            ' A count of 0 means the load failed; the message is already in the status area, and
            ' the source stays open.
            Dim nodeCount As Long = Me.ProcessLoad()
            If nodeCount = 0 Then
                'error msg in status, do not close file
                Me.errorGrid.Rows(0).Cells(0).Value = "            "
                Me.statusStrip1.Items("Filename").Text = ""
                UpdateMRU()
                Return
            End If
            ' Validation results are final only when sourceRead shows the whole source was read.
            If IsValidateOnOpen AndAlso sourceRead Then
                Me.errorGrid.Rows.Clear()
                Me.errorGrid.Columns(0).HeaderText = "Messages"
                If errorGridList.Count = 0 Then
                    If Form1.IsRegistered Then
                        ' The result goes into the message grid, as FinalizeTree (Form1.8) reports it.
                        Me.errorGrid.Rows.Add(New String() {"Document is valid."})
                        Me.errorGrid.Rows.Add(New String() {""})
                    Else
                        MessageBox.Show("Trial version validates only the first " _
                            & "half of the XML file: no validation errors occurred " _
                            & "in those nodes.")
                    End If

                Else
                    Me.loadStringListToErrorGrid()
                    Dim errText As String = "Select an error then right-click to go to it." _
                        & Environment.NewLine & "Note: reported line number may not correspond to treeview node number(see help file)."
                    ' Past 1000 errors only that many are listed; otherwise the message gives the
                    ' number of grid rows.
                    If errorGridList.Count > 1000 Then
                        MessageBox.Show("There are over 1000 validation errors. Only the first 1000 are added to the messages list." & Environment.NewLine & errText, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        Dim countText As String = Me.errorGrid.Rows.Count.ToString() + " Validation Errors. See Message(s). " & errText
                        MessageBox.Show(countText, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                End If
                Application.DoEvents()

            End If
            Me.Cursor = Cursors.Default

            DataIsDirty = False
            ' Opening a different file drops the schema unless validate on open is set, in which
            ' case xsdfile and schemaSet are kept for that validation.
            If Me.openedXmlFile <> xmlfile AndAlso Not String.IsNullOrEmpty(Me.openedXmlFile) AndAlso Not IsValidateOnOpen Then
                xsdfile = ""
                schemaSet = Nothing
                Me.statusStrip1.Items("Schemaname").Text = ""

            End If
            ' Remembered so that the next open can tell a reopen of the same file, and closes this
            ' file's sources first.
            Me.openedXmlFile = xmlfile
            OpenState = TalteNexOpenState.openXml
            ' Setting parser and state 2 marks a loaded document for the next open and for the
            ' XmlException handler below.
            Me.parser = Me.xtv
            Me.processingState = 2
            Me.Edit_Cut.Enabled = False
            Me.saveToolStripButton.ToolTipText = "Save " & New FileInfo(xmlfile).Name
            Me.File_SaveAs.Enabled = False
            Me.ED_Menu_Navigation()
            Me.xtv.Focus()
            ' The first row is selected and ShowNodeDetail fills the panel for it.
            Me.xtv.SelectedNode = Me.xtv.Controls(0)

            Me.ShowNodeDetail(Nothing, Nothing)
            Me.topTreeNode = Me.xtv.TopNode
            If sourceRead AndAlso totalNodeCount > 0 Then
                ' total nodes for validate on open can only be found when the
                'source file is completely read in during buildOutline
                Me.statusStrip1.Items("LoadingIndicator").BackColor = Color.LimeGreen
                Me.statusStrip1.Items("Nodes").Text = "1 of " & String.Format("{0:N0}", totalNodeCount) & " Nodes"
                If enc IsNot Nothing Then
                    Me.statusStrip1.Items("EncodingName").Text = enc.BodyName
                    Me.statusStrip1.Items("EncodingName").ToolTipText = "Encoding: " & enc.EncodingName
                End If
                Me.statusStrip1.Items("Deleted").Text = String.Empty

                Me.SetMenuState(False)
                Me.Edit_Cut.Enabled = True

                Me.NavigateList(1, Keys.Next, CType(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
                Me.NavigateList(2, Keys.Prior, CType(Me.xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)


                If Me.errorGrid.Rows.Count > 0 AndAlso Me.errorGrid.Rows(0).Cells.Count > 0 _
                    AndAlso DirectCast(Me.errorGrid.Rows(0).Cells(0).Value, String) = "Reading..." Then
                    Me.errorGrid.Rows(0).Cells(0).Value = "XML is well-formed"
                End If

            End If
            If sourceRead Then
                Me.File_OpenMenuItem.Enabled = True
            End If

            Me.errorGrid.Columns(0).HeaderCell.ToolTipText = "" 'init error grid once
            ' The scroll bar's Maximum is an Integer, so nodes are grouped: 5,000,000,000 nodes
            ' give a divisor of 5,000,000,000 \ 2,147,483,647 + 1 = 3 and a Maximum of
            ' 1,666,666,666.
            If totalNodeCount > Int32.MaxValue Then
                verticalScrollMax = CInt(totalNodeCount \ Int32.MaxValue + 1)

            End If
            Me.vScroll.Minimum = 0
            Me.vScroll.Maximum = CInt(totalNodeCount \ verticalScrollMax)
            ' A small step and a large step both move by one screen of rows.
            Me.vScroll.SmallChange = Me.xtv.VisibleCount
            Me.scrollValue = Me.xtv.VisibleCount
            Me.vScroll.LargeChange = Me.scrollValue
            Me.vScroll.Visible = True
            Me.vScroll.Enabled = True
            Me.vScroll.Value = Me.vScroll.Minimum
        Catch xme As XmlException
            Me.LoadErrorInGrid(xme)
            If Me.processingState <> 2 Then
                Me.processingState = 0
                Me.statusStrip1.Items("Filename").Text = ""
                Me.statusStrip1.Items("Filename").ToolTipText = ""
                Me.statusStrip1.Items("Filesize").Text = ""
                Me.statusStrip1.Items("Nodes").Text = ""
                Me.statusStrip1.Items("EncodingName").Text = "          "
                Me.statusStrip1.Items("LoadingIndicator").Text = ""
            End If

        Catch iex As IOException
            Me.ShowMessage("Unable to open file. " & iex.Message, rootName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch axe As ArgumentException
            Me.ShowMessage("Unable to open file. " & axe.Message, rootName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch fe As FormatException
            Me.ShowMessage("Unable to open file. " & fe.Message, rootName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch nre As NullReferenceException
            Me.ShowMessage("Unable to open file. " & nre.Message, rootName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch ex As Exception
            ' Messages that mention access or remote go to a plain message box; others set
            ' errorTrace to "fileOpen" before ShowMessage.
            Dim messageBoxVB As String = ""
            If ex.Message.ToLower().Contains("access") OrElse ex.Message.ToLower().Contains("remote") Then
                messageBoxVB = "Unable to open file." & Environment.NewLine & ex.Message
                MessageBox.Show(messageBoxVB)
            Else
                errorTrace = "fileOpen"
                Me.ShowMessage(ex.Message)
            End If
            Exit Try

        Finally
            ' This runs on every exit, including the early Returns inside the Try.
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Drops what was gathered from the previous document (its XML paths, namespace URIs, search
    ''' offsets, element index and deleted-node list) so the next load fills them afresh.
    ''' </summary>
    Private Sub ReloadXMLDictionaries()
        PathList.Clear()
        ' The namespace dictionary may not exist yet, so it is cleared only when present.
        If NameSpaceURIs IsNot Nothing Then
            NameSpaceURIs.Clear()
        End If
        findAllOffsets.Clear()
        ' The element index and deleted-node list get new instances instead of being cleared.
        bufferedElementIndex = New SortedList(Of Long, Long)
        DeletedNodes = New SortedList(Of Long, Long)
    End Sub

    ''' <summary>
    ''' Enables the navigation commands once the tree shows nodes, and disables them otherwise.
    ''' </summary>
    Private Sub ED_Menu_Navigation()
        Dim hasNodes As Boolean = xtv.Controls.Count > 0
        Edit_GoTo.Enabled = hasNodes
        Edit_GoToNode.Enabled = hasNodes
        precedingPathtoolStripButton.Enabled = hasNodes
        nextPathtoolStripButton.Enabled = hasNodes
        ExpandtoolStripButton.Enabled = hasNodes
        CollapsetoolStripButton.Enabled = hasNodes
    End Sub

    ''' <summary>
    ''' Returns True when the stub file should be deleted. With no stub it returns False. The first
    ''' three of the last four bytes are decoded as UTF-8 and compared with two markers, and the
    ''' result depends on IsValidateOnOpen and AllowUndeclaredEntity.
    ''' </summary>
    Private Function IsDestroyStubFile() As Boolean
        '  store 4 character string before binary end
        Dim destroyStubFile As Boolean = False
        Dim stubFile As String = xmlfile & ".stb"
        If Not File.Exists(stubFile) Then
            Return destroyStubFile
        End If

        Dim lastFourChars As String = String.Empty
        Dim charBytes As Byte() = Nothing
        Try
            Dim stream As New FileStream(stubFile, FileMode.Open, FileAccess.Read)

            Using stream
                ' A stub shorter than four bytes makes Seek throw, and the Catch then returns
                ' True.
                stream.Seek(-4, SeekOrigin.End)
                charBytes = New Byte(3) {}
                stream.Read(charBytes, 0, charBytes.Length)
                stream.Close()
                stream.Dispose()

            End Using
            ' Only three of the four bytes read are decoded, so the comparison is against
            ' three-character strings.
            lastFourChars = Encoding.UTF8.GetString(charBytes, 0, 3)
            ' With neither marker, the stub is kept only when not validating on open and
            ' undeclared entities are allowed. With "xrd" it is kept when validating or when they
            ' are not allowed; with "xtr" it is kept only when not validating and they are
            ' allowed. Every other case deletes it.
            If lastFourChars <> "xtr" AndAlso lastFourChars <> "xrd" Then
                If Not IsValidateOnOpen And AllowUndeclaredEntity Then
                    destroyStubFile = False
                Else
                    destroyStubFile = True
                End If
            ElseIf lastFourChars = "xrd" AndAlso (IsValidateOnOpen OrElse Not AllowUndeclaredEntity) Then
                destroyStubFile = False
            ElseIf lastFourChars = "xtr" AndAlso (Not IsValidateOnOpen And AllowUndeclaredEntity) Then
                'file not saved under condition
                destroyStubFile = False
            Else
                destroyStubFile = True
            End If

        Catch
            ' Any failure while reading the stub leads to its deletion.
            destroyStubFile = True

        End Try

        Return destroyStubFile

    End Function

    ''' <summary>
    ''' Returns True only for a path from a fixed list whose first element has the name expected for
    ''' that file. The first list entry is matched by a path fragment rather than an ending, and its
    ''' element must also have a namespace URI starting with a fixed prefix.
    ''' </summary>
    Private Function isDtdExist() As Boolean
        ' Paths outside the list return False before the file is opened.
        If Not xmlfile.Contains("\enwiki-latest-") AndAlso _
            Not xmlfile.EndsWith("\psd7003.xml") AndAlso _
            Not xmlfile.EndsWith("\dblp.xml") AndAlso _
            Not xmlfile.EndsWith("\SwissProt.xml") AndAlso _
            Not xmlfile.EndsWith("\treebank_e.xml") AndAlso _
            Not xmlfile.EndsWith("\posts.xml") AndAlso _
            Not xmlfile.EndsWith("\votes.xml") AndAlso _
            Not xmlfile.EndsWith("\users.xml") AndAlso _
            Not xmlfile.EndsWith("\comments.xml") AndAlso _
            Not xmlfile.EndsWith("\badges.xml") AndAlso _
            Not xmlfile.EndsWith("\posthistory.xml") Then
            Return False
        End If

        Dim isKnownDtdFile As Boolean = False
        Try
            reader = New XmlTextReader(xmlfile)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Using reader
            reader.WhitespaceHandling = WhitespaceHandling.All
            ' DTDs are allowed so documents that declare one can be read, and with no XmlResolver
            ' no external DTD is fetched.
            reader.ProhibitDtd = False
            reader.XmlResolver = Nothing

            Try
                Do While reader.Read()

                    ' Only the first element is examined; nodes before it are skipped.
                    If reader.NodeType = XmlNodeType.Element Then
                        If reader.Name = "mediawiki" AndAlso _
                            reader.NamespaceURI.StartsWith("http://www.mediawiki.org") Then
                            isKnownDtdFile = True
                            Exit Do
                        End If

                        If reader.Name = "ProteinDatabase" AndAlso xmlfile.EndsWith("\psd7003.xml") Then
                            isKnownDtdFile = True
                            Exit Do
                        End If

                        If reader.Name = "dblp" AndAlso xmlfile.EndsWith("\dblp.xml") Then
                            isKnownDtdFile = True
                            Exit Do
                        End If

                        If reader.Name = "root" AndAlso xmlfile.EndsWith("\SwissProt.xml") Then
                            isKnownDtdFile = True
                            Exit Do
                        End If

                        If reader.Name = "FILE" AndAlso xmlfile.EndsWith("\treebank_e.xml") Then
                            isKnownDtdFile = True
                            Exit Do
                        End If

                        If reader.Name = "posts" AndAlso xmlfile.EndsWith("\posts.xml") Then
                            isKnownDtdFile = True
                            Exit Do
                        End If

                        If reader.Name = "posthistory" AndAlso xmlfile.EndsWith("\posthistory.xml") Then
                            isKnownDtdFile = True
                            Exit Do
                        End If

                        If reader.Name = "votes" AndAlso xmlfile.EndsWith("\votes.xml") Then
                            isKnownDtdFile = True
                            Exit Do
                        End If

                        If reader.Name = "comments" AndAlso xmlfile.EndsWith("\comments.xml") Then
                            isKnownDtdFile = True
                            Exit Do
                        End If

                        If reader.Name = "users" AndAlso xmlfile.EndsWith("\users.xml") Then
                            isKnownDtdFile = True
                            Exit Do
                        End If

                        If reader.Name = "badges" AndAlso xmlfile.EndsWith("\badges.xml") Then
                            isKnownDtdFile = True
                            Exit Do
                        End If

                        ' Any other first element ends the scan with False.
                        Exit Do
                    End If
                Loop
                reader.Close()
            Catch xe As XmlException
                ' A parse error before the first element shows the message and gives False; Using
                ' still disposes the reader.
                MessageBox.Show("XML is not well-formed. Processing stopped." + Environment.NewLine + xe.Message, rootName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                isKnownDtdFile = False
            End Try
        End Using

        Return isKnownDtdFile
    End Function

End Class
