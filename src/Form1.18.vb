' Reads fields from the encoded strings kept in topList, one per XML node, where each holds the
' node's markup followed by "&v=", "&nodetype=", "&b=", "&p=" and "&i&" markers. It also maps
' whole-file node positions to swap segments through the storage table, runs a byte-level target
' search, and handles menu commands for help, path navigation and opening, creating, closing,
' refreshing and saving files. The path handlers search the loaded buffer first, then load one
' segment at a time with FetchData, writing unsaved changes to swap files before each load, and
' finally select the match and move the scroll bar. The file handlers share DataIsDirty,
' filteredView and the segment table, and call IsCloseTraversable and a save prompt before
' discarding a document.
Imports System.Media
Imports System.Threading
Imports System.Xml.Schema

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Variable Declarations"
#Region "Private Declarations"
#Region "TreeView"
#End Region
#Region "Treeview - ReadXmlFile Segments"
    ''' <summary>
    ''' Cleared to 0 by FileClose_Click along with the rest of the per-file state.
    ''' </summary>
    Private vScrollCount As Long
    ''' <summary>
    ''' Scroll position the path handlers compute for the newly selected node: the node count before
    ''' the first buffered segment plus the node's key in topList, clamped to vScroll.Maximum before
    ''' it is assigned.
    ''' </summary>
    Private vScrollQty As Integer
    ''' <summary>
    ''' Set False before the path handlers hand off to NavigateList.
    ''' </summary>
    Private vScroll_AtLimit As Boolean
    ''' <summary>
    ''' Count of rows queued into topList while a new document is built; FileNew_Click resets it
    ''' before adding the root row.
    ''' </summary>
    Private numQueued As Integer
#End Region
#Region "Treeview - Filtered View"
    ''' <summary>
    ''' Reader over the open file: it is closed before a close or refresh, then disposed and
    ''' recreated for xmlfile once a refresh succeeds.
    ''' </summary>
    Private tvFilteredView As TreeViewEx
    ' 1 = new document not yet on disk, 2 = file read from disk, 0 = none: the load state that
    ' OpenFile (Form1.11) keeps in processingState, so this name shares it.
    Private Property filteredView As Integer
        Get
            Return processingState
        End Get
        Set(ByVal value As Integer)
            processingState = value
        End Set
    End Property
#End Region
#Region "ReadXmlFile variables"
#End Region
#Region "Read XML Files"
    ''' <summary>
    ''' Set True once FileNew_Click has built a new document.
    ''' </summary>
    Private xmlFirstRead As Boolean
    ''' <summary>
    ''' Keeps the previous xmlfile value when FileOpen_Click switches to the chosen file.
    ''' </summary>
    Private xmlFileToEdit As String
    ' Nodes per scroll-bar step: FinalizeTree (Form1.8) sets the range to totalNodeCount \ scrollDivisor, so
    ' this factor is that same divisor.
    Private ReadOnly Property nodeOffsetFactor As Integer
        Get
            Return scrollDivisor
        End Get
    End Property
#End Region
    Private Shared programTitle As String = "TalteNex" ' message caption, as appTitle (Form1.25)

#End Region
#End Region

#Region "Shared Functions"

    ''' <summary>
    ''' Searches bytes for target and returns a buffer position, stepping by offset through both
    ''' arrays. A first pass looks for target(targetNdx) starting at bufferPos, and a second pass
    ''' checks the remaining target bytes. On a full match, found is True and the result is the
    ''' index of the last matched byte; on a mismatch, found is False and the result is where the
    ''' bytes differed. found is written only in the second pass, so the caller's value survives
    ''' when no first byte is met.
    ''' </summary>
    Friend Shared Function targetPosition(ByVal bytes As Byte(), ByVal target As Byte(), ByVal bufferPos As Integer, ByRef targetNdx As Integer, ByVal offset As Integer, ByVal caseSensitive As Boolean, ByRef found As Boolean) As Integer

        ' returns the bufferpos if all target byte values are found; -1 if not found
        ' input bufferPos = start position
        ' targetNdx will be returned set to the next position in the target to be searched, if not equal to target length the end of the buffer was reached
        ' exits function if the match fails at a position
        ' Return argument - if false buffer end was reached and targetNdx contains the next index value that should be checked

        Dim dec As System.Text.Decoder = enc.GetDecoder
        ' -1 comes back only when the start already lies at or beyond bytesize - offset; neither
        ' pass compares a byte at or after that limit.
        Dim limit As Integer = -1
        Dim bytepos As Integer = 0
        Dim bytesize As Integer = bytes.Length
        Dim targetsize As Integer = target.Length

#Region "Find target start position"
        ' search for target starting character position
        If bufferPos >= bytesize - offset Then
            Return limit ' buffer end reached
        End If
        bytepos = bufferPos
        ' Example with offset 1, bytes "xabcx" and target "abc" from position 0: the scan stops at
        ' 1 where 'a' matches, then the second pass confirms 'b' at 2 and 'c' at 3 and returns 3
        ' with found True and targetNdx 2.
        Do While bytepos < bytesize - offset
            If caseSensitive AndAlso bytes(bytepos) = target(targetNdx) _
                OrElse Not caseSensitive AndAlso MatchNotCaseSensitive(bytes(bytepos), target(targetNdx)) Then

                Exit Do ' break, start position met
            End If
            bytepos += offset
        Loop
        ' When no starting byte was met, the stop position (at least bytesize - offset) is
        ' returned rather than -1, and found and targetNdx are left unchanged.
        If bytepos >= bytesize - offset Then ' end of buffer
            Return bytepos
        End If
#End Region

#Region "Look for target"
        ' Comparison resumes one character after the matched first byte, and targetNdx advances in
        ' step below, so targetNdx always indexes the target byte that belongs at bufferPos.
        bufferPos = bytepos + offset
        found = True ' first character was found
        ' check for more characters of the target
        targetNdx += offset
        ' Runs up to the last character start of target, targetsize - offset; a one-character
        ' target skips the loop and returns bytepos + offset with found True.
        Do While targetNdx <= targetsize - offset

#Region "Comparison"
            ' Reaching the buffer limit ends the search with found False but with targetNdx still
            ' on the target byte not yet checked, so a caller can continue the match in the next
            ' buffer; at exactly the limit bufferPos moves one step further.
            If bufferPos >= bytesize - offset Then
                If bufferPos = bytesize - offset Then ' if this is the buffer end + 1, then return the start position
                    bufferPos += offset
                End If
                found = False
                Exit Do ' end of buffer reached
            End If
            ' does the target have remaining characters?
            If caseSensitive AndAlso bytes(bufferPos) <> target(targetNdx) _
                                 OrElse Not caseSensitive AndAlso Not MatchNotCaseSensitive(bytes(bufferPos), target(targetNdx)) Then

                found = False ' two target characters are not equal
                Exit Do ' break
            End If

#End Region

            ' Leaving here, before the increments, keeps bufferPos on the last matched byte rather
            ' than one past it.
            If targetNdx = targetsize - offset Then ' done, last character of the target was confirmed
                Exit Do
            End If

            bufferPos += offset
            targetNdx += offset
        Loop

        ' One exit serves all outcomes; callers tell them apart by found and targetNdx.
        Return bufferPos

#End Region

    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Decides whether the node at ndx may be shown compacted by scanning the rows after it. Rows
    ''' without a "&amp;v=" field (count -1) are skipped. The first counted row that is not an
    ''' EndElement returns True, and reaching the end of topList also returns True. False comes back
    ''' only when the scan meets an EndElement row whose count equals NextNodeCount before any
    ''' counted row of another type.
    ''' </summary>
    Private Function IsCompactViewReq(ByVal ndx As Integer, ByVal NextNodeCount As Integer) As Boolean

        ' A count of zero or less gives True without scanning.
        If NextNodeCount <= 0 Then ' not valid or not done parsing - can't test for compaction
            Return True
        End If
        Dim retVal As Boolean = False
        Dim x As Integer = ndx
        x += 1
        Dim ChildNodeCount As Integer = 0
        Do Until x >= topList.Items.Count
            ChildNodeCount = getNodeCount(x)
            If ChildNodeCount <> -1 AndAlso getnodeType(x) <> "EndElement" Then
                Return True
            End If
            If ChildNodeCount = NextNodeCount Then
                Exit Do
            End If
            x += 1
        Loop

        If x >= topList.Items.Count Then
            retVal = True
        End If
        Return retVal

    End Function

    ''' <summary>
    ''' True only for an opening element row. The row must be non-blank, not of type Text, and
    ''' contain none of "&lt;/", "/&gt;", "&lt;!", "&lt;?" or "CDATA[", which excludes end tags,
    ''' empty elements, "&lt;!" and "&lt;?" markup, and CDATA. Example:
    ''' "&lt;item&gt;&amp;v=4&amp;..." gives True, "&lt;item/&gt;&amp;v=4&amp;..." gives False.
    ''' </summary>
    Private Function IsCompactViewable(ByVal ndx As Integer) As Boolean

        If ndx < 0 OrElse ndx >= topList.Items.Count OrElse topList.Items(ndx).ToString.Trim = String.Empty Then
            Return False
        End If
        Dim strVal As String = topList.Items(ndx).ToString

        If getnodeType(ndx) = "Text" Then Return False

        If Not strVal.Contains("</") And Not strVal.Contains("/>") And Not strVal.Contains("<!") And Not strVal.Contains("<?") And Not strVal.Contains("CDATA[") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same test on a given list, with the type read from that list; this overload does not reject
    ''' a blank row, which then passes the markup test.
    ''' </summary>
    Private Function IsCompactViewable(ByVal ndx As Integer, ByVal lst As ListBox) As Boolean
        If ndx < 0 OrElse ndx >= lst.Items.Count Then
            Return False
        End If
        Dim strVal As String = lst.Items(ndx).ToString
        If getnodeType(ndx, lst) = "Text" Then Return False
        If Not strVal.Contains("</") And Not strVal.Contains("/>") And Not strVal.Contains("<!") And Not strVal.Contains("<?") And Not strVal.Contains("CDATA[") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads the text after "&amp;nodetype=" (10 characters, hence the + 10) up to the next
    ''' '&amp;'. Example: "&lt;a&gt;&amp;v=3&amp;e=true&amp;nodetype=Element&amp;t=false&amp;" gives
    ''' "Element". Rows without "&amp;v=" and keys outside the list give an empty string; being
    ''' Shared, it reads the shared topList.
    ''' </summary>
    Friend Shared Function getnodeType(ByVal key As Integer) As String
        If key > topList.Items.Count - 1 OrElse key < 0 Then
            Return String.Empty
        End If
        Dim strVal As String = topList.Items(key).ToString
        If Not strVal.Contains("&v=") Then
            Return String.Empty
        End If

        Dim val As String
        Dim start As Integer
        start = strVal.IndexOf("&nodetype=") + 10
        val = strVal.Substring(start)
        val = val.Substring(0, val.IndexOf("&"))

        getnodeType = val
    End Function

    ''' <summary>
    ''' Same parsing as the shared overload, applied to a row of the given list.
    ''' </summary>
    Private Function getnodeType(ByVal key As Integer, ByVal lst As ListBox) As String
        If key > lst.Items.Count - 1 OrElse key < 0 Then
            Return String.Empty
        End If
        Dim strVal As String = lst.Items(key).ToString
        If Not strVal.Contains("&v=") Then
            Return String.Empty
        End If
        Dim val As String
        Dim start As Integer
        start = strVal.IndexOf("&nodetype=") + 10
        val = strVal.Substring(start)
        val = val.Substring(0, val.IndexOf("&"))

        getnodeType = val
    End Function

    ''' <summary>
    ''' A row has children when it carries the "&amp;i&amp;" marker; rows without "&amp;v=" never
    ''' count.
    ''' </summary>
    Private Function HasChildNodes(ByVal key As Integer) As Boolean
        If key < 0 OrElse key >= topList.Items.Count Then
            Return False
        End If
        Dim strVal As String = topList.Items(key).ToString
        If String.IsNullOrEmpty(strVal) OrElse Not strVal.Contains("&v=") Then
            Return False
        End If

        If strVal.Contains("&i&") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the number after "&amp;b=" up to the next '&amp;' as a Long, e.g. 120 from
    ''' "&amp;b=120&amp;". It returns -1 for a key out of range or a row with no "&amp;b=" field; a
    ''' non-numeric value makes Convert.ToInt64 throw.
    ''' </summary>
    Private Function getnodeBytes(ByVal key As Integer) As Long
        If key < 0 OrElse key >= topList.Items.Count Then
            Return -1
        End If
        Dim strVal As String = topList.Items(key).ToString
        If String.IsNullOrEmpty(strVal) OrElse Not strVal.Contains("&b=") Then
            Return -1
        End If
        Dim val As String
        Dim start As Integer
        start = strVal.IndexOf("&b=")
        val = strVal.Substring(start)
        val = val.Substring(val.IndexOf("=") + 1)
        val = val.Substring(0, val.IndexOf("&"))

        getnodeBytes = Convert.ToInt64(val)
    End Function

    ''' <summary>
    ''' Returns the number after "&amp;v=" up to the next '&amp;', e.g. 3 from
    ''' "&lt;a&gt;&amp;v=3&amp;e=true&amp;". It returns -1 for a key outside topList or a row
    ''' without "&amp;v=", which IsCompactViewReq skips; the path handlers beep and stop when it is
    ''' 0.
    ''' </summary>
    Private Function getNodeCount(ByVal key As Integer) As Integer
        If key < 0 OrElse key >= topList.Items.Count Then
            Return -1
        End If
        Dim strVal As String = topList.Items(key).ToString
        If String.IsNullOrEmpty(strVal) OrElse Not strVal.Contains("&v=") Then
            Return -1
        End If

        Dim val As String
        Dim start As Integer
        start = strVal.IndexOf("&v=")
        val = strVal.Substring(start)
        val = val.Substring(val.IndexOf("=") + 1)
        val = val.Substring(0, val.IndexOf("&"))

        getNodeCount = Convert.ToInt32(val)
    End Function

    ''' <summary>
    ''' Same parsing for a row of the given list.
    ''' </summary>
    Private Function getNodeCount(ByVal key As Integer, ByVal lst As ListBox) As Integer
        If key < 0 OrElse key >= lst.Items.Count Then
            Return -1
        End If
        Dim strVal As String = lst.Items(key).ToString
        If String.IsNullOrEmpty(strVal) OrElse Not strVal.Contains("&v=") Then
            Return -1
        End If

        Dim val As String
        Dim start As Integer
        start = strVal.IndexOf("&v=")
        val = strVal.Substring(start)
        val = val.Substring(val.IndexOf("=") + 1)
        val = val.Substring(0, val.IndexOf("&"))

        getNodeCount = Convert.ToInt32(val)
    End Function

    ''' <summary>
    ''' Returns the node's markup: the row text from its first '&lt;' up to "&amp;v=", which drops
    ''' any leading newline stored before the tag. For comments the cut starts at "&lt;!--" and
    ''' "&amp;v=" is looked for only after "--&gt;", so a "&amp;v=" inside the comment text does not
    ''' shorten the result. Example: a row "\n&lt;a x='1'&gt;&amp;v=2&amp;..." gives "&lt;a
    ''' x='1'&gt;".
    ''' </summary>
    Private Function getnodeValue(ByVal key As Integer) As String
        If key > topList.Items.Count - 1 OrElse key < 0 Then
            Return String.Empty
        End If

        Dim strVal As String = topList.Items(key).ToString
        If Not strVal.Contains("&v=") Then
            Return String.Empty
        End If

        If getnodeType(key) = "Comment" Then
            If strVal.IndexOf("<!--") >= 0 Then
                strVal = strVal.Substring(strVal.IndexOf("<!--"))
            End If
            getnodeValue = strVal.Substring(0, strVal.IndexOf("&v=", strVal.IndexOf("-->")))
        Else
            If strVal.IndexOf("<") >= 0 Then
                strVal = strVal.Substring(strVal.IndexOf("<"))
            End If
            getnodeValue = strVal.Substring(0, strVal.IndexOf("&v="))
        End If
    End Function

    ''' <summary>
    ''' Same extraction for a row of the given list, using that list's type field.
    ''' </summary>
    Private Function getnodeValue(ByVal key As Integer, ByVal lst As ListBox) As String
        If key > lst.Items.Count - 1 OrElse key < 0 Then
            Return String.Empty
        End If

        Dim strVal As String = lst.Items(key).ToString
        If Not strVal.Contains("&v=") Then
            Return String.Empty
        End If

        If getnodeType(key, lst) = "Comment" Then
            If strVal.IndexOf("<!--") >= 0 Then
                strVal = strVal.Substring(strVal.IndexOf("<!--"))
            End If
            getnodeValue = strVal.Substring(0, strVal.IndexOf("&v=", strVal.IndexOf("-->")))
        Else
            If strVal.IndexOf("<") >= 0 Then
                strVal = strVal.Substring(strVal.IndexOf("<"))
            End If
            getnodeValue = strVal.Substring(0, strVal.IndexOf("&v="))
        End If
    End Function

    ''' <summary>
    ''' Same extraction as getnodeValue on topList, except that the caller supplies the node type,
    ''' so no type field is parsed and any row can be cut as a comment. Being Shared, it works
    ''' without a form instance.
    ''' </summary>
    Friend Shared Function getData(ByVal key As Integer, ByVal nodeType As String) As String
        If key > topList.Items.Count - 1 OrElse key < 0 Then
            Return String.Empty
        End If

        Dim strVal As String = topList.Items(key).ToString
        If Not strVal.Contains("&v=") Then
            Return String.Empty
        End If

        If nodeType = "Comment" Then
            If strVal.IndexOf("<!--") >= 0 Then
                strVal = strVal.Substring(strVal.IndexOf("<!--"))
            End If
            getData = strVal.Substring(0, strVal.IndexOf("&v=", strVal.IndexOf("-->")))
        Else
            If strVal.IndexOf("<") >= 0 Then
                strVal = strVal.Substring(strVal.IndexOf("<"))
            End If
            getData = strVal.Substring(0, strVal.IndexOf("&v="))
        End If
    End Function

    ' return treeview node count at the start of the input segment. = sum of prior segment node counts.  input argument of 0 returns 0
    ' if instead the sum for the input segment was wanted, adjust the input argument to add 1 to it to make it the next segment
    Friend Shared Function CumNodeCount(ByVal segment As Integer) As Long
        ' Column 4 of storage holds each segment's node count as a string. Example: counts "100",
        ' "200" and "50" give CumNodeCount(2) = 300, and a segment above segmentCount sums all of
        ' them.
        Dim total As Long = 0
        For x As Integer = 0 To segmentCount
            If x = segment Then Exit For
            total += Convert.ToInt64(storage(x, 4))
        Next
        Return total
    End Function

    ''' <summary>
    ''' Maps a scroll-bar position to a segment and an index inside it. The position is multiplied
    ''' by nodeOffsetFactor to get a node offset. Segments are then walked, adding column 4 less
    ''' column 8 (when filled), until the running total reaches that offset. The segment goes out
    ''' through the ByRef argument, and the return value is the offset's place within that segment.
    ''' </summary>
    Private Function findNodeSegmentPosition(ByRef segment As Integer, ByVal SelectedNodeOffset As Long) As Integer
        SelectedNodeOffset *= nodeOffsetFactor
        segment = -1 ' initialize the beginning segment value
        Dim y As Long = 0 ' holds cumulative node total
        Dim value As Integer = 0 ' holds a segment node total
        'find the beginning segment
        For x As Integer = 0 To segmentCount
            y += Convert.ToInt64(storage(x, 4))
            If Not String.IsNullOrEmpty(storage(x, 8)) Then
                y -= Convert.ToInt64(storage(x, 8))
            End If
            If y >= SelectedNodeOffset Then
                segment = x
                Exit For
            End If
        Next
        ' If the total never reaches the offset, the last segment is used with the running total
        ' of all segments.
        If segment = -1 Then ' if still not set to anything, just go to end segment
            segment = segmentCount
        End If

        ' Example: factor 10 and position 25 give offset 250; net counts 100 and 200 make the
        ' running total 100, then 300, so segment 1 is chosen and the result is 200 - (300 - 250)
        ' = 150.
        value = Convert.ToInt32(storage(segment, 4))
        If Not String.IsNullOrEmpty(storage(segment, 8)) Then
            value -= Convert.ToInt32(storage(segment, 8))
        End If
        value -= CInt(y - SelectedNodeOffset)

        Return value
    End Function

    ''' <summary>
    ''' Returns the first segment at which the running sum of column 4 reaches targetNodeCount,
    ''' without subtracting column 8. Example: counts 100 and 200 with target 150 give 1. If the sum
    ''' never gets there, the For loop runs out and result is segmentCount + 1.
    ''' </summary>
    Private Function findSegment(ByVal targetNodeCount As Long) As Integer
        Dim result As Integer = 0
        Dim nodeCount As Long = 0
        For result = 0 To segmentCount
            nodeCount += Convert.ToInt64(storage(result, 4))
            If nodeCount >= targetNodeCount Then
                Exit For
            End If
        Next
        Return result

    End Function

    ''' <summary>
    ''' Opens the compiled .chm help file from the application folder, with a new RichTextBox passed
    ''' as the parent control.
    ''' </summary>
    Private Sub HelpRequested(ByVal sender As Object, ByVal e As System.EventArgs)
        Help.ShowHelp(New RichTextBox, Application.StartupPath & "\taltenex.chm")
    End Sub
    Private Sub HelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Help.ShowHelp(New RichTextBox, Application.StartupPath & "\taltenex.chm")
    End Sub
    ''' <summary>
    ''' Moves the form to the back of the z-order, then opens the Tips.htm topic of the same help
    ''' file.
    ''' </summary>
    Private Sub HelpTips_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.SendToBack()
        ' The keyword overload opens the same topic (HelpNavigator.Topic); Mono's navigator overload is an empty stub.
        Help.ShowHelp(New RichTextBox, Application.StartupPath & "\taltenex.chm", "Tips.htm")
    End Sub

    ''' <summary>
    ''' Shows the text from GetVersionText in an information box.
    ''' </summary>
    Private Sub HelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MessageBox.Show(GetVersionText(), "About TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Process.Start with a web address opens it in the default browser; the purchase handler below
    ''' works the same way.
    ''' </summary>
    Private Sub HelpFeedback_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Process.Start("http://www.vendor.example/trial-feedback.aspx")
    End Sub
    Private Sub HelpPurchase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Process.Start("http://www.vendor.example/Order.aspx")
    End Sub
    ''' <summary>
    ''' Only shows an information message; nothing is registered or changed.
    ''' </summary>
    Private Sub AlreadyRegistered(ByVal sender As System.Object, ByVal e As System.EventArgs)
        MessageBox.Show("The licensed version is obtained during the purchase or upgrade process. The trial cannot be converted to a licensed product.", programTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Copies the path of the selected node to the clipboard. The "&amp;p=" number in its topList
    ''' row indexes PathList, whose entry holds the names in reverse order; they are reversed and
    ''' joined with "/" after a leading "/". Example: an entry {"c","b","a"} gives "/a/b/c". Rows
    ''' without "&amp;p=", or with a non-numeric or negative number, copy nothing.
    ''' </summary>
    Private Sub CopyNodePathToClipboard()
        Dim strVal As String = topList.Items(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey).ToString
        Dim index As Integer = strVal.IndexOf("&p=")
        If index > 0 Then
            strVal = strVal.Substring(index + 3)
            strVal = strVal.Substring(0, strVal.IndexOf("&"))
            Dim x As Integer = 0 ' pathlist index
            If Integer.TryParse(strVal, x) Then
                If x < 0 Then Exit Sub
                Dim strPaths(PathList(x).Length - 1) As String
                PathList(x).CopyTo(strPaths, 0)
                Array.Reverse(strPaths)
                Dim tmp As String = "/" & String.Join("/", strPaths)
                Try
                    Clipboard.Clear()
                    ' A busy clipboard raises ExternalException from Clear or SetText; it is
                    ' ignored, so the copy just does not happen.
                    Thread.Sleep(500) ' adjust to allow time for the clipboard to be cleared
                    Clipboard.SetText(tmp, TextDataFormat.Text)
                Catch ex As Runtime.InteropServices.ExternalException
                    ' do nothing
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans forward from startNode, itself included, to the end of topList for the first row whose
    ''' getUniqueElemKey equals startLvl, and returns -1 when the loaded buffer has none. Callers
    ''' pass the start node + 1 or row 0 of a freshly loaded segment.
    ''' </summary>
    Private Function NextSameLvlNdx(ByVal startNode As Integer, ByVal startLvl As Integer) As Integer

        Dim found As Boolean = False
        Dim x As Integer = 0
        Dim MaxNode As Integer = topList.Items.Count
        x = startNode
        Do While x < MaxNode
            If getUniqueElemKey(x) = startLvl Then ' if level is same exit loop
                found = True
                Exit Do
            End If
            x += 1
        Loop
        If Not found Then
            Return -1
        End If

        Return x
    End Function

    ''' <summary>
    ''' Backward counterpart, scanning down to row 0; callers pass the start node - 1 or the last
    ''' row of a freshly loaded segment.
    ''' </summary>
    Private Function PrevSameLvlNdx(ByVal startNode As Integer, ByVal startLvl As Integer) As Integer

        Dim found As Boolean = False
        Dim x As Integer = 0
        x = startNode
        Do While x >= 0
            If getUniqueElemKey(x) = startLvl Then ' if level is same exit loop
                found = True
                Exit Do
            End If
            x -= 1
        Loop
        If Not found Then
            Return -1
        End If

        Return x
    End Function

    ''' <summary>
    ''' Moves the selection to the nearest earlier element with the same path as the selected one.
    ''' The loaded buffer is searched first; if that fails, earlier segments are loaded one at a
    ''' time, nearest first. When nothing is found, the segment current on entry is reloaded with
    ''' the start node selected, or segment 0 if that reload fails. Any exception ends in an "Unable
    ''' to locate path" message.
    ''' </summary>
    Private Sub PrecedingPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If PathList.Count = 0 Then
            MessageBox.Show("Not available. XML file must be opened with 'Process XML Paths' option checked.")
            Exit Sub
        End If

        ' linkedXmlKey of the selected display node is its row index in topList.
        Dim i_startingNode As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        If Not getnodeType(i_startingNode) = "Element" Then
            MessageBox.Show("Available only for Element node type.")
            Exit Sub
        End If
        ' A node whose "&v=" count is 0 only beeps.
        If getNodeCount(i_startingNode) = 0 Then
            SystemSounds.Beep.Play()
            Exit Sub
        End If
        Dim SaveCurrentSegment As Integer = currentSegment ' save segment
        Dim i_nodeIndex As Integer = i_startingNode
        ' The path number (&p=) of the element, not its level: the preceding element with the same path is sought.
        Dim StartNodeLvl As Integer = getUniqueElemKey(i_startingNode)
        Dim i_tvIndex As Integer = i_startingNode - 1
        i_tvIndex = PrevSameLvlNdx(i_tvIndex, StartNodeLvl)

        Try
            Dim x As Integer = 0

            Dim ExitFunc As Boolean = False
            ' if starting node was not found, read segments and look for it
            If i_tvIndex < 0 Then

                ' Also the reload target: lastSegmentSearched + 1 is the segment that was current
                ' on entry.
                Dim lastSegmentSearched As Integer = currentSegment - 1 ' want to preserve the last segment before i_tvIndex is found
                x = lastSegmentSearched
                ' search current buffer
                Do While x >= 0
                    ' write current items list
                    If DataIsDirty Then
                        swapAll = True
                        WriteSegmentSwapFiles(2, topList)
                        swapAll = False
                        DataIsDirty = False
                    End If
                    ' bufferedSegments is reset to the single segment being loaded, so
                    ' getCurrentPosition later counts from that segment.
                    bufferedSegments.Clear()
                    bufferedSegments.Add(x) ' preserve this segment
                    topList.Items.Clear()
                    ' FetchData runs on a list holding one placeholder row, which is removed after
                    ' a successful fetch so the segment's rows start at index 0; a result of 0 or
                    ' less stops the search.
                    topList.Items.Add("xx")
                    errorTrace = "showprecedingpath "
                    ' fill buffer with next x segments
                    Dim lastNodeIndex As Integer = FetchData(x, x, 1)
                    If lastNodeIndex <= 0 Then
                        Exit Do
                    End If
                    topList.Items.RemoveAt(0)

                    ' The loaded segment is searched from its last row, because the nearest
                    ' earlier match is the one closest to its end.
                    i_tvIndex = PrevSameLvlNdx(topList.Items.Count - 1, StartNodeLvl)
                    If i_tvIndex >= 0 Then ' set current segment
                        currentSegment = x
                        Exit Do
                    End If

                    ' The user is asked whether to go on while the segment index is above 5 and
                    ' more than two segments lie after it. The figure shown is twice the rows just
                    ' read, and "No" ends the search without the "Path not found" message.
                    If (segmentCount - x > 2) AndAlso x > 5 Then
                        Dim response As DialogResult = MessageBox.Show("Path not found after scanning " & Convert.ToString(topList.Items.Count * 2) & " nodes. Continue to end of file?)", "", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                        If response = Windows.Forms.DialogResult.No Then
                            ExitFunc = True
                            Exit Do
                        End If
                    End If

                    statusStrip1.Items("EncodingName").Text = enc.BodyName
                    ' DoEvents lets the form repaint and take input between segment loads.
                    Application.DoEvents()
                    x -= 1
                Loop

                If i_tvIndex < 0 Then ' fill buffer with cs -1 segments
                    bufferedSegments.Clear()
                    Dim rslt As Boolean = EnsureSegmentLoaded(lastSegmentSearched + 1)
                    If rslt Then
                        i_tvIndex = i_startingNode
                        currentSegment = SaveCurrentSegment
                    Else
                        rslt = EnsureSegmentLoaded(0)
                        i_tvIndex = 0
                        currentSegment = 0
                    End If

                    If Not ExitFunc Then
                        MessageBox.Show("Path not found")
                    End If
                End If
            End If

            Cursor = Cursors.Default

            vScroll_AtLimit = False
            ' NavigateList is needed only when the match lies above the top visible node or in
            ' another segment; otherwise it sits between the top node and the selected one,
            ' already shown.
            If i_tvIndex < CType(xtv.TopNode, TalteNexTreeNode).linkedXmlKey OrElse currentSegment <> SaveCurrentSegment Then
                NavigateList(1, Keys.Next, i_tvIndex)
            End If

            ' Buffer keys are turned into display control indexes; an index outside xtv.Controls
            ' falls back to the first control.
            Dim i_controlindx As Integer = GetTreeViewIndexForLinkedNode(i_tvIndex)
            If i_controlindx >= 0 And i_controlindx < xtv.Controls.Count Then
                xtv.SelectedNode = CType(xtv.Controls(i_controlindx), RichTextBox)
            Else
                xtv.SelectedNode = CType(xtv.Controls(0), RichTextBox) ' default
            End If
            EditMenu_Opened(Nothing, Nothing)
            ' update scroll bar position
            vScrollQty = getCurrentPosition() + If(xtv.SelectedNode Is Nothing, 0, CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
            ' Clamped first because assigning a ScrollBar Value above Maximum throws
            ' ArgumentOutOfRangeException.
            If vScrollQty > vScroll.Maximum Then vScrollQty = vScroll.Maximum
            vScroll.Value = vScrollQty
            ShowNodeCountInfo()
        Catch
            MessageBox.Show("Unable to locate path")
        End Try
    End Sub

    ''' <summary>
    ''' Forward counterpart of PrecedingPath_Click. It searches after the selected node, then loads
    ''' later segments one by one and searches each from row 0, with a wait cursor during the
    ''' segment search. On failure it reloads SaveCurrentSegment directly, or segment 0 if that
    ''' fails.
    ''' </summary>
    Private Sub NextPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If PathList.Count = 0 Then
            MessageBox.Show("XML file must be opened with 'Process XML Paths' option checked.")
            Exit Sub
        End If

        Dim i_startingNode As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey
        If Not getnodeType(i_startingNode) = "Element" Then
            MessageBox.Show("Available only for Element node type.")
            Exit Sub
        End If
        If getNodeCount(i_startingNode) = 0 Then
            SystemSounds.Beep.Play()
            Exit Sub
        End If
        Dim SaveCurrentSegment As Integer = currentSegment ' save segment
        Dim i_nodeIndex As Integer = i_startingNode ' i_nodeIndex is an absolute reference to the node position 
        ' The path number (&p=) of the element, not its level: the next element with the same path is sought.
        Dim StartNodeLvl As Integer = getUniqueElemKey(i_startingNode)
        Dim i_tvIndex As Integer = i_startingNode + 1 ' i_tvIndex is the relative display position in the current buffer

        i_tvIndex = NextSameLvlNdx(i_tvIndex, StartNodeLvl)
        Try
            Dim x As Integer = 0
            Dim ExitFunc As Boolean = False
            ' if starting node was not found, read segments and look for it
            If i_tvIndex < 0 Then
                Me.Cursor = Cursors.WaitCursor
                Dim lastSegmentSearched As Integer = currentSegment + 1 ' want to preserve the last segment before i_tvIndex is found
                x = lastSegmentSearched
                ' search current buffer
                Do While x <= segmentCount
                    ' write current items list
                    If DataIsDirty Then
                        swapAll = True
                        WriteSegmentSwapFiles(1, topList)
                        swapAll = False
                        DataIsDirty = False
                    End If
                    bufferedSegments.Clear()
                    bufferedSegments.Add(x) ' preserve this segment
                    topList.Items.Clear()
                    topList.Items.Add("xx")
                    errorTrace = "shownextpath "
                    ' fill buffer with next x segments
                    Dim lastNodeIndex As Integer = FetchData(x, x, 1)
                    If lastNodeIndex <= 0 Then
                        Exit Do
                    End If
                    topList.Items.RemoveAt(0)

                    i_tvIndex = NextSameLvlNdx(0, StartNodeLvl)
                    If i_tvIndex >= 0 Then ' set current segment
                        currentSegment = x
                        Exit Do
                    End If

                    ' The prompt appears once more than two segments past the first one loaded
                    ' have been searched and more than five remain.
                    If (x - lastSegmentSearched > 2) AndAlso (segmentCount - x > 5) Then
                        Dim response As DialogResult = MessageBox.Show("Path not found after scanning " & Convert.ToString(topList.Items.Count * 2) & " nodes. Continue to end of file?)", "", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                        If response = Windows.Forms.DialogResult.No Then
                            ExitFunc = True
                            Exit Do
                        End If
                    End If

                    statusStrip1.Items("EncodingName").Text = enc.BodyName
                    Application.DoEvents()
                    x += 1
                Loop
                If i_tvIndex < 0 Then ' fill buffer with cs -1 segments
                    bufferedSegments.Clear()
                    Dim rslt As Boolean = EnsureSegmentLoaded(SaveCurrentSegment)
                    If rslt Then
                        i_tvIndex = i_startingNode
                        currentSegment = SaveCurrentSegment
                    Else
                        rslt = EnsureSegmentLoaded(0)
                        i_tvIndex = 0
                        currentSegment = 0
                    End If
                    If Not ExitFunc Then
                        MessageBox.Show("Path not found")
                    End If
                End If
                Me.Cursor = Cursors.Default
            End If

            vScroll_AtLimit = False
            ' NavigateList is called when the match lies below the bottom visible node or in
            ' another segment.
            If i_tvIndex > CType(xtv.BottomNode, TalteNexTreeNode).linkedXmlKey OrElse currentSegment <> SaveCurrentSegment Then
                NavigateList(1, Keys.Next, i_tvIndex)
            End If

            Dim i_controlindx As Integer = GetTreeViewIndexForLinkedNode(i_tvIndex)
            If i_controlindx >= 0 And i_controlindx < xtv.Controls.Count Then
                xtv.SelectedNode = CType(xtv.Controls(i_controlindx), RichTextBox)
            Else
                xtv.SelectedNode = CType(xtv.Controls(0), RichTextBox) ' default
            End If
            EditMenu_Opened(Nothing, Nothing)
            ' update scroll bar position
            vScrollQty = getCurrentPosition() + If(xtv.SelectedNode Is Nothing, 0, CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
            If vScrollQty > vScroll.Maximum Then vScrollQty = vScroll.Maximum
            vScroll.Value = vScrollQty
            ShowNodeCountInfo()
        Catch
            MessageBox.Show("Unable to locate path")
        End Try
    End Sub

    ''' <summary>
    ''' Setting it colours the file name in the status bar red for unsaved changes and black
    ''' otherwise, and resets the save and find button backgrounds to the control colour.
    ''' </summary>
    Private Property DataIsDirty() As Boolean
        Get
            Return _DataIsDirty
        End Get
        Set(ByVal Value As Boolean)
            _DataIsDirty = Value
            If _DataIsDirty Then
                statusStrip1.Items("Filename").ForeColor = Color.Red
            Else
                statusStrip1.Items("Filename").ForeColor = Color.Black
            End If
            saveToolStripButton.BackColor = Color.FromKnownColor(KnownColor.Control)
            findStripButton.BackColor = Color.FromKnownColor(KnownColor.Control)
        End Set
    End Property

    ''' <summary>
    ''' Opens a file chosen in a dialog; IsCloseTraversable can veto. With unsaved changes the user
    ''' picks Yes (save first), No (discard) or Cancel (stay), and the response starts as Abort so a
    ''' clean document goes straight to the dialog. The dialog starts in recentDirectory, refreshed
    ''' from GetMRU when it is empty or still the system Recent folder. The chosen file's folder
    ''' becomes the new recentDirectory before OpenFile runs.
    ''' </summary>
    Private Sub FileOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        If sender IsNot Nothing AndAlso sender IsNot Nothing Then
            errorTrace = sender.ToString
        End If

        If Not IsCloseTraversable() Then
            Exit Sub
        End If

        Dim response As DialogResult = DialogResult.Abort
        If DataIsDirty Then
            response = MessageBox.Show("The text has changed in " & xmlfile & ". Save changes?", programTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If response = Windows.Forms.DialogResult.Yes Then
                Save_Xml_File(Nothing, Nothing)
            End If
        End If
        If response = Windows.Forms.DialogResult.Cancel Then
            Exit Sub
        End If
        ' Cleared even when No was chosen, so the discarded edits no longer turn the file name
        ' red.
        DataIsDirty = False
        If String.IsNullOrEmpty(recentDirectory) OrElse recentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Recent) Then
            recentDirectory = GetMRU()
            If String.IsNullOrEmpty(recentDirectory) Then
                recentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Recent)
            End If
        End If

        Dim ofd As New OpenFileDialog()
        ofd.InitialDirectory = recentDirectory
        ofd.Filter = "xml files (*.xml)|*.xml|xsl files (*.xsl;*.xslt)|*.xsl;*.xslt|xsd files (*.xsd)|*.xsd|wsdl files (*.wsdl)|*.wsdl|All files (*.*)|*.*"
        ofd.RestoreDirectory = True
        ofd.CheckFileExists = True

        If ofd.ShowDialog() = DialogResult.OK Then

            ' The dialog already requires an existing file; this check covers a file removed after
            ' the dialog closed.
            If (New IO.FileInfo(ofd.FileName)).Exists Then
                Me.Cursor = Cursors.WaitCursor

                xmlFileToEdit = xmlfile
                xmlfile = ofd.FileName
                recentDirectory = (New IO.FileInfo(xmlfile)).DirectoryName
                OpenFile()
            Else
                ShowMessage(ofd.FileName & " not found.", programTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If
    End Sub

    Private Sub FileSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' sender=nothing as well as e as eventargs required to allow this event handler to be called in other functions.
        Save_Xml_File(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Builds a new two-node document from a root name the user types. After the usual save prompt
    ''' the display is cleared, and an empty answer leaves it empty. The name is checked by wrapping
    ''' it as an empty element inside a dummy root and passing that to IsValidFragment. Display rows
    ''' and topList rows are then added for the start and end tags. The segment table becomes one
    ''' segment of two nodes, and the document is marked dirty, named temp.xml and given the default
    ''' encoding.
    ''' </summary>
    Private Sub FileNew_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If sender IsNot Nothing AndAlso sender IsNot Nothing Then
            errorTrace = sender.ToString
        End If

        If Not IsCloseTraversable() Then
            Exit Sub
        End If

        If DataIsDirty Then
            Dim response As DialogResult = DialogResult.Abort

            response = MessageBox.Show("The text has changed. Save changes?", programTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If response = Windows.Forms.DialogResult.Yes Then
                Save_Xml_File(Nothing, Nothing)
            End If
            If response = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If
        End If
        DataIsDirty = False
        Try
            ClearDisplay()
            ' The input box is placed 200 pixels below the top of the tree view.
            Dim strResponse As String = ShowInputBox("Root element name:", "", "", 300, xtv.Bounds.Top + 200)
            If String.IsNullOrEmpty(strResponse) Then
                ClearDisplay()
                SetMenuState(True)
                Exit Sub
            End If
            ' Example: the name "catalog" gives "<root><catalog/></root>", so a name that is not a
            ' valid XML name fails the fragment check.
            Dim str As String = "<root><" & strResponse & "/></root>"

            ' call readXmlString to parse the xml string
            If Not IsValidFragment(str, False) Then
                Exit Sub
            End If
            Dim tnode As TalteNexTreeNode = Nothing
            numQueued = 0
            ' Row format read by the get* functions: markup, then the "&v=" node count,
            ' "&nodetype=" type and further flags, each ended by '&'. The leading vbLf is dropped
            ' again by getnodeValue, which starts at the first '<'.
            Dim rprtVal As String = vbLf & "<" & strResponse & ">&v=0&e=true&nodetype=Element&t=false&a=false&l=0&"
            ' The two rows go at the top of the emptied tree, one under the other (AddNewNode places
            ' a row at textBoxCount, which the previous document left at its own row count).
            textBoxCount = 0
            tnode = AddNewNode("<" & strResponse & ">", 0, False)
            textBoxCount = 1
            topList.Items.Add(rprtVal)
            numQueued += 1
            ' docElemTreeNode gets its own node object keyed to item 0, not the display node
            ' returned by AddTalteNexTreeNode.
            tnode = New TalteNexTreeNode
            tnode.Text = rprtVal
            tnode.linkedXmlKey = 0
            tnode.Tag = "root"
            docElemTreeNode = tnode
            rprtVal = String.Empty
            If InsertNewline Then
                rprtVal = vbLf
            End If
            rprtVal = rprtVal & "</" & strResponse & ">&v=0&e=true&nodetype=EndElement&t=false&a=false&"
            ' 1 marks a new document not yet saved, so Refresh and Collapse save it instead of
            ' rereading a file.
            filteredView = 1
            tnode = AddNewNode("</" & strResponse & ">", 1, False)
            topList.Items.Add(rprtVal)
            sourceRead = True
            segmentCount = 0
            ' One segment whose column-4 count is 2 matches the two rows in topList, so
            ' CumNodeCount and findSegment see the whole document.
            ReDim storage(segmentCount, Storage_Size - 1)
            storage(0, 4) = "2"
            bufferedSegments.Clear()
            bufferedSegments.Add(0)
            xmlNodeCount = 1
            totalNodeCount = 2
            DataIsDirty = True
            AddFormatChoice()
            xmlfile = "temp.xml"
            enc = defaultEnc
            xtv.SelectedNode = CType(xtv.Controls(0), RichTextBox)
            xmlFirstRead = True
            xsdfile = ""
            schemaSet = Nothing

            statusStrip1.Items("Schemaname").Text = ""
            Schema_File.Enabled = False
            Schema_Validate.Enabled = False
            Create_Schema.Enabled = True
            File_Save.Enabled = False
            EditMenu_Opened(Nothing, Nothing)
        Catch ex As NullReferenceException
            ShowMessage(ex.Message, programTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the query state, then closes and releases each query reader that is open.
    ''' </summary>
    Private Sub CancelQueryOrXpath()
        queryState = QueryStatus.NONE
        If textQuery IsNot Nothing Then
            textQuery.Close()
            textQuery = Nothing
        End If
        If fsQuery IsNot Nothing Then
            fsQuery.Close()
            fsQuery = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Closes the document after an optional Yes/No save prompt, with no Cancel choice. Open
    ''' readers are closed, swap files deleted, and the file name, scroll count, load state and
    ''' display reset. The form's control box and sizable border are restored.
    ''' </summary>
    Private Sub FileClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If sender IsNot Nothing Then
            errorTrace = sender.ToString
        End If

        If Not IsCloseTraversable() Then
            Exit Sub
        End If

        If DataIsDirty Then
            Dim response As DialogResult = ShowMessage("The text has changed. Save changes?", programTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If response = Windows.Forms.DialogResult.Yes Then
                Save_Xml_File(Nothing, Nothing)
            End If
        End If

        Try
            If tvFilteredView IsNot Nothing Then
                tvFilteredView.CloseSourceFile()
            End If
            If openValidator IsNot Nothing Then
                openValidator.CloseSourceFile()
            End If
            CancelQueryOrXpath()
            DataIsDirty = False
            DeleteSwapFiles()
            xmlfile = String.Empty
            vScrollCount = 0
            filteredView = 0
            ClearDisplay()
            SetMenuState(True)
            xsdfile = ""
            schemaSet = Nothing

            statusStrip1.Items("Schemaname").Text = ""
            Me.ControlBox = True
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        Catch ex As NullReferenceException
            ShowMessage(ex.Message, programTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' When the document came from disk (state 2), rereads it. Readers are closed, OpenFile runs
    ''' with the loading indicator red until it returns, and the reader over the file is rebuilt.
    ''' For a new document (state 1) it saves instead.
    ''' </summary>
    Private Sub Menu_RefreshData(ByVal sender As Object, ByVal e As System.EventArgs)
        If sender IsNot Nothing Then
            errorTrace = sender.ToString
        End If
        If Debugger.IsAttached OrElse NativeMethods.unmanagedDebuggerPresent() Then
            Exit Sub
        End If

        statusStrip1.Items("Deleted").Text = String.Empty

        If filteredView = 2 AndAlso Not String.IsNullOrEmpty(xmlfile) Then
            Me.Cursor = Cursors.WaitCursor
            CancelQueryOrXpath()
            Try
                Try
                    If Not IsRegistered Then
                        ᢄ()
                    End If
                    tvFilteredView.CloseSourceFile()
                    If openValidator IsNot Nothing Then
                        openValidator.CloseSourceFile()
                    End If
                    statusStrip1.Items("LoadingIndicator").BackColor = Color.Red
                    OpenFile()
                    statusStrip1.Items("LoadingIndicator").BackColor = Color.LimeGreen
                    If String.IsNullOrEmpty(xmlfile) Then
                        Exit Try
                    End If
                    ' A cancelled query just ends the refresh; an error closes the document and
                    ' offers to reopen it.
                    If queryState = QueryStatus.CANCEL Then
                        queryState = QueryStatus.NONE
                        Exit Try
                    ElseIf queryState = QueryStatus.[ERROR] Then
                        queryState = QueryStatus.NONE
                        ' FileClose_Click empties xmlfile, so filenameHold carries the name into
                        ' the reopen.
                        Dim filenameHold As String = xmlfile
                        FileClose_Click(Nothing, Nothing)
                        xtv.Controls.Clear()
                        Dim response As DialogResult = MessageBox.Show(xmlfile & "Unable to update the treeview. The XML file needs to be closed and re-opened. Open now?", programTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If response = Windows.Forms.DialogResult.Yes Then
                            Me.Cursor = Cursors.WaitCursor
                            xmlfile = filenameHold
                            OpenFile()
                        End If
                        Me.Cursor = Cursors.Default
                        Exit Sub
                    End If
                    DataIsDirty = False
                    tvFilteredView.Dispose()
                    tvFilteredView = New TreeViewEx(xmlfile)
                Catch ex As UnauthorizedAccessException
                    ShowMessage(ex.Message, programTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Catch ex As IO.IOException
                    ' IO errors whose message names the open file are not shown.
                    If Not ex.Message.Contains(xmlfile) Then
                        ShowMessage(ex.Message, programTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Catch ex As System.ArgumentException
                    ShowMessage("Changes not saved due to an error." & Environment.NewLine & ex.Message, programTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Finally
                toolStripProgressBar.Value = 0 ' set to zero so that when called by readcompleted, neither progressbar.maximum or progressbar.value exceeds 100
                toolStripProgressBar.Minimum = 0
                toolStripProgressBar.Maximum = 0
                Me.Cursor = Cursors.Default
            End Try

        ElseIf filteredView = 1 Then
            Save_Xml_File(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Only saves, through Save_Xml_File, when a file has been loaded, a document is open from disk
    ''' or new, and it has a name.
    ''' </summary>
    Private Sub Menu_CollapseTree(ByVal sender As Object, ByVal e As System.EventArgs)
        If sender IsNot Nothing Then
            errorTrace = sender.ToString
        End If

        If Not sourceRead Then Exit Sub

        If filteredView = 2 OrElse filteredView = 1 Then
            If Not String.IsNullOrEmpty(xmlfile) Then
                Save_Xml_File(Nothing, Nothing)
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Nodes held by the segments before the first buffered one, so that adding a buffer key gives
    ''' the node's position in the whole file, the scroll bar's scale.
    ''' </summary>
    Private Function getCurrentPosition() As Integer
        If bufferedSegments Is Nothing OrElse bufferedSegments.Count = 0 Then Return 0
        ' CumNodeCount returns a Long; Math.Min keeps CInt from overflowing on very large files.
        Return CInt(Math.Min(CumNodeCount(CInt(bufferedSegments(0))), Integer.MaxValue))
    End Function

    ''' <summary>
    ''' Shows a new, unsaved document in the status bar (its name, its node count and the encoding
    ''' it will be saved in) and turns on the menus and buttons that work on a document.
    ''' </summary>
    Private Sub AddFormatChoice()
        SetMenuState(False)
        statusStrip1.Items("Filename").Text = "temp.xml"
        statusStrip1.Items("Filename").ToolTipText = "New document, not saved yet"
        ' FileNew_Click sets totalNodeCount to 2 first, so this reads "1 of 2 Nodes".
        statusStrip1.Items("Nodes").Text = "1 of " & String.Format("{0:N0}", totalNodeCount) & " Nodes"
        If defaultEnc IsNot Nothing Then
            statusStrip1.Items("EncodingName").Text = defaultEnc.BodyName
            statusStrip1.Items("EncodingName").ToolTipText = "Encoding: " & defaultEnc.EncodingName
        End If
    End Sub

End Class
