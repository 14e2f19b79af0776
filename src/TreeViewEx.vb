Imports System.Windows.Forms
Imports System.Windows.Forms.ListBox
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Data
Imports System.Math
Imports System.Management


''' <summary>
''' Acts as a container of RichTextBox node controls (the selection and navigation members walk
''' Me.Controls) and as the indexer for one XML file. An XmlTextReader (currxmlRdr) reads nodes
''' while a FileStream (fs) over the same file is moved forward by the Find* byte scanners, so the
''' stream position can mark where each segment starts. InitialLoad fills the first list of item
''' strings. ComputeSegmentStartByte continues the same reader to cut the rest into rows of
''' Form1.storage. LoadBufferFromFile later re-parses one segment from a temp file, and
''' CreateStub/LoadFromStub save and restore the segment table.
''' </summary>
Public Class TreeViewEx

    ''' <summary>
    ''' Sequential integer codes, each defined as the previous one plus one, so CON_ELEMENT is 0,
    ''' CON_TEXT 1 and so on up to CON_NOTATION at 10; inserting a constant into the chain shifts
    ''' every value after it.
    ''' </summary>
    Private Const CON_ELEMENT As Integer = 0
    Private Const CON_TEXT As Integer = CON_ELEMENT + 1
    Private Const CON_ELEMENTATTRIBUTE As Integer = CON_TEXT + 1
    Private Const CON_ENTITYREF As Integer = CON_ELEMENTATTRIBUTE + 1
    Private Const CON_ENTITY As Integer = CON_ENTITYREF + 1
    Private Const CON_COMMENT As Integer = CON_ENTITY + 1
    Private Const CON_CDATA As Integer = CON_COMMENT + 1
    Private Const CON_PI As Integer = CON_CDATA + 1
    Private Const CON_XMLDECL As Integer = CON_PI + 1
    Private Const CON_DTD As Integer = CON_XMLDECL + 1
    Private Const CON_NOTATION As Integer = CON_DTD + 1

    ''' <summary>
    ''' Set for the node being processed by InitialLoad or InitialLoad2 when it is a self-closing
    ''' element; InitialLoad's buffer-break test lets a buffer end right after such an element.
    ''' </summary>
    Private isEmptyElement As Boolean
    ''' <summary>
    ''' Set on the first reload in InitialLoad, so the outer Do loop re-parses the file with a
    ''' smaller bytesToRead at most once.
    ''' </summary>
    Private reloading As Boolean
    ''' <summary>
    ''' True after a start tag that is not self-closing; the item builders raise their depth or
    ''' level counter only then, after the element's own item has been given the old depth.
    ''' </summary>
    Private write_openElement As Boolean

    ''' <summary>
    ''' Shared reader for the whole indexing pass: InitialLoad creates it, and InitialLoad2,
    ''' SegmentBytes and ComputeSegmentStartByte keep calling Read on it, so the segment scan
    ''' resumes exactly at the node where the initial load stopped.
    ''' </summary>
    Private currxmlRdr As XmlTextReader

    'performance counters:
    Private bufferCount As Integer
    ''' <summary>
    ''' Running count of items across the whole file; SegmentBytes measures a segment by the
    ''' difference between this and its value when the segment began.
    ''' </summary>
    Private elementCount As Long
    ''' <summary>
    ''' Count of elements read at depth 1, the children of the document element, published as
    ''' Form1.DEChildCount.
    ''' </summary>
    Private childCount As Integer
    Private nodeCount As Long
    Private initialStartCount As Integer
    Private initialEndTagCount As Integer
    Private initialItemCount As Integer
    ''' <summary>
    ''' Byte position reached when InitialLoad finished its first buffer; ComputeSegmentStartByte
    ''' seeks fs there and stores it as the start byte of segment 1.
    ''' </summary>
    Private startByte As Long
    Private initialDepth As Integer
    ''' <summary>
    ''' endtagcount, startCount and emptyElementCount are reset at the start of each segment or
    ''' load, so they describe only the current one; column 2 of a storage row is endtagcount plus
    ''' emptyElementCount.
    ''' </summary>
    Private endtagcount As Integer
    Private startCount As Integer
    Private emptyElementCount As Integer

    ''' <summary>
    ''' Byte-level view of the source, opened read-only with FileShare.Read; the Find* scanners move
    ''' it forward in step with currxmlRdr, and its Position after a segment becomes the next
    ''' segment's start byte.
    ''' </summary>
    Private fs As FileStream
    Private selectedNodeVar As System.Windows.Forms.RichTextBox
    ''' <summary>
    ''' Holds the index into Form1.PathList returned by AddPathToList or PathIndex for the element
    ''' just read; it is written into the element's item string as the p field.
    ''' </summary>
    Private avgDupCount As Integer

    ''' <summary>
    ''' Buffer limit taken from Form1.bufferSize; it is compared with item and element counts, not
    ''' bytes, and InitialLoad divides it for large files before re-parsing.
    ''' </summary>
    Private bytesToRead As Integer = Form1.bufferSize
    Private quoteChr As String = String.Empty
    Private literal As String = String.Empty
    ''' <summary>
    ''' Semicolon-delimited set of path indexes seen in the current segment; it is seeded with ";"
    ''' so the Contains test for ";n;" also finds the first entry, e.g. ";3;7;".
    ''' </summary>
    Private strPathList As New StringBuilder
    ''' <summary>
    ''' Element names from the current element (top) back to the document element (bottom);
    ''' CollectPath trims it to the reader depth before pushing each new name.
    ''' </summary>
    Private pathStack As New Stack(Of String)
    ''' <summary>
    ''' Buffer and segment breaks are allowed on nodes of this type, EndElement, so a segment
    ''' normally ends just after an end tag; LoadBufferFromFile also uses it to recognise the
    ''' closing tag of the document element.
    ''' </summary>
    Private lastNodeType As XmlNodeType = XmlNodeType.EndElement

    'a constructor if you create it with no arguments
    Public Sub New()
        'call the initialization subroutine below - avoids redundant code.
        init()

    End Sub

    'Another possible constructor if you create it with an xml file argument:
    Public Sub New(ByVal xmlfile As String)

        ' Both constructors run init first; this one then opens the source read-only with sharing,
        ' although InitialLoad closes this stream and opens a fresh one before parsing.
        init()
        Me.fs = New FileStream(xmlfile, FileMode.Open, FileAccess.Read, FileShare.Read)
        ' quoteChr is copied from Form1 here and again at the start of every InitialLoad pass.
        quoteChr = Form1.quoteChr
    End Sub
    'your initialization code goes here
    Private Sub init()
    End Sub

    ''' <summary>
    ''' Returns the first focused child control; when none has focus the index stays 0 and
    ''' Controls(0) is returned, and with no child controls at all the Item call throws an
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Function FocusedControl() As Control

        Dim index As Integer = 0

        For intCtr As Integer = 0 To Me.Controls.Count - 1
            If Me.Controls.Item(intCtr).Focused Then
                index = intCtr
                Exit For
            End If
        Next


        Return Me.Controls.Item(index)

    End Function
    ''' <summary>
    ''' The getter returns the last assigned node; the setter ignores Nothing, so assigning it
    ''' leaves the previous selection in place.
    ''' </summary>
    Public Property SelectedNode() As RichTextBox
        Get
            Return selectedNodeVar
        End Get
        Set(ByVal Value As RichTextBox)
            If Value IsNot Nothing Then
                ' The selected node is coloured and focused, and SelectionLength is cleared so no
                ' text range inside it stays highlighted.
                Value.BackColor = Color.LightSkyBlue
                Value.Focus()
                selectedNodeVar = Value
                Value.SelectionLength = 0
                ' This must come after the assignment above, because CurrentSegment reads
                ' Me.SelectedNode to find the segment holding the node's linkedXmlKey.
                Form1.currentSegment = Me.CurrentSegment
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps the selected node to the segment holding it: it walks Form1.bufferedSegments in list
    ''' order, adding each segment's item count from storage column 4, and stops at the first
    ''' segment where the running total passes the node's linkedXmlKey. Example: buffered segments 2
    ''' and 3 with counts 100 and 80 and a key of 150 give totals 100 then 180, so 3 is returned. A
    ''' key beyond the total yields the last buffered segment.
    ''' </summary>
    Public ReadOnly Property CurrentSegment() As Integer

        Get

            ' A file indexed as a single segment has segmentCount 0, so every node is in segment
            ' 0.
            If Form1.segmentCount = 0 Then
                Return 0
            End If

            Dim bufferedSegment As Integer = -1
            ' The selected node must be a TalteNexTreeNode; its key is compared with running
            ' totals that start at zero with the first buffered segment.
            Dim tempElementKey As Integer = CType(Me.SelectedNode, TalteNexTreeNode).linkedXmlKey
            Dim segmentRecCountTotal As Integer = 0

            For bufferCtr As Integer = 0 To Form1.bufferedSegments.Count - 1
                bufferedSegment = Form1.bufferedSegments.Item(bufferCtr)
                segmentRecCountTotal += Convert.ToInt32(Form1.storage(bufferedSegment, 4))
                If segmentRecCountTotal > tempElementKey Then
                    Exit For
                End If
            Next
            ' With an empty bufferedSegments list the loop never runs and the last segment number
            ' is returned.
            If bufferedSegment = -1 Then
                bufferedSegment = Form1.segmentCount
            End If
            Return bufferedSegment
        End Get

    End Property
    ''' <summary>
    ''' Only a focused control tagged "xmlmaxtreenode" counts; -1 means none has focus, which makes
    ''' SelectedNodeNextNode scan from control 0 and SelectedNodePrevNode scan nothing.
    ''' </summary>
    Public ReadOnly Property SelectedNodeIndex() As Integer
        'returns index of selected node based on focus
        Get
            Dim nodeIndex As Integer = -1

            For counter As Integer = 0 To Me.Controls.Count - 1
                If Me.Controls(counter).Focused = True AndAlso _
                (Me.Controls(counter).Tag.ToString = "xmlmaxtreenode") Then
                    nodeIndex = counter
                    Exit For
                End If
            Next counter

            Return nodeIndex

        End Get

    End Property

    ''' <summary>
    ''' Finds the first child whose background is Cornsilk, or -1 when none has that colour; the
    ''' result depends only on colour, not on focus.
    ''' </summary>
    Public ReadOnly Property LastSelectedNodeIndex() As Integer

        Get
            Dim selectedNodeIndex As Integer = -1

            For counter As Integer = 0 To Me.Controls.Count - 1
                If Me.Controls(counter).BackColor = Color.Cornsilk Then
                    selectedNodeIndex = counter
                    Exit For
                End If
            Next counter

            Return selectedNodeIndex

        End Get

    End Property


    ''' <summary>
    ''' Returns the next node below the selection that has text and is not an end tag line (trimmed
    ''' text starting with "&lt;/"), or Nothing at the bottom or when none qualifies; controls of
    ''' other types are passed over by comparing the runtime type name.
    ''' </summary>
    Public ReadOnly Property SelectedNodeNextNode() As RichTextBox
        Get
            ' Checking BottomNode first avoids the scan when the selection is already the last
            ' node with text.
            If Me.SelectedNode Is Me.BottomNode Then
                Return Nothing
            End If

            ' If no node has focus, SelectedNodeIndex is -1 and the scan starts at control 0.
            For dx As Integer = Me.SelectedNodeIndex + 1 To Me.Controls.Count - 1
                If Me.Controls(dx).GetType.Name = "TalteNexTreeNode" Then
                    If Me.Controls(dx).Text <> String.Empty AndAlso Not _
                    CType(Me.Controls(dx), RichTextBox).Text.Trim.StartsWith("</") Then
                        Return Me.Controls(dx)
                    End If
                End If
            Next

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Mirror of SelectedNodeNextNode scanning upward; end tag lines and empty nodes are skipped
    ''' the same way.
    ''' </summary>
    Public ReadOnly Property SelectedNodePrevNode() As RichTextBox
        Get
            If Me.SelectedNode Is Me.TopNode Then
                Return Nothing
            End If

            ' With SelectedNodeIndex at -1 the range runs from -2 down to 0, so the loop body
            ' never runs and Nothing is returned.
            For dx As Integer = Me.SelectedNodeIndex - 1 To 0 Step -1
                If Me.Controls(dx).GetType.Name = "TalteNexTreeNode" Then
                    If Me.Controls(dx).Text <> String.Empty AndAlso Not _
                        CType(Me.Controls(dx), RichTextBox).Text.Trim.StartsWith("</") Then
                        Return Me.Controls(dx)
                    End If
                End If
            Next

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Whole node rows that fit in the control's height, by integer division: a height of 410 with
    ''' a node height of 20 gives 20.
    ''' </summary>
    Public ReadOnly Property VisibleCount() As Integer
        Get
            Return CInt(Me.Height \ Form1.TalteNexTreeNodeHeight)
        End Get
    End Property


    ''' <summary>
    ''' The first child control regardless of type or text; Nothing when the container is empty.
    ''' </summary>
    Public ReadOnly Property TopNode() As RichTextBox
        Get
            If Me.Controls.Count > 0 Then
                Return Me.Controls(0)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Scans children from the end for the last TalteNexTreeNode with text; unlike the next and
    ''' previous properties, an end tag line can be returned here.
    ''' </summary>
    Public ReadOnly Property BottomNode() As RichTextBox
        Get

            For farts As Integer = Me.Controls.Count - 1 To 0 Step -1
                If Me.Controls(farts).GetType.Name = "TalteNexTreeNode" Then
                    If Me.Controls(farts).Text <> String.Empty Then
                        Return Me.Controls(farts)
                    End If
                End If

            Next

            Return Nothing
        End Get
    End Property

#Region "Begin Buffer Methods"
    ''' <summary>
    ''' Scans fs forward for the next element start tag: a '&lt;' whose next character is not '!',
    ''' '?', '[' or '/'. Comments, declarations, CDATA and end tags are passed over. It then reads
    ''' on to the tag's closing '&gt;' so the stream ends after the start tag. The returned value is
    ''' the offset of the '&lt;' itself: posn is advanced only through the character after '&lt;',
    ''' so subtracting two characters (2*offset bytes) lands on it. With offset 1 and '&lt;' at byte
    ''' 500, posn is 502 and 500 is returned.
    ''' </summary>
    Friend Shared Function FindStartElement(ByVal fs As FileStream, ByVal offset As Integer, ByVal fileLen As Long) As Long
        Dim posn As Long = fs.Position
        Dim nextByte As Integer = 0
        While posn < fileLen
            nextByte = fs.ReadByte
            posn += 1
            ' With offset 2 each character is two bytes; both are read and only the second is kept
            ' for the comparisons.
            If offset = 2 Then
                nextByte = fs.ReadByte
                posn += 1
            End If

            If nextByte = &H3C Then
                nextByte = fs.ReadByte
                posn += 1
                If offset = 2 Then
                    nextByte = fs.ReadByte
                    posn += 1
                End If

                Select Case nextByte

                    ' These cases are empty, so the outer While simply continues and non-element
                    ' markup is skipped.
                    Case &H21 'comment or doctype

                    Case &H3F 'processing instruction

                    Case &H5B 'cdata

                    Case Else
                        ' A '/' would make this an end tag; only a start tag enters the scan to
                        ' '>' below.
                        If nextByte <> &H2F Then
                            Dim quoteByte As Integer = 0
                            ' A '>' ends the tag only outside quotes: quoteByte holds the opening
                            ' quote byte until the same byte appears again, so a '>' inside a
                            ' value such as a="x>y" does not stop the scan. Quote tracking starts
                            ' only when offset is 1.
                            While (nextByte <> &H3E OrElse quoteByte <> 0)
                                ' posn is not advanced in this inner loop, which keeps the return
                                ' value pointing at the '<' while fs moves past the whole tag.
                                nextByte = fs.ReadByte
                                If offset = 2 Then
                                    nextByte = fs.ReadByte
                                End If
                                If offset = 1 AndAlso quoteByte = 0 AndAlso (nextByte = &H22 OrElse nextByte = &H27) Then
                                    quoteByte = nextByte
                                ElseIf nextByte = quoteByte Then
                                    quoteByte = 0
                                End If
                            End While
                            ' Leaves the outer loop once a full start tag has been consumed.
                            Exit While
                        End If
                End Select

            End If

        End While

        Return posn - 2 * offset
    End Function


    ''' <summary>
    ''' Advances fs to just past the next complete comment: it matches '&lt;', '!', '-', '-' one
    ''' character at a time, then reads until a '&gt;' that follows at least two consecutive dashes.
    ''' Unlike FindStartElement, the returned posn is the offset after the closing '&gt;'. A '&lt;'
    ''' followed by anything else restarts the match at the next character.
    ''' </summary>
    Friend Shared Function FindComment(ByVal fs As FileStream, ByVal offset As Integer, ByVal fileLen As Long) As Long
        Dim lessthan As Integer = &H3C '<
        Dim exclamation As Integer = &H21 '!
        Dim dash As Integer = &H2D  ' -
        Dim gt As Integer = &H3E 'greaterthan
        Dim posn As Long = fs.Position
        Dim nextByte As Integer = 0
        Dim blnEndTagFound As Boolean = False
        While posn < fileLen AndAlso Not blnEndTagFound
            nextByte = fs.ReadByte
            posn += 1
            If offset = 2 Then 'unicode
                nextByte = fs.ReadByte
                posn += 1
            End If

            If nextByte = lessthan Then
                nextByte = fs.ReadByte
                posn += 1
                If offset = 2 Then 'unicode
                    nextByte = fs.ReadByte
                    posn += 1
                End If
                If nextByte = exclamation Then
                    nextByte = fs.ReadByte
                    posn += 1
                    If offset = 2 Then 'unicode
                        nextByte = fs.ReadByte
                        posn += 1
                    End If
                    If nextByte = dash Then
                        nextByte = fs.ReadByte
                        posn += 1
                        If offset = 2 Then 'unicode
                            nextByte = fs.ReadByte
                            posn += 1
                        End If
                        If nextByte = dash Then
                            nextByte = fs.ReadByte
                            posn += 1
                            If offset = 2 Then 'unicode
                                nextByte = fs.ReadByte
                                posn += 1
                            End If
                            'Start End Search

                            Dim dashCount As Integer = 0
                            ' dashCount counts consecutive '-' characters and resets on any other
                            ' byte; for the ending "x-->", x gives 0, the dashes give 1 then 2,
                            ' and the '>' is accepted because the count is 2, while "a->" does not
                            ' end the comment.
                            While nextByte <> gt OrElse dashCount < 2
                                If nextByte = dash Then
                                    dashCount += 1
                                Else
                                    dashCount = 0
                                End If
                                nextByte = fs.ReadByte
                                posn += 1
                                If offset = 2 Then 'unicode
                                    nextByte = fs.ReadByte
                                    posn += 1
                                End If

                            End While
                            ' process end-of-comment here
                            blnEndTagFound = True

                        End If
                    End If
                End If
            End If

        End While

        Return posn
    End Function

    ''' <summary>
    ''' Advances fs past the next end tag: the first '&lt;' followed by '/' after the current
    ''' position, read through its '&gt;'. The tag name is not checked, so fs stays in step only
    ''' because callers call this once per EndElement the reader reports. Returns the offset just
    ''' after the '&gt;'.
    ''' </summary>
    Friend Shared Function FindEndTag(ByVal fs As FileStream, ByVal offset As Integer, ByVal fileLen As Long) As Long
        Dim gt As Integer = &H3E '>
        Dim slash As Integer = &H2F '/
        Dim posn As Long = fs.Position
        Dim nextByte As Integer = 0
        Dim blnEndTagFound As Boolean = False
        While posn < fileLen AndAlso Not blnEndTagFound
            nextByte = fs.ReadByte
            posn += 1
            If offset = 2 Then 'unicode
                nextByte = fs.ReadByte
                posn += 1
            End If

            Select Case nextByte

                Case &H3C
                    nextByte = fs.ReadByte
                    posn += 1
                    If offset = 2 Then 'unicode
                        nextByte = fs.ReadByte
                        posn += 1
                    End If

                    ' Once "</" is found the flag ends the outer loop after the inner loop reaches
                    ' '>'.
                    If nextByte = slash Then
                        blnEndTagFound = True
                        'Start looking for end of endtag
                        While nextByte <> gt
                            nextByte = fs.ReadByte
                            posn += 1
                            If offset = 2 Then 'unicode
                                nextByte = fs.ReadByte
                                posn += 1
                            End If

                        End While

                    End If

            End Select

        End While

        Return posn
    End Function

    'cdata start is <![CDATA[ and cdata end (not end tag) is]]> 
    Friend Shared Function FindCdata(ByVal fs As FileStream, ByVal offset As Integer, ByVal fileLen As Long) As Long

        ' Advances fs past the next CDATA section: after matching '<', '!' and '[' it compares the
        ' following characters with the letters of the CDATA keyword one at a time, then reads
        ' until a '>' preceded by at least two ']' characters, returning the offset after that
        ' '>'. A mismatch at any step restarts the search at the next character.
        Dim exclamation As Integer = &H21 '!
        Dim rightBracket As Integer = &H5D ']
        Dim gt As Integer = &H3E ' greaterthan
        Dim lessthan As Integer = &H3C ' less than
        Dim leftBracket As Integer = &H5B '[

        Dim posn As Long = fs.Position
        Dim nextByte As Integer = 0

        Dim blnEndTagFound As Boolean = False

        While posn < fileLen AndAlso Not blnEndTagFound

            nextByte = fs.ReadByte
            posn += 1
            If offset = 2 Then 'unicode
                nextByte = fs.ReadByte
                posn += 1
            End If
            If nextByte = lessthan Then
                nextByte = fs.ReadByte
                posn += 1
                If offset = 2 Then 'unicode
                    nextByte = fs.ReadByte
                    posn += 1
                End If
                If nextByte = exclamation Then
                    nextByte = fs.ReadByte
                    posn += 1
                    If offset = 2 Then 'unicode
                        nextByte = fs.ReadByte
                        posn += 1
                    End If
                    If nextByte = leftBracket Then
                        nextByte = fs.ReadByte
                        posn += 1
                        If offset = 2 Then 'unicode
                            nextByte = fs.ReadByte
                            posn += 1
                        End If

                        If nextByte = &H43 Then

                            nextByte = fs.ReadByte
                            posn += 1
                            If offset = 2 Then 'unicode
                                nextByte = fs.ReadByte
                                posn += 1
                            End If
                            If nextByte = &H44 Then
                                nextByte = fs.ReadByte
                                posn += 1
                                If offset = 2 Then 'unicode
                                    nextByte = fs.ReadByte
                                    posn += 1
                                End If
                                If nextByte = &H41 Then
                                    nextByte = fs.ReadByte
                                    posn += 1
                                    If offset = 2 Then 'unicode
                                        nextByte = fs.ReadByte
                                        posn += 1
                                    End If
                                    If nextByte = &H54 Then
                                        nextByte = fs.ReadByte
                                        posn += 1
                                        If offset = 2 Then 'unicode
                                            nextByte = fs.ReadByte
                                            posn += 1
                                        End If

                                        If nextByte = &H41 Then

                                            ' Same counting as FindComment: consecutive ']' bytes
                                            ' raise bracketCount and any other byte resets it, so
                                            ' "]]>" ends the section but "]>" does not.
                                            Dim bracketCount As Integer = 0
                                            While nextByte <> gt OrElse bracketCount < 2
                                                If nextByte = rightBracket Then
                                                    bracketCount += 1
                                                Else
                                                    bracketCount = 0
                                                End If
                                                nextByte = fs.ReadByte
                                                posn += 1
                                                If offset = 2 Then 'unicode
                                                    nextByte = fs.ReadByte
                                                    posn += 1
                                                End If
                                            End While

                                            blnEndTagFound = True
                                            ' process end of cdata here
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        End While


        Return posn
    End Function

    ''' <summary>
    ''' Reads one segment's worth of nodes from currxmlRdr, keeping fs in step, and records what is
    ''' needed to parse the segment on its own later. Storage column 10 receives the ancestor path
    ''' of the segment's first element. Column 5 receives dummy start tags for end tags whose start
    ''' lies in an earlier segment. Column 6 receives closing tags for elements still open at the
    ''' break. depth returns the depth of the last non-whitespace node read, and the result is the
    ''' number of end tags read.
    ''' </summary>
    Private Function SegmentBytes(ByVal bufferNum As Integer, ByRef depth As Integer) As Integer

        Dim offset As Integer = 1
        ' Two bytes per character when the encoding reports utf-16 or a body name starting with
        ' UNICODE; the Find* scanners step by this amount.
        If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then offset = 2

        Dim fileLen As Long = fs.Length
        Dim childNodeCount As Integer = 0
        ' Names of elements opened in this segment and not yet closed; whatever remains at the end
        ' becomes the column 6 closing tags.
        Dim ElementStack As New Stack
        ' End tags that could not be matched against ElementStack, i.e. elements opened before
        ' this segment began; they become the column 5 start tags.
        Dim childElements As New ArrayList

        Dim startTags As String = String.Empty
        Dim endTags As String = String.Empty
        ' Snapshot of the lifetime counter, so elementCount - startElementCount is the number of
        ' items counted in this segment.
        Dim startElementCount As Long = elementCount

        endtagcount = 0
        startCount = 0
        emptyElementCount = 0

        Dim isComplexText As Boolean = False
        Dim blnParentIsElement As Boolean = False
        Dim blnTextRead As Boolean = False
        Dim readCount As Integer = 0

        ' One end-tag counter per reader depth 0 to 9; deeper end tags are not counted. They
        ' decide bufferMaxDepth, the deepest level at which the segment may break.
        Dim depthCounters As New List(Of Integer)
        Dim elementCtr As Integer
        For elementCtr = 1 To 10
            depthCounters.Add(0)
        Next
        Dim bufferMaxDepth As Integer = 0
        While currxmlRdr.Read
            ' Whitespace nodes neither count nor move fs, and they leave depth unchanged.
            If currxmlRdr.NodeType = XmlNodeType.Whitespace Then
                Continue While
            Else
                depth = currxmlRdr.Depth
            End If

            Select Case currxmlRdr.NodeType

                Case XmlNodeType.Element

                    ' Only the side effect matters here: fs moves past this start tag so its
                    ' position keeps pace with the reader.
                    FindStartElement(fs, offset, fileLen)

                    If Form1.ProcessXmlPaths Then
                        ' CollectPath with no correction trims pathStack to the reader depth and
                        ' pushes this name; AddPathToList returns its index in Form1.PathList,
                        ' adding the path if new, and the index enters strPathList only once per
                        ' segment.
                        avgDupCount = AddPathToList(CollectPath(currxmlRdr, 0))
                        If Not strPathList.ToString.Contains(";" & avgDupCount.ToString & ";") Then strPathList.Append(avgDupCount.ToString & ";")

                        ' For the first element of the segment the stack holds it on top and its
                        ' ancestors beneath; starting at index 1 skips the element itself, so for
                        ' root/a/b with b current the stored string is "a;root;".
                        ' LoadBufferFromFile splits, reverses and pushes this to rebuild the same
                        ' stack.
                        If startCount = 0 Then
                            'store the path of the parents of the first element in the segment
                            Dim pathAry As String() = pathStack.ToArray
                            Dim pathLen As Integer = pathAry.Length
                            Dim pathStr As String = String.Empty
                            For pathCtr As Integer = 1 To pathLen - 1
                                pathStr = pathStr & pathAry(pathCtr) & ";"
                            Next
                            Form1.storage(bufferNum, 10) = pathStr
                        End If
                    End If
                    lastElementRead = currxmlRdr.Name

                    startCount += 1 'for this segment
                    elementCount += 1 'lifetime
                    nodeCount += 1

                    ' Elements directly under the document element are counted toward
                    ' Form1.DEChildCount.
                    If depth = 1 Then
                        childCount += 1
                        childNodeCount += readCount
                    End If

                    ' Only non-empty elements can have an end tag, so only they are pushed for
                    ' later matching.
                    If Not currxmlRdr.IsEmptyElement Then
                        isComplexText = True
                        blnParentIsElement = True
                        ElementStack.Push(currxmlRdr.Name)
                    Else
                        isComplexText = False
                        blnParentIsElement = False
                        emptyElementCount += 1
                    End If

                    blnTextRead = False

                    ' Runs only when illegal characters are not allowed: each attribute value's
                    ' text parts go through ContractEntities, are joined and passed to
                    ' InvalidXmlChar; the reader ends on the last attribute and the next Read
                    ' moves on normally.
                    If currxmlRdr.HasAttributes AndAlso Not Form1.AllowIllegalChars Then
                        Dim rawAttributes As New StringBuilder
                        currxmlRdr.MoveToFirstAttribute()
                        Do
                            While currxmlRdr.ReadAttributeValue()
                                Select Case currxmlRdr.NodeType
                                    Case XmlNodeType.Text
                                        rawAttributes.Append(Form1.ContractEntities(currxmlRdr.Value))
                                End Select
                            End While

                        Loop While currxmlRdr.MoveToNextAttribute

                        If Not Form1.AllowIllegalChars Then
                            Dim errpos As Integer = InvalidXmlChar(rawAttributes.ToString)
                            ' Answering No raises an exception that ComputeSegmentStartByte's
                            ' general handler turns into a fatal error, so indexing stops; Yes
                            ' carries on with the segment.
                            If errpos >= 0 Then
                                Dim errStr As String = "Illegal XML character. Line" & currxmlRdr.LineNumber.ToString & System.Environment.NewLine & _
                                " See Options Dialog for illegal character handling options. Continue?"
                                Dim caption As String = ""

                                Dim result As DialogResult
                                result = MessageBox.Show(errStr, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                                If result = Windows.Forms.DialogResult.No Then
                                    'close things and quit:
                                    Throw New System.Exception("Illegal XML character", Nothing)
                                End If
                            End If
                        End If
                    End If

                ' Text gets the same illegal-character check as attribute values.
                Case XmlNodeType.Text

                    If Not Form1.AllowIllegalChars Then
                        Dim errpos As Integer = InvalidXmlChar(Form1.ContractEntities(currxmlRdr.Value))
                        If errpos >= 0 Then
                            Dim errStr As String = "Illegal XML character. Line" & currxmlRdr.LineNumber.ToString _
                                               & " Position " & currxmlRdr.LinePosition.ToString & System.Environment.NewLine _
                                                & " See Options Dialog for illegal character handling options. Continue?"
                            Dim caption As String = ""

                            Dim result As DialogResult
                            result = MessageBox.Show(errStr, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                            If result = Windows.Forms.DialogResult.No Then
                                'close things and quit:
                                Throw New System.Exception("Illegal XML character", Nothing)
                            End If
                        End If
                    End If

                    ' Text read straight after a start tag is not counted because the item lists
                    ' store it inside that element's item; text after a child or an end tag counts
                    ' as a separate item.
                    If blnParentIsElement AndAlso isComplexText <> False Then 'the reader is on the text of an element
                        'do not increment counts here
                        blnTextRead = True

                    Else
                        elementCount += 1 'lifetime element count
                        nodeCount += 1 'child element value
                        blnTextRead = False

                    End If

                ' Depths 0 to 9 are tallied for the bufferMaxDepth choice below; the Depth check
                ' keeps the index inside the ten counters.
                Case XmlNodeType.EndElement

                    If currxmlRdr.Depth < 10 Then

                        depthCounters.Item(currxmlRdr.Depth) += 1

                    End If

                    ' fs is advanced past this end tag to stay in step with the reader.
                    FindEndTag(fs, offset, fileLen)

                    ' The document element's end tag, at depth 0, is never matched or recorded. A
                    ' name matching the top of ElementStack closes an element from this segment;
                    ' any other end tag belongs to an element opened in an earlier segment.
                    If currxmlRdr.Depth > 0 Then
                        If ElementStack.Count > 0 AndAlso DirectCast(ElementStack.Peek(), String) = currxmlRdr.Name Then
                            ElementStack.Pop()
                        Else
                            'can not reconcile. mark as endTag from prev segment
                            childElements.Add(currxmlRdr.Name)
                        End If
                    End If

                    endtagcount += 1

                    ' An end tag counts as its own item unless text was just read, in which case
                    ' it joins the element's item: <a></a> counts 2 items, start and end, while
                    ' <a>x</a> counts 1.
                    If Not blnTextRead Then
                        If Not isComplexText OrElse (isComplexText AndAlso blnParentIsElement = True) Then
                            elementCount += 1
                        End If
                    End If

                    blnTextRead = False
                    isComplexText = False
                    blnParentIsElement = False

                ' fs is moved past the CDATA section. Each CDATA, comment, processing instruction,
                ' declaration and document type counts as one item, but only CDATA and comments
                ' move fs.
                Case XmlNodeType.CDATA

                    FindCdata(fs, offset, fileLen)

                    elementCount += 1
                    nodeCount += 1
                    isComplexText = False
                    blnTextRead = False

                Case XmlNodeType.Comment

                    FindComment(fs, offset, fileLen)

                    elementCount += 1
                    nodeCount += 1
                    isComplexText = False
                    blnTextRead = False

                Case XmlNodeType.ProcessingInstruction

                    elementCount += 1
                    nodeCount += 1
                    isComplexText = False
                    blnTextRead = False

                Case XmlNodeType.XmlDeclaration

                    elementCount += 1
                    nodeCount += 1


                    isComplexText = False
                    blnTextRead = False

                Case XmlNodeType.DocumentType
                    elementCount += 1
                    nodeCount += 1

                    isComplexText = False
                    blnTextRead = False

            End Select
            ' The break test starts only once the segment has more than bytesToRead items.
            If elementCount - startElementCount > Me.bytesToRead Then

                ' bufferMaxDepth is chosen once per segment: the shallowest depth from 1 to 9 that
                ' has seen more than one end tag and at least bytesToRead \ 100 of them, or 1 if
                ' none qualifies. With bytesToRead 2000 the threshold is 20, so a depth with 25
                ' end tags qualifies.
                If bufferMaxDepth = 0 Then
                    For elementCtr = 1 To depthCounters.Count - 1
                        If depthCounters.Item(elementCtr) > 1 AndAlso _
                                depthCounters.Item(elementCtr) >= bytesToRead \ 100 Then
                            bufferMaxDepth = elementCtr
                            Exit For
                        End If
                    Next
                    If bufferMaxDepth = 0 Then
                        bufferMaxDepth = 1
                    End If

                End If

                ' The segment ends only on an end tag, an empty element, or, past 1.5 times the
                ' limit, a comment or CDATA; and only at a depth no greater than bufferMaxDepth,
                ' with no element of this segment left open, or past 1.5 times the limit. Breaking
                ' at a shallow depth leaves fewer open elements for column 6.
                If (currxmlRdr.NodeType = lastNodeType OrElse currxmlRdr.IsEmptyElement OrElse _
                    (elementCount - startElementCount >= bytesToRead * 1.5 AndAlso _
                    (currxmlRdr.NodeType = XmlNodeType.Comment OrElse currxmlRdr.NodeType = XmlNodeType.CDATA))) AndAlso _
                    (currxmlRdr.Depth <= bufferMaxDepth OrElse ElementStack.Count = 0 OrElse _
                    elementCount - startElementCount >= bytesToRead * 1.5) Then

                    Exit While

                End If
            End If
            readCount += 1
        End While

        Dim endTagStr As String = String.Empty
        ' Unmatched end tags are listed innermost first, so they are emitted in reverse to open
        ' the outer element first: seen as </c> then </b>, the string becomes "<b xx='missing'><c
        ' xx='missing'>". DecodeByte writes it ahead of the segment bytes so the temp file parses.
        If childElements.Count > 0 Then
            For index As Integer = childElements.Count - 1 To 0 Step -1
                endTagStr = "<" & DirectCast(childElements.Item(index), String) & " xx='missing'>"
                startTags &= endTagStr
            Next
            Form1.storage(bufferNum, 5) = startTags
        End If

        endTagStr = String.Empty
        ' Popping gives the innermost element first, as proper nesting needs: open elements b then
        ' c produce "</c></b>", written after the segment bytes by DecodeByte.
        If ElementStack.Count > 0 Then
            Dim numParentNodes As Integer = ElementStack.Count
            For index As Integer = 0 To numParentNodes - 1
                endTagStr = "</" & DirectCast(ElementStack.Pop, String) & ">"
                endTags = endTags & endTagStr
            Next
            Form1.storage(bufferNum, 6) = endTags
        End If

        Return endtagcount

    End Function

    ''' <summary>
    ''' Writes a temp file in Form1.tempFolder holding one segment as a standalone document and
    ''' returns its path: the document element's start tag (Form1.docElemTreeNode.Text) unless
    ''' segmentStart is 10 or less, the column 5 start tags, the raw bytes from segmentStart to
    ''' segmentStop, the column 6 end tags, and the document element's closing tag unless the
    ''' segment reaches the end of the file. localfs must be positioned at segmentStart on entry,
    ''' since the bytes are read from its current position.
    ''' </summary>
    Private Function DecodeByte(ByVal segmentStart As Long, ByVal segmentStop As Long, ByVal localfs As FileStream, ByVal bufferNum As Integer) As String

        Dim byteCount As Integer = 0
        Dim chars() As Char = Nothing
        Dim myByteArray() As Byte = Nothing
        Dim byteArrayEndTagStr() As Byte = Nothing
        Dim s As String = String.Empty

        'The segment start tags and end tags are written around the segment bytes in a temp file

        If Not String.IsNullOrEmpty(Form1.storage(bufferNum, 5)) Then
            s = Form1.storage(bufferNum, 5) 'segment starttags

            ' For utf-16 and UNICODE body names the characters are encoded with Encoding.Unicode
            ' into a buffer sized by Form1.enc.GetByteCount; other encodings use Form1.enc for
            ' both steps. The same pattern repeats for the end tags and the document element's
            ' tags below.
            byteCount = Form1.enc.GetByteCount(s.ToCharArray)
            myByteArray = New Byte(byteCount - 1) {} 'the bytes of s
            chars = s.ToCharArray
            If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then
                System.Text.Encoding.Unicode.GetBytes(chars, 0, chars.Length, myByteArray, 0)
            Else
                Form1.enc.GetBytes(chars, 0, chars.Length, myByteArray, 0)

            End If
        End If
        If Not String.IsNullOrEmpty(Form1.storage(bufferNum, 6)) Then
            s = Form1.storage(bufferNum, 6)  'segment end tags

            byteCount = Form1.enc.GetByteCount(s.ToCharArray)
            byteArrayEndTagStr = New Byte(byteCount - 1) {} 'the bytes of s
            chars = s.ToCharArray

            If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then
                System.Text.Encoding.Unicode.GetBytes(chars, 0, chars.Length, byteArrayEndTagStr, 0)
            Else
                Form1.enc.GetBytes(chars, 0, chars.Length, byteArrayEndTagStr, 0)
            End If
        End If

        Dim docElemTag As String = Form1.docElemTreeNode.Text
        Dim docElemAry As Byte() = {}
        Dim docElemStr As String = docElemTag
        byteCount = Form1.enc.GetByteCount(docElemStr.ToCharArray)
        Dim docElemByteAry As Byte() = New Byte(byteCount - 1) {} 'the bytes of s
        chars = docElemStr.ToCharArray
        If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then
            System.Text.Encoding.Unicode.GetBytes(chars, 0, chars.Length, docElemByteAry, 0)
        Else
            Form1.enc.GetBytes(chars, 0, chars.Length, docElemByteAry, 0)

        End If

        ' The closing tag is rebuilt from Form1.rootNode rather than taken from the tree node's
        ' text.
        Dim closeDocElemTag As String = "</" & Form1.rootNode & ">"
        byteCount = Form1.enc.GetByteCount(closeDocElemTag.ToCharArray)
        Dim closeDocElemByteAry As Byte() = New Byte(byteCount - 1) {} 'the bytes of s
        chars = closeDocElemTag.ToCharArray
        If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then
            System.Text.Encoding.Unicode.GetBytes(chars, 0, chars.Length, closeDocElemByteAry, 0)
        Else
            Form1.enc.GetBytes(chars, 0, chars.Length, closeDocElemByteAry, 0)
        End If

        Dim tempFile As String = Form1.tempFolder & "\taltenex.tmp"

        ' Big-endian UTF-16 stops move up by one at end of file and are rounded to an even span
        ' otherwise, so the copy holds whole two-byte characters: start 100 and stop 151 span 51
        ' bytes, so stop becomes 152.
        If segmentStop = localfs.Length AndAlso Form1.enc Is Encoding.BigEndianUnicode Then segmentStop += 1
        If Form1.enc Is Encoding.BigEndianUnicode AndAlso (segmentStop - segmentStart) Mod 2 = 1 Then segmentStop += 1

        Dim len As Integer

        ' For UTF-16 segments other than the first, one byte is consumed before the read below, so
        ' the copy begins one byte after segmentStart; when the segment runs to the end of the
        ' file the start is also moved to keep the read inside the file.
        If segmentStart > 10 Then
            If Form1.enc Is Encoding.Unicode OrElse Form1.enc Is Encoding.BigEndianUnicode Then
                localfs.ReadByte()
                If segmentStop >= localfs.Length AndAlso (localfs.Position + (segmentStop - segmentStart) > segmentStop) Then
                    If Form1.enc Is Encoding.Unicode Then
                        segmentStart += 1
                    ElseIf Form1.enc Is Encoding.BigEndianUnicode Then
                        segmentStart += (segmentStop - localfs.Length)
                    End If
                End If
            End If
        End If

        ' CInt throws an OverflowException for a span over Int32.MaxValue bytes, so one segment
        ' must stay below 2 GB.
        len = CInt(segmentStop - segmentStart)
        docElemAry = New Byte(len - 1) {}

        ' The segment bytes are copied without decoding, so the temp file keeps the source
        ' encoding between the inserted tags.
        localfs.Read(docElemAry, 0, len)
        Using xfs As New FileStream(tempFile, FileMode.Create, FileAccess.Write)
            If segmentStart > 10 Then
                'not the top segment, so the document element start tag is written first
                xfs.Write(docElemByteAry, 0, docElemByteAry.Length)
            End If


            ' The column 5 tags go between the document element's start tag and the segment so the
            ' segment's unmatched end tags close them.
            If Not myByteArray Is Nothing AndAlso myByteArray.Length > 0 Then xfs.Write(myByteArray, 0, myByteArray.Length)

            xfs.Write(docElemAry, 0, len)

            If Not byteArrayEndTagStr Is Nothing AndAlso byteArrayEndTagStr.Length > 0 Then xfs.Write(byteArrayEndTagStr, 0, byteArrayEndTagStr.Length)

            ' The last segment already holds the real closing tag of the document element, so it
            ' is added only for earlier segments.
            If segmentStop < localfs.Length Then
                xfs.Write(closeDocElemByteAry, 0, closeDocElemByteAry.Length)
            End If

            xfs.Close()
            xfs.Dispose()

        End Using
        ' The buffer is cleared before returning; the temp file is recreated with FileMode.Create
        ' on every call, so only one segment's file exists at a time.
        Array.Clear(docElemAry, 0, docElemAry.Length)
        Return tempFile

    End Function

    ''' <summary>
    ''' Reads one character unit, keeping the last byte read; at end of stream FileStream.ReadByte
    ''' returns -1 and so does this.
    ''' </summary>
    Private Function ReadByte(ByVal fl As Integer, ByVal s As FileStream) As Integer
        Dim tmpByte As Integer

        tmpByte = s.ReadByte
        If fl = 2 Then 'unicode 16 byte - read the second byte of the character
            tmpByte = s.ReadByte
        End If
        Return tmpByte
    End Function

#End Region

#Region "DocType"
    ''' <summary>
    ''' Finds the DOCTYPE declaration by raw bytes and returns its text decoded with enc, or an
    ''' empty string when none is found. After skipping bytes before the first '&lt;' it scans for
    ''' '&lt;' followed by '!' and the DOCTYPE letters, notes where that '&lt;' is, and reads to the
    ''' closing '&gt;', treating an internal subset in square brackets as a block so a '&gt;' inside
    ''' it does not end the declaration. The bytes from the '&lt;' to past the '&gt;' are then read
    ''' again and decoded. The stream position changes, so callers save and restore it.
    ''' </summary>
    Public Function FindDocType(ByVal fs As FileStream, ByVal enc As Encoding, ByVal endTagCount As Integer) As String

        Dim offset As Integer = 1
        If enc.BodyName = "utf-16" OrElse enc.BodyName.ToUpper.StartsWith("UNICODE") Then offset = 2


        Dim DocTypeStr As String = String.Empty
        Dim blnEndTagFound As Boolean = False
        Dim before_dtd As Integer = 0
        Dim dtd_back_byte As Integer = &H21
        Dim lt As Integer = &H3C
        Dim gt As Integer = &H3E
        Dim leftbracket As Integer = &H5B
        Dim rightbracket As Integer = &H5D
        Dim fs_length As Long = fs.Length
        Dim skipbytecount As Integer = 0
        Dim nextbyte As Integer = 0

        Try
            fs.Seek(0, SeekOrigin.Begin)

            ' Counts bytes before the first '<', such as a byte order mark, then seeks back to
            ' that '<'; for two-byte encodings it seeks one byte earlier, so each pair read by
            ' ReadByte ends on the byte that held '<'. With a three-byte UTF-8 mark, '<' is found
            ' when skipbytecount is 3 and the stream is set to 3.
            While nextbyte <> lt
                nextbyte = fs.ReadByte
                If nextbyte = lt Then
                    If skipbytecount = 0 Then
                        fs.Seek(0, SeekOrigin.Begin)
                    ElseIf offset = 2 Then
                        fs.Seek(skipbytecount - 1, SeekOrigin.Begin)
                    Else
                        fs.Seek(skipbytecount, SeekOrigin.Begin)
                    End If
                    Exit While
                End If
                skipbytecount += 1
            End While

            ' skipbytecount now serves as the position counter, advanced by offset for every
            ' character read.
            While skipbytecount < fs_length AndAlso Not blnEndTagFound

                nextbyte = ReadByte(offset, fs)
                skipbytecount += offset
                Select Case nextbyte

                    Case &H3C
                        ' Offset of the '<' just read; it becomes the start of the copied bytes if
                        ' this proves to be the DOCTYPE.
                        before_dtd = skipbytecount - offset
                        nextbyte = ReadByte(offset, fs)
                        skipbytecount += offset
                        ' Each nested test matches one more character of "!DOCTYPE"; a mismatch
                        ' falls back to the outer loop, which goes on scanning from the current
                        ' character.
                        If nextbyte = dtd_back_byte Then
                            nextbyte = ReadByte(offset, fs)
                            skipbytecount += offset
                            If nextbyte = &H44 Then
                                nextbyte = ReadByte(offset, fs)
                                skipbytecount += offset
                                If nextbyte = &H4F Then
                                    nextbyte = ReadByte(offset, fs)
                                    skipbytecount += offset
                                    If nextbyte = &H43 Then
                                        nextbyte = ReadByte(offset, fs)
                                        skipbytecount += offset
                                        If nextbyte = &H54 Then
                                            nextbyte = ReadByte(offset, fs)
                                            skipbytecount += offset
                                            If nextbyte = &H59 Then
                                                nextbyte = ReadByte(offset, fs)
                                                skipbytecount += offset
                                                If nextbyte = &H50 Then
                                                    nextbyte = ReadByte(offset, fs)
                                                    skipbytecount += offset
                                                    If nextbyte = &H45 Then
                                                        'Start of DTD processing code
                                                        While nextbyte <> gt
                                                            nextbyte = ReadByte(offset, fs)
                                                            skipbytecount += offset
                                                            ' On '[' the scan reads to the next ']' and then to
                                                            ' the next '>', sets the flag and leaves the loop,
                                                            ' since declarations inside the subset may contain
                                                            ' '>' that must not end the DOCTYPE.
                                                            If nextbyte = leftbracket Then
                                                                'Now we have to keep reading because dtds can contain >
                                                                nextbyte = ReadByte(offset, fs)
                                                                skipbytecount += offset
                                                                While nextbyte <> rightbracket
                                                                    skipbytecount += offset
                                                                    nextbyte = ReadByte(offset, fs)
                                                                End While
                                                                If nextbyte = rightbracket Then
                                                                    'Find the next >
                                                                    While nextbyte <> gt
                                                                        skipbytecount += offset
                                                                        nextbyte = ReadByte(offset, fs)
                                                                    End While
                                                                    If nextbyte = gt Then
                                                                        blnEndTagFound = True
                                                                        Exit While
                                                                    End If

                                                                End If

                                                            End If

                                                        End While
                                                        ' Without an internal subset the first '>' ends the
                                                        ' declaration.
                                                        If nextbyte = gt Then
                                                            blnEndTagFound = True
                                                        End If

                                                    End If
                                                End If

                                            End If
                                        End If

                                    End If

                                End If

                            End If

                        End If

                End Select

            End While
            If blnEndTagFound = True Then

                ' The copy runs from the '<' to the byte counted past the '>': for a '<' at offset
                ' 40 and a count ending at 75, 35 bytes are read from offset 40.
                Dim b As Byte() = New Byte(skipbytecount - before_dtd - 1) {}
                If Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then
                    'UNICODE Byte Order Mark consumes 2 bytes. Minus -1 means that the total string is 1 byte shorter.
                    fs.Seek(before_dtd - 1, SeekOrigin.Begin)
                    fs.Read(b, 0, skipbytecount - before_dtd)
                Else
                    fs.Seek(before_dtd, SeekOrigin.Begin)
                    fs.Read(b, 0, skipbytecount - before_dtd)
                End If

                ' Decoded with the enc argument, not Form1.enc.
                DocTypeStr = enc.GetString(b)

            End If

        Catch ex As Exception
            Throw New System.Exception(ex.Message & System.Environment.NewLine & "FindDocType: " & before_dtd.ToString & "," & skipbytecount.ToString)
        End Try
        Return DocTypeStr

    End Function

    ''' <summary>
    ''' Returns the index of the first TalteNexTreeNode whose linkedXmlKey equals key; when none
    ''' matches the result is 0, the same as a match on the first control, so the value alone cannot
    ''' tell the two apart.
    ''' </summary>
    Public Function ControlWithKey(ByVal key As Integer) As Integer
        'Returns the index key for the control with the key
        Dim index As Integer = 0

        For intctr As Integer = 0 To Me.Controls.Count - 1

            If Me.Controls(intctr).GetType.Name = "TalteNexTreeNode" AndAlso _
            (CType(Me.Controls(intctr), TalteNexTreeNode).linkedXmlKey = key) Then

                index = intctr
                Exit For
            End If
        Next

        Return index

    End Function
#End Region

#Region "InitialLoad methods for small files"

    ''' <summary>
    ''' Public entry for the first load; the result is the number of items placed in topList, or 0
    ''' after a failure already reported to the user.
    ''' </summary>
    Public Function InitialLoadList(ByVal XmlFile As String, _
                                ByVal topList As ListBox) As Long

        Return InitialLoad(XmlFile, topList)

    End Function
    ''' <summary>
    ''' Reads the file into topList as item strings, one per displayed node: markup, then "&amp;v="
    ''' and key=value metadata. A first reader pass only learns the encoding and document element
    ''' name. A second pass builds items until the buffer limit or end of file. If the whole file,
    ''' or all but the last 50,000 bytes, is read, storage becomes a single segment. Otherwise the
    ''' limit may be cut for large files and the file parsed once more, and the position reached
    ''' becomes startByte for ComputeSegmentStartByte.
    ''' </summary>
    Private Function InitialLoad(ByVal XmlFile As String, _
                                        ByVal topList As ListBox) As Long
        'Loads the first buffer of the file into topList and returns the element count

        Dim nodeStartByte As Long
        Dim elementStack As Stack
        Dim closeTag As String
        Dim openDelim As String
        Dim vdata As String
        Dim guiInvalidPosition As Integer
        Dim isSpecialChar As Boolean
        Dim leadingWhitespace As String
        Dim elementText As StringBuilder
        Dim undeclaredEntity As String
        Dim item As String
        Dim InitialLoadPosnStr As String
        Dim depth As Integer
        Dim posn As Long
        Dim counter As Integer
        Dim depthCounters As List(Of Integer)
        Dim elementCtr As Integer
        Dim bufferMaxDepth As Integer
        Dim offset As Integer
        Dim fileLen As Long
        Dim firstByte As Integer
        Dim quoteStr As String
        Dim result As DialogResult
        Dim displayCount As Integer
        Dim dtdPos As Long
        Dim targetMark As String
        Dim sysPath As String
        Dim dtdStr As String
        Dim ramMb As Integer
        Dim perf As perfCounter
        Dim errMsg As String
        Dim valueStr As String
        Dim depthCtr As Integer
        Dim nodeType As XmlNodeType
        Dim quoteChar As Char

        ' Each pass of this loop is a complete parse from the start of the file; a second pass
        ' happens only when bytesToRead was reduced below Form1.bufferSize.
        Do
            nodeStartByte = 0
            bufferCount = 0
            elementStack = New Stack
            closeTag = String.Empty
            openDelim = String.Empty
            vdata = String.Empty
            guiInvalidPosition = -1

            quoteChr = Form1.quoteChr

            'reset counters
            endtagcount = 0
            startCount = 0
            emptyElementCount = 0

            ' A previous pass's stream is closed before a fresh one is opened at byte 0.
            If Me.fs IsNot Nothing Then Me.fs.Close()
            Me.fs = New FileStream(XmlFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            elementCount = 0

            isSpecialChar = False
            leadingWhitespace = String.Empty
            elementText = New StringBuilder
            undeclaredEntity = String.Empty
            item = String.Empty
            InitialLoadPosnStr = String.Empty
            depth = 0
            posn = 0

            ' This reader only finds the encoding and document element name; the Using block and
            ' Finally close it before the parsing reader is created.
            currxmlRdr = New XmlTextReader(XmlFile)
            'this loop reads the encoding and the document element name before the first parse
            Using currxmlRdr
                currxmlRdr.WhitespaceHandling = WhitespaceHandling.All
                ' DTDs are allowed, but with XmlResolver set to Nothing the reader does not fetch
                ' external DTDs or entities.
                currxmlRdr.ProhibitDtd = False
                currxmlRdr.XmlResolver = Nothing

                Try
                    While currxmlRdr.Read
                        If currxmlRdr.NodeType = XmlNodeType.Element Then
                            ' The encoding is known once the first element is reached; when the
                            ' reader reports none, UTF-8 is used because later code must encode
                            ' the tags it writes into temp files.
                            Form1.enc = currxmlRdr.Encoding
                            If Form1.enc Is Nothing Then
                                Form1.enc = Encoding.UTF8   'we need to know what encoding to write pages.
                            ElseIf Not Form1.enc.BodyName = "utf-8" And _
                            Not Form1.enc.BodyName = "utf-16" And _
                            Not Form1.enc.BodyName = "iso-8859-1" And Not Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then
                                ' Only encodings reported as utf-8, utf-16, iso-8859-1 or a
                                ' UNICODE body name are accepted; for any other the user is told,
                                ' the stream and reader are closed and 0 is returned.
                                MessageBox.Show("utf-8, utf-16 and iso-8859-1 encoding only. This file is: " & Form1.enc.BodyName, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                fs.Close()
                                currxmlRdr.Close()
                                Return 0
                            End If
                            ' The document element name is set only when empty; the reload path
                            ' clears Form1.rootNode so it is read again.
                            If String.IsNullOrEmpty(Form1.rootNode) Then
                                Form1.rootNode = currxmlRdr.Name
                                Form1.rootNodeNamespace = currxmlRdr.NamespaceURI
                                Exit While
                            End If
                        End If
                    End While

                Catch errXmlException As XmlException

                    ' On malformed XML, storage is reset to a single row whose start byte is "0"
                    ' before rethrowing, so the caller sees a one-segment file.
                    Form1.segmentCount = 0
                    Form1.storage = New String(0, Form1.Storage_Size - 1) {}
                    Form1.storage(0, 1) = "0" '0 so we load the whole file

                    currxmlRdr.Close()
                    fs.Close()
                    fs.Dispose()

                    Throw errXmlException

                Catch errTimeoutException As System.Net.WebException
                    ' XmlTextReader can read from a URL; a network failure is reported and 0
                    ' returned.
                    currxmlRdr.Close()
                    fs.Close()
                    fs.Dispose()
                    MessageBox.Show(errTimeoutException.Message & System.Environment.NewLine & "Check remote connection and verify URL.")
                    Return 0
                Finally
                    currxmlRdr.Close()
                End Try
            End Using
            'The loop below performs the first parse of the xml source file.
            'It calculates basic document stats and fills the list with the first buffer.
            If Form1.OptimizeParsing Then
                ' With OptimizeParsing the reader gets a NoOpNameTable and namespace processing is
                ' off; the settings that follow apply to both kinds of reader.
                currxmlRdr = New XmlTextReader(XmlFile, New NoOpNameTable())
                currxmlRdr.Namespaces = False
            Else
                currxmlRdr = New XmlTextReader(XmlFile)
            End If
            currxmlRdr.WhitespaceHandling = WhitespaceHandling.All
            ' Only character entities are expanded; general entities arrive as EntityReference
            ' nodes, which the item builder keeps as "&name;" text.
            currxmlRdr.EntityHandling = EntityHandling.ExpandCharEntities
            currxmlRdr.ProhibitDtd = False
            currxmlRdr.XmlResolver = Nothing

            counter = 0
            ' strPathList starts with a separator so that ";n;" checks also match the first index.
            strPathList.Append(";")
            depthCounters = New List(Of Integer)
            For elementCtr = 1 To 10
                depthCounters.Add(0)
            Next
            bufferMaxDepth = 0

            offset = 1
            If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then offset = 2
            fileLen = Me.fs.Length

            ' Positions fs on the first markup byte: leading bytes above 128, a byte order mark,
            ' are skipped, then the stream backs up. With the UTF-8 mark EF BB BF the loop stops
            ' after reading '<', and seeking back one byte leaves fs on it.
            firstByte = fs.ReadByte
            If firstByte > 128 Then

                While firstByte > 128
                    'skip the byte order mark
                    firstByte = fs.ReadByte
                End While

                If Form1.enc Is Encoding.BigEndianUnicode OrElse Form1.enc.BodyName = "utf-8" Then
                    fs.Seek(-1, SeekOrigin.Current)
                ElseIf Form1.enc Is Encoding.Unicode Then
                    ' For little-endian UTF-16 the stream goes back two bytes, to one byte before
                    ' the '<' byte, the same alignment FindDocType uses so the second byte of each
                    ' pair carries the character.
                    fs.Seek(-2, SeekOrigin.Current)
                End If
            Else
                fs.Seek(0, SeekOrigin.Begin)
            End If

            ' Main pass: each non-whitespace node builds item (markup) and elementText (attribute
            ' text and metadata), and a non-empty item is added to topList after the Select.
            While Not currxmlRdr.EOF

                Try
                    Me.currxmlRdr.Read()

                    ' Whitespace-only nodes are not listed; their text, with line endings turned
                    ' into LF, is carried forward and prefixed to the next item so it keeps the
                    ' original spacing.
                    If Me.currxmlRdr.NodeType = XmlNodeType.Whitespace Then
                        'do not buffer whitespace only nodes
                        leadingWhitespace &= currxmlRdr.Value.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(vbCr, vbLf)
                        Continue While
                    End If

                    isEmptyElement = False
                    item = String.Empty
                    elementText.Length = 0
                    undeclaredEntity = String.Empty
                    quoteStr = "'"

                    nodeType = Me.currxmlRdr.NodeType

                    Select Case nodeType

                        Case XmlNodeType.Element

                            ' nodeStartByte gets the byte offset of this start tag's '<', stored
                            ' as the b field.
                            nodeStartByte = FindStartElement(fs, offset, fileLen)

                            If Form1.ProcessXmlPaths Then
                                avgDupCount = AddPathToList(CollectPath(currxmlRdr, 0))

                                If Not strPathList.ToString.Contains(";" & avgDupCount.ToString & ";") Then strPathList.Append(avgDupCount.ToString & ";")
                            End If

                            ' The document element is left out of startCount and of elementStack.
                            If currxmlRdr.Depth > 0 Then startCount += 1 ' count starttags to calculate endtags after end of file
                            elementCount += 1
                            nodeCount += 1

                            InitialLoadPosnStr = currxmlRdr.NodeType.ToString

                            If depth = 1 Then
                                childCount += 1
                            End If

                            ' Self-closing elements end with " />" and leave the depth unchanged;
                            ' others end with ">" and raise the depth after the item is built.
                            If currxmlRdr.IsEmptyElement Then
                                isEmptyElement = True
                                write_openElement = False
                                closeTag = " />"
                                emptyElementCount += 1
                            Else
                                write_openElement = True
                                closeTag = ">"
                                If currxmlRdr.Depth > 0 Then elementStack.Push(currxmlRdr.Name)
                            End If

                            ' With attributes, item is "<name " and elementText supplies the
                            ' attributes followed by the close; without them the close is part of
                            ' item.
                            item = "<" & currxmlRdr.Name & If(currxmlRdr.HasAttributes, " ", closeTag)

                            If currxmlRdr.HasAttributes Then
                                currxmlRdr.MoveToFirstAttribute()

                                Do
                                    ' Each attribute keeps its original quote character, and
                                    ' entity references inside the value are written back as
                                    ' "&name;" rather than expanded.
                                    quoteChar = currxmlRdr.QuoteChar
                                    quoteStr = quoteChar.ToString
                                    elementText.Append(currxmlRdr.Name & "=" & quoteStr)
                                    While currxmlRdr.ReadAttributeValue()
                                        Select Case currxmlRdr.NodeType
                                            Case XmlNodeType.Text
                                                elementText.Append(Form1.ContractEntities(currxmlRdr.Value.Replace(ControlChars.CrLf, ControlChars.Lf)))
                                            Case XmlNodeType.EntityReference
                                                elementText.Append("&" & currxmlRdr.Name & ";")
                                        End Select

                                    End While

                                    elementText.Append(quoteStr & " ")

                                Loop While currxmlRdr.MoveToNextAttribute
                            End If

                            ' Drops the trailing space after the last attribute and then adds the
                            ' close, giving for example a="1" b='2'> in elementText.
                            If elementText.Length > 0 Then elementText.Remove(elementText.Length - 1, 1)

                            If elementText.Length > 0 Then elementText.Append(closeTag)

                            ' The rebuilt attribute text is test-parsed; answering No closes the
                            ' reader and stream, clears topList and returns 0.
                            If elementText.Length > 0 AndAlso Not Form1.AllowIllegalChars Then
                                guiInvalidPosition = InvalidXmlChar(elementText.ToString)
                                If guiInvalidPosition >= 0 Then
                                    Dim errStr As String = "Illegal XML character. Line" & currxmlRdr.LineNumber.ToString _
                                                       & " Position " & currxmlRdr.LinePosition.ToString & System.Environment.NewLine _
                                                        & " See Options Dialog for illegal character handling options. Continue?"
                                    Dim caption As String = ""

                                    result = MessageBox.Show(errStr, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                                    If result = Windows.Forms.DialogResult.No Then
                                        'close things and quit:
                                        currxmlRdr.Close()
                                        Me.fs.Close()
                                        Me.fs.Dispose()

                                        topList.Items.Clear()
                                        elementCount = 0
                                        Return 0
                                    End If
                                End If
                            End If

                            lastElementRead = item & elementText.ToString

                            ' Metadata follows the "&v=" marker that later code searches for when
                            ' inserting text: v is the depth, t=false means no text merged yet, a
                            ' tells whether attributes exist, p is the path index and b the byte
                            ' offset of the '<'. Example: "<a
                            ' x='1'>&v=1&e=true&nodetype=Element&t=false&a=true&p=4&b=120&".
                            elementText.Append("&v=" & Convert.ToString(depth) & "&e=true" & _
                                     "&nodetype=" & InitialLoadPosnStr & "&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & _
                                     "&p=" & avgDupCount.ToString & _
                                     "&b=" & nodeStartByte.ToString & "&")

                            If write_openElement Then
                                depth += 1
                            End If
                            isSpecialChar = False

                        Case XmlNodeType.Text

                            ' Text passes through ContractEntities before it is checked and
                            ' stored.
                            vdata = Form1.ContractEntities(currxmlRdr.Value)
                            If Not Form1.AllowIllegalChars Then
                                guiInvalidPosition = InvalidXmlChar(vdata)
                                If guiInvalidPosition >= 0 Then
                                    Dim errStr As String = "Illegal XML character. Line" & currxmlRdr.LineNumber.ToString _
                                                       & " Position " & currxmlRdr.LinePosition.ToString & System.Environment.NewLine _
                                                        & " See Options Dialog for illegal character handling options. Continue?"
                                    Dim caption As String = ""

                                    result = MessageBox.Show(errStr, caption, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                                    If result = Windows.Forms.DialogResult.No Then
                                        'close things and quit:
                                        currxmlRdr.Close()
                                        Me.fs.Close()
                                        Me.fs.Dispose()

                                        topList.Items.Clear()
                                        elementCount = 0
                                        Return 0
                                    End If
                                End If
                            End If

                            ' Text is merged into the previous item, rather than listed on its
                            ' own, when that item is an open element with no text yet or already
                            ' holds merged content.
                            item = topList.Items.Item(topList.Items.Count - 1).ToString

                            ' "<a>" followed by "hi" becomes "<a>hi&v=..." with t=true; the old
                            ' item is removed and the merged one re-added at the end of the loop,
                            ' so bufferCount is lowered here to offset the increment there.
                            If item.Contains("nodetype=Element") AndAlso item.Contains("t=false") AndAlso Not item.Contains("/>&v=") Then
                                'the text belongs to the element item added last, so insert it
                                item = item.Insert(item.IndexOf("&v="), vdata)
                                item = item.Replace("t=false", "t=true")
                                topList.Items.RemoveAt(topList.Items.Count - 1)
                                bufferCount -= 1
                                isSpecialChar = True
                            ElseIf item.Contains("nodetype=Text") OrElse isSpecialChar Then
                                'this is a text node following a entityref node.
                                item = item.Insert(item.IndexOf("&v="), vdata)
                                ' When the last item is a text item or already holds merged
                                ' content, the text is inserted into it in place and item is
                                ' cleared, so no new entry is added.
                                topList.Items.Item(topList.Items.Count - 1) = item
                                item = String.Empty
                            Else
                                'new text node
                                item = vdata & "&v=" & Convert.ToString(depth) & "&e=true" & _
                                     "&nodetype=Text&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & "&&"

                                ' Text following an end tag or any other node becomes its own Text
                                ' item at the current depth and counts as one item.
                                elementCount += 1
                                nodeCount += 1
                            End If

                        Case XmlNodeType.EndElement

                            If currxmlRdr.Depth < 10 Then

                                depthCounters.Item(currxmlRdr.Depth) += 1

                            End If

                            ' fs is advanced past this end tag; the returned offset after the '>'
                            ' feeds the 50,000,000 byte check below.
                            nodeStartByte = FindEndTag(fs, offset, fileLen)

                            If currxmlRdr.Depth > 0 AndAlso elementStack.Count > 0 AndAlso DirectCast(elementStack.Peek(), String) = currxmlRdr.Name Then
                                elementStack.Pop()
                            End If

                            endtagcount += 1
                            ' depth is lowered before any end tag item is built, giving it the
                            ' same depth as its start tag.
                            depth -= 1

                            displayCount = 0
                            ' After merged content the end tag joins that item, so "<a>hi" becomes
                            ' "<a>hi</a>&v=..." and the end tag takes no list entry of its own.
                            If isSpecialChar Then
                                item = topList.Items.Item(topList.Items.Count - 1).ToString
                                item = item.Insert(item.IndexOf("&v="), "</" & currxmlRdr.Name & ">")
                                item = item.Replace("t=false", "t=true")
                                topList.Items.RemoveAt(topList.Items.Count - 1)

                                bufferCount -= 1
                            Else
                                If currxmlRdr.Depth = 0 Then item = currxmlRdr.Name
                                If item.Contains("</") AndAlso Not item.Contains("/>") Then item = currxmlRdr.Name
                                If item.Contains("nodetype=Element") AndAlso item.Contains("t=false") AndAlso Not item.Contains("/>&v=") AndAlso _
                                currxmlRdr.Depth > 0 Then

                                    displayCount = item.IndexOf(">&v=")
                                    If displayCount > 0 Then
                                        item = item.Insert(displayCount, "/")
                                        topList.Items.RemoveAt(topList.Items.Count - 1)
                                    End If
                                ElseIf Not item.Contains("/>&v=") Then
                                    ' When nothing was merged, the end tag becomes a separate
                                    ' "</name>" item at the current depth and counts one more
                                    ' item.
                                    elementCount += 1
                                    item = "</" & currxmlRdr.Name & ">&v=" & Convert.ToString(depth) & _
                                        "&e=true" & "&nodetype=" & Convert.ToString(CObj(currxmlRdr.NodeType)) & "&t=false&a=" & _
                                        currxmlRdr.HasAttributes.ToString.ToLower & _
                                        "&&"
                                End If
                            End If

                            isSpecialChar = False
                            write_openElement = False


                        Case XmlNodeType.EntityReference

                            ' Entity references directly inside an open element are merged into
                            ' that element's item as "&name;", and isSpecialChar makes the
                            ' following text and end tag merge as well.
                            item = topList.Items.Item(topList.Items.Count - 1).ToString
                            If item.Contains("nodetype=Element") AndAlso Not item.Contains("/>&v=") Then
                                'the entity belongs to the element item added last, so insert it
                                item = item.Insert(item.IndexOf("&v="), "&" & currxmlRdr.Name & ";")
                                isSpecialChar = True
                                topList.Items.RemoveAt(topList.Items.Count - 1)
                                bufferCount -= 1
                            Else
                                'this next clause processes the entity reference in element text
                                vdata = "&" & currxmlRdr.Name & ";"

                                ' After text, the reference is appended to that text item;
                                ' otherwise it starts a new Text item.
                                If item.Contains("nodetype=Text") Then
                                    'text exists before entity. cannot have back-to-back text in the buffer.
                                    item = item.Insert(item.IndexOf("&v="), vdata)
                                    topList.Items.Item(topList.Items.Count - 1) = item
                                    item = String.Empty
                                Else
                                    item = vdata & "&v=" & Convert.ToString(depth) & "&e=true" & _
                                         "&nodetype=Text" & "&t=false&a=" & _
                                         currxmlRdr.HasAttributes.ToString.ToLower & "&&"

                                    elementCount += 1
                                    nodeCount += 1

                                End If
                            End If

                        Case XmlNodeType.CDATA


                            ' fs is moved past the CDATA section; its content is stored with CRLF
                            ' turned into LF and otherwise unchanged.
                            nodeStartByte = FindCdata(fs, offset, fileLen)

                            elementCount += 1
                            nodeCount += 1
                            'do not write any white space or break comments for roundtrip requirements
                            item = "<![CDATA[" & currxmlRdr.Value.Replace(ControlChars.CrLf, ControlChars.Lf) & "]]>&v=" & Convert.ToString(depth) & "&e=true" & _
                                      "&nodetype=" & Convert.ToString(CObj(currxmlRdr.NodeType)) & "&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & "&&"

                            isSpecialChar = False


                        Case XmlNodeType.ProcessingInstruction

                            elementCount += 1
                            nodeCount += 1
                            item = "<?" & currxmlRdr.Name & " " & currxmlRdr.Value.Replace(ControlChars.CrLf, ControlChars.Lf) & "?>&v=" & Convert.ToString(depth) & "&e=true" & _
                                      "&nodetype=" & Convert.ToString(CObj(currxmlRdr.NodeType)) & "&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & "&&"
                            isSpecialChar = False


                        Case XmlNodeType.Comment

                            nodeStartByte = FindComment(fs, offset, fileLen)

                            elementCount += 1
                            nodeCount += 1
                            item = "<!--" & currxmlRdr.Value.Replace(ControlChars.CrLf, ControlChars.Lf) & "-->&v=" & Convert.ToString(depth) & "&e=true" & _
                                  "&nodetype=" & Convert.ToString(CObj(currxmlRdr.NodeType)) & "&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & "&&"

                            isSpecialChar = False

                        Case XmlNodeType.XmlDeclaration

                            elementCount += 1
                            nodeCount += 1
                            item = "<?xml " & currxmlRdr.Value & "?>&v=" & Convert.ToString(depth) & "&e=true" & _
                                      "&nodetype=" & Convert.ToString(CObj(currxmlRdr.NodeType)) & "&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & "&&"

                            isSpecialChar = False

                        Case XmlNodeType.Entity
                            elementCount += 1
                            nodeCount += 1

                        Case XmlNodeType.Notation
                            elementCount += 1
                            nodeCount += 1

                        Case XmlNodeType.DocumentType
                            elementCount += 1
                            nodeCount += 1

                            ' FindDocType seeks to the start of the file, so the position is saved
                            ' here and restored afterwards to keep fs in step with the reader.
                            dtdPos = fs.Position ' preserve position in the file

                            'assume this dtd text is proper. The import function will subsequently check it for malformations.
                            item = FindDocType(fs, Form1.enc, endtagcount)

                            'reposition file
                            fs.Seek(dtdPos, SeekOrigin.Begin)

                            item = item.Replace(ControlChars.CrLf, ControlChars.Lf)
                            targetMark = item
                            ' The raw text is kept only if it starts with <!DOCTYPE, has no SYSTEM
                            ' keyword and, when it has an internal subset, ends with "]>";
                            ' otherwise the declaration is rebuilt from the reader's name, value
                            ' and attributes.
                            If item.Contains("SYSTEM") OrElse Not item.StartsWith("<!DOCTYPE") OrElse _
                                (item.Contains("[") AndAlso Not item.EndsWith("]>")) Then
                                item = String.Empty
                            End If

                            If item <> String.Empty Then
                                ' An accepted raw declaration becomes Form1.dtdSubset and, with
                                ' its metadata appended, the list item.
                                Form1.dtdSubset = item
                                item = item & "&v=" & Convert.ToString(depth) & "&e=true" & _
                                           "&nodetype=" & currxmlRdr.NodeType.ToString & "&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower

                            Else
                                sysPath = String.Empty
                                ' The spacing around the subset brackets depends on whether the
                                ' reader reports SYSTEM or PUBLIC attributes.
                                If currxmlRdr.AttributeCount = 0 Then
                                    openDelim = " " & "["
                                    closeTag = " ]" + ">"
                                Else
                                    openDelim = " " & "[ "
                                    closeTag = " ] >"
                                End If


                                item = "<!DOCTYPE " & currxmlRdr.Name & openDelim & currxmlRdr.Value & closeTag 'value is the subset
                                If String.IsNullOrEmpty(targetMark) Then
                                    targetMark = "<!DOCTYPE " & currxmlRdr.Name
                                End If

                                InitialLoadPosnStr = currxmlRdr.NodeType.ToString
                                ' The reader exposes SYSTEM and PUBLIC identifiers as attributes
                                ' of the DocumentType node; each is appended as NAME "value", and
                                ' a SYSTEM or PUBLIC value is kept as the external DTD path, the
                                ' later one winning.
                                While currxmlRdr.MoveToNextAttribute
                                    undeclaredEntity = currxmlRdr.Value

                                    elementText.Append(currxmlRdr.Name & " """ & undeclaredEntity & """ ")

                                    If currxmlRdr.Name = "SYSTEM" OrElse currxmlRdr.Name = "PUBLIC" Then
                                        sysPath = currxmlRdr.Value
                                    End If

                                End While
                                If elementText.Length > 0 Then elementText.Remove(elementText.Length - 1, 1)
                                If elementText.Length > 0 Then elementText.Append(closeTag)

                                ' With an external DTD, its text is read from disk and inserted
                                ' after '[' to form the full subset; if the attribute text
                                ' contains none of the declaration keywords, the item falls back
                                ' to the short "<!DOCTYPE name" form.
                                If Not String.IsNullOrEmpty(sysPath) Then
                                    dtdStr = ReadDTD(sysPath)
                                    'create whole dtd.
                                    Form1.dtdSubset = item.Insert(item.IndexOf("[") + 1, dtdStr)

                                    If Not elementText.ToString.Contains("ELEMENT") AndAlso Not elementText.ToString.Contains("ENTITY") AndAlso _
                                    Not elementText.ToString.Contains("ENTITY") AndAlso Not elementText.ToString.Contains("NOTATION") AndAlso _
                                    Not elementText.ToString.Contains("ATTLIST") AndAlso Not elementText.ToString.Contains("CDATA") Then
                                        item = targetMark
                                        elementText.Length = 0
                                    End If
                                Else
                                    'there is an inline subset and no SYSTEM or PUBLIC attributes.
                                    Form1.dtdSubset = item & elementText.ToString
                                End If

                                elementText.Append("&v=" & Convert.ToString(depth) & "&e=true" & _
                                        "&nodetype=" & InitialLoadPosnStr & "&t=false&a=" & _
                                        currxmlRdr.HasAttributes.ToString.ToLower)

                            End If

                            isSpecialChar = False

                    End Select

                Catch errXml As XmlException
                    ' A parse error keeps what was listed so far: storage becomes one segment with
                    ' start byte "0", column 2 gets the end tag plus empty element count, and the
                    ' error position, the exception and a flag for messages naming the document
                    ' element's end tag are published before rethrowing.
                    Form1.errorTrace = item
                    Form1.fatalXmlException = errXml
                    Form1.segmentCount = 0
                    Form1.storage = New String(0, Form1.Storage_Size - 1) {}
                    Form1.storage(0, 1) = "0"
                    Form1.storage(0, 2) = Convert.ToString(endtagcount + emptyElementCount)
                    Form1.storage(0, 7) = "0"
                    Form1.totalNodeCount = topList.Items.Count
                    errorSegment = 0
                    Form1.errorByteOffset = fs.Position
                    If errXml.Message.Contains("end tag of '" & Form1.rootNode & "'") Then
                        IsRootEndtagInMsg = True
                    End If
                    currxmlRdr.Close()
                    fs.Close()
                    fs.Dispose()
                    Form1.storage(0, 2) = Convert.ToString(endtagcount + emptyElementCount)
                    Throw errXml

                Catch errMemory As OutOfMemoryException
                    ' ramMb stays 10000 if the perfCounter cannot be created or read; the value
                    ' only appears in the message.
                    ramMb = 10000
                    Try
                        perf = New perfCounter
                        ramMb = perf.Ram()
                    Catch
                    End Try
                    errMsg = errMemory.Message & System.Environment.NewLine & elementCount.ToString & " nodes, " & startCount.ToString & " elements, " & _
                        endtagcount.ToString & " end elements, read, name= " & currxmlRdr.Name & ", type= " & currxmlRdr.NodeType.ToString & _
                        " bufferCount= " & bufferCount.ToString & " RAM= " & ramMb.ToString & " MB bufferDataSize= " & nodeStartByte.ToString
                    If currxmlRdr.HasValue Then
                        valueStr = ", value= " & currxmlRdr.Value.Substring(0, Min(50, currxmlRdr.Value.Length))
                        errMsg &= valueStr
                    End If
                    currxmlRdr.Close()
                    fs.Close()
                    MessageBox.Show(errMsg, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return 0

                Catch ex As Exception
                    Form1.errorTrace = "InitialLoad: " & currxmlRdr.LineNumber.ToString & " " & item
                    MessageBox.Show(ex.Message & System.Environment.NewLine & elementCount.ToString & " nodes, " & startCount.ToString & _
                        " elements, read.Current Node: " & currxmlRdr.Name & ". Line " & currxmlRdr.LineNumber.ToString, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    currxmlRdr.Close()
                    fs.Close()
                    Return 0
                End Try

                ' Merged or skipped nodes leave item empty, so nothing is added and any leading
                ' whitespace waits for the next item.
                If Not String.IsNullOrEmpty(item) Then
                    topList.Items.Add(leadingWhitespace & item & elementText.ToString)
                    bufferCount += 1
                    leadingWhitespace = String.Empty

                    ' The break test runs only after bufferCount passes bytesToRead or the last
                    ' tag lies beyond byte 50,000,000; bufferMaxDepth is chosen once as in
                    ' SegmentBytes, and the same end-tag and depth conditions decide whether to
                    ' stop after this item.
                    If bufferCount > Me.bytesToRead OrElse nodeStartByte > 50000000 Then

                        If bufferMaxDepth = 0 Then
                            For depthCtr = 1 To depthCounters.Count - 1
                                If depthCounters.Item(depthCtr) > 1 AndAlso _
                                        depthCounters.Item(depthCtr) >= bytesToRead \ 100 Then
                                    bufferMaxDepth = depthCtr
                                    Exit For
                                End If
                            Next
                            If bufferMaxDepth = 0 Then
                                bufferMaxDepth = 1
                            End If

                        End If

                        If (currxmlRdr.NodeType = lastNodeType OrElse isEmptyElement OrElse _
                            (bufferCount >= bytesToRead * 1.5 AndAlso (currxmlRdr.NodeType = XmlNodeType.Comment OrElse _
                            currxmlRdr.NodeType = XmlNodeType.CDATA))) AndAlso _
                            (currxmlRdr.Depth <= bufferMaxDepth OrElse elementStack.Count = 0 OrElse _
                            bufferCount >= bytesToRead * 1.5 OrElse nodeStartByte > 50000000) Then

                            Exit While

                        End If
                    End If

                    counter += 1

                    ' Hard stop after 20 times bytesToRead added items, whatever the break
                    ' conditions say.
                    If counter > Me.bytesToRead * 20 Then
                        Exit While
                    End If
                End If

            End While

            ' The file is fully read if the reader hit end of file or just read the document
            ' element's end tag; storage is then one row holding the item count and path list.
            If currxmlRdr.EOF OrElse (currxmlRdr.Depth = 0 AndAlso currxmlRdr.NodeType = lastNodeType) Then
                'the whole file was read
                currxmlRdr.Close()
                Form1.sourceRead = True
                Form1.segmentCount = 0
                Form1.storage = New String(Form1.segmentCount, Form1.Storage_Size - 1) {}
                Form1.storage(0, 4) = topList.Items.Count.ToString
                elementCount = topList.Items.Count
                Form1.storage(0, 7) = "0"
                Form1.storage(0, 9) = strPathList.ToString
                Form1.xmlNodeCount = nodeCount
                Form1.DEChildCount = childCount
                Return elementCount
            End If

            Form1.errorTrace = "InitialLoad line=" & currxmlRdr.LineNumber.ToString
            ' When fewer than 50,000 bytes remain, InitialLoad2 reads the rest into this list and
            ' the file is kept as one segment.
            If fs.Length - fs.Position < 50000 Then
                'little is left, so read the rest of the file into the list
                InitialLoad2(topList)
                currxmlRdr.Close()
                Form1.sourceRead = True
                Form1.segmentCount = 0
                Form1.storage = New String(Form1.segmentCount, Form1.Storage_Size - 1) {}
                Form1.storage(0, 4) = topList.Items.Count.ToString
                elementCount = topList.Items.Count
                Form1.storage(0, 7) = "0"
                Form1.storage(0, 9) = strPathList.ToString
                Form1.xmlNodeCount = nodeCount
                Form1.DEChildCount = childCount
                Return elementCount
            End If

            posn = fs.Position
            ' A buffer that stopped beyond byte 50,000,000 keeps its item count as the new
            ' bytesToRead and is not parsed again.
            If nodeStartByte > 50000000 Then
                bytesToRead = bufferCount
                Exit Do
            End If

            'reduce the buffer size for large files and reload once
            If posn > 50000000 Then
                ' The limit shrinks by the position reached: past 50,000,000 bytes it is divided
                ' by 10, past 30,000,000 by 5, past 20,000,000 by 2. With a buffer size of 10000
                ' and a stop at byte 35,000,000 the limit becomes 2000 and the file is parsed
                ' again.
                bytesToRead \= 10
            ElseIf posn > 30000000 Then
                bytesToRead \= 5
            ElseIf posn > 20000000 Then
                bytesToRead \= 2
            End If

            ' No reload when the limit is unchanged or a reload already happened.
            If reloading OrElse bytesToRead = Form1.bufferSize Then
                Exit Do
            End If

            ' Before the next pass the reader and stream are closed and the list, counts, path
            ' list and document element name are cleared.
            reloading = True
            CloseSourceFile()
            topList.Items.Clear()
            nodeCount = 0
            childCount = 0
            strPathList.Length = 0
            Form1.rootNode = String.Empty
        Loop

        ' Snapshot of the finished first buffer; ComputeSegmentStartByte uses it for storage row 0
        ' and the start of row 1.
        initialStartCount = startCount
        initialEndTagCount = endtagcount + emptyElementCount
        initialItemCount = topList.Items.Count
        elementCount = topList.Items.Count
        startByte = posn
        initialDepth = depth

        Return elementCount

    End Function
#End Region

#Region "InitialLoad methods for large files"

    ''' <summary>
    ''' Reads from the shared reader to the end of the file, adding items in InitialLoad's format
    ''' with an l field for the line number; there is no buffer limit, illegal-character dialog or
    ''' element stack, and depth resumes from the reader's current depth.
    ''' </summary>
    Private Function InitialLoad2(ByVal topList As ListBox) As Long
        'reads the rest of the file into topList

        Dim closeTag As String = String.Empty
        Dim vdata As String = String.Empty
        Dim isSpecialChar As Boolean = False
        Dim leadingWhitespace As String = String.Empty
        Dim elementText As New StringBuilder
        Dim item As String = String.Empty
        Dim InitialLoadPosnStr As String = String.Empty
        Dim depth As Integer = currxmlRdr.Depth
        Dim offset As Integer = 1
        Dim nodeStartByte As Long = 0
        If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then offset = 2
        Dim fileLen As Long = fs.Length

        Dim quoteStr As String
        Dim displayCount As Integer
        Dim ramMb As Integer
        Dim perf As perfCounter
        Dim errMsg As String
        Dim valueStr As String
        Dim quoteChar As Char

        While Not currxmlRdr.EOF
            Try
                currxmlRdr.Read()

                ' Significant whitespace is carried into the next item here too, and line endings
                ' are kept as read.
                If currxmlRdr.NodeType = XmlNodeType.Whitespace Or currxmlRdr.NodeType = XmlNodeType.SignificantWhitespace Then
                    leadingWhitespace &= currxmlRdr.Value
                    Continue While
                End If

                isEmptyElement = False
                item = String.Empty
                elementText.Length = 0
                quoteStr = "'"

                Select Case currxmlRdr.NodeType

                    Case XmlNodeType.Element

                        ' The document element's start tag takes the current fs position instead
                        ' of a byte search.
                        If currxmlRdr.Depth > 0 Then
                            nodeStartByte = FindStartElement(fs, offset, fileLen)
                        Else
                            nodeStartByte = fs.Position
                        End If

                        If currxmlRdr.Depth > 0 Then startCount += 1
                        elementCount += 1
                        nodeCount += 1

                        InitialLoadPosnStr = currxmlRdr.NodeType.ToString

                        If depth = 1 Then
                            childCount += 1
                        End If

                        If currxmlRdr.IsEmptyElement Then
                            isEmptyElement = True
                            write_openElement = False
                            closeTag = " />"
                            emptyElementCount += 1
                        Else
                            write_openElement = True
                            closeTag = ">"
                        End If

                        item = "<" & currxmlRdr.Name & If(currxmlRdr.HasAttributes, " ", closeTag)

                        If currxmlRdr.HasAttributes Then
                            currxmlRdr.MoveToFirstAttribute()
                            Do
                                quoteChar = currxmlRdr.QuoteChar
                                quoteStr = quoteChar.ToString
                                elementText.Append(currxmlRdr.Name & "=" & quoteStr)
                                While currxmlRdr.ReadAttributeValue()
                                    Select Case currxmlRdr.NodeType
                                        Case XmlNodeType.Text
                                            elementText.Append(Form1.ContractEntities(currxmlRdr.Value))
                                        Case XmlNodeType.EntityReference
                                            elementText.Append("&" & currxmlRdr.Name & ";")
                                    End Select
                                End While
                                elementText.Append(quoteStr & " ")
                            Loop While currxmlRdr.MoveToNextAttribute
                        End If

                        If elementText.Length > 0 Then elementText.Remove(elementText.Length - 1, 1)
                        If elementText.Length > 0 Then elementText.Append(closeTag)

                        lastElementRead = item & elementText.ToString

                        elementText.Append("&v=" & Convert.ToString(depth) & "&e=true" & _
                                 "&nodetype=" & InitialLoadPosnStr & "&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & _
                                 "&l=" & currxmlRdr.LineNumber.ToString & _
                                 "&b=" & nodeStartByte.ToString & "&")

                        If write_openElement Then
                            depth += 1
                        End If
                        isSpecialChar = False

                    Case XmlNodeType.Text

                        vdata = Form1.ContractEntities(currxmlRdr.Value)
                        ' Same merge rules as InitialLoad: text joins an open element item with
                        ' t=false or the latest text or merged item, and otherwise becomes a new
                        ' Text item.
                        item = topList.Items.Item(topList.Items.Count - 1).ToString

                        If item.Contains("nodetype=Element") AndAlso item.Contains("t=false") AndAlso Not item.Contains("/>&v=") Then
                            item = item.Insert(item.IndexOf("&v="), vdata)
                            item = item.Replace("t=false", "t=true")
                            topList.Items.RemoveAt(topList.Items.Count - 1)
                            bufferCount -= 1
                            isSpecialChar = True
                        ElseIf item.Contains("nodetype=Text") OrElse isSpecialChar Then
                            item = item.Insert(item.IndexOf("&v="), vdata)
                            topList.Items.Item(topList.Items.Count - 1) = item
                            item = String.Empty
                        Else
                            item = vdata & "&v=" & Convert.ToString(depth) & "&e=true" & _
                                 "&nodetype=Text&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & _
                                 "&l=" & currxmlRdr.LineNumber.ToString & "&"
                            elementCount += 1
                            nodeCount += 1
                        End If

                    Case XmlNodeType.EndElement

                        endtagcount += 1
                        depth -= 1

                        displayCount = 0
                        ' End tags are merged or listed as in InitialLoad, with the line number in
                        ' a new end tag item.
                        If isSpecialChar Then
                            item = topList.Items.Item(topList.Items.Count - 1).ToString
                            item = item.Insert(item.IndexOf("&v="), "</" & currxmlRdr.Name & ">")
                            item = item.Replace("t=false", "t=true")
                            topList.Items.RemoveAt(topList.Items.Count - 1)
                            bufferCount -= 1
                        Else
                            If currxmlRdr.Depth = 0 Then item = currxmlRdr.Name
                            If item.Contains("</") AndAlso Not item.Contains("/>") Then item = currxmlRdr.Name
                            If item.Contains("nodetype=Element") AndAlso item.Contains("t=false") AndAlso Not item.Contains("/>&v=") AndAlso _
                            currxmlRdr.Depth > 0 Then

                                displayCount = item.IndexOf(">&v=")
                                If displayCount > 0 Then
                                    item = item.Insert(displayCount, "/")
                                    topList.Items.RemoveAt(topList.Items.Count - 1)
                                End If
                            ElseIf Not item.Contains("/>&v=") Then
                                elementCount += 1
                                item = "</" & currxmlRdr.Name & ">&v=" & Convert.ToString(depth) & _
                                    "&e=true" & "&nodetype=" & Convert.ToString(CObj(currxmlRdr.NodeType)) & "&t=false&a=" & _
                                    currxmlRdr.HasAttributes.ToString.ToLower & _
                                    "&l=" & currxmlRdr.LineNumber.ToString & "&"
                            End If
                        End If

                        isSpecialChar = False
                        write_openElement = False

                    Case XmlNodeType.EntityReference

                        item = topList.Items.Item(topList.Items.Count - 1).ToString
                        ' Entity references follow InitialLoad's rules.
                        If item.Contains("nodetype=Element") AndAlso Not item.Contains("/>&v=") Then
                            item = item.Insert(item.IndexOf("&v="), "&" & currxmlRdr.Name & ";")
                            isSpecialChar = True
                            topList.Items.RemoveAt(topList.Items.Count - 1)
                            bufferCount -= 1
                        Else
                            vdata = "&" & currxmlRdr.Name & ";"

                            If item.Contains("nodetype=Text") Then
                                item = item.Insert(item.IndexOf("&v="), vdata)
                                topList.Items.Item(topList.Items.Count - 1) = item
                                item = String.Empty
                            Else
                                item = vdata & "&v=" & Convert.ToString(depth) & "&e=true" & _
                                     "&nodetype=Text" & "&t=false&a=" & _
                                     currxmlRdr.HasAttributes.ToString.ToLower & _
                                     "&l=" & currxmlRdr.LineNumber.ToString & "&"
                                elementCount += 1
                                nodeCount += 1
                            End If
                        End If

                    ' CDATA, comments and processing instructions are listed without moving fs,
                    ' unlike in InitialLoad.
                    Case XmlNodeType.CDATA

                        elementCount += 1
                        nodeCount += 1
                        item = "<![CDATA[" & currxmlRdr.Value & "]]>&v=" & Convert.ToString(depth) & "&e=true" & _
                                  "&nodetype=" & Convert.ToString(CObj(currxmlRdr.NodeType)) & "&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & _
                                  "&l=" & currxmlRdr.LineNumber.ToString & "&"
                        isSpecialChar = False

                    Case XmlNodeType.ProcessingInstruction

                        elementCount += 1
                        nodeCount += 1
                        item = "<?" & currxmlRdr.Name & " " & currxmlRdr.Value & "?>&v=" & Convert.ToString(depth) & "&e=true" & _
                                  "&nodetype=" & Convert.ToString(CObj(currxmlRdr.NodeType)) & "&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & _
                                  "&l=" & currxmlRdr.LineNumber.ToString & "&"
                        isSpecialChar = False

                    Case XmlNodeType.Comment

                        elementCount += 1
                        nodeCount += 1
                        item = "<!--" & currxmlRdr.Value & "-->&v=" & Convert.ToString(depth) & "&e=true" & _
                              "&nodetype=" & Convert.ToString(CObj(currxmlRdr.NodeType)) & "&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & _
                              "&l=" & currxmlRdr.LineNumber.ToString & "&"
                        isSpecialChar = False

                    Case XmlNodeType.XmlDeclaration

                        elementCount += 1
                        nodeCount += 1
                        item = "<?xml " & currxmlRdr.Value & "?>&v=" & Convert.ToString(depth) & "&e=true" & _
                                  "&nodetype=" & Convert.ToString(CObj(currxmlRdr.NodeType)) & "&t=false&a=" & currxmlRdr.HasAttributes.ToString.ToLower & _
                                  "&l=" & currxmlRdr.LineNumber.ToString & "&"
                        isSpecialChar = False

                    Case XmlNodeType.Entity
                        elementCount += 1
                        nodeCount += 1

                    Case XmlNodeType.Notation
                        elementCount += 1
                        nodeCount += 1

                End Select

            Catch errXml As XmlException
                ' Error handling matches InitialLoad: one segment, counts and error position
                ' published, then the XmlException is rethrown.
                Form1.errorTrace = "Initial Load " & item
                Form1.fatalXmlException = errXml
                Form1.segmentCount = 0
                Form1.storage = New String(0, Form1.Storage_Size - 1) {}
                Form1.storage(0, 1) = "0"
                Form1.storage(0, 2) = Convert.ToString(endtagcount + emptyElementCount)
                Form1.storage(0, 7) = "0"
                Form1.totalNodeCount = topList.Items.Count
                errorSegment = 0
                Form1.errorByteOffset = fs.Position
                If errXml.Message.Contains("end tag of '" & Form1.rootNode & "'") Then
                    IsRootEndtagInMsg = True
                End If
                currxmlRdr.Close()
                fs.Close()
                fs.Dispose()
                Form1.storage(0, 2) = Convert.ToString(endtagcount + emptyElementCount)
                Throw errXml

            Catch errMemory As OutOfMemoryException
                ramMb = 10000
                Try
                    perf = New perfCounter
                    ramMb = perf.Ram()
                Catch
                End Try
                errMsg = errMemory.Message & System.Environment.NewLine & elementCount.ToString & " nodes, " & startCount.ToString & " elements, " & _
                    endtagcount.ToString & " end elements, read, name= " & currxmlRdr.Name & ", type= " & currxmlRdr.NodeType.ToString & _
                    " bufferCount= " & bufferCount.ToString & " RAM= " & ramMb.ToString
                If currxmlRdr.HasValue Then
                    valueStr = ", value= " & currxmlRdr.Value.Substring(0, Min(50, currxmlRdr.Value.Length))
                    errMsg &= valueStr
                End If
                currxmlRdr.Close()
                fs.Close()
                MessageBox.Show(errMsg, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return 0

            Catch ex As Exception
                Form1.errorTrace = "InitialLoad: " & currxmlRdr.LineNumber.ToString & " " & item
                MessageBox.Show(ex.Message & System.Environment.NewLine & elementCount.ToString & " nodes, " & startCount.ToString & _
                    " elements, read.Current Node: " & currxmlRdr.Name & ". Line " & currxmlRdr.LineNumber.ToString, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                currxmlRdr.Close()
                fs.Close()
                Return 0
            End Try

            If Not String.IsNullOrEmpty(item) Then
                topList.Items.Add(leadingWhitespace & item & elementText.ToString)
                leadingWhitespace = String.Empty
            End If
        End While

        currxmlRdr.Close()
        Return elementCount

    End Function
#End Region

#Region "File Indexing - Compute Segment stops for Stubs"
    ''' <summary>
    ''' Public entry for indexing; any exception closes the source, sets Form1.fatalError, wraps the
    ''' message in an XmlException on Form1.fatalXmlException and returns 0.
    ''' </summary>
    Public Function SegmentStartBytes(ByVal enc As Encoding, ByVal xmlFile As String) As Long
        Try
            Return ComputeSegmentStartByte(enc, xmlFile)
        Catch ex As Exception
            CloseSourceFile()
            Form1.fatalError = True
            Form1.fatalXmlException = New XmlException(ex.Message)
            Return 0
        End Try
    End Function

    'this function indexes the rest of the file into segments after the initial load.
    Private Function ComputeSegmentStartByte(ByVal enc As System.Text.Encoding, ByVal xmlFile As String) As Long

        ' Splits the rest of the file, from startByte on, into segments by calling SegmentBytes
        ' repeatedly on the reader left by InitialLoad. Row 0 of Form1.storage describes the
        ' initial buffer; each later row gets its start byte and starting depth from the previous
        ' iteration and its counts and path indexes from its own. At the end a very small last
        ' segment may be merged into the previous one, the table is trimmed to its used rows, the
        ' source is closed and a stub is written when there is more than one segment.
        Dim minMemory As Integer = 10000
        Dim perfcount As perfCounter = Nothing
        ' minMemory stays 10000 when the perfCounter cannot be created, so the low-memory check
        ' below never fires.
        Try
            perfcount = New perfCounter
            perfcount.Ram()
            minMemory = perfcount.Ram
        Catch
        End Try

        Dim segmentStart As Integer = 0

        ' Rows are allocated as file length \ bytesToRead, an upper bound filled from the top;
        ' 10,000,000 bytes with a limit of 2000 gives 5000 rows, trimmed at the end.
        ReDim Form1.storage(CType(Me.fs.Length \ Me.bytesToRead, Integer) - 1, Form1.Storage_Size - 1)

        'the header segment summarizes the initial load
        Form1.storage(0, 0) = ""
        Form1.storage(0, 1) = "0"
        Form1.storage(0, 2) = Convert.ToString(initialEndTagCount)
        Form1.storage(0, 3) = "0"
        Form1.storage(0, 4) = Convert.ToString(initialItemCount)
        Form1.storage(0, 5) = ""
        Form1.storage(0, 6) = ""
        Form1.storage(0, 7) = "0"
        Form1.storage(0, 8) = ""
        Form1.storage(0, 9) = strPathList.ToString
        Form1.storage(0, 10) = ""
        ' Row 1 starts where the initial load stopped, at the depth reached there.
        Form1.storage(1, 1) = Convert.ToString(startByte)
        Form1.storage(1, 3) = Convert.ToString(initialDepth)

        Dim lastStartByte As Long = 0
        Dim lastNodeCount As Long = elementCount

        ' fs is set to the position recorded at the end of the initial load, so the byte scanners
        ' resume from there.
        fs.Seek(startByte, System.IO.SeekOrigin.Begin)
        Dim fcount As Integer = 0
        Dim segcount As Integer = 0
        Dim temp(,) As String = Nothing
        Dim pathWarningShown As Boolean = False
        Dim result As DialogResult
        Dim valueStr As String
        Dim nodeCountOffset As Integer

        While currxmlRdr.EOF = False

            Form1.errorTrace = "SegmentStart: line= " & currxmlRdr.LineNumber.ToString & " position= " & currxmlRdr.LinePosition.ToString
            ' Checked once per segment, so setting Form1.killAsync stops indexing between
            ' segments.
            If Form1.killAsync Then
                Return 0
            End If

            segcount += 1

            lastNodeCount = elementCount
            Try

                If Not perfcount Is Nothing Then
                    minMemory = perfcount.Ram
                End If
                ' Below 100 from perfCounter.Ram the pass stops with an OutOfMemoryException,
                ' which the handler below turns into a fatal error.
                If minMemory < 100 Then
                    Form1.fatalError = True
                    CloseSourceFile()
                    Throw New OutOfMemoryException("Low memory: try the Optimized Parsing option")
                End If

                ' The path index set is kept per segment; SegmentBytes fills it and it is saved as
                ' column 9.
                strPathList.Length = 0
                strPathList.Append(";")

                ' segmentStart is passed by reference and comes back as the depth of the last node
                ' read, stored below as the next row's starting depth.
                endtagcount = SegmentBytes(segcount, segmentStart)

                ' The warning appears once; declining it closes the source, sets killAsync and
                ' returns 0.
                If Form1.ProcessXmlPaths AndAlso Form1.PathList.Count > 10000 AndAlso Not pathWarningShown Then
                    pathWarningShown = True
                    result = MessageBox.Show("Unique XML paths exceeds 10,000 which may significantly increase parsing time." & System.Environment.NewLine & _
                        "To prevented this, uncheck the Process XML paths option. Continue or Cancel?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
                    If result = Windows.Forms.DialogResult.No OrElse result = Windows.Forms.DialogResult.Cancel Then
                        CloseSourceFile()
                        Form1.killAsync = True
                        Return 0
                    End If
                End If

            Catch err As XmlException
                ' A parse error keeps the segments indexed so far: the current row gets its
                ' counts, segmentCount becomes segcount, and storage is trimmed to segcount + 1
                ' rows before the error details are recorded and 0 returned.
                Form1.fatalError = True
                Form1.fatalXmlException = err
                If err.Message.Contains("end tag of '" & Form1.rootNode & "'") Then
                    IsRootEndtagInMsg = True
                End If
                Form1.totalNodeCount = elementCount
                Form1.storage(segcount, 7) = "0"
                Form1.storage(segcount, 2) = Convert.ToString(endtagcount + emptyElementCount)

                Form1.segmentCount = segcount

                ' ReDim Preserve can only change the last dimension, so rows are trimmed by
                ' copying into a temporary array, re-dimensioning and copying back; Array.Copy
                ' walks a two-dimensional array row by row, so rows × Storage_Size elements copy
                ' whole rows.
                temp = New String(segcount, Form1.Storage_Size - 1) {}
                Array.Copy(Form1.storage, temp, (segcount + 1) * Form1.Storage_Size)
                ReDim Form1.storage(segcount, Form1.Storage_Size - 1)
                Array.Copy(temp, Form1.storage, (segcount + 1) * Form1.Storage_Size)
                errorSegment = segcount
                Form1.errorByteOffset = fs.Position
                If Not currxmlRdr.ReadState = Xml.ReadState.Closed AndAlso Not currxmlRdr.ReadState = Xml.ReadState.EndOfFile Then
                    Form1.errorTrace = err.Message & System.Environment.NewLine & elementCount.ToString & " nodes, " & startCount.ToString & " elements read; name= " & currxmlRdr.Name & ", type= " & currxmlRdr.NodeType.ToString
                    If currxmlRdr.HasValue Then
                        valueStr = ", value= " & currxmlRdr.Value.Substring(0, Min(50, currxmlRdr.Value.Length))
                        Form1.errorTrace &= valueStr
                    End If
                End If
                Return 0

            Catch err As OutOfMemoryException
                Form1.fatalError = True

                CloseSourceFile()
                Throw New Exception(err.Message & System.Environment.NewLine & elementCount.ToString & " nodes read. RAM= " & minMemory.ToString & " MB")

            Catch err As Exception
                If Not currxmlRdr.ReadState = Xml.ReadState.Closed AndAlso Not currxmlRdr.ReadState = Xml.ReadState.EndOfFile Then
                    Form1.errorTrace = err.Message & System.Environment.NewLine & elementCount.ToString & " nodes, " & startCount.ToString & " elements, read, name= " & currxmlRdr.Name & ", type= " & currxmlRdr.NodeType.ToString
                    If currxmlRdr.HasValue Then
                        valueStr = ", value= " & currxmlRdr.Value.Substring(0, Min(50, currxmlRdr.Value.Length))
                        Form1.errorTrace &= valueStr
                    End If
                End If
                Form1.fatalError = True
                CloseSourceFile()
                Throw New Exception(err.Message & System.Environment.NewLine & elementCount.ToString & " nodes read.")

            End Try


            ' A segment with no end tags and no empty elements is not recorded; at end of file the
            ' counter is moved back so that empty tail is not counted.
            If endtagcount = 0 AndAlso emptyElementCount = 0 Then
                If Me.currxmlRdr.EOF Then
                    segcount -= 1
                End If
            Else
                Try

                    ' After SegmentBytes, fs sits just past the last tag it consumed, the byte
                    ' where the next segment starts.
                    lastStartByte = fs.Position
                Catch ex As Exception
                    Form1.fatalError = True
                    Form1.errorTrace = Form1.errorTrace & " end elements= " & endtagcount.ToString
                    currxmlRdr.Close()
                    fs.Close()
                    Throw New Exception(ex.Message)
                End Try

                ' Column 4 is the number of items counted in this segment and column 2 the end
                ' tags plus empty elements; the next row receives the start byte and depth for the
                ' following call.
                Form1.storage(segcount, 4) = Convert.ToString(elementCount - lastNodeCount)

                Form1.storage(segcount, 2) = Convert.ToString(endtagcount + emptyElementCount)
                Form1.storage(segcount, 7) = "0"
                Form1.storage(segcount + 1, 1) = Convert.ToString(lastStartByte)
                Form1.storage(segcount + 1, 3) = Convert.ToString(segmentStart)
                Form1.storage(segcount, 9) = strPathList.ToString

                If fs.CanSeek Then
                    fs.Seek(lastStartByte, SeekOrigin.Begin)
                End If

                Form1.segmentCount = segcount
                Form1.totalNodeCount = elementCount
            End If

        End While

        fcount = segcount

        ' The final segment is merged into the previous one when there are at least two segments,
        ' it has fewer than 10 end tags and neither it nor the previous one carries synthetic
        ' start or end tags, or when it holds one end tag and no start or empty elements. Its
        ' counts and path indexes are added to the previous row and its own row emptied.
        If endtagcount > 0 Then 'This should be done only after the last buffer was loaded.
            nodeCountOffset = 0
            If fcount > 1 AndAlso endtagcount < 10 AndAlso (String.IsNullOrEmpty(Form1.storage(fcount, 5)) _
                And String.IsNullOrEmpty(Form1.storage(fcount, 6)) And _
                String.IsNullOrEmpty(Form1.storage(fcount - 1, 5)) And _
                String.IsNullOrEmpty(Form1.storage(fcount - 1, 6))) OrElse _
                (endtagcount = 1 AndAlso startCount = 0 AndAlso emptyElementCount = 0) Then

                'merge the small last segment into the previous one
                nodeCountOffset = System.Convert.ToInt32(Form1.storage(fcount - 1, 2))
                Form1.storage(fcount - 1, 2) = Convert.ToString(nodeCountOffset + endtagcount + emptyElementCount)
                nodeCountOffset = System.Convert.ToInt32(Form1.storage(fcount - 1, 4))

                Form1.storage(fcount - 1, 4) = System.Convert.ToString(nodeCountOffset + (elementCount - lastNodeCount))
                Form1.storage(fcount - 1, 9) = Form1.storage(fcount - 1, 9).ToString & strPathList.ToString
                'empty last segment and decrement counts
                Form1.storage(fcount, 2) = ""
                Form1.storage(fcount, 1) = ""
                Form1.storage(fcount, 3) = ""
                Form1.storage(fcount, 9) = ""
                fcount -= 1

            Else 'the last node within last segment

                Form1.storage(fcount, 7) = "0"
                Form1.storage(fcount, 2) = Convert.ToString(endtagcount + emptyElementCount)
                Form1.storage(fcount, 4) = Convert.ToString(elementCount - lastNodeCount)
                Form1.storage(fcount, 9) = strPathList.ToString

            End If

        End If

        ' The table is trimmed to fcount + 1 rows by the same temporary-copy steps used after a
        ' parse error.
        Form1.segmentCount = fcount

        ReDim temp(fcount, Form1.Storage_Size - 1)
        Array.Copy(Form1.storage, temp, (fcount + 1) * Form1.Storage_Size)
        ReDim Form1.storage(fcount, Form1.Storage_Size - 1)
        Array.Copy(temp, Form1.storage, (fcount + 1) * Form1.Storage_Size)

        'End of document. perform load processing
        Me.fs.Close()
        Me.fs.Dispose()
        currxmlRdr.Close()

        Form1.xmlNodeCount = nodeCount
        Form1.sourceRead = True 'terminal condition for this function. we've read the whole file.
        Form1.DEChildCount = childCount

        ' A single-segment file gets no stub; CreateStub also returns early in that case.
        If Form1.segmentCount > 0 Then CreateStub(xmlFile)

        Return elementCount

    End Function

    ''' <summary>
    ''' Returns the index of the first '&lt;' byte at or after start, or -1 when start is negative,
    ''' past the end, or no '&lt;' follows; in "ab&lt;c" from 0 the result is 2. Only single-byte
    ''' '&lt;' values are matched.
    ''' </summary>
    Friend Shared Function IndexOfLT(ByVal bytes As Byte(), ByVal start As Integer) As Integer
        Dim posn As Integer = -1
        If start < 0 Then Return posn
        If start >= bytes.Length Then Return posn

        For counter = start To bytes.Length - 1
            If bytes(counter) = CInt(AscW("<")) Then
                posn = counter
                Exit For
            End If
        Next

        Return posn

    End Function



#End Region

#Region "load data grid for selected buffer"
    ''' <summary>
    ''' Loads the segment that contains startByte into localList and returns the number of items in
    ''' the list afterwards.
    ''' </summary>
    Public Function LoadBufferFromSource(ByVal enc As Encoding, ByVal localfs As FileStream, _
 ByVal localList As ListBox, ByVal startByte As Long, ByVal stopByte As Long, ByVal stopCount As Integer, ByVal level As Integer) As Integer
        'loads the segment that begins at startByte into localList

        Return LoadBufferFromFile(enc, localfs, localList, startByte, stopByte, stopCount, level)

    End Function


    ''' <summary>
    ''' Re-parses one segment: DecodeByte writes it as a standalone document to a temp file, which
    ''' is read through a StreamReader and XmlTextReader while localfs is scanned in step for byte
    ''' offsets. Items use InitialLoad's format, with level as the starting depth and path indexes
    ''' from the stored ancestor path. Reading stops after stopCount end tags plus empty elements,
    ''' or at the end of the temp file, and the temp file is then deleted.
    ''' </summary>
    Private Function LoadBufferFromFile(ByVal enc As Encoding, ByVal localfs As FileStream, _
                                        ByVal localList As ListBox, ByVal startByte As Long, ByVal stopByte As Long, ByVal stopCount As Integer, ByVal level As Integer) As Integer
        'returns the number of items in the list

        If localfs Is Nothing Then localfs = Me.fs

        Dim endTagsRead As Integer = 0
        Dim elementsRead As Integer = 0
        Dim emptyCount As Integer = 0
        Dim textCount As Integer = 0
        Dim item As String = String.Empty
        Dim isSpecialChar As Boolean = False
        Dim nodeTypeStr As String = String.Empty
        Dim leadingWhitespace As String = String.Empty
        Dim elementText As New StringBuilder
        Dim closeTag As String = String.Empty
        Dim vdata As String = String.Empty
        Dim tempFile As String = String.Empty

        ' Form1.getSegment maps startByte to its storage row, which supplies the synthetic tags
        ' (columns 5 and 6) and the ancestor path (column 10).
        Dim segmentToLoad As Integer = Form1.getSegment(startByte)
        Dim sr As StreamReader = Nothing
        Dim rdr As XmlTextReader = Nothing
        Dim startTagStr As String = String.Empty
        Dim segmentTagsAry As String() = Nothing
        ' The If yields 0 for a non-empty list and 1 for an empty one, so tagAryRead is True
        ' exactly when localList starts empty; the synthetic start tags are skipped only when it
        ' is False.
        Dim tagAryRead As Boolean = If(localList.Items.Count <> 0, 0, 1)


        If tagAryRead Then Form1.errorTrace &= " LBFS listIsEmpty "

        Dim depthCorrection As Integer = 0

        ' Equal start and stop bytes mean read to the end of the file, with an effectively
        ' unlimited end-tag count.
        If stopByte = startByte Then
            stopByte = localfs.Length
            stopCount = 2000000000
        End If

        Dim bomLength As Integer = Form1.getBOMLength(localfs)


        ' Segment 0 starts after the byte order mark, one byte later still for big-endian UTF-16.
        If segmentToLoad = 0 Then
            'advance position of current pointer past the byte order mark
            startByte = bomLength

            If Form1.enc Is Encoding.BigEndianUnicode Then startByte += 1 'after the Byte order Mark in a unicode file
            localfs.Seek(startByte, SeekOrigin.Begin)

        Else
            localfs.Seek(startByte, SeekOrigin.Begin)
        End If

        ' DecodeByte reads the segment bytes and leaves localfs after them; the seek below returns
        ' it to the segment start so FindStartElement can follow the reader from there, one byte
        ' earlier for little-endian UTF-16 segment 0.
        tempFile = DecodeByte(startByte, stopByte, localfs, segmentToLoad)

        If segmentToLoad = 0 AndAlso Form1.enc Is Encoding.Unicode Then
            localfs.Seek(startByte - 1, SeekOrigin.Begin)
        Else
            localfs.Seek(startByte, SeekOrigin.Begin)
        End If

        ' Any body name starting with UNICODE is read back with Encoding.Unicode, and byte order
        ' mark detection is off, so the given encoding is used as is.
        If enc.BodyName.ToUpper.StartsWith("UNICODE") Then enc = System.Text.Encoding.Unicode
        sr = New StreamReader(tempFile, enc, False)

        Dim startByteStr As String
        Dim pathAry As String()
        Dim quoteStr As String
        Dim offset As Integer
        Dim fileLen As Long
        Dim nodeStartByte As Long
        Dim displayCount As Integer
        Dim quoteChar As Char

        ' The outer loop creates a new XmlTextReader over the same StreamReader whenever the inner
        ' loop ends early, and stops once the reader is at end of file or in an error state.
        While endTagsRead + emptyCount < stopCount
            item = String.Empty
            elementText.Length = 0

            Try
                If Form1.OptimizeParsing Then
                    rdr = New XmlTextReader(sr, New NoOpNameTable)
                    rdr.Namespaces = False
                Else
                    rdr = New XmlTextReader(sr)
                End If
            Catch ex As System.Text.DecoderFallbackException
                MessageBox.Show(ex.Message, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If Not rdr Is Nothing Then rdr.Close()
                sr.Close()
                Return 0

            Catch ex As XmlException
                MessageBox.Show(ex.Message, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If Not rdr Is Nothing Then rdr.Close()
                sr.Close()
                Return 0
            End Try

            rdr.WhitespaceHandling = WhitespaceHandling.All
            rdr.ProhibitDtd = False
            rdr.XmlResolver = Nothing
            Form1.errorTrace = "LoadBufferFromSource: tempFile written."

            ' Rebuilds pathStack from column 10: the stored "parent;grandparent;...;" list is
            ' reversed and pushed so the nearest ancestor ends on top, as it was when the segment
            ' was indexed.
            If Form1.ProcessXmlPaths Then
                pathStack.Clear()
                startByteStr = Form1.storage(segmentToLoad, 10)
                If Not String.IsNullOrEmpty(startByteStr) Then
                    pathAry = startByteStr.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    Array.Reverse(pathAry)
                    For Each pathName As String In pathAry
                        pathStack.Push(pathName)
                    Next
                End If
            End If

            'skip the start tags written ahead of the segment
            If Not tagAryRead AndAlso Not String.IsNullOrEmpty(Form1.storage(segmentToLoad, 5)) Then
                ' One Read passes the node written in front of the synthetic start tags and one
                ' more passes each tag; "<b xx='missing'><c xx='missing'>" splits on '>' into two
                ' parts, giving three reads.
                startTagStr = Form1.storage(segmentToLoad, 5)
                segmentTagsAry = startTagStr.Split(">".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                rdr.Read()
                For loopCounter As Integer = 0 To segmentTagsAry.Length - 1
                    rdr.Read()
                Next

            End If

            While Not rdr.EOF AndAlso endTagsRead + emptyCount < stopCount
                Try
                    rdr.Read()

                    If rdr.NodeType = XmlNodeType.Whitespace Then
                        leadingWhitespace &= rdr.Value.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(vbCr, vbLf)
                        Continue While
                    End If

                    'skip the document element tags written around the segment
                    If rdr.Name = Form1.rootNode Then
                        ' The document element's start tag is skipped in segments after the first
                        ' and its end tag in segments before the last, where DecodeByte adds them
                        ' around the segment.
                        If (rdr.NodeType = XmlNodeType.Element And segmentToLoad > 0) OrElse (rdr.NodeType = lastNodeType And segmentToLoad < Form1.segmentCount) Then
                            Continue While
                        End If
                    End If

                    item = String.Empty
                    elementText.Length = 0
                    quoteStr = "'"
                    offset = 1
                    ' The character width is recomputed for every node so FindStartElement steps
                    ' through localfs correctly.
                    If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then offset = 2
                    fileLen = localfs.Length
                    nodeStartByte = 0

                    Select Case rdr.NodeType

                        Case XmlNodeType.Element

                            ' localfs moves past this start tag; the returned '<' offset becomes
                            ' the b field.
                            nodeStartByte = FindStartElement(localfs, offset, fileLen)

                            If Form1.ProcessXmlPaths Then
                                ' The first element is pushed on the rebuilt ancestor stack and
                                ' looked up with PathIndex, which never adds paths.
                                ' depthCorrection is how many more names the stack holds than the
                                ' reader's depth in the temp document implies: stack b, a, root
                                ' with b at depth 1 gives 3 - 1 - 1 = 1, so a later sibling at
                                ' depth 1 pops back to a, root before being pushed.
                                If elementsRead = 0 Then
                                    pathStack.Push(rdr.Name)
                                    avgDupCount = PathIndex(pathStack.ToArray)
                                    depthCorrection = Max(0, pathStack.Count - 1 - rdr.Depth)
                                Else
                                    avgDupCount = PathIndex(CollectPath(rdr, depthCorrection))
                                End If
                            End If

                            elementsRead += 1
                            nodeTypeStr = rdr.NodeType.ToString

                            If rdr.IsEmptyElement Then
                                write_openElement = False
                                closeTag = " />"
                                emptyCount += 1
                            Else
                                closeTag = ">"
                                write_openElement = True
                            End If

                            item = "<" & rdr.Name & If(rdr.HasAttributes, " ", closeTag)

                            If rdr.HasAttributes Then
                                rdr.MoveToFirstAttribute()
                                Do
                                    quoteChar = rdr.QuoteChar
                                    quoteStr = quoteChar.ToString
                                    elementText.Append(rdr.Name & "=" & quoteStr)
                                    While rdr.ReadAttributeValue()
                                        Select Case rdr.NodeType
                                            Case XmlNodeType.Text
                                                elementText.Append(Form1.ContractEntities(rdr.Value.Replace(ControlChars.CrLf, ControlChars.Lf)))
                                            Case XmlNodeType.EntityReference
                                                elementText.Append("&" & rdr.Name & ";")
                                        End Select
                                    End While
                                    elementText.Append(quoteStr & " ")
                                Loop While rdr.MoveToNextAttribute
                            End If

                            If elementText.Length > 0 Then elementText.Remove(elementText.Length - 1, 1)
                            If elementText.Length > 0 Then elementText.Append(closeTag)

                            ' The depth written is level, passed in by the caller, not the
                            ' reader's depth in the temp document, which counts the added wrapper
                            ' and synthetic tags.
                            elementText.Append("&v=" & Convert.ToString(level) & "&e=true" & _
                                     "&nodetype=" & nodeTypeStr & "&t=false&a=" & rdr.HasAttributes.ToString.ToLower & _
                                     "&&p=" & avgDupCount.ToString & _
                                     "&b=" & nodeStartByte.ToString & "&")

                            If write_openElement Then
                                level += 1
                            End If
                            isSpecialChar = False

                        Case XmlNodeType.Text

                            vdata = Form1.ContractEntities(rdr.Value.Replace(ControlChars.CrLf, ControlChars.Lf))
                            If localList.Items.Count > 0 Then
                                item = localList.Items.Item(localList.Items.Count - 1).ToString
                            End If

                            ' Text merging follows InitialLoad's rules; textCount counts texts
                            ' merged into element items.
                            If item.Contains("nodetype=Element") AndAlso item.Contains("t=false") AndAlso Not item.Contains("/>&v=") Then
                                item = item.Insert(item.IndexOf("&v="), vdata)
                                item = item.Replace("t=false", "t=true")
                                localList.Items.RemoveAt(localList.Items.Count - 1)
                                bufferCount -= 1
                                isSpecialChar = True
                                textCount += 1
                            ElseIf item.Contains("nodetype=Text") OrElse isSpecialChar Then
                                item = item.Insert(item.IndexOf("&v="), vdata)
                                localList.Items.Item(localList.Items.Count - 1) = item
                                item = String.Empty
                            Else
                                item = vdata & "&v=" & Convert.ToString(level) & "&e=true" & _
                                     "&nodetype=Text&t=false&a=" & rdr.HasAttributes.ToString.ToLower & _
                                     "&l=" & rdr.LineNumber.ToString & "&"
                                elementCount += 1
                                nodeCount += 1
                                isSpecialChar = False
                            End If

                        Case XmlNodeType.EntityReference

                            item = localList.Items.Item(localList.Items.Count - 1).ToString
                            If item.Contains("nodetype=Element") AndAlso Not item.Contains("/>&v=") Then
                                ' Unlike the load methods, the entity reference is inserted here
                                ' with a leading space.
                                item = item.Insert(item.IndexOf("&v="), " &" & rdr.Name & ";")
                                isSpecialChar = True
                                localList.Items.RemoveAt(localList.Items.Count - 1)
                                bufferCount -= 1
                            Else
                                vdata = " &" & rdr.Name & ";"

                                If item.Contains("nodetype=Text") Then
                                    item = item.Insert(item.IndexOf("&v="), vdata)
                                    localList.Items.Item(localList.Items.Count - 1) = item
                                    item = String.Empty
                                Else
                                    item = vdata & "&v=" & Convert.ToString(level) & "&e=true" & _
                                         "&nodetype=Text" & "&t=false&a=" & _
                                         rdr.HasAttributes.ToString.ToLower & _
                                         "&l=" & rdr.LineNumber.ToString & "&"
                                    elementCount += 1
                                    nodeCount += 1
                                End If
                            End If

                        Case XmlNodeType.EndElement

                            endTagsRead += 1
                            level -= 1

                            displayCount = 0
                            ' End tags are merged or listed as in InitialLoad, and every end tag
                            ' counts toward stopCount.
                            If isSpecialChar Then
                                item = localList.Items.Item(localList.Items.Count - 1).ToString
                                item = item.Insert(item.IndexOf("&v="), "</" & rdr.Name & ">")
                                item = item.Replace("t=false", "t=true")
                                localList.Items.RemoveAt(localList.Items.Count - 1)
                                bufferCount -= 1
                            Else
                                If localList.Items.Count > 0 AndAlso rdr.Depth = 0 Then item = rdr.Name
                                If item.Contains("</") AndAlso Not item.Contains("/>") Then item = rdr.Name
                                If item.Contains("nodetype=Element") AndAlso item.Contains("t=false") AndAlso Not item.Contains("/>&v=") Then

                                    displayCount = item.IndexOf(">&v=")
                                    If displayCount > 0 Then
                                        item = item.Insert(displayCount, "/")
                                        localList.Items.RemoveAt(localList.Items.Count - 1)
                                    End If
                                ElseIf Not item.Contains("/>&v=") Then
                                    elementCount += 1
                                    item = "</" & rdr.Name & ">&v=" & Convert.ToString(level) & _
                                        "&e=true" & "&nodetype=" & Convert.ToString(CObj(rdr.NodeType)) & "&t=false&a=" & _
                                        rdr.HasAttributes.ToString.ToLower & _
                                        "&&"
                                End If
                            End If

                            isSpecialChar = False
                            write_openElement = False

                        Case XmlNodeType.CDATA

                            item = "<![CDATA[" & rdr.Value.Replace(ControlChars.CrLf, ControlChars.Lf) & "]]>&v=" & Convert.ToString(level) & "&e=true" & _
                                      "&nodetype=" & Convert.ToString(CObj(rdr.NodeType)) & "&t=false&a=" & rdr.HasAttributes.ToString.ToLower & "&&"
                            isSpecialChar = False

                        Case XmlNodeType.ProcessingInstruction

                            item = "<?" & rdr.Name & " " & rdr.Value.Replace(ControlChars.CrLf, ControlChars.Lf) & "?>&v=" & Convert.ToString(level) & "&e=true" & _
                                      "&nodetype=" & Convert.ToString(CObj(rdr.NodeType)) & "&t=false&a=" & rdr.HasAttributes.ToString.ToLower & "&&"
                            isSpecialChar = False

                        Case XmlNodeType.Comment

                            item = "<!--" & rdr.Value.Replace(ControlChars.CrLf, ControlChars.Lf) & "-->&v=" & Convert.ToString(level) & "&e=true" & _
                                  "&nodetype=" & Convert.ToString(CObj(rdr.NodeType)) & "&t=false&a=" & rdr.HasAttributes.ToString.ToLower & "&&"
                            isSpecialChar = False

                        Case XmlNodeType.XmlDeclaration

                            item = "<?xml " & rdr.Value & "?>&v=" & Convert.ToString(level) & "&e=true" & _
                                      "&nodetype=" & Convert.ToString(CObj(rdr.NodeType)) & "&t=false&a=" & rdr.HasAttributes.ToString.ToLower & "&"
                            isSpecialChar = False

                        Case XmlNodeType.Attribute

                        Case XmlNodeType.Entity

                        Case XmlNodeType.EndEntity

                    End Select

                    ' Nodes that produced no item (merged, skipped or unhandled types) add
                    ' nothing; their leading whitespace waits for the next item.
                    If String.IsNullOrEmpty(item) Then
                        Continue While
                    End If

                    localList.Items.Add(leadingWhitespace & item & Convert.ToString(elementText))
                    bufferCount += 1
                    leadingWhitespace = String.Empty

                Catch ex As XmlException
                    ' On a parse error, diagnostics are appended to errorTrace. If fewer items
                    ' were listed than column 4 records for the current segment, the temp file is
                    ' removed and 0 returned with the exception on Form1.fatalXmlException;
                    ' otherwise the items read are kept and the loop ends.
                    Form1.errorTrace = Form1.errorTrace & ex.Message & System.Environment.NewLine & _
                        " startTags: " & Form1.storage(Form1.currentSegment, 5) & _
                        " endTags: " & Form1.storage(Form1.currentSegment, 6) & System.Environment.NewLine & _
                        "Nodes parsed: " & localList.Items.Count.ToString & _
                        " NODECOUNT: " & Form1.storage(Form1.currentSegment, 4) & System.Environment.NewLine
                    If localList.Items.Count < Convert.ToInt32(Form1.storage(Form1.currentSegment, 4)) Then
                        If Not rdr Is Nothing Then rdr.Close()
                        sr.Close()
                        If File.Exists(tempFile) Then
                            File.Delete(tempFile)
                        End If
                        Form1.fatalXmlException = ex
                        Return 0
                    End If
                    Exit While

                Catch ex As OutOfMemoryException
                    If Not rdr Is Nothing Then rdr.Close()
                    sr.Close()
                    If File.Exists(tempFile) Then
                        File.Delete(tempFile)
                    End If
                    MessageBox.Show(ex.Message, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return 0

                Catch ex As ArgumentOutOfRangeException
                    If Not rdr Is Nothing Then rdr.Close()
                    sr.Close()
                    If File.Exists(tempFile) Then
                        File.Delete(tempFile)
                    End If
                    MessageBox.Show(ex.Message, "TalteNex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' Also deletes the source's .stb stub, so LoadFromStub finds no stub on the
                    ' next open and the file is indexed again.
                    If File.Exists(Form1.xmlfile & ".stb") Then
                        File.Delete(Form1.xmlfile & ".stb")
                    End If
                    Return 0

                Catch ex As Exception
                    ' Other exceptions are recorded in errorTrace and reading continues with the
                    ' next node.
                    Form1.errorTrace = ex.Message & System.Environment.NewLine & " " & item
                End Try
            End While

            If rdr.EOF OrElse rdr.ReadState = ReadState.Error Then
                Exit While
            End If

        End While

        sr.Close()
        rdr.Close()

        ' The temp file is removed; a failure to delete it is ignored.
        Try
            If IO.File.Exists(tempFile) Then
                IO.File.Delete(tempFile)

            End If
        Catch

        End Try

        Return localList.Items.Count

    End Function


#End Region

#Region "Reader Validation"
    ''' <summary>
    ''' Returns the full text of an external DTD, or an empty string when the file does not exist. A
    ''' bare file name with no slash or backslash is looked up in the XML file's folder; any other
    ''' path, a URL included, is checked with File.Exists as given.
    ''' </summary>
    Public Function ReadDTD(ByVal dtdFile As String) As String
        'returns the text of an external dtd file
        Dim dtdSubset As String = String.Empty

        If Not dtdFile.Contains("\") AndAlso Not dtdFile.Contains("/") Then
            'then it is presumed to have the same path as the xml file
            Dim dirstr As String = New System.IO.FileInfo(Form1.xmlfile).DirectoryName
            dtdFile = dirstr & "\" & dtdFile
            If Not IO.File.Exists(dtdFile) Then Return String.Empty

        End If

        If Not IO.File.Exists(dtdFile) Then Return String.Empty

        Using rdr As New StreamReader(dtdFile)
            dtdSubset = rdr.ReadToEnd
        End Using

        Return dtdSubset


    End Function

    ''' <summary>
    ''' Text with no '&amp;' returns -1 at once without being parsed. Otherwise it is parsed as an
    ''' element-content fragment and the LinePosition of the first XmlException is returned, or -1
    ''' if the whole fragment parses; a lone '&amp;' as in "x &amp; y" makes the parse fail.
    ''' </summary>
    Private Function InvalidXmlChar(ByVal segText As String) As Integer
        'returns the position of the first invalid character, or -1
        If Not segText.Contains("&") Then
            Return -1
        End If

        Dim FirstInvalidPositn As Integer = -1

        Using testReader As New XmlTextReader(segText, XmlNodeType.Element, Nothing)
            Try
                While testReader.Read
                End While
            Catch err As XmlException
                FirstInvalidPositn = err.LinePosition
            End Try
        End Using

        Return FirstInvalidPositn
    End Function

    ''' <summary>
    ''' Public entry that copies a byte range of the source into tempFile with line-ending
    ''' conversion.
    ''' </summary>
    Public Sub WriteSource(ByVal startByte As Long, ByVal stopByte As Long, ByVal tempFile As String, ByVal localFS As FileStream, _
                           ByVal readerLength As Long, ByVal commentBytes As Byte(), ByVal offset As Integer, ByVal segment As Integer)
        ConvertEndingsWriteSource(startByte, stopByte, tempFile, localFS, readerLength, commentBytes, offset, segment)
        Return
    End Sub
    ''' <summary>
    ''' Appends localFS bytes from startByte to stopByte to tempFile, rewriting line endings by
    ''' Form1.lineEndings: WIN writes CR LF, UNIX writes LF, any other value drops them. For
    ''' "a\r\nb" UNIX mode writes "a\nb" and WIN mode copies the pair unchanged. For the last
    ''' segment it then appends commentBytes unless the copied range already ends with them, and
    ''' records the temp file's length in Form1.bytesWrittenSaveFile.
    ''' </summary>
    Private Sub ConvertEndingsWriteSource(ByVal startByte As Long, ByVal stopByte As Long, ByVal tempFile As String, ByVal localFS As FileStream, _
 ByVal readerLength As Long, ByVal commentBytes As Byte(), ByVal offset As Integer, ByVal segment As Integer)
        Dim outputLineEndingMode As Integer = Form1.lineEndings
        Dim lastByteCR As Boolean = False
        Dim nextByte1 As Integer = Nothing
        Dim nextByte2 As Integer = Nothing

        ' For little-endian UTF-16 both ends move one byte later (the start only when past byte
        ' 0); equal bounds mean copy to readerLength, and big-endian ranges that end before
        ' readerLength stop one byte early.
        If Form1.enc Is Encoding.Unicode Then
            If startByte > 0 Then startByte += 1
            stopByte += 1
        End If
        If stopByte = startByte Then stopByte = readerLength
        If Form1.enc Is Encoding.BigEndianUnicode AndAlso stopByte < readerLength Then stopByte -= 1

        If Not localFS.Position = startByte Then localFS.Seek(startByte, SeekOrigin.Begin)

        Using wfs As FileStream = New FileStream(tempFile, FileMode.Append, FileAccess.Write)

            Dim posn As Long = localFS.Position

            ' Encoding.BigEndianUnicode reports the body name unicodeFFFE and Encoding.Unicode
            ' reports utf-16, so this pairwise branch serves big-endian text and little-endian
            ' UTF-16 takes the single-byte branch with offset 2; here each pair's second byte is
            ' tested for CR or LF.
            If Form1.enc.BodyName.ToUpper.StartsWith("UNICODE") Then

                While posn < stopByte
                    nextByte1 = localFS.ReadByte
                    posn += 1
                    nextByte2 = localFS.ReadByte
                    posn += 1
                    If nextByte2 = &HD Then
                        If lastByteCR Then
                            lastByteCR = False
                            If outputLineEndingMode = lineEndings.WIN Then
                                wfs.WriteByte(0)
                                wfs.WriteByte(10)
                            End If

                        Else 'lastByteCR = False
                            lastByteCR = True
                            If outputLineEndingMode = lineEndings.WIN Then
                                wfs.WriteByte(nextByte1)
                                wfs.WriteByte(nextByte2)
                            End If

                        End If
                    ElseIf nextByte2 = CInt(&HA) Then
                        If lastByteCR Then
                            lastByteCR = False
                            If outputLineEndingMode = lineEndings.WIN OrElse outputLineEndingMode = lineEndings.UNIX Then
                                wfs.WriteByte(nextByte1)
                                wfs.WriteByte(nextByte2)
                            End If

                        Else 'lastByteCR = False
                            ' A lone LF in WIN mode becomes the byte pairs 00 0D 00 0A, a
                            ' big-endian CR LF.
                            If outputLineEndingMode = lineEndings.WIN Then
                                wfs.WriteByte(0)
                                wfs.WriteByte(&HD)
                                wfs.WriteByte(0)
                                wfs.WriteByte(&HA)
                            ElseIf outputLineEndingMode = lineEndings.UNIX Then
                                wfs.WriteByte(nextByte1)
                                wfs.WriteByte(nextByte2)

                            End If
                        End If

                    Else 'it is not a 13 or 10
                        wfs.WriteByte(nextByte1)
                        wfs.WriteByte(nextByte2)

                    End If
                End While
            Else 'single byte encodings

                ' Each byte is tested alone for CR or LF; with offset 2 the zero byte following a
                ' dropped CR or LF is read and discarded, so no half character is written.
                While posn < stopByte
                    nextByte1 = localFS.ReadByte
                    posn += 1
                    If nextByte1 = &HD Then
                        If lastByteCR Then
                            lastByteCR = False
                            If outputLineEndingMode = lineEndings.WIN Then
                                wfs.WriteByte(10)
                            Else
                                If offset = 2 Then
                                    localFS.ReadByte()
                                    posn += 1
                                End If
                            End If

                        Else 'lastByteCR = False
                            lastByteCR = True
                            If outputLineEndingMode = lineEndings.WIN Then
                                wfs.WriteByte(nextByte1)
                            Else
                                If offset = 2 Then
                                    localFS.ReadByte()
                                    posn += 1
                                End If
                            End If
                        End If

                    ElseIf nextByte1 = 10 Then
                        If lastByteCR Then
                            lastByteCR = False
                            If outputLineEndingMode = lineEndings.WIN OrElse outputLineEndingMode = lineEndings.UNIX Then
                                wfs.WriteByte(nextByte1)
                            Else
                                If offset = 2 Then
                                    localFS.ReadByte()
                                    posn += 1
                                End If

                            End If

                        Else 'lastByteCR = False
                            ' A lone LF in WIN mode gets a CR, plus a zero byte for two-byte text,
                            ' written in front of it; the LF's own zero byte is then copied as an
                            ' ordinary byte.
                            If outputLineEndingMode = lineEndings.WIN Then
                                wfs.WriteByte(13)
                                If offset = 2 Then wfs.WriteByte(0)
                                wfs.WriteByte(nextByte1)
                            ElseIf outputLineEndingMode = lineEndings.UNIX Then
                                wfs.WriteByte(nextByte1)
                            Else
                                If offset = 2 Then
                                    localFS.ReadByte()
                                    posn += 1
                                End If
                            End If
                        End If


                    Else 'it is not a 13 or 10
                        wfs.WriteByte(nextByte1)

                    End If
                End While
            End If


            'the last segment: append the trailing bytes if they are not already at the end of the source
            If segment = Form1.segmentCount Then
                Try
                    ' Steps back by the length of commentBytes and compares the source's last
                    ' bytes with it; only when they differ are the bytes appended, and the
                    ' segment's item count and Form1.totalNodeCount rise by one for the added
                    ' node. A failed seek or read leaves the file as copied.
                    localFS.Seek(-commentBytes.Length, System.IO.SeekOrigin.Current)
                    Dim checkbytes(commentBytes.Length - 1) As Byte
                    localFS.Read(checkbytes, 0, checkbytes.Length)
                    Dim foundCommentAtPosn As Boolean = True
                    For ci As Integer = 0 To checkbytes.Length - 1
                        If Not checkbytes(ci) = commentBytes(ci) Then
                            foundCommentAtPosn = False
                            Exit For
                        End If
                    Next
                    If Not foundCommentAtPosn Then
                        wfs.Write(commentBytes, 0, commentBytes.Length)
                        Dim totSegRec As Integer = System.Convert.ToInt32(Form1.storage(segment, 4)) + 1
                        Form1.storage(segment, 4) = totSegRec.ToString
                        Form1.totalNodeCount += 1
                    End If

                Catch

                End Try

            End If

            ' The temp file's full length, since the stream was opened in Append mode.
            Form1.bytesWrittenSaveFile = wfs.Position

            wfs.Close()
            wfs.Dispose()
        End Using

    End Sub


    ''' <summary>
    ''' Closes the reader unless it is already closed, then the source stream, so the file is no
    ''' longer held open by this object.
    ''' </summary>
    Public Sub CloseSourceFile()
        'close the reader and the source file so that the file can be deleted.
        If currxmlRdr IsNot Nothing AndAlso Not currxmlRdr.ReadState = ReadState.Closed Then currxmlRdr.Close()

        If Not fs Is Nothing Then
            fs.Close()
            fs.Dispose()
        End If
    End Sub

#End Region

#Region "Xml Stub File Process"
    ''' <summary>
    ''' Writes "//" and then every Form1.PathList entry joined with "/" and followed by a comma, all
    ''' on one line with no line break, so CreateStub's "xtr," or "xrd," lands on the same line,
    ''' where LoadFromStub looks for it. Entries are stored leaf first, so the path root/a/b is
    ''' written "b/a/root,".
    ''' </summary>
    Private Sub WritePathList(ByVal sw As StreamWriter)

        sw.Write("//")
        Dim strBuilder As New StringBuilder
        For ctr As Integer = 0 To Form1.PathList.Count - 1 'dont forget the last one
            strBuilder.Length = 0
            Dim ary() As String = Form1.PathList.Item(ctr)
            Dim j As Integer = 0
            For j = 0 To ary.Length - 1
                strBuilder.Append(ary(j) & "/")
            Next
            ' Removes the final "/" of the entry.
            strBuilder.Remove(strBuilder.Length - 1, 1)
            sw.Write(strBuilder.ToString & ",")
        Next

        Return

    End Sub

    ''' <summary>
    ''' Writes the segment index to xmlfile &amp; ".stb", replacing any stub: source path, source
    ''' last-write time as a file time number, source length, total node count, segment count,
    ''' today's date in binary form and seconds since midnight; then one comma-separated line per
    ''' storage row (start byte, column 2, item count, 0, depth, start tags, end tags, ancestor
    ''' path, path ranges from NumsToIncl), the child count, the path list or a blank line, and
    ''' "xtr," or "xrd,". LoadFromStub reads these lines in this order. An IOException is shown in a
    ''' message box.
    ''' </summary>
    Public Sub CreateStub(ByVal xmlfile As String)
        'writes the segment index of the file to a stub file beside it

        If Form1.segmentCount = 0 Then Exit Sub

        Dim stubFile As String = xmlfile & ".stb"

        Try
            If File.Exists(stubFile) Then File.Delete(stubFile)
            Using sw As StreamWriter = New StreamWriter(stubFile)
                sw.WriteLine(xmlfile)
                sw.WriteLine(New FileInfo(xmlfile).LastWriteTime.ToFileTime.ToString)
                sw.WriteLine(New FileInfo(xmlfile).Length.ToString)
                sw.WriteLine(Form1.totalNodeCount.ToString)
                sw.WriteLine(Form1.segmentCount.ToString)
                ' These two lines let LoadFromStub reject a stub changed later: the stub's own
                ' last-write date must match and its last-write time be no more than 5 seconds
                ' after these values.
                sw.WriteLine(DateTime.Today.Date.ToBinary)
                sw.WriteLine(DateTime.Now.TimeOfDay.TotalSeconds.ToString)

                For index As Integer = 0 To Form1.storage.GetUpperBound(0)
                    sw.WriteLine((Form1.storage(index, 1) & "," & Form1.storage(index, 2) & "," & Form1.storage(index, 4) & _
                                                                        ",0," & Form1.storage(index, 3) & "," & _
                                                                        Form1.storage(index, 5) & "," & Form1.storage(index, 6) & "," & Form1.storage(index, 10) & "," & NumsToIncl(index)))
                Next
                sw.WriteLine(Form1.DEChildCount.ToString)
                If Form1.ProcessXmlPaths Then
                    WritePathList(sw)
                Else
                    sw.WriteLine()
                End If
                Dim OnOpenAndcontrol As String = "xtr"
                ' "xrd" is written when validation on open is set or undeclared entities are not
                ' allowed, "xtr" otherwise.
                If Form1.IsValidateOnOpen OrElse Not Form1.AllowUndeclaredEntity Then OnOpenAndcontrol = "xrd"

                sw.Write(OnOpenAndcontrol & ",")
                sw.Flush()
                sw.Close()

            End Using
        Catch ioerr As IOException
            MessageBox.Show("Error creating stub file: " & ioerr.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub

    ''' <summary>
    ''' Compresses the semicolon list in column 9 of the row into runs of consecutive ascending
    ''' numbers: ";3;4;5;9;" becomes ";3-5;9;", and an empty list gives ";". Only numbers that
    ''' follow each other in list order and differ by one are joined.
    ''' </summary>
    Private Function NumsToIncl(ByVal index As Integer) As String
        'compresses the list of path numbers of a segment into ranges
        Dim toStubAry As New StringBuilder
        toStubAry.Append(";")
        Dim binaryAry() As String = Form1.storage(index, 9).ToString.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

        Dim numAry() As Integer = Array.ConvertAll(binaryAry, _
        New Converter(Of String, Integer)(AddressOf Convert.ToInt32))

        Dim aryLen As Integer = numAry.Length
        If aryLen < 1 Then
            Return toStubAry.ToString
        End If

        Dim strtNum As Integer = numAry(0)
        Dim prevArrayTail As Integer = numAry(0)
        Dim nextNum As Integer = 0
        For ctr As Integer = 1 To aryLen - 1
            nextNum = numAry(ctr)
            ' Extends the current run; any other number closes it as "a-b;" or, for a one-number
            ' run, "a;", and starts a new run.
            If nextNum = prevArrayTail + 1 Then
                prevArrayTail = numAry(ctr)
            Else 'ends one bucket and starts another.
                If Not strtNum = prevArrayTail Then
                    toStubAry.Append(strtNum.ToString & "-" & prevArrayTail.ToString & ";")
                Else
                    toStubAry.Append(strtNum.ToString & ";")

                End If
                prevArrayTail = nextNum
                strtNum = prevArrayTail
            End If
        Next
        ' Writes the run still open after the loop.
        If Not strtNum = prevArrayTail Then
            toStubAry.Append(strtNum.ToString & "-" & prevArrayTail.ToString & ";")
        Else
            toStubAry.Append(strtNum.ToString & ";")

        End If
        Return toStubAry.ToString

    End Function

    ''' <summary>
    ''' Restores Form1.storage, the counts and the path list from the stub beside xmlfile, returning
    ''' True on success. The stub is deleted and False returned when it names another file, the
    ''' source's last-write time or length differs, the stub itself was written on another date or
    ''' over 5 seconds after its recorded time, or its lines cannot be parsed. A missing stub just
    ''' returns False.
    ''' </summary>
    Public Function LoadFromStub(ByVal xmlfile As String) As Boolean
        Dim stubFile As String = xmlfile & ".stb"

        If Not File.Exists(stubFile) Then
            Return False
        End If
        Dim lineText As String = String.Empty
        Dim lineAry() As String = Nothing
        Dim blnStubOk As Boolean = True
        ' Captured before the stub's total is read; when positive it replaces row 0's item count
        ' below.
        Dim recordCount As Long = Form1.totalNodeCount
        Dim sr As System.IO.StreamReader = Nothing
        Dim i As Integer = 0
        Dim index As Integer
        Dim intResult As Boolean
        Dim loadPathList As String
        Dim posn As Integer
        Dim pathAry As String()
        Dim pathArray As String()

        Try
            i = 0

            sr = New StreamReader(stubFile)
            Using sr
                lineText = sr.ReadLine
                If Not lineText = xmlfile Then
                    sr.Close()
                    sr.Dispose()
                    File.Delete(stubFile)
                    Return False

                End If

                lineText = sr.ReadLine
                If New FileInfo(xmlfile).LastWriteTime.ToFileTime.ToString <> lineText Then
                    Dim stubInfo As New FileInfo(stubFile)
                    ' The read-only attribute is cleared so the delete below does not fail on a
                    ' read-only stub.
                    stubInfo.IsReadOnly = False
                    sr.Close()
                    sr.Dispose()
                    File.Delete(stubFile)
                    Return False
                End If

                lineText = sr.ReadLine
                If New FileInfo(xmlfile).Length.ToString <> lineText Then
                    sr.Close()
                    sr.Dispose()
                    File.Delete(stubFile)
                    Return False
                End If

                lineText = sr.ReadLine
                Form1.totalNodeCount = Convert.ToInt64(lineText)
                lineText = sr.ReadLine


                Form1.segmentCount = Convert.ToInt32(lineText)
                ' Rows for segments 0 to segmentCount; the table is resized before any row is
                ' read.
                ReDim Form1.storage(Form1.segmentCount, Form1.Storage_Size - 1)

                lineText = sr.ReadLine
                If New FileInfo(stubFile).LastWriteTime.Date.ToBinary.ToString <> lineText Then
                    sr.Close()
                    sr.Dispose()
                    File.Delete(stubFile)
                    Return False
                End If

                lineText = sr.ReadLine
                ' Rejects the stub when its file was last written more than 5 seconds after the
                ' recorded time of day; recorded 36000 seconds and written at 36003 is accepted.
                If New FileInfo(stubFile).LastWriteTime.TimeOfDay.TotalSeconds - Convert.ToDouble(lineText) > 5 Then
                    sr.Close()
                    sr.Dispose()
                    File.Delete(stubFile)
                    Return False
                End If

                index = 0

                ' At most segmentCount + 1 rows are read; a blank or one-character line ends the
                ' rows early.
                For i = 0 To Form1.segmentCount

                    lineText = sr.ReadLine
                    If lineText Is Nothing OrElse lineText = String.Empty OrElse lineText.Length = 1 Then
                        Exit For
                    End If
                    lineAry = lineText.Split(",".ToCharArray, StringSplitOptions.None)
                    ' With path processing on, every row after the first must name its ancestor
                    ' path; otherwise an IndexOutOfRangeException is thrown so the handler below
                    ' deletes the stub.
                    If index > 0 AndAlso Form1.ProcessXmlPaths AndAlso String.IsNullOrEmpty(lineAry(7)) Then
                        'there is no map to the segment
                        Throw New IndexOutOfRangeException
                    End If
                    If Not Form1.ProcessXmlPaths Then
                        If lineAry.Length > 7 Then lineAry(7) = String.Empty
                        If lineAry.Length > 8 Then lineAry(8) = String.Empty
                    End If

                    ' Field 3 of the line, always "0" in CreateStub, is not read; column 7 is set
                    ' to "0" instead.
                    Form1.storage(index, 1) = lineAry(0)
                    Form1.storage(index, 2) = lineAry(1)
                    Form1.storage(index, 4) = lineAry(2)
                    Form1.storage(index, 7) = "0"
                    Form1.storage(index, 3) = lineAry(4)
                    Form1.storage(index, 5) = lineAry(5)
                    Form1.storage(index, 6) = lineAry(6)
                    If lineAry.Length > 7 Then Form1.storage(index, 10) = lineAry(7)
                    ' The compressed ranges are expanded back into the ";n;" list the rest of the
                    ' code uses.
                    If lineAry.Length > 8 Then Form1.storage(index, 9) = NumsToBuffer(lineAry(8))

                    If i = 0 AndAlso recordCount > 0 Then Form1.storage(0, 4) = recordCount.ToString
                    index += 1
                Next

                lineText = sr.ReadLine

                ' The child count line must be an integer, else False is returned and the stub is
                ' kept.
                intResult = Int32.TryParse(lineText, childCount)
                If intResult Then
                    Form1.DEChildCount = childCount
                Else
                    Return False
                End If


                lineText = sr.ReadLine
                loadPathList = String.Empty
                ' With path processing on, this line must contain "//" or the stub is deleted;
                ' with it off the line is not parsed here.
                If Form1.ProcessXmlPaths AndAlso Not String.IsNullOrEmpty(lineText) Then
                    If lineText.Contains("//") Then
                        loadPathList = lineText.Substring(lineText.IndexOf("//"))
                    ElseIf Form1.ProcessXmlPaths Then
                        If File.Exists(stubFile) Then File.Delete(stubFile)
                        Return False
                    End If
                End If
                If Not String.IsNullOrEmpty(loadPathList) Then
                    Form1.PathList.Clear()
                    ' Drops "//" and cuts at the "xtr" or "xrd" marker on the same line:
                    ' "//b/a/root,c/root,xtr," gives the entries b/a/root and c/root, each split
                    ' on "/" into a leaf-first array. With the marker at position 0, meaning no
                    ' paths, PathList stays empty.
                    loadPathList = loadPathList.Substring(2)
                    posn = loadPathList.IndexOf("xtr")
                    If posn < 0 Then posn = loadPathList.IndexOf("xrd")
                    If posn > 0 Then
                        loadPathList = loadPathList.Substring(0, posn)
                        pathAry = loadPathList.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                        For Each strP As String In pathAry
                            pathArray = strP.Split("/".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                            Form1.PathList.Add(pathArray)
                        Next

                    End If
                End If

            End Using
            ' A stub that has a path line while path processing is now off is rewritten without
            ' paths.
            If Not Form1.ProcessXmlPaths AndAlso Not String.IsNullOrEmpty(lineText) Then 'regenerate stub file without the paths
                If File.Exists(stubFile) Then File.Delete(stubFile)
                CreateStub(xmlfile)

            End If
            ' Marks the source as fully indexed, as after a complete scan.
            Form1.sourceRead = True

        Catch eio As IOException
            If Not sr Is Nothing Then
                sr.Close()
                sr.Dispose()
            End If

            blnStubOk = False 'read error on file. suspect an open file error, such as the file is in another open texteditor.
        Catch ef As FormatException
            sr.Close()
            'file header does not have correct data in the right columns.
            sr.Dispose()
            blnStubOk = False
        Catch eindex As IndexOutOfRangeException
            sr.Close()
            'the stored segment lines do not match the expected columns.
            sr.Dispose()
            blnStubOk = False
        Catch er As ArgumentOutOfRangeException
            sr.Close()
            'file header does not have correct data in the right columns.
            sr.Dispose()
            blnStubOk = False
        End Try

        If Not blnStubOk Then
            If File.Exists(stubFile) Then File.Delete(stubFile)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Expands NumsToIncl's ranges back into single numbers: ";3-5;9;" gives ";3;4;5;9;". An entry
    ''' with "-" is split there into low and high ends and every number between them is written; any
    ''' other entry is copied as is.
    ''' </summary>
    Private Function NumsToBuffer(ByVal val As String) As String
        'expands the ranges of path numbers written by NumsToIncl
        Dim toStubAry As New StringBuilder
        toStubAry.Append(";")
        Dim lines As String() = val.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
        Dim linecount As Integer = lines.Length
        Dim bucketFloor As Integer = 0
        Dim bucketTop As Integer = 0
        Dim Line As String = String.Empty

        For ctr As Integer = 0 To linecount - 1 'dont forget the last one
            Line = lines(ctr)
            If Line.Contains("-") Then
                bucketFloor = Convert.ToInt32(Line.Substring(0, Line.IndexOf("-")))
                bucketTop = Convert.ToInt32(Line.Substring(Line.IndexOf("-") + 1))
                Dim maxline As Integer = bucketTop - bucketFloor
                For j As Integer = 0 To maxline
                    toStubAry.Append(bucketFloor.ToString & ";")
                    bucketFloor += 1
                Next

            Else 'single number in line

                toStubAry.Append(Line & ";")
            End If

        Next

        Return toStubAry.ToString

    End Function
#End Region

#Region "Need Array Buffering"
    ''' <summary>
    ''' Returns the index of the first '/' byte at or after val, or -1 when val is past the end or
    ''' none is found.
    ''' </summary>
    Private Function SearchArray(ByVal dp As Byte(), ByVal val As Integer) As Integer

        Dim ret As Integer = -1
        If val >= dp.Length Then Return ret

        For counter = val To dp.Length - 1
            If dp(counter) = CInt(AscW("/")) Then
                ret = counter
                Exit For
            End If
        Next
        Return ret

    End Function
    ''' <summary>
    ''' Like SearchArray, but looks for the byte value valLT.
    ''' </summary>
    Private Function SearchArray2(ByVal dp As Byte(), ByVal val As Integer, ByVal valLT As Integer) As Integer

        Dim ret As Integer = -1
        If val >= dp.Length Then Return ret
        For counter = val To dp.Length - 1
            If dp(counter) = valLT Then
                ret = counter
                Exit For
            End If
        Next
        Return ret

    End Function

    ''' <summary>
    ''' Returns how far along the current path an element name sits. A synthetic "&lt;name
    ''' xx='missing'&gt;" tag is first cut to its name: for "&lt;b xx='missing'&gt;" IndexOf("xx")
    ''' is 3 and Substring(1, 1) gives "b". The stack is reversed so the document element comes
    ''' first; for stack b, a, root the name "b" is found at 2 and 1 is returned. A name not on the
    ''' stack gives 0, and so does a match at 0 or 1.
    ''' </summary>
    Private Function DupTagsToStub(ByVal xmlStr As String) As Integer

        If xmlStr.Contains("xx") Then
            xmlStr = xmlStr.Substring(1, xmlStr.IndexOf("xx") - 2).Trim
        End If


        Dim xmlstraray As String() = pathStack.ToArray
        Array.Reverse(xmlstraray)
        Dim straraylen As Integer = xmlstraray.Length - 1
        Dim ctr As Integer = 0
        ctr = 0
        While ctr <= straraylen
            If xmlstraray(ctr) = xmlStr Then
                Exit While
            End If
            ctr += 1
        End While

        If ctr > straraylen Then Return 0

        Return Max(0, ctr - 1)

    End Function

    ''' <summary>
    ''' Trims pathStack to rdr.Depth + includedDepthCorrection names and pushes the current name,
    ''' returning a new top-first array. With stack c, b, a, root and an element at depth 2, c and b
    ''' are popped and the result is new, a, root; a stack already shorter than that is left as is
    ''' before the push.
    ''' </summary>
    Private Function CollectPath(ByVal rdr As XmlTextReader, ByVal includedDepthCorrection As Integer) As String()
        'pop stack by current textReader depth

        For i As Integer = 1 To pathStack.Count - (rdr.Depth + includedDepthCorrection)
            pathStack.Pop()
        Next

        'add node by depth as reader encounters them
        pathStack.Push(rdr.Name)
        Return pathStack.ToArray()

    End Function

    ''' <summary>
    ''' Returns the index of the first Form1.PathList entry equal element by element to newPath, or
    ''' -1 when none matches; unlike AddPathToList it never adds.
    ''' </summary>
    Private Function PathIndex(ByVal newPath As String()) As Integer
        'returns the index of the path in the path list, or -1
        Dim foundIndex As Integer = -1
        For pathCount As Integer = 0 To Form1.PathList.Count - 1
            Dim path As String() = Form1.PathList.Item(pathCount)
            If path.Length = newPath.Length Then
                Dim j As Integer = 0
                For j = 0 To path.Length - 1
                    If path(j) <> newPath(j) Then Exit For
                Next
                ' j equals path.Length only when the For loop ran to its end without Exit For,
                ' meaning every element matched; two empty arrays also match.
                If j = path.Length Then foundIndex = pathCount : Exit For
            End If

        Next
        Return foundIndex

    End Function

    ''' <summary>
    ''' Same lookup as PathIndex, but an unknown path is appended and its new index returned, so the
    ''' result is never negative. The array is stored as passed; CollectPath returns a fresh array
    ''' from ToArray on each call, so later stack changes do not alter stored entries. The search is
    ''' linear in the number of known paths.
    ''' </summary>
    Friend Shared Function AddPathToList(ByVal path As String()) As Integer
        'Loaded with possible root to leaf queries during search
        Dim avgDupCount As Integer = -1
        For pathCount As Integer = 0 To Form1.PathList.Count - 1
            Dim listPath As String() = Form1.PathList.Item(pathCount)
            If listPath.Length = path.Length Then
                Dim j As Integer = 0
                For j = 0 To listPath.Length - 1
                    If listPath(j) <> path(j) Then Exit For
                Next
                If j = listPath.Length Then avgDupCount = pathCount : Exit For
            End If

        Next
        If avgDupCount < 0 Then
            Form1.PathList.Add(path)
            avgDupCount = Form1.PathList.Count - 1
        End If
        Return avgDupCount

    End Function

#End Region

    ''' <summary>
    ''' Set when a parse error message mentions the end tag of the document element; InitialLoad,
    ''' InitialLoad2 and ComputeSegmentStartByte set it in their XmlException handlers.
    ''' </summary>
    Friend Shared IsRootEndtagInMsg As Boolean = False
    ''' <summary>
    ''' Segment in which the last parse error was met: 0 for errors during the initial load, the
    ''' current segment number during indexing.
    ''' </summary>
    Friend Shared errorSegment As Integer = 0
    ''' <summary>
    ''' Markup of the latest start tag read, with its attributes in InitialLoad and InitialLoad2 and
    ''' only the name in SegmentBytes.
    ''' </summary>
    Friend Shared lastElementRead As String = String.Empty

    ''' <summary>
    ''' Compared with Form1.lineEndings in ConvertEndingsWriteSource; values other than WIN and UNIX
    ''' drop line breaks, as NONE does.
    ''' </summary>
    Private Enum lineEndings
        WIN = 0
        UNIX = 1
        NONE = 2
    End Enum

End Class
