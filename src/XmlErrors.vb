Imports System.IO
Imports System.Text
Partial Public Class XmlErrors
    ''' <summary>
    ''' Column numbers of a Form1.storage row: the code below uses column 0 for a segment's swap
    ''' file path, column 1 for its start byte offset, and column 4 as a flag set to "1" once the
    ''' segment has been written to a swap file.
    ''' </summary>
    Private Const STORE_SWAP As Int32 = 0
    Private Const STORE_START As Int32 = 1
    Private Const STORE_2 As Int32 = 2
    Private Const STORE_3 As Int32 = 3
    Private Const STORE_WRITTEN As Int32 = 4
    Private Const STORE_5 As Int32 = 5
    Private Const STORE_6 As Int32 = 6
    Private Const STORE_7 As Int32 = 7
    Private Const STORE_8 As Int32 = 8
    Private Const STORE_9 As Int32 = 9
    ''' <summary>
    ''' Byte value of a line feed, which the code also uses as a plain 10, for example as a storage
    ''' column index, a selection length and a pixel offset.
    ''' </summary>
    Private Const LF As Int32 = 10
    Private Const FIRST_INDEX As Int32 = 0
    Private Const SECOND_INDEX As Int32 = 1

    ''' <summary>
    ''' Single read handle on Form1.xmlfile, opened by the second constructor and shared by every
    ''' reader in this class. Because they all move one shared position, each read seeks first. It
    ''' is closed on save, on cancel and when the form closes.
    ''' </summary>
    Friend Shared fs As FileStream = Nothing
    ''' <summary>
    ''' Chosen before HandleGotoLine runs: 0 shows the first stored error position and 1 the second;
    ''' other values only refresh the scroll bar.
    ''' </summary>
    Friend Shared gotoLine As Int32 = 0
    Friend Shared searchText As String = String.Empty
    ''' <summary>
    ''' Passed to Form1.SearchBytes; Ctrl+Home sets it back to True and every search clears it.
    ''' </summary>
    Friend Shared IsInitialSearch As Boolean = True
    Friend Shared replaceText As String = String.Empty
    Friend Shared caseSensitive As Boolean = False
    Private fileClosing As String = String.Empty

    ''' <summary>
    ''' Values stored in Form1.queryState. In this class Escape sets CANCEL, and HandleSearch_Click
    ''' checks for it when the search returns no position.
    ''' </summary>
    Private Enum queryValues As Integer
        INITIAL = 1
        [NEXT] = 2
        ALL = 3
        CANCEL = 4
        NONE = 0
        LOWMEMORY = 5
        [ERROR] = 6
    End Enum
    ''' <summary>
    ''' 2 for UTF-16 files and 1 otherwise. It divides byte distances into character counts and
    ''' widens each segment's start offset by one character per segment.
    ''' </summary>
    Private bytesPerChar As Int32 = 1
    ''' <summary>
    ''' Pixel width per character used by OnWordWrapChanged when it recomputes modFactor.
    ''' </summary>
    Private modDelta As Int32 = 7
    Private searchValue As String = String.Empty
    Private findBox As ListBox = New ListBox()
    Private xmlMessage As String = String.Empty
    Private xmlLinePosition As String = String.Empty
    ''' <summary>
    ''' The two error line numbers passed by the caller. Index 0 is the line to show first; index 1
    ''' is a second line, where -1 tells LoadTextAndBytePositionIndex to store its result as the
    ''' first position.
    ''' </summary>
    Private xmlLineNumbers() As Int64 = New Int64(1) {}
    ''' <summary>
    ''' Byte offsets of the two error locations, found at load or by GetXmlErrorLine and reused by
    ''' HandleGotoLine; a value of 0 means not yet known.
    ''' </summary>
    Private originalPositions As List(Of Int64) = New List(Of Int64)()
    ''' <summary>
    ''' True only while vScrollBar1_Scroll handles a thumb drop. It lets DetermineNextReturnChar
    ''' move a segment's start back to a line or tag boundary, and it changes where LoadLines leaves
    ''' the caret.
    ''' </summary>
    Private unformatAllLines As Boolean = False
    ''' <summary>
    ''' Set when an arrow key or small scroll step crosses into another segment, so that LoadLines
    ''' puts the caret back at selStartPosition; LoadLines clears it when done.
    ''' </summary>
    Private unformatLine As Boolean = False
    Private miscBinaryIndices As Int64(,)
    Private byteArray() As Byte
    ''' <summary>
    ''' Nominal segment length in bytes. Segment i starts at i * segmentMinSize + i * bytesPerChar
    ''' (see DeclareSegmentArray), and the last segment runs to the end of the file.
    ''' </summary>
    Private segmentMinSize As Int64
    Private lastSegmentIndex As Int32
    ''' <summary>
    ''' Segment most recently loaded; when two are loaded it is the lastIndex argument of the last
    ''' LoadLines call. CalculateScrollProgress and ShowFilePosition derive the file position from
    ''' it.
    ''' </summary>
    Private currentSegment As Int32
    Private fileLength As Int64
    Private linePositions() As Int64
    ''' <summary>
    ''' Estimated height of one text line in pixels, used to probe one or two lines past the edges
    ''' of the visible area.
    ''' </summary>
    Private lineLengthAtTop As Int32
    ''' <summary>
    ''' Estimated width in pixels of one space character; the box width divided by it gives
    ''' modFactor.
    ''' </summary>
    Private lineFirstCharCount As Int32
    ''' <summary>
    ''' Estimated number of visible lines, used as the scroll bar's large step and for paging up.
    ''' </summary>
    Private lineLastCharCount As Int32
    ''' <summary>
    ''' Segment indexes whose text is currently in txtError, one or two entries.
    ''' WriteDirtyLinesToSwapFiles writes back exactly these, and with two entries the first
    ''' GetPrevLineCount(first entry) characters belong to the first.
    ''' </summary>
    Private lineIndexes As List(Of Int32)
    ''' <summary>
    ''' Caret index saved by LoadLines before the box text is replaced, adjusted so it can be
    ''' restored in the new text.
    ''' </summary>
    Private selStartPosition As Int32
    Private searchBytePos As Int64
    ''' <summary>
    ''' Approximate number of characters across one visible line. It serves as a margin near the end
    ''' of the text when placing the caret, and a value of 0 or less makes IsLowMemory return True.
    ''' </summary>
    Private modFactor As Int32
    Private searchForm As SearchRTB
    ''' <summary>
    ''' Character index in txtError where the next Find starts; HandleSearch sets it just past the
    ''' last match.
    ''' </summary>
    Private searchIndex As Int32
    ''' <summary>
    ''' Set by OnSaveAndExitClick so that a following cancel returns DialogResult.Yes and keeps the
    ''' swap files.
    ''' </summary>
    Private formHasBeenClosed As Boolean
    ''' <summary>
    ''' Length in bytes of the byte order mark found by the constructor: 2 for UTF-16, 3 for UTF-8
    ''' and 0 when there is none. Byte offsets counted from the start of the file skip or subtract
    ''' it.
    ''' </summary>
    Private BOM As Int32
    ''' <summary>
    ''' True when txtError holds edits not yet written to swap files. Methods that only select or
    ''' colour text save and restore both dirty flags around that work, so it does not count as an
    ''' edit.
    ''' </summary>
    Private Property TextIsDirty() As Boolean
    Get
        Return dirtyText
    End Get
    Set(ByVal value As Boolean)
        dirtyText = value
    End Set
    End Property
    Private dirtyText As Boolean
    ''' <summary>
    ''' True once anything has been edited in this session; it controls the prompts in OnSaveAndExit
    ''' and OnCancelAndExitClick.
    ''' </summary>
    Private Property FileIsDirty() As Boolean
    Get
        Return dirtyFile
    End Get
    Set(ByVal value As Boolean)
        dirtyFile = value
    End Set
    End Property
    Private dirtyFile As Boolean

    ''' <summary>
    ''' Designer constructor. It opens no file, so the members below that read fs need the other
    ''' constructor.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Opens the file, reads its first three bytes and picks Form1.enc from the byte order mark. FF
    ''' FE gives UTF-16 with bytesPerChar 2 and BOM 2, EF BB BF gives UTF-8 with BOM 3, and anything
    ''' else is read as UTF-8 with BOM 0. When there is no mark and either of the first two bytes is
    ''' zero, the file is refused and the form is closed.
    ''' </summary>
    Friend Sub New(ByVal _lineNumbers As Int64(), ByVal _linePositions As Int64(), Optional ByVal readOnlyView As Boolean = False)
        InitializeComponent()
        Dim penIcon As Icon = My.Resources.pen
        Me.Icon = penIcon
        ' Restarts the shared search position at the start of the file for this new view.
        Form1.textSearchPosition = 0L
        txtError.WordWrap = False
        ' The Text Viewer (File, Tools, toolbar: "read-only") passes True; the error view stays editable.
        txtError.ReadOnly = readOnlyView
        ' Creates entries 0 and 1 so that later code can assign them by index.
        originalPositions.Add(0L)
        originalPositions.Add(0L)
        xmlLineNumbers(0) = _lineNumbers(0)
        xmlLineNumbers(1) = _lineNumbers(1)
        linePositions = _linePositions
        ' FileShare.Read lets other readers open the file but blocks writers while this view holds
        ' it.
        fs = New FileStream(Form1.xmlfile, FileMode.Open, FileAccess.Read, FileShare.Read)
        fileLength = fs.Length
        ' byteArray is a scratch buffer that most read helpers reuse or replace; here it takes the
        ' first three bytes.
        byteArray = New Byte(2) {}
        fs.Read(byteArray, 0, byteArray.Length)
        If (byteArray(0) = 255 AndAlso byteArray(1) = 254) Then
            bytesPerChar = 2
            Form1.enc = New UnicodeEncoding()
            BOM = 2
        ElseIf (byteArray(0) = 239 AndAlso byteArray(1) = 187 AndAlso byteArray(2) = 191) Then
            BOM = 3
            Form1.enc = New UTF8Encoding()
        Else
            If (byteArray(0) = 0 OrElse byteArray(1) = 0) Then
                MessageBox.Show("File has bad encoding or an encoding not supported.")
                Me.Close()
                Return
            End If
            Form1.enc = New UTF8Encoding()
        End If
        ' Also derives bytesPerChar from the chosen encoding's name, so any encoding with that
        ' name is treated like the marked UTF-16 case.
        If (Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper().StartsWith("UNICODE")) Then
            bytesPerChar = 2
        End If
    End Sub

    ''' <summary>
    ''' Allocates Form1.storage with one row per segment and Form1.Storage_Size columns, which must
    ''' be at least 11 because column 10 is written. Column 1 gets each segment's start byte, index
    ''' * segmentMinSize + bytesPerChar * index: with 200000-byte segments a UTF-8 file gives 0,
    ''' 200001, 400002 and a UTF-16 file 0, 200002, 400004. Column 0 starts empty, meaning no swap
    ''' file yet. This needs segmentMinSize and lastSegmentIndex from the Load handler.
    ''' </summary>
    Private Sub DeclareSegmentArray()
        Form1.storage = New String(lastSegmentIndex, Form1.Storage_Size - 1) {}
        Dim index2 As Int32 = 0
        For index2 = 0 To lastSegmentIndex
            Form1.storage(index2, 1) = Convert.ToString(index2 * segmentMinSize + bytesPerChar * index2)
            Form1.storage(index2, 0) = ""
            Form1.storage(index2, 2) = "0"
            Form1.storage(index2, 3) = "0"
            Form1.storage(index2, 4) = "0"
            Form1.storage(index2, 5) = ""
            Form1.storage(index2, 6) = ""
            Form1.storage(index2, 7) = "0"
            Form1.storage(index2, 8) = ""
            Form1.storage(index2, 9) = ""
            Form1.storage(index2, LF) = ""
        Next
    End Sub
    ''' <summary>
    ''' Shows the starting location. A positive Form1.errorByteOffset is used directly. Otherwise,
    ''' when the first line number is above 0, it counts line feeds from the current stream
    ''' position, reading at most segmentMinSize bytes, and highlights the tag there in red; failing
    ''' both, it starts at byte 0. ConvertBytePositionToCharacterPosition loads the needed segment
    ''' into the box as a side effect, so this is what fills the box on load.
    ''' </summary>
    Private Sub LoadTextAndBytePositionIndex()
        ' Saved so that the selection and colouring below leave the dirty flags as they were.
        Dim index1 As Boolean = TextIsDirty
        Dim flag2 As Boolean = FileIsDirty
        Dim bytePos As Int64 = 0L
        Dim charPos As Int32 = 0
        If (Form1.errorByteOffset > 0L) Then
            bytePos = Form1.errorByteOffset
        ElseIf (xmlLineNumbers(0) > 0L) Then
            If (CInt(xmlLineNumbers(0)) > 1) Then
                bytePos = FindReturnCharsForward(CInt(xmlLineNumbers(0)) - 1, segmentMinSize)
                bytePos -= 1
                bytePos -= BOM
            Else
                bytePos = 0L
            End If
            charPos = ConvertBytePositionToCharacterPosition(bytePos)
            ' Moves to the next '<' within 1000 characters and ends the highlight at the next '<',
            ' '>' or line feed after it.
            Dim length As Int32 = GetStartingCharForNodeEx(charPos)
            Dim index2 As Int32 = GetPrevReturnCharInText(length)
            txtError.[Select](length, index2 - length + 1)

            txtError.SelectionColor = Color.Red
            ShowFilePosition()
            originalPositions(0) = bytePos
            CalculateScrollProgress()
            TextIsDirty = index1
            FileIsDirty = flag2
            Return
        End If
        ' With no second line (-1) the offset is recorded as the first error position, otherwise
        ' as the second.
        If (xmlLineNumbers(1) = -1L) Then
            originalPositions(0) = bytePos
        Else
            originalPositions(1) = bytePos
        End If
        charPos = ConvertBytePositionToCharacterPosition(bytePos)
        FocusSelectedLine(charPos)
        CalculateScrollProgress()
    End Sub

    ''' <summary>
    ''' Maps a byte offset in the file to a character index in txtError, first loading that offset's
    ''' segment when another one is shown or the box is empty. The index is the byte distance from
    ''' the segment start divided by bytesPerChar (for UTF-8, the decoded character count), less one
    ''' for every carriage return in between, because the box keeps a line break as a single
    ''' character. For example, 100 ASCII bytes past the start of segment 1 containing 3 CR LF pairs
    ''' give 97. Out-of-range segments give 0.
    ''' </summary>
    Private Function ConvertBytePositionToCharacterPosition(ByVal filePosition As Int64) As Int32
        ' Unsaved edits must reach a swap file before LoadLines may replace the text.
        If (TextIsDirty) Then
            WriteDirtyLinesToSwapFiles()
        End If
        Dim charPosition As Int32 = 0

        Dim segment As Int32 = GetStorageLineNumberFromBytePosition(filePosition)
        ' AndAlso binds tighter than OrElse. The segment is loaded when it differs from the
        ' current one and is in range, or when it is segment 0 and the box is still empty.
        Dim useSearchSegment As Boolean = (segment <> currentSegment) AndAlso (segment >= 0) AndAlso (segment <= lastSegmentIndex) OrElse segment = 0 AndAlso txtError.TextLength = 0
        If (useSearchSegment) Then
            lineIndexes.Clear()
            LoadLines(segment, segment, 0)
        ElseIf (segment < 0 OrElse segment > lastSegmentIndex) Then
            Return 0
        End If
        Dim startLinePos As Int64 = 0L
        If (segment = 0) Then
            ' Segment 0 starts at byte 0, so the offset itself is divided and no UTF-8 decode is
            ' done.
            charPosition = CInt(filePosition \ bytesPerChar)
        Else
            startLinePos = Convert.ToInt64(Form1.storage(segment, 1))
            charPosition = CInt((filePosition - startLinePos) \ bytesPerChar)
            ' A UTF-8 character may take several bytes, so the bytes are decoded and counted
            ' rather than divided.
            If (Form1.enc.BodyName = "utf-8") Then
                charPosition = ConvertByteLengthToCharLength(startLinePos, filePosition)
            End If
        End If
        Dim offset As Int32 = GetReturnOffsetCharCount(segment, filePosition)
        charPosition -= offset
        ' Clamps to the box; an index past the end becomes the last character.
        If (charPosition < 0) Then charPosition = 0
        If (charPosition > txtError.TextLength) Then charPosition = txtError.TextLength - 1
        Return charPosition
    End Function
    ''' <summary>
    ''' Reads the bytes from startLinePos up to filePosition and returns how many UTF-8 characters
    ''' they decode to. For example, the 6 bytes of 'a', 'é' and '€' (1 + 2 + 3) give 3. Equal
    ''' positions give an empty array and 0. This replaces byteArray and moves fs.
    ''' </summary>
    Private Function ConvertByteLengthToCharLength(ByVal startLinePos As Int64, ByVal filePosition As Int64) As Int32
        Dim charCount As Int32 = 0
        Dim r As Int32 = CInt((filePosition - startLinePos))
        byteArray = New Byte(r - 1) {}
        fs.Seek(startLinePos, SeekOrigin.Begin)
        fs.Read(byteArray, 0, byteArray.Length)
        charCount = Encoding.UTF8.GetCharCount(byteArray)
        Return charCount
    End Function
    ''' <summary>
    ''' Returns the index of the next '&lt;' within the following 1000 characters, or charPosition
    ''' unchanged when none is found; a match at index 0 is also treated as not found.
    ''' </summary>
    Private Function GetStartingCharForNodeEx(ByVal charPosition As Int32) As Int32
        Dim txtStartPosition As Int32 = txtError.Text.IndexOf("<", charPosition, Math.Min(1000, txtError.TextLength - charPosition - 1))
        If (txtStartPosition > 0) Then charPosition = txtStartPosition
        Return charPosition
    End Function
    ''' <summary>
    ''' Searches forward from the character after charPosition, up to 1000 characters, for the next
    ''' '&lt;', '&gt;' or line feed, and failing that for a quote or one of = . , ; ? !. It returns
    ''' that index, or charPosition when nothing is found or charPosition is at the end. Callers
    ''' select from the start through this character: for "&lt;a&gt;x" searched from 0 it returns 2,
    ''' and the selection is "&lt;a&gt;".
    ''' </summary>
    Private Function GetPrevReturnCharInText(ByVal charPosition As Int32) As Int32
        If (charPosition >= txtError.TextLength) Then
            Return charPosition
        End If
        Dim startPosition As Int32 = txtError.Text.IndexOfAny(("<>" + vbLf).ToCharArray(), charPosition + 1, Math.Min(1000, txtError.TextLength - charPosition - 1))
        If (startPosition <= 0) Then
            startPosition = txtError.Text.IndexOfAny(("'" & """" & "=.,;?!").ToCharArray(), charPosition + 1, Math.Min(1000, txtError.TextLength - charPosition - 1))
        End If
        If (startPosition > 0) Then
            Return startPosition
        End If
        Return charPosition
    End Function
    ''' <summary>
    ''' Highlights in red the text at charPosition, scrolls to it and updates the position label.
    ''' When a character other than whitespace or '&lt;' comes first, the highlight starts at
    ''' charPosition; otherwise it starts at the next '&lt;', so a tag is highlighted. Either way it
    ''' ends at the delimiter found by GetPrevReturnCharInText.
    ''' </summary>
    Private Sub FocusSelectedLine(ByVal charPosition As Int32)
        Dim endPosition As Int32 = 0
        If (IsEmptyLineAtPosition(charPosition)) Then
            endPosition = GetPrevReturnCharInText(charPosition)
        Else
            charPosition = GetStartingCharForNodeEx(charPosition)
            endPosition = GetPrevReturnCharInText(charPosition)
        End If

        Dim indArray As Boolean = TextIsDirty
        Dim index2 As Boolean = FileIsDirty
        txtError.[Select](charPosition, endPosition - charPosition + 1)

        txtError.SelectionColor = Color.Red
        txtError.ScrollToCaret()
        txtError.Cursor = Cursors.Default
        ShowFilePosition()
        TextIsDirty = indArray
        FileIsDirty = index2
    End Sub
    ''' <summary>
    ''' Scans forward from startPosition over spaces, tabs and line feeds. It returns True when the
    ''' first other character is not '&lt;', and False when it is '&lt;' or the text ends first: "
    ''' abc" gives True and "  &lt;a&gt;" gives False.
    ''' </summary>
    Private Function IsEmptyLineAtPosition(ByVal startPosition As Int32) As Boolean
        Dim isEmptyLine As Boolean = False
        Dim i As Int32 = startPosition

        While Not isEmptyLine
            If (i >= txtError.TextLength) Then
                Exit While
            End If
            ' IndexOfAny with a count of 1 tests only the character at i.
            If (txtError.Text.IndexOfAny(("<" + vbLf + vbTab + " ").ToCharArray(), i, 1) = -1) Then
                isEmptyLine = True
            ElseIf (txtError.Text.IndexOf("<", i, 1) >= 0) Then
                Exit While
            End If
            i += 1
        End While
        Return isEmptyLine
    End Function
    Private Sub GetXmlErrorLine()
        Dim fileIndex As Int64 = 0L
        Dim charPosition As Int32 = 0
        If (Form1.errorByteOffset > 0L) Then
            fileIndex = Form1.errorByteOffset
        End If
        If (xmlLineNumbers(1) > 0L) AndAlso (fileIndex > 0L) Then
            Dim selection As Int32 = CInt(xmlLineNumbers(1) - xmlLineNumbers(0))
            If (selection <= xmlLineNumbers(0)) Then
                fs.Seek(fileIndex, SeekOrigin.Begin)
                fileIndex = FindReturnCharsBackward(selection)
            ElseIf (xmlLineNumbers(0) = 1L) Then
                fileIndex = BOM
            Else
                fs.Seek(0L, SeekOrigin.Begin)
                fileIndex = FindReturnCharsForward(CInt(xmlLineNumbers(0)) - 1, fs.Length)
            End If
            ' Offsets within the first segment have the byte order mark length taken off.
            If (fileIndex <= segmentMinSize) Then
                fileIndex -= BOM
            End If
            originalPositions(0) = fileIndex
        Else
            fs.Seek(BOM, SeekOrigin.Begin)
            fileIndex = FindReturnCharsForward(CInt(xmlLineNumbers(0)) - 1, fs.Length)
            fileIndex -= BOM
            originalPositions(0) = fileIndex
        End If
        charPosition = ConvertBytePositionToCharacterPosition(fileIndex)
        FocusSelectedLine(charPosition)
    End Sub
    ''' <summary>
    ''' Returns True when modFactor is unusable, when the caret is not yet at or past the last
    ''' visible character, or when that test throws. The page-down scroll path loads the next
    ''' segment only when this returns False.
    ''' </summary>
    Private Function IsLowMemory() As Boolean
        Dim notEnough As Boolean = False
        If (modFactor <= 0) Then
            Return True
        End If
        Try
            If (Not IsBeginningOfDocChar()) Then
                notEnough = True
            End If
        Catch
            notEnough = True
        End Try
        Return notEnough
    End Function
    ''' <summary>
    ''' Returns the width of one space. Measuring two spaces and one space and subtracting cancels
    ''' the padding that TextRenderer.MeasureText adds to every measurement.
    ''' </summary>
    Private Function GetLineHeightEstimate() As Int32
        Dim f As Font = txtError.Font
        Dim width As Int32 = TextRenderer.MeasureText("  ", f).Width - TextRenderer.MeasureText(" ", f).Width
        Return CInt(width)
    End Function

    ''' <summary>
    ''' True when the last loaded segment is the final one and the caret is at or past the character
    ''' under the bottom-right corner of the box; any exception gives False.
    ''' </summary>
    Private Function ReachedLastTextLine() As Boolean
        'found end when it reaches bottom.
        Dim atLast As Boolean = False
        Try
            Dim lastEndIndex As Int32 = txtError.GetCharIndexFromPosition(New Point(txtError.ClientSize.Width, txtError.ClientSize.Height))
            If (lineIndexes.Count > 0) AndAlso (lineIndexes(lineIndexes.Count - 1) = lastSegmentIndex) AndAlso (txtError.SelectionStart >= lastEndIndex) Then
                atLast = True
            End If
        Catch
        End Try
        Return atLast
    End Function
    ''' <summary>
    ''' Replaces the box text with segment firstIndex, lastIndex or both, and places the caret.
    ''' checkNext 0 is used when moving forward or jumping, and 1 when moving back, where firstIndex
    ''' is the current segment and lastIndex the earlier one. When neither segment has a swap file,
    ''' one contiguous byte range is read from fs; otherwise the text is rebuilt piece by piece from
    ''' swap files and file reads in file order. Returns the number of characters now loaded, or 0
    ''' when nothing was loaded.
    ''' </summary>
    Private Function LoadLines(ByVal firstIndex As Int32, ByVal lastIndex As Int32, ByVal checkNext As Int32) As Int32
        ' Both segments are already shown, so there is nothing to do. Callers that must force a
        ' reload clear lineIndexes first.
        If (lineIndexes.Contains(firstIndex) And lineIndexes.Contains(lastIndex)) Then
            Return 0
        End If
        Dim pos As Int32 = 0
        Dim lastByteLen As Int64 = 0L
        Dim bytePos As Int64 = 0L
        selStartPosition = 0
        If (TextIsDirty) Then
            WriteDirtyLinesToSwapFiles()
        End If
        ' An empty column 0 means the segment has never been written to a swap file, so its text
        ' comes straight from the file.
        Dim LinesIsNothing As Boolean = String.IsNullOrEmpty(Form1.storage(firstIndex, 0))
        Dim Lines2nIsNothing As Boolean = String.IsNullOrEmpty(Form1.storage(lastIndex, 0))
        Dim flag3 As Boolean = FileIsDirty

        If (LinesIsNothing And Lines2nIsNothing) Then
            If checkNext = 0 Then
                ' The whole file fits in one segment and is already shown.
                If (txtError.TextLength > 0) AndAlso (segmentMinSize >= fs.Length) Then
                    Return 0
                End If
                ' Chooses the byte range. With nothing loaded and two segments asked for, it runs
                ' from the start of firstIndex to the start of the segment after lastIndex;
                ' LoadLines(0, 1, 0) on 200000-byte UTF-8 segments reads bytes 0 to 400002. With
                ' something loaded it runs from the start of lastIndex to the start of lastIndex +
                ' 2; otherwise it covers lastIndex alone. The end of the file stands in where the
                ' next start does not exist.
                If (lineIndexes.Count = 0) AndAlso (firstIndex < lastIndex) Then
                    bytePos = Convert.ToInt64(Form1.storage(firstIndex, 1))
                    If ((lastIndex + 1) <= lastSegmentIndex) Then
                        lastByteLen = Convert.ToInt64(Form1.storage(lastIndex + 1, 1))
                    Else
                        lastByteLen = fileLength
                    End If
                    lineIndexes.Add(firstIndex)
                ElseIf (lineIndexes.Count >= 1) Then
                    bytePos = Convert.ToInt64(Form1.storage(lastIndex, 1))
                    If ((lastIndex + 2) <= lastSegmentIndex) Then
                        lastByteLen = Convert.ToInt64(Form1.storage(lastIndex + 2, 1))
                    Else
                        lastByteLen = fileLength
                    End If
                Else
                    bytePos = Convert.ToInt64(Form1.storage(lastIndex, 1))
                    If ((lastIndex + 1) <= lastSegmentIndex) Then
                        lastByteLen = Convert.ToInt64(Form1.storage(lastIndex + 1, 1))
                    Else
                        lastByteLen = fileLength
                    End If
                End If
                ' The final segment always ends at the real end of the file, since it also holds
                ' the remainder beyond the nominal size.
                If (lastIndex = lastSegmentIndex) Then
                    lastByteLen = fs.Length
                End If
                ' Keeps the caret on the same text after the first of two segments is dropped, by
                ' subtracting that segment's character length.
                If (lineIndexes.Count > 1) Then
                    selStartPosition = txtError.SelectionStart
                    selStartPosition -= GetPrevLineCount(lineIndexes(0))
                    If selStartPosition = txtError.TextLength Then
                        selStartPosition -= (modFactor)
                    End If
                    lineIndexes.Clear()
                    lineIndexes.Add(lastIndex - 1)
                    lineIndexes.Add(lastIndex)
                Else
                    lineIndexes.Add(lastIndex)
                    selStartPosition = txtError.SelectionStart
                End If
            ElseIf checkNext = 1 Then
                ' Moving back while already on segment 0 only sends the caret to the top.
                If (txtError.TextLength > 0) AndAlso (currentSegment = 0) Then
                    txtError.SelectionStart = 0
                    Return 0
                End If
                ' Reads from the start of the earlier segment lastIndex. With a segment already
                ' loaded, the range also covers the one after it, and lineIndexes becomes
                ' lastIndex then firstIndex, matching file order.
                bytePos = Convert.ToInt64(Form1.storage(lastIndex, 1))
                If (lineIndexes.Count = 0) Then
                    If ((lastIndex + 1) <= lastSegmentIndex) Then
                        lastByteLen = Convert.ToInt64(Form1.storage(lastIndex + 1, 1))
                    Else
                        lastByteLen = fileLength
                    End If
                    lineIndexes.Add(lastIndex)
                Else
                    If ((lastIndex + 2) <= lastSegmentIndex) Then
                        lastByteLen = Convert.ToInt64(Form1.storage(lastIndex + 2, 1))
                    Else
                        lastByteLen = fileLength
                    End If
                    lineIndexes.Clear()
                    lineIndexes.Add(lastIndex)
                    lineIndexes.Add(firstIndex)
                    selStartPosition = txtError.SelectionStart
                End If
            End If

            If (lastByteLen > fs.Length) Then
                lastByteLen = fs.Length
            End If
            ' Byte 0 is the start of the byte order mark, which is skipped so it does not show as
            ' text.
            If (bytePos = 0L) Then
                bytePos += BOM
            End If
            ' Set before the read because DetermineNextReturnChar decides from currentSegment
            ' whether to adjust the start.
            currentSegment = lastIndex
            txtError.SuspendLayout()
            ' An IOException is reported to the user; any other exception is ignored and pos stays
            ' 0.
            Try
                pos = LoadCharDataFromSegments(bytePos, lastByteLen, checkNext)
            Catch ex As System.IO.IOException
                MessageBox.Show("Unable to read " + Form1.xmlfile + Environment.NewLine + ex.Message)
            Catch
            End Try
            txtError.ResumeLayout()
        Else
            ' At least one segment has a swap file. A caret at the very end is moved back by
            ' modFactor so it still falls inside the new text.
            selStartPosition = txtError.SelectionStart
            If (selStartPosition = txtError.TextLength) Then
                selStartPosition -= (modFactor)
            End If
            txtError.SuspendLayout()
            txtError.Clear()
            lineIndexes.Clear()
            ' Forward: firstIndex text comes first, then lastIndex. Each comes from its swap file
            ' if it has one, and otherwise from the file between its start and the next segment's
            ' start.
            If checkNext = 0 Then
                If (Not String.IsNullOrEmpty(Form1.storage(firstIndex, 0))) Then
                    txtError.Text = ReadTextFromSwapFile((Form1.storage(firstIndex, 0)))
                    lineIndexes.Add(firstIndex)
                    If (lastIndex <> firstIndex) Then
                        If (Not String.IsNullOrEmpty(Form1.storage(lastIndex, 0))) Then
                            txtError.Text += ReadTextFromSwapFile(Form1.storage(lastIndex, 0))
                        Else
                            bytePos = Convert.ToInt64(Form1.storage(lastIndex, 1))
                            If ((lastIndex + 1) <= lastSegmentIndex) Then
                                lastByteLen = Convert.ToInt64(Form1.storage(lastIndex + 1, 1))
                            Else
                                lastByteLen = fileLength
                            End If
                            txtError.Text += ReadCharDataFromFile(bytePos, lastByteLen, 0)
                        End If
                        lineIndexes.Add(lastIndex)
                    End If
                Else
                    bytePos = Convert.ToInt64(Form1.storage(firstIndex, 1))
                    If ((firstIndex + 1) <= lastSegmentIndex) Then
                        lastByteLen = Convert.ToInt64(Form1.storage(firstIndex + 1, 1))
                    Else
                        lastByteLen = fileLength
                    End If
                    txtError.Text = ReadCharDataFromFile(bytePos, lastByteLen, 0)
                    lineIndexes.Add(firstIndex)
                    If (lastIndex <> firstIndex) Then
                        If (Not String.IsNullOrEmpty(Form1.storage(lastIndex, 0))) Then
                            txtError.Text += ReadTextFromSwapFile(Form1.storage(lastIndex, 0))
                            lineIndexes.Add(lastIndex)
                        End If
                    End If
                End If
            ElseIf checkNext = 1 Then
                If (Not String.IsNullOrEmpty(Form1.storage(lastIndex, 0))) Then
                    txtError.Text = ReadTextFromSwapFile(Form1.storage(lastIndex, 0))
                    lineIndexes.Add(lastIndex)
                    If (lastIndex <> firstIndex) Then
                        If (Not String.IsNullOrEmpty(Form1.storage(firstIndex, 0))) Then
                            txtError.Text += ReadTextFromSwapFile(Form1.storage(firstIndex, 0))
                        Else
                            bytePos = Convert.ToInt64(Form1.storage(firstIndex, 1))
                            If ((firstIndex + 1) <= lastSegmentIndex) Then
                                lastByteLen = Convert.ToInt64(Form1.storage(firstIndex + 1, 1))
                            Else
                                lastByteLen = fileLength
                            End If
                            txtError.Text += ReadCharDataFromFile(bytePos, lastByteLen, 0)
                        End If
                        lineIndexes.Add(firstIndex)
                    End If
                Else
                    bytePos = Convert.ToInt64(Form1.storage(lastIndex, 1))
                    If ((lastIndex + 1) <= lastSegmentIndex) Then
                        lastByteLen = Convert.ToInt64(Form1.storage(lastIndex + 1, 1))
                    Else
                        lastByteLen = fileLength
                    End If
                    txtError.Text = ReadCharDataFromFile(bytePos, lastByteLen, 0)
                    lineIndexes.Add(lastIndex)
                    If (lastIndex <> firstIndex) Then
                        If (Not String.IsNullOrEmpty(Form1.storage(firstIndex, 0))) Then
                            txtError.Text += ReadTextFromSwapFile((Form1.storage(firstIndex, 0)))
                            lineIndexes.Add(firstIndex)
                        End If
                    End If
                End If
            End If
            txtError.ResumeLayout()
            currentSegment = lastIndex
            ' Here the result is the full length of the rebuilt text.
            pos = txtError.TextLength
        End If

        ' Moving back with two segments shown puts the caret where the later segment begins,
        ' GetPrevLineCount(lastIndex) characters in. Outside a thumb drop it goes modFactor
        ' characters earlier, but never before index 1.
        If (checkNext = 1) Then
            If (unformatAllLines) Then
                If (lineIndexes.Count = 1) Then
                    txtError.SelectionStart = 0
                Else
                    txtError.SelectionStart = GetPrevLineCount(lastIndex)
                End If
            ElseIf (Not unformatAllLines) Then
                If (lineIndexes.Count = 1) Then
                    txtError.SelectionStart = 0
                Else
                    txtError.SelectionStart = GetPrevLineCount(lastIndex) - modFactor
                    If (txtError.SelectionStart < 1) Then
                        txtError.SelectionStart = 1
                    End If
                End If
            End If
        ElseIf (checkNext = 0) Then
            If (unformatAllLines) Then
                If (unformatLine) Then
                    txtError.SelectionStart = selStartPosition
                ElseIf (lineIndexes.Count = 1) Then
                    If (lastIndex = lastSegmentIndex) Then
                        txtError.SelectionStart = txtError.TextLength
                    Else
                        txtError.SelectionStart = 0
                    End If
                Else
                    txtError.SelectionStart = GetPrevLineCount(firstIndex) + 1
                End If
            ElseIf (Not unformatAllLines) Then
                If (selStartPosition = 0 AndAlso lineIndexes.Count = 1) Then
                    txtError.SelectionStart = 0
                ElseIf (lineIndexes.Count = 1) AndAlso (lineIndexes(lineIndexes.Count - 1) = lastSegmentIndex) Then
                    txtError.SelectionStart = txtError.TextLength
                ElseIf (unformatLine) Then
                    txtError.SelectionStart = selStartPosition
                ElseIf (lineIndexes.Count > 1) AndAlso (selStartPosition <= txtError.TextLength) Then
                    txtError.SelectionStart = selStartPosition
                Else
                    txtError.SelectionStart = txtError.TextLength
                End If
            End If
        End If
        txtError.ScrollToCaret()
        ' unformatLine applies to one load only. Loading raised TextChanged, so TextIsDirty is
        ' cleared and FileIsDirty restored to its value from before the load.
        unformatLine = False
        TextIsDirty = False
        FileIsDirty = flag3

        Return pos
    End Function
    ''' <summary>
    ''' Reads the bytes from startLinePos (after DetermineNextReturnChar may move it back) up to
    ''' endLinePos, decodes them as UTF-16 or UTF-8 to match Form1.enc, and makes them the whole box
    ''' text. Returns the new text length; IOExceptions are rethrown for LoadLines to report.
    ''' </summary>
    Private Function LoadCharDataFromSegments(ByVal startLinePos As Int64, ByVal endLinePos As Int64, ByVal checkFirst As Int32) As Int32
        startLinePos = DetermineNextReturnChar(startLinePos)
        Dim n As Int32 = CInt((endLinePos - startLinePos))
        ' ReDim sizes byteArray to exactly n bytes (indexes 0 to n - 1).
        ReDim byteArray(n - 1)
        Try
            fs.Seek(startLinePos, SeekOrigin.Begin)
            fs.Read(byteArray, 0, byteArray.Length)
        Catch ioex As System.IO.IOException
            Throw New IOException(ioex.Message)
        End Try
        txtError.Clear()
        If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper().StartsWith("UNICODE") Then
            txtError.Text = Encoding.Unicode.GetString(byteArray)
        Else
            txtError.Text = Encoding.UTF8.GetString(byteArray)
        End If
        Return txtError.TextLength
    End Function
    ''' <summary>
    ''' Same read and decode as LoadCharDataFromSegments, but it returns the string so LoadLines can
    ''' join it with swap file text; a start of 0 also skips the byte order mark.
    ''' </summary>
    Private Function ReadCharDataFromFile(ByVal startLinePos As Int64, ByVal endLinePos As Int64, ByVal checkFirst As Int32) As String
        startLinePos = DetermineNextReturnChar(startLinePos)
        If (startLinePos = 0) Then
            startLinePos += BOM
        End If
        Dim n As Int32 = CInt((endLinePos - startLinePos))
        ReDim byteArray(n - 1)
        Try
            fs.Seek(startLinePos, SeekOrigin.Begin)
            fs.Read(byteArray, 0, byteArray.Length)
        Catch ex As System.IO.IOException
            Throw New IOException(ex.Message)
        End Try
        If Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper().StartsWith("UNICODE") Then
            Return Encoding.Unicode.GetString(byteArray)
        End If
        Return Encoding.UTF8.GetString(byteArray)
    End Function
    ''' <summary>
    ''' determine starting byte position in reading docChars(); 
    ''' </summary>
    ''' <param name="startPosition">The (potentially) incorrect starting byte
    ''' position.</param>
    ''' <returns>The corrected starting byte position</returns>
    ''' <remarks>Specifically, search for the preceding &lt; or linefeed char to begin
    ''' the starting byte position for line.
    ''' </remarks>
    Private Function DetermineNextReturnChar(ByVal startPosition As Int64) As Int64
        ' The start stays as given at byte 0, while the first or final segment is current, and
        ' outside a thumb drop.
        If (startPosition = 0L OrElse currentSegment = 0 OrElse currentSegment = lastSegmentIndex) Then
            Return startPosition
        End If
        If (Not unformatAllLines) Then
            Return startPosition
        End If
        ' Looks back over the 1000 bytes before the start for the nearest line feed or '<' and
        ' moves the start there: a match at index 990 of the block moves 400002 back 10 bytes to
        ' 399992. The new start is written to column 1 of the current segment so later conversions
        ' use it. Any exception leaves the start unchanged.
        Dim length2 As Int32 = 1000
        Try
            Dim bytes() As Byte = New Byte(length2 - 1) {}
            fs.Seek(startPosition - length2, SeekOrigin.Begin)
            fs.Read(bytes, 0, length2)
            Dim num1 As Int32 = 0
            Dim length1 As Int32 = length2 - 1
            For num1 = length1 To 0 Step -1
                If (bytes(num1) = LF OrElse bytes(num1) = 60) Then
                    startPosition -= (length2 - num1)
                    Form1.storage(currentSegment, 1) = Convert.ToString(startPosition)
                    Exit For
                End If
            Next
        Catch
        End Try
        Return startPosition
    End Function

    ''' <summary>
    ''' Counts carriage return bytes (13) from the computed start of segment pos up to filePosition.
    ''' A filePosition of 0 means a full nominal segment, and the end is capped at the file length.
    ''' For example, segment 1 of 200000-byte UTF-8 segments starts at 200001, so 0 counts over
    ''' 200001 to 400001. Callers subtract the count because each CR LF pair is a single character
    ''' in the box.
    ''' </summary>
    Private Function GetReturnOffsetCharCount(ByVal pos As Int32, ByVal filePosition As Int64) As Int32
        Dim carriageReturns As Int32 = 0
        Dim pos1 As Int64 = pos * segmentMinSize + bytesPerChar * pos
        If (filePosition = 0L) Then
            filePosition = pos1 + segmentMinSize
        End If
        If (filePosition > fs.Length) Then
            filePosition = fs.Length
        End If
        Dim l As Int32 = CInt((filePosition - pos1))
        ReDim byteArray(l - 1)
        fs.Seek(pos1, SeekOrigin.Begin)
        fs.Read(byteArray, 0, byteArray.Length)
        Dim num5 As Int32 = byteArray.Length
        For num4 As Int32 = 0 To num5 - 1
            If (byteArray(num4) = 13) Then
                carriageReturns += 1
            End If

        Next
        Return carriageReturns
    End Function
    ''' <summary>
    ''' Returns the character length of segment pos as it appears in the box, which is used to find
    ''' where the second of two loaded segments begins. The final segment uses its byte count to the
    ''' end of the file; UTF-8 decodes a nominal segment's bytes; other encodings use segmentMinSize
    ''' / bytesPerChar, e.g. 100000 for UTF-16. Each then subtracts the carriage returns counted by
    ''' GetReturnOffsetCharCount.
    ''' </summary>
    Private Function GetPrevLineCount(ByVal pos As Int32) As Int32
        Dim lineCount As Int32 = 0
        If (pos = lastSegmentIndex) Then
            Dim RetOffset As Int32 = CInt((fs.Length - (pos * segmentMinSize + bytesPerChar * pos)))
            lineCount = RetOffset - GetReturnOffsetCharCount(pos, 0L)
        ElseIf (Form1.enc.EncodingName = Encoding.UTF8.EncodingName) Then
            Dim startPosition As Int64 = pos * segmentMinSize + bytesPerChar * pos
            Dim endPosition As Int64 = startPosition + segmentMinSize * bytesPerChar
            Dim count As Int32 = CInt((endPosition - startPosition))
            ReDim byteArray(count - 1)
            Try
                fs.Seek(startPosition, SeekOrigin.Begin)
                fs.Read(byteArray, 0, byteArray.Length)
                lineCount = Encoding.UTF8.GetCharCount(byteArray)
                lineCount -= GetReturnOffsetCharCount(pos, 0L)
            Catch
                lineCount = CInt((segmentMinSize \ bytesPerChar - GetReturnOffsetCharCount(pos, 0L)))
            End Try
        Else
            lineCount = CInt((segmentMinSize \ bytesPerChar - GetReturnOffsetCharCount(pos, 0L)))
        End If
        Return lineCount
    End Function
    ''' <summary>
    ''' True when the caret is at or past the character under the bottom-right corner of the box,
    ''' that is, at the end of the visible text.
    ''' </summary>
    Private Function IsBeginningOfDocChar() As Boolean
        Dim atBegin As Boolean = False
        Dim beginIndex As Integer = txtError.GetCharIndexFromPosition(New Point(txtError.ClientSize.Width, txtError.ClientSize.Height))
        If (txtError.SelectionStart >= beginIndex) Then
            atBegin = True
        End If
        Return atBegin
    End Function
    ''' <summary>
    ''' Decides whether a key at the bottom should load the next segment. Page Down does so when the
    ''' caret is at the end of the text. Down does so when the caret is on the last line without
    ''' word wrap, or, with word wrap, when the current line starts no more than modFactor + 10
    ''' characters before the end.
    ''' </summary>
    Private Function GetStartContainerAtDocChar(ByVal key As System.Windows.Forms.Keys) As Boolean
        Dim atFirst As Boolean = False
        Dim beginIndex As Int32 = 0
        Dim charlen As Int32 = 0
        If (key = Keys.Next) Then
            'start line should be at end of document.
            If (txtError.SelectionStart = txtError.TextLength) Then
                atFirst = True
            End If
        ElseIf (key = Keys.Down) Then
            If (Not txtError.WordWrap) Then
                Dim n1 As Int32 = txtError.GetLineFromCharIndex(txtError.SelectionStart)
                If (n1 + 1 = txtError.Lines.Length) Then
                    atFirst = True
                End If
            Else
                beginIndex = txtError.GetFirstCharIndexOfCurrentLine()
                charlen = txtError.TextLength - beginIndex
                If (charlen <= modFactor + LF) Then
                    atFirst = True
                End If
            End If
        End If
        Return atFirst
    End Function
    ''' <summary>
    ''' True when the caret is at or before the character at the top-left of the box, so an upward
    ''' move should load the previous segment.
    ''' </summary>
    Private Function GetBeginContainerAtDocChar() As Boolean
        Dim atBegin As Boolean = False
        Dim beginIndex As Integer = txtError.GetCharIndexFromPosition(New Point(txtError.Bounds.X, txtError.Bounds.Y))
        If (txtError.SelectionStart <= beginIndex) Then
            atBegin = True
        End If
        Return atBegin
    End Function
    Private Function GetStartContainerAtDocEndChar(ByVal key As Keys) As Boolean
        Dim isPageUpDown As Boolean = False
        If (key = Keys.PageUp) Then
            Dim tryPageUp As Int32 = txtError.GetLineFromCharIndex(txtError.SelectionStart)
            If (tryPageUp <= 1) Then
                isPageUpDown = True
            End If
        ElseIf (key = Keys.Up) Then
            Dim tryUp As Int32 = txtError.GetFirstCharIndexOfCurrentLine()
            If (tryUp = 0) Then
                isPageUpDown = True
            End If
        End If
        Return isPageUpDown
    End Function
    ''' <summary>
    ''' Returns how many characters follow the last visible one. Fewer than 10 count as 0 when the
    ''' last visible character is a space, and -1 means the measurement failed. SmallIncrement loads
    ''' the next segment on 0.
    ''' </summary>
    Private Function GetCharCountAfterView() As Int32
        Dim remaining As Int32 = -1
        Try
            Dim lastIndex As Int32 = txtError.GetCharIndexFromPosition(New Point(txtError.ClientSize.Width, txtError.ClientSize.Height))
            remaining = txtError.TextLength - (lastIndex + 1)
            If (remaining = 0) OrElse (remaining < LF AndAlso txtError.Text.Substring(lastIndex, 1) = " ") Then
                remaining = 0
            End If
        Catch
        End Try
        Return remaining
    End Function
    ''' <summary>
    ''' Returns the index just before the first visible character, at least 0, or -1 if the
    ''' measurement throws; skipTwoLines measures two line heights lower. SmallDecrement loads the
    ''' previous segment when this is 0.
    ''' </summary>
    Private Function GetCharIndexBeforeView(ByVal skipTwoLines As Boolean) As Int32
        Dim index As Int32 = -1
        Try
            Dim firstIndex As Int32 = 0
            If (skipTwoLines) Then
                firstIndex = txtError.GetCharIndexFromPosition(New Point(txtError.Bounds.X, txtError.Bounds.Y + lineLengthAtTop * 2))
            Else
                firstIndex = txtError.GetCharIndexFromPosition(New Point(txtError.Bounds.X, txtError.Bounds.Y))
            End If
            index = firstIndex - 1
            If (index < 0) Then
                index = 0
            End If
        Catch
        End Try
        Return index
    End Function
    ''' <summary>
    ''' Returns the first line's length capped at modFactor - 2 and never below 0; an empty box
    ''' gives 0.
    ''' </summary>
    Private Function GetFirstLineLength() As Int32
        If (txtError.TextLength <= 0) Then
            Return 0
        End If
        Dim length As Int32 = 0
        Try
            If (txtError.Lines(0).Length >= modFactor - 2) Then
                length = modFactor - 2
            Else
                length = txtError.Lines(0).Length
            End If
            If (length < 0) Then
                length = 0
            End If
        Catch
        End Try
        Return length
    End Function
    ''' <summary>
    ''' Returns the character count between the left and right ends of the bottom edge of the box,
    ''' never below 0.
    ''' </summary>
    Private Function GetLastVisibleLineLength() As Int32
        If (txtError.TextLength <= 0) Then
            Return 0
        End If
        Dim length As Int32 = 0
        Try
            Dim lineStart As Int32 = txtError.GetCharIndexFromPosition(New Point(0, txtError.ClientSize.Height))
            Dim lineEnd As Int32 = txtError.GetCharIndexFromPosition(New Point(txtError.ClientSize.Width, txtError.ClientSize.Height))
            length = lineEnd - lineStart
            If (length < 0) Then
                length = 0
            End If
        Catch
        End Try
        Return length
    End Function
    ''' <summary>
    ''' Moves vScrollBar1 to match the caret. The file position is estimated as a segment start plus
    ''' the caret index; with two segments loaded and currentSegment the second, the start of the
    ''' segment before it is used, since the text begins there. The estimate is then scaled by
    ''' Maximum / fileLength: a 650000-byte file with Maximum 650000, segment 1 alone and caret 1000
    ''' gives 200001 + 1000 = 201001. Exceptions are ignored, and a failure before progress is set
    ''' returns 0, which callers treat as no update.
    ''' </summary>
    Private Function CalculateScrollProgress() As Int32
        Dim progress As Int32 = 0
        Dim position As Int64 = 0L
        Try
            If (lineIndexes.Count = 1) Then
                position = currentSegment * (segmentMinSize + bytesPerChar) + txtError.SelectionStart
            ElseIf (currentSegment = lineIndexes(0)) Then
                position = currentSegment * (segmentMinSize + bytesPerChar) + txtError.SelectionStart
            Else
                position = (currentSegment - 1) * (segmentMinSize + bytesPerChar) + txtError.SelectionStart
            End If
            Dim ratio As Double = CDbl(position) / CDbl(fileLength)
            progress = CInt(Fix(ratio * vScrollBar1.Maximum))
            If (progress < vScrollBar1.Minimum) Then
                progress = vScrollBar1.Minimum
            ElseIf (progress > vScrollBar1.Maximum) Then
                progress = vScrollBar1.Maximum
            End If
            vScrollBar1.Value = progress
        Catch
        End Try
        Return progress
    End Function
    ''' <summary>
    ''' Shows an approximate byte offset of the caret: the caret index times bytesPerChar plus the
    ''' current segment's start. Caret 50 in segment 2 of a UTF-16 file gives 2 * 200002 + 100 =
    ''' 400104. Segment 0 is shown without thousands separators.
    ''' </summary>
    Private Sub ShowFilePosition()
        lblFilePosition.Text = "File position: "
        If (currentSegment = 0) Then
            lblFilePosition.Text += Convert.ToString(txtError.SelectionStart * bytesPerChar)
            Return
        End If
        lblFilePosition.Text += String.Format("{0:N0}", currentSegment * (segmentMinSize + bytesPerChar) + txtError.SelectionStart * bytesPerChar)
    End Sub
    ''' <summary>
    ''' Positions fs at startPosition and returns the offset that TreeViewEx.FindEndTag gives from
    ''' there.
    ''' </summary>
    Private Function FindEndTagPosition(ByVal startPosition As Int64) As Int64
        Dim endPosition As Int64 = 0L
        fs.Seek(startPosition, SeekOrigin.Begin)
        endPosition = TreeViewEx.FindEndTag(fs, bytesPerChar, fileLength)
        Return endPosition
    End Function
    ''' <summary>
    ''' Reads from the current stream position, one byte per step or two for UTF-16, until lineCount
    ''' line feeds are found or maxLength bytes have been read. It returns the position just after
    ''' the last byte read: from the start of "a\nb\nc" with lineCount 2 it returns 4. A lineCount
    ''' of 0 or less returns the position unchanged.
    ''' </summary>
    Private Function FindReturnCharsForward(ByVal lineCount As Int32, ByVal maxLength As Int64) As Int64
        Dim found As Int32 = 0
        Dim readByte As Int32 = 0
        Dim bytesRead As Int64 = 0L
        While found < lineCount AndAlso bytesRead < maxLength
            readByte = fs.ReadByte()
            bytesRead += 1
            If (bytesPerChar = 2) Then
                readByte = fs.ReadByte()
                bytesRead += 1
            End If
            If (readByte = LF) Then
                found += 1
            End If
        End While
        Return fs.Position
    End Function
    ''' <summary>
    ''' Walks back from the current stream position in blocks of up to 100000 bytes, scanning each
    ''' block from its end, and returns the offset of the lineCount-th line feed before that
    ''' position. From 5000, with line feeds at 4990 and 4900 and lineCount 2, it returns 4900. A
    ''' lineCount of 0 or less returns 0, and reaching the start of the file ends the walk with 0.
    ''' </summary>
    Private Function FindReturnCharsBackward(ByVal lineCount As Int32) As Int64
        If (lineCount <= 0) Then
            Return 0L
        End If
        Dim found As Int32 = 0
        Dim index As Int32 = 0
        Dim position As Int64 = fs.Position
        Dim blockSize As Int32 = 100000
        While found < lineCount
            ' The last block is shortened so the seek does not go before byte 0.
            If (position - blockSize <= 0L) Then
                blockSize = CInt(position)
            End If
            fs.Flush()
            fs.Seek(-blockSize, SeekOrigin.Current)
            byteArray = New Byte(blockSize - 1) {}
            fs.Read(byteArray, 0, byteArray.Length)
            ' index counts down so the nearest line feeds are found first.
            For index = blockSize - 1 To 0 Step -1
                If (byteArray(index) = LF) Then
                    found += 1
                End If
                If (found = lineCount) Then
                    position -= (blockSize - index)
                    Exit For
                End If
            Next
            If (found = lineCount OrElse fs.Position = 0L) Then
                Exit While
            End If
            ' The read left the stream at the end of this block; stepping back once returns to its
            ' start, and the next pass steps back again to read the block before it.
            fs.Seek(-blockSize, SeekOrigin.Current)
            position = fs.Position
        End While
        Return position
    End Function
    ''' <summary>
    ''' Returns the index of the first box line containing text, or the line count when none does,
    ''' because the For counter ends one past the last line.
    ''' </summary>
    Private Function FindLineContaining(ByVal text As String) As Int32
        Dim lineIndex As Int32 = 0
        Dim lineCount As Int32 = txtError.Lines.GetLength(0)
        For lineIndex = 0 To lineCount - 1
            If (txtError.Lines(lineIndex).Contains(text)) Then
                Exit For
            End If
        Next
        Return lineIndex
    End Function
    ''' <summary>
    ''' Returns the segment whose start byte is the last one not above filePosition; with starts 0,
    ''' 200001 and 400002, an offset of 250000 gives 1. Offsets at or past the last start give
    ''' Form1.segmentCount, and -1 means the table has not been built.
    ''' </summary>
    Private Function GetStorageLineNumberFromBytePosition(ByVal filePosition As Int64) As Int32
        If (Form1.storage Is Nothing) Then
            Return -1
        End If
        Dim segment As Int32 = -1
        Dim index As Int32 = 0
        For index = 0 To Form1.segmentCount
            If (filePosition < Convert.ToInt64(Form1.storage(index, 1))) Then
                segment = index - 1
                Exit For
            End If
        Next
        If (segment < 0) Then
            segment = Form1.segmentCount
        ElseIf (segment > Form1.segmentCount) Then
            segment = Form1.segmentCount
        End If
        Return segment
    End Function
    ''' <summary>
    ''' Reads a whole swap file with Form1.enc and undoes the escaping done by
    ''' WriteCharDataToSwapFile and ParseTextBeforeSave. StreamReader skips the byte order mark that
    ''' the writer puts at the start.
    ''' </summary>
    Private Function ReadTextFromSwapFile(ByVal swapFile As String) As String
        Dim sw As StreamReader = Nothing
        Dim LinesText As String = String.Empty
        Try
            If (Form1.enc.BodyName = "utf-8") Then
                sw = New StreamReader(swapFile, Form1.enc)
            ElseIf (Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper().StartsWith("UNICODE")) Then
                sw = New StreamReader(swapFile, Form1.enc)
            Else
                sw = New StreamReader(swapFile, Form1.enc)
            End If
            Using sw
                LinesText = sw.ReadToEnd()
                ' Order matters: \R\N is replaced before \N, and \B last. A real backslash
                ' followed by N is stored as \BN, which holds no \N, so it turns back into
                ' backslash-N only in the final step; replacing \B first would turn it into a line
                ' feed.
                LinesText = LinesText.Replace("\R\N", Environment.NewLine)
                LinesText = LinesText.Replace("\N", vbLf).Replace("\B", "\")
                sw.Close()
            End Using
        Catch ioex As System.IO.IOException
            Throw ioex
        End Try
        Return LinesText
    End Function
    ''' <summary>
    ''' Writes every loaded segment's text to its swap file and sets column 4 to "1". The path comes
    ''' from column 0, or from Form1.SwapFileName when that column is empty. The old file is deleted
    ''' first because WriteCharDataToSwapFile opens in append mode. An index outside the table stops
    ''' the loop.
    ''' </summary>
    Private Sub WriteDirtyLinesToSwapFiles()
        Dim index1 As Int32 = 0
        Dim swapName As String
        For Each item As Int32 In lineIndexes
            index1 = item
            If (index1 < 0 OrElse index1 > lastSegmentIndex) Then
                Return
            End If
            swapName = Form1.storage(index1, 0)
            If (String.IsNullOrEmpty(swapName)) Then
                swapName = Form1.SwapFileName(index1)
            End If
            If (File.Exists(swapName)) Then
                File.Delete(swapName)
            End If
            Form1.storage(index1, 4) = "1"
            WriteCharDataToSwapFile(swapName, index1)
        Next
    End Sub
    ''' <summary>
    ''' Writes the part of the box text that belongs to segment textIndex. With two segments loaded,
    ''' the first gets the first GetPrevLineCount(first) characters and the second the rest;
    ''' otherwise it gets the whole text. Backslashes and line feeds are escaped, and the writer
    ''' emits a byte order mark in UTF-8 or UTF-16 to match the file.
    ''' </summary>
    Private Sub WriteCharDataToSwapFile(ByVal swapFile As String, ByVal textIndex As Int32)
        Dim editComment As String = "<!--Edited With TalteNex (this appears in Trial Version only)-->"
        Dim sw As StreamWriter = Nothing
        Dim WriteData As String = String.Empty
        Dim postIndex As Int32 = (txtError.TextLength \ 2)

        If (lineIndexes.Count = 2) Then
            ' Capped at the text length so Substring cannot run past the end when the box text is
            ' shorter than the estimate.
            postIndex = Math.Min(GetPrevLineCount(lineIndexes(0)), txtError.TextLength)
            If (textIndex = lineIndexes(0)) Then
                WriteData = txtError.Text.Substring(0, postIndex)
            Else
                WriteData = txtError.Text.Substring(postIndex)
            End If
        Else
            WriteData = txtError.Text
        End If
        ' Line feeds are stored as the two characters \N, and a backslash as \B.
        ' ReadTextFromSwapFile reverses this.
        WriteData = WriteData.Replace("\", "\B").Replace(vbLf, "\N")
        ' Append mode; WriteDirtyLinesToSwapFiles deletes any old file first, so each write starts
        ' a new file.
        Try
            If (Form1.enc.BodyName = "utf-8") Then
                sw = New StreamWriter(swapFile, True, New UTF8Encoding(True))
            ElseIf (Form1.enc.BodyName = "utf-16" OrElse Form1.enc.BodyName.ToUpper().StartsWith("UNICODE")) Then
                sw = New StreamWriter(swapFile, True, New UnicodeEncoding(False, True))
            Else
                sw = New StreamWriter(swapFile, True, Form1.enc)
            End If
            Using sw
                ' For segment 0, when Form1.IsRegistered is False and the marker text is absent,
                ' the fixed comment in editComment is added. It goes before the text, or right
                ' after the closing ?> when the text opens with an XML declaration, so the
                ' declaration stays first.
                If (textIndex = 0) AndAlso Not (Form1.IsRegistered) AndAlso Not (WriteData.ToLower().Contains("edited with taltenex")) Then
                    If Not (WriteData.StartsWith("<?xml")) Then
                        sw.Write(editComment)
                    Else
                        WriteData = WriteData.Insert(WriteData.IndexOf("?>") + 2, editComment)
                    End If
                End If
                sw.Write(WriteData)
                sw.Close()
                ' Clears TextIsDirty after each write; WriteDirtyLinesToSwapFiles still writes the
                ' remaining loaded segments because it loops over lineIndexes.
                TextIsDirty = False
            End Using
        Catch ioex As System.IO.IOException
            Throw ioex
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every file in Form1.tempFolder. It runs at load, before the segment table is built,
    ''' and on cancel when nothing was saved. Any failure is rethrown as a general Exception
    ''' carrying the original message.
    ''' </summary>
    Public Sub DeleteTempFiles()
        Try
            Dim directory As New DirectoryInfo(Form1.tempFolder)
            For Each file As FileInfo In directory.GetFiles
                file.Delete()
            Next file
        Catch ioexc As System.IO.IOException
            Throw New Exception("Appliation data folder not found or access denied." + Environment.NewLine + ioexc.Message)
        Catch exc As Exception
            Throw New Exception("Appliation data folder not found or access denied." + Environment.NewLine + exc.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Escapes rawText for a swap file by turning each line feed into \R\N or \N, scanning
    ''' searchValue alongside. Each line feed in rawText takes the next CR LF in searchValue, if one
    ''' remains, and becomes \R\N; once none remain, every line feed becomes \N. For example,
    ''' searchValue "x" CR LF "y" with rawText "x" LF "y" LF "z" gives x\R\Ny\Nz. Other characters
    ''' are copied unchanged.
    ''' </summary>
    Private Function ParseTextBeforeSave(ByVal rawText As String) As String
        Dim whiteSpaceCharArray As Char() = searchValue.ToCharArray()
        Dim rawTextCharArray As Char() = rawText.ToCharArray()
        Dim sbFixedText As New StringBuilder()
        Dim i As Int32 = 0
        Dim returnCount As Integer = 0
        Dim rawTextLen As Int32 = rawTextCharArray.Length
        For i = 0 To rawTextLen - 1
            If (rawTextCharArray(i) = Chr(10)) Then 'single linefeed only
                If returnCount <> -1 Then
                    returnCount = GetNextNodePosition(returnCount, whiteSpaceCharArray)
                End If
                If (returnCount > 0) Then
                    sbFixedText.Append("\R\N")
                    returnCount += 1
                Else
                    sbFixedText.Append("\N")
                End If
            Else
                sbFixedText.Append(Mid(rawText, i + 1, 1))
            End If
        Next i
        Return sbFixedText.ToString()
    End Function
    ''' <summary>
    ''' Returns the index of the first line feed at or after pos that directly follows a carriage
    ''' return, or -1 when there is none; a line feed at index 0 is never matched.
    ''' </summary>
    Private Function GetNextNodePosition(ByVal pos As Int32, ByRef searchArray As Char()) As Int32
        Dim firstNodeCharPosition As Int32 = 0
        Dim length As Int32 = searchArray.Length
        Try
            firstNodeCharPosition = pos
            While firstNodeCharPosition < length
                If (searchArray(firstNodeCharPosition) = Chr(10)) AndAlso (firstNodeCharPosition > 0) AndAlso (searchArray(firstNodeCharPosition - 1) = Chr(13)) Then
                    Return firstNodeCharPosition
                End If
                firstNodeCharPosition += 1
            End While
        Catch iex As System.IndexOutOfRangeException
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Load handler. It wires the box events, fills the labels, and estimates line height,
    ''' character width and visible lines, falling back to fixed values when a measure is 0 or less.
    ''' It then sizes the segments and the scroll bar, clears temp files, builds the segment table
    ''' and shows the start location; DeclareSegmentArray needs the sizes set here, and
    ''' LoadTextAndBytePositionIndex needs the table. Any exception there aborts and closes the
    ''' form.
    ''' </summary>
    Private Sub OnLoadXmlErrorView(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Text = "TalteNex Text Editor"
        ' The box's own scroll bars are turned off; vScrollBar1 represents the whole file instead.
        txtError.ScrollBars = RichTextBoxScrollBars.None
        chkWordWrap.Checked = False
        AddHandler txtError.KeyUp, AddressOf ReadKeyValue
        AddHandler txtError.TextChanged, AddressOf ItemTextChanged
        AddHandler txtError.MouseWheel, AddressOf txtError_MouseWheel
        AddHandler txtError.MouseClick, AddressOf txtError_MouseClick
        Me.CenterToParent()
        lblFileName.Text = New FileInfo(Form1.xmlfile).Name & "  " & String.Format("{0:N0}", (New FileInfo(Form1.xmlfile).Length)) & " bytes"
        lblEncoding.Text = Form1.enc.BodyName

        ' Line height in pixels: GetHeight truncated, times the integer ratio of Font.Height to
        ' the point size, plus 2. With GetHeight 14, Font.Height 15 and 9 points, 14 * (15 \ 9) +
        ' 2 = 16.
        lineLengthAtTop = CInt(Fix(txtError.Font.GetHeight())) * (txtError.Font.Height \ CInt(Fix(txtError.Font.SizeInPoints))) + 2
        If lineLengthAtTop <= 0 Then lineLengthAtTop = 15
        lineFirstCharCount = GetLineHeightEstimate()
        If lineFirstCharCount <= 0 Then lineFirstCharCount = 7
        lineLastCharCount = txtError.Height \ lineLengthAtTop
        If lineLastCharCount <= 0 Then lineLastCharCount = 27
        ' Characters per line: a 640-pixel box with 7-pixel spaces gives 91.
        modFactor = txtError.Width \ lineFirstCharCount
        If modFactor <= 0 Then modFactor = 64
        ' Segments are 200000 bytes, and the last one absorbs the remainder. A 650000-byte file
        ' gives lastSegmentIndex 650000 \ 200000 - 1 = 2, so segment 2 runs from 400002 to the
        ' end. A 300000-byte file gives 0, one segment covering the whole file. A file of 200000
        ' bytes or less also gets a single segment, with segmentMinSize equal to its length.
        segmentMinSize = 200000L
        If (segmentMinSize >= fileLength) Then
            segmentMinSize = fileLength
            lastSegmentIndex = 0
        Else
            lastSegmentIndex = CInt((fileLength \ segmentMinSize)) - 1
        End If
        ' Published for GetStorageLineNumberFromBytePosition and HandleSearch, which bound their
        ' segment lookups by it.
        Form1.segmentCount = lastSegmentIndex
        miscBinaryIndices = New Int64(lastSegmentIndex - 1, 1) {}
        vScrollBar1.Minimum = 1
        ' A scroll bar value is an Int32, so larger files are capped, and CalculateScrollProgress
        ' scales positions by ratio.
        If (fileLength > 2147483647L) Then
            vScrollBar1.Maximum = Int32.MaxValue
        Else
            vScrollBar1.Maximum = CInt(fileLength)
        End If
        vScrollBar1.LargeChange = lineLastCharCount
        vScrollBar1.SmallChange = 1
        ' The form does not see keys first; ReadKeyValue receives them from the box's KeyUp event.
        Me.KeyPreview = False
        lineIndexes = New List(Of Int32)()
        Try
            DeleteTempFiles()
            DeclareSegmentArray()
            LoadTextAndBytePositionIndex()
        Catch ex As Exception
            MessageBox.Show("A problem occurred: " + Environment.NewLine + ex.Message)
            Me.DialogResult = DialogResult.Abort
            Me.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Updates the position label after a click moves the caret.
    ''' </summary>
    Private Sub txtError_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        ShowFilePosition()
    End Sub
    ''' <summary>
    ''' Moves the caret three lines per wheel notch (a delta of 120) within the loaded text, clamped
    ''' to the first and last lines. Nothing happens at the end of the final segment or at the top
    ''' of segment 0.
    ''' </summary>
    Private Sub txtError_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim index As Int32 = 0
        If (e.Delta <= -120) Then
            If (ReachedLastTextLine()) Then
                Exit Sub
            End If
            index = txtError.GetLineFromCharIndex(txtError.SelectionStart)
            index = index + 3
            If (index >= txtError.Lines.Length) Then
                index = txtError.Lines.Length - 1
            End If
            txtError.SelectionStart = txtError.GetFirstCharIndexFromLine(index)
        ElseIf (e.Delta >= 120) Then
            If (lineIndexes(0) = 0) AndAlso (GetBeginContainerAtDocChar()) Then
                Exit Sub
            End If
            index = txtError.GetLineFromCharIndex(txtError.SelectionStart)
            index = index - 3
            If (index < 0) Then
                index = 0
            End If
            txtError.SelectionStart = txtError.GetFirstCharIndexFromLine(index)
        End If

    End Sub
    ''' <summary>
    ''' FormClosing handler. With unsaved changes, only a Yes answer to "close without saving?" lets
    ''' the form close; No and Cancel keep it open. The stream is then closed; closing a FileStream
    ''' that the save or cancel handler already closed does nothing more.
    ''' </summary>
    Private Sub OnSaveAndExit(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        If (FileIsDirty) Then
            Dim retval As DialogResult = DialogResult.None
            retval = MessageBox.Show("Changes were made; close without saving?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
            If (retval = DialogResult.No) OrElse (retval = DialogResult.Cancel) Then
                e.Cancel = True
                Exit Sub
            End If
        End If
        fs.Close()
        fs.Dispose()
    End Sub
    ''' <summary>
    ''' Runs on KeyUp, after the box has already moved the caret, and loads neighbouring segments
    ''' when the caret reaches the edge of the loaded text.
    ''' </summary>
    Private Sub ReadKeyValue(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If (e.KeyCode = Keys.Next) OrElse (e.KeyCode = Keys.Down) Then
            ' At the end of the final segment, the scroll bar is pinned to its maximum.
            If (ReachedLastTextLine()) Then
                vScrollBar1.Value = vScrollBar1.Maximum
                Exit Sub
            End If
            ' At the bottom edge, with more segments after it, loads the next pair. With two
            ' segments shown it steps to the second one, so the new pair is that segment and the
            ' one after it.
            If (GetStartContainerAtDocChar(e.KeyCode)) AndAlso (currentSegment < lastSegmentIndex) Then
                e.Handled = True
                If (e.KeyCode = Keys.Down) Then
                    unformatLine = True
                End If
                If (lineIndexes.Count = 2) Then
                    currentSegment = lineIndexes(1)
                End If
                LoadLines(currentSegment, currentSegment + 1, 0)
            End If
            CalculateScrollProgress()
            txtError.SelectionLength = 0
            ShowFilePosition()
        ElseIf (e.KeyCode = Keys.Prior) OrElse (e.KeyCode = Keys.Up) Then
            ' Mirror of the downward case: the pair becomes the first loaded segment's predecessor
            ' and that segment, loaded with checkNext 1.
            If (currentSegment > 0) AndAlso (GetStartContainerAtDocEndChar(e.KeyCode)) Then
                e.Handled = True
                If (e.KeyCode = Keys.Up) Then
                    unformatLine = True
                End If
                If (lineIndexes.Count = 2) Then
                    currentSegment = lineIndexes(0)
                End If
                LoadLines(currentSegment, currentSegment - 1, 1)
            End If
            CalculateScrollProgress()
            txtError.SelectionLength = 0
            ShowFilePosition()
        ElseIf (e.KeyCode = Keys.[End]) AndAlso (e.Modifiers = Keys.Control) Then
            e.Handled = True
            If (lastSegmentIndex > 0) AndAlso (currentSegment <> lastSegmentIndex) Then
                Me.Cursor = Cursors.WaitCursor
                Me.UseWaitCursor = True
                If (TextIsDirty) Then
                    WriteDirtyLinesToSwapFiles()
                    TextIsDirty = False
                End If
                lineIndexes.Clear()
                currentSegment = lastSegmentIndex
                LoadLines(currentSegment, lastSegmentIndex, 0)
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
            End If
            vScrollBar1.Value = vScrollBar1.Maximum
            txtError.SelectionStart = txtError.TextLength
            Form1.textSearchPosition = fileLength
            ShowFilePosition()
        ElseIf (e.KeyCode = Keys.Home) AndAlso (e.Modifiers = Keys.Control) Then
            e.Handled = True
            If (currentSegment > 0) Then
                Me.Cursor = Cursors.WaitCursor
                If (TextIsDirty) Then
                    WriteDirtyLinesToSwapFiles()
                    TextIsDirty = False
                End If
                lineIndexes.Clear()
                currentSegment = 0
                LoadLines(currentSegment, 0, 0)
                Me.Cursor = Cursors.Default
                Me.UseWaitCursor = False
            End If
            vScrollBar1.Value = vScrollBar1.Minimum
            txtError.SelectionStart = 0
            Form1.textSearchPosition = 0L
            txtError.SelectionLength = 0
            IsInitialSearch = True
            searchIndex = 0
            ShowFilePosition()
        ElseIf (e.KeyCode = Keys.F3) Then
            HandleSearch_Click()
            ShowFilePosition()
        ElseIf (e.KeyCode = Keys.Q) AndAlso (e.Modifiers = Keys.Control) Then
            txtError.SelectionStart = txtError.TextLength
            txtError.ScrollToCaret()
            ShowFilePosition()
        ElseIf (e.KeyCode = Keys.Left) OrElse (e.KeyCode = Keys.Right) OrElse (e.KeyCode = Keys.Home) OrElse (e.KeyCode = Keys.[End]) Then
            ShowFilePosition()
        ElseIf (e.KeyCode = Keys.Escape) Then
            Form1.queryState = queryValues.CANCEL
        End If
    End Sub
    ''' <summary>
    ''' Jumps to a stored error location chosen by gotoLine. The first location is recomputed with
    ''' GetXmlErrorLine while its offset is still 0; the second is skipped when unknown.
    ''' </summary>
    Private Sub HandleGotoLine()
        Dim startFirstSegment As Int32 = 0
        Dim startSecondSegment As Int32 = 0
        If (gotoLine = 0) Then 'top line pos
            If (originalPositions(0) > 0L) Then
                startFirstSegment = ConvertBytePositionToCharacterPosition(originalPositions(0))
                FocusSelectedLine(startFirstSegment)
            Else
                GetXmlErrorLine()
            End If
        ElseIf (gotoLine = 1) Then
            If (originalPositions(1) > 0L) Then
                startSecondSegment = ConvertBytePositionToCharacterPosition(originalPositions(1))
                FocusSelectedLine(startSecondSegment)
            End If
        End If
        CalculateScrollProgress()
        txtError.Focus()
    End Sub
    ''' <summary>
    ''' Switches word wrap and the horizontal scroll bar. When the view is not at segment 0, it
    ''' flushes edits and reloads from the start of the file so the caret can restart at the top.
    ''' modFactor and the scroll bar's large step are then recomputed for the new layout.
    ''' </summary>
    Private Sub OnWordWrapChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If (chkWordWrap.Checked) Then
            txtError.WordWrap = True
            txtError.ScrollBars = RichTextBoxScrollBars.None
        ElseIf (Not chkWordWrap.Checked) Then
            txtError.WordWrap = False
            txtError.ScrollBars = RichTextBoxScrollBars.ForcedHorizontal
        End If
        If (currentSegment > 0) Then
            If (TextIsDirty) Then
                WriteDirtyLinesToSwapFiles()
            End If
            lineIndexes.Clear()
            LoadLines(1, 0, 1)
        End If
        txtError.SelectionStart = 0
        txtError.Focus()

        modFactor = txtError.Width \ modDelta
        ' Visible lines: the client height divided by the same line-height formula used at load.
        vScrollBar1.LargeChange = txtError.ClientSize.Height \ (CInt(Fix(txtError.Font.GetHeight())) * (txtError.Font.Height \ CInt(Fix(txtError.Font.SizeInPoints))) + 2)
        vScrollBar1.Value = vScrollBar1.Minimum
        ShowFilePosition()
    End Sub
    ''' <summary>
    ''' Drives the box from the separate scroll bar. Clicks and arrows (a changed value) page or
    ''' step through the loaded text and load the neighbouring segment at its edges. A thumb drop
    ''' that reports no change maps the thumb to a segment and loads it. After each move the thumb
    ''' is resynced from the caret.
    ''' </summary>
    Private Sub vScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs)
        Dim start As Int32
        Dim n As Int32 = 0
        Dim value As Int32 = 0
        Dim suspendLoc As Int32 = 0
        If (e.OldValue <> e.NewValue) Then
            If (e.Type = ScrollEventType.LargeDecrement) Then
                ' At the top of the view, a page-up loads the previous segment, unless the first
                ' loaded segment is segment 0 or the final one; otherwise the caret goes to the
                ' top.
                If (GetBeginContainerAtDocChar()) Then
                    If (lastSegmentIndex > 0) AndAlso (lineIndexes(0) > 0) AndAlso (lineIndexes(0) <> lastSegmentIndex) Then
                        If (lineIndexes.Count = 2) Then
                            currentSegment = lineIndexes(0)
                        End If
                        LoadLines(currentSegment, currentSegment - 1, 1)
                    Else
                        txtError.SelectionStart = 0
                    End If
                Else
                    ' Within the text, repeatedly moves the caret to the first visible character,
                    ' then sets the thumb from the caret.
                    Dim tryCount As Int32 = 0
                    txtError.SuspendLayout()
                    tryCount = lineLastCharCount - 2
                    While suspendLoc < tryCount
                        start = txtError.GetCharIndexFromPosition(New Point(txtError.Bounds.X, txtError.Bounds.Y))
                        txtError.SelectionStart = start
                        suspendLoc += 1
                    End While
                    txtError.ResumeLayout()
                    n = CalculateScrollProgress()
                    If (n > 0) Then
                        e.NewValue = n
                    End If
                    ShowFilePosition()
                End If
            ElseIf (e.Type = ScrollEventType.LargeIncrement) Then
                ' Once the caret is at or past the last visible character (IsLowMemory is False),
                ' page-down loads the next pair if a later segment exists, and otherwise goes to
                ' the end.
                If (Not IsLowMemory()) Then
                    If (lastSegmentIndex > 0) AndAlso If(lineIndexes.Count = 2, lineIndexes(1), lineIndexes(0)) < lastSegmentIndex Then
                        If (lineIndexes.Count = 2) Then
                            currentSegment = lineIndexes(1)
                        End If
                        LoadLines(currentSegment, currentSegment + 1, 0)
                    Else
                        txtError.SelectionStart = txtError.TextLength
                    End If
                Else
                    ' Otherwise pages inside the text. The caret goes one line below the bottom
                    ' edge to scroll, then to the new top-left character, unless no more than
                    ' modFactor characters remain, in which case it goes to the end.
                    value = txtError.GetCharIndexFromPosition(New Point(txtError.ClientSize.Width, txtError.ClientSize.Height + lineLengthAtTop))
                    txtError.SelectionStart = value
                    txtError.ScrollToCaret()
                    start = txtError.GetCharIndexFromPosition(New Point(0, 0))
                    If (txtError.TextLength - txtError.SelectionStart > modFactor) Then
                        txtError.SelectionStart = start
                    Else
                        txtError.SelectionStart = txtError.TextLength
                    End If
                    txtError.ScrollToCaret()

                End If
                n = CalculateScrollProgress()
                If (n > 0) Then
                    If (currentSegment = lastSegmentIndex) AndAlso (n >= txtError.TextLength) Then
                        e.NewValue = vScrollBar1.Maximum
                    Else
                        e.NewValue = n
                    End If
                End If
                ShowFilePosition()
            ElseIf (e.Type = ScrollEventType.SmallIncrement) Then
                ' A line step down at the end of the text loads the next segment; otherwise the
                ' caret moves to the last visible character.
                If (GetCharCountAfterView() = 0) AndAlso (currentSegment < lastSegmentIndex) Then
                    unformatLine = True
                    LoadLines(currentSegment, currentSegment + 1, 0)
                Else
                    value = txtError.GetCharIndexFromPosition(New Point(txtError.ClientSize.Width, txtError.ClientSize.Height))
                    txtError.SelectionStart = value
                End If
                ShowFilePosition()
            ElseIf (e.Type = ScrollEventType.SmallDecrement) Then
                ' A line step up with nothing above the view loads the previous segment; otherwise
                ' the caret moves to the first visible character.
                If (currentSegment > 0) AndAlso (GetCharIndexBeforeView(False) = 0) Then
                    unformatLine = True
                    LoadLines(currentSegment, currentSegment - 1, 1)
                Else
                    start = txtError.GetCharIndexFromPosition(New Point(txtError.Bounds.X, txtError.Bounds.Y))
                    txtError.SelectionStart = start
                End If
                ShowFilePosition()
            End If
        Else
            ' Thumb drop: unformatAllLines is on for the loads below, so segment starts are moved
            ' back to a line or tag boundary.
            If (e.Type = ScrollEventType.ThumbPosition) Then
                txtError.SelectionStart = 1
                selStartPosition = 0
                unformatAllLines = True
                ' Within one large step of the top, segment 0 is loaded alone.
                If (e.NewValue <= vScrollBar1.LargeChange - vScrollBar1.Minimum) Then
                    'at the beginning
                    If (currentSegment > 0) Then
                        Me.Cursor = Cursors.WaitCursor
                        Me.UseWaitCursor = True
                        If (TextIsDirty) Then
                            WriteDirtyLinesToSwapFiles()
                        End If

                        lineIndexes.Clear()
                        byteArray = New Byte(-1) {}
                        LoadLines(0, 0, 0)

                    End If
                    txtError.SelectionStart = 0
                    ShowFilePosition()
                ElseIf (e.NewValue >= (vScrollBar1.Maximum - vScrollBar1.LargeChange)) Then 'at the end
                    If (currentSegment < lastSegmentIndex) Then
                        Me.Cursor = Cursors.WaitCursor
                        Me.UseWaitCursor = True
                        If (TextIsDirty) Then
                            WriteDirtyLinesToSwapFiles()
                        End If

                        lineIndexes.Clear()
                        LoadLines(lastSegmentIndex, lastSegmentIndex, 0)
                    End If
                    txtError.SelectionStart = txtError.TextLength
                    ShowFilePosition()
                Else
                    Dim charPosition As Int32 = 0
                    n = e.NewValue
                    Dim dCharLen As Double = 0.0
                    ' Maps the thumb to a segment index: value / Maximum * fileLength /
                    ' (segmentMinSize + bytesPerChar). A value of 300000, with Maximum and
                    ' fileLength both 650000, gives 300000 / 200001 = 1.49, which is segment 1.
                    dCharLen = e.NewValue / vScrollBar1.Maximum * fileLength / (segmentMinSize + bytesPerChar)
                    charPosition = CInt(Fix(dCharLen))
                    If charPosition < 0 Then
                        charPosition = 0
                    ElseIf charPosition > lastSegmentIndex Then
                        charPosition = lastSegmentIndex
                    End If
                    If (charPosition <> currentSegment) Then
                        Me.Cursor = Cursors.WaitCursor
                        Me.UseWaitCursor = True
                        If (TextIsDirty) Then
                            WriteDirtyLinesToSwapFiles()
                        End If
                        ' A jump of more than one segment loads the target alone; a step of one
                        ' loads the current and target segments as a pair, forward or backward.
                        If (Math.Abs(charPosition - currentSegment) > 1) Then
                            lineIndexes.Clear()
                            LoadLines(charPosition, charPosition, 0)

                        ElseIf (charPosition > currentSegment) Then
                            LoadLines(currentSegment, charPosition, 0)

                        ElseIf (charPosition < currentSegment) Then
                            LoadLines(currentSegment, charPosition, 1)
                        End If
                    ElseIf (lastSegmentIndex < 0) AndAlso (lineIndexes.Count - 1 = lastSegmentIndex) Then
                        txtError.SelectionStart = e.NewValue
                    ElseIf (lineIndexes.Count = 1) Then
                        txtError.SelectionStart = 0
                    Else
                        txtError.SelectionStart = GetPrevLineCount(lineIndexes(0)) + 1
                    End If
                    n = CalculateScrollProgress()
                    If (n > 0) Then e.NewValue = n
                    ShowFilePosition()
                End If
            End If
            ' Reset after every no-change event, so later loads keep segment starts as they are.
            unformatAllLines = False
        End If
        ' Always restores the cursor set by any load above.
        Me.Cursor = Cursors.Default
        Me.UseWaitCursor = False
    End Sub
    ''' <summary>
    ''' Also fires when loads replace the box text; LoadLines clears TextIsDirty and restores
    ''' FileIsDirty afterwards.
    ''' </summary>
    Private Sub ItemTextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        'flags when text has been changed in any segment, for saving
        dirtyText = True
        dirtyFile = True
    End Sub

    ''' <summary>
    ''' Save button. It closes the search window, clears FileIsDirty so FormClosing does not prompt,
    ''' and writes the loaded segments to swap files when they were edited or when segment 0 is
    ''' loaded first. Otherwise segment 0 is loaded alone and written, so segment 0 has a swap file
    ''' after a save. It then closes the stream and returns DialogResult.Yes.
    ''' </summary>
    Private Sub OnSaveAndExitClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If (searchForm IsNot Nothing) Then searchForm.Close()
        formHasBeenClosed = True
        FileIsDirty = False
        If (TextIsDirty) OrElse (lineIndexes(0) = 0) Then
            WriteDirtyLinesToSwapFiles()
        End If
        If (lineIndexes(0) <> 0) Then
            lineIndexes.Clear()
            LoadLines(0, 0, 0)
            WriteDirtyLinesToSwapFiles()
        End If
        fs.Close()
        fs.Dispose()
        Me.DialogResult = Windows.Forms.DialogResult.Yes
        Me.Close()
    End Sub
    ''' <summary>
    ''' Cancel button. With unsaved changes, only Yes continues, saving through OnSaveAndExitClick;
    ''' No and Cancel return with the form still open. Without a save the result is Cancel and the
    ''' temp folder is emptied; after a save the result is Yes and the swap files stay.
    ''' </summary>
    Private Sub OnCancelAndExitClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim retVal As DialogResult = DialogResult.Abort
        If (FileIsDirty) Then
            retVal = MessageBox.Show("The text has changed in " + Form1.xmlfile + ". Save changes?", "", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If (retVal = DialogResult.Yes) Then
                OnSaveAndExitClick(Nothing, Nothing)
            Else
                Return
            End If
        End If
        If (Not formHasBeenClosed) Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            DeleteTempFiles()
        Else
            Me.DialogResult = Windows.Forms.DialogResult.Yes
        End If
        If (searchForm IsNot Nothing) Then searchForm.Close()
        fs.Close()
        fs.Dispose()
        Me.Close()
    End Sub
    ''' <summary>
    ''' Opens a modal search window unless one is already visible; OK starts the search from the
    ''' caret with searchIndex reset.
    ''' </summary>
    Private Sub OnSearchClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If (searchForm Is Nothing OrElse Not searchForm.Visible) Then
            searchForm = New SearchRTB(False)
            Dim dr As DialogResult = searchForm.ShowDialog()
            If (dr = Windows.Forms.DialogResult.OK) Then
                searchIndex = 0
                HandleSearch_Click()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows the error line window with both line numbers and, on OK, calls HandleGotoLine, which
    ''' reads gotoLine.
    ''' </summary>
    Private Sub OnErrorLinesFormClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim gotoErrorForm As XmlFixErrors = New XmlFixErrors(xmlLineNumbers)
        gotoErrorForm.ShowDialog()
        If (gotoErrorForm.DialogResult = DialogResult.OK) Then
            HandleGotoLine()
        End If
    End Sub
    ''' <summary>
    ''' Opens a topic of the compiled help file in the application folder; the new RichTextBox only
    ''' serves as the parent control that Help.ShowHelp requires.
    ''' </summary>
    Private Sub OnErrorTextHelpClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Help.ShowHelp(New RichTextBox(), Application.StartupPath() + "\taltenex.chm", HelpNavigator.Topic, "texteditor.htm")
    End Sub
    ''' <summary>
    ''' Asks for a byte offset, read back from Form1.inputBoxValue, and selects 10 characters from
    ''' the matching box position. A blank entry or a number outside 0 to fileLength does nothing;
    ''' text that is not a number leaves the offset at 0.
    ''' </summary>
    Private Sub OnGotoNumberedStartByte(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim newFilePos As Int64 = 0L
        Dim theMsg As String = "Go to file byte offset:"
        Dim ib As New InBox(theMsg, "", "", Me.Left + LF, Me.Top + LF)
        ib.ShowDialog()
        Dim strPosition As String = Form1.inputBoxValue
        If (String.IsNullOrEmpty(strPosition.Trim())) Then
            Exit Sub
        End If
        If (Int64.TryParse(strPosition, newFilePos)) Then
            If (newFilePos < 0L) OrElse (newFilePos > fileLength) Then
                Exit Sub
            End If
        End If
        Dim start As Int32 = ConvertBytePositionToCharacterPosition(newFilePos)
        txtError.SelectionStart = start
        txtError.SelectionLength = LF
        ShowFilePosition()
    End Sub
    ''' <summary>
    ''' Shows the text at a byte offset found by the file search and returns the character index of
    ''' the next match of searchText there, or -1. The offset's segment is loaded alone when it is
    ''' not current, and -1 is returned if that load brings in nothing. A miss in the loaded text
    ''' tries up to two following segments from their start. searchIndex is left one past the match
    ''' so the next call continues after it.
    ''' </summary>
    Public Function HandleSearch(ByVal filePosition As Int64) As Int32
        Dim pos As Int32 = -1
        Dim loaded As Int32 = 0
        Dim sSegment As Int32 = 0
        sSegment = GetStorageLineNumberFromBytePosition(filePosition)
        If (sSegment <> currentSegment) AndAlso (sSegment <= Form1.segmentCount) Then
            Me.Cursor = Cursors.WaitCursor
            If (TextIsDirty) Then
                WriteDirtyLinesToSwapFiles()
            End If
            lineIndexes.Clear()
            loaded = LoadLines(sSegment, sSegment, 0)
            Me.Cursor = Cursors.Default
            If (loaded > 0) Then
                currentSegment = sSegment
                searchIndex = 0
            Else
                Return -1
            End If
        End If

        ' Case sensitivity here comes from the search window, so searchForm must exist.
        Dim flagSearch As RichTextBoxFinds = If(searchForm.caseSensitive, RichTextBoxFinds.MatchCase, RichTextBoxFinds.None)
        pos = txtError.Find(searchText, searchIndex, flagSearch)
        Dim i As Int32 = 0
        ' i limits the lookahead to two further segments.
        While (pos = -1) AndAlso (i <= 1)
            'reached the end of text in this segment, check next segment
            If (currentSegment = lastSegmentIndex) Then
                Exit While
            End If
            lineIndexes.Clear()
            currentSegment += 1
            loaded = LoadLines(currentSegment, currentSegment, 0)
            If (loaded <= 0) Then
                Exit While
            End If
            pos = txtError.Find(searchText, 0, flagSearch)
            searchIndex = 0
            i += 1
        End While
        searchIndex = pos + 1
        If (searchIndex < 0) Then
            searchIndex = 0
        End If
        CalculateScrollProgress()
        Return pos
    End Function
    ''' <summary>
    ''' Search entry point for the search window and F3. It converts the caret to a byte offset: the
    ''' first loaded segment's start plus the UTF-8 byte count of the text before the caret, or the
    ''' caret index in other encodings (e.g. 200001 + 3 for "aé" before the caret). It stores that
    ''' in Form1.textSearchPosition before calling Form1.SearchBytes. A positive result is shown
    ''' through HandleSearch and highlighted in light blue; 0 or less shows the cancel message when
    ''' Escape was pressed.
    ''' </summary>
    Private Sub HandleSearch_Click()
        Me.Cursor = Cursors.WaitCursor
        Dim pos As Int32 = 0
        Dim lineStart As Int64 = Convert.ToInt64(Form1.storage(lineIndexes(0), 1))
        If (Form1.enc.EncodingName = Encoding.UTF8.EncodingName) Then
            Form1.textSearchPosition = lineStart + Encoding.UTF8.GetByteCount(txtError.Text.Substring(0, txtError.SelectionStart).ToCharArray())
        Else
            Form1.textSearchPosition = lineStart + txtError.SelectionStart
        End If
        searchIndex = txtError.SelectionStart
        Me.UseWaitCursor = True
        searchBytePos = Form1.SearchBytes(searchText, IsInitialSearch, caseSensitive)
        Me.Cursor = Cursors.Default
        Me.UseWaitCursor = False
        IsInitialSearch = False
        If (searchBytePos <= 0L) Then
            If (Form1.queryState = queryValues.CANCEL) Then
                lblFilePosition.Text = "Search cancelled"
                Return
            End If
        Else
            lblStatus.Text = searchBytePos.ToString()
            pos = HandleSearch(searchBytePos)
            If (pos < 0) Then
                MessageBox.Show("End of file reached ")
                Return
            End If
            txtError.[Select](pos, searchText.Length)
            txtError.SelectionBackColor = Color.LightBlue
            ' Moves the caret past the match so the next F3 continues after it.
            txtError.SelectionStart += searchText.Length
            txtError.SelectionLength = 0
            ShowFilePosition()
            txtError.Focus()
        End If

    End Sub
End Class
