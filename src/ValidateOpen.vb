' Parses an XML file with a forward-only XmlReader, validating it as it reads when
' Form1.IsValidateOnOpen is set, and turns nodes into ListBox strings of markup followed by
' "&v=...&" metadata. LoadInitialList fills the list until about ds entries and stops only at a
' point where the tree can be split; when under 50,000 bytes of the file remain, GetXmlSetBuffer
' appends the rest. Otherwise SegmentStartByteOffsets carries on with the same reader sr and
' FileStream fr, so it depends on LoadInitialList having run first on the same instance and on the
' Initial* fields it stored. For each further segment, GetSegmentStartArrayTable counts nodes and
' end tags and collects the tags that cross the segment's edges, and the results go into rows of
' Form1.storage. Errors and counters go back to the caller through Form1's fields.
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema

''' <summary>
''' sr and fr are opened in LoadInitialList and read further by SegmentStartByteOffsets, so both
''' calls need the same instance.
''' </summary>
Public Class ValidateOpen

#Region " Class Variables, Properties, Constructors "
    'state constants:
    Private Const InitialState As Integer = 0
    Private Const InElement As Integer = 1
    Private Const InDocType As Integer = 2
    Private Const Processed As Integer = 3
    Private Const Unknown As Integer = 4
    Private Const InBadElement As Integer = 5
    Private Const InCdata As Integer = 6
    Private Const InProcessingInstruction As Integer = 7
    Private Const InComment As Integer = 8
    Private Const InEntity As Integer = 9
    Private Const InStartElement As Integer = 10

    ''' <summary>
    ''' Created only in New(xmlfile). It is used for FindDocType on a DOCTYPE node and for
    ''' CreateStub after segmentation.
    ''' </summary>
    Private rt As TreeViewEx
    ''' <summary>
    ''' Set when the node just read is a self-closing element, which is one of the node kinds where
    ''' LoadInitialList may stop filling the list.
    ''' </summary>
    Private InEmptyElementTag As Boolean
    ''' <summary>
    ''' Allows one reload with a smaller ds. LoadInitialList sets it before its second pass and
    ''' exits after that pass.
    ''' </summary>
    Private IsBufferReduced As Boolean
    ''' <summary>
    ''' True after a non-empty start tag. An end tag or an empty element clears it.
    ''' </summary>
    Private IsElementStarted As Boolean
    ''' <summary>
    ''' Reader over the whole file, created in LoadInitialList with the validation settings and
    ''' callback. It is left open at the stop point so that GetXmlSetBuffer or
    ''' SegmentStartByteOffsets can continue from it.
    ''' </summary>
    Private sr As XmlReader
    Private dataBufferCount As Integer
    ''' <summary>
    ''' Running count of counted nodes, end tags included. LoadInitialList sets it to the list
    ''' length before returning, and SegmentStartByteOffsets takes per-segment node counts as
    ''' differences of it.
    ''' </summary>
    Private xn As Long
    ''' <summary>
    ''' Elements read one level below the root, across the initial list and all segments. It is
    ''' copied to Form1.DEChildCount at the end.
    ''' </summary>
    Private DEChildCount As Long
    ''' <summary>
    ''' Counts the same nodes as xn except end tags, which add to xn only.
    ''' </summary>
    Private xmlNodeCount As Long

    ''' <summary>
    ''' Snapshot taken at the end of LoadInitialList. SegmentStartByteOffsets writes the end-tag
    ''' total, node count, stop byte and node level into rows 0 and 1 of Form1.storage.
    ''' </summary>
    Private InitialElementCount As Integer
    Private InitialEndTagCount As Integer
    Private InitialNodeCount As Integer
    Private InitialStartByte As Long
    Private InitialNodeLevel As Integer
    Private EndElementCount As Integer
    Private StartElementCount As Integer
    Private EmptyElementCount As Integer
    ''' <summary>
    ''' Opened on the same file separately from sr. The TreeViewEx Find* calls and FindDocType
    ''' receive it, and its Position is stored as segment start bytes and error offsets.
    ''' </summary>
    Private fr As IO.FileStream
    ''' <summary>
    ''' Path id last returned by TreeViewEx.AddPathToList. It is written into an element entry's p=
    ''' field.
    ''' </summary>
    Private xnode As Integer
    ''' <summary>
    ''' Target number of entries per list or segment. It starts at Form1.bufferSize, may be divided
    ''' in LoadInitialList for large files, and also sets the row count of Form1.storage.
    ''' </summary>
    Private ds As Integer = Form1.bufferSize
    Private XmlSet As List(Of String) = New List(Of String)

    Private quote As String = String.Empty
    Private lastNode As String = String.Empty
    ''' <summary>
    ''' Holds EndElement and is never reassigned in this class. The stop tests compare the current
    ''' node type with it.
    ''' </summary>
    Private nodeType As XmlNodeType = XmlNodeType.EndElement
    ''' <summary>
    ''' Semicolon-delimited set of path ids, such as ";3;5;". The delimiters on both sides let
    ''' Contains(";3;") match whole ids only, so 13 is not taken for 3. GetSegmentStartArrayTable
    ''' resets it for each segment.
    ''' </summary>
    Private paths As New StringBuilder
    Private tpp As New Stack(Of String)
    ''' <summary>
    ''' Shared flag, set when an XmlException message mentions the end tag of Form1.rootNode. This
    ''' class sets it but never clears it.
    ''' </summary>
    Friend Shared IsRootEndtagInMsg As Boolean = False
    ''' <summary>
    ''' Set to 0 when the initial load or GetXmlSetBuffer fails. A failure during segmentation sets
    ''' TreeViewEx.errorSegment instead.
    ''' </summary>
    Friend Shared errorSegment As Integer = 0
    ''' <summary>
    ''' Markup of the last start tag read, without metadata, in LoadInitialList and GetXmlSetBuffer.
    ''' GetSegmentStartArrayTable stores only the element name.
    ''' </summary>
    Friend Shared lastElementRead As String = String.Empty
    ''' <summary>
    ''' List index of the first element one level below the root. Both this field and firstL1ETS
    ''' become -1 at the first end tag at depth 1 while firstL1ETS is still 0. Being Shared, neither
    ''' is reset by a new instance.
    ''' </summary>
    Friend Shared firstL1NodeIndex As Integer = 0
    Friend Shared firstL1ETS As Integer = 0

    ''' <summary>
    ''' Leaves fr, rt and quote unset. LoadInitialList opens fr itself, but rt is created only by
    ''' the other constructor and is needed for a DOCTYPE node and for CreateStub.
    ''' </summary>
    Public Sub New()
        InitializeVariables()
    End Sub

    ''' <summary>
    ''' Opens the file for reading with read sharing and creates rt. LoadInitialList closes this
    ''' stream and reopens the file before reading.
    ''' </summary>
    Public Sub New(ByVal xmlfile As String)
        InitializeVariables()
        fr = New IO.FileStream(xmlfile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        quote = Form1.quoteChr
        rt = New TreeViewEx

    End Sub

    Private Sub InitializeVariables()
    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Returns the number of list entries loaded. It returns 0 when the encoding is refused, a
    ''' remote read fails, memory runs out or another non-XML error occurs. XmlExceptions are
    ''' rethrown after Form1's error fields are filled.
    ''' </summary>
    Public Function InitialLoadList(ByVal XmlFile As String, ByVal topList As ListBox) As Long
        Dim j As Long = LoadInitialList(XmlFile, topList)
        Return j
    End Function

#End Region

#Region " Private Methods "
    ''' <summary>
    ''' Fills xtList in document order. Text, entity references and end tags may be merged into the
    ''' preceding element entry instead of getting their own. The outer loop runs at most twice: a
    ''' second pass follows only when the stop position lies beyond 20,000,000 bytes, so that ds was
    ''' divided.
    ''' </summary>
    Private Function LoadInitialList(ByVal XmlFile As String, ByVal xtList As ListBox) As Long
        'load the list box with xml data on initial load. The buffer is small
        '   to get a list fast. If little of the file is left, the rest of the file is
        '   loaded as well. All pertinent data structures loaded.
        Dim nodeLevelCounter As Integer
        ' Each pass starts again from the top of the file with a new fr, a new sr, a new node
        ' stack and reset counters, so the second pass repeats the first with the smaller ds.
        While True
            Dim cdataCount As Integer = 0
            Dim StartByte As Long = 0
            ' Counts entries added in this pass. Merges subtract one, because a merge removes the
            ' last entry and the combined entry is added back later.
            dataBufferCount = 0
            XmlSet = New List(Of String)
            XmlSet.Add("nbsp")
            Dim lastRecordOnBuffer As String = String.Empty
            Dim nodes As New Stack
            Dim endQuote As String = String.Empty
            Dim previousNode As String = String.Empty
            Dim nodeValue As String = String.Empty

            'initialize source vars and read first xml piece
            quote = Form1.quoteChr
            EndElementCount = 0
            StartElementCount = 0
            EmptyElementCount = 0
            ' Closes the stream left by the constructor or by the first pass before the file is
            ' reopened.
            If fr IsNot Nothing Then fr.Close()
            fr = New IO.FileStream(XmlFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            xn = 0
            Dim IsBadElement As Boolean = False
            Dim leftOverNodeBeforeText As String = String.Empty
            Dim attributestring As New System.Text.StringBuilder
            Dim nodeString As String = String.Empty
            Dim currentNode As String = String.Empty
            Dim longval As String = String.Empty
            nodeLevelCounter = 0
            Dim filePosition As Long = 0

            'verify encoding, etc
            Using xtrTemp As XmlTextReader = New XmlTextReader(XmlFile)
                ' DTDs are allowed in this pre-scan, while a null XmlResolver keeps it from
                ' fetching external resources.
                xtrTemp.ProhibitDtd = False
                xtrTemp.XmlResolver = Nothing
                Try
                    ' The pre-scan stops at the first element, where the reader's Encoding is
                    ' known. When Form1.rootNode is already set, the Exit While is skipped and the
                    ' scan reads on to the end of the file.
                    While (xtrTemp.Read())
                        If xtrTemp.NodeType = XmlNodeType.Element Then

                            'we support 3 encodings
                            Form1.enc = xtrTemp.Encoding
                            ' A missing encoding defaults to UTF-8. Any body name other than
                            ' utf-8, utf-16, iso-8859-1 or one starting with UNICODE is refused
                            ' with 0 before sr is created.
                            If Form1.enc Is Nothing Then
                                Form1.enc = System.Text.Encoding.UTF8
                            ElseIf Form1.enc.BodyName <> "utf-8" And Form1.enc.BodyName <> "utf-16" And Form1.enc.BodyName <> "iso-8859-1" And Not Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then
                                MessageBox.Show("utf-8, utf-16, unicode big endian and iso-8859-1 encoding only. This file is: " & Form1.enc.BodyName, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                fr.Close()
                                xtrTemp.Close()
                                Return 0
                            End If
                            'get root node and namespace
                            If String.IsNullOrEmpty(Form1.rootNode) Then
                                ' The root name and namespace come from the first element only
                                ' when rootNode is empty; the reload pass clears it so it is read
                                ' again.
                                Form1.rootNode = xtrTemp.Name
                                Form1.rootNodeNamespace = xtrTemp.NamespaceURI
                                Exit While
                            End If
                        End If
                    End While

                Catch xe As XmlException
                    'the xml file could not be read. This is a basic data
                    '   issue and the file is immediately closed because of this
                    Form1.segmentCount = 0
                    ' Before the exception is rethrown, storage is reset to a single row whose
                    ' start byte is "0".
                    Form1.storage = New String(0, Form1.Storage_Size - 1) {}
                    Form1.storage(0, 1) = "0"
                    xtrTemp.Close()
                    fr.Close()
                    fr.Dispose()
                    Throw xe

                Catch we As System.Net.WebException
                    ' Raised when the file name is a URL that cannot be fetched. The method then
                    ' returns 0 instead of throwing.
                    xtrTemp.Close()
                    fr.Close()
                    fr.Dispose()
                    MessageBox.Show(we.Message & Environment.NewLine & "Check remote connection and verify URL.")
                    Return 0

                Finally
                    xtrTemp.Close()
                End Try
            End Using

            'prepare reader settings
            Dim xrs As New Xml.XmlReaderSettings()

            'no hashing if optimized parsing
            If Form1.OptimizeParsing Then
                ' NoOpNameTable replaces the reader's default name table only when
                ' Form1.OptimizeParsing is set.
                xrs.NameTable = New NoOpNameTable()
            End If
            ' With CheckCharacters, characters outside the XML character range raise an
            ' XmlException, which ends the load through the catch below.
            xrs.CheckCharacters = True

            If Form1.ProhibitDtd Then
                xrs.ProhibitDtd = True
            Else
                xrs.ProhibitDtd = False
            End If

            If Form1.IgnoreDtdValidate And Not Form1.ProcessSchemaLocation Then
                ' External DTDs and schema locations are left unresolved. When
                ' ProcessSchemaLocation is on, the default resolver is kept even if
                ' IgnoreDtdValidate is set.
                xrs.XmlResolver = Nothing
            End If

            If Form1.IsValidateOnOpen Then

                ' Validation starts as DTD. It switches to Schema when a schema set is loaded or
                ' when inline or location schemas are to be processed.
                xrs.ValidationType = ValidationType.DTD
                If (Form1.schemaSet IsNot Nothing AndAlso Form1.schemaSet.Count > 0) OrElse Form1.ProcessInlineSchema OrElse Form1.ProcessSchemaLocation Then
                    xrs.ValidationType = ValidationType.Schema
                    xrs.Schemas = Form1.schemaSet
                End If
                ' Flags are rebuilt from None on each pass. ReportValidationWarnings is added in
                ' every case here, so warnings reach ValidationCallback along with errors.
                xrs.ValidationFlags = XmlSchemaValidationFlags.None
                If Form1.ProcessInlineSchema Then
                    xrs.ValidationFlags = xrs.ValidationFlags Or XmlSchemaValidationFlags.ProcessInlineSchema
                End If
                If Form1.ProcessSchemaLocation Then
                    xrs.ValidationFlags = xrs.ValidationFlags Or XmlSchemaValidationFlags.ProcessSchemaLocation
                End If
                xrs.ValidationFlags = xrs.ValidationFlags Or XmlSchemaValidationFlags.ReportValidationWarnings
                If Form1.ProcessIdentityConstraints Then
                    xrs.ValidationFlags = xrs.ValidationFlags Or XmlSchemaValidationFlags.ProcessIdentityConstraints
                End If
                If Form1.AllowXmlAttributes Then
                    xrs.ValidationFlags = xrs.ValidationFlags Or XmlSchemaValidationFlags.AllowXmlAttributes
                End If
                ' sr opens the file by name, apart from fr, and closes that input when it is
                ' closed.
                xrs.CloseInput = True
                ' Validation events arrive through ValidationCallback during sr.Read, which ties
                ' their reported position to Form1.validateNodeCount.
                AddHandler xrs.ValidationEventHandler, New System.Xml.Schema.ValidationEventHandler(AddressOf ValidationCallback)
            End If

            sr = XmlReader.Create(XmlFile, xrs)

            Dim loopCount As Integer = 0
            ' Seeds the id set with its leading delimiter.
            paths.Append(";")
            ' End-tag counts for depths 0 to 9; deeper end tags are not counted. Once the buffer
            ' is full, these counts pick the depth at which a split is allowed.
            Dim lvlContainSiblings As New List(Of Integer)
            For i As Integer = 1 To 10
                lvlContainSiblings.Add(0)
            Next
            Dim NodeNumber As Integer = 0
            ' The root is counted up front because the loop below counts only elements with Depth
            ' > 0.
            StartElementCount = 1
            ' Bytes per character passed to the TreeViewEx Find* calls: 2 for utf-16 and UNICODE
            ' encodings, 1 otherwise.
            Dim bpInt As Integer = 1
            StartByte = 0
            If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper().StartsWith("UNICODE") Then
                bpInt = 2
            End If

            'skip any byte order mark
            Dim fl As Long = fr.Length
            ' Skips leading bytes above 128. For a UTF-8 file starting EF BB BF 3C, the loop reads
            ' three high bytes, stops on 3C one byte past it, and Seek(-1) steps back onto it.
            Dim filepos As Integer = fr.ReadByte()
            If filepos > 128 Then
                While filepos > 128
                    filepos = fr.ReadByte
                End While

                ' The step back is one byte for big-endian Unicode and UTF-8 and two bytes for
                ' little-endian Unicode. For other encodings, fr stays where the loop stopped.
                If Form1.enc Is System.Text.Encoding.BigEndianUnicode OrElse Form1.enc.BodyName = "utf-8" Then
                    fr.Seek(-1, IO.SeekOrigin.Current)
                ElseIf Form1.enc Is System.Text.Encoding.Unicode Then
                    fr.Seek(-2, IO.SeekOrigin.Current)
                End If
            Else
                ' When the first byte is not high, the single byte read is undone by returning to
                ' the start.
                fr.Seek(0, IO.SeekOrigin.Begin)
            End If

            ' Each element, end tag, CDATA section and comment read from sr is followed by a
            ' TreeViewEx call that receives fr. The fr.Position at the stop point later becomes
            ' segment 1's start byte.
            While Not sr.EOF
                Try

                    sr.Read()
                    'XmlTextWriter has XmlConformanceLevel.Document option to do this, but no reader has this property
                    If sr.NodeType = XmlNodeType.Whitespace Or sr.NodeType = XmlNodeType.SignificantWhitespace Then
                        'hold the whitespaces if part of text or select all would remove
                        leftOverNodeBeforeText += sr.Value
                        ' Whitespace never gets its own entry. It builds up and is prefixed to the
                        ' next entry added, then cleared.
                        Continue While
                    End If
                    ' Per-node scratch is cleared here. If currentNode is still empty at the end
                    ' of the iteration, nothing is added to the list.
                    InEmptyElementTag = False
                    currentNode = String.Empty
                    attributestring.Length = 0
                    previousNode = String.Empty
                    Dim QuoteType As String = "'"

                    Select Case sr.NodeType
                        Case XmlNodeType.Element
                            ' The returned value becomes the entry's b= field and is tested
                            ' against 50,000,000 in the stop rule.
                            StartByte = TreeViewEx.FindStartElement(fr, bpInt, fl)

                            ' GetPathsArray trims Form1.PathAxes to the ancestors at this depth
                            ' before pushing. It therefore has to run for every element in
                            ' document order, or a child would inherit a stale name.
                            If Form1.ProcessXmlPaths Then
                                'get paths as will always reside on buffers
                                xnode = TreeViewEx.AddPathToList(GetPathsArray)
                                If Not paths.ToString.Contains(";" & xnode.ToString & ";") Then
                                    paths.Append(xnode.ToString & ";")
                                End If
                            End If

                            If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                            If sr.Depth > 0 Then
                                StartElementCount += 1
                            End If
                            xn += 1
                            xmlNodeCount += 1
                            If sr.IsEmptyElement Then EmptyElementCount += 1
                            longval = sr.NodeType.ToString
                            ' nodeLevelCounter is 1 exactly while the root's children are being
                            ' read. The first such element gets dataBufferCount, which is the
                            ' index its entry will receive, unless firstL1NodeIndex is already
                            ' set.
                            If nodeLevelCounter = 1 Then
                                DEChildCount += 1
                                If firstL1NodeIndex = 0 Then firstL1NodeIndex = dataBufferCount
                            End If

                            ' A self-closing element adds no level and pushes nothing. An open
                            ' non-root element is pushed so that its end tag can pop it.
                            If sr.IsEmptyElement Then
                                InEmptyElementTag = True
                                IsElementStarted = False
                                endQuote = " />"
                            Else
                                IsElementStarted = True
                                endQuote = ">"
                                If sr.Depth > 0 Then
                                    'knock off closing tag stack
                                    nodes.Push(sr.Name)
                                End If
                            End If
                            ' With attributes, the tag stays open after a space and ">" or " />"
                            ' follows the attributes; without them, it is closed here. For
                            ' example, <br a="x"/> becomes "<br " + a="x" + " />".
                            currentNode = "<" & sr.Name & If(sr.HasAttributes, " ", endQuote)
                            Dim quoteCharacter As Char
                            If sr.HasAttributes Then
                                'attributes are contained within the startElement start and end index
                                sr.MoveToFirstAttribute()
                                ' Each attribute is written as name, "=", quote, value, quote, and
                                ' a space, using the quote character found in the source.
                                Do
                                    quoteCharacter = sr.QuoteChar
                                    QuoteType = quoteCharacter.ToString
                                    'read the attribute name and values
                                    attributestring.Append(sr.Name & "=" & QuoteType)

                                    ' ReadAttributeValue splits the value into text and
                                    ' entity-reference parts. Entity references are written back
                                    ' as &name; rather than expanded.
                                    Do While sr.ReadAttributeValue()
                                        Select Case sr.NodeType
                                            ' In text parts, CRLF is reduced to LF before
                                            ' ContractEntities. GetXmlSetBuffer does not make this
                                            ' replacement.
                                            Case XmlNodeType.Text
                                                'these will combine to produce the attribute value
                                                attributestring.Append(Form1.ContractEntities(sr.Value.Replace(vbCrLf, vbLf)))
                                            Case XmlNodeType.EntityReference
                                                attributestring.Append("&" & sr.Name & ";")
                                        End Select
                                    Loop

                                    attributestring.Append(QuoteType & " ") 'one space between multiple attributes
                                Loop While sr.MoveToNextAttribute()
                            End If
                            'knock off the last space
                            If attributestring.Length > 0 Then
                                ' Drops the trailing space after the last attribute, so 'a="1"
                                ' b="2" ' becomes 'a="1" b="2"' before the closing bracket is
                                ' added.
                                attributestring.Remove(attributestring.Length - 1, 1)
                            End If
                            'add closing quote
                            If attributestring.Length > 0 Then
                                attributestring.Append(endQuote)
                            End If
                            ' Holds the markup only, because the metadata is appended on the next
                            ' line.
                            lastElementRead = currentNode & attributestring.ToString          'used when in bad element as point of reference for subsequent data
                            ' Entry format: v= is the level, nodetype= the node kind, t= whether
                            ' text was merged in, a= whether attributes exist, p= the path id and
                            ' b= the value from FindStartElement. For <book id="1"> at level 1
                            ' this gives <book
                            ' id="1">&v=1&e=true&nodetype=Element&t=false&a=true&l=1&p=...&b=...&.
                            attributestring.Append("&v=" & Convert.ToString(nodeLevelCounter) & "&e=true&nodetype=" & longval & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&p=" & xnode.ToString() & "&b=" & StartByte.ToString() & "&")
                            ' The level is written before the increment, so the root's entry gets
                            ' v=0 and its children get v=1.
                            If IsElementStarted Then nodeLevelCounter += 1
                            IsBadElement = False

                        Case XmlNodeType.Text
                            'some text has member entities. This will make sure they display as they would in the source xml, if necessary
                            'we check for badelement if concatenating text with element
                            nodeValue = Form1.ContractEntities(sr.Value)
                            ' The last list entry decides whether this text joins it.
                            currentNode = xtList.Items.Item(xtList.Items.Count - 1).ToString
                            ' An open start tag with no text yet takes the text, so <name>
                            ' followed by Bob becomes <name>Bob&v=... with t=true. The entry is
                            ' removed here and added back, combined, at the end of the iteration.
                            If currentNode.Contains("nodetype=Element") AndAlso currentNode.Contains("t=false") AndAlso Not currentNode.Contains("/>&v=") Then
                                'bad start tag (text is concatenated with element data)
                                currentNode = currentNode.Insert(currentNode.IndexOf("&v="), nodeValue)
                                currentNode = currentNode.Replace("t=false", "t=true")
                                xtList.Items.RemoveAt(xtList.Items.Count - 1)
                                ' Keeps dataBufferCount equal to the list length, since the same
                                ' entry is added back below.
                                dataBufferCount -= 1
                                IsBadElement = True

                            Else
                                'may be bad text, and not bad element
                                If currentNode.Contains("nodetype=Text") OrElse IsBadElement Then
                                    ' Text following an entity reference, or further text inside a
                                    ' merged element, is inserted into the last entry in place.
                                    ' currentNode is then emptied so no new entry is added.
                                    currentNode = currentNode.Insert(currentNode.IndexOf("&v="), nodeValue)
                                    xtList.Items(xtList.Items.Count - 1) = currentNode
                                    currentNode = String.Empty
                                Else
                                    'normal text node
                                    currentNode = nodeValue & "&v=" & Convert.ToString(nodeLevelCounter) & "&e=true&nodetype=Text&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"
                                    ' A standalone text node, such as text after a child element
                                    ' closes, gets its own entry and counts as a node.
                                    xn += 1
                                    xmlNodeCount += 1
                                End If

                                If Not IsBadElement Then
                                    If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                                End If
                            End If

                        Case XmlNodeType.EndElement
                            ' Counts end tags per depth for the split rule; index 9 is the deepest
                            ' counted.
                            If sr.Depth < 10 Then
                                lvlContainSiblings(sr.Depth) += 1
                            End If
                            ' fr is passed on even for end tags that get merged, and the returned
                            ' value becomes StartByte for the stop test.
                            StartByte = TreeViewEx.FindEndTag(fr, bpInt, fl)

                            If Not IsBadElement Then
                                If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                            End If
                            'end tag belongs to element
                            If sr.Depth > 0 AndAlso nodes.Count > 0 AndAlso CStr(nodes.Peek) = sr.Name Then
                                nodes.Pop()
                            End If
                            EndElementCount += 1
                            ' Lowered before the entry is built, so an end tag's v= equals its
                            ' start tag's; for example, </book> gets level 1.
                            nodeLevelCounter -= 1
                            Dim bodyEndSubString As Integer = 0
                            ' After a merge, the end tag is appended to the same entry: <name>Bob
                            ' becomes <name>Bob</name>&v=... with t=true, so one entry stands for
                            ' the whole element.
                            If IsBadElement Then
                                currentNode = xtList.Items.Item(xtList.Items.Count - 1).ToString
                                currentNode = currentNode.Insert(currentNode.IndexOf("&v="), "</" & sr.Name & ">")
                                currentNode = currentNode.Replace("t=false", "t=true")
                                xtList.Items.RemoveAt(xtList.Items.Count - 1)
                                dataBufferCount -= 1
                            Else

                                If sr.Depth = 0 Then currentNode = sr.Name
                                If currentNode.Contains("</") AndAlso Not currentNode.Contains("/>") Then currentNode = sr.Name
                                If currentNode.Contains("nodetype=Element") AndAlso currentNode.Contains("t=false") AndAlso Not currentNode.Contains("/>&v=") AndAlso sr.Depth > 0 Then
                                    'This will handle the <start/></end> issue
                                    bodyEndSubString = currentNode.IndexOf(">&v=")
                                    If bodyEndSubString > 0 Then
                                        currentNode = currentNode.Insert(bodyEndSubString, "/")
                                        xtList.Items.RemoveAt(xtList.Items.Count - 1)
                                    End If

                                ElseIf Not currentNode.Contains("/>&v=") Then
                                    ' An end tag that was not merged becomes its own entry of the
                                    ' form </name>&v=level&....
                                    xn += 1
                                    currentNode = "</" & sr.Name & ">&v=" & Convert.ToString(nodeLevelCounter) & "&e=true&nodetype=" & sr.NodeType.ToString & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"
                                End If
                            End If
                            IsBadElement = False
                            IsElementStarted = False
                            ' Runs at the first end tag at depth 1 while firstL1ETS is still 0,
                            ' and sets both shared fields to -1.
                            If firstL1ETS = 0 AndAlso sr.Depth = 1 Then
                                firstL1NodeIndex = -1
                                firstL1ETS = -1
                            End If

                        Case XmlNodeType.EntityReference
                            ' Entity references that the reader leaves unexpanded are handled like
                            ' text. They join an open start tag, join a preceding text entry, or
                            ' start a new text entry.
                            currentNode = xtList.Items.Item(xtList.Items.Count - 1).ToString
                            If currentNode.Contains("nodetype=Element") AndAlso Not currentNode.Contains("/>&v=") Then
                                'node element bad only if reader stopped at element startnode
                                currentNode = currentNode.Insert(currentNode.IndexOf("&v="), "&" & sr.Name & ";")
                                IsBadElement = True
                                xtList.Items.RemoveAt(xtList.Items.Count - 1)
                                dataBufferCount -= 1
                            Else
                                'entities are handled as part of the text node
                                nodeValue = "&" & sr.Name & ";"
                                If currentNode.Contains("nodetype=Text") Then
                                    currentNode = currentNode.Insert(currentNode.IndexOf("&v="), nodeValue)
                                    xtList.Items(xtList.Items.Count - 1) = currentNode
                                    currentNode = String.Empty
                                Else
                                    'if text follows entity, text will concat to it and assume its attributes
                                    currentNode = nodeValue & "&v=" & Convert.ToString(nodeLevelCounter) & "&e=true&nodetype=Text&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"
                                    xn += 1
                                    xmlNodeCount += 1
                                End If
                            End If

                        Case XmlNodeType.CDATA
                            ' CDATA keeps its raw value inside <![CDATA[ ]]>. Its count in
                            ' cdataCount is local to the pass.
                            StartByte = TreeViewEx.FindCdata(fr, bpInt, fl)
                            cdataCount += 1
                            If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                            xn += 1
                            xmlNodeCount += 1
                            currentNode = "<![CDATA[" & sr.Value & "]]>&v=" & Convert.ToString(nodeLevelCounter) & "&e=true&nodetype=" & sr.NodeType.ToString & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"
                            IsBadElement = False

                        Case XmlNodeType.ProcessingInstruction
                            If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                            xn += 1
                            xmlNodeCount += 1
                            ' Processing instructions, comments and the XML declaration each
                            ' become their own entry and reset IsBadElement, so text that follows
                            ' starts a new entry.
                            currentNode = "<?" & sr.Name & " " & sr.Value & "?>&v=" & Convert.ToString(nodeLevelCounter) & "&e=true&nodetype=" & sr.NodeType.ToString & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"
                            'processing instructions are separate nodes and do not concatenate to text or attributes
                            IsBadElement = False

                        Case XmlNodeType.Comment
                            StartByte = TreeViewEx.FindComment(fr, bpInt, fl)
                            If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                            xn += 1
                            xmlNodeCount += 1
                            ' The comment text is written back between <!-- and -->.
                            currentNode = "<!--" & sr.Value & "-->&v=" & Convert.ToString(nodeLevelCounter) & "&e=true&nodetype=" & sr.NodeType.ToString & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"
                            IsBadElement = False

                        Case XmlNodeType.XmlDeclaration
                            If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                            xn += 1
                            xmlNodeCount += 1
                            ' The declaration's Value holds its pseudo-attributes, such as
                            ' version="1.0", which are wrapped again in <?xml ?>.
                            currentNode = "<?xml " & sr.Value & "?>&v=" & Convert.ToString(nodeLevelCounter) & "&e=true&nodetype=" & sr.NodeType.ToString & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"
                            IsBadElement = False

                        ' Entity and notation nodes are counted but produce no entry, because
                        ' currentNode stays empty.
                        Case XmlNodeType.Entity
                            xn += 1
                            xmlNodeCount += 1

                        Case XmlNodeType.Notation
                            xn += 1
                            xmlNodeCount += 1

                        Case XmlNodeType.DocumentType
                            If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                            xn += 1
                            xmlNodeCount += 1
                            ' FindDocType reads from fr, so fr's position is saved before the call
                            ' and restored after it.
                            Dim curPos As Long = fr.Position
                            currentNode = rt.FindDocType(fr, Form1.enc, EndElementCount)
                            fr.Seek(curPos, IO.SeekOrigin.Begin)
                            currentNode = currentNode.Replace(vbCrLf, vbLf)
                            ' The DOCTYPE text, with CRLF reduced to LF, is also kept in
                            ' Form1.dtdSubset. Its entry ends after a=false, without the "&l=1&"
                            ' ending the other entries carry.
                            Form1.dtdSubset = currentNode
                            currentNode = currentNode & "&v=" & Convert.ToString(nodeLevelCounter) & "&e=true&nodetype=" & sr.NodeType.ToString & "&t=false&a=false"
                            IsBadElement = False
                    End Select

                Catch xe As XmlException
                    'get errorTrace message and store it. Then close all files. Do not alter the source:
                    '   the errors must be fixed before a file can be validated or otherwise worked on.
                    Form1.errorTrace = currentNode
                    ' currentNode is the entry being built when the reader failed. Before the
                    ' rethrow, a fresh one-row storage gets start byte "0" and the count of end
                    ' and empty elements read so far, and errorByteOffset takes fr's position.
                    Form1.fatalXmlException = xe
                    Form1.segmentCount = 0
                    Form1.storage = New String(0, Form1.Storage_Size - 1) {}
                    Form1.storage(0, 1) = "0"
                    Form1.storage(0, 2) = Convert.ToString(EndElementCount + EmptyElementCount)
                    Form1.storage(0, 7) = "0"
                    Form1.totalNodeCount = xtList.Items.Count
                    errorSegment = 0
                    Form1.errorByteOffset = fr.Position
                    If xe.Message.Contains("end tag of '" & Form1.rootNode & "'") Then
                        IsRootEndtagInMsg = True
                    End If
                    sr.Close()
                    fr.Close()
                    fr.Dispose()
                    Form1.storage(0, 2) = Convert.ToString(EndElementCount + EmptyElementCount)
                    Throw xe

                Catch oomExc As OutOfMemoryException
                    ' The RAM figure stays 10000 if perfCounter throws. The message lists the
                    ' counts so far and up to 50 characters of the current value, and the method
                    ' returns 0 instead of throwing.
                    Dim _ram As Integer = 10000
                    Try
                        Dim count As New perfCounter
                        _ram = count.Ram()
                    Catch
                        'swallow the error
                    End Try
                    Dim oomm As String = oomExc.Message & Environment.NewLine & xn.ToString & " nodes, " & StartElementCount.ToString & " elements, " & EndElementCount.ToString & " end elements, read, name= " & sr.Name & ", type= " & sr.NodeType.ToString & " bufferCount= " & dataBufferCount.ToString & " RAM= " & _ram.ToString & " bufferDataSize= " & StartByte.ToString
                    If sr.HasValue Then
                        Dim val As String = ", value= " & sr.Value.Substring(0, Math.Min(50, sr.Value.Length))
                        oomm += val
                    End If
                    sr.Close()
                    fr.Close()
                    MessageBox.Show(oomm, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Return 0

                Catch xc As Exception
                    ' Any other exception is shown to the user and ends the load with 0.
                    ' Form1.errorTrace keeps the entry that was being built.
                    Form1.errorTrace = "InitialLoad: " & currentNode
                    MessageBox.Show(xc.Message & Environment.NewLine & xn.ToString & " nodes, " & StartElementCount.ToString & " elements, read.Current Node: " & sr.Name, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    sr.Close()
                    fr.Close()
                    Return 0
                End Try

                ' Adds the entry with any pending whitespace in front. Entries removed above for a
                ' merge come back here in combined form.
                If Not String.IsNullOrEmpty(currentNode) Then
                    xtList.Items.Add(leftOverNodeBeforeText & currentNode & attributestring.ToString)
                    dataBufferCount += 1
                    leftOverNodeBeforeText = String.Empty
                    ' A split is considered only once the pass holds more than ds entries or the
                    ' last found position is past 50,000,000.
                    If dataBufferCount > ds OrElse StartByte > 50000000 Then
                        ' NodeNumber is chosen once per pass, the first time the buffer fills. It
                        ' is the shallowest depth from 1 to 9 with more than one end tag and at
                        ' least ds \ 100 of them. With ds = 10000, 3 end tags at depth 1 and 150
                        ' at depth 2, NodeNumber is 2. With no such depth it is 1.
                        If NodeNumber = 0 Then
                            For i As Integer = 1 To lvlContainSiblings.Count - 1
                                If lvlContainSiblings(i) > 1 AndAlso lvlContainSiblings(i) >= ((ds \ 100)) Then
                                    NodeNumber = i
                                    Exit For
                                End If
                            Next
                            If NodeNumber = 0 Then NodeNumber = 1
                        End If
                        'stop only where the list can be split without breaking a parent-child relationship
                        If (sr.NodeType = nodeType OrElse InEmptyElementTag OrElse dataBufferCount >= ds * 1.5 AndAlso (sr.NodeType = XmlNodeType.Comment OrElse sr.NodeType = XmlNodeType.CDATA)) AndAlso (sr.Depth <= NodeNumber OrElse nodes.Count = 0 OrElse dataBufferCount >= ds * 1.5 OrElse StartByte > 50000000) Then
                            ' AndAlso binds tighter than OrElse. First, the node must be an end
                            ' tag or a self-closing element, or a comment or CDATA once 1.5 × ds
                            ' entries are reached. Second, it must be at depth NodeNumber or less,
                            ' or have no open non-root element, or the pass must be past 1.5 × ds
                            ' entries or byte 50,000,000. With ds = 1000, after entry 1001 the
                            ' first end tag at a depth up to NodeNumber ends the list.
                            Exit While
                        End If
                    End If
                    ' Caps the pass at ds × 20 iterations that produce an entry, even if no split
                    ' point is found.
                    loopCount += 1
                    If loopCount > ds * 20 Then Exit While
                End If
            End While

            ' The reader either reached the end or stopped on the root's end tag, so the list
            ' holds the whole document.
            If sr.EOF OrElse sr.Depth = 0 AndAlso sr.NodeType = nodeType Then
                'the whole file is on the list
                sr.Close()
                Form1.sourceRead = True
                Form1.segmentCount = 0
                ' Storage gets one row: column 4 holds the entry count, column 7 is "0" and column
                ' 9 holds the path ids. segmentCount 0 marks that no segments follow.
                Form1.storage = New String(Form1.segmentCount, Form1.Storage_Size - 1) {}
                Form1.storage(0, 4) = xtList.Items.Count.ToString
                ' xn becomes the list length, which is what the method returns.
                xn = xtList.Items.Count
                Form1.storage(0, 7) = "0"
                Form1.storage(0, 9) = paths.ToString
                Form1.xmlNodeCount = xmlNodeCount
                Form1.DEChildCount = DEChildCount
                Return xn
            End If

            ' Fewer than 50,000 bytes remain in fr after the stop point. The rest is appended
            ' without a split, and the result is stored as in the whole-file case.
            If fr.Length - fr.Position < 50000 Then
                'little is left: load the rest of the file as well
                GetXmlSetBuffer(xtList)
                sr.Close()
                Form1.sourceRead = True
                Form1.segmentCount = 0
                Form1.storage = New String(Form1.segmentCount, Form1.Storage_Size - 1) {}
                Form1.storage(0, 4) = xtList.Items.Count.ToString
                xn = xtList.Items.Count
                Form1.storage(0, 7) = "0"
                Form1.storage(0, 9) = paths.ToString
                Form1.xmlNodeCount = xmlNodeCount
                Form1.DEChildCount = DEChildCount
                Return xn
            End If

            ' A pass stopped by the 50,000,000-byte test fixes ds at the number of entries read
            ' and skips the reload.
            If StartByte > 50000000 Then
                ds = dataBufferCount
                Exit While
            End If

            'reduce the buffer for files with large nodes
            filePosition = fr.Position
            ' Large files get a smaller ds for the reload: past 50,000,000 bytes ds is divided by
            ' 10, past 30,000,000 by 5 and past 20,000,000 by 2. With Form1.bufferSize 10000 and a
            ' stop point at 35,000,000 bytes, ds becomes 2000.
            If filePosition > 50000000 Then
                ds \= 10
            ElseIf filePosition > 30000000 Then
                ds \= 5
            ElseIf filePosition > 20000000 Then
                ds \= 2
            End If
            ' Below 20,000,000 bytes, ds is unchanged and the first pass stands. The second pass
            ' leaves here because IsBufferReduced is set, after the division above has run once
            ' more for that pass.
            If IsBufferReduced OrElse ds = Form1.bufferSize Then Exit While

            'reload once with the reduced buffer
            IsBufferReduced = True
            ' Before the reload, the list, the root name (so the pre-scan reads it again), the
            ' node counts and the collected validation errors are cleared.
            CloseSourceFile()
            xtList.Items.Clear()
            Form1.rootNode = String.Empty
            xmlNodeCount = 0
            DEChildCount = 0
            Form1.validateNodeCount = 0
            Form1.errorGridList.Clear()
        End While

        'store these counters
        Me.InitialElementCount = StartElementCount
        ' End and empty elements together give the end-tag total, because a self-closing element
        ' opens and closes in one tag.
        Me.InitialEndTagCount = EndElementCount + EmptyElementCount
        Me.InitialNodeCount = xtList.Items.Count
        Me.xn = xtList.Items.Count
        ' fr's position at the stop point. SegmentStartByteOffsets writes it as segment 1's start
        ' byte, with InitialNodeLevel as that segment's starting level.
        Me.InitialStartByte = fr.Position
        Me.InitialNodeLevel = nodeLevelCounter
        Return xn
    End Function

    ''' <summary>
    ''' Appends the remaining nodes to xtList with the same entry format and merging rules as
    ''' LoadInitialList, but with no stop rule, then closes sr. It leaves the node stack, the
    ''' per-depth counts and the firstL1 fields alone.
    ''' </summary>
    Private Function GetXmlSetBuffer(ByVal xtList As ListBox) As Long
        'Loads the rest of the file onto the list.

        'initialize source vars and read first xml piece
        Dim endQuote As String = String.Empty
        Dim relevantNode As String = String.Empty
        Dim currentXmlData As String = String.Empty
        Dim IsBadElement As Boolean = False
        Dim leftOverNodeBeforeText As String = String.Empty
        Dim attributestring As New System.Text.StringBuilder
        Dim lastRecordOnBuffer As String = String.Empty
        Dim nextNode As String = String.Empty
        Dim longval As String = String.Empty
        ' The level continues from the reader's depth at the stop node. LoadInitialList stops on
        ' an end tag, self-closing element, comment or CDATA, whose depth equals the next
        ' sibling's. For example, stopping on </item> at depth 2 gives the next <item> v=2.
        Dim DepthAtCurrentNode As Integer = sr.Depth
        Dim b1 As Integer = 1
        Dim StartByte As Long = 0
        ' Uses the same bytes-per-character rule as bpInt in LoadInitialList.
        If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper().StartsWith("UNICODE") Then
            b1 = 2
        End If
        Dim fl As Long = fr.Length
        Dim element As String = String.Empty

        While Not sr.EOF
            Try
                sr.Read()
                'XmlTextWriter has XmlConformanceLevel.Document option to do this, but no reader has this property
                If sr.NodeType = XmlNodeType.Whitespace Or sr.NodeType = XmlNodeType.SignificantWhitespace Then
                    'hold the whitespaces if part of text or select all would remove
                    leftOverNodeBeforeText += sr.Value
                    Continue While
                End If
                InEmptyElementTag = False
                nextNode = String.Empty
                attributestring.Length = 0
                element = String.Empty
                Dim QuoteString As String = "'"

                Select Case sr.NodeType
                    Case XmlNodeType.Element
                        ' The root element's position is taken directly from fr instead of from a
                        ' FindStartElement call.
                        If sr.Depth > 0 Then
                            StartByte = TreeViewEx.FindStartElement(fr, b1, fl)
                        Else
                            StartByte = fr.Position
                        End If
                        If Form1.ProcessXmlPaths Then
                            'get paths as will always reside on buffers
                            xnode = TreeViewEx.AddPathToList(GetPathsArray)
                            If Not paths.ToString.Contains(";" & xnode.ToString & ";") Then
                                paths.Append(xnode.ToString & ";")
                            End If
                        End If
                        If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        If sr.Depth > 0 Then
                            StartElementCount += 1
                        End If
                        xn += 1
                        xmlNodeCount += 1

                        longval = sr.NodeType.ToString
                        ' DEChildCount grows for elements at level 1, the root's children.
                        If DepthAtCurrentNode = 1 Then
                            DEChildCount += 1
                        End If
                        If sr.IsEmptyElement Then
                            InEmptyElementTag = True
                            IsElementStarted = False
                            endQuote = " />"
                            EmptyElementCount += 1
                        Else
                            IsElementStarted = True
                            endQuote = ">"
                        End If
                        nextNode = "<" & sr.Name & If(sr.HasAttributes, " ", endQuote)
                        Dim quoteCharacter As Char
                        If sr.HasAttributes Then
                            'attributes are contained within the startElement start and end index
                            sr.MoveToFirstAttribute()
                            Do
                                quoteCharacter = sr.QuoteChar
                                QuoteString = quoteCharacter.ToString
                                'read the attribute name and values
                                attributestring.Append(sr.Name & "=" & QuoteString)

                                Do While sr.ReadAttributeValue()
                                    Select Case sr.NodeType
                                        ' Attribute text goes through ContractEntities without the
                                        ' CRLF-to-LF step used in LoadInitialList.
                                        Case XmlNodeType.Text
                                            'these will combine to produce the attribute value
                                            attributestring.Append(Form1.ContractEntities(sr.Value))
                                        Case XmlNodeType.EntityReference
                                            attributestring.Append("&" & sr.Name & ";")
                                    End Select
                                Loop

                                attributestring.Append(QuoteString & " ") 'one space between multiple attributes
                            Loop While sr.MoveToNextAttribute()
                        End If

                        If attributestring.Length > 0 Then
                            'this removes the last extra space from the one space between multiple attributes
                            attributestring.Remove(attributestring.Length - 1, 1)
                        End If
                        'add closing quote
                        If attributestring.Length > 0 Then
                            attributestring.Append(endQuote)
                        End If
                        lastElementRead = nextNode & attributestring.ToString          'used when in bad element as point of reference for subsequent data
                        ' Same entry format as in LoadInitialList, with DepthAtCurrentNode as the
                        ' level.
                        attributestring.Append("&v=" & Convert.ToString(DepthAtCurrentNode) & "&e=true&nodetype=" & longval & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&p=" & xnode.ToString() & "&b=" & StartByte.ToString & "&")
                        'we must increment if element() not empty-element()
                        If IsElementStarted Then DepthAtCurrentNode += 1
                        IsBadElement = False

                    Case XmlNodeType.Text
                        'some text has member entities. This will make sure they display as they would in the source xml, if necessary
                        'we check for badelement if concatenating text with element
                        currentXmlData = Form1.ContractEntities(sr.Value)
                        nextNode = xtList.Items.Item(xtList.Items.Count - 1).ToString
                        ' Same merging as in LoadInitialList: text after an open start tag joins
                        ' that entry and sets t=true.
                        If nextNode.Contains("nodetype=Element") AndAlso nextNode.Contains("t=false") AndAlso Not nextNode.Contains("/>&v=") Then
                            'bad start tag (text is concatenated with element data)
                            nextNode = nextNode.Insert(nextNode.IndexOf("&v="), currentXmlData)
                            nextNode = nextNode.Replace("t=false", "t=true")
                            xtList.Items.RemoveAt(xtList.Items.Count - 1)
                            dataBufferCount -= 1
                            IsBadElement = True
                        Else
                            'may be bad text, and not bad element
                            If nextNode.Contains("nodetype=Text") OrElse IsBadElement Then
                                nextNode = nextNode.Insert(nextNode.IndexOf("&v="), currentXmlData)
                                xtList.Items(xtList.Items.Count - 1) = nextNode
                                nextNode = String.Empty
                            Else
                                'new node with new text value
                                nextNode = currentXmlData & "&v=" & Convert.ToString(DepthAtCurrentNode) & "&e=true&nodetype=Text&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"
                                xn += 1
                                xmlNodeCount += 1
                            End If
                            If Not IsBadElement Then
                                If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                            End If
                        End If

                    ' Unlike LoadInitialList, end tags here are neither counted per depth nor
                    ' checked against a stack, since no split follows.
                    Case XmlNodeType.EndElement
                        If Not IsBadElement Then
                            If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        End If
                        EndElementCount += 1
                        ' Lowered first so the end tag's level matches its start tag's.
                        DepthAtCurrentNode -= 1
                        Dim bodyEndSubString As Integer = 0
                        If IsBadElement Then
                            nextNode = xtList.Items.Item(xtList.Items.Count - 1).ToString
                            nextNode = nextNode.Insert(nextNode.IndexOf("&v="), "</" & sr.Name & ">")
                            nextNode = nextNode.Replace("t=false", "t=true")
                            xtList.Items.RemoveAt(xtList.Items.Count - 1)
                            dataBufferCount -= 1
                        Else
                            If sr.Depth = 0 Then nextNode = sr.Name
                            If nextNode.Contains("</") AndAlso Not nextNode.Contains("/>") Then nextNode = sr.Name
                            If nextNode.Contains("nodetype=Element") AndAlso nextNode.Contains("t=false") AndAlso Not nextNode.Contains("/>&v=") AndAlso sr.Depth > 0 Then
                                'This will handle the <start/></end> issue
                                bodyEndSubString = nextNode.IndexOf(">&v=")
                                If bodyEndSubString > 0 Then
                                    nextNode = nextNode.Insert(bodyEndSubString, "/")
                                    xtList.Items.RemoveAt(xtList.Items.Count - 1)
                                End If
                            ElseIf Not nextNode.Contains("/>&v=") Then
                                xn += 1
                                nextNode = "</" & sr.Name & ">&v=" & Convert.ToString(DepthAtCurrentNode) & "&e=true&nodetype=" & sr.NodeType.ToString & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"
                            End If
                        End If
                        IsBadElement = False
                        IsElementStarted = False

                    ' Entity references are merged or added as text entries in the same way as in
                    ' LoadInitialList.
                    Case XmlNodeType.EntityReference
                        nextNode = xtList.Items.Item(xtList.Items.Count - 1).ToString
                        If nextNode.Contains("nodetype=Element") AndAlso Not nextNode.Contains("/>&v=") Then
                            nextNode = nextNode.Insert(nextNode.IndexOf("&v="), "&" & sr.Name & ";")
                            IsBadElement = True
                            xtList.Items.RemoveAt(xtList.Items.Count - 1)
                            dataBufferCount -= 1
                        Else
                            currentXmlData = "&" & sr.Name & ";"
                            If nextNode.Contains("nodetype=Text") Then
                                nextNode = nextNode.Insert(nextNode.IndexOf("&v="), currentXmlData)
                                xtList.Items(xtList.Items.Count - 1) = nextNode
                                nextNode = String.Empty
                            Else
                                'new node with new text value
                                nextNode = currentXmlData & "&v=" & Convert.ToString(DepthAtCurrentNode) & "&e=true&nodetype=Text&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"
                                xn += 1
                                xmlNodeCount += 1
                            End If
                        End If

                    Case XmlNodeType.CDATA
                        If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        xn += 1
                        xmlNodeCount += 1

                        nextNode = "<![CDATA[" & sr.Value & "]]>&v=" & Convert.ToString(DepthAtCurrentNode) & "&e=true&nodetype=" & sr.NodeType.ToString & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"

                        IsBadElement = False
                    Case XmlNodeType.ProcessingInstruction
                        If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        xn += 1
                        xmlNodeCount += 1

                        nextNode = "<?" & sr.Name & " " & sr.Value & "?>&v=" & Convert.ToString(DepthAtCurrentNode) & "&e=true&nodetype=" & sr.NodeType.ToString & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"

                        IsBadElement = False

                    Case XmlNodeType.Comment
                        If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        xn += 1
                        xmlNodeCount += 1

                        nextNode = "<!--" & sr.Value & "-->&v=" & Convert.ToString(DepthAtCurrentNode) & "&e=true&nodetype=" & sr.NodeType.ToString & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"

                        IsBadElement = False

                    Case XmlNodeType.XmlDeclaration
                        If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        xn += 1
                        xmlNodeCount += 1
                        nextNode = "<?xml " & sr.Value & "?>&v=" & Convert.ToString(DepthAtCurrentNode) & "&e=true&nodetype=" & sr.NodeType.ToString & "&t=false&a=" & sr.HasAttributes.ToString.ToLower & "&l=1&"

                        IsBadElement = False

                    Case XmlNodeType.Entity
                        xn += 1
                        xmlNodeCount += 1

                    Case XmlNodeType.Notation
                        xn += 1
                        xmlNodeCount += 1
                End Select

            Catch xe As XmlException
                ' Fills the same error fields as LoadInitialList, with an "Initial Load" prefix on
                ' errorTrace, then closes both files and rethrows.
                Form1.errorTrace = "Initial Load " & nextNode
                Form1.fatalXmlException = xe
                Form1.segmentCount = 0
                Form1.storage = New String(0, Form1.Storage_Size - 1) {}
                Form1.storage(0, 1) = "0"
                Form1.storage(0, 2) = Convert.ToString(EndElementCount + EmptyElementCount)
                Form1.storage(0, 7) = "0"
                Form1.totalNodeCount = xtList.Items.Count
                errorSegment = 0
                If xe.Message.Contains("end tag of '" & Form1.rootNode & "'") Then
                    IsRootEndtagInMsg = True
                End If
                Form1.errorByteOffset = fr.Position
                sr.Close()
                fr.Close()
                fr.Dispose()
                Form1.storage(0, 2) = Convert.ToString(EndElementCount + EmptyElementCount)
                Throw xe

            Catch oomExc As OutOfMemoryException
                ' As in LoadInitialList, out-of-memory and other errors are shown to the user and
                ' the method returns 0. LoadInitialList does not use the returned value.
                Dim _ram As Integer = 10000
                Try
                    Dim count As New perfCounter
                    _ram = count.Ram()
                Catch
                    'just swallowing
                End Try
                Dim oomm As String = oomExc.Message & Environment.NewLine & xn.ToString & " nodes, " & StartElementCount.ToString & " elements, " & EndElementCount.ToString & " end elements, read, name= " & sr.Name & ", type= " & sr.NodeType.ToString & " bufferCount= " & dataBufferCount.ToString & " RAM= " & _ram.ToString

                If sr.HasValue Then
                    Dim val As String = ", value= " & sr.Value.Substring(0, Math.Min(50, sr.Value.Length))
                    oomm += val
                End If
                sr.Close()
                fr.Close()
                MessageBox.Show(oomm, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                Return 0

            Catch xc As Exception
                Form1.errorTrace = "InitialLoad: 1 " & nextNode
                MessageBox.Show(xc.Message & Environment.NewLine & xn.ToString & " nodes, " & StartElementCount.ToString & " elements, read.Current Node: " & sr.Name & ". Line 1", "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                sr.Close()
                fr.Close()
                Return 0
            End Try

            ' Entries are added here without changing dataBufferCount.
            If Not String.IsNullOrEmpty(nextNode) Then
                xtList.Items.Add(leftOverNodeBeforeText & nextNode & attributestring.ToString)
                leftOverNodeBeforeText = String.Empty
            End If
        End While

        ' sr is closed once the end is reached, and LoadInitialList then records the single-row
        ' result.
        sr.Close()

        Return xn
    End Function

    ''' <summary>
    ''' Calculates start byte for xml segments used in binary search to increase performance and cut down processing time
    ''' </summary>
    ''' <param name="enc">"windows-1252", "Unicode", "utf-8", "utf-16", or "utf-32"</param>
    ''' <param name="xmlFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SegmentStartBytes(ByVal enc As System.Text.Encoding, ByVal xmlFile As String) As Long
        ' Any exception from segmentation, including those SegmentStartByteOffsets rethrows after
        ' its own cleanup, becomes an XmlException with the same message in
        ' Form1.fatalXmlException, and the method returns 0.
        Dim xe As Xml.XmlException
        Try
            Return SegmentStartByteOffsets(enc, xmlFile)
        Catch ex As Exception
            fr.Close()
            sr.Close()
            Form1.fatalError = True
            xe = New Xml.XmlException(ex.Message)
            Form1.fatalXmlException = xe
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Continues reading sr from where LoadInitialList stopped and splits the rest of the file into
    ''' segments of about ds nodes. Row n of Form1.storage describes segment n. Column 1 is its
    ''' start byte in fr, 2 its end plus empty element count, 3 its starting depth and 4 its node
    ''' count. Columns 5 and 6 hold the start tags opened before it and the end tags left open after
    ''' it, 9 its path ids and 10 the path to its first element.
    ''' </summary>
    Private Function SegmentStartByteOffsets(ByVal xmlencode As System.Text.Encoding, ByVal xmlFile As String) As Long
        'This method calculates buffer start bytes to allow use of a binary search on these segments.
        'This greatly improves processing time on large files which are buffered.

        Dim lowMemory As Integer = 10000
        Dim counter As perfCounter = Nothing
        Try
            ' perfCounter.Ram is read before the loop and again before each segment. If the
            ' counter cannot be created, lowMemory stays 10000 and the memory check never fires.
            counter = New perfCounter
            counter.Ram()
            lowMemory = counter.Ram()
        Catch
            'the performance counter may fail: swallow the error
        End Try
        Dim seg As Integer = 0
        Dim CX As Integer = Form1.Storage_Size
        ' One row per ds bytes of file; an 80,000,000-byte file with ds 10000 gets 8000 rows. The
        ' array is cut down to the rows actually used at the end.
        Form1.storage = New String(CInt(fr.Length \ ds) - 1, Form1.Storage_Size - 1) {}
        ' Row 0 describes the initial list: start byte 0, level 0, its end-tag and node totals,
        ' and its path ids.
        Form1.storage(0, 0) = ""
        Form1.storage(0, 1) = "0"
        Form1.storage(0, 2) = Convert.ToString(InitialEndTagCount)
        Form1.storage(0, 3) = "0"
        Form1.storage(0, 4) = Convert.ToString(InitialNodeCount)
        Form1.storage(0, 5) = ""
        Form1.storage(0, 6) = ""
        Form1.storage(0, 7) = "0"
        Form1.storage(0, 8) = ""
        Form1.storage(0, 9) = paths.ToString
        Form1.storage(0, 10) = ""
        ' Row 1 starts where the initial list stopped. Each later row's start byte and level are
        ' written while the row before it is read.
        Form1.storage(1, 1) = Convert.ToString(InitialStartByte)
        Form1.storage(1, 3) = Convert.ToString(InitialNodeLevel)

        Dim StartByte As Long = 0
        ' xn carries on from the initial list, so a segment's node count is the difference between
        ' xn before and after it.
        Dim segmentStartNodeCount As Long = xn
        Dim lastSegment As Integer = 0
        Dim segmentCount As Integer = 0
        Dim storageCopy As String(,) = Nothing
        Dim pathAbort As Boolean = False

        ' Each pass of this loop reads one segment. The loop ends when sr reaches the end of the
        ' file, or earlier through a return or a throw.
        While (sr.EOF = False)
            ' Lets the segmentation be cancelled through Form1.killAsync, returning 0.
            If Form1.killAsync Then Return 0
            segmentCount += 1
            segmentStartNodeCount = xn
            Try
                If counter IsNot Nothing Then
                    lowMemory = counter.Ram()
                End If
                ' Throws an OutOfMemoryException when perfCounter.Ram reports below 100. The catch
                ' below turns it into a plain Exception that carries the same message.
                If lowMemory < 100 Then
                    Form1.fatalError = True
                    CloseSourceFile()
                    Throw New OutOfMemoryException("Low memory: try the Optimized Parsing option")
                End If

                'reads the next segment and stores its unmatched tags
                EndElementCount = GetSegmentStartArrayTable(segmentCount, seg)

                ' Once the segment has been read, a path list over 10,000 entries prompts the
                ' user, once per run. Yes goes on; No or Cancel closes the files, sets killAsync
                ' and returns 0.
                If Form1.ProcessXmlPaths AndAlso Form1.PathList.Count > 10000 AndAlso Not pathAbort Then
                    pathAbort = True
                    Dim dlr As DialogResult = MessageBox.Show("Unique XML paths exceeds 10,000 which may significantly increase parsing time." & Environment.NewLine & "To prevented this, uncheck the Process XML paths option. Continue or Cancel?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)

                    If dlr = DialogResult.No OrElse dlr = DialogResult.Cancel Then
                        CloseSourceFile()
                        Form1.killAsync = True
                        Return 0
                    End If
                End If

            Catch xe As XmlException
                ' On malformed XML, the segments read so far are kept. The failing segment's row
                ' gets its end-tag total, Form1.segmentCount points at it, and storage is cut to
                ' rows 0 to segmentCount.
                Form1.fatalError = True
                Form1.fatalXmlException = xe
                If xe.Message.Contains("end tag of '" & Form1.rootNode & "'") Then
                    IsRootEndtagInMsg = True
                End If
                Form1.totalNodeCount = xn
                Form1.storage(segmentCount, 7) = "0"
                Form1.storage(segmentCount, 2) = Convert.ToString(EndElementCount + EmptyElementCount)
                Form1.segmentCount = segmentCount
                ' Array.Copy treats a two-dimensional array as one run of elements in row order,
                ' so copying (segmentCount + 1) × Storage_Size elements keeps whole rows. With
                ' segmentCount 3, four rows are copied to the temporary array and back.
                storageCopy = New String(segmentCount, Form1.Storage_Size - 1) {}
                Array.Copy(Form1.storage, storageCopy, (segmentCount + 1) * Form1.Storage_Size)
                Form1.storage = New String(segmentCount, Form1.Storage_Size - 1) {}
                Array.Copy(storageCopy, Form1.storage, (segmentCount + 1) * Form1.Storage_Size)
                TreeViewEx.errorSegment = segmentCount
                Form1.errorByteOffset = fr.Position

                ' Details of the current node are added only while the reader is still open and
                ' not at end of file.
                If sr.ReadState <> ReadState.Closed AndAlso sr.ReadState <> ReadState.EndOfFile Then
                    Form1.errorTrace = xe.Message & Environment.NewLine & xn.ToString & " nodes, " & StartElementCount.ToString & " elements read; name= " & sr.Name & ", type= " & sr.NodeType.ToString
                    If sr.HasValue Then
                        Dim val As String = ", value= " & sr.Value.Substring(0, Math.Min(50, sr.Value.Length))
                        Form1.errorTrace += val
                    End If
                End If
                CloseSourceFile()
                Return 0

            Catch oomExc As OutOfMemoryException
                'This is an out of memory exception
                Form1.fatalError = True
                ' Rethrown as a general Exception carrying the node count and lowMemory;
                ' SegmentStartBytes catches it.
                CloseSourceFile()
                Throw New Exception(oomExc.Message & Environment.NewLine & xn.ToString & " nodes read. RAM= " & lowMemory.ToString() & " MB")

            Catch ex As Exception
                If sr.ReadState <> ReadState.Closed AndAlso sr.ReadState <> ReadState.EndOfFile Then
                    Form1.errorTrace = ex.Message & Environment.NewLine & xn.ToString & " nodes, " & StartElementCount.ToString & " elements, read, name= " & sr.Name & ", type= " & sr.NodeType.ToString
                    If sr.HasValue Then
                        Dim val As String = ", value= " & sr.Value.Substring(0, Math.Min(50, sr.Value.Length))
                        Form1.errorTrace += val
                    End If
                End If
                ' Other errors set fatalError, close the files and are rethrown with the node
                ' count.
                Form1.fatalError = True
                CloseSourceFile()

                Throw New Exception(ex.Message & Environment.NewLine & xn.ToString & " nodes read.")
            End Try

            ' A segment with no end or empty elements that ended at end of file or on whitespace
            ' has nothing to store. At end of file its number is taken back so it is not counted.
            If EndElementCount = 0 AndAlso EmptyElementCount = 0 AndAlso (sr.EOF OrElse sr.NodeType = XmlNodeType.Whitespace) Then
                If sr.EOF Then segmentCount -= 1
            Else
                Try
                    ' fr's position after the segment becomes the next segment's start byte.
                    StartByte = fr.Position
                Catch exc As Exception
                    Form1.fatalError = True
                    Form1.errorTrace = Form1.errorTrace & " end elements= " & EndElementCount.ToString
                    sr.Close()
                    fr.Close()
                    Throw New Exception(exc.Message)
                End Try

                ' Stores the node count, end-tag total and path ids of the segment just read.
                ' Form1.segmentCount and totalNodeCount track the last stored segment.
                Form1.storage(segmentCount, 4) = Convert.ToString(xn - segmentStartNodeCount)
                Form1.storage(segmentCount, 2) = Convert.ToString(EndElementCount + EmptyElementCount)
                Form1.storage(segmentCount, 7) = "0"

                ' The next row gets its start byte and the depth of the last node read, which is
                ' the level where the next segment starts.
                Form1.storage(segmentCount + 1, 1) = Convert.ToString(StartByte)
                Form1.storage(segmentCount + 1, 3) = Convert.ToString(seg)
                Form1.storage(segmentCount, 9) = paths.ToString
                Form1.segmentCount = segmentCount
                Form1.totalNodeCount = xn
            End If
        End While

        ' EndElementCount still holds the last segment's count, which decides whether that segment
        ' is joined to the one before it.
        lastSegment = segmentCount
        If EndElementCount > 0 Then
            ' AndAlso binds tighter than OrElse. The last segment is joined to the previous one
            ' when it is past segment 1, has under 10 end tags, and neither it nor the previous
            ' row has crossing tags. It is also joined when it holds nothing but one end tag, such
            ' as a final segment that reads only the root's end tag. Its end-tag total, node count
            ' and path ids are added to the previous row, its own row is emptied, and lastSegment
            ' steps back.
            Dim keeper As Integer = 0
            'a small last segment without unmatched tags is joined to the segment before it
            If lastSegment > 1 AndAlso EndElementCount < 10 AndAlso (String.IsNullOrEmpty(Form1.storage(lastSegment, 5)) And String.IsNullOrEmpty(Form1.storage(lastSegment, 6)) And String.IsNullOrEmpty(Form1.storage(lastSegment - 1, 5)) And String.IsNullOrEmpty(Form1.storage(lastSegment - 1, 6))) OrElse EndElementCount = 1 AndAlso StartElementCount = 0 AndAlso EmptyElementCount = 0 Then
                keeper = Convert.ToInt32(Form1.storage(lastSegment - 1, 2))
                Form1.storage(lastSegment - 1, 2) = Convert.ToString(keeper + EndElementCount + EmptyElementCount)
                keeper = Convert.ToInt32(Form1.storage(lastSegment - 1, 4))
                Form1.storage(lastSegment - 1, 4) = Convert.ToString(keeper + (xn - segmentStartNodeCount))
                Form1.storage(lastSegment - 1, 9) = Form1.storage(lastSegment - 1, 9).ToString & paths.ToString()
                Form1.storage(lastSegment, 2) = ""
                Form1.storage(lastSegment, 1) = ""
                Form1.storage(lastSegment, 3) = ""
                Form1.storage(lastSegment, 9) = ""
                lastSegment -= 1
            Else
                ' Otherwise the last row gets its totals again from the final counters.
                Form1.storage(lastSegment, 7) = "0"
                Form1.storage(lastSegment, 2) = Convert.ToString(EndElementCount + EmptyElementCount)
                Form1.storage(lastSegment, 4) = Convert.ToString(xn - segmentStartNodeCount)
                Form1.storage(lastSegment, 9) = paths.ToString
            End If
        End If

        ' storage is cut to rows 0 to lastSegment by the same copy as in the error path.
        Form1.segmentCount = lastSegment
        storageCopy = New String(lastSegment, Form1.Storage_Size - 1) {}
        Array.Copy(Form1.storage, storageCopy, (lastSegment + 1) * Form1.Storage_Size)
        Form1.storage = New String(lastSegment, Form1.Storage_Size - 1) {}
        Array.Copy(storageCopy, Form1.storage, (lastSegment + 1) * Form1.Storage_Size)

        'final updates
        fr.Close()
        fr.Dispose()
        sr.Close()
        Form1.xmlNodeCount = xmlNodeCount
        Form1.sourceRead = True
        Form1.DEChildCount = DEChildCount

        ' CreateStub is called only when the file was split into segments beyond the initial list.
        If Form1.segmentCount > 0 Then
            rt.CreateStub(xmlFile)
        End If
        Return xn
    End Function

    ''' <summary>
    ''' Reads one segment from sr without building list entries. It counts nodes into xn by the same
    ''' rules that merge text and end tags into element entries in LoadInitialList, and stops at the
    ''' same kind of split point. It stores the crossing tags in columns 5 and 6 of row
    ''' segmentCount, returns the end-tag count, and leaves the last node's depth in
    ''' segmentStartDepth.
    ''' </summary>
    Private Function GetSegmentStartArrayTable(ByVal segmentCount As Integer, ByRef segmentStartDepth As Integer) As Integer
        Dim bytesPerChar As Integer = 1
        If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper().StartsWith("UNICODE") Then
            bytesPerChar = 2
        End If
        Dim fl As Long = fr.Length
        ' Open non-root elements of this segment. Whatever is left at the end needs end tags after
        ' the segment.
        Dim nodes As New Stack
        ' End tags at depth > 0 whose start tag is not on top of the stack, meaning elements that
        ' were opened before this segment began.
        Dim lp As New ArrayList
        Dim openTags As String = String.Empty
        Dim closeTags As String = String.Empty
        Dim currentNX As Long = xn
        ' These are fields, not locals: the caller reads the last segment's EndElementCount,
        ' StartElementCount and EmptyElementCount after its loop.
        EndElementCount = 0
        StartElementCount = 0
        EmptyElementCount = 0
        ' A non-empty start tag sets eet and cr, and text right after it sets rx. In <a>text</a>,
        ' the text and the end tag add nothing to xn, giving one node, while <a></a> counts the
        ' end tag and gives two, as the list does.
        Dim eet As Boolean = False
        Dim cr As Boolean = False
        Dim rx As Boolean = False
        Dim nodesRead As Integer = 0
        ' Path ids are collected per segment.
        paths.Length = 0
        paths.Append(";")
        Dim lvlContainSiblings As New List(Of Integer)
        For i As Integer = 1 To 10
            lvlContainSiblings.Add(0)
        Next
        Dim lsnc As Integer = 0

        ' Only Whitespace is skipped. Significant whitespace still updates segmentStartDepth and
        ' nodesRead.
        While sr.Read()
            If sr.NodeType <> XmlNodeType.Whitespace Then
                ' Updated for each non-whitespace node, so after the loop it holds the depth of
                ' the node where the segment stopped.
                segmentStartDepth = sr.Depth
                Select Case sr.NodeType
                    Case XmlNodeType.Element
                        ' Called in the same order as in LoadInitialList. The returned value is
                        ' not used, because the caller reads fr.Position after the segment.
                        TreeViewEx.FindStartElement(fr, bytesPerChar, fl)
                        If Form1.ProcessXmlPaths Then
                            xnode = TreeViewEx.AddPathToList(GetPathsArray)
                            If Not paths.ToString.Contains(";" & xnode.ToString & ";") Then paths.Append(xnode.ToString & ";")
                            ' For the segment's first element, column 10 gets
                            ' Form1.PathAxes.ToArray from index 1 on, each entry followed by ";".
                            ' Index 0 is left out.
                            If StartElementCount = 0 Then
                                'store the path leading to the first element of the segment
                                Dim axesArray() As String = Form1.PathAxes.ToArray
                                Dim cnt As Integer = axesArray.Length()
                                Dim pathString As String = String.Empty
                                For i As Integer = 1 To cnt - 1
                                    pathString &= axesArray(i) & ";"
                                Next
                                Form1.storage(segmentCount, 10) = pathString
                            End If
                        End If

                        ' Only the element name is kept here, not its markup.
                        lastElementRead = sr.Name
                        If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        StartElementCount += 1
                        xn += 1
                        xmlNodeCount += 1
                        If sr.IsEmptyElement Then EmptyElementCount += 1
                        ' Depth 1 means a child of the root.
                        If segmentStartDepth = 1 Then
                            'included for both partial and complete xml docs
                            DEChildCount += 1
                        End If
                        ' Only open elements are pushed, so that their end tags can be matched
                        ' within the segment.
                        If Not sr.IsEmptyElement Then
                            'knock off closing tag stack
                            eet = True
                            cr = True
                            nodes.Push(sr.Name)
                        Else
                            eet = False
                            cr = False
                        End If
                        rx = False

                    Case XmlNodeType.Text
                        ' Text directly after an open start tag is not counted, because the list
                        ' merges it into that element's entry.
                        If cr AndAlso eet Then
                            rx = True
                        Else
                            xn += 1
                            xmlNodeCount += 1
                            rx = False
                            If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        End If
                    Case XmlNodeType.EndElement
                        If sr.Depth < 10 Then
                            lvlContainSiblings(sr.Depth) += 1
                        End If
                        ' As in LoadInitialList, only depths 0 to 9 are counted.
                        TreeViewEx.FindEndTag(fr, bytesPerChar, fl)
                        If sr.Depth > 0 Then
                            ' An end tag closes this segment's element when it matches the top of
                            ' the stack. Otherwise its start lies in an earlier segment and it is
                            ' recorded in lp. The root's end tag is left out.
                            If nodes.Count > 0 AndAlso CStr(nodes.Peek) = sr.Name Then
                                nodes.Pop()
                            Else
                                lp.Add(sr.Name)
                            End If
                        End If
                        EndElementCount += 1
                        ' The end tag counts as a node unless text was merged after its start tag,
                        ' matching the separate end-tag entry in the list.
                        If Not rx Then
                            If Not eet OrElse eet AndAlso cr Then
                                xn += 1
                                If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                            End If
                        End If
                        rx = False
                        eet = False
                        cr = False
                    Case XmlNodeType.CDATA
                        TreeViewEx.FindCdata(fr, bytesPerChar, fl)
                        If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        xn += 1
                        xmlNodeCount += 1
                        eet = False
                        rx = False

                    Case XmlNodeType.Comment
                        TreeViewEx.FindComment(fr, bytesPerChar, fl)
                        If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        xn += 1
                        xmlNodeCount += 1
                        eet = False
                        rx = False

                    Case XmlNodeType.ProcessingInstruction
                        If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        xn += 1
                        xmlNodeCount += 1
                        eet = False
                        rx = False

                    Case XmlNodeType.XmlDeclaration
                        If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        xn += 1
                        xmlNodeCount += 1
                        eet = False
                        rx = False

                    Case XmlNodeType.DocumentType
                        If Form1.IsValidateOnOpen Then Form1.validateNodeCount += 1
                        xn += 1
                        xmlNodeCount += 1
                        eet = False
                        rx = False
                End Select

                ' The stop rule of LoadInitialList, applied to the nodes counted in this segment
                ' (xn - currentNX), with lsnc in place of NodeNumber and with no byte limit.
                If xn - currentNX > ds Then
                    ' lsnc is chosen once per segment, the way NodeNumber is: the first depth from
                    ' 1 to 9 with more than one end tag and at least ds \ 100 of them in this
                    ' segment, otherwise 1.
                    If lsnc = 0 Then
                        For i As Integer = 1 To lvlContainSiblings.Count - 1
                            If lvlContainSiblings(i) > 1 AndAlso lvlContainSiblings(i) >= ((ds \ 100)) Then
                                lsnc = i
                                Exit For
                            End If
                        Next
                        If lsnc = 0 Then lsnc = 1
                    End If

                    'stop only where the segment can be split without breaking a parent-child relationship
                    If (sr.NodeType = nodeType OrElse sr.IsEmptyElement OrElse xn - currentNX >= ds * 1.5 AndAlso (sr.NodeType = XmlNodeType.Comment OrElse sr.NodeType = XmlNodeType.CDATA)) AndAlso (sr.Depth <= lsnc OrElse nodes.Count = 0 OrElse xn - currentNX >= ds * 1.5) Then
                        ' With ds 1000, after 1001 nodes the first end tag or self-closing element
                        ' at depth up to lsnc, or with no open element, ends the segment. From
                        ' 1500 nodes on, any end tag, self-closing element, comment or CDATA ends
                        ' it.
                        Exit While
                    End If
                End If
                nodesRead += 1
            End If
        End While

        Dim tsbits As String = String.Empty
        ' lp lists end tags innermost first, so reading it backwards gives the start tags
        ' outermost first. Meeting </b> and then </a> yields "<a><b>".
        If lp.Count > 0 Then
            For i As Integer = lp.Count - 1 To 0 Step -1
                tsbits = "<" & CStr(lp(i)) & ">"
                openTags = openTags & tsbits
            Next
            Form1.storage(segmentCount, 5) = openTags
        End If

        tsbits = String.Empty
        If nodes.Count > 0 Then
            ' Pops the still-open elements innermost first: pushing a then b gives "</b></a>". The
            ' For bound is evaluated once, so popping inside the loop does not shorten it.
            For i As Integer = 0 To nodes.Count - 1
                tsbits = "</" & CStr(nodes.Pop) & ">"
                closeTags = closeTags & tsbits
            Next
            Form1.storage(segmentCount, 6) = closeTags
        End If
        Return EndElementCount

    End Function

    ''' <summary>
    ''' Closes sr unless it is already closed, then closes and disposes fr. The methods above call
    ''' it on error and cancel paths, and it can run more than once.
    ''' </summary>
    Public Sub CloseSourceFile()
        'close file handles
        If Not sr Is Nothing AndAlso Not sr.ReadState = ReadState.Closed Then sr.Close()
        If Not fr Is Nothing Then
            fr.Close()
            fr.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Collects validation messages into Form1.errorGridList, each ending in "~" and a node
    ''' position. The number kept is limited according to Form1's registration fields.
    ''' </summary>
    Private Sub ValidationCallback(ByVal sender As Object, ByVal args As ValidationEventArgs)
        ' Unregistered and past the trial: up to MAXTRIALERRORS messages. Unregistered within the
        ' trial: up to MAXTRIALVALIDATIONERRORS, and none once fr is past
        ' maxTrialValidationFraction of the file length. Registered: up to
        ' MAXTRIALVALIDATIONERRORS.
        If Form1.IsRegistered = False Then
            If Form1.IsTrialOver Then
                If Form1.errorGridList.Count >= Form1.MAXTRIALERRORS Then
                    Return
                End If
            ElseIf Form1.errorGridList.Count >= Form1.MAXTRIALVALIDATIONERRORS OrElse fr.Position >= fr.Length * Form1.maxTrialValidationFraction Then
                Return
            End If
        ElseIf Form1.IsRegistered AndAlso Form1.errorGridList.Count >= Form1.MAXTRIALVALIDATIONERRORS Then
            Return
        End If

        ' The line and position come from the exception carried in the event args.
        Dim errorString As String = args.Message & " Line " & args.Exception.LineNumber.ToString() & "; position " & args.Exception.LinePosition.ToString()
        Dim nodePosition As String = String.Empty
        ' validateNodeCount is raised only after Read returns, so while a node is read it equals
        ' that node's 0-based position. Text is reported at the position before it, the element it
        ' merges into, and so are end tags, except for "incomplete content" messages. With 5 nodes
        ' counted, an error on an element gives ~5 and one on text gives ~4.
        Select Case DirectCast(sender, XmlReader).NodeType
            Case XmlNodeType.Text
                nodePosition = (Form1.validateNodeCount - 1).ToString()

            Case XmlNodeType.EndElement
                If Not errorString.Contains("incomplete content") Then
                    nodePosition = (Form1.validateNodeCount - 1).ToString()
                Else
                    nodePosition = Form1.validateNodeCount.ToString()
                End If
            Case Else
                nodePosition = Form1.validateNodeCount.ToString()

        End Select

        ' "~" separates the message from the node position.
        errorString &= "~" & nodePosition

        Form1.errorGridList.Add(errorString)


    End Sub

    ''' <summary>
    ''' Pops Count - Depth names from Form1.PathAxes, pushes the current name and returns the stack
    ''' as an array. When Count ≥ Depth it ends with Depth + 1 names: at depth 2 with 4 entries, 2
    ''' are popped and 3 remain after the push. When Count is not above Depth, nothing is popped.
    ''' </summary>
    Private Function GetPathsArray() As String()
        Dim axesToPop As Integer = Form1.PathAxes.Count - sr.Depth
        For j As Integer = 1 To axesToPop
            Form1.PathAxes.Pop()
        Next
        Form1.PathAxes.Push(sr.Name)
        Return Form1.PathAxes.ToArray
    End Function

#End Region

End Class
