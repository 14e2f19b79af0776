' Declares the state of the main Windows Forms window: menu items, tool-strip buttons, split
' containers, scroll bars, text boxes, a grid and status-bar labels. It also holds instance flags
' and counters for loading, scrolling, timing and XML reading, plus a few Shared fields that hold
' process-wide values. The only executable code is the Dispose override, which frees the component
' container and then defers to the base form. Instance fields start at their language defaults
' (False, 0 or Nothing) until other members of the class assign them, so code reading them early
' must allow for those values. The Shared fields have a single copy, so a value stored through one
' window is seen by every window.
Imports System.Xml
Imports System.Text
Imports System.collections
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Threading
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Management
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.AccessControl
Imports System.Convert
Imports System.Xml.XPath

Partial Public Class Form1 : Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A Private Const, so its value is fixed when the class is built and can be read only from
    ''' inside Form1.
    ''' </summary>
    Private Const VERSION As String = "03."
    ''' <summary>
    ''' tagMARK (2) and tagHOLD (1) have different values, so a comparison against one of them
    ''' cannot match the other; that stays true only while the two numbers differ.
    ''' </summary>
    Private Const tagMARK As Integer = 2
    Private Const tagHOLD As Integer = 1
    ''' <summary>
    ''' The STEP_n constants form eleven consecutive integers, with each STEP_n equal to n, from
    ''' STEP_0 = 0 to STEP_10 = 10, so STEP_n + 1 equals the next constant for every n below 10.
    ''' </summary>
    Private Const STEP_0 As Integer = 0
    Private Const STEP_1 As Integer = 1
    Private Const STEP_2 As Integer = 2
    Private Const STEP_3 As Integer = 3
    Private Const STEP_4 As Integer = 4
    Private Const STEP_5 As Integer = 5
    Private Const STEP_6 As Integer = 6
    Private Const STEP_7 As Integer = 7
    Private Const STEP_8 As Integer = 8
    Private Const STEP_9 As Integer = 9
    Private Const STEP_10 As Integer = 10

    ''' <summary>
    ''' Dispose releases this container only when it is not Nothing, so it may legally stay
    ''' unassigned.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Every control field below is a reference that stays Nothing until assigned, so using one
    ''' before setup throws NullReferenceException.
    ''' </summary>
    Private MenuStrip1 As System.Windows.Forms.MenuStrip
    Private mnuFile As System.Windows.Forms.ToolStripMenuItem
    Private mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Private mnuView As System.Windows.Forms.ToolStripMenuItem
    Private mnuXpath As System.Windows.Forms.ToolStripMenuItem
    Private mnuTools As System.Windows.Forms.ToolStripMenuItem
    Private mnuWindow As System.Windows.Forms.ToolStripMenuItem
    Private mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Private mnuExit As System.Windows.Forms.ToolStripMenuItem
    Private mnuOrientation As System.Windows.Forms.ToolStripMenuItem
    Private mnuUndo As System.Windows.Forms.ToolStripMenuItem
    Private mnuSaveFile As System.Windows.Forms.ToolStripMenuItem
    Private mnuSaveFileAs As System.Windows.Forms.ToolStripMenuItem
    Private mnuPrintPreview As System.Windows.Forms.ToolStripMenuItem
    Private mnuCut As System.Windows.Forms.ToolStripMenuItem
    Private mnuCopy As System.Windows.Forms.ToolStripMenuItem
    Private mnuPaste As System.Windows.Forms.ToolStripMenuItem
    Private mnuAllCommands As System.Windows.Forms.ToolStripMenuItem
    Private mnuSaveResults As System.Windows.Forms.ToolStripMenuItem
    Private mnuCloseResults As System.Windows.Forms.ToolStripMenuItem
    Private mnuOverview As System.Windows.Forms.ToolStripMenuItem
    Private mnuCloseFile As System.Windows.Forms.ToolStripMenuItem
    Private mnuPrint As System.Windows.Forms.ToolStripMenuItem
    Private mnuOpenFile As System.Windows.Forms.ToolStripMenuItem
    Private mnuOpenPrefs As System.Windows.Forms.ToolStripMenuItem
    Private mnuSavePrefs As System.Windows.Forms.ToolStripMenuItem
    Private mnuRedo As System.Windows.Forms.ToolStripMenuItem
    Private mnuPageSetup As System.Windows.Forms.ToolStripMenuItem
    Private SpellCheckTools As System.Windows.Forms.ToolStripMenuItem
    Private MnuHighlightLastError As System.Windows.Forms.ToolStripMenuItem
    Private MnuSepHyphensPR As System.Windows.Forms.ToolStripMenuItem

    Private SplitContainer1 As System.Windows.Forms.SplitContainer
    Private SplitContainer2 As System.Windows.Forms.SplitContainer
    Private XpathCombo As System.Windows.Forms.ComboBox
    Private tstButtonXpathEval As System.Windows.Forms.ToolStripButton
    Private tstButtonXpathCache As System.Windows.Forms.ToolStripButton
    Private Separator2 As System.Windows.Forms.ToolStripSeparator
    Private tstButtonTieGroup As System.Windows.Forms.ToolStripButton
    Private tstButtonUntieAll As System.Windows.Forms.ToolStripButton
    Private tstButtonTieSelfAll As System.Windows.Forms.ToolStripButton
    Private Separator3 As System.Windows.Forms.ToolStripSeparator
    Private tstButtonParentRoot As System.Windows.Forms.ToolStripButton
    Private tstButtonHoldUnHold As System.Windows.Forms.ToolStripButton
    Private tstButtonFlowControl As System.Windows.Forms.ToolStripButton
    Private tstButtonNodeType As System.Windows.Forms.ToolStripButton
    Private Separator4 As System.Windows.Forms.ToolStripSeparator
    Private MnuSepParens1 As System.Windows.Forms.ToolStripMenuItem
    Private MnuSepParens2 As System.Windows.Forms.ToolStripMenuItem
    Private MnuSepTranslateCase As System.Windows.Forms.ToolStripMenuItem
    Private SplitContainer4 As System.Windows.Forms.SplitContainer
    Private OutputPanel As System.Windows.Forms.Panel
    Private OutputWindow As System.Windows.Forms.TextBox
    Private MnuSepHentities As System.Windows.Forms.ToolStripMenuItem
    Private outputLabel As System.Windows.Forms.Label
    Private mnuIE As System.Windows.Forms.ToolStripMenuItem
    Private mnuNetscape As System.Windows.Forms.ToolStripMenuItem
    Private mnuFirefox As System.Windows.Forms.ToolStripMenuItem
    Private MnuSepQuotes As System.Windows.Forms.ToolStripMenuItem
    Private MnuSepTrailingWhitespace As System.Windows.Forms.ToolStripMenuItem
    Private MnuSepSimple As System.Windows.Forms.ToolStripMenuItem
    Private MnuChangeHTMLtoEncoding As System.Windows.Forms.ToolStripMenuItem
    Private HexWindow As System.Windows.Forms.SplitContainer
    Private HexScrollBar As System.Windows.Forms.VScrollBar
    Private tstButtonFirstChild As System.Windows.Forms.ToolStripButton
    Private tstButtonNextSibling As System.Windows.Forms.ToolStripButton
    Private HexViewTools As System.Windows.Forms.ToolStripMenuItem
    Private KeepTimeStamp As System.Windows.Forms.ToolStripMenuItem
    Private mnuTextNodesOfElements As System.Windows.Forms.ToolStripMenuItem
    Private Separator7 As System.Windows.Forms.ToolStripSeparator
    Private tstButtonTextNodeSize As System.Windows.Forms.ToolStripButton
    Private mnuKeyPreview As System.Windows.Forms.ToolStripMenuItem
    Private tstButtonDocTypeInit As System.Windows.Forms.ToolStripButton
    Private mnuKeyPreviewKeys As System.Windows.Forms.ToolStripMenuItem
    Private Separator8 As System.Windows.Forms.ToolStripSeparator
    Private DataTreeSplit As System.Windows.Forms.SplitContainer

    Private columnItemDesc As System.Windows.Forms.DataGridViewTextBoxColumn

    Private lblCharCount As System.Windows.Forms.ToolStripStatusLabel
    Private lblSelStart As System.Windows.Forms.ToolStripStatusLabel
    Private lblSelLine As System.Windows.Forms.ToolStripStatusLabel
    Private lblErrors As System.Windows.Forms.ToolStripStatusLabel
    Private lblCurrentDir As System.Windows.Forms.ToolStripStatusLabel
    Private lblNormalized As System.Windows.Forms.ToolStripStatusLabel
    Private pgbar As System.Windows.Forms.ToolStripProgressBar
    Private ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Private lblLoadTime As System.Windows.Forms.ToolStripStatusLabel
    Private ShapedText As System.Windows.Forms.RichTextBox
    Private FileMenu As System.Windows.Forms.ToolStripMenuItem
    Private toolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem

    Private TreeControlSplit As System.Windows.Forms.SplitContainer
    Private DataTree As TreeViewEx
    Private TopScrollbar As System.Windows.Forms.HScrollBar
    Private FindXpathTarget As System.Windows.Forms.ToolStripMenuItem
    Private OpenCurrent As System.Windows.Forms.ToolStripMenuItem
    Private OpenNext As System.Windows.Forms.ToolStripMenuItem
    Private ClearReadOnly As System.Windows.Forms.ToolStripMenuItem
    Private InternetToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private mnuMaxWindow As System.Windows.Forms.ToolStripMenuItem
    Private mnuMinWindow As System.Windows.Forms.ToolStripMenuItem
    Private PreviewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private CodeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private PlaceHolder As System.Windows.Forms.ToolStrip
    Private OutlookContacts As System.Windows.Forms.ToolStripMenuItem
    Private OutlookAPIExport As System.Windows.Forms.ToolStripMenuItem
    Private OutlookAPIImport As System.Windows.Forms.ToolStripMenuItem
    Private KeyMacros As System.Windows.Forms.ToolStripMenuItem
    Private OverviewToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Declared Friend rather than Private, so any code in the same assembly can reach this grid
    ''' directly.
    ''' </summary>
    Friend errorGrid As System.Windows.Forms.DataGridView
    Private CopyResults As System.Windows.Forms.ToolStripMenuItem
    Private ToolTip1 As System.Windows.Forms.ToolTip
    Private TopToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private mnuBottomSplit As System.Windows.Forms.ToolStripMenuItem
    Private mnuRightSplit As System.Windows.Forms.ToolStripMenuItem
    Private KeyMnuStop As System.Windows.Forms.ToolStripMenuItem
    Private KeyHome3 As System.Windows.Forms.ToolStripMenuItem
    Private KeyHome2 As System.Windows.Forms.ToolStripMenuItem
    Private KeyHome1 As System.Windows.Forms.ToolStripMenuItem
    Private KeyMnu31 As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Public, so code in other assemblies can reach the status strip as well.
    ''' </summary>
    Public statusStrip1 As System.Windows.Forms.StatusStrip
    Private DevNotes As System.Windows.Forms.ToolStripMenuItem
    Private ReOpen As System.Windows.Forms.ToolStripButton

    ' Manage Delegate/Callback/Thread sub
    Private loadDelegate As IndexFileDelegate
    ''' <summary>
    ''' Stays Nothing until a value is stored, so it cannot be queried for IsCompleted or a wait
    ''' handle before then.
    ''' </summary>
    Private loadAsyncResult As System.IAsyncResult

    ' Stop Watch
    Private startTicks As Long
    Private perfTimer As perfCounter
    Private parsedDate As DateTimeRoutines.ParsedDateTime

    Private isLoading As Boolean
    Private lineIndex As Integer
    Private columnIndex As Integer
    Private charIndex As Integer
    ''' <summary>
    ''' A Date field defaults to DateTime.MinValue, so an elapsed time measured from it before
    ''' assignment would be enormous.
    ''' </summary>
    Private loadStartTime As Date
    Private isDirty As Boolean
    Private watchedBox As System.Windows.Forms.RichTextBox
    ''' <summary>
    ''' All three scroll values start at zero until assigned.
    ''' </summary>
    Private scrollPos As Integer
    Private scrollMax As Integer
    Private scrollStep As Integer
    Private inLoad As Boolean

#Region " Windows Form Designer generated code "


    Private ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Private OpenAllTrees As System.Windows.Forms.ToolStripMenuItem
    Private OpenSelectedTree As System.Windows.Forms.ToolStripMenuItem
    Private CloseAllTrees As System.Windows.Forms.ToolStripMenuItem
    Private OpenAllTreesinFolder As System.Windows.Forms.ToolStripMenuItem
    Private ContextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    ''' <summary>
    ''' False by default, and stays so until code in the class sets it.
    ''' </summary>
    Private formInitialized As Boolean

    ''' <summary>
    ''' Follows the standard dispose pattern: disposing is True on an explicit Dispose call and
    ''' False when the finalizer runs, when other managed objects must be left alone.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' AndAlso short-circuits, so components is never touched when disposing is False or when
        ' the container was never created.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs in every case, so the base Form still releases its window handle and child controls
        ' even when components was Nothing.
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region " Declarations "


#Region " Constants "

    ''' <summary>
    ''' Dim at class level declares a Private field, so these Dim fields have the same access as the
    ''' Private fields beside them.
    ''' </summary>
    Dim ownerForm As System.Windows.Forms.Form
    Dim debugFlag1 As Boolean
    Private debugFlag2 As Boolean
    Dim debugFlag3 As Boolean
    Dim debugFlag4 As Boolean
    Dim debugFlag5 As Boolean

    Private endOfText As Boolean
    Private retryRead As Boolean

    Private textNodesLimited As Boolean
    Private replacedTextNodes As Integer

    Private encodingProtection As Boolean

    ''' <summary>
    ''' Both integers start at zero until assigned.
    ''' </summary>
    Private encodingLevel As Integer
    Private encodingMode As Integer

    ''' <summary>
    ''' XmlTextReader is forward-only: each Read moves past the current node for good, so reading
    ''' the document again needs a new reader.
    ''' </summary>
    Private treeReader As XmlTextReader

    Private treeReaderOpen As Boolean

    Private treeBuilding As Boolean
    Private allowTreePaint As Boolean

    Private pathMaxLength As Integer

    Private activeTree As TreeViewEx
    Private openValidator As ValidateOpen
    Private activeTextBox As System.Windows.Forms.RichTextBox
    Private currentTreeNode As TalteNexTreeNode
    Private historyList As System.Windows.Forms.ListBox
    ''' <summary>
    ''' History and match positions start at zero, and matchCount is zero until set.
    ''' </summary>
    Private historyIndex As Integer
    Private matchIndex As Integer
    Private matchCount As Integer
    Private indexDlg As IndexDialog

#End Region


#Region " NON-GLOBAL Variables "

    ''' <summary>
    ''' The NameSpaceURIs list is used to store NameSpaceURIs of elements
    ''' </summary>
    Friend Shared NameSpaceURIs As List(Of String)

#End Region

#Region " GLOBAL Variables "

    ''' <summary>
    ''' Friend Shared gives one copy per process that any code in the assembly can reach without a
    ''' Form1 instance. It stays Nothing until an exception is stored.
    ''' </summary>
    Friend Shared fatalXmlException As XmlException
    ''' <summary>
    ''' Shared, so one Encoding value serves every Form1 instance; it is Nothing until assigned.
    ''' </summary>
    Friend Shared enc As Encoding
    Friend Shared sourceRead As Boolean
    ''' <summary>
    ''' A two-dimensional String array, Nothing until allocated with both bounds; ReDim Preserve can
    ''' later change only its last dimension, so the first bound is fixed once set.
    ''' </summary>
    Friend Shared storage As String(,)
    ''' <summary>
    ''' Shared and Nothing until assigned, so it holds at most one node for the whole process.
    ''' </summary>
    Friend Shared docElemTreeNode As TalteNexTreeNode
    ''' <summary>
    ''' A Long, so the count can pass Integer.MaxValue (2,147,483,647) without overflow; e.g. adding
    ''' one to 2,147,483,647 gives 2,147,483,648 here instead of an OverflowException.
    ''' </summary>
    Friend Shared totalNodeCount As Long

#End Region

#End Region

#Region " Properties "

    ''' <summary>
    ''' Shared, so every Form1 instance refers to one ListBox; a control has only one parent at a
    ''' time, so adding it to a second container removes it from the first.
    ''' </summary>
    Friend Shared XpathItems As ListBox

#End Region
    Private xpathIndexer As XPathNoIndex
End Class
