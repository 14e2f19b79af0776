' Strips illegal characters and illegal numeric character references from the open XML file,
' builds the XML text of one element from the node lines, moves attributes inside a start tag,
' collapses and expands branches, and jumps between an element's start and end tags across
' segments. Most of the work goes through topList, where each line holds a node's raw text
' followed by "&"-delimited fields such as "&v=", "&ets=" and "&sts=". bufferedSegments and
' currentSegment record which segments are loaded into topList, and xtv and gbx are the controls
' that show those lines. The stripping routine runs on the worker bw, reports progress in
' thousands of bytes, and swaps in its output file only after an uncancelled run that flagged
' something. Jumps to another segment write the swap files before topList is cleared and reloaded,
' and they call rollback when the load fails.
#Region "Imports"

Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml

#End Region

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Vars"
    ''' <summary>
    ''' Set True by CollapseBranch_Click and False by ExpandBranch_Click, in each case before
    ''' NavigateList redraws the view.
    ''' </summary>
    Private collapsingNode As Boolean
    ''' <summary>
    ''' While True, both attribute bump handlers return at once.
    ''' </summary>
    Private formIndexingMode As Boolean
    ''' <summary>
    ''' While True, GotoStartEndTag returns before doing anything.
    ''' </summary>
    Private indexingInProgress As Boolean
    ''' <summary>
    ''' Scroll position computed in CollapseBranch_Click: the cumulative node count before the
    ''' current segment plus the selected key, clamped to vScroll.Maximum.
    ''' </summary>
    Private oldInnerPanelTopElement As Integer
    ''' <summary>
    ''' Each bump call creates a new reader over one node's text and closes it after reading the
    ''' attribute that follows the moved one.
    ''' </summary>
    Private attReader As XmlTextReader
    ''' <summary>
    ''' Cleared before the view is redrawn at a found end tag.
    ''' </summary>
    Private controlsInserted As Boolean
    ''' <summary>
    ''' Reset to False before each NavigateList call in this code.
    ''' </summary>
    Private txtShowPanelScrolledOff As Boolean
    ''' <summary>
    ''' Created on first use in CreateFragmentFile, where it only loads the next segment from the
    ''' source file.
    ''' </summary>
    Private documentView As TreeViewEx
    Private swapMode As Integer = 2 ' nothing else sets it; GotoStartEndTag needs 2
    ''' <summary>
    ''' Receives the result of SetEndTagState when a branch collapses and is set True when one
    ''' expands.
    ''' </summary>
    Private forcedCollapse As Boolean

#End Region

#Region "StripIllegals"


    ''' <summary>
    ''' DoWork handler. It copies xmlfile to xmlfile.tmp in chunks of at most 8192 bytes. Illegal
    ''' raw characters and illegal "&amp;#...;" references are replaced with ReplaceIllegal, or
    ''' dropped when that is empty, for the first MAXTRIALERRORS finds, or for every find when
    ''' IsRegistered. Finds past that limit are copied unchanged but still counted. The .tmp file
    ''' replaces the original only when something was flagged and the run was not cancelled, and
    ''' fragmentCounter receives the count.
    ''' </summary>
    Sub StripIllegalCharsPrivate(sender As Object, e As System.ComponentModel.DoWorkEventArgs)   '2014-10-28

        'Processes the file in 8 KB byte array buffers to handle large files.
        Dim fragments As Integer = 0
        ' The output file sits beside the original and is deleted again when nothing was flagged.
        Dim newfile As String = xmlfile & ".tmp"
        Dim shift As Integer = 1 'how far to move after examining a byte.

        Try
            ' enc is tested right after this call. Any exception here ends the method before
            ' either file is opened.
            GetBOM()
        Catch
            MessageBox.Show("File has bad encoding or an encoding not supported.")
            Exit Sub
        End Try

        ' Only little-endian UTF-16 gets shift 2. In that case each two-byte unit is judged as one
        ' character and copied whole.
        If enc.EncodingName.ToLower = "unicode" Then 'utf-16 is this: Encoding.Unicode  
            shift = 2
        End If

        ' Declared outside the chunk loop, so an open tag keeps collecting across chunk
        ' boundaries. It holds the text from the last '<' onward. Inside "<![CDATA[" a new '<'
        ' does not restart it, and the buffer is cleared only when "]]>" ends the section.
        Dim strBuffer As String = String.Empty  ' capture and group control values in > or </ so they aren't stripped out
        Dim swap As String = String.Empty
        Dim replaced As Boolean = False

        Dim byteBuffer() As Byte = Nothing 'buffer to grab the original file.
        Dim outBuffer() As Byte = Nothing 'filtering buffer for new file

        ' Shrinks to the remaining byte count for the last chunk and never grows again.
        Dim bufferLen As Integer = 8192
        Dim fileLen As Long = 0
        Dim totalFileLen As Long = 0
        Dim pos As Integer = 0
        Dim byt As Integer = 0
        Dim bufferOutlen As Integer = 0
        Dim readBuffers As Integer = 0

        Dim bytesToSkip As Integer = 0
        Dim streamOut As System.IO.FileStream = Nothing
        Dim streamIn As System.IO.FileStream = Nothing

        streamIn = New FileStream(xmlfile, FileMode.Open, FileAccess.ReadWrite)
        Using FileStreamO As FileStream = streamIn
            fileLen = streamIn.Length

            streamOut = New FileStream(newfile, FileMode.Create, FileAccess.Write)
            Using FileStreamO2 As FileStream = streamOut

                ' Cancellation is checked once per chunk, so a cancelled run stops after the
                ' current chunk is written.
                While totalFileLen < fileLen AndAlso indexingCancelled = False
                    If fileLen - totalFileLen < bufferLen Then
                        bufferLen = Convert.ToInt32(fileLen - totalFileLen)
                    End If
                    If bufferLen <= 0 Then Exit While
                    ReDim byteBuffer(bufferLen - 1)
                    ' The seek is repeated for every chunk because the near-end rewind below moves
                    ' totalFileLen back. The next chunk then starts at the character that was held
                    ' back.
                    streamIn.Seek(totalFileLen, SeekOrigin.Begin)
                    streamIn.Read(byteBuffer, 0, byteBuffer.Length)
                    totalFileLen += byteBuffer.Length

                    readBuffers += 1
                    ' One report per 100 chunks, about every 800 KB, with the value in thousands
                    ' of bytes.
                    If readBuffers Mod 100 = 0 Then
                        bw.ReportProgress(CInt(totalFileLen \ 1000)) 'in KB
                    End If

                    ReDim outBuffer((bufferLen * 2) - 1) '16 bit unicode may have an extra char, though we use only enc.8 for output.
                    ' Output length and read position restart for each chunk, and the output
                    ' buffer is written whole at the end of the chunk.
                    bufferOutlen = 0
                    pos = 0
                    'a byte order mark at the start of the file is copied unchanged
                    If totalFileLen = byteBuffer.Length AndAlso byteBuffer.Length > 1 AndAlso _
                        ((byteBuffer(0) = &HFE AndAlso byteBuffer(1) = &HFF) OrElse (byteBuffer(0) = &HFF AndAlso byteBuffer(1) = &HFE)) Then
                        ' totalFileLen equals the chunk length only for a chunk read from offset
                        ' 0, so this branch runs for the first chunk alone. Setting pos to 2 keeps
                        ' the mark's bytes out of the character checks.
                        pos = 2
                        outBuffer(0) = byteBuffer(0)
                        outBuffer(1) = byteBuffer(1)
                        bufferOutlen = 2
                        ' A zero byte after FE FF is also copied unchanged.
                        If byteBuffer.Length > 2 AndAlso byteBuffer(0) = &HFE AndAlso byteBuffer(1) = &HFF AndAlso byteBuffer(2) = &H0 Then
                            outBuffer(2) = byteBuffer(2)
                            bufferOutlen = 3
                        End If
                    End If
                    ' Walks the chunk one unit at a time: one byte for UTF-8, or two bytes for
                    ' UTF-16.
                    While pos < bufferLen 'process the buffer
                        ' A UTF-16LE unit is the low byte plus the high byte times 256, so bytes
                        ' 3C 00 give &H3C. In UTF-8 mode each byte is judged alone, and bytes
                        ' 128–255 fall inside a legal range, so multibyte sequences pass through
                        ' unchanged.
                        byt = If(shift = 1, byteBuffer(pos), byteBuffer(pos) + byteBuffer(pos + 1) * 256)
                        'build string buffer of the current tag
                        If byt = &H3C Then
                            ' A '<' starts a new tag buffer unless a CDATA section is open.
                            If strBuffer.StartsWith("<![CDATA[") = False Then
                                If shift = 1 Then
                                    strBuffer = System.Text.Encoding.UTF8.GetString(byteBuffer, pos, 1)
                                Else
                                    strBuffer = System.Text.Encoding.Unicode.GetString(byteBuffer, pos, 2)
                                End If
                            End If
                        Else
                            ' Other characters are collected only while a tag buffer is open.
                            If strBuffer <> String.Empty Then
                                If shift = 1 Then
                                    strBuffer &= System.Text.Encoding.UTF8.GetString(byteBuffer, pos, 1)
                                Else
                                    strBuffer &= System.Text.Encoding.Unicode.GetString(byteBuffer, pos, 2)
                                End If

                                If strBuffer.StartsWith("<![CDATA[") AndAlso strBuffer.EndsWith("]]>") Then
                                    strBuffer = String.Empty
                                End If
                            End If
                        End If

                        'here we go:
                        bytesToSkip = IsCharIllegal(byt)
                        ' Only legal units get the reference check, and only for '&' (&H26) or '<'
                        ' (&H3C). For a '<', IsCharErr finds no "&#" prefix and returns 0.
                        If bytesToSkip = 0 Then
                            If byt = &H26 OrElse byt = &H3C Then
                                'too close to the buffer end: read again from this position.
                                If totalFileLen < fileLen AndAlso (byteBuffer.Length - pos) < (10 * shift) Then
                                    ' Fewer than 10 units remain while more of the file is left,
                                    ' so the reference might be cut off. totalFileLen moves back
                                    ' to this unit, and output stops before it. For example, a '&'
                                    ' at pos 8188 of an 8192-byte UTF-8 chunk rewinds 4 bytes, and
                                    ' the next chunk begins at that '&'.
                                    totalFileLen = totalFileLen - (byteBuffer.Length - pos)
                                    Exit While
                                End If
                                ' Returns the reference's length in characters, or 0 when it is
                                ' legal or not a numeric reference.
                                bytesToSkip = IsCharErr(byteBuffer, pos, shift, strBuffer)
                            End If
                        End If
                        If bytesToSkip > 0 Then
                            ' Both flags count every find, including those past the limit, so
                            ' fragmentCounter holds the full total.
                            replaced = True
                            fragments += 1
                            If IsRegistered OrElse fragments <= MAXTRIALERRORS Then
                                If ReplaceIllegal <> String.Empty Then
                                    Dim ca() As Char
                                    ca = ReplaceIllegal.ToCharArray
                                    For Each c As Char In ca
                                        ' Each replacement character is stored as one byte. With
                                        ' shift 2, the skipped high byte stays 0 from the ReDim,
                                        ' which gives a little-endian unit. CByte accepts only
                                        ' codes 0–255.
                                        outBuffer(bufferOutlen) = CByte(AscW(c))
                                        bufferOutlen += shift
                                    Next
                                End If
                                ' Together with the advance below, pos moves bytesToSkip*shift
                                ' bytes in all. For example, "&#1;" skips 4 bytes in UTF-8 and 8
                                ' in UTF-16.
                                pos += (bytesToSkip * shift) - shift
                            Else
                                ' Past the limit, only the current unit is copied. The rest of a
                                ' reference is then copied by the following passes as ordinary
                                ' units.
                                outBuffer(bufferOutlen) = byteBuffer(pos)
                                If shift = 2 Then outBuffer(bufferOutlen + 1) = byteBuffer(pos + 1)
                                bufferOutlen += shift
                            End If
                        Else
                            outBuffer(bufferOutlen) = byteBuffer(pos)
                            If shift = 2 Then outBuffer(bufferOutlen + 1) = byteBuffer(pos + 1)
                            bufferOutlen += shift
                        End If
                        pos += shift
                    End While
                    ' Writes only the filled part of this chunk's output, which excludes any
                    ' held-back tail.
                    streamOut.Write(outBuffer, 0, bufferOutlen)
                End While

            End Using 'auto disposes and closes file.
            streamOut.Close()
            streamOut.Dispose()
        End Using
        streamIn.Close()
        streamIn.Dispose()

        ' Final progress report, at the full byte count that was read.
        bw.ReportProgress(CInt(totalFileLen \ 1000)) '100% in KB
        If replaced = True AndAlso indexingCancelled = False Then
            ' A cancelled run or an unflagged file leaves the original untouched and deletes the
            ' .tmp file instead.
            If System.IO.File.Exists(xmlfile) = True Then
                System.IO.File.Delete(xmlfile)
            End If
            Thread.Sleep(500)
            System.IO.File.Move(newfile, xmlfile)
        Else
            If System.IO.File.Exists(newfile) = True Then
                System.IO.File.Delete(newfile)
            End If
        End If
        ' Set even when nothing was replaced, so a clean run leaves it at 0.
        fragmentCounter = fragments 'A non-stopping error counter.

    End Sub
    ''' <summary>
    ''' Returns 0 for a value inside the listed allowed ranges and 1 otherwise. For example, 0 or 11
    ''' returns 1, while 9, 10 or 65 returns 0. Callers multiply the result by shift to get bytes.
    ''' </summary>
    Private Function IsCharIllegal(ByVal chr As Integer) As Integer
        'tab, line feed, carriage return and the printable ranges are legal
        If chr = 9 OrElse chr = 10 OrElse chr = 13 _
    OrElse (chr >= 32 AndAlso chr <= 55295) _
    OrElse (chr >= 57344 AndAlso chr <= 65533) _
    OrElse (chr >= 10000 AndAlso chr <= 1114111) Then
            Return 0 'char is legal, send it unchanged.
        End If

        ' Callers pass a byte, or for UTF-16 a whole two-byte unit. The result is the count of
        ' characters to skip.
        Return 1

    End Function
    ''' <summary>
    ''' Returns False when the byte at pos is not '&lt;'. Otherwise it checks the unit after it:
    ''' '!', '/', '?' or an ASCII letter reach legal = False and return False, and any other byte
    ''' jumps to IllegalXml and returns True. So "&lt;a" gives False and "&lt;1" gives True.
    ''' qbytes(pos + shift) must exist.
    ''' </summary>
    Private Function IsAnXmlChar(ByVal qbytes() As Byte, ByVal pos As Integer, ByVal shift As Integer) As Boolean
        'A limited worker function intended only for human readable text xml files,
        'especially tag language marker characters > <. 
        'This might not stand well as an official test of legality of xml char.
        Dim legal As Boolean = True
        If qbytes(pos) <> &H3C Then Return False
        Dim bt As Byte = qbytes(pos + shift)
        Select Case bt
            Case &H21 '!
            Case &H2F ' /
            Case &H3F ' ?
            Case Else 'A to Z and a to z
                If (bt >= &H41 AndAlso bt <= &H5A) OrElse (bt >= &H61 AndAlso bt <= &H7A) Then
                Else
                    GoTo IllegalXml
                End If
        End Select
        legal = False
IllegalXml:
        Return legal
    End Function
    ''' <summary>
    ''' Decodes up to 10 characters from pos and looks for a numeric reference: "&amp;#x" plus hex
    ''' digits, or "&amp;#" plus decimal digits, ending at the first ';' in that window. It returns
    ''' the reference's character count when the code point is outside the allowed set, and 0 in
    ''' every other case, including no ';' within the window and any caught format or index error.
    ''' </summary>
    Private Function IsCharErr(ByVal byteBuf() As Byte, ByVal pos As Integer, ByVal shift As Integer, ByVal strBuf As String) As Integer
        Dim fix As String = String.Empty
        Dim temp As String = String.Empty
        Dim fixInt As Integer = 0
        Dim illegalCharSize As Integer = 0
        ' Clamped at the end of the buffer, so the window may be shorter than 10 characters near
        ' the end.
        Dim maxLen As Integer = 10 * shift
        If byteBuf.Length - pos < maxLen Then maxLen = byteBuf.Length - pos

        Try
            'Decide encoding of byteBuffer incoming
            If shift = 1 Then
                fix = System.Text.Encoding.UTF8.GetString(byteBuf, pos, maxLen)
            Else
                fix = System.Text.Encoding.Unicode.GetString(byteBuf, pos, maxLen)
            End If

            If fix.StartsWith("&#x") AndAlso fix.Contains(";") Then
                ' Takes the text between the first 'x' and the next ';'. For example, "&#xB;ab"
                ' gives "B".
                temp = fix.Substring(fix.IndexOf("x") + 1)
                temp = temp.Substring(0, temp.IndexOf(";"))
            ElseIf fix.StartsWith("&#") AndAlso fix.Contains(";") Then
                temp = fix.Substring(fix.IndexOf("#") + 1)
                temp = temp.Substring(0, temp.IndexOf(";"))
            End If

            If temp <> String.Empty Then
                If fix.StartsWith("&#x") Then
                    ' Non-hex text throws FormatException, which is caught, so the result is 0.
                    fixInt = Convert.ToInt32(temp, 16)
                ElseIf fix.StartsWith("&#") Then
                    ' When TryParse fails, fixInt stays 0, and 0 is outside the allowed set. So
                    ' "&#ab;" is judged illegal and returns 5.
                    Int32.TryParse(temp, fixInt)
                End If
                If Not (fixInt = 9 OrElse fixInt = 10 OrElse fixInt = 13 _
                    OrElse (fixInt >= 32 AndAlso fixInt <= 55295) _
                    OrElse (fixInt >= 57344 AndAlso fixInt <= 65533) _
                    OrElse (fixInt >= &H10000 AndAlso fixInt <= 1114111)) Then ' was 10000, which let surrogates (&#xD800;) pass
                    ' The size is counted in characters up to and including ';'; the caller
                    ' multiplies it by shift. For example, "&#x1;" gives 5, while "&#65;" is legal
                    ' and gives 0.
                    illegalCharSize = fix.Substring(0, fix.IndexOf(";") + 1).Length
                End If
            End If
        Catch ex As System.FormatException
        Catch ex As System.IndexOutOfRangeException
        End Try
        Return illegalCharSize   '0 when no illegal character reference was found.

    End Function

#End Region


#Region "Indexing by Tags"

    ''' <summary>
    ''' The argument is a topList index, not a segment number. The function concatenates the raw XML
    ''' of every line from that start line through its matching line and returns the result. When
    ''' the match is past the end of topList, the next segment is loaded into a scratch list and
    ''' searched. It returns an empty string when that load yields nothing or no match is found.
    ''' </summary>
    Private Function CreateFragmentFile(ByVal segment As Integer) As String

        errorTrace = "CreateFragment. "
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim topSwap As String = String.Empty

        Dim sb As New StringBuilder

        ' The start line's count. Its "&v=n&" form later identifies the closing line in the
        ' scratch list.
        Dim firstIndex As Integer = getNodeCount(segment)
        'figure out how many lines we have to save to the current fragment
        j = If(NodeHasEndTag(segment), congenitor(getNodeCount(segment), segment), segment)

        'in one file? / prior segment in view?
        If j < topList.Items.Count Then
            i = segment

            For i = segment To j 'write this many
                topSwap = topList.Items(i).ToString
                If String.IsNullOrEmpty(topSwap) = False Then 'bug catcher
                    ' Only the text before "&v=" is XML. The rest of the line holds bookkeeping
                    ' fields.
                    topSwap = topSwap.Substring(0, topSwap.IndexOf("&v="))
                    sb.Append(topSwap)
                End If
            Next

        Else
            'some lines are included in next seg/file
            'get the current segment plus the remaining number of lines 
            ' to complete the block of lines with the virtual line number
            Dim tmpList As New ListBox 'work area
            i = segment
            While i < topList.Items.Count
                tmpList.Items.Add(topList.Items(i))
                i += 1
            End While
            ' Keeps a slot for the loaded lines. It is removed only after a source load that
            ' returned bytes.
            tmpList.Items.Add("xx") 'placeholder, removed once lines are loaded
            Dim current As Integer = tmpList.Items.Count - 1
            'get the next segment and read the first item. 
            Dim nextSeg As Integer = bufferedSegments(bufferedSegments.Count - 1) + 1
            ' Column 0 holds the segment's swap data. When it is empty, the segment is read from
            ' the source file using the positions in columns 1 to 3.
            Dim result As String = storage(nextSeg, 0)
            Dim nextTopLine As String = String.Empty 'file's first line
            Dim byteCount As Integer = 0

            If String.IsNullOrEmpty(result) = True Then
                Dim dummy As Long = 0
                Dim startIndex As Long = Convert.ToInt64(storage(nextSeg, 1))
                If nextSeg < segmentCount Then
                    ' The end position is the next segment's start, or the segment's own start
                    ' when this is the last segment.
                    dummy = Convert.ToInt64(storage(nextSeg + 1, 1))
                Else
                    dummy = startIndex
                End If
                Dim byteStart As Integer = Convert.ToInt32(storage(nextSeg, 2))
                Dim byteEnd As Integer = Convert.ToInt32(storage(nextSeg, 3))
                If nextSeg = 0 AndAlso nextSeg < segmentCount AndAlso enc Is System.Text.Encoding.Unicode Then
                    'a micro patch for a missed byte with UTF-16 observed on one file.
                    dummy += 1 'moves the byte gap.
                End If

                errorTrace = "CreateFragment "
                If documentView Is Nothing Then documentView = New TreeViewEx
                Using FileStreamT As FileStream = New FileStream(xmlfile, FileMode.Open, FileAccess.Read)
                    ' Appends the segment's lines to tmpList and returns the byte count. A result
                    ' of 0 means nothing was loaded.
                    byteCount = documentView.LoadBufferFromSource(enc, FileStreamT, tmpList, startIndex, dummy, byteStart, byteEnd)
                    FileStreamT.Close()
                    FileStreamT.Dispose()
                End Using

                If byteCount > 0 Then
                    tmpList.Items.RemoveAt(current)
                End If
            Else
                byteCount = ReloadSegmentSwapFile(result, tmpList) 'next segment from its swap data
            End If

            If byteCount = 0 Then
                Return String.Empty
            End If

            ' tmpList begins with the original start line, so the search restarts at 0.
            segment = 0
            i = segment
            Dim vv As String = "&v=" & firstIndex.ToString & "&"

            ' A line marked "&v=0&" also ends the search.
            Dim quad As String = "&v=" & "0" & "&"
            Dim finis As Integer = 0
            For finis = i + 1 To tmpList.Items.Count - 1
                If tmpList.Items(finis).ToString.Contains(vv) OrElse tmpList.Items(finis).ToString.Contains(quad) Then
                    Exit For
                End If
            Next
            'we hunt and stop at first member of the fragment
            j = finis

            ' When nothing matched, the For loop leaves finis at the list count, and this check
            ' returns an empty string.
            If j >= tmpList.Items.Count Then Return String.Empty
            i = segment
            While i <= j
                topSwap = tmpList.Items(i).ToString
                If String.IsNullOrEmpty(topSwap) = False Then 'bug catcher
                    topSwap = topSwap.Substring(0, topSwap.IndexOf("&v="))
                    sb.Append(topSwap)
                End If
                i += 1
            End While
        End If

        Return sb.ToString

    End Function
    
#End Region

#Region "Editing nodes"

    ''' <summary>
    ''' Refuses any node that is not an element, and the document element while the last segment is
    ''' current. Otherwise it asks for a file name in the recent directory and passes the chosen
    ''' path to CreateFragmentFile. Answering No to the replace prompt keeps the existing file but
    ''' still passes the path on.
    ''' </summary>
    Private Sub SaveFragment_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If getnodeType(DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey) <> "Element" OrElse _
            (currentSegment = segmentCount AndAlso DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey = docElemTreeNode.linkedXmlKey) Then
            ShowMessage("Not allowed with this node", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Exit Sub
        End If
        Dim filepath As String = String.Empty

        ' An unset directory or the Recent folder is replaced by GetTalteNexDirectory, with Recent
        ' used only when that is empty.
        If String.IsNullOrEmpty(recentDirectory) OrElse recentDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Recent) Then
            recentDirectory = GetMRU()
            If String.IsNullOrEmpty(recentDirectory) Then recentDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Recent)
        End If
        If String.IsNullOrEmpty(recentDirectory) OrElse recentDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Recent) Then
            recentDirectory = GetMRU()
            If String.IsNullOrEmpty(recentDirectory) Then recentDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Recent)
        End If

        ' CheckFileExists = False allows a new name, and RestoreDirectory puts the current
        ' directory back after the dialog closes.
        Dim dlg As New SaveFileDialog
        dlg.InitialDirectory = recentDirectory
        dlg.Filter = "xml files (*.xml)|*.xml|All files (*.*)|*.*"
        dlg.RestoreDirectory = True
        dlg.CheckFileExists = False

        If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Try
                If System.IO.File.Exists(dlg.FileName) Then
                    If MessageBox.Show("File exists. OK to replace? (No Appends)", "XMLaxX", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        System.IO.File.Delete(dlg.FileName)
                    End If
                End If
                filepath = dlg.FileName
                CreateFragmentFile(filepath)
            Catch ex As UnauthorizedAccessException
                ShowMessage(ex.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Catch ex As IO.IOException
                ShowMessage(ex.Message, messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Returns the index of the focused control in gbx, or -1 when none has focus.
    ''' </summary>
    Private Function getAttNodeIndex() As Integer
        Dim focusedIndex As Integer = -1
        For i As Integer = 0 To gbx.Controls.Count - 1
            If gbx.Controls(i).Focused Then
                focusedIndex = i
                Exit For
            End If
        Next
        Return focusedIndex
    End Function

    ''' <summary>
    ''' Reorders the attribute editors in gbx. In the node's start tag, the attribute named by the
    ''' editor two places after the focused control is taken out and put back after the attribute
    ''' that follows it. The changed text is then written into the node's topList line and into the
    ''' selected tree control, the detail panel is rebuilt, focus is restored, and the data is
    ''' marked dirty.
    ''' </summary>
    Private Sub BumpNodeLeft(ByVal sender As Object, ByVal e As System.EventArgs)
        If formIndexingMode = True Then Exit Sub
        If Not sender Is Nothing Then errorTrace = sender.ToString()

        Dim localNodeIndex As Integer = getAttNodeIndex()
        If localNodeIndex > 0 Then

            ' Fewer than 7 controls leaves nothing to swap, so it beeps.
            If gbx.Controls.Count < 7 Then
                Media.SystemSounds.Beep.Play()
                Exit Sub
            End If


            ' The focused control is too near the end for a later attribute to exist.
            If localNodeIndex > gbx.Controls.Count - 5 Then Exit Sub
            ' The text editor, tagged "TEXT", is not an attribute and is not moved.
            If gbx.Controls(localNodeIndex).Tag.ToString.ToUpper = "TEXT" Then Exit Sub
            gbx.Controls.SetChildIndex(gbx.Controls(localNodeIndex - 1), localNodeIndex + 2)
            gbx.Controls.SetChildIndex(gbx.Controls(localNodeIndex - 1), localNodeIndex + 2)

            ' gbx.Tag holds the node's index in topList.
            Dim ndIndex As Integer = CInt(gbx.Tag)
            Dim strNode As String = getnodeValue(ndIndex)

            If strNode.Contains("?xml ") Then
                ShowMessage("Cannot bump XmlDeclaration attributes", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Exit Sub
            End If

            Dim attStr As String = String.Empty
            Dim quote As String = Form1.quoteChr
            Dim ctrl As RichTextBox = DirectCast(gbx.Controls(localNodeIndex + 2), RichTextBox)
            Dim ctrlTag As String = ctrl.Tag.ToString()
            ' The attribute name is whatever follows ':' in the editor's Tag.
            Dim attNameTest As String = ctrlTag.Substring(ctrlTag.IndexOf(":") + 1)

            ' The node text is parsed as an element fragment. With namespaces off, prefixed names
            ' compare exactly as written.
            attReader = New XmlTextReader(strNode, XmlNodeType.Element, Nothing)
            attReader.Namespaces = False
            Try
                attReader.Read()
                While attReader.MoveToNextAttribute()
                    If attReader.Name = attNameTest Then

                        Dim qChar As Char = attReader.QuoteChar
                        Dim sQ As String = qChar.ToString
                        ' The attribute is rebuilt as written in the source, using the reader's
                        ' quote character and ContractEntities on the value, so that Replace can
                        ' find it. For example, a with value 1 becomes a="1".
                        attStr = attNameTest + "=" + attReader.QuoteChar + Form1.ContractEntities(attReader.Value) + attReader.QuoteChar
                        Exit While
                    End If
                End While
            Catch ex As XmlException
            End Try

            ' Leaves the attribute list between the first space and the first '>'. For example, <e
            ' a="1" b="2"> becomes a="1" b="2".
            strNode = strNode.Substring(strNode.IndexOf(" ") + 1)
            strNode = strNode.Substring(0, strNode.IndexOf(">"))

            'Don't get extraneous space before! Must have
            If strNode.IndexOf(attStr + " ") > 0 Then attStr = attStr + " "
            'We might have orphan spaces before the atts. Check node source for display errors.
            Dim changed As String = strNode.Replace(attStr, "").TrimStart

            ' The reader is still on the matched attribute, so this moves to the one after it. The
            ' moved attribute is inserted after that neighbor. For example, moving a in a="1"
            ' b="2" c="3" gives b="2" a="1" c="3".
            attReader.MoveToNextAttribute() 'move to 1 later than the one stricken
            Dim rightAddy As String = attReader.Name + "=" + attReader.QuoteChar + Form1.ContractEntities(attReader.Value) + attReader.QuoteChar
            attReader.Close()
            'Reposition diaplaced attribute to end of next col 1 attribute.
            changed = (changed.Replace(rightAddy, rightAddy + " " + attStr)).Trim

            ' The old attribute list is replaced inside the full topList line, which keeps its "&"
            ' fields.
            Dim listStr As String = topList.Items(ndIndex).ToString 'extras removed with strip
            listStr = listStr.Replace(strNode, changed)
            topList.Items(ndIndex) = listStr
            ' The selected tree node is a RichTextBox, and its text is replaced with the shortened
            ' XML.
            Dim rtb As RichTextBox = xtv.SelectedNode
            attStr = listStr.Substring(0, listStr.IndexOf("&v=")).Trim

            ' When ShortenXml returns an empty string, the full line text before "&v=" is used
            ' instead.
            attStr = ShortenXml(attStr, ndIndex)
            If attStr = String.Empty Then
                attStr = listStr.Substring(0, listStr.IndexOf("&v=")).Trim
            End If

            rtb.Text = attStr

            ShowNodeDetail(Nothing, Nothing)
            ' ShowNodeDetail rebuilds the editors, and focus then goes to the index where the
            ' moved editor now sits.
            gbx.Controls(localNodeIndex + 2).Focus() 'Note- control index difference
            DataIsDirty = True
            ColorSyntax(ndIndex, rtb)
        End If
    End Sub

    ''' <summary>
    ''' Works like BumpNodeLeft, except the attribute read and moved is the one named by the focused
    ''' editor itself. The focused editor and the control before it are moved two places earlier,
    ''' and focus follows them. For example, focusing b in a="1" b="2" c="3" gives a="1" c="3"
    ''' b="2".
    ''' </summary>
    Private Sub BumpNodeRight(ByVal sender As Object, ByVal e As System.EventArgs)
        If formIndexingMode = True Then Exit Sub
        If Not sender Is Nothing Then errorTrace = sender.ToString()
        Dim localNodeIndex As Integer = getAttNodeIndex()

        If localNodeIndex > 0 Then
            If gbx.Controls.Count < 7 Then
                Media.SystemSounds.Beep.Play()
                Exit Sub
            End If

            Dim i As Integer

            For i = 0 To gbx.Controls.Count - 1
                If gbx.Controls(i).Focused Then
                    localNodeIndex = i
                    Exit For
                End If
            Next

            ' Below index 3 there is no earlier editor pair to swap with.
            If localNodeIndex < 3 Then Exit Sub
            If gbx.Controls(localNodeIndex).Tag.ToString.ToUpper = "TEXT" Then Exit Sub

            gbx.Controls.SetChildIndex(gbx.Controls(localNodeIndex - 1), localNodeIndex - 3)
            gbx.Controls.SetChildIndex(gbx.Controls(localNodeIndex), localNodeIndex - 2)

            Dim ndIndex As Integer = CInt(gbx.Tag)
            Dim strNode As String = getnodeValue(ndIndex)

            If strNode.Contains("?xml ") Then
                ShowMessage("Cannot bump XmlDeclaration attributes", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Exit Sub
            End If


            Dim attStr As String = String.Empty
            Dim quote As String = Form1.quoteChr
            Dim ctrl As RichTextBox = DirectCast(gbx.Controls(localNodeIndex), RichTextBox)
            Dim ctrlTag As String = ctrl.Tag.ToString()
            Dim attNameTest As String = ctrlTag.Substring(ctrlTag.IndexOf(":") + 1)

            attReader = New XmlTextReader(strNode, XmlNodeType.Element, Nothing)
            attReader.Namespaces = False
            Try

                attReader.Read()
                While attReader.MoveToNextAttribute()

                    ' The first attribute whose name matches the editor's Tag is the one moved.
                    If attReader.Name = attNameTest Then
                        Dim qChar As Char = attReader.QuoteChar
                        Dim sQ As String = qChar.ToString
                        attStr = attNameTest + "=" + attReader.QuoteChar + Form1.ContractEntities(attReader.Value) + attReader.QuoteChar
                        Exit While
                    End If
                End While
            Catch ex As XmlException
            End Try
            strNode = strNode.Substring(strNode.IndexOf(" ") + 1)
            If strNode.IndexOf("/>") > 0 Then
                strNode = strNode.Substring(0, strNode.IndexOf(">"))
            Else
                strNode = strNode.Substring(0, strNode.IndexOf(">"))
            End If
            ' A trailing space is kept only when the attribute is not first in the list, so
            ' removing it leaves single spacing.
            If strNode.IndexOf(attStr + " ") > 0 Then attStr = attStr + " "

            'Don't get extraneous space before! Must have
            Dim changed As String = strNode.Replace(attStr, "").TrimStart

            attReader.MoveToNextAttribute() 'move to 1 later than the one stricken
            Dim rightAddy As String = attReader.Name + "=" + attReader.QuoteChar + Form1.ContractEntities(attReader.Value) + attReader.QuoteChar
            attReader.Close()
            'Reposition diaplaced attribute to end of next col 1 attribute.
            If attStr.EndsWith(" ") Then
                changed = (changed.Replace(rightAddy, rightAddy + " " + attStr.TrimEnd)).Trim
            Else
                changed = (changed.Replace(rightAddy, rightAddy + " " + attStr)).Trim
            End If
            Dim listStr As String = topList.Items(ndIndex).ToString 'extras removed with strip

            listStr = listStr.Replace(strNode, changed)
            topList.Items(ndIndex) = listStr
            Dim rtb As RichTextBox = xtv.SelectedNode
            attStr = listStr.Substring(0, listStr.IndexOf("&v=")).Trim
            attStr = ShortenXml(attStr, ndIndex)
            If attStr = String.Empty Then
                attStr = listStr.Substring(0, listStr.IndexOf("&v=")).Trim
            End If
            rtb.Text = attStr

            ShowNodeDetail(Nothing, Nothing)
            gbx.Controls(localNodeIndex - 2).Focus()
            DataIsDirty = True
            ColorSyntax(ndIndex, rtb)
        End If
    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' When the tree has controls and a node with a key of 0 or more is selected, it calls Delete
    ''' with that key. Otherwise it only resets the cursor.
    ''' </summary>
    Private Sub SaveFileMenuItemClick(sender As [Object], e As EventArgs)

        If sender IsNot Nothing Then
            Form1.errorTrace = sender.ToString()
        End If

        Dim tv As TreeViewEx = Me.xtv

        If tv.Controls.Count > 0 AndAlso tv.SelectedNode IsNot Nothing AndAlso DirectCast(tv.SelectedNode, TalteNexTreeNode).linkedXmlKey >= 0 Then
            Delete(False, True, DirectCast(tv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
        End If


        Me.Cursor = Cursors.Default
    End Sub

    ' Tag-index export is out of the build: no menu item or code calls these two handlers, and
    ' GetTagIndexList and ExportAsIndex exist nowhere in the project.
#If False Then
    Private Sub SaveIndexFileMenuItem1Click(sender As [Object], e As System.EventArgs)
        If sender IsNot Nothing Then
            Form1.errorTrace = sender.ToString()
        End If
        GetTagIndexList(Nothing, Nothing)
    End Sub

    Private Sub ExportAsIndexFileFromTreeMenuItem(sender As [Object], e As System.EventArgs)
        If sender IsNot Nothing Then
            Form1.errorTrace = sender.ToString()
        End If
        ExportAsIndex(Nothing, Nothing)
    End Sub
#End If

#End Region

#Region "Expand/Collapse Branches and Nodes"

    ''' <summary>
    ''' Marks the selected element and its end tag collapsed, then redraws the view from the element
    ''' with collapsedKey set for the duration of NavigateList. Afterwards it reselects the element,
    ''' rebuilds the detail panel, and moves the scrollbar to the element's overall position.
    ''' </summary>
    Private Sub CollapseBranch_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'special case of operation. Simplified and customized.
        ' Main difference SelectNode does not use and reset the cache which NullNode does 
        If sender IsNot Nothing Then
            Form1.errorTrace = sender.ToString()
        End If
        ' An empty tree means no node can be selected.
        If xtv.Controls.Count = 0 Then Exit Sub
        Dim key As Integer = DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        If getnodeType(key) <> "Element" OrElse NodeHasEndTag(key) = False Then
            Exit Sub
        End If
        ' The document element in the first segment cannot be collapsed, so it beeps.
        If key = docElemTreeNode.linkedXmlKey AndAlso currentSegment = 0 Then
            Console.Beep()
            Exit Sub
        End If
        ' An already collapsed element is left as it is.
        If ExpandedState(key) = False Then Exit Sub

        Me.Cursor = Cursors.WaitCursor

        SetExpandedState(key, False)
        collapsedKey = key
        collapsingNode = True
        forcedCollapse = False
        forcedCollapse = SetEndTagState(key, False)
        txtShowPanelScrolledOff = False

        NavigateList(1, Keys.PageDown, key)
        collapsedKey = -1
        ' When the element is no longer among the controls, the first control is selected instead.
        Dim j As Integer = GetTreeViewIndexForLinkedNode(key)
        If j >= 0 And j < xtv.Controls.Count Then
            xtv.SelectedNode = DirectCast(xtv.Controls(j), RichTextBox)
        Else
            xtv.SelectedNode = DirectCast(xtv.Controls(0), RichTextBox)
        End If
        ShowNodeDetail(Nothing, Nothing)
        ' Overall position equals the nodes in earlier segments plus the key. For example, 5000 +
        ' 12 gives 5012, clamped to the scrollbar maximum.
        oldInnerPanelTopElement = CInt(CumNodeCount(currentSegment)) + If(xtv.SelectedNode Is Nothing, 0, DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
        If oldInnerPanelTopElement > vScroll.Maximum Then
            oldInnerPanelTopElement = vScroll.Maximum
        End If
        vScroll.Value = oldInnerPanelTopElement
        ShowNodeCountInfo()

        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Expands the selected element and every collapsed element beneath it to full depth, then
    ''' redraws from the node that was at the top, so the view does not jump. Non-elements and
    ''' elements without end tags are ignored.
    ''' </summary>
    Private Sub ExpandBranch_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'special case of operation. Simplified and customized.
        ' Main difference SelectNode does not use and reset the cache which NullNode does 
        If sender IsNot Nothing Then
            Form1.errorTrace = sender.ToString()
        End If
        If xtv.Controls.Count = 0 Then Exit Sub
        Dim key As Integer = DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        If getnodeType(key) <> "Element" OrElse NodeHasEndTag(key) = False Then
            Exit Sub
        End If
        If key = docElemTreeNode.linkedXmlKey AndAlso currentSegment = 0 Then
            Console.Beep()
            Exit Sub
        End If
        Me.Cursor = Cursors.WaitCursor
        ' Remembered before the states change, so NavigateList can redraw from the same top node.
        Dim firstControlNodeKey As Integer = DirectCast(xtv.TopNode, TalteNexTreeNode).linkedXmlKey


        SetExpandedState(key, True)
        ' Full depth: the collapsed elements below the node are expanded too.
        Dim branchLevel As Integer = getNodeCount(key)
        ' Walks the lines after the key while their count is greater than the element's own or
        ' negative. For example, with a level of 3, lines at 4, 5 and -1 are visited, and the walk
        ' stops at the next line whose count is 3 or less.
        Dim below As Integer = key + 1
        While below < topList.Items.Count AndAlso (getNodeCount(below) > branchLevel OrElse getNodeCount(below) < 0)
            If getnodeType(below) = "Element" AndAlso Not ExpandedState(below) Then
                SetExpandedState(below, True)
                SetEndTagState(below, True)
            End If
            below += 1
        End While

        ' The element's end tag is marked expanded within the current segment.
        SetEndTagStateAt(key, getNodeCount(key), True, currentSegment)
        forcedCollapse = True
        collapsingNode = False

        collapsedKey = -1
        txtShowPanelScrolledOff = False
        NavigateList(1, Keys.PageDown, firstControlNodeKey)
        Dim j As Integer = GetTreeViewIndexForLinkedNode(key)

        If j >= 0 Then
            xtv.SelectedNode = DirectCast(xtv.Controls(j), RichTextBox)
        Else
            xtv.SelectedNode = DirectCast(xtv.Controls(0), RichTextBox)
        End If
        ShowNodeDetail(Nothing, Nothing)
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Shows the options dialog modally. Its settings are handled by the dialog itself.
    ''' </summary>
    Private Sub SetOptionsMenuItemClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Set up for raising form
        If sender IsNot Nothing Then
            Form1.errorTrace = sender.ToString()
        End If
        Dim optionsDlg As New Options
        optionsDlg.ShowDialog()

    End Sub

#End Region

#Region "Index Menu Item"
    ''' <summary>
    ''' Runs the jump and handles any exception. If the starting segment can still be made current,
    ''' a short timed message is shown. Otherwise the error is written to the error file, the report
    ''' dialog is shown, and the swap files are written.
    ''' </summary>
    Private Sub GotoStartEndTag(ByVal sender As Object, ByVal e As System.EventArgs)
        If sender IsNot Nothing Then
            Form1.errorTrace = sender.ToString()
        End If
        If indexingInProgress = True Then Exit Sub
        If swapMode <> 2 Then Exit Sub
        Me.Cursor = Cursors.WaitCursor

        ' Saved first, because the jump changes currentSegment before it can fail.
        Dim currsegment As Integer = currentSegment
        Try
            GotoStartEndTagPrivate()

        Catch ex As Exception
            If EnsureSegmentLoaded(currsegment) Then
                ShowTimedMessage("GotoStartEndTag.")
            Else
                WriteErrorFile(New System.Exception("GotoStartEndTag :" & ex.Message))
                Dim err As New ErrorReport
                err.ShowDialog()
                Me.Cursor = Cursors.Default
                WriteSegmentSwapFiles(1, topList)
            End If
        End Try
        ' The wait cursor set above was left on after a jump that succeeded.
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The segment holding the end tag of the element at key: the buffered segment when that end
    ''' tag is in topList, otherwise the segment recorded in the element's "&amp;ets=" field, or -1.
    ''' </summary>
    Private Function GetEndTagSegment(ByVal key As Integer) As Integer
        ' congenitor gives the expected end line. It counts only when that line is in topList and
        ' is an EndElement with the same name.
        Dim endIndex As Integer = congenitor(getNodeCount(key), key)
        If endIndex < topList.Items.Count AndAlso getnodeType(endIndex) = "EndElement" AndAlso getnodeName(endIndex) = getnodeName(key) Then
            Return GetSegment(endIndex)
        End If
        Return getBufferIndexOf_collapsedParentKey(key)
    End Function

    ''' <summary>
    ''' From a start tag: finds the segment holding the end tag, either buffered, from "&amp;ets=",
    ''' or by FindEndTagSegment. If that segment is not buffered, it swaps everything out and loads
    ''' it alone, records the start segment on the end line as "sts=", then redraws and highlights.
    ''' From an end tag, it does the reverse using "&amp;sts=" and findprecedingrealnode. If no
    ''' match is found, it throws IndexOutOfRangeException for the caller to handle.
    ''' </summary>
    Private Sub GotoStartEndTagPrivate()
        Dim key As Integer = DirectCast(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        If key < 0 OrElse key > topList.Items.Count Then Exit Sub
        ' Collapsed nodes are not used as jump sources.
        If ExpandedState(key) = False Then Exit Sub

        Dim loadedCount As Integer = 0
        Dim startSegment As Integer = currentSegment
        ' A copy of the buffered segment list, which rollback uses to restore the view.
        Dim savedSegments(bufferedSegments.Count - 1) As Integer
        bufferedSegments.CopyTo(savedSegments)
        Dim nodeType As String = getnodeType(key)
        Dim nodeName As String = getnodeName(key)
        Dim listLine As String = String.Empty
        ' The node's count. The partner tag on the other side is matched by this same value.
        Dim listIndex As Integer = getNodeCount(key)
        Dim targetSegment As Integer = -1

        If nodeType = "Element" Then
            If NodeHasEndTag(key) = False Then Exit Sub
            targetSegment = GetEndTagSegment(key)
            If targetSegment = -1 Then
                targetSegment = FindEndTagSegment(nodeName, GetSegment(key))
            End If
            If targetSegment = -1 Then
                ShowMessage("Not available.", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Exit Sub
            End If
            listLine = topList.Items(key).ToString
            If Not listLine.Contains("&ets=") Then
                ' The appended text has no leading '&'. The "&ets=" check above matches it only
                ' when the line already ends with '&', for example "...&ets=3&".
                listLine = listLine & "ets=" & targetSegment.ToString & "&"
                topList.Items(key) = listLine
            End If
            ' swapAll is set only around the write, so every buffered segment is swapped out
            ' before topList is cleared to a single placeholder.
            If Not bufferedSegments.Contains(targetSegment) Then
                swapAll = True
                WriteSegmentSwapFiles(1, topList)
                swapAll = False
                currentSegment = targetSegment
                bufferedSegments.Clear()
                bufferedSegments.Add(currentSegment)
                topList.Items.Clear()
                topList.Items.Add("xx")
                errorTrace = "gotostartendtag "
                loadedCount = FetchData(currentSegment, currentSegment, 1)
                If loadedCount > 0 Then
                    topList.Items.RemoveAt(0)
                End If
                If loadedCount = 0 Then
                    ShowMessage("Unable to locate tag", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    ' Restores the starting segment and the saved buffer list after a failed load.
                    rollback(startSegment, savedSegments)
                    Exit Sub
                End If
                If getNodeCount(0) = listIndex AndAlso getnodeName(0) = nodeName AndAlso getnodeType(0) = "EndElement" Then
                    key = 0
                Else
                    key = congenitor(listIndex, 0)
                End If
            Else
                key = congenitor(listIndex, key)
            End If
            If getnodeName(key) = nodeName AndAlso getnodeType(key) = "EndElement" Then
                listLine = topList.Items(key).ToString
                If Not listLine.Contains("&sts=") Then
                    listLine = listLine & "sts=" & startSegment.ToString & "&"
                    topList.Items(key) = listLine
                End If
                SetExpandedState(key, True)
                controlsInserted = False
                txtShowPanelScrolledOff = False
                ' Redraws downward from the key when it lies within the first visible count, and
                ' upward otherwise.
                If key < xtv.VisibleCount Then
                    NavigateList(1, Keys.PageDown, key)
                Else
                    NavigateList(2, Keys.PageUp, key)
                End If
                Dim controlIndex As Integer = GetTreeViewIndexForLinkedNode(key)
                If controlIndex > 0 Then
                    xtv.SelectedNode = DirectCast(xtv.Controls(controlIndex), TalteNexTreeNode)
                    xtv.SelectedNode.BackColor = Color.LightSkyBlue
                End If
                ShowNodeDetail(Nothing, Nothing)
                Exit Sub
            End If
            ' Raised when no matching end element is found, and handled in GotoStartEndTag.
            Throw New IndexOutOfRangeException()
        End If

        If nodeType = "EndElement" Then
            listLine = topList.Items(key).ToString
            ' An end tag not reached from its start tag has no "&sts="; its start tag is then looked
            ' for in the list, from the end tag's own segment.
            If Not listLine.Contains("&sts=") AndAlso GetSegment(key) >= 0 Then
                listLine = listLine & "sts=" & GetSegment(key).ToString & "&"
            End If
            If Not listLine.Contains("&sts=") Then
                ShowMessage("Not available", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Exit Sub
            End If
            ' Reads the number between "&sts=" and the next '&'. For example, "...&sts=4&" gives
            ' 4.
            listLine = listLine.Substring(listLine.IndexOf("&sts=") + 5)
            listLine = listLine.Substring(0, listLine.IndexOf("&"))
            Dim parsedSegment As Long = 0
            Dim parsed As Boolean = Long.TryParse(listLine, parsedSegment)
            If parsed Then
                targetSegment = CInt(parsedSegment)
            End If
            If targetSegment = -1 Then
                ShowMessage("Not available", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Exit Sub
            End If
            If targetSegment <> -1 Then
                ' A segment is loaded only when it is unbuffered and earlier than the current one.
                ' In every other case, the search runs backward from the key in the current list.
                If Not bufferedSegments.Contains(targetSegment) AndAlso targetSegment < currentSegment Then
                    swapAll = True
                    WriteSegmentSwapFiles(1, topList)
                    swapAll = False
                    currentSegment = targetSegment
                    bufferedSegments.Clear()
                    bufferedSegments.Add(currentSegment)
                    topList.Items.Clear()
                    topList.Items.Add("xx")
                    errorTrace = "gotostarttag "
                    loadedCount = FetchData(startSegment, targetSegment, 2)
                    If loadedCount > 0 Then
                        topList.Items.RemoveAt(0)
                    End If
                    If loadedCount = 0 Then
                        ShowMessage("Not Available", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                        rollback(startSegment, savedSegments)
                        Exit Sub
                    End If
                    ' After a fresh load, the search starts from the end of the list.
                    key = findprecedingrealnode(listIndex, topList.Items.Count)
                Else
                    key = findprecedingrealnode(listIndex, key)
                End If
                ' When no preceding line matches, the view is restored and the jump ends.
                If key = -1 Then
                    ShowMessage("Not Available", messageCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    rollback(startSegment, savedSegments)
                    Me.Cursor = Cursors.Default
                    Exit Sub
                End If
                If getnodeName(key) = nodeName AndAlso getnodeType(key) = "Element" Then
                    listLine = topList.Items(key).ToString
                    If Not listLine.Contains("&ets=") Then
                        ' Records the segment where the jump began, which holds the end tag, on
                        ' the start line.
                        listLine = listLine & "ets=" & startSegment.ToString & "&"
                        topList.Items(key) = listLine
                    End If
                    txtShowPanelScrolledOff = False
                    NavigateList(1, Keys.PageDown, key)
                    Dim controlIndex As Integer = GetTreeViewIndexForLinkedNode(key)
                    If controlIndex > 0 Then
                        xtv.SelectedNode = DirectCast(xtv.Controls(controlIndex), TalteNexTreeNode)
                        xtv.SelectedNode.BackColor = Color.LightSkyBlue
                    End If
                    ShowNodeDetail(Nothing, Nothing)
                    Exit Sub
                End If
                ' Raised when the preceding line is not an element with the same name, and handled
                ' in GotoStartEndTag.
                Throw New IndexOutOfRangeException()
            End If
        End If
    End Sub
    
#End Region

    
End Class
