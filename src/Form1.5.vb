' Builds the edit panel for the XML node selected in xtv. ShowNodeDetail looks up the node's
' markup in topList by the key the tree node carries, parses it with XmlTextReader according to
' its type, and adds a caption Label and a RichTextBox to gbx for each editable part. Each box
' carries a Tag that names what it edits, and all boxes share the same handlers for keys, focus,
' validation and text changes. PrepareEditPanel has to run before the new boxes are added, so that
' the old ones leave the panel and are disposed later. FitEditor runs after a box gets its text,
' and again from Editor_KeyUp and Editor_Leave; it grows the box with its lines and shifts every
' later control by the same amount.
Imports System.Xml

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handler for a change of the selected tree node, in three stages. Guards come first and leave
    ''' the panel as it is. A Try then clears gbx and rebuilds it for the node's type. A tail
    ''' highlights the node and resets the edit flags. Controls are reached through controlIndex,
    ''' which is raised by one before each Add, so gbx.Controls(controlIndex) is the control just
    ''' added and controlIndex - 1 is the one above it.
    ''' </summary>
    Private Sub ShowNodeDetail(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Returns without touching the panel while Debugger.IsAttached is true or
        ' NativeMethods.unmanagedDebuggerPresent returns True.
        If Debugger.IsAttached OrElse NativeMethods.unmanagedDebuggerPresent() Then
            Return
        End If
        ' Nothing is rebuilt when xtv has no child controls, when nothing is selected, or when the
        ' selected node's text is blank after trimming; the panel keeps the boxes of the node
        ' shown before.
        If xtv.Controls.Count = 0 OrElse xtv.SelectedNode Is Nothing OrElse String.IsNullOrEmpty(xtv.SelectedNode.Text.Trim) Then
            Return
        End If
        ' Every node in the tree must be an TalteNexTreeNode. This cast is outside the Try, so any
        ' other node type throws out of the handler.
        currentVisibleNode = DirectCast(xtv.SelectedNode, TalteNexTreeNode)
        ' linkedXmlKey is used as an index into topList.Items; the range check inside the Try
        ' turns a key outside that list, such as -1, into a message asking for a reload.
        Dim xmlKey As Integer = currentVisibleNode.linkedXmlKey
        Dim illegalCharPos As Integer = 0
        Try
            ' PrepareEditPanel runs first, so the previous node's boxes are out of gbx before any
            ' box of this node is placed; the positions computed below count from index 0 on.
            Call PrepareEditPanel()
            Me.gbx.Controls.Clear()
            ' This Return still runs the Finally below (ResumeLayout and EditMenu_Opened), but it
            ' skips the highlight and the flag reset that follow the Try.
            If xmlKey < 0 OrElse xmlKey >= topList.Items.Count Then
                ShowMessage("Unable to edit " & xtv.SelectedNode.Text & _
                   ". Reload.", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            ' Layout is suspended while controls are added and moved; the Finally resumes it on
            ' every exit from the Try.
            Me.gbx.SuspendLayout()
            Dim nodeType As String = getnodeType(xmlKey)
            ' Rename Element acts on the selected start tag; nothing else enabled it.
            Edit_RenameElement.Enabled = (nodeType = "Element")
            Me.gbx.Tag = xmlKey
            ' listEntry is the raw list entry. Its markers decide below whether an element is
            ' already closed and whether it has attributes, and the entry is rewritten when a
            ' broken element is repaired.
            Dim listEntry As String = topList.Items(xmlKey).ToString
            Dim nodeXml As String = getnodeValue(xmlKey)
            ' controlIndex starts at -1, so the first increment makes it 0, the index of the hint
            ' label added next.
            Dim controlIndex As Integer = -1
            controlIndex += 1
            Me.gbx.Controls.Add(New System.Windows.Forms.Label)
            ' The hint label sits at Y 7 with height 15, so the first caption below it starts at 7
            ' + 15 + 1 = 23.
            Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, 7)
            Me.gbx.Controls(controlIndex).Height = 15
            Me.gbx.Controls(controlIndex).Width = 200
            Me.gbx.Controls(controlIndex).ForeColor = Color.Green
            Me.gbx.Controls(controlIndex).Text = "F2 Expands Textbox"
            ' encodingQuote and standaloneQuote stay empty unless the declaration parse finds
            ' those attributes; an empty quote means the box for that attribute is built with
            ' empty text.
            Dim commentText As String = String.Empty
            Dim encodingQuote As String = String.Empty
            Dim standaloneQuote As String = String.Empty
            ' Each case adds one or more pairs of caption Label and RichTextBox. A caption goes 1
            ' pixel under the control before it (5 pixels for an element's name caption), and a
            ' box goes right under its caption. Boxes start 22 pixels high and FitEditor grows
            ' them. A node type outside these five cases gets only the hint label.
            Select Case nodeType
                Case "Comment"
                    ' Example: for <!-- note --> the text after <!-- is ' note -->', and cutting
                    ' at --> leaves ' note ', with the spaces kept. A comment without --> makes
                    ' Substring receive -1 and throw ArgumentOutOfRangeException, which the
                    ' ArgumentException handler below reports.
                    commentText = nodeXml.Substring(nodeXml.IndexOf("<!--") + 4)
                    commentText = commentText.Substring(0, commentText.IndexOf("-->"))
                    controlIndex += 1
                    Dim commentLabel As New System.Windows.Forms.Label
                    commentLabel.TextAlign = ContentAlignment.BottomLeft
                    Me.gbx.Controls.Add(commentLabel)
                    Me.gbx.Controls(controlIndex).Text = "Comment"
                    Me.gbx.Controls(controlIndex).Width = 200
                    Me.gbx.Controls(controlIndex).BackColor = Me.label1.BackColor
                    Me.gbx.Controls(controlIndex).ForeColor = Me.label1.ForeColor
                    ' Each caption is placed from the Location and Height of the control before
                    ' it, so the stack depends on controls being added in top-to-bottom order.
                    Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 1)
                    controlIndex += 1
                    Me.gbx.Controls.Add(New System.Windows.Forms.RichTextBox)
                    ' The box starts with no scroll bars, one line high, with no URL detection and
                    ' no word wrap; FitEditor later sets its height and scroll bar from the line
                    ' count.
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ScrollBars = RichTextBoxScrollBars.None
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).Height = 22
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).DetectUrls = False
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ShortcutsEnabled = True
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).WordWrap = False
                    Me.gbx.Controls(controlIndex).Width = Me.gbx.Width - 10
                    Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 1)
                    Me.gbx.Controls(controlIndex).Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
                    ' The text is set before the TextChanged handler is attached below, so filling
                    ' the box does not raise cb_ModifiedChanged.
                    Me.gbx.Controls(controlIndex).Text = commentText
                    ' Tag records what the box edits: the node type here, 'Attribute:' plus a name
                    ' for attribute boxes, and 'Text' for an element's content box.
                    Me.gbx.Controls(controlIndex).Tag = nodeType
                    ' Every box gets the same handlers: KeyUp and Leave refit it, Enter goes to
                    ' cb_Enter, Validating goes to cb_Leave, and fb is set as its context menu.
                    AddHandler Me.gbx.Controls(controlIndex).KeyUp, AddressOf Editor_KeyUp
                    AddHandler Me.gbx.Controls(controlIndex).Enter, AddressOf cb_Enter
                    AddHandler Me.gbx.Controls(controlIndex).Leave, AddressOf Editor_Leave
                    AddHandler Me.gbx.Controls(controlIndex).KeyDown, AddressOf xTextBox_KeyDown
                    Me.gbx.Controls(controlIndex).ContextMenuStrip = Me.fb
                    AddHandler Me.gbx.Controls(controlIndex).TextChanged, AddressOf cb_ModifiedChanged
                    AddHandler Me.gbx.Controls(controlIndex).Validating, AddressOf cb_Leave
                    ' Fitted only after Text is set, since the height follows the box's Lines.
                    Call FitEditor(controlIndex)
                Case "Text"
                    ' The text is trimmed before both the check and the display, so a reported
                    ' position counts from the first non-blank character.
                    Dim nodeText As String = nodeXml.Trim
                    illegalCharPos = FindIllegalXmlChar(nodeText)
                    ' An illegal character only raises a message; the box is still built and shows
                    ' the text, character included. Example: for 'ab' followed by U+0001 the
                    ' message gives position 2.
                    If illegalCharPos >= 0 Then
                        MessageBox.Show("Text has illegal XML character at position " & illegalCharPos.ToString(), _
                                        "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    controlIndex += 1
                    Dim textLabel As New System.Windows.Forms.Label
                    textLabel.TextAlign = ContentAlignment.BottomLeft
                    Me.gbx.Controls.Add(textLabel)
                    Me.gbx.Controls(controlIndex).Text = "Text"
                    Me.gbx.Controls(controlIndex).Width = 200
                    Me.gbx.Controls(controlIndex).BackColor = Me.label1.BackColor
                    Me.gbx.Controls(controlIndex).ForeColor = Me.label1.ForeColor
                    Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 1)
                    controlIndex += 1
                    Me.gbx.Controls.Add(New System.Windows.Forms.RichTextBox)
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ScrollBars = RichTextBoxScrollBars.None
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).Height = 22
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).DetectUrls = False
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ShortcutsEnabled = True
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).WordWrap = False
                    Me.gbx.Controls(controlIndex).Width = Me.gbx.Width - 10
                    Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 1)
                    Me.gbx.Controls(controlIndex).Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
                    Me.gbx.Controls(controlIndex).Text = nodeText
                    Me.gbx.Controls(controlIndex).Tag = nodeType
                    AddHandler Me.gbx.Controls(controlIndex).KeyUp, AddressOf Editor_KeyUp
                    AddHandler Me.gbx.Controls(controlIndex).Enter, AddressOf cb_Enter
                    AddHandler Me.gbx.Controls(controlIndex).Leave, AddressOf Editor_Leave
                    AddHandler Me.gbx.Controls(controlIndex).KeyDown, AddressOf xTextBox_KeyDown
                    AddHandler Me.gbx.Controls(controlIndex).Validating, AddressOf cb_Leave
                    Me.gbx.Controls(controlIndex).ContextMenuStrip = Me.fb
                    AddHandler Me.gbx.Controls(controlIndex).TextChanged, AddressOf cb_ModifiedChanged
                    Call FitEditor(controlIndex)
                Case "CDATA"
                    Dim cdataText As String = String.Empty
                    Try
                        ' The CDATA markup is read as an element-content fragment. The first Read
                        ' lands on the CDATA node, whose Value is the content between the
                        ' brackets: a<b for <![CDATA[a<b]]>.
                        nodeReader = New XmlTextReader(nodeXml, XmlNodeType.Element, Nothing)
                        ' With Namespaces off, a prefixed name needs no namespace declaration in
                        ' the fragment.
                        nodeReader.Namespaces = False
                        nodeReader.Read()
                        If Not String.IsNullOrEmpty(nodeReader.Value) Then
                            cdataText = nodeReader.Value
                        End If
                    Catch ex As XmlException
                        ' A parse failure shows the message and returns, leaving only the hint
                        ' label in gbx; the Finally clauses close the reader and resume layout.
                        ShowMessage(ex.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    Finally
                        nodeReader.Close()

                    End Try


                    controlIndex += 1
                    Dim cdataLabel As New System.Windows.Forms.Label
                    cdataLabel.TextAlign = ContentAlignment.BottomLeft
                    Me.gbx.Controls.Add(cdataLabel)
                    Me.gbx.Controls(controlIndex).Text = "CDATA"
                    Me.gbx.Controls(controlIndex).Width = 200
                    Me.gbx.Controls(controlIndex).BackColor = Me.label1.BackColor
                    Me.gbx.Controls(controlIndex).ForeColor = Me.label1.ForeColor
                    Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 1)
                    controlIndex += 1
                    Me.gbx.Controls.Add(New System.Windows.Forms.RichTextBox)
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ScrollBars = RichTextBoxScrollBars.None
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).Height = 22
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).DetectUrls = False
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ShortcutsEnabled = True
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).WordWrap = False
                    Me.gbx.Controls(controlIndex).Width = Me.gbx.Width - 10
                    Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 1)
                    Me.gbx.Controls(controlIndex).Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
                    Me.gbx.Controls(controlIndex).Text = cdataText
                    Me.gbx.Controls(controlIndex).Tag = nodeType
                    AddHandler Me.gbx.Controls(controlIndex).KeyUp, AddressOf Editor_KeyUp
                    AddHandler Me.gbx.Controls(controlIndex).Enter, AddressOf cb_Enter
                    AddHandler Me.gbx.Controls(controlIndex).Leave, AddressOf Editor_Leave
                    AddHandler Me.gbx.Controls(controlIndex).KeyDown, AddressOf xTextBox_KeyDown
                    Me.gbx.Controls(controlIndex).ContextMenuStrip = Me.fb
                    AddHandler Me.gbx.Controls(controlIndex).TextChanged, AddressOf cb_ModifiedChanged
                    AddHandler Me.gbx.Controls(controlIndex).Validating, AddressOf cb_Leave
                    Call FitEditor(controlIndex)
                Case "Element"
                    Dim elementXml As String = String.Empty
                    ' Example of the closing: for an element named item whose entry has neither
                    ' marker and whose markup is <item id='1'>, the reader gets <item
                    ' id='1'></item>, a complete element.
                    If listEntry.Contains("/>&v=") OrElse listEntry.Contains("</") Then
                        'node has no children
                        elementXml = nodeXml
                    Else
                        'node has children So wrap it with its ending tag that is missing by construction
                        elementXml = nodeXml & "</" & getnodeName(xmlKey) & ">"

                    End If
                    ' The attribute loop and the content loop below share this reader; whether the
                    ' attribute loop ran decides where the content loop starts reading.
                    nodeReader = New XmlTextReader(elementXml, XmlNodeType.Element, Nothing)
                    nodeReader.Namespaces = False
                    ' DTD processing is allowed, but XmlResolver is Nothing, so no external
                    ' resource is fetched.
                    nodeReader.ProhibitDtd = False
                    nodeReader.XmlResolver = Nothing
                    Dim elementText As String = String.Empty
                    ' Attribute boxes are built only when the entry holds a=true; without that
                    ' marker the reader has not moved yet when the content loop starts.
                    If listEntry.Contains("a=true") Then
                        Try
                            ' Skips leading nodes up to the start tag at depth 0, so that
                            ' MoveToNextAttribute walks that element's attributes.
                            While Not nodeReader.EOF
                                nodeReader.Read()
                                If nodeReader.NodeType = XmlNodeType.Element AndAlso nodeReader.Depth = 0 Then
                                    Exit While
                                End If
                            End While
                            ' One caption and one box per attribute, in document order. The box
                            ' sits directly under its caption with no gap, and each next caption
                            ' goes 1 pixel under the box before it.
                            While nodeReader.MoveToNextAttribute()
                                controlIndex += 1
                                Dim attributeLabel As New System.Windows.Forms.Label
                                attributeLabel.TextAlign = ContentAlignment.BottomLeft
                                Me.gbx.Controls.Add(attributeLabel)
                                Me.gbx.Controls(controlIndex).Text = "@ " & nodeReader.Name
                                Me.gbx.Controls(controlIndex).Width = 200
                                Me.gbx.Controls(controlIndex).BackColor = Me.label1.BackColor
                                Me.gbx.Controls(controlIndex).ForeColor = Me.label1.ForeColor
                                Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 1)
                                controlIndex += 1
                                Me.gbx.Controls.Add(New System.Windows.Forms.RichTextBox)
                                DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ScrollBars = RichTextBoxScrollBars.None
                                DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).Height = 22
                                DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).DetectUrls = False
                                DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ShortcutsEnabled = True
                                DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).WordWrap = False
                                Me.gbx.Controls(controlIndex).Width = Me.gbx.Width - 10
                                Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height)
                                Me.gbx.Controls(controlIndex).Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
                                ' A Tag such as 'Attribute:id' ties the box to its attribute by
                                ' name.
                                Me.gbx.Controls(controlIndex).Tag = "Attribute:" & nodeReader.Name
                                ' The box text comes from GetQuoteChar, called while the reader is
                                ' positioned on this attribute.
                                Me.gbx.Controls(controlIndex).Text = GetQuoteChar(nodeReader)
                                AddHandler Me.gbx.Controls(controlIndex).KeyUp, AddressOf Editor_KeyUp
                                AddHandler Me.gbx.Controls(controlIndex).Enter, AddressOf cb_Enter
                                AddHandler Me.gbx.Controls(controlIndex).Leave, AddressOf Editor_Leave
                                AddHandler Me.gbx.Controls(controlIndex).KeyDown, AddressOf xTextBox_KeyDown
                                AddHandler Me.gbx.Controls(controlIndex).Validating, AddressOf cb_Leave
                                Me.gbx.Controls(controlIndex).ContextMenuStrip = Me.fb
                                AddHandler Me.gbx.Controls(controlIndex).TextChanged, AddressOf cb_ModifiedChanged
                            End While
                        Catch ex As XmlException
                            ' For markup that does not parse, a beep sounds and a FormText dialog
                            ' offers the raw markup for repair. Controls already added for earlier
                            ' attributes stay in gbx.
                            System.Media.SystemSounds.Beep.Play()
                            textForm = New FormText(0)
                            textForm.Text = ex.Message & " Please fix."
                            ' The dialog's text box is found by name through the first child of
                            ' splitContainer1. If either name is missing, Controls returns
                            ' Nothing, and the chained call throws a NullReferenceException that
                            ' reaches the outer handler.
                            textForm.Controls("splitContainer1").Controls(0).Controls("txtText").Text = nodeXml
                            Dim dialogAnswer As DialogResult = textForm.ShowDialog()
                            ' Only a Yes result with non-empty text is taken; any other answer
                            ' returns with the panel as built so far.
                            If dialogAnswer = System.Windows.Forms.DialogResult.Yes AndAlso Not String.IsNullOrEmpty(textForm.Controls("splitContainer1").Controls(0).Controls("txtText").Text) Then
                                Dim fixedXml As String = textForm.Controls("splitContainer1").Controls(0).Controls("txtText").Text
                                nodeReader = New XmlTextReader(fixedXml, XmlNodeType.Element, Nothing)
                                Try
                                    ' Reading to the end only checks that the whole repaired
                                    ' markup is well-formed; nothing the reader returns is used.
                                    While nodeReader.Read
                                    End While

                                    ' String.Replace changes every occurrence of the old markup in
                                    ' the entry. The entry is then written back at the same key,
                                    ' ScrollToNode receives that key, and the flags mark the data
                                    ' as changed; the panel itself is not rebuilt here.
                                    listEntry = listEntry.Replace(nodeXml, fixedXml)
                                    topList.Items(xmlKey) = listEntry
                                    nodeParsed = False
                                    ScrollToNode(xmlKey)
                                    DataIsDirty = True
                                    containsEditedData = False
                                    UndoToolStripMenuItem.Enabled = True
                                    Return
                                Catch fixError As Exception
                                    ' Markup that is still not well-formed is refused, and the
                                    ' panel is not built from it.
                                    ShowMessage(fixError.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    Return
                                End Try
                            Else
                                Return
                            End If
                        End Try
                    End If

                    ' Only the last attribute box is fitted here; the others are fitted by
                    ' Editor_KeyUp or Editor_Leave when they are used. With no attributes,
                    ' controlIndex is still 0 (the hint label), and FitEditor returns at its
                    ' TryCast.
                    Call FitEditor(controlIndex)
                    Dim elementName As String = getnodeName(xmlKey)
                    controlIndex += 1
                    Dim elementLabel As New System.Windows.Forms.Label
                    elementLabel.TextAlign = ContentAlignment.BottomLeft
                    Me.gbx.Controls.Add(elementLabel)
                    Me.gbx.Controls(controlIndex).Text = elementName
                    Me.gbx.Controls(controlIndex).Width = 200
                    Me.gbx.Controls(controlIndex).BackColor = Me.label1.BackColor
                    Me.gbx.Controls(controlIndex).ForeColor = Me.label1.ForeColor
                    ' The element-name caption gets a 5-pixel gap instead of 1, which sets it
                    ' apart from the attribute boxes above.
                    Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 5)
                    controlIndex += 1
                    Me.gbx.Controls.Add(New System.Windows.Forms.RichTextBox)
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ScrollBars = RichTextBoxScrollBars.None
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).Height = 22
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).DetectUrls = False
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ShortcutsEnabled = True
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).WordWrap = False
                    Me.gbx.Controls(controlIndex).Width = Me.gbx.Width - 10
                    Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height)
                    Me.gbx.Controls(controlIndex).Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
                    ' GetParentText fills the box first; the text collected from the markup
                    ' replaces it at the end of this case.
                    Me.gbx.Controls(controlIndex).Text = GetParentText(xmlKey)
                    Me.gbx.Controls(controlIndex).Tag = "Text"
                    AddHandler Me.gbx.Controls(controlIndex).KeyUp, AddressOf Editor_KeyUp
                    AddHandler Me.gbx.Controls(controlIndex).Enter, AddressOf cb_Enter
                    AddHandler Me.gbx.Controls(controlIndex).Leave, AddressOf Editor_Leave
                    AddHandler Me.gbx.Controls(controlIndex).KeyDown, AddressOf xTextBox_KeyDown
                    AddHandler Me.gbx.Controls(controlIndex).Validating, AddressOf cb_Leave
                    Me.gbx.Controls(controlIndex).ContextMenuStrip = Me.fb
                    AddHandler Me.gbx.Controls(controlIndex).TextChanged, AddressOf cb_ModifiedChanged
                    ' Reading goes on from wherever the reader stands: after the attribute loop it
                    ' continues into the content, and without attributes it starts at the start
                    ' tag. Text at any depth is joined through ContractEntities, and each entity
                    ' reference the reader reports is written back as &name;. Without a=true,
                    ' malformed markup first fails here and reaches the outer XmlException
                    ' handler, not the repair dialog.
                    Do While (nodeReader.Read())
                        If nodeReader.NodeType = XmlNodeType.Text Then
                            elementText &= ContractEntities(nodeReader.Value)
                        ElseIf nodeReader.NodeType = XmlNodeType.EntityReference Then
                            elementText &= "&" & nodeReader.Name & ";"
                        End If
                    Loop

                    ' cb_ModifiedChanged is attached by now, so this assignment raises
                    ' TextChanged; containsEditedData is cleared right after it.
                    Me.gbx.Controls(controlIndex).Text = elementText
                    containsEditedData = False
                    Call FitEditor(controlIndex)
                Case "XmlDeclaration"
                    ' The declaration is parsed as a document with a closing tag appended. Only
                    ' the first Read, which returns the declaration, is used, and the appended tag
                    ' is never reached.
                    nodeReader = New XmlTextReader(nodeXml & "</root>", XmlNodeType.Document, Nothing)
                    Using nodeReader
                        Try
                            nodeReader.Namespaces = False
                            nodeReader.Read()
                            ' Attributes are taken in the order version, encoding, standalone, but
                            ' each of the two later checks accepts either name. When no attribute
                            ' is left, MoveToNextAttribute returns False and stays where it is, so
                            ' for <?xml version="1.0"?> both checks see version and neither quote
                            ' is set.
                            If nodeReader.HasAttributes Then
                                'should be version
                                nodeReader.MoveToNextAttribute()
                                'should be encoding
                                nodeReader.MoveToNextAttribute()
                                If nodeReader.Name = "encoding" Then
                                    ' QuoteChar is the quote the attribute used, ' or "; the
                                    ' substring code below needs it to cut out the value.
                                    encodingQuote = System.Convert.ToString(nodeReader.QuoteChar)
                                ElseIf nodeReader.Name = "standalone" Then
                                    standaloneQuote = System.Convert.ToString(nodeReader.QuoteChar)
                                End If
                                'should be standalone
                                nodeReader.MoveToNextAttribute()
                                If nodeReader.Name = "standalone" Then
                                    standaloneQuote = System.Convert.ToString(nodeReader.QuoteChar)
                                ElseIf nodeReader.Name = "encoding" Then
                                    encodingQuote = System.Convert.ToString(nodeReader.QuoteChar)
                                End If

                            Else
                                ' A declaration with no attributes leaves the Select without
                                ' adding boxes.
                                nodeReader.Close()
                                Exit Select
                            End If
                            nodeReader.Close()
                        Catch ex As XmlException

                            ' The parse error is dropped here; both quotes stay empty, so any
                            ' encoding or standalone box below gets empty text.
                            nodeReader.Close()
                        End Try
                    End Using

                    ' Whether a box is built depends on a plain Contains on the markup, not on the
                    ' parse, so the word encoding anywhere in the declaration adds the box.
                    If nodeXml.Contains("encoding") Then
                        controlIndex += 1
                        Dim encodingLabel As New System.Windows.Forms.Label
                        encodingLabel.TextAlign = ContentAlignment.BottomLeft
                        Me.gbx.Controls.Add(encodingLabel)
                        Me.gbx.Controls(controlIndex).Text = "@ encoding"
                        Me.gbx.Controls(controlIndex).Width = 200
                        Me.gbx.Controls(controlIndex).BackColor = Me.label1.BackColor
                        Me.gbx.Controls(controlIndex).ForeColor = Me.label1.ForeColor
                        Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 1)
                        Dim encodingValue As String = String.Empty
                        If encodingQuote <> String.Empty Then
                            ' Example: after encoding= (9 characters) the rest is 'UTF-8'?>; after
                            ' the first quote it is UTF-8'?>; cut at the next quote it is UTF-8.
                            encodingValue = nodeXml.Substring(nodeXml.IndexOf("encoding=") + 9)
                            encodingValue = encodingValue.Substring(encodingValue.IndexOf(encodingQuote) + 1)
                            encodingValue = encodingValue.Substring(0, encodingValue.IndexOf(encodingQuote))
                            encodingValue = encodingValue.Trim()
                        End If
                        controlIndex += 1
                        Me.gbx.Controls.Add(New RichTextBox)
                        Me.gbx.Controls(controlIndex).Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
                        DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ScrollBars = RichTextBoxScrollBars.None
                        DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).Height = 22
                        DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).DetectUrls = False
                        DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ShortcutsEnabled = True
                        DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).WordWrap = False
                        Me.gbx.Controls(controlIndex).Width = Me.gbx.Width - 10
                        Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height)
                        Me.gbx.Controls(controlIndex).Text = encodingValue
                        ' The Tag 'Attribute:encoding' has the same form as the Tags of element
                        ' attribute boxes.
                        Me.gbx.Controls(controlIndex).Tag = "Attribute" & ":encoding"
                        AddHandler Me.gbx.Controls(controlIndex).KeyUp, AddressOf Editor_KeyUp
                        AddHandler Me.gbx.Controls(controlIndex).Enter, AddressOf cb_Enter
                        AddHandler Me.gbx.Controls(controlIndex).Leave, AddressOf Editor_Leave
                        AddHandler Me.gbx.Controls(controlIndex).KeyDown, AddressOf xTextBox_KeyDown
                        Me.gbx.Controls(controlIndex).ContextMenuStrip = Me.fb
                        AddHandler Me.gbx.Controls(controlIndex).TextChanged, AddressOf cb_ModifiedChanged
                        AddHandler Me.gbx.Controls(controlIndex).Validating, AddressOf cb_Leave
                    End If

                    If nodeXml.Contains("standalone") Then
                        controlIndex += 1
                        Dim standaloneLabel As New System.Windows.Forms.Label
                        standaloneLabel.TextAlign = ContentAlignment.BottomLeft
                        Me.gbx.Controls.Add(standaloneLabel)
                        Me.gbx.Controls(controlIndex).Text = "@ standalone"
                        Me.gbx.Controls(controlIndex).Width = 200
                        Me.gbx.Controls(controlIndex).BackColor = Me.label1.BackColor
                        Me.gbx.Controls(controlIndex).ForeColor = Me.label1.ForeColor
                        Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 1)
                        Dim standaloneValue As String = String.Empty
                        If standaloneQuote <> String.Empty Then
                            ' The same cut as for encoding, with 11 being the length of
                            ' standalone=; standalone="yes" gives yes.
                            standaloneValue = nodeXml.Substring(nodeXml.IndexOf("standalone=") + 11)
                            standaloneValue = standaloneValue.Substring(standaloneValue.IndexOf(standaloneQuote) + 1)
                            standaloneValue = standaloneValue.Substring(0, standaloneValue.IndexOf(standaloneQuote))
                            standaloneValue = standaloneValue.Trim()
                        End If
                        controlIndex += 1
                        Me.gbx.Controls.Add(New RichTextBox)
                        Me.gbx.Controls(controlIndex).Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
                        DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ScrollBars = RichTextBoxScrollBars.None
                        DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).Height = 22
                        DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).DetectUrls = False
                        DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ShortcutsEnabled = True
                        DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).WordWrap = False
                        Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height)
                        Me.gbx.Controls(controlIndex).Text = standaloneValue
                        Me.gbx.Controls(controlIndex).Tag = "Attribute" & ":standalone"
                        AddHandler Me.gbx.Controls(controlIndex).KeyUp, AddressOf Editor_KeyUp
                        AddHandler Me.gbx.Controls(controlIndex).Enter, AddressOf cb_Enter
                        AddHandler Me.gbx.Controls(controlIndex).Leave, AddressOf Editor_Leave
                        AddHandler Me.gbx.Controls(controlIndex).KeyDown, AddressOf xTextBox_KeyDown
                        Me.gbx.Controls(controlIndex).ContextMenuStrip = Me.fb
                        AddHandler Me.gbx.Controls(controlIndex).TextChanged, AddressOf cb_ModifiedChanged
                        AddHandler Me.gbx.Controls(controlIndex).Validating, AddressOf cb_Leave
                    End If
                Case "ProcessingInstruction"
                    Dim piValue As String = String.Empty
                    Dim piName As String = String.Empty
                    Try
                        ' The processing instruction is read as a fragment; Name is its target and
                        ' Value is the rest, so <?target data?> gives target and data.
                        nodeReader = New XmlTextReader(nodeXml, XmlNodeType.Element, Nothing)
                        nodeReader.Namespaces = False
                        nodeReader.Read()
                        If Not String.IsNullOrEmpty(nodeReader.Value) Then
                            piValue = nodeReader.Value
                        End If
                        piName = nodeReader.Name
                    Catch ex As XmlException
                        ShowMessage(ex.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    Finally
                        nodeReader.Close()

                    End Try

                    ' The caption shows the target name instead of a fixed word, and only the
                    ' value goes into a box.
                    controlIndex += 1
                    Dim piLabel As New System.Windows.Forms.Label
                    piLabel.TextAlign = ContentAlignment.BottomLeft
                    Me.gbx.Controls.Add(piLabel)
                    Me.gbx.Controls(controlIndex).Text = piName
                    Me.gbx.Controls(controlIndex).Width = 200
                    Me.gbx.Controls(controlIndex).BackColor = Me.label1.BackColor
                    Me.gbx.Controls(controlIndex).ForeColor = Me.label1.ForeColor
                    Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 1)
                    controlIndex += 1
                    Me.gbx.Controls.Add(New System.Windows.Forms.RichTextBox)
                    Me.gbx.Controls(controlIndex).Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).ScrollBars = RichTextBoxScrollBars.None
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).Height = 22
                    DirectCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox).DetectUrls = False
                    Me.gbx.Controls(controlIndex).Width = Me.gbx.Width - 10
                    Me.gbx.Controls(controlIndex).Location = New System.Drawing.Point(5, Me.gbx.Controls(controlIndex - 1).Location.Y + Me.gbx.Controls(controlIndex - 1).Height + 1)
                    Me.gbx.Controls(controlIndex).Text = piValue
                    Me.gbx.Controls(controlIndex).Tag = nodeType
                    AddHandler Me.gbx.Controls(controlIndex).KeyUp, AddressOf Editor_KeyUp
                    AddHandler Me.gbx.Controls(controlIndex).Enter, AddressOf cb_Enter
                    AddHandler Me.gbx.Controls(controlIndex).Leave, AddressOf Editor_Leave
                    AddHandler Me.gbx.Controls(controlIndex).KeyDown, AddressOf xTextBox_KeyDown
                    Me.gbx.Controls(controlIndex).ContextMenuStrip = Me.fb
                    AddHandler Me.gbx.Controls(controlIndex).TextChanged, AddressOf cb_ModifiedChanged
                    AddHandler Me.gbx.Controls(controlIndex).Validating, AddressOf cb_Leave
                    Call FitEditor(controlIndex)
            End Select
        Catch ex As IndexOutOfRangeException
            ShowMessage(ex.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        Catch ex As XmlException
            ShowMessage(ex.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        Catch ex As ArgumentException
            ShowMessage(ex.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        Catch ex As NullReferenceException
            ShowMessage(ex.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        Finally
            ' Resumes layout and calls EditMenu_Opened with no sender on every exit from the Try,
            ' Returns included.
            Me.gbx.ResumeLayout()
            EditMenu_Opened(Nothing, Nothing)
        End Try
        ' The node turns yellow when its key and currentSegment match eh and ej, or ei and
        ' rangeEndSegment. Every Return inside the Try skips this and the flag reset after it.
        If xmlKey = eh AndAlso currentSegment = ej Then
            xtv.SelectedNode.BackColor = Color.Yellow
        ElseIf xmlKey = ei AndAlso currentSegment = rangeEndSegment Then
            xtv.SelectedNode.BackColor = Color.Yellow
        End If

        containsEditedData = False
        UndoToolStripMenuItem.Enabled = True
    End Sub

    ' The editor that offers the markup of an element that does not parse for repair.
    Private textForm As FormText
    ' Cleared when a repaired entry has been written back to topList.
    Private nodeParsed As Boolean

    ' A box taller than this many lines gets a vertical scroll bar instead of more height.
    Private Const MaxEditorLines As Integer = 10

    ''' <summary>
    ''' Empties the node panel for the boxes of the next node. The panel is scrolled back to its top
    ''' first: Location is relative to the scrolled view, so boxes built in a panel scrolled down
    ''' would land below their place. The labels and boxes of the node shown before are disposed
    ''' once the current event is done, since one of them may be raising it.
    ''' </summary>
    Private Sub PrepareEditPanel()
        Me.gbx.AutoScrollPosition = New System.Drawing.Point(0, 0)
        ' The controls are copied out first, because Clear empties the collection the dispose step
        ' works through.
        Dim oldControls As New List(Of System.Windows.Forms.Control)
        For Each oldControl As System.Windows.Forms.Control In Me.gbx.Controls
            oldControls.Add(oldControl)
        Next
        ' Mono validates the focused box while Clear takes the panel apart, and cb_Leave then reads a
        ' panel half gone: the focus goes back to the node first, as a click on it does.
        If Me.gbx.Controls.Count > 0 Then xtv.SelectedNode.Focus()
        Me.gbx.Controls.Clear()
        ' BeginInvoke needs a window handle; without one, the old controls are removed but not
        ' queued for Dispose.
        If oldControls.Count > 0 AndAlso Me.IsHandleCreated Then
            ' The lambda keeps its own list, so a later call that builds a new list does not
            ' change what this one disposes.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 For Each oldControl As System.Windows.Forms.Control In oldControls
                                                     oldControl.Dispose()
                                                 Next
                                             End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Fits the node-panel box at controlIndex to the lines of its text: one line is the 22 pixels
    ''' the box is built with, each further line adds a line of its font, and past MaxEditorLines
    ''' lines the box scrolls. Every control placed below the box moves by the same change, so the
    ''' captions and boxes under it keep their gaps. Any other control is left as it is.
    ''' </summary>
    Private Sub FitEditor(ByVal controlIndex As Integer)
        ' Callers may pass an index that does not hold a box, such as 0 for the hint label; the
        ' bounds check and the TryCast below turn that into a plain return.
        If controlIndex < 0 OrElse controlIndex >= Me.gbx.Controls.Count Then
            Return
        End If
        Dim editor As System.Windows.Forms.RichTextBox = TryCast(Me.gbx.Controls(controlIndex), System.Windows.Forms.RichTextBox)
        If editor Is Nothing Then
            Return
        End If
        ' Empty text has zero Lines; Max counts it as one line, so the box keeps its 22 pixels.
        Dim lineCount As Integer = Math.Max(1, editor.Lines.Length)
        Dim shownLines As Integer = Math.Min(lineCount, MaxEditorLines)
        If lineCount > MaxEditorLines Then
            editor.ScrollBars = RichTextBoxScrollBars.Vertical
        Else
            editor.ScrollBars = RichTextBoxScrollBars.None
        End If
        ' Example with a font Height of 15: 3 lines give 22 + 2 * 15 = 52, moving later controls
        ' down by 30; 14 lines show 10 and give 22 + 9 * 15 = 157, with a vertical scroll bar.
        Dim newHeight As Integer = 22 + (shownLines - 1) * editor.Font.Height
        Dim change As Integer = newHeight - editor.Height
        ' With no change, nothing below needs to move; the scroll bar setting above has still been
        ' applied.
        If change = 0 Then
            Return
        End If
        editor.Height = newHeight
        ' Controls below are found by index, which matches top-to-bottom order because
        ' ShowNodeDetail adds them downwards.
        For index As Integer = controlIndex + 1 To Me.gbx.Controls.Count - 1
            Me.gbx.Controls(index).Top += change
        Next
    End Sub

    ''' <summary>
    ''' Returns the 0-based position of the first character in text that XML 1.0 does not allow
    ''' (a control character other than tab, line feed and carriage return, U+FFFE, U+FFFF, or an
    ''' unpaired surrogate), or -1 when every character is allowed.
    ''' </summary>
    Private Function FindIllegalXmlChar(ByVal text As String) As Integer
        If String.IsNullOrEmpty(text) Then
            Return -1
        End If
        Dim position As Integer = 0
        Do While position < text.Length
            ' A high surrogate followed by a low one counts as one valid character and is skipped
            ' as a pair. IsXmlChar is false for a surrogate on its own, so an unpaired one returns
            ' its own position: a, U+D800, b gives 1.
            If Char.IsHighSurrogate(text(position)) AndAlso position + 1 < text.Length AndAlso Char.IsLowSurrogate(text(position + 1)) Then
                position += 2
            ElseIf XmlConvert.IsXmlChar(text(position)) Then
                position += 1
            Else
                Return position
            End If
        Loop
        Return -1
    End Function

    ''' <summary>
    ''' After a key in a node-panel box the box is fitted to the lines it now holds (Enter adds a
    ''' line, Delete or Backspace may take one away), so no line hides under the next caption.
    ''' </summary>
    Private Sub Editor_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' IndexOf is -1 when the sender is no longer in gbx, for example after the panel was
        ' rebuilt; such events are ignored.
        Dim controlIndex As Integer = Me.gbx.Controls.IndexOf(DirectCast(sender, System.Windows.Forms.Control))
        If controlIndex >= 0 Then
            ' Layout is suspended so that the moves FitEditor makes to later controls are applied
            ' together.
            Me.gbx.SuspendLayout()
            FitEditor(controlIndex)
            Me.gbx.ResumeLayout()
        End If
    End Sub

    ''' <summary>
    ''' Leaving a node-panel box gives it back the white that cb_Enter turned Cornsilk, and fits it
    ''' to text that came in without a key (a paste from its menu, the F2 editor).
    ''' </summary>
    Private Sub Editor_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim editor As System.Windows.Forms.Control = DirectCast(sender, System.Windows.Forms.Control)
        editor.BackColor = Color.White
        ' The color reset applies to any sender; the refit applies only to a box still in gbx.
        Dim controlIndex As Integer = Me.gbx.Controls.IndexOf(editor)
        If controlIndex >= 0 Then
            Me.gbx.SuspendLayout()
            FitEditor(controlIndex)
            Me.gbx.ResumeLayout()
        End If
    End Sub

End Class
