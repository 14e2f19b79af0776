' Validates the open XML file by streaming it through an XmlReader, and rewrites it with dates and
' times converted to the sortable "s" format. validateMnuBtn_Click builds XmlReaderSettings from
' the option flags and attaches ValidationErrorHandler. Its read loop keeps validateNodeCount so
' that each error row can be tagged with a tree-node number. ValidateSubtree reads a single node
' from a supplied reader and turns any exception into a success flag and a message.
' ConvertDatesPrivate has the DoWork signature and reports progress through the shared bw. It
' re-serialises every node into a temp file, passing text through ConvertDateToXml, which calls
' GetIsoFormat after each parse has filled efdt; the temp file replaces the original only when
' something was converted.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema
Imports System.Threading


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' File length in bytes, taken at the start of each validation; unregistered runs on files over
    ''' 10000 bytes stop once the stream position passes this value times
    ''' maxTrialValidationFraction.
    ''' </summary>
    Private bytesCutoff As Long
    ''' <summary>
    ''' Filled by each DateTimeRoutines parse call in ConvertDateToXml and read by GetIsoFormat, so
    ''' GetIsoFormat only gives a meaningful result right after a successful parse.
    ''' </summary>
    Private efdt As DateTimeRoutines.ParsedDateTime
    ''' <summary>
    ''' Read by ValidateSubtree: when zero or more, schema errors are only recorded if the reader
    ''' sits on the node named by getnodeName(flagStartNode), or if the attribute is undeclared.
    ''' </summary>
    Private flagStartNode As Integer
    ''' <summary>
    ''' Nodes per progress-bar step; with 1000, a file of 4500 nodes gives a bar maximum of 4500 \
    ''' 1000 + 1 = 5.
    ''' </summary>
    Private progressInterval As Integer = 1000

    Private Shared caption As String
    ''' <summary>
    ''' Shared so the date-conversion worker method can call ReportProgress on it.
    ''' </summary>
    Friend Shared bw As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' The guards run in order and each one returns early: open file, a usable schema or DTD
    ''' source, saved data, the optimized-parsing warning and the search-results warning. Only after
    ''' all of them are state reset and the UI locked.
    ''' </summary>
    Private Sub validateMnuBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not IsRegistered Then
            DoTrialMsg()
        End If
        If String.IsNullOrEmpty(xmlfile) Then
            ShowMessage("An XML file must be open.", caption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' The sender's text is kept in errorTrace, so a call with no sender leaves the previous
        ' value in place.
        If Not sender Is Nothing Then
            errorTrace = sender.ToString()
        End If
        ' The trial limit below is a fraction of the file length.
        bytesCutoff = New FileInfo(xmlfile).Length

        ' A previous run leaves the counter non-zero; the placeholder rows added by ResetErrorGrid
        ' are wiped again by Rows.Clear further down.
        If validateNodeCount > 0 Then
            ResetErrorGrid()
        End If

        ' Refuses only when every source is missing: no compiled schema set, no .dtd file, no DTD
        ' internal subset, and neither inline nor schemaLocation processing. Any one of these is
        ' enough to continue.
        If schemaSet Is Nothing AndAlso (Not xsdfile.ToUpper.EndsWith(".DTD") AndAlso String.IsNullOrEmpty(dtdSubset)) AndAlso Not ProcessInlineSchema And Not ProcessSchemaLocation Then
            ShowMessage("Cannot Validate: No schema or DTD is selected and Process Inline Schemas option is disabled.", caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The reader opens xmlfile from disk, so unsaved edits would not be what gets validated.
        If DataIsDirty Then
            ShowMessage("Document was modified and must be saved before validation.", caption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        '#1.7
        If OptimizeParsing Then
            ' NoOpNameTable is installed on the settings further down when this option is on.
            Dim dlgresult As DialogResult = MessageBox.Show("Warning: Optimized parsing option is checked: if the schema references a namespace, validation will not work properly. Continue?", caption, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If dlgresult = Windows.Forms.DialogResult.No Then Exit Sub
        End If
        '#2.5
        'warn if findActive
        If errorGrid.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(TalteNex.Form1.textSearchString) AndAlso _
        errorGrid.Columns(0).HeaderText.ToLower.Contains("matches") Then
            ' A header containing "matches" means the grid holds find-all results, which the reset
            ' below discards.
            Dim result As DialogResult = MessageBox.Show("Search results will be cleared. OK to proceed?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If result = Windows.Forms.DialogResult.No Then Exit Sub
        End If
        ' Maximum number of error rows; the read loop exits once the grid reaches it.
        Dim cutoff As Integer = Form1.MAXTRIALVALIDATIONERRORS
        validateNodeCount = 0
        Dim linkedXmlKey As String = (CType(xtv.SelectedNode, TalteNexTreeNode)).linkedXmlKey
        textSearchString = String.Empty
        textSearchPosition = -1
        findAll = False
        findAllOffsets.Clear()
        errorGrid.ContextMenuStrip.Items(2).Visible = True
        errorGrid.ContextMenuStrip.Items(3).Visible = True
        errorGrid.Columns(0).HeaderCell.ToolTipText = "Double-click to go to selected item."
        errorGrid.Rows.Clear()
        errorGrid.Columns(0).HeaderText = "Messages"

        ' Menus are disabled because the loop calls DoEvents, which would otherwise let another
        ' command start mid-read; the Finally block re-enables them.
        menuStrip1.Enabled = False
        toolStrip1.Enabled = False
        recentFilesCombo.Enabled = False

        Dim xrs As New XmlReaderSettings
        Dim xtr As XmlReader = Nothing
        If OptimizeParsing Then
            xrs.NameTable = New NoOpNameTable
        End If

        '#1.9.7
        If AllowIllegalChars Then
            xrs.CheckCharacters = False
        Else : xrs.CheckCharacters = True
        End If
        If ProhibitDtd Then
            xrs.ProhibitDtd = True
        Else : xrs.ProhibitDtd = False
        End If
        ' DTD validation is the default. It switches to Schema when a non-empty schema set exists
        ' or either schema-discovery flag is on, e.g. ProcessInlineSchema alone with no schemaSet
        ' still selects Schema.
        xrs.ValidationType = ValidationType.DTD
        If (schemaSet IsNot Nothing AndAlso schemaSet.Count > 0) OrElse (ProcessInlineSchema OrElse ProcessSchemaLocation) Then
            xrs.ValidationType = ValidationType.Schema
            xrs.Schemas = schemaSet
        End If
        ' With no resolver, external DTDs and entities are not fetched. It is kept when
        ' schemaLocation hints must be resolved.
        If IgnoreDtdValidate And Not ProcessSchemaLocation Then
            xrs.XmlResolver = Nothing
        End If
        ' Flags are rebuilt from None on every run; warnings are always reported, so they also
        ' reach the handler and become grid rows.
        xrs.ValidationFlags = XmlSchemaValidationFlags.None
        If ProcessInlineSchema Then
            xrs.ValidationFlags = xrs.ValidationFlags Or XmlSchemaValidationFlags.ProcessInlineSchema
        End If
        If ProcessSchemaLocation Then
            xrs.ValidationFlags = xrs.ValidationFlags Or XmlSchemaValidationFlags.ProcessSchemaLocation
        End If
        xrs.ValidationFlags = xrs.ValidationFlags Or XmlSchemaValidationFlags.ReportValidationWarnings
        If ProcessIdentityConstraints Then
            xrs.ValidationFlags = xrs.ValidationFlags Or XmlSchemaValidationFlags.ProcessIdentityConstraints
        End If
        If AllowXmlAttributes Then
            xrs.ValidationFlags = xrs.ValidationFlags Or XmlSchemaValidationFlags.AllowXmlAttributes
        End If
        ' Closing the XmlReader in Finally therefore also closes the StreamReader it wraps.
        xrs.CloseInput = True
        '#1.9.8
        AddHandler xrs.ValidationEventHandler, AddressOf ValidationErrorHandler

        ' These three flags let an element and its leading text count as one node. For <a>x</a>,
        ' <a> counts 1, the text sets hasEndElement, and </a> is then skipped. For <a><b/></a>,
        ' the count is 3, because </a> follows no leading text.
        Dim inFragment As Boolean = False
        Dim hasText As Boolean = False
        Dim hasEndElement As Boolean = False

        toolStripProgressBar.Minimum = 0
        ' One bar step per progressInterval nodes, using totalNodeCount from the last indexing
        ' pass, plus one so the maximum is never zero.
        toolStripProgressBar.Maximum = CType((totalNodeCount \ progressInterval) + 1, Integer)
        toolStripProgressBar.Value = 1
        ' Lets the status strip repaint before the synchronous read starts.
        Application.DoEvents()
        Cursor = Cursors.WaitCursor
        Try
            Dim sr As New StreamReader(xmlfile)
            xtr = XmlReader.Create(sr, xrs)
            Dim ixli As IXmlLineInfo = CType(xtr, IXmlLineInfo)
            ' queryState is checked on every read, so a cancel request picked up during DoEvents
            ' ends the loop at the next node.
            While Not xtr.EOF AndAlso Not xtr.ReadState = ReadState.Closed AndAlso Not queryState = QueryStatus.CANCEL
                xtr.Read()
                'shouldn't happen but does sometimes
                If sr.BaseStream Is Nothing Then Exit While
                If errorGrid.Rows.Count >= cutoff Then Exit While
                If Not IsRegistered Then
                    ' Files of 10000 bytes or less are validated completely even when
                    ' unregistered. StreamReader reads ahead in buffers, so the stream position
                    ' runs ahead of the reader's actual node.
                    If bytesCutoff > 10000 Then
                        'validate a the first fraction of file only for trial
                        If sr.BaseStream.Position >= bytesCutoff * maxTrialValidationFraction Then Exit While
                    End If
                End If
                ' Also true while the count is still 0 and whenever it stays on a multiple of
                ' 100000 across uncounted nodes. The empty Catch ignores values outside the bar's
                ' range.
                If validateNodeCount Mod 100000 = 0 Then
                    Try
                        toolStripProgressBar.Value = CType(validateNodeCount \ progressInterval, Integer)
                    Catch
                    End Try
                    Application.DoEvents()
                End If
                Select Case xtr.NodeType
                    Case XmlNodeType.Element
                        ' Only start tags and the node types below advance the counter, which must
                        ' match the numbering the tree view uses for navigation.
                        validateNodeCount += 1
                        If Not xtr.IsEmptyElement Then
                            inFragment = True
                            hasText = True
                        Else
                            inFragment = False
                            hasText = False
                        End If
                        hasEndElement = False

                    Case XmlNodeType.Text
                        ' Text directly after a non-empty start tag is merged into that element.
                        ' Text after a child or comment (mixed content) counts as its own node.
                        If hasText AndAlso inFragment Then
                            hasEndElement = True
                        ElseIf Not hasEndElement Then
                            validateNodeCount += 1
                        End If

                    Case XmlNodeType.EndElement
                        If Not hasEndElement Then
                            validateNodeCount += 1
                        End If
                        hasEndElement = False
                        inFragment = False
                        hasText = False

                    Case XmlNodeType.CDATA
                        validateNodeCount += 1
                        inFragment = False
                        hasEndElement = False

                    Case XmlNodeType.Comment
                        validateNodeCount += 1
                        inFragment = False
                        hasEndElement = False

                    Case XmlNodeType.ProcessingInstruction
                        validateNodeCount += 1
                        inFragment = False
                        hasEndElement = False

                    Case XmlNodeType.XmlDeclaration
                        inFragment = False
                        validateNodeCount += 1
                        hasEndElement = False

                    Case XmlNodeType.DocumentType
                        inFragment = False
                        validateNodeCount += 1
                        hasEndElement = False

                    ' These node types never change the counter or the flags.
                    Case XmlNodeType.Attribute
                    Case XmlNodeType.EntityReference
                    Case XmlNodeType.Entity
                    Case XmlNodeType.Document
                    Case XmlNodeType.EndEntity
                End Select
            End While

            Dim result As String
            ' An empty grid means no handler call fired. Registered users get a "valid" row plus a
            ' blank row; otherwise only a message box appears, since only part of the file was
            ' read.
            If errorGrid.Rows.Count = 0 Then
                If IsRegistered Then
                    errorGrid.Rows.Add(New String() {"Document is Valid"})
                    errorGrid.Rows.Add(New String() {""})
                Else
                    ' Fix truncates, so a fraction of 0.333 is reported as 33 percent.
                    MessageBox.Show("Trial version validates only the first " + CInt(Fix(maxTrialValidationFraction * 100)).ToString + " percent of the XML file: no validation errors occurred up to that point.")
                End If
            Else

                result = errorGrid.Rows.Count.ToString & " Validation Errors. " & _
                If(IsRegistered, "", "Trial version validates only the first " + CInt(Fix(maxTrialValidationFraction * 100)).ToString + _
                " percent of the XML file") & ". Select an error then right-click to go to it." & _
                System.Environment.NewLine & "Note: reported error line number refers to the raw xml, not the treeview node."

                ' The cancel and error-cap notes are only appended for registered runs.
                If IsRegistered Then
                    If queryState = QueryStatus.CANCEL Then
                        result &= System.Environment.NewLine & "Validation canceled at node " & validateNodeCount.ToString
                    ElseIf errorGrid.Rows.Count >= cutoff Then
                        result &= System.Environment.NewLine & "Processing stopped: number of errors exceeds " & cutoff.ToString
                    End If
                End If

                ShowMessage(result, caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' Strips an "Escape key cancels" hint from the header if one was added there.
            errorGrid.Columns(0).HeaderText = errorGrid.Columns(0).HeaderText.Replace("Escape key cancels", "")
        Catch ex As System.Xml.XmlException
            ' The message text decides the advice shown: DTD problems point to the options, and
            ' illegal characters point to the cleanup tool.
            If ex.Message.ToUpper.Contains("DTD") Then
                ShowMessage("Unable to validate document. Check if Options are set to enable DTD valiation.", caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf ex.Message.ToLower.Contains("invalid character") Then
                ShowMessage(ex.Message & System.Environment.NewLine & "Tools menu has a function to find and remove all illegal characters.", caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Jumps to the node count reached when the reader failed, so the view lands near
                ' the offending character.
                GotoPosition(validateNodeCount)
            Else
                ShowMessage(ex.Message, caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex2 As System.Xml.Schema.XmlSchemaValidationException
            MessageBox.Show(ex2.Message, ex2.GetType.Name)
        Finally
            ' Runs on success, failure and cancel alike; closing the reader also closes the stream
            ' because CloseInput is set.
            If Not xtr Is Nothing Then
                xtr.Close()
            End If
            RemoveHandler xrs.ValidationEventHandler, AddressOf ValidationErrorHandler
            toolStripProgressBar.Maximum = 0
            toolStripProgressBar.Value = 0
            ' Resets the flag so that a cancel from this run does not stop the next one
            ' immediately.
            queryState = QueryStatus.NONE
            Cursor = Cursors.Default
            menuStrip1.Enabled = True
            toolStrip1.Enabled = True
            recentFilesCombo.Enabled = True
            ' Only rows added by ValidationErrorHandler carry a Tag, so the "valid" row never
            ' triggers this tooltip.
            If errorGrid.RowCount > 0 Then
                If Not errorGrid.Rows(0).Tag Is Nothing Then
                    ToolTip1.SetToolTip(errorGrid, "Line number in valiation error is based on line count in the XML file, not treeview nodes.")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Fires inside xtr.Read, before the loop's Select updates validateNodeCount for the current
    ''' node, so the message shows count + 1. The Tag, used to navigate to the node, is one lower
    ''' for Text errors and for end-tag errors other than "incomplete content". Example: after
    ''' &lt;a&gt; is counted (1), an error on its text reads "tree node 2" and gets Tag "0". Any
    ''' failure while building the row is swallowed.
    ''' </summary>
    Private Sub ValidationErrorHandler(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        Try
            Dim msg As String = args.Message & " Line " & args.Exception.LineNumber.ToString & _
            "; position " & args.Exception.LinePosition.ToString _
            & "; tree node " & Convert.ToString((validateNodeCount + 1))
            Dim msglist() As String = {msg}
            addToErrorGridList(msglist)
            Select Case CType(sender, XmlReader).NodeType
                Case XmlNodeType.Text
                    errorGrid.Rows(errorGrid.Rows.Count - 1).Tag = Convert.ToString((validateNodeCount - 1))

                Case XmlNodeType.EndElement
                    If msg.Contains("incomplete content") Then
                        errorGrid.Rows(errorGrid.Rows.Count - 1).Tag = Convert.ToString(validateNodeCount)
                    Else
                        errorGrid.Rows(errorGrid.Rows.Count - 1).Tag = Convert.ToString((validateNodeCount - 1))
                    End If

                Case Else
                    errorGrid.Rows(errorGrid.Rows.Count - 1).Tag = Convert.ToString(validateNodeCount)
            End Select
        Catch
        End Try
        ' Lets the grid repaint as each error arrives during the read loop.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Leaves two blank rows rather than an empty grid, and zeros the node counter as well.
    ''' </summary>
    Private Sub ResetErrorGrid()
        validateNodeCount = 0
        errorGrid.Rows.Clear()
        errorGrid.Columns(0).HeaderText = "Messages"
        errorGrid.Rows.Add(New String() {""})
        errorGrid.Rows.Add(New String() {""})
    End Sub

    ''' <summary>
    ''' Unlike ResetErrorGrid, it also drops all search state and adds no placeholder rows.
    ''' </summary>
    Private Sub ClearErrorGrid()
        textSearchString = String.Empty
        textSearchPosition = -1
        findAll = False
        findAllOffsets.Clear()
        errorGrid.Rows.Clear()
        errorGrid.Columns(0).HeaderText = "Messages"
    End Sub

    ''' <summary>
    ''' Reads the next non-whitespace node and counts it; any exception is turned into the return
    ''' value instead of propagating. NullReference and InvalidOperation exceptions leave success
    ''' True, and an XmlException fails only when its message mentions a DTD.
    ''' </summary>
    Private Function ValidateSubtree(ByVal xtr As XmlReader, ByVal isFile As Boolean) As Boolean
        Dim result As String = String.Empty
        Dim success As Boolean = True
        Dim lineNumber As Integer = -1
        Dim ixli As IXmlLineInfo = CType(xtr, IXmlLineInfo)

        Try

            xtr.Read()

            While xtr.NodeType = XmlNodeType.Whitespace
                xtr.Read()
            End While
            validateNodeCount += 1

        Catch ex As System.NullReferenceException
        Catch ex As System.InvalidOperationException
        Catch ex As System.Xml.XmlException
            If ex.Message.ToUpper.Contains("DTD") Then
                result = ex.Message
                success = False
            End If
            ' The reader is closed on every XmlException, including non-DTD ones that still return
            ' True.
            xtr.Close()
        Catch ex As System.Xml.Schema.XmlSchemaValidationException
            result = String.Empty
            If xtr Is Nothing Then
                success = False
                result = ex.Message
            ElseIf Not flagStartNode < 0 Then
                If xtr.Name = getnodeName(flagStartNode) OrElse ex.Message.Contains("attribute is not declared") Then
                    If (ex.Message.Contains("attribute is not declared") OrElse ex.Message.Contains("elements expected")) Then
                        success = False
                    Else
                        success = True
                    End If
                    result = ex.Message
                End If
            Else
                success = False
                result = ex.Message & " NodeType: " & xtr.NodeType.ToString() & " Name: " & xtr.Name
                If Not ixli Is Nothing Then
                    If isFile Then
                        lineNumber = ixli.LineNumber + getLineNumber((CType(xtv.SelectedNode, TalteNexTreeNode)).linkedXmlKey) - 2
                    Else
                        lineNumber = ixli.LineNumber
                    End If
                    result &= " Line number: " & lineNumber.ToString & " Line position: " & ixli.LinePosition.ToString
                End If
            End If
        Catch ex As System.Xml.Schema.XmlSchemaException
            success = False
            result = ex.Message & " NodeType: " & xtr.NodeType.ToString() & " Name: " & xtr.Name
            If Not ixli Is Nothing Then
                If isFile Then
                    lineNumber = ixli.LineNumber + getLineNumber((CType(xtv.SelectedNode, TalteNexTreeNode)).linkedXmlKey) - 2
                Else
                    lineNumber = ixli.LineNumber
                End If
                result &= " Line number: " & lineNumber.ToString & " Line position: " & ixli.LinePosition.ToString
            End If
        End Try

        ' The root message box appears only when nothing has been counted yet, i.e. the very first
        ' read failed.
        If success = False AndAlso validateNodeCount = 0 Then
            result &= " Document root is not valid."
            MessageBox.Show(result)
        End If
        ' For file readers, failure also closes the reader, so the caller must not keep reading
        ' from it.
        If isFile AndAlso success = False Then
            xtr.Close()
        End If
        Return success

    End Function


    Private Sub ConvertDates(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Thin wrapper with the DoWork signature, forwarding to the public worker body.
        ConvertDatesPrivate(sender, e)
    End Sub

    ''' <summary>
    ''' Rebuilds the file node by node into xmlfile.tmp, converting dates inside text nodes. Output
    ''' is buffered in a ListBox and flushed to the temp file in chunks. Cancellation is checked
    ''' through indexingCancelled.
    ''' </summary>
    Public Sub ConvertDatesPrivate(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Dim fragmentCounter As Integer = 0
        Dim localCount As Integer = 0
        totalNodeCount = 0
        Try
            ' The encoding is needed by ConvertDateToXml; if it cannot be determined, the method
            ' stops before any file is touched.
            If enc Is Nothing Then Form1.GetBOM()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return
        End Try

        Dim tmpfile As String = xmlfile & ".tmp"
        Dim lstb As New ListBox
        Dim space As String = String.Empty
        Dim doctypeSpace As String = String.Empty
        Dim namespce As String = String.Empty
        Dim hasChildNodes As Boolean = False
        Dim whitespace As String = String.Empty
        'attr=value then: whitespace or ending >
        Dim attributes As New StringBuilder
        Dim value As String = String.Empty
        Dim element As String = String.Empty
        Dim parentNodeCount As Integer = 0
        Dim xtr As XmlTextReader = Nothing
        ' Whitespace is kept so the original layout can be written back. Only character entities
        ' are expanded, so general entities arrive as EntityReference nodes and are rewritten as
        ' &name;. No resolver means external DTDs are not loaded.
        xtr = New XmlTextReader(xmlfile)
        xtr.WhitespaceHandling = WhitespaceHandling.All
        xtr.EntityHandling = EntityHandling.ExpandCharEntities
        xtr.ProhibitDtd = False
        xtr.XmlResolver = Nothing

        Try
        While Not xtr.EOF AndAlso Not indexingCancelled
            ' Integer division binds tighter than Mod, so this is (count \ 1000) Mod 1000 = 0. It
            ' reports on every read for counts 0–999, again from 1,000,000, and so on, with the
            ' value in millions.
            If totalNodeCount \ progressInterval Mod 1000 = 0 Then
                bw.ReportProgress(CInt(totalNodeCount \ progressInterval \ 1000))
            End If
            xtr.Read()

            ' Whitespace runs are collected and written as a prefix of the next emitted node.
            If xtr.NodeType = XmlNodeType.Whitespace Then
                whitespace &= xtr.Value

            Else
                ' Cleared for every non-whitespace node, so a node type that produces nothing
                ' writes nothing.
                element = String.Empty 'to avoid old value after writing
                attributes.Length = 0
                value = String.Empty

                Select Case xtr.NodeType
                    ' With attributes, the tag name ends in a space and the attribute string
                    ' carries the closing. Example: <a x="1"/> becomes "<a " + "x=\"1\"" + " />".
                    ' Each value keeps its original quote character.
                    Case XmlNodeType.Element
                        totalNodeCount += 1
                        If xtr.IsEmptyElement Then
                            hasChildNodes = False
                            space = " />"
                        Else
                            hasChildNodes = True
                            space = ">"
                        End If
                        element = "<" & xtr.Name & If(xtr.HasAttributes, " ", space)

                        While xtr.MoveToNextAttribute
                            value = ContractEntities(xtr.Value)
                            attributes.Append(xtr.Name & "=" & xtr.QuoteChar & value & xtr.QuoteChar & " ")
                        End While

                        If Not attributes.Length = 0 Then attributes.Remove(attributes.Length - 1, 1)
                        If Not attributes.Length = 0 Then attributes.Append(space)
                        If hasChildNodes Then parentNodeCount += 1

                    Case XmlNodeType.Text
                        ' Entities are contracted first, so converted text is written back
                        ' escaped.
                        element = ContractEntities(xtr.Value)
                        Dim temp As String = element
                        element = ConvertDateToXml(element, enc, fragmentCounter)
                        ' Unregistered runs stop converting once three matches have been counted.
                        ' The check happens before this node's matches are added, so a node that
                        ' crosses the limit is still converted.
                        If Not IsRegistered AndAlso localCount >= 3 Then element = temp
                        localCount += fragmentCounter

                    Case XmlNodeType.EndElement
                        element = "</" & xtr.Name & ">"

                    Case XmlNodeType.EntityReference
                        element = "&" & xtr.Name & ";"

                    Case XmlNodeType.CDATA
                        totalNodeCount += 1
                        element = "<![CDATA[" & xtr.Value & "]]>"

                    Case XmlNodeType.ProcessingInstruction
                        totalNodeCount += 1
                        element = "<?" & xtr.Name & " " & xtr.Value & "?>"

                    Case XmlNodeType.Comment
                        totalNodeCount += 1
                        element = "<!--" & xtr.Value & "-->"

                    Case XmlNodeType.XmlDeclaration
                        totalNodeCount += 1
                        element = "<?xml " & xtr.Value & "?>"
                    ' Without PUBLIC/SYSTEM attributes, the value is written as a bracketed
                    ' internal subset. Otherwise the identifiers follow: SYSTEM as a bare quoted
                    ' literal, and PUBLIC with its keyword, then ">".
                    Case XmlNodeType.DocumentType
                        If xtr.AttributeCount = 0 Then
                            doctypeSpace = " ["
                            space = " ]>"
                        Else
                            doctypeSpace = " "
                            space = ">"
                        End If
                        element = "<!DOCTYPE " & xtr.Name & doctypeSpace & xtr.Value
                        If xtr.AttributeCount = 0 Then
                            element &= space
                        End If
                        'attribute name can be SYSTEM or PUBLIC: value format varies
                        While xtr.MoveToNextAttribute
                            value = xtr.Value
                            If xtr.Name = "SYSTEM" Then
                                attributes.Append(" """ & value & """ ")
                            Else
                                attributes.Append(xtr.Name & " """ & value & """ ")
                            End If
                        End While
                        If Not attributes.Length = 0 Then attributes.Remove(attributes.Length - 1, 1)
                        If Not attributes.Length = 0 Then attributes.Append(space)
                    ' Node types not listed here produce no output.
                    Case Else

                End Select

                If Not String.IsNullOrEmpty(element) Then
                    ' Each buffered entry is the pending whitespace, the node text, and any
                    ' attribute text.
                    lstb.Items.Add(whitespace & element & Convert.ToString(attributes))
                    whitespace = String.Empty
                    If lstb.Items.Count > bufferSize Then
                        WriteListBoxToFile(tmpfile, lstb, -1)
                        lstb.Items.Clear()
                    End If
                End If

            End If
        End While
        Catch
            ' On any read or write failure, the partial temp file is removed and the exception is
            ' rethrown to the worker's caller.
            xtr.Close()
            If File.Exists(tmpfile) Then File.Delete(tmpfile)
            Throw
        End Try

        xtr.Close()

        ' Flushes the last partial buffer, unless the run was cancelled.
        If lstb.Items.Count > 0 AndAlso Not indexingCancelled Then
            WriteListBoxToFile(tmpfile, lstb, -1)
        End If

        ' The original is replaced only when the converted copy was written.
        If localCount > 0 AndAlso Not indexingCancelled AndAlso File.Exists(tmpfile) Then
            If File.Exists(xmlfile) Then
                File.Delete(xmlfile)
            End If
            Thread.Sleep(500)
            File.Move(tmpfile, xmlfile)
            fragmentCounter = localCount
        Else
            ' Nothing converted or a cancelled run leaves the original file untouched.
            If File.Exists(tmpfile) Then File.Delete(tmpfile)
        End If

        ' The shared counter reports the total number of conversions to the rest of the form.
        Form1.fragmentCounter = localCount

    End Sub

    ''' <summary>
    ''' Parses repeatedly from xmlNode, a working copy from which each match is removed so the next
    ''' parse finds a new one. Replacements go into output at the same index plus adjuststart, the
    ''' length of text inserted so far. Example: in "on 1/2/2020 and 3/4/2021", if the first date is
    ''' found at 3 with length 8, output gets a 10-character ISO date there and adjuststart becomes
    ''' 10. The second date, at index 8 in the shrunken copy, is then written at 18 in output.
    ''' </summary>
    Private Function ConvertDateToXml(ByVal xmlNode As String, ByVal enc As Encoding, ByRef c As Integer) As String
        c = 0
        Dim output As String = xmlNode
        Dim adjuststart As Integer = 0
        Try

            ' Only one mode runs, chosen in the order DTRDateOnly, DTRTimeOnly, DTRDateOrTime,
            ' DTRDateAndTime.
            If DTRDateOnly Then
                While DateTimeRoutines.TryParseDate(xmlNode, DateTimeRoutines.DateTimeFormat.USA_DATE, efdt)
                    Dim isoDate As String = GetIsoFormat()
                    If isoDate.IndexOf("T") > 0 Then
                        isoDate = isoDate.Substring(0, isoDate.IndexOf("T"))
                    End If
                    xmlNode = xmlNode.Remove(efdt.IndexOfDate, efdt.LengthOfDate)
                    output = output.Remove(adjuststart + efdt.IndexOfDate, efdt.LengthOfDate)
                    If Not DTRRemoveDate Then
                        output = output.Insert(adjuststart + efdt.IndexOfDate, isoDate)
                    End If
                    adjuststart += isoDate.Length
                    c += 1
                End While
            ElseIf DTRTimeOnly Then
                While DateTimeRoutines.TryParseTime(xmlNode, DateTimeRoutines.DateTimeFormat.USA_DATE, efdt)
                    Dim isoTime As String = GetIsoFormat()
                    If isoTime.IndexOf("T") > 0 Then
                        isoTime = isoTime.Substring(isoTime.IndexOf("T") + 1)
                    End If
                    xmlNode = xmlNode.Remove(efdt.AbsIndexOfTime, efdt.LengthOfTime)
                    output = output.Remove(adjuststart + efdt.AbsIndexOfTime, efdt.LengthOfTime)
                    If Not DTRRemoveTime Then
                        output = output.Insert(adjuststart + efdt.AbsIndexOfTime, isoTime)
                    End If
                    adjuststart += isoTime.Length
                    c += 1
                End While

            ElseIf DTRDateOrTime Then
                Dim s As String
                While DateTimeRoutines.TryParseDateOrTime(xmlNode, DateTimeRoutines.DateTimeFormat.USA_DATE, efdt)
                    s = GetIsoFormat()
                    If efdt.IsTimeFound AndAlso efdt.IsDateFound Then
                        ' The later span is removed first so that the earlier span's index is
                        ' still valid. The combined date-time string is then inserted where the
                        ' earlier part began.
                        If efdt.IndexOfDate < efdt.AbsIndexOfTime Then
                            xmlNode = xmlNode.Remove(efdt.AbsIndexOfTime, efdt.LengthOfTime)
                            xmlNode = xmlNode.Remove(efdt.IndexOfDate, efdt.LengthOfDate)
                            output = output.Remove(adjuststart + efdt.AbsIndexOfTime, efdt.LengthOfTime)
                            output = output.Remove(adjuststart + efdt.IndexOfDate, efdt.LengthOfDate)
                            'date precedes time: changed positions
                            output = output.Insert(adjuststart + efdt.IndexOfDate, s)
                            adjuststart += s.Length
                        ElseIf efdt.IndexOfDate > efdt.AbsIndexOfTime Then
                            xmlNode = xmlNode.Remove(efdt.IndexOfDate, efdt.LengthOfDate)
                            xmlNode = xmlNode.Remove(efdt.AbsIndexOfTime, efdt.LengthOfTime)
                            output = output.Remove(adjuststart + efdt.IndexOfDate, efdt.LengthOfDate)
                            output = output.Remove(adjuststart + efdt.AbsIndexOfTime, efdt.LengthOfTime)
                            'time precedes date: changed positions
                            output = output.Insert(adjuststart + efdt.AbsIndexOfTime, s)
                            adjuststart += s.Length
                        End If
                    ElseIf efdt.IsTimeFound Then
                        ' Stops converting this text once the accumulated shift exceeds the found
                        ' index, and returns what has been converted so far.
                        If adjuststart > efdt.AbsIndexOfTime Then
                            Return output
                        End If
                        If s.IndexOf("T") > 0 Then
                            s = s.Substring(s.IndexOf("T") + 1)
                        End If
                        xmlNode = xmlNode.Remove(efdt.AbsIndexOfTime, efdt.LengthOfTime)
                        output = output.Remove(adjuststart + efdt.AbsIndexOfTime, efdt.LengthOfTime)
                        output = output.Insert(adjuststart + efdt.AbsIndexOfTime, s)
                        adjuststart += s.Length
                    ElseIf efdt.IsDateFound Then
                        If s.IndexOf("T") > 0 Then
                            s = s.Substring(0, s.IndexOf("T"))
                        End If
                        xmlNode = xmlNode.Remove(efdt.IndexOfDate, efdt.LengthOfDate)
                        output = output.Remove(adjuststart + efdt.IndexOfDate, efdt.LengthOfDate)
                        output = output.Insert(adjuststart + efdt.IndexOfDate, s)
                        adjuststart += s.Length
                    End If
                    c += 1
                End While

            ElseIf DTRDateAndTime Then
                Dim s As String
                While DateTimeRoutines.TryParseDateTime(xmlNode, DateTimeRoutines.DateTimeFormat.USA_DATE, efdt)
                    s = GetIsoFormat()
                    If efdt.IndexOfDate < efdt.AbsIndexOfTime Then
                        xmlNode = xmlNode.Remove(efdt.AbsIndexOfTime, efdt.LengthOfTime)
                        xmlNode = xmlNode.Remove(efdt.IndexOfDate, efdt.LengthOfDate)
                        output = output.Remove(adjuststart + efdt.AbsIndexOfTime, efdt.LengthOfTime)
                        output = output.Remove(adjuststart + efdt.IndexOfDate, efdt.LengthOfDate)
                        'date precedes time: change positions
                        output = output.Insert(adjuststart + efdt.IndexOfDate, s)
                        adjuststart += s.Length
                    ElseIf efdt.IndexOfDate > efdt.AbsIndexOfTime Then
                        xmlNode = xmlNode.Remove(efdt.IndexOfDate, efdt.LengthOfDate)
                        xmlNode = xmlNode.Remove(efdt.AbsIndexOfTime, efdt.LengthOfTime)
                        output = output.Remove(adjuststart + efdt.IndexOfDate, efdt.LengthOfDate)
                        output = output.Remove(adjuststart + efdt.AbsIndexOfTime, efdt.LengthOfTime)
                        'time precedes date: changed positions
                        output = output.Insert(adjuststart + efdt.AbsIndexOfTime, s)
                        adjuststart += s.Length
                    End If
                End While
                c += 1
            End If

        Catch ex As ArgumentOutOfRangeException
            ShowMessage("Error occured in ConvertDateToXml.", caption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        Return output
    End Function

    ''' <summary>
    ''' Formats efdt with the sortable "s" pattern, e.g. 2020-01-02T13:45:00. DTRRemoveDate keeps
    ''' "13:45:00", and DTRRemoveTime keeps "2020-01-02". With both flags set, no "T" remains after
    ''' the first cut, so the result is empty.
    ''' </summary>
    Private Function GetIsoFormat() As String
        Dim isoDate As String
        isoDate = efdt.DateTime.ToString("s")
        If DTRRemoveDate Then
            isoDate = isoDate.Substring(isoDate.IndexOf("T") + 1)
        End If
        If DTRRemoveTime Then
            If Not isoDate.Contains("T") Then
                isoDate = String.Empty
            Else
                isoDate = isoDate.Substring(0, isoDate.IndexOf("T"))
            End If
        End If
        Return isoDate
    End Function


    Private Sub StripIllegalChars(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Thin wrapper with the DoWork signature, forwarding to the private worker body.
        StripIllegalCharsPrivate(sender, e)
    End Sub

End Class
