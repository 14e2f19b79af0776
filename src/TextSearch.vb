Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Text search over the document file. An XmlTextReader walks the file forward and each call to
''' NextMatch stops at the next tree node whose text holds Form1.textSearchString. The nodes are
''' counted the way the tree's list items are built (TreeViewEx.SegmentBytes and the list loader):
''' an element is one item, text directly after the start tag (and the end tag after that text) is
''' part of the element's item, other text, CDATA, comments, processing instructions, the XML
''' declaration, the DOCTYPE and end tags not joined to their element are items of their own, and
''' whitespace-only nodes are not items. So NodeCount - 1 is the node index of the match in the whole
''' file, as kept in the search grid's row tags and counted in Form1.storage column 4.
''' The search settings are read from the Form1 shared fields on every call: textSearchString,
''' textSearchCase, findContentOnly, textSearchXmlNodes, IgnoreTagNames, IgnoreAttributes and
''' textSearchPathNumber, and the file is Form1.xmlfile.
''' </summary>
Friend Class TextSearch

    ' Masks markup that must not be searched: it cannot be typed into a search string.
    Private Const Masked As Char = ChrW(0)

    Private reader As XmlTextReader
    Private failed As Boolean = False
    Private started As Boolean = False
    Private _isEOF As Boolean = False
    Private _matchValue As String = String.Empty
    Private _nodeCount As Long = 0L
    Private anyMatch As Boolean = False

    ' Items started so far in the file; the pending item has index itemsRead - 1.
    Private itemsRead As Long = 0L
    ' Items with a lower index are passed over without being searched.
    Private skipBelow As Long = 0L
    ' Index of the last item that was searched or passed over.
    Private lastItemDone As Long = -1L
    ' Index of the item of the last match.
    Private matchIndex As Long = -1L

    ' The item being built: its shown text, its searchable text and its kind.
    Private pending As Boolean = False
    Private pendingIndex As Long = -1L
    Private pendingKind As XmlNodeType = XmlNodeType.None
    Private pendingPathMatch As Boolean = True
    Private ReadOnly pendingShown As New StringBuilder
    Private ReadOnly pendingSearch As New StringBuilder

    ' The same flags SegmentBytes uses to decide whether text joins its element's item.
    Private isComplexText As Boolean = False
    Private parentIsElement As Boolean = False
    Private textRead As Boolean = False

    ' Element names from the root down to the current element, leaf first like Form1.PathList.
    Private ReadOnly pathStack As New Stack(Of String)
    ' Whether the element on top of the stack has the searched path.
    Private ReadOnly pathMatchStack As New Stack(Of Boolean)

    Friend Sub New()
    End Sub

#Region " Properties "

    Friend ReadOnly Property ReaderState() As ReadState
        Get
            If failed Then Return ReadState.Error
            If reader Is Nothing Then
                If started Then Return ReadState.Closed
                Return ReadState.Initial
            End If
            Return reader.ReadState
        End Get
    End Property

    ''' <summary>
    ''' True once the reader has reached the end of the file. Callers clear it after the user moves
    ''' to another node.
    ''' </summary>
    Friend Property IsEOF() As Boolean
        Get
            Return _isEOF
        End Get
        Set(ByVal value As Boolean)
            _isEOF = value
        End Set
    End Property

    ''' <summary>
    ''' The shown text of the node of the last match, or "" when NextMatch found none.
    ''' </summary>
    Friend Property MatchValue() As String
        Get
            Return _matchValue
        End Get
        Set(ByVal value As String)
            _matchValue = value
        End Set
    End Property

    ''' <summary>
    ''' After a match, the number of nodes up to and including the matched node. After the end of
    ''' the file, the number of nodes in the file (at least Form1.totalNodeCount), or -1 when this
    ''' search found no match at all.
    ''' </summary>
    Friend ReadOnly Property NodeCount() As Long
        Get
            Return _nodeCount
        End Get
    End Property

    ''' <summary>
    ''' The list key (linkedXmlKey) of the matched node in the buffered segments. It is worked out
    ''' when read, so it is right once the caller has loaded the segment that holds the match.
    ''' </summary>
    Friend ReadOnly Property LastMatchKey() As Integer
        Get
            If matchIndex < 0 Then Return -1
            Return KeyOfNodeIndex(matchIndex)
        End Get
    End Property

#End Region

#Region " Search "

    ''' <summary>
    ''' Finds the next node that holds the search text. startKey is the list key of the selected
    ''' node: a new Find Next starts at that node (after it once something was matched before), and
    ''' a running one skips forward to it when the user moved on past the reader; Find All starts at
    ''' the top of the document.
    ''' </summary>
    Friend Sub NextMatch(ByVal startKey As Integer)
        _matchValue = String.Empty
        If failed OrElse _isEOF AndAlso reader IsNot Nothing AndAlso reader.ReadState <> ReadState.Interactive Then
            EndOfSearch()
            Return
        End If
        Dim startIndex As Long = 0L
        If Not Form1.findAll Then
            startIndex = NodeIndexOfKey(startKey)
        End If
        If started AndAlso reader Is Nothing Then
            ' closed
            EndOfSearch()
            Return
        End If
        If Not started Then
            If Not Open() Then Return
            If Not Form1.findAll AndAlso startIndex > 0 AndAlso Form1.lastMatchKey >= 0 Then
                skipBelow = startIndex + 1
            Else
                skipBelow = Math.Max(0L, startIndex)
            End If
        ElseIf Not Form1.findAll AndAlso startIndex > lastItemDone Then
            ' The user moved past the reader: the nodes up to the selected one are not searched.
            skipBelow = Math.Max(skipBelow, startIndex + 1)
        End If
        ReadToNextMatch()
    End Sub

    ''' <summary>
    ''' Counts the matching nodes from the reader's position to the end of the file, or, in the
    ''' trial, to the searched fraction of the file. Returns -1 after an error.
    ''' </summary>
    Friend Function FindAllCountOnly() As Integer
        Dim count As Integer = 0
        Do
            NextMatch(0)
            If failed Then Return -1
            If Form1.queryState = 4 Then Exit Do
            If _nodeCount = -1L OrElse _matchValue = "" Then Exit Do
            If Not Form1.IsRegistered AndAlso _nodeCount >= Form1.totalNodeCount * Form1.maxTrialValidationFraction Then Exit Do
            count += 1
            ' Lets a Cancel click set queryState during a long count.
            If count Mod 100 = 0 Then Application.DoEvents()
        Loop While ReaderState = ReadState.Interactive
        Return count
    End Function

    Friend Sub Close()
        If reader IsNot Nothing Then
            reader.Close()
            reader = Nothing
        End If
        started = True
    End Sub

    Private Function Open() As Boolean
        started = True
        Try
            ' The file may be open elsewhere in the program, so others may read and write it.
            Dim fs As New FileStream(Form1.xmlfile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            If Form1.OptimizeParsing Then
                reader = New XmlTextReader(fs, New NoOpNameTable())
                reader.Namespaces = False
            Else
                reader = New XmlTextReader(fs)
            End If
            reader.WhitespaceHandling = WhitespaceHandling.All
            reader.EntityHandling = EntityHandling.ExpandCharEntities
            reader.ProhibitDtd = False
            reader.XmlResolver = Nothing
        Catch ex As Exception
            Fail(ex)
            Return False
        End Try
        Return True
    End Function

    Private Sub Fail(ByVal ex As Exception)
        Form1.errorTrace = "TextSearch: " & ex.Message
        failed = True
        If reader IsNot Nothing Then
            reader.Close()
            reader = Nothing
        End If
        EndOfSearch()
    End Sub

    Private Sub EndOfSearch()
        _isEOF = True
        _matchValue = String.Empty
        If anyMatch Then
            _nodeCount = Math.Max(itemsRead, Form1.totalNodeCount)
        Else
            _nodeCount = -1L
        End If
    End Sub

    Private Sub FoundMatch(ByVal shown As String, ByVal index As Long)
        anyMatch = True
        matchIndex = index
        _matchValue = shown
        _nodeCount = index + 1L
    End Sub

    ''' <summary>
    ''' Reads nodes until an item that holds the search text is complete, or to the end of the
    ''' file. Cancel (queryState 4) stops the read with no match.
    ''' </summary>
    Private Sub ReadToNextMatch()
        Dim readCount As Integer = 0
        Try
            While reader.Read()
                If ReadNode() Then Return
                readCount += 1
                If readCount Mod 1000 = 0 AndAlso Form1.queryState = 4 Then
                    _matchValue = String.Empty
                    Return
                End If
            End While
            ' End of file: the last item is complete.
            If FlushPending() Then
                _isEOF = True
                Return
            End If
            EndOfSearch()
        Catch ex As XmlException
            Fail(ex)
        Catch ex As IOException
            Fail(ex)
        Catch ex As UnauthorizedAccessException
            Fail(ex)
        Catch ex As ArgumentException
            Fail(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles one reader node. Returns True when it completed an item that matched.
    ''' </summary>
    Private Function ReadNode() As Boolean
        Dim matched As Boolean = False
        Select Case reader.NodeType

            Case XmlNodeType.Element
                matched = FlushPending()
                Dim emptyElement As Boolean = reader.IsEmptyElement
                While pathStack.Count > reader.Depth
                    pathStack.Pop()
                    pathMatchStack.Pop()
                End While
                pathStack.Push(reader.Name)
                pathMatchStack.Push(IsSearchedPath())
                StartItem(XmlNodeType.Element, pathMatchStack.Peek())
                AppendElementMarkup(emptyElement)
                If emptyElement Then
                    isComplexText = False
                    parentIsElement = False
                    pathStack.Pop()
                    pathMatchStack.Pop()
                Else
                    isComplexText = True
                    parentIsElement = True
                End If
                textRead = False

            Case XmlNodeType.Text
                If parentIsElement AndAlso isComplexText Then
                    ' text right after the start tag is part of the element's item
                    textRead = True
                    AppendContent(reader.Value)
                Else
                    matched = FlushPending()
                    StartItem(XmlNodeType.Text, ParentPathMatches())
                    AppendContent(reader.Value)
                    textRead = False
                End If

            Case XmlNodeType.EntityReference
                If pending AndAlso (pendingKind = XmlNodeType.Element OrElse pendingKind = XmlNodeType.Text) Then
                    pendingShown.Append("&" & reader.Name & ";")
                    If ContentSearched(pendingKind) Then pendingSearch.Append("&" & reader.Name & ";")
                End If

            Case XmlNodeType.EndElement
                If textRead AndAlso pending AndAlso pendingKind = XmlNodeType.Element Then
                    ' the end tag joins the element's item after its text
                    AppendMarkup("</", False)
                    AppendMarkup(reader.Name, True)
                    AppendMarkup(">", False)
                Else
                    matched = FlushPending()
                    StartItem(XmlNodeType.EndElement, ParentPathMatches())
                    AppendMarkup("</", False)
                    AppendMarkup(reader.Name, True)
                    AppendMarkup(">", False)
                End If
                If pathStack.Count > 0 AndAlso pathStack.Count > reader.Depth Then
                    While pathStack.Count > reader.Depth
                        pathStack.Pop()
                        pathMatchStack.Pop()
                    End While
                End If
                textRead = False
                isComplexText = False
                parentIsElement = False

            Case XmlNodeType.CDATA
                matched = FlushPending()
                StartItem(XmlNodeType.CDATA, ParentPathMatches())
                AppendMarkup("<![CDATA[", False)
                AppendContent(reader.Value)
                AppendMarkup("]]>", False)
                isComplexText = False
                textRead = False

            Case XmlNodeType.Comment
                matched = FlushPending()
                StartItem(XmlNodeType.Comment, ParentPathMatches())
                AppendMarkup("<!--", False)
                AppendContent(reader.Value)
                AppendMarkup("-->", False)
                isComplexText = False
                textRead = False

            Case XmlNodeType.ProcessingInstruction
                matched = FlushPending()
                StartItem(XmlNodeType.ProcessingInstruction, ParentPathMatches())
                AppendMarkup("<?" & reader.Name & " " & reader.Value & "?>", False)
                isComplexText = False
                textRead = False

            Case XmlNodeType.XmlDeclaration
                matched = FlushPending()
                StartItem(XmlNodeType.XmlDeclaration, ParentPathMatches())
                AppendMarkup("<?xml " & reader.Value & "?>", False)
                isComplexText = False
                textRead = False

            Case XmlNodeType.DocumentType
                matched = FlushPending()
                StartItem(XmlNodeType.DocumentType, ParentPathMatches())
                AppendMarkup("<!DOCTYPE " & reader.Name & If(String.IsNullOrEmpty(reader.Value), "", " [" & reader.Value & "]") & ">", False)
                isComplexText = False
                textRead = False

        End Select
        Return matched
    End Function

    Private Sub StartItem(ByVal kind As XmlNodeType, ByVal pathMatch As Boolean)
        pending = True
        pendingIndex = itemsRead
        itemsRead += 1L
        pendingKind = kind
        pendingPathMatch = pathMatch
        pendingShown.Length = 0
        pendingSearch.Length = 0
    End Sub

    ''' <summary>
    ''' Searches the finished pending item. Returns True on a match.
    ''' </summary>
    Private Function FlushPending() As Boolean
        If Not pending Then Return False
        pending = False
        lastItemDone = pendingIndex
        If pendingIndex < skipBelow OrElse Not pendingPathMatch Then Return False
        Dim text As String = Form1.textSearchString
        If String.IsNullOrEmpty(text) Then Return False
        Dim searched As String = pendingSearch.ToString()
        If Not Form1.textSearchCase Then
            searched = searched.ToLower()
            text = text.ToLower()
        End If
        If searched.IndexOf(text, StringComparison.Ordinal) >= 0 Then
            FoundMatch(pendingShown.ToString(), pendingIndex)
            Return True
        End If
        Return False
    End Function

    Private Sub AppendElementMarkup(ByVal emptyElement As Boolean)
        AppendMarkup("<", False)
        AppendMarkup(reader.Name, True)
        If reader.HasAttributes Then
            Dim quote As String
            reader.MoveToFirstAttribute()
            Do
                quote = reader.QuoteChar.ToString()
                AppendMarkup(" ", False)
                AppendMarkup(reader.Name, True)
                AppendMarkup("=" & quote, False)
                Dim value As String = reader.Value
                pendingShown.Append(Form1.ContractEntities(value.Replace(ControlChars.CrLf, ControlChars.Lf)))
                If MarkupSearched() AndAlso Not Form1.IgnoreAttributes Then
                    pendingSearch.Append(value)
                Else
                    pendingSearch.Append(Masked)
                End If
                AppendMarkup(quote, False)
            Loop While reader.MoveToNextAttribute()
            reader.MoveToElement()
        End If
        AppendMarkup(If(emptyElement, " />", ">"), False)
    End Sub

    ''' <summary>
    ''' Appends markup to the item. isName marks element and attribute names, which Ignore Tag
    ''' Names leaves out of the search.
    ''' </summary>
    Private Sub AppendMarkup(ByVal markup As String, ByVal isName As Boolean)
        pendingShown.Append(markup)
        If MarkupSearched() AndAlso Not (isName AndAlso Form1.IgnoreTagNames) Then
            pendingSearch.Append(markup)
        Else
            pendingSearch.Append(Masked)
        End If
    End Sub

    Private Sub AppendContent(ByVal value As String)
        value = value.Replace(ControlChars.CrLf, ControlChars.Lf)
        If pendingKind = XmlNodeType.CDATA OrElse pendingKind = XmlNodeType.Comment Then
            pendingShown.Append(value)
        Else
            pendingShown.Append(Form1.ContractEntities(value))
        End If
        If ContentSearched(pendingKind) Then
            pendingSearch.Append(value)
        Else
            pendingSearch.Append(Masked)
        End If
    End Sub

    ''' <summary>
    ''' When a content box of the search dialog is checked (or findContentOnly is set), only the
    ''' content of the checked node types is searched and no markup.
    ''' </summary>
    Private Shared Function ContentOnly() As Boolean
        Return Form1.findContentOnly OrElse Form1.textSearchXmlNodes.Text OrElse _
            Form1.textSearchXmlNodes.Comment OrElse Form1.textSearchXmlNodes.Cdata
    End Function

    Private Shared Function MarkupSearched() As Boolean
        Return Not ContentOnly()
    End Function

    Private Shared Function ContentSearched(ByVal kind As XmlNodeType) As Boolean
        If Not ContentOnly() Then Return True
        Select Case kind
            Case XmlNodeType.Comment
                Return Form1.textSearchXmlNodes.Comment
            Case XmlNodeType.CDATA
                Return Form1.textSearchXmlNodes.Cdata
            Case XmlNodeType.Element, XmlNodeType.Text
                Return Form1.textSearchXmlNodes.Text OrElse Form1.findContentOnly
        End Select
        Return False
    End Function

#End Region

#Region " Paths and keys "

    ''' <summary>
    ''' With a path search (Form1.textSearchPathNumber, an index into Form1.PathList), only
    ''' elements with that path, and the text, comments and CDATA directly inside them, match.
    ''' </summary>
    Private Shared Function PathSearchOn() As Boolean
        Return Form1.textSearchPathNumber >= 0 AndAlso Form1.ProcessXmlPaths AndAlso _
            Form1.PathList IsNot Nothing AndAlso Form1.textSearchPathNumber < Form1.PathList.Count
    End Function

    Private Function IsSearchedPath() As Boolean
        If Not PathSearchOn() Then Return True
        Dim wanted As String() = Form1.PathList(Form1.textSearchPathNumber)
        Dim current As String() = pathStack.ToArray()
        If wanted.Length <> current.Length Then Return False
        For i As Integer = 0 To wanted.Length - 1
            If wanted(i) <> current(i) Then Return False
        Next
        Return True
    End Function

    Private Function ParentPathMatches() As Boolean
        If Not PathSearchOn() Then Return True
        If pathMatchStack.Count = 0 Then Return False
        Return pathMatchStack.Peek()
    End Function

    ''' <summary>
    ''' Turns a list key of the buffered segments into the node index in the whole file.
    ''' </summary>
    Private Shared Function NodeIndexOfKey(ByVal key As Integer) As Long
        If key < 0 Then Return 0L
        Dim storage As String(,) = Form1.storage
        Dim buffered As List(Of Integer) = Form1.bufferedSegments
        If storage Is Nothing OrElse buffered Is Nothing OrElse buffered.Count = 0 Then Return key
        Try
            Dim listStart As Long = 0L
            For Each segment As Integer In buffered
                Dim count As Long = SegmentNodes(segment)
                If key < listStart + count OrElse segment = buffered(buffered.Count - 1) Then
                    Return SegmentStartIndex(segment) + (key - listStart)
                End If
                listStart += count
            Next
        Catch ex As FormatException
        Catch ex As IndexOutOfRangeException
        End Try
        Return key
    End Function

    ''' <summary>
    ''' Turns a node index in the whole file into the list key it has once its segment is buffered.
    ''' </summary>
    Private Shared Function KeyOfNodeIndex(ByVal index As Long) As Integer
        Dim storage As String(,) = Form1.storage
        If storage Is Nothing OrElse Form1.bufferedSegments Is Nothing OrElse Form1.bufferedSegments.Count = 0 Then
            Return CInt(index)
        End If
        Try
            Dim start As Long = 0L
            For segment As Integer = 0 To Form1.segmentCount
                Dim count As Long = SegmentNodes(segment)
                If index < start + count OrElse segment = Form1.segmentCount Then
                    If Not Form1.bufferedSegments.Contains(segment) Then Return CInt(index - start)
                    Return Form1.BufferSegmentIndex(segment) + CInt(index - start)
                End If
                start += count
            Next
        Catch ex As FormatException
        Catch ex As IndexOutOfRangeException
        End Try
        Return CInt(index)
    End Function

    Private Shared Function SegmentNodes(ByVal segment As Integer) As Long
        Dim value As String = Form1.storage(segment, 4)
        If String.IsNullOrEmpty(value) Then Return 0L
        Return Convert.ToInt64(value)
    End Function

    Private Shared Function SegmentStartIndex(ByVal segment As Integer) As Long
        Dim start As Long = 0L
        For i As Integer = 0 To segment - 1
            start += SegmentNodes(i)
        Next
        Return start
    End Function

#End Region

End Class
