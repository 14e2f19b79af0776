' Gathers diagnostic state into an error trace, reports XML parse failures in the message grid,
' and lets the user correct the reported source lines in a text editor before the file is
' rewritten. Most of the other helpers read entries of the topList buffer. Each entry is a string
' holding a node's raw XML followed by "&"-separated fields such as "&v=" and "&l=", and the
' helpers pull names, text, attribute values, quote characters, line numbers and indentation out
' of it. DeleteAttribute edits one entry in place, refreshes the tree node linked to it and saves.
' WriteTempFile dumps entries to a swap file one per line. The shared state is topList, xtv,
' xmlfile, enc and errorGrid.
Imports System.IO
Imports System.Text
Imports System.Xml

Partial Public Class Form1
    Inherits Form


#Region "GLOBAL VARIABLES"
#End Region

#Region "Private Global Variables"
    ''' <summary>
    ''' Reported in the diagnostics as lastMatchKeyRawOffset, and only while a search string is set.
    ''' </summary>
    Private topItem As Integer
    ''' <summary>
    ''' Shared by LastWriteDateForEditNode and GetEncodingType; each assigns a new reader and
    ''' disposes it through Using, so afterwards the field holds a closed reader.
    ''' </summary>
    Private singleTextReader As XmlTextReader
    ''' <summary>
    ''' Reported in the diagnostics as nodeCounter.
    ''' </summary>
    Private indexRef As Integer
    ' The source reader is sourceTreeReader (Form1.6; Form1.8's FinalizeTree renews it). Before a file has been
    ' read the tree stands in: its CloseSourceFile has nothing to close, and any TreeViewEx loads
    ' a segment from the stream it is given.
    Private ReadOnly Property validateNavigator As TreeViewEx
        Get
            Return If(sourceTreeReader, xtv)
        End Get
    End Property
    ' The validating reader is LoadValidator (Form1.8), closed with the source reader before the file is
    ' written or reopened.
    Private ReadOnly Property _dialog As ValidateOpen
        Get
            Return LoadValidator
        End Get
    End Property
    ''' <summary>
    ''' The tree node last edited. DeleteAttribute points it at the node linked to the edited entry,
    ''' and WriteErrorFile logs its text.
    ''' </summary>
    Private newNode As TalteNexTreeNode
    ''' <summary>
    ''' Holds a TalteNexOpenState value. LoadErrorInGrid resets it to dataEntry, and WriteErrorFile
    ''' reports the file size only in the openXml state.
    ''' </summary>
    Private OpenState As Integer
    ' The nodes per scroll bar unit, one value with scrollDivisor (Form1.8 FinalizeTree); at least 1, as the
    ' node count is divided by it.
    Private Property approximatelineCount As Integer
        Get
            Return Math.Max(1, scrollDivisor)
        End Get
        Set(ByVal value As Integer)
            scrollDivisor = value
        End Set
    End Property
    ''' <summary>
    ''' Caption passed to the ShowMessage calls here.
    ''' </summary>
    Private Shared messageCaption As String
#End Region

#Region "Shared Methods"

    ''' <summary>
    ''' Whether the main window holds an opened XML file or is in data entry with no file.
    ''' </summary>
    Friend Enum TalteNexOpenState
        dataEntry = 0
        openXml = 1
    End Enum

    ''' <summary>
    ''' Write error log.
    ''' </summary>
    ''' <param name="en"></param>
    ''' <remarks></remarks>

    Private Sub WriteErrorFile(ByVal en As Exception)

        ' The report is not written to disk: it ends up in errorTrace. The previous trace is
        ' copied in only when the exception has a message, and errorTrace is then replaced by the
        ' whole report at the end.
        Dim content As New System.Text.StringBuilder
        If Not String.IsNullOrEmpty(en.Message) Then
            ' A message that mentions Courier, in any letter case, is replaced by the font hint
            ' instead of the raw text.
            If en.Message.ToLower.Contains("courier") Then
                content.Append("The Windows font file for Courier New is missing or corrupted. Please replace or reinstall it. It is required by this program." + Environment.NewLine)
            Else
                content.Append("Error message: " & en.Message + Environment.NewLine)
            End If

            If Not String.IsNullOrEmpty(errorTrace) Then
                content.Append(errorTrace)
            End If

            ' The timestamp closes the message section; with an empty message the report starts
            ' straight at the diagnostics.
            content.Append(DateTime.Now.ToString + Environment.NewLine + Environment.NewLine)
        End If

        content.Append("Diagnostics:" + Environment.NewLine)
        content.Append("nodes read= " & totalNodeCount.ToString & Environment.NewLine)
        content.Append("depth 1 nodes= " & DEChildCount.ToString & Environment.NewLine)
        content.Append("dtdsubset=" & If(String.IsNullOrEmpty(dtdSubset), "N", "Y") & Environment.NewLine)
        ' Only the cell at row 0, column 4 of storage is shown, and it is empty when storage is
        ' not set.
        content.Append("storage= " & If(storage Is Nothing, "", storage(0, 4)) & Environment.NewLine)
        content.Append("current segment= " & currentSegment.ToString & Environment.NewLine)
        content.Append("segments= " & segmentCount.ToString & Environment.NewLine)
        content.Append("Scroll Value= " & vScroll.Value.ToString & Environment.NewLine)
        content.Append("nodeCounter= " & indexRef.ToString & Environment.NewLine)
        content.Append("optimize parsing= " & OptimizeParsing.ToString & Environment.NewLine)

        ' Search state is reported only when a search string is set.
        If Not String.IsNullOrEmpty(textSearchString) Then
            content.Append("lastMatchKeyOffset=" & lastMatchKeyOffset.ToString & Environment.NewLine)
            content.Append("lastMatchKeyRawOffset=" & topItem.ToString & Environment.NewLine)
            content.Append("findAll=" & findAll.ToString & Environment.NewLine)
            content.Append("textReplace=" & textReplace.ToString & Environment.NewLine)
            content.Append("textSearchString=" & textSearchString & Environment.NewLine)
            content.Append("findContentOnly=" & findContentOnly.ToString & Environment.NewLine)

        End If

        content.Append("dataChanged=" & DataIsDirty.ToString & Environment.NewLine)
        ' This rereads the head of the file, and is empty unless a top-level TalteNex comment is
        ' found.
        content.Append("fileSaved=" & LastWriteDateForEditNode() & Environment.NewLine)
        content.Append("validateNodeCount=" & validateNodeCount.ToString & Environment.NewLine)
        content.Append("messagesCount=" & errorGrid.Rows.Count.ToString & Environment.NewLine)

        ' The size is read from disk only in the openXml state with an existing file, so data
        ' entry reports no size.
        If Not String.IsNullOrEmpty(xmlfile) AndAlso OpenState = TalteNexOpenState.openXml AndAlso File.Exists(xmlfile) Then
            content.Append("xml size= " & New FileInfo(xmlfile).Length.ToString & Environment.NewLine)
        End If

        content.Append("source read= " & sourceRead.ToString & Environment.NewLine)
        content.Append("OS: " & Environment.OSVersion.Version.Major.ToString & "." & Environment.OSVersion.Version.Minor.ToString & Environment.NewLine)

        ' A fatal exception's stack trace is reported once; clearing the field keeps it out of
        ' later reports.
        If Not fatalXmlException Is Nothing Then
            content.Append("StackTrace:" & Environment.NewLine & fatalXmlException.StackTrace)
            fatalXmlException = Nothing
        End If


        If topList.Items.Count > 0 Then
            errorPrivateString &= "last buffer item= " & topList.Items.Item(topList.Items.Count - 1).ToString & Environment.NewLine
        End If

        If Not newNode Is Nothing Then
            errorPrivateString &= "edit node= " & newNode.Text & Environment.NewLine
        End If

        errorPrivateString &= "trace= " & errorTrace & Environment.NewLine
        errorTrace = content.ToString
        errorPrivateString = String.Empty

    End Sub

    ''' <summary>
    ''' Returns the file's last write time only when a top-level comment containing "TalteNex" comes
    ''' before the root's first child. Otherwise it returns an empty string, including when reading
    ''' fails.
    ''' </summary>
    Private Function LastWriteDateForEditNode() As String

        Dim rtnVal As String = String.Empty

        Try

            singleTextReader = New XmlTextReader(xmlfile)

            Using singleTextReader

                ' With no resolver, no external DTD or entity is fetched while the prolog is
                ' scanned.
                singleTextReader.XmlResolver = Nothing

                While singleTextReader.Read

                    If singleTextReader.Depth > 0 Then Exit While

                    If singleTextReader.NodeType = XmlNodeType.Comment AndAlso singleTextReader.Value.Contains("TalteNex") Then
                        rtnVal = New FileInfo(xmlfile).LastWriteTime.ToString
                        Exit While
                    End If

                End While

            End Using

        Catch
        End Try

        Return rtnVal

    End Function

#End Region

#Region "XmlErrorHandler"

    ''' <summary>
    ''' Load the error AND load explanatory text in treeview.
    ''' There can be more than error in this file but error checking will stop at the first occurance.
    ''' </summary>
    ''' <param name="xe"></param>
    ''' <remarks></remarks>

    Private Sub LoadErrorInGrid(ByVal xe As XmlException)

        ' Source view is enabled so the raw file can still be inspected after a failed load.
        tools_ViewSource.Enabled = True
        Dim comment As String = xe.Message.Replace(vbCrLf, " ")

        ' The grid shows one message row and one blank row. The header is set after the first add,
        ' so it reads "Messages (1)".
        errorGrid.Rows.Clear()
        errorGrid.Rows.Add(New String() {comment})
        errorGrid.Columns.Item(0).HeaderText = "Messages (" & System.Convert.ToString(errorGrid.Rows.Count) & ")"
        errorGrid.Rows.Add(New String() {""})

        Dim txt As String = " TalteNex adheres strictly to the XML standard which requires parsing of the XML to stop when it contains an error.See the help file topic 'Errors Opening an XML file" & _
Environment.NewLine & Environment.NewLine

        ' Cases are tested in order: an error whose source is a DTD, then errors with no line
        ' number, then XmlException errors with a line, where the user may repair the file;
        ' anything else gets a plain error box.
        If Not xe.SourceUri Is Nothing AndAlso xe.SourceUri.ToLower.Contains(".dtd") Then

            ShowMessage(xe.Message & ". Error in " & xe.SourceUri, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        ElseIf xe.LineNumber = 0 Then
            ' With no line number the message text picks the box: DTD hints point to the
            ' ProhibitDTD option, and memory errors are shown as they are.
            If xe.Message.ToLower.Contains("dtd") Then
                ShowMessage(xe.Message & " Review the Option for ProhibitDTD.", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ElseIf xe.Message.ToUpper.Contains("MEMORY") Then
                ShowMessage(xe.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ElseIf Not xe.Message.ToUpper.Contains("ILLEGAL") AndAlso Not xe.Message.ToUpper.Contains("UNDECLARED") Then
                'in these 2 cases, there is a chance all/some nodes were created during the "parsing" so there will be no exception thrown
                ShowMessage(" The file cannot be edited due to a problem in the file." + Environment.NewLine + xe.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

        ElseIf xe.GetType.Name = "XmlException" OrElse (Not xe.InnerException Is Nothing AndAlso xe.InnerException.GetType.Name = "XmlException") Then
            ' The Help button opens the Correcting topic of taltenex.chm in the startup folder;
            ' only Yes starts the repair.
            If MessageBox.Show("XML is not well-formed." & txt & Environment.NewLine & xe.Message & " Do you want to fix the error?", "TalteNex", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, 0, Application.StartupPath & "\taltenex.chm", HelpNavigator.Topic, "Correcting.htm") = Windows.Forms.DialogResult.Yes Then
                fatalError = False
                killAsync = True
                Dim tmpString As String = xe.Message.ToLower
                Dim temp As String = String.Empty
                ' Each array has two slots, and -1 marks a slot as unset; x and y are the same
                ' arrays under other names.
                Dim x() As Long = {-1, -1}
                Dim lineNumber() As Long = x
                Dim y() As Long = {-1, -1}
                Dim linePosition() As Long = y
                Dim offset As Integer = 0
                Dim value As Long = 0

                Try
                    While tmpString.Contains("line")
                        temp = tmpString.Substring(tmpString.IndexOf("line "))
                        tmpString = tmpString.Substring(tmpString.IndexOf("line ") + 6)
                        temp = temp.Substring(temp.IndexOf(" ") + 1)
                        If Not String.IsNullOrEmpty(tmpString) Then

                            If temp.Contains(" ") Then temp = temp.Substring(0, temp.IndexOf(" "))
                            temp = temp.Replace(",", "")
                            temp = temp.Replace(".", "")
                            value = System.Convert.ToInt64(temp.Trim)
                            If xe.Message.Contains("invalid attribute character") Then value -= 1 'dont know why character that cause error is at next char position
                            lineNumber(offset) = value
                            offset += 1

                        End If
                    End While

                    ' The reader's position goes in slot 0 when only one line was found, and
                    ' otherwise in slot 1, next to the second line.
                    If xe.LinePosition > 0 Then
                        If lineNumber(1) = -1 Then
                            linePosition(0) = xe.LinePosition
                        Else
                            linePosition(1) = xe.LinePosition
                        End If
                    End If

                    ' Only when two lines were found, sorting puts the smaller line first, so {30,
                    ' 12} becomes {12, 30} and CreatefileToEdit gets a first..last range.
                    If offset > 1 Then If lineNumber(1) <> -1 Then Array.Sort(lineNumber) 'lineNumber(0) is smallest nr
                    ' When the fix is saved and the user opens it, the sub returns here and skips
                    ' the reset below; every other outcome continues to that reset.
                    If CreatefileToEdit(lineNumber, linePosition) Then
                        xtv.Controls.Clear()
                        If ShowMessage(xmlfile & " Saved. Open now?", messageCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                            Me.Cursor = Cursors.WaitCursor
                            OpenFile()
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                    End If

                Catch ex As ArgumentException
                    ' Each of these handlers ends the sub without the data-entry reset below.
                    ShowMessage(ex.Message & Environment.NewLine & tempFolder, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                Catch ex As IndexOutOfRangeException
                    ShowMessage(ex.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                Catch ex As FormatException
                    ShowMessage("Unable to Edit. " & ex.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                Catch ex As NullReferenceException
                    ShowMessage("Unable to Edit. " & ex.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try

            End If
        Else
            MessageBox.Show("The following problem prevented the file from being opened:" + Chr(13) + Chr(10) + xe.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End If

        ' Every path except a reopen or a caught exception ends here. The window drops the file
        ' and returns to data entry, and the message rows are put back after ClearDisplay.
        ' InitializeDataGrid(True) only resizes the scroll bar, so those rows survive, and the
        ' schema state is cleared.
        xmlfile = String.Empty
        OpenState = TalteNexOpenState.dataEntry
        ClearDisplay()
        errorGrid.Rows.Clear()
        errorGrid.Rows.Add(New String() {comment})
        errorGrid.Columns.Item(0).HeaderText = "Messages (" & System.Convert.ToString(errorGrid.Rows.Count) & ")"
        errorGrid.Rows.Add(New String() {""})
        InitializeDataGrid(True)
        xsdfile = ""
        schemaSet = Nothing
        statusStrip1.Items("Schemaname").Text = ""

    End Sub

    ''' <summary>
    ''' Shows the source lines from the first to the last reported error line in the text editor.
    ''' When the user keeps an edit, the file is rewritten with those lines replaced, in its own
    ''' encoding and line breaks, and True is returned. Lines are 1-based, as XmlException gives them.
    ''' </summary>
    Private Function CreatefileToEdit(ByVal lineNumber() As Long, ByVal linePosition() As Long) As Boolean

        ' A -1 from the caller means no line was parsed, so nothing is shown and False is
        ' returned.
        If String.IsNullOrEmpty(xmlfile) OrElse Not File.Exists(xmlfile) OrElse lineNumber(0) < 1 Then Return False
        Dim firstLine As Long = lineNumber(0)
        ' A missing or smaller second line collapses the range to the single first line.
        Dim lastLine As Long = If(lineNumber(1) > firstLine, lineNumber(1), firstLine)
        ' The position in slot 0 wins; slot 1 holds the position when two lines were found.
        Dim position As Long = If(linePosition(0) > 0, linePosition(0), linePosition(1))

        ' The file keeps its encoding: a byte order mark decides for Unicode files, otherwise the
        ' encoding the document declared, and UTF-8 without a mark when it declared none.
        Dim fileEncoding As Encoding = New UTF8Encoding(False)
        ' Up to four bytes are read for byte order marks: EF BB BF for UTF-8, FF FE for
        ' little-endian UTF-16 and FE FF for big-endian UTF-16.
        Dim head(3) As Byte
        Dim headCount As Integer
        Using fs As New FileStream(xmlfile, FileMode.Open, FileAccess.Read, FileShare.Read)
            headCount = fs.Read(head, 0, head.Length)
        End Using
        If headCount >= 3 AndAlso head(0) = &HEF AndAlso head(1) = &HBB AndAlso head(2) = &HBF Then
            fileEncoding = New UTF8Encoding(True)
        ElseIf headCount >= 2 AndAlso head(0) = &HFF AndAlso head(1) = &HFE Then
            fileEncoding = New UnicodeEncoding(False, True)
        ElseIf headCount >= 2 AndAlso head(0) = &HFE AndAlso head(1) = &HFF Then
            fileEncoding = New UnicodeEncoding(True, True)
        ElseIf enc IsNot Nothing AndAlso enc.BodyName <> "utf-8" Then
            fileEncoding = enc
        End If

        ' First pass: the lines to fix, and the line break the file uses.
        Dim newLine As String = vbLf
        Dim errorLines As New StringBuilder
        ' A separate reader probes the first 4096 characters. One CRLF there makes CRLF the break
        ' for the whole rewrite; otherwise LF is used.
        Using sr As New StreamReader(xmlfile, fileEncoding, True)
            Dim probe(4095) As Char
            Dim probeCount As Integer = sr.Read(probe, 0, probe.Length)
            If New String(probe, 0, probeCount).Contains(vbCrLf) Then newLine = vbCrLf
        End Using
        ' Lines are counted from 1. Lines firstLine..lastLine are joined with LF, and reading
        ' stops at lastLine, so the range 12..14 gives "line12\nline13\nline14".
        Using sr As New StreamReader(xmlfile, fileEncoding, True)
            Dim lineNo As Long = 0
            Dim lastRead As String = String.Empty
            Dim line As String = sr.ReadLine()
            While line IsNot Nothing
                lineNo += 1
                lastRead = line
                If lineNo >= firstLine Then
                    If lineNo > firstLine Then errorLines.Append(vbLf)
                    errorLines.Append(line)
                End If
                If lineNo >= lastLine Then Exit While
                line = sr.ReadLine()
            End While
            ' An error reported past the last line (an unexpected end of file) is fixed on the last
            ' line.
            If lineNo = 0 Then Return False
            If lineNo < firstLine Then
                firstLine = lineNo
                lastLine = lineNo
                position = 0
                errorLines.Append(lastRead)
            End If
        End Using

        Dim original As String = errorLines.ToString
        Dim editor As New FormText(0)
        editor.Text = "Line " & firstLine.ToString & If(position > 0, ", position " & position.ToString, "") & ": fix the error, then Save"
        ' The text box is reached through the control names splitContainer1 and txtText. A missing
        ' control surfaces as the NullReferenceException the caller reports as "Unable to Edit".
        Dim editBox As RichTextBox = CType(editor.Controls("splitContainer1").Controls(0).Controls("txtText"), RichTextBox)
        editBox.Text = original
        ' The caret is placed only for a one-line range, at position - 1 because positions are
        ' 1-based; position 5 puts it before the fifth character.
        If position > 0 AndAlso firstLine = lastLine AndAlso position <= original.Length Then
            editBox.SelectionStart = CInt(position) - 1
        End If
        Dim answer As DialogResult = editor.ShowDialog()
        Dim fixedText As String = editBox.Text
        editor.Dispose()
        ' Any answer but Yes, or an unchanged text, leaves the file untouched.
        If answer <> Windows.Forms.DialogResult.Yes OrElse fixedText = original Then Return False

        ' Second pass: copy the file to a temp file with the edited lines in place, then replace it.
        Dim tempFile As String = Path.Combine(tempFolder, New FileInfo(xmlfile).Name & ".edit")
        Using sr As New StreamReader(xmlfile, fileEncoding, True)
            Using sw As New StreamWriter(tempFile, False, fileEncoding)
                Dim lineNo As Long = 0
                Dim line As String = sr.ReadLine()
                Dim first As Boolean = True
                While line IsNot Nothing
                    lineNo += 1
                    ' Lines outside the range are copied unchanged. The first range line is
                    ' replaced by the whole edited text, and the remaining range lines are
                    ' dropped. The edited text's breaks are normalized to LF and then to the
                    ' file's break, so a CRLF file stays CRLF.
                    If lineNo < firstLine OrElse lineNo > lastLine Then
                        If Not first Then sw.Write(newLine)
                        sw.Write(line)
                        first = False
                    ElseIf lineNo = firstLine Then
                        If Not first Then sw.Write(newLine)
                        sw.Write(fixedText.Replace(vbCrLf, vbLf).Replace(vbLf, newLine))
                        first = False
                    End If
                    line = sr.ReadLine()
                End While
                ' A final break is always written, so the rewritten file ends with a line break
                ' even if the original did not.
                sw.Write(newLine)
            End Using
        End Using
        ' Copying with overwrite and then deleting replaces the original in place.
        File.Copy(tempFile, xmlfile, True)
        File.Delete(tempFile)
        ' The meta file describes the old content, so it is dropped and rebuilt on the next open.
        If File.Exists(xmlfile & ".stb") Then
            ' The read-only flag is cleared first because File.Delete fails on read-only files.
            Dim stubInfo As New FileInfo(xmlfile & ".stb")
            stubInfo.IsReadOnly = False
            File.Delete(xmlfile & ".stb")
        End If
        Return True

    End Function

#End Region

#Region "PRIVATE FUNCTIONS AND SUBS"

    ''' <summary>
    ''' True whenever the text holds a closing-tag marker "&lt;/" anywhere.
    ''' </summary>
    Private Function UnTaggedEmptyElement(ByVal txt As String) As Boolean

        'See treeview1_afterEdit comments.
        Return txt.Contains("</")

    End Function

    ''' <summary>
    ''' Tests a raw entry string: True only for an entry marked "&amp;nodetype=Element" with a
    ''' "&amp;v=" field whose text contains "/&gt;" anywhere or, once trimmed, begins with "&lt;/".
    ''' </summary>
    Private Function OpenElementNodeType(ByVal value As String) As Boolean

        If Not value.Contains("&nodetype=Element") Then Return False
        If Not value.Contains("&v=") Then Return False
        If value.Contains("/>") OrElse value.Trim.IndexOf("</") = 0 Then Return True
        Return False


    End Function

    ''' <summary>
    ''' The same test by buffer index, with the type taken from getnodeType; an index outside the
    ''' buffer gives False.
    ''' </summary>
    Private Function OpenElementNodeType(ByVal key As Integer) As Boolean

        If key > topList.Items.Count - 1 OrElse key < 0 Then Return False
        Dim value As String = topList.Items(key).ToString
        If getnodeType(key) <> "Element" Then Return False
        If Not value.Contains("&v=") Then Return False
        If value.Contains("/>") OrElse value.Trim.IndexOf("</") = 0 Then Return True
        Return False


    End Function

    ''' <summary>
    ''' Finds the position-th "=" in the node value, counting from 1, and returns the first single
    ''' or double quote after it. For a value a="1" b='2', position 2 gives "'". The result is empty
    ''' when that "=" or a following quote is absent.
    ''' </summary>
    Private Function GetEndTag(ByVal key As Integer, ByVal position As Integer) As String

        Dim quote As String = String.Empty
        Dim value As String = getnodeValue(key)
        Dim chars() As Char = value.ToCharArray
        Dim charCount As Integer = chars.Length
        Dim eqCount As Integer = 0

        For x As Integer = 0 To charCount - 1

            If chars(x) = "="c Then eqCount += 1

            If eqCount = position Then

                For y As Integer = x + 1 To charCount - 1

                    If chars(y) = Chr(34) OrElse chars(y) = Chr(39) Then
                        quote = chars(y).ToString
                        Exit For
                    End If

                Next

                If quote <> String.Empty Then Exit For

            End If

        Next

        Return quote

    End Function

    ''' <summary>
    ''' The reader must be positioned on an attribute. Its value parts are read and joined: text
    ''' goes through ContractEntities, and entity references are put back as "&amp;name;".
    ''' </summary>
    Private Function GetQuoteChar(ByRef xmlnodeChildReader As XmlTextReader) As String

        Dim quoteChar As String = xmlnodeChildReader.QuoteChar.ToString
        Dim strXmlInfo As New System.Text.StringBuilder

        While xmlnodeChildReader.ReadAttributeValue

            Select Case xmlnodeChildReader.NodeType
                Case XmlNodeType.Text
                    strXmlInfo.Append(ContractEntities(xmlnodeChildReader.Value))
                Case XmlNodeType.EntityReference
                    strXmlInfo.Append("&" & xmlnodeChildReader.Name & ";")
            End Select

        End While

        Return strXmlInfo.ToString

    End Function

    ''' <summary>
    ''' Finds keyString preceded by a space and followed by "=" or a space. It returns the text
    ''' between the first two quoteChar marks after it, switching to the other quote kind when
    ''' quoteChar does not occur in the rest. For &lt;a id='x'&gt; with a double quote passed, the
    ''' result is x. An absent key gives an empty string.
    ''' </summary>
    Private Function GetQuoteChar(ByVal value As String, ByVal keyString As String, ByVal quoteChar As Char) As String

        Dim quote As String = String.Empty
        Dim index As Integer = value.IndexOf(" " & keyString & "=")

        If index < 0 Then index = value.IndexOf(" " & keyString & " ")
        If index < 0 Then Return String.Empty 'key does not exist
        quote = value.Substring(index)
        If quote.IndexOf(quoteChar.ToString) = -1 Then
            If quoteChar = Chr(34) Then
                quoteChar = "'"
            Else
                quoteChar = Chr(34)
            End If
        End If

        quote = quote.Substring(quote.IndexOf(quoteChar.ToString) + 1) 'move past first single quote
        quote = quote.Substring(0, quote.IndexOf(quoteChar.ToString))

        Return quote

    End Function

    ''' <summary>
    ''' Gives the index just past the opening quote of keyString's value, with the same quote
    ''' switching. For &lt;x a="v"&gt;, " a=" is at 2, the quote at 5, and 6 is returned. A missing
    ''' key gives -1.
    ''' </summary>
    Private Function GetSubstringIndex(ByVal Text As String, ByVal keyString As String, _
    ByVal value As String, ByVal quoteChar As String) As Integer

        Dim index As Integer = Text.IndexOf(" " & keyString & "=")

        If index < 0 Then index = Text.IndexOf(" " & keyString & " ")
        If index < 0 Then Return -1

        If Text.IndexOf(quoteChar, index) = -1 Then
            If quoteChar = Chr(34) Then
                quoteChar = "'"
            Else
                quoteChar = Chr(34)
            End If
        End If

        Return Text.IndexOf(quoteChar, index) + 1

    End Function

    ''' <summary>
    ''' Gives where the editable text starts in an entry. For a comment it is after "&lt;!--". For
    ''' an element it is the first character after "&lt;name ", so &lt;item a="1"&gt; gives 0 + 4 +
    ''' 2 = 6, and c receives the index of the first "&gt;". Text starts at 0, the CDATA and
    ''' processing-instruction cases use fixed offsets, and any unlisted type gives -1.
    ''' </summary>
    Private Function GetSubstringIndex(ByVal key As Integer, ByVal Text As String, _
    ByVal nodetype As String, ByRef c As Integer) As Integer

        Dim index As Integer = -1
        Dim name As String
        Select Case nodetype

            Case "Comment"
                index = Text.IndexOf("<!--") + 4

            Case "Element"
                name = getnodeName(key)
                index = Text.IndexOf("<" & name) + name.Length + 2
                c = Text.IndexOf("/>")
                c = Text.IndexOf(">")

            Case "Text"
                index = 0

            Case "CDATA"
                index = 9

            Case "ProcessingInstruction "
                index = 5

        End Select

        Return index

    End Function

    ''' <summary>
    ''' A Text entry yields what precedes "&amp;v=", trimmed. An Element entry is parsed as a
    ''' fragment, and its text and entity-reference nodes are joined. Other types give an empty
    ''' string.
    ''' </summary>
    Private Function GetParentText(ByVal key As Integer) As String

        'grabbing the value of a text() sibling is easy, however if the parent has children, return blank

        If key < 0 OrElse key >= topList.Items.Count Then Return ""
        Dim value As String = topList.Items(key).ToString
        Dim nodeType As String = getnodeType(key)

        If nodeType = "Text" Then
            value = value.Substring(0, value.IndexOf("&v=")).Trim
            Return value

        ElseIf nodeType <> "Element" Then
            Return ""

        End If

        ' An entry carrying "t=false" has no text, so it returns an empty string without parsing.
        If value.Contains("t=false") Then Return "" 'empty text()

        Dim nodeText As String = String.Empty
        Dim tempReader As XmlTextReader = Nothing

        value = value.Substring(0, value.IndexOf("&v="))
        ' An opening tag alone gets a matching end tag, so <a x="1"> becomes <a x="1"></a> and the
        ' fragment can be parsed.
        If Not value.Contains("/>&v=") AndAlso Not value.Contains("</") Then value &= "</" & getnodeName(key) & ">"

        Try

            ' The reader runs in element fragment context with namespaces off, so undeclared
            ' prefixes do not fail the parse.
            tempReader = New XmlTextReader(value, XmlNodeType.Element, Nothing)
            tempReader.Namespaces = False

            While tempReader.Read

                If tempReader.NodeType = XmlNodeType.Text Then
                    nodeText &= ContractEntities(tempReader.Value)
                ElseIf tempReader.NodeType = XmlNodeType.EntityReference Then
                    nodeText &= "&" & tempReader.Name & ";"
                End If

            End While

        Catch
            nodeText = String.Empty

            ' When parsing fails, the fallback is the raw text between the first ">" and the next
            ' "</", or everything after ">" up to any "&v=".
            If value.Contains("</") Then
                nodeText = value.Substring(value.IndexOf(">") + 1)
                nodeText = nodeText.Substring(0, nodeText.IndexOf("</"))
            ElseIf value.Contains(">") Then
                nodeText = value.Substring(value.IndexOf(">") + 1).Trim
                If nodeText.Contains("&v=") Then nodeText = nodeText.Substring(0, nodeText.IndexOf("&v=")).Trim
            End If

        Finally
            tempReader.Close()
        End Try

        Return nodeText


    End Function

    ''' <summary>
    ''' This matches the one-argument version, except the node type comes from the caller instead of
    ''' getnodeType.
    ''' </summary>
    Private Function GetParentText(ByVal key As Integer, ByVal nodeType As String) As String

        'grabbing the value of a text() sibling is easy, however if the parent has children, return blank

        If key < 0 OrElse key >= topList.Items.Count Then Return ""
        Dim value As String = topList.Items(key).ToString

        If nodeType = "Text" Then
            value = value.Substring(0, value.IndexOf("&v=")).Trim
            Return value

        ElseIf nodeType <> "Element" Then
            Return ""

        End If

        If value.Contains("t=false") Then Return "" 'empty text()

        Dim nodeText As String = String.Empty
        Dim tempReader As XmlTextReader = Nothing

        value = value.Substring(0, value.IndexOf("&v="))

        If Not value.Contains("/>&v=") AndAlso Not value.Contains("</") Then value &= "</" & getnodeName(key) & ">"

        Try

            tempReader = New XmlTextReader(value, XmlNodeType.Element, Nothing)
            tempReader.Namespaces = False

            While tempReader.Read

                If tempReader.NodeType = XmlNodeType.Text Then
                    nodeText &= ContractEntities(tempReader.Value)
                ElseIf tempReader.NodeType = XmlNodeType.EntityReference Then
                    nodeText &= "&" & tempReader.Name & ";"
                End If

            End While

        Catch
            nodeText = String.Empty

            If value.Contains("</") Then
                nodeText = value.Substring(value.IndexOf(">") + 1)
                nodeText = nodeText.Substring(0, nodeText.IndexOf("</"))
            ElseIf value.Contains(">") Then
                nodeText = value.Substring(value.IndexOf(">") + 1).Trim
                If nodeText.Contains("&v=") Then nodeText = nodeText.Substring(0, nodeText.IndexOf("&v=")).Trim
            End If

        Finally

            tempReader.Close()

        End Try

        Return nodeText


    End Function

    ''' <summary>
    ''' Starts from enc's current name, then reads to the first element and stores the reader's
    ''' encoding in enc, which CreatefileToEdit later relies on. DTDs are allowed but not resolved,
    ''' and a parse error before the first element leaves both enc and the result unchanged.
    ''' </summary>
    Private Function GetEncodingType(ByVal fileName As String) As String

        Dim strEncodingType As String = String.Empty

        If Not enc Is Nothing Then strEncodingType = enc.BodyName

        singleTextReader = New XmlTextReader(fileName)

        Using singleTextReader

            singleTextReader.ProhibitDtd = False
            singleTextReader.XmlResolver = Nothing

            Try

                While singleTextReader.Read

                    If singleTextReader.NodeType = XmlNodeType.Element Then
                        enc = singleTextReader.Encoding 'data property
                        If singleTextReader.Encoding Is Nothing Then Exit While
                        strEncodingType = singleTextReader.Encoding.BodyName
                        Exit While
                    End If

                End While

            Catch xe As XmlException
            End Try

        End Using

        Return strEncodingType

    End Function

    ''' <summary>
    ''' Reads the digits between "&amp;l=" and the next "&amp;", so "...&amp;l=42&amp;..." gives 42.
    ''' An index outside the buffer or a missing field gives -1.
    ''' </summary>
    Private Function getLineNumber(ByVal key As Integer) As Integer

        If key < 0 OrElse key >= topList.Items.Count Then Return -1
        Dim rtnVal As String = topList.Items(key).ToString
        If String.IsNullOrEmpty(rtnVal) OrElse Not rtnVal.Contains("&l=") Then Return -1
        Dim tmpValue As String = rtnVal.Substring(rtnVal.IndexOf("&l="))
        tmpValue = tmpValue.Substring(tmpValue.IndexOf("=") + 1)
        tmpValue = tmpValue.Substring(0, tmpValue.IndexOf("&"))

        Return System.Convert.ToInt32(tmpValue)

    End Function

    ''' <summary>
    ''' Returns the run from the first space up to the first "&lt;", which is the indent before the
    ''' tag. When count exceeds getNodeCount for the entry, one more step is added: the indent
    ''' length divided by that node count, or the whole length when it is 0. An 8-character indent,
    ''' a node count of 2 and a count of 3 give 12 characters.
    ''' </summary>
    Private Function GetNodeSpaceIndent(ByVal key As Integer, ByVal count As Integer) As String

        If key < 0 OrElse key >= topList.Items.Count Then Return ""
        Dim rtnVal As String = String.Empty
        Dim tmpVal As String = topList.Items(key).ToString

        If tmpVal.IndexOf(" ") >= 0 AndAlso tmpVal.IndexOf(" ") < tmpVal.IndexOf("<") Then

            Dim diff As Integer = getNodeCount(key)
            rtnVal = tmpVal.Substring(tmpVal.IndexOf(" "))
            rtnVal = rtnVal.Substring(0, rtnVal.IndexOf("<"))
            If count > diff Then
                Dim spaceCount As Integer = If(diff > 0, rtnVal.Length \ diff, rtnVal.Length)
                rtnVal &= New String(Chr(32), spaceCount)
            End If
        End If

        Return rtnVal

    End Function

    ''' <summary>
    ''' Cuts the text between the first "&lt;" and the first "&gt;", drops the "&lt;" and anything
    ''' after the first space, and removes "/". So &lt;item id="1"/&gt; gives "item", and so does
    ''' &lt;/item&gt;. Entries without "&amp;v=" give an empty string.
    ''' </summary>
    Friend Overloads Shared Function getnodeName(ByVal key As Integer) As String

        If key > topList.Items.Count - 1 OrElse key < 0 Then Return ""
        Dim tmpValue As String = topList.Items(key).ToString
        If Not tmpValue.Contains("&v=") Then Return ""
        If tmpValue.IndexOf("<") >= 0 Then tmpValue = tmpValue.Substring(tmpValue.IndexOf("<"))
        If tmpValue.IndexOf(">") >= 0 Then tmpValue = tmpValue.Substring(0, tmpValue.IndexOf(">"))
        If tmpValue.Contains(" ") Then
            tmpValue = tmpValue.Substring(1, tmpValue.IndexOf(" ")).Trim
        Else
            tmpValue = tmpValue.Substring(1).Trim
        End If
        tmpValue = tmpValue.Replace("/", "")

        Return tmpValue

    End Function

    ''' <summary>
    ''' The same parsing, applied to the given list box instead of topList.
    ''' </summary>
    Private Overloads Function getnodeName(ByVal key As Integer, ByVal tl As ListBox) As String

        If key > tl.Items.Count - 1 OrElse key < 0 Then Return ""
        Dim tmpValue As String = tl.Items(key).ToString
        If Not tmpValue.Contains("&v=") Then Return ""
        If tmpValue.IndexOf("<") >= 0 Then tmpValue = tmpValue.Substring(tmpValue.IndexOf("<"))
        If tmpValue.IndexOf(">") >= 0 Then tmpValue = tmpValue.Substring(0, tmpValue.IndexOf(">"))
        If tmpValue.Contains(" ") Then
            tmpValue = tmpValue.Substring(1, tmpValue.IndexOf(" ")).Trim
        Else
            tmpValue = tmpValue.Substring(1).Trim
        End If
        tmpValue = tmpValue.Replace("/", "")

        Return tmpValue

    End Function

    ''' <summary>
    ''' Acts on the focused box whose Tag starts with "Attribute", where the text after ":" is the
    ''' attribute name and gbx.Tag is the buffer key. The name and its value are cut out of the
    ''' entry, the linked tree node's text and colors are refreshed, and the file is saved.
    ''' </summary>
    Private Sub DeleteAttribute()

        For i As Integer = 0 To gbx.Controls.Count - 1

            If gbx.Controls.Item(i).Focused AndAlso gbx.Controls.Item(i).Tag.ToString.StartsWith("Attribute") Then
                Dim tb1 As RichTextBox = gbx.Controls.Item(i)
                Dim tag As String = tb1.Tag.ToString.Substring(tb1.Tag.ToString.IndexOf(":") + 1) 'attribute name to modify
                Dim key As Integer = gbx.Tag
                Dim tmpListValue As String = topList.Items.Item(key).ToString
                Dim substring As String = String.Empty

                If tmpListValue.IndexOf(tag & "=") >= 0 Then
                    substring = tmpListValue.Substring(tmpListValue.IndexOf(tag & "="))
                ElseIf tmpListValue.IndexOf(tag & " ") >= 0 Then
                    substring = tmpListValue.Substring(tmpListValue.IndexOf(tag & " "))
                End If

                If String.IsNullOrEmpty(substring) Then Exit Sub
                Dim value As String = String.Empty

                ' The control two places on decides where the value comes from. Another attribute
                ' box means the value is in the very next box, minus its first two characters. A
                ' Text box means the node's text, passed through ContractEntities.
                If gbx.Controls.Count > i + 2 Then
                    If gbx.Controls.Item(i + 2).Tag.ToString.StartsWith("Attribute") Then
                        value = gbx.Controls.Item(i + 1).Text.Substring(2).Trim
                    ElseIf gbx.Controls.Item(i + 2).Tag.ToString.StartsWith("Text") Then 'delete value from previous attribute and the value of the text node of the acquired attribute or child node
                        'theory of value(text()) orientation gets tossed if children have been created. attributes without values move down on top of the text values
                        value = gbx.Controls.Item(i + 2).Text
                        value = ContractEntities(value)
                    End If
                End If
                Dim index As Integer

                If Not String.IsNullOrEmpty(value) Then
                    ' With a value, the cut ends where the value first appears after the name's
                    ' first character, or at ">" when it is not found. Without a value, the cut
                    ' ends at "/>" or ">".
                    index = substring.IndexOf(value, 1)
                    If index = -1 Then index = substring.IndexOf(">")
                    substring = substring.Substring(0, index)
                ElseIf substring.Contains("/>") Then
                    substring = substring.Substring(0, substring.IndexOf("/>"))
                ElseIf substring.Contains(">") Then
                    substring = substring.Substring(0, substring.IndexOf(">"))
                End If

                If substring.EndsWith(">") Then substring = substring.Substring(0, substring.Length - 1)
                Dim rtnValue As String

                If getnodeType(key) <> "XmlDeclaration" Then
                    If i = 2 AndAlso gbx.Controls.Count = 5 Then 'single attribute but all on the the root tag. when deleting root tag value for single attribute with value, delete extra space
                        rtnValue = getnodeName(key)
                        If tmpListValue.Contains("<" & rtnValue & " ") Then tmpListValue = tmpListValue.Replace("<" & rtnValue & " ", "<" & rtnValue)
                    End If
                Else 'both an XmlDeclaration and notation can end with "?>"

                    ' In a declaration the cut stops before "?", so the closing "?>" is kept.
                    If substring.EndsWith("?") Then substring = substring.Substring(0, substring.IndexOf("?"))
                End If

                ' String.Replace removes every occurrence of the cut text in the entry.
                tmpListValue = tmpListValue.Replace(substring, "")
                topList.Items.Item(key) = tmpListValue
                Dim text As String = String.Empty

                If getnodeType(key) = "XmlDeclaration" Then
                    text = getnodeValue(key)
                Else
                    ' Tree text is the shortened XML, or the full value when shortening gives
                    ' nothing, with entities expanded and CRLF turned into spaces to keep it on
                    ' one line.
                    text = ShortenXml(getnodeValue(key), key)
                    If text = String.Empty Then text = getnodeValue(key)
                    text = ExpandGeneralEntities(text).Replace(Chr(13) & Chr(10), " ")
                End If

                ' When no tree row shows this key, the index is -1 and newNode keeps the node it
                ' already held.
                Dim rowIndex As Integer = GetTreeViewIndexForLinkedNode(key)
                If rowIndex >= 0 Then newNode = CType(xtv.Controls(rowIndex), TalteNexTreeNode)
                newNode.Text = text
                ColorSyntax(key, newNode)
                DataIsDirty = True
                Edit_DeleteAttribute.Enabled = False

                Save_Xml_File(Nothing, Nothing)
                ' The save rebuilds the node panel, so the loop's count no longer holds; only one box
                ' has the focus anyway.
                Exit For

            End If

        Next

    End Sub

    Private Sub InitializeDataGrid(ByVal isNotQuickReset As Boolean)

        ' The scroll range is the node count divided by nodes per unit, so 25,000 nodes at 100 per
        ' unit give 250. With True, nothing else is reset.
        vScroll.Maximum = totalNodeCount \ approximatelineCount
        If isNotQuickReset Then Exit Sub
        ' A full reset clears the status and message grid, zeroes validateNodeCount and leaves two
        ' blank rows.
        statusStrip1.Items("Deleted").Text = String.Empty
        errorGrid.Rows.Clear()
        validateNodeCount = 0
        errorGrid.Columns.Item(0).HeaderText = "Messages"
        errorGrid.Rows.Add(New String() {""})
        errorGrid.Rows.Add(New String() {""})

    End Sub

    ''' <summary>
    ''' Gives the 1-based number, counted over the whole file, of the selected node: the nodes of
    ''' the segments before the buffer plus its place in the buffer. With nothing selected it is 1.
    ''' </summary>
    Private Function DEChildCounter() As Long
        ' If CumNodeCount returns 1,200 for the first buffered segment and the selected node's key
        ' is 45, the result is 1,246. Negative keys count as 0.
        Dim position As Long = 1
        If bufferedSegments IsNot Nothing AndAlso bufferedSegments.Count > 0 Then
            position += CumNodeCount(bufferedSegments(0))
        End If
        If xtv IsNot Nothing AndAlso xtv.SelectedNode IsNot Nothing Then
            position += Math.Max(0, CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
        End If
        Return position
    End Function

    Private Sub ShowNodeCountInfo()

        ' The local shadows the DEChildCount field that WriteErrorFile reports, so that field is
        ' not changed here.
        Dim DEChildCount As Long = DEChildCounter()
        ' Both numbers use group separators ("N0"), for example "1,246 of 25,000 Nodes" under a
        ' culture that uses commas.
        statusStrip1.Items("Nodes").Text = String.Format("{0:N0}", DEChildCount) & " of " & String.Format("{0:N0}", totalNodeCount) & " Nodes"

    End Sub

    ''' <summary>
    ''' Writes entries from startPosition to the end of lst, one per line, and returns how many
    ''' lines it wrote. The file is overwritten, not appended.
    ''' </summary>
    Private Function WriteTempFile(ByVal source As String, ByVal startPosition As Integer, ByVal lst As ListBox) As Integer

        Dim countOfLines As Integer = 0
        Dim SwWriter As StreamWriter = Nothing
        Try
            SwWriter = New StreamWriter(source)
        Catch ex As IOException
            ' If the swap file cannot be opened, the app shuts down. Readers are closed before the
            ' swap files are deleted, because open files cannot be deleted, and 0 is returned.
            ShowMessage("Unable to write a critical swap file: " & source & ". Application is shutting down.", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            validateNavigator.CloseSourceFile()
            If _dialog IsNot Nothing Then _dialog.CloseSourceFile()
            DeleteSwapFiles()
            Application.Exit()
            Return countOfLines
        End Try

        Using sw As StreamWriter = SwWriter

            Dim value As String = String.Empty
            Dim i As Integer = 0

            i = startPosition

            For i = startPosition To lst.Items.Count - 1
                value = lst.Items(i).ToString

                ' Empty entries are still written as empty lines, so line i of the file stays
                ' entry startPosition + i. The text a\b, a line feed, then c is written as
                ' a\Bb\Nc.
                If Not String.IsNullOrEmpty(lst.Items.Item(i)) Then

                    ' Line feeds become the literal "\N" so each entry stays on one line, and a
                    ' backslash becomes "\B" so the text's own "\N" is kept. Carriage returns are
                    ' written unchanged.
                    value = value.Replace("\", "\B").Replace(Chr(10), "\N")

                End If

                sw.WriteLine(value)

                countOfLines += 1

            Next

            sw.Close()

        End Using

        Return countOfLines

    End Function

#End Region

End Class
