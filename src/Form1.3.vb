' Sets up the form's limits and data folders, adjusts folder access, and carries helpers that read
' and search the node strings in topList and the tree node controls in xtv. DateFromEncoded turns
' the AppConstants text values into the expiry date, the trial day count, the size caps and the
' folder paths, which GetVersionText and ReadHistorySettings later use. Node strings hold fields
' such as "&p=" (a path number) and "&v=" (the node value), which getUniqueElemKey and
' FindNextIndex pull apart by plain string search. EnsureSegmentLoaded keeps currentSegment and
' bufferedSegments in step with the items in topList. ReadHistorySettings applies the saved
' options and falls back to InitializeMRU when there is no file or it can't be read.
#Region "Imports"

Option Explicit On
Option Strict On

Imports System
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Permissions
Imports System.Collections.Generic

Imports System.Management
Imports System.Security.Cryptography
Imports System.Environment

Imports System.Xml.Schema
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Runtime.InteropServices

#End Region

'''-------------------------------------------------------------------------------
''' <summary>
''' This partial class contains the primary XML document editing and display logic.
''' </summary>
''' '''-------------------------------------------------------------------------------
Partial Public Class Form1
   Inherits Form

#Region "Member Variables"
   'Member variables.

#Region "Globals"
   'GLOBALS
   Private rnd As New Random
   Private lastFoundIndex As Integer = -1
   Private lastFoundOffset As Integer = -1
   Private searchPathText As String = [String].Empty
   ''' <summary>
   ''' Taken once when the form is built, with the time of day cut off, so it keeps that day even if
   ''' the session runs past midnight.
   ''' </summary>
   Private sessionDate As System.DateTime = Date.Now.Date
   Private textRemovePasswordProtection As Boolean = True
   Private lastSearchText As String = [String].Empty


#Region "XML Member Variables"
   ''' <summary>
   ''' Created once with the form and never replaced here, so code that holds a reference to it sees
   ''' later changes.
   ''' </summary>
   Private searchResultCollection As New List(Of SearchResults)
   Private searchPathIndex As Integer = -1
   ''' <summary>
   ''' Starts True, so topList counts as changed before anything has been compared.
   ''' </summary>
   Private topListChanged As Boolean = True

   Private scratchList As ListBox = New ListBox
   Private topListSelectedIndexSave As String = [String].Empty
   Private maxListIndex As Integer = -1
   Private validateJustNotification As Boolean = True
   ''' <summary>
   ''' Despite the name, holds an RTF color table: an empty automatic entry, then dark red, dark
   ''' green, blue, red and light gray as colors 1 to 5, for use in RTF text built elsewhere.
   ''' </summary>
   Private xmlDeclFailMsg As String = "{\colortbl ;\red128\green0\blue0;\red0\green128\blue0;\red0\green0\blue255;\red255\green0\blue0;\red190\green190\blue190;}"
   Private maxFileLength As Integer = 200000000
   Private numXmlIdentedChars As Integer = 7
   ''' <summary>
   ''' A sorted list keyed by Long keeps its keys in ascending order, and Add throws if a key is
   ''' already present.
   ''' </summary>
   Private clonedNamespaceTable As New System.Collections.Generic.SortedList(Of Long, Long)
   Private sortRefreshRate As Integer = 1
   ''' <summary>
   ''' Time of day taken when the form is built; the date part is not kept.
   ''' </summary>
   Private lasttodtime As TimeSpan = Date.Now.TimeOfDay
   ''' <summary>
   ''' Offset into a node's text, reset to 0 whenever EnsureSegmentLoaded has to fetch a segment
   ''' again.
   ''' </summary>
   Private totalCharsBeforeNode As Integer
#End Region

#Region "Trial and history settings"
   ''' <summary>
   ''' Expiry date built from the AppConstants expiry parts by DateFromEncoded.
   ''' </summary>
   Private trialExpirationDate As Date
   ''' <summary>
   ''' Read-only recent-files entries, comma separated, as read from the history settings.
   ''' </summary>
   Private readOnlyMRUitems As String = [String].Empty
   ''' <summary>
   ''' Largest number of recent files kept; 10, the cap UpdateMRU uses, until the settings say otherwise.
   ''' </summary>
   Private mruCountMax As Integer = 10
#End Region

#End Region

   Sub New()

      ' This call is required by the designer.
      InitializeComponent()
      ' Comes after InitializeComponent, so it sees Tools_DeleteRange as the designer code has set
      ' it up.
      db = Tools_DeleteRange
   End Sub

   ''' <summary>
   ''' Every setting comes from AppConstants text: Convert.ToInt32 and Convert.ToInt64 throw on text
   ''' that isn't a number, and New Date throws on a day that doesn't exist, such as month 2 with
   ''' day 30.
   ''' </summary>
   Private Sub DateFromEncoded()
      Dim yearText As String = AppConstants.ExpiryYear
      Dim monthText As String = AppConstants.ExpiryMonth
      Dim dayText As String = AppConstants.ExpiryDay

      ' The three parts are read as year, month and day in that order; text "2", "3" and "4" for
      ' month and day and a four-digit year give the 3rd of February only if swapped, so the order
      ' of the arguments matters.
      trialExpirationDate = New Date(Convert.ToInt32(yearText), Convert.ToInt32(monthText), Convert.ToInt32(dayText))

      Dim settingText As String = AppConstants.TrialDays
      maxTrialDays = Convert.ToInt32(settingText)
      ' The count of days left starts at the full trial length.
      daysLeft = maxTrialDays

      settingText = AppConstants.MaxFileSize
      ' Int64 lets the size caps go past the Int32 limit of about 2.1 billion.
      MAXFILESIZE = Convert.ToInt64(settingText)

      settingText = AppConstants.MaxBigFileSize
      MAXBIGFILESIZE = Convert.ToInt64(settingText)

      'user app data
      LocalAppDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & AppConstants.LocalDataFolder

      'common app data
      licenseFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & AppConstants.CommonDataFolder
      ' The paths are joined with & and no separator, so each AppConstants folder or file value
      ' must start with its own path separator. tempFolder and licenseFile build on licenseFolder,
      ' so they must be set after it.
      tempFolder = licenseFolder & AppConstants.TempFolderName
      licenseFile = licenseFolder & AppConstants.LicenseFileName
   End Sub

   '''-------------------------------------------------------------------------------
   ''' <summary>
   ''' Grants Modify Permission to "Everyone" in the system on the specified folder.
   ''' </summary>
   Friend Shared Function SetFolderPermission(ByVal folder As String) As Boolean
      ' Despite its name, True means success: only a caught exception turns it False.
      Dim failed As Boolean = True

      Try
         ' WorldSid is the built-in Everyone group. Translating it gives the account name as the
         ' system knows it, so the rule works whatever language the system names the group in.
         Dim sid = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)
         Dim account = TryCast(sid.Translate(GetType(NTAccount)), NTAccount)
         Dim ntAccount As String = account.ToString()

         ' ContainerInherit with ObjectInherit and no propagation limits lets the rule reach the
         ' folder, its subfolders and its files.
         Dim rule = New FileSystemAccessRule(ntAccount, FileSystemRights.Modify, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit,
         PropagationFlags.None, AccessControlType.Allow)
         Dim sec = New DirectorySecurity()

         sec.AddAccessRule(rule)
         If Not Directory.Exists(folder) Then
            ' A new folder gets the rule as it is created; CreateDirectory also creates any
            ' missing parent folders, which then carry no such rule.
            Directory.CreateDirectory(folder, sec)
         Else
            ' An existing folder is only changed when permissionGranted finds no fitting rule.
            ' SetAccessRule drops the Allow rules Everyone already has on it and puts this one in
            ' their place.
            If Not permissionGranted(folder) Then
               Dim dirSec As DirectorySecurity = Directory.GetAccessControl(folder)
               dirSec.SetAccessRule(rule)
               Directory.SetAccessControl(folder, dirSec)
            End If
         End If
      Catch
         ' Any failure, such as lacking the right to change the ACL, lands here, and the folder
         ' may or may not exist afterwards.
         failed = False
      End Try

      Return failed
   End Function

   '''-------------------------------------------------------------------------------
   ''' <summary>
   ''' True when "Everyone" already holds Modify rights on the existing folder. Where the ACL
   ''' cannot be read at all (no ACLs on this platform), the folder is left as it is.
   ''' </summary>
   Private Shared Function permissionGranted(ByVal folder As String) As Boolean
      Try
         Dim everyone = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)
         ' Both explicit and inherited rules are read, with identities as SIDs, so they can be
         ' compared with the Everyone SID without translating names.
         Dim rules As AuthorizationRuleCollection = Directory.GetAccessControl(folder).GetAccessRules(True, True, GetType(SecurityIdentifier))
         For Each rule As FileSystemAccessRule In rules
            ' Only Allow rules are looked at, and all Modify bits must be present: FullControl
            ' holds them and passes, Read alone doesn't.
            If rule.AccessControlType = AccessControlType.Allow AndAlso everyone.Equals(rule.IdentityReference) AndAlso
               (rule.FileSystemRights And FileSystemRights.Modify) = FileSystemRights.Modify Then
               Return True
            End If
         Next
      Catch ex As PlatformNotSupportedException
         ' Returning True here means SetFolderPermission leaves the folder alone. Other errors
         ' fall through to False, so SetFolderPermission then tries to set the rule.
         Return True
      Catch
      End Try
      Return False
   End Function

   ''' <summary>
   ''' Measures one and two spaces and takes the difference, so the padding TextRenderer adds around
   ''' any text cancels out. For example, if " " measures 14 and "  " measures 22, one space is 8
   ''' pixels wide.
   ''' </summary>
   Private Function GetSpaceWidth() As Integer
      Using f As Font = New Font("Courier New", fontSize, FontStyle.Regular)
         Return TextRenderer.MeasureText("  ", f).Width - TextRenderer.MeasureText(" ", f).Width
      End Using
   End Function

   ''' <summary>
   ''' Reads licenseFolder and LocalAppDataFolder, so DateFromEncoded should have run first or those
   ''' lines come out empty.
   ''' </summary>
   Private Function GetVersionText() As String
      Dim version As String = Application.ProductName & " version " & Application.ProductVersion & Environment.NewLine & "Copyright © 2008-2016 Garnolor LLC" & Environment.NewLine

      Dim versionContact As String = "Visit us on the Web at www.norrorex.com"
      version += Environment.NewLine & versionContact & Environment.NewLine

      version += Environment.NewLine & Environment.NewLine & "Configuration:"
      version += Environment.NewLine & "Executable location: " & Application.StartupPath
      version += Environment.NewLine & "Application Folder: " & licenseFolder
      version += Environment.NewLine & "Configuration Folder: " & LocalAppDataFolder
      Return version
   End Function

#If False Then
   ' Kept out of the build: nothing calls these two methods, and the menu items they set
   ' (ToolStripMenuItem3-27, tsmi*, menuEditReplace) belong to no menu of this form.
   ''' <summary>
   ''' withdraw edit-only items when keyButtonConfig = 1
   ''' </summary>
   Private Sub FinalizeMenuAndToolsBasedOnKeyButtons()
      ' Setting 1 enables its own set of items and leaves before the general settings below.
      If keyButtonConfig = 1 Then
         tsmiReplaceAll.Enabled = True
         menuEditReplace.Enabled = True
         tsmiTransfrom.Enabled = False
         ToolStripMenuItem4.Enabled = True
         tsmiClear.Enabled = False
         ToolStripMenuItem3.Enabled = False
         ToolStripMenuItem1.Enabled = True
         ToolStripMenuItem2.Enabled = True
         ToolStripMenuItem5.Enabled = True
         tsmiInsertSpecialCharacter.Enabled = True
         ToolStripMenuItem6.Enabled = True
         ToolStripMenuItem8.Enabled = True
         ToolStripMenuItem7.Enabled = True
         Return
      End If

      ' For any other setting only these five items are turned on; the rest keep whatever state
      ' they had.
      tsmiReplaceAll.Enabled = True
      menuEditReplace.Enabled = True
      tsmiTransfrom.Enabled = True
      tsmiClear.Enabled = True
      ToolStripMenuItem3.Enabled = True

   End Sub

   ''' <summary>
   ''' Renders the correct REFORMAT and INSERT ELEMENT options available on the 
   ''' ContextMenuStrip_BeforeOpening when a node is selected.
   ''' </summary>
   Private Sub FinalizeReformatAndInsertNodeOptions()
      ' SelectedNode must be set and must be an TalteNexTreeNode. Otherwise the property access or
      ' the CType throws.
      If String.IsNullOrEmpty(xtv.SelectedNode.Text) Then
         Return
      End If

      ' Nodes with no linked key (below 0) take the Else branch at the end, which turns off every
      ' item but ToolStripMenuItem12.
      If (CType(xtv.SelectedNode, TalteNexTreeNode)).linkedXmlKey >= 0 Then
         Dim nodeType As String = getnodeType(CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey)
         Dim nodeKey As Integer = CType(xtv.SelectedNode, TalteNexTreeNode).linkedXmlKey

         'only these nodes available for reformat or insert

         If nodeType = [String].Empty Then
            Return
         End If

         If nodeKey < 0 Then
            Return
         End If

         Select Case nodeType
            Case "Element"
               ToolStripMenuItem12.Enabled = True
               ' The document element of the first segment can't take items 13 and 14.
               If (currentSegment = 0) AndAlso (nodeKey = docElemTreeNode.linkedXmlKey) Then
                  ToolStripMenuItem13.Enabled = False
                  ToolStripMenuItem14.Enabled = False
               Else
                  ToolStripMenuItem13.Enabled = True
                  ToolStripMenuItem14.Enabled = True
               End If
               ToolStripMenuItem11.Enabled = True
               ToolStripMenuItem15.Enabled = True
               ToolStripMenuItem16.Enabled = True
               ToolStripMenuItem26.Enabled = True
               ToolStripMenuItem17.Enabled = True
               ToolStripMenuItem18.Enabled = True
               ToolStripMenuItem19.Enabled = True
               ToolStripMenuItem20.Enabled = True
               ToolStripMenuItem21.Enabled = True
               ToolStripMenuItem22.Enabled = True
               ToolStripMenuItem23.Enabled = True
               ToolStripMenuItem24.Enabled = True
               ToolStripMenuItem27.Enabled = True
            Case "EndElement"
               ToolStripMenuItem12.Enabled = False
               If getElemIndex(nodeKey) <= 0 Then
                  ToolStripMenuItem18.Enabled = False
               Else
                  ToolStripMenuItem18.Enabled = True
               End If
               ToolStripMenuItem15.Enabled = False
               ToolStripMenuItem26.Enabled = True
               ToolStripMenuItem16.Enabled = True
               ToolStripMenuItem17.Enabled = False
               ToolStripMenuItem19.Enabled = True
               ToolStripMenuItem20.Enabled = False
               ToolStripMenuItem21.Enabled = True
               ToolStripMenuItem22.Enabled = True
               ToolStripMenuItem23.Enabled = False
               ToolStripMenuItem24.Enabled = False
               ToolStripMenuItem27.Enabled = False
            Case "Text"
               ' The node may take the options if it comes after the document element in the first
               ' segment, before the segment end key in the last segment, or sits in any segment
               ' in between. Otherwise only item 12 is turned off, and 13 and 14 keep their
               ' earlier state.
               If ((currentSegment = 0) AndAlso (nodeKey > docElemTreeNode.linkedXmlKey)) OrElse ((currentSegment = segmentCount) AndAlso (nodeKey < getSegmentEndKey())) OrElse ((currentSegment > 0) AndAlso (currentSegment < segmentCount)) Then
                  ToolStripMenuItem12.Enabled = True
                  ToolStripMenuItem13.Enabled = True
                  ToolStripMenuItem14.Enabled = True
               Else
                  ToolStripMenuItem12.Enabled = False
               End If
               ToolStripMenuItem11.Enabled = False
               ToolStripMenuItem15.Enabled = False
               ToolStripMenuItem16.Enabled = True
               ToolStripMenuItem26.Enabled = True
               ToolStripMenuItem17.Enabled = False
               ToolStripMenuItem18.Enabled = True
               ToolStripMenuItem19.Enabled = True
               ToolStripMenuItem20.Enabled = False
               ToolStripMenuItem21.Enabled = True
               ToolStripMenuItem22.Enabled = True
               ToolStripMenuItem23.Enabled = False
               ToolStripMenuItem24.Enabled = False
               ToolStripMenuItem25.Enabled = False
               ToolStripMenuItem27.Enabled = False
            Case "Comment"
               If ((currentSegment = 0) AndAlso (nodeKey > docElemTreeNode.linkedXmlKey)) OrElse ((currentSegment = segmentCount) AndAlso (nodeKey < getSegmentEndKey())) OrElse ((currentSegment > 0) AndAlso (currentSegment < segmentCount)) Then
                  ToolStripMenuItem12.Enabled = True
                  ToolStripMenuItem13.Enabled = True
                  ToolStripMenuItem14.Enabled = True
               Else
                  ToolStripMenuItem12.Enabled = False
               End If
               ToolStripMenuItem11.Enabled = False
               ToolStripMenuItem15.Enabled = False
               ToolStripMenuItem16.Enabled = True
               ToolStripMenuItem26.Enabled = True
               ToolStripMenuItem17.Enabled = False
               ToolStripMenuItem18.Enabled = True
               ToolStripMenuItem19.Enabled = True
               ToolStripMenuItem20.Enabled = False
               ToolStripMenuItem21.Enabled = True
               ToolStripMenuItem22.Enabled = True
               ToolStripMenuItem23.Enabled = False
               ToolStripMenuItem24.Enabled = False
               ToolStripMenuItem25.Enabled = False
               ToolStripMenuItem27.Enabled = False
            Case "CDATA"
               If ((currentSegment = 0) AndAlso (nodeKey > docElemTreeNode.linkedXmlKey)) OrElse ((currentSegment = segmentCount) AndAlso (nodeKey < getSegmentEndKey())) OrElse ((currentSegment > 0) AndAlso (currentSegment < segmentCount)) Then
                  ToolStripMenuItem12.Enabled = True
                  ToolStripMenuItem13.Enabled = True
                  ToolStripMenuItem14.Enabled = True
               Else
                  ToolStripMenuItem12.Enabled = False
               End If
               ToolStripMenuItem11.Enabled = False
               ToolStripMenuItem15.Enabled = False
               ToolStripMenuItem16.Enabled = True
               ToolStripMenuItem26.Enabled = True
               ToolStripMenuItem17.Enabled = False
               ToolStripMenuItem18.Enabled = True
               ToolStripMenuItem19.Enabled = True
               ToolStripMenuItem20.Enabled = False
               ToolStripMenuItem21.Enabled = True
               ToolStripMenuItem22.Enabled = True
               ToolStripMenuItem23.Enabled = False
               ToolStripMenuItem24.Enabled = False
               ToolStripMenuItem25.Enabled = False
               ToolStripMenuItem27.Enabled = False
            Case "XmlDeclaration"
               ToolStripMenuItem12.Enabled = True
               ' Item 12 is allowed for a declaration only while the document element has no
               ' linked key (-1).
               If docElemTreeNode.linkedXmlKey <> -1 Then
                  ToolStripMenuItem12.Enabled = False
               Else
                  ToolStripMenuItem13.Enabled = True
               End If
               ToolStripMenuItem14.Enabled = False
               ToolStripMenuItem11.Enabled = False
               ToolStripMenuItem15.Enabled = True
               ToolStripMenuItem16.Enabled = True
               ToolStripMenuItem26.Enabled = False
               ToolStripMenuItem17.Enabled = False
               ToolStripMenuItem18.Enabled = False
               ToolStripMenuItem19.Enabled = False
               ToolStripMenuItem20.Enabled = False
               ToolStripMenuItem21.Enabled = True
               ToolStripMenuItem22.Enabled = False
               ToolStripMenuItem23.Enabled = False
               ToolStripMenuItem24.Enabled = False
               ToolStripMenuItem25.Enabled = False
               ToolStripMenuItem27.Enabled = False
            Case "ProcessingInstruction"
               If ((currentSegment = 0) AndAlso (nodeKey > docElemTreeNode.linkedXmlKey)) OrElse ((currentSegment = segmentCount) AndAlso (nodeKey < getSegmentEndKey())) OrElse ((currentSegment > 0) AndAlso (currentSegment < segmentCount)) Then
                  ToolStripMenuItem12.Enabled = True
                  ToolStripMenuItem13.Enabled = True
                  ToolStripMenuItem14.Enabled = True
               Else
                  ToolStripMenuItem12.Enabled = False
               End If
               ToolStripMenuItem11.Enabled = False
               ToolStripMenuItem15.Enabled = False
               ToolStripMenuItem16.Enabled = True
               ToolStripMenuItem26.Enabled = True
               ToolStripMenuItem17.Enabled = False
               ToolStripMenuItem18.Enabled = True
               ToolStripMenuItem19.Enabled = True
               ToolStripMenuItem20.Enabled = False
               ToolStripMenuItem21.Enabled = True
               ToolStripMenuItem22.Enabled = True
               ToolStripMenuItem23.Enabled = False
               ToolStripMenuItem24.Enabled = False
               ToolStripMenuItem25.Enabled = False
               ToolStripMenuItem27.Enabled = False
            Case Else

         End Select
      Else
         ToolStripMenuItem13.Enabled = False
         ToolStripMenuItem14.Enabled = False

         ToolStripMenuItem11.Enabled = False
         ToolStripMenuItem15.Enabled = False
         ToolStripMenuItem16.Enabled = False
         ToolStripMenuItem26.Enabled = False
         ToolStripMenuItem17.Enabled = False
         ToolStripMenuItem18.Enabled = False
         ToolStripMenuItem19.Enabled = False
         ToolStripMenuItem20.Enabled = False
         ToolStripMenuItem21.Enabled = False
         ToolStripMenuItem22.Enabled = False
         ToolStripMenuItem23.Enabled = False
         ToolStripMenuItem24.Enabled = False
         ToolStripMenuItem25.Enabled = False
         ToolStripMenuItem27.Enabled = False
      End If
   End Sub
#End If

   Private Sub ShowMessage(ByVal message As String)
      ' Short form for errors: the usual caption, an OK button and the error icon.
      ShowMessage(message, messageBoxCaption, MessageBoxButtons.OK, MessageBoxIcon.[Error])
   End Sub

   Private Function ShowMessage(ByVal message As String, ByVal title As String, ByVal buttons As MessageBoxButtons, ByVal messageIcon As MessageBoxIcon) As DialogResult
      Return Windows.Forms.MessageBox.Show(message, title, buttons, messageIcon)
   End Function

   ''' <summary>
   ''' Copies column 0 of each grid row as one line; a cell with no value still adds an empty line.
   ''' </summary>
   Private Sub CopyToClipboard()
      Dim strErr As New System.Text.StringBuilder

      'add all rows
      For Each r As DataGridViewRow In errorGrid.Rows
         strErr.Append(String.Concat(r.Cells(0).Value, Environment.NewLine))
         ' When IsRegistered is False the loop ends after the first row, so only one line reaches
         ' the clipboard.
         If IsRegistered = False Then Exit For
      Next

      If strErr.Length > 0 Then
         Try
            ' Clears, pauses half a second, then sets the text. An ExternalException, which the
            ' clipboard raises when it can't be opened, is swallowed, so the copy then fails
            ' without any message.
            Clipboard.Clear()
            Thread.Sleep(500)
            Clipboard.SetText(Convert.ToString(strErr), TextDataFormat.Text)
         Catch s As ExternalException
         End Try
      End If
   End Sub

   ''' <summary>
   ''' Counts the TalteNexTreeNode controls with text and treats the count as a position, so the
   ''' result is only right when those nodes come first among the controls. With controls [node,
   ''' node, label] the count is 2, Controls(1) casts fine and 1 is returned.
   ''' </summary>
   Private Function GetLastTreeViewIndex() As Integer
      Dim index As Integer = 0
      For i As Integer = 0 To xtv.Controls.Count - 1
         If xtv.Controls(i).GetType().Name = "TalteNexTreeNode" Then
            If Not (xtv.Controls(i).Text = [String].Empty) Then
               index += 1
            End If
         End If
      Next
      Try
         ' With a count of 0 this reads Controls(-1), and if the control is not a TalteNexTreeNode
         ' the cast fails; either way the catch sets index to 1 and the result is 0.
         Dim tst = (CType(xtv.Controls(index - 1), TalteNexTreeNode)).linkedXmlKey
      Catch
         index = 1
      End Try
      Return index - 1
   End Function

   ''' <summary>
   ''' Returns a position in xtv.Controls, not among tree nodes alone. If several nodes share a key,
   ''' the first one wins.
   ''' </summary>
   Private Function GetTreeViewIndexForLinkedNode(ByVal keyIndex As Integer) As Integer
      Dim index As Integer = -1
      For i As Integer = 0 To xtv.Controls.Count - 1

         Try
            ' Types are matched by name, so a subclass of TalteNexTreeNode is not found. -1 means no
            ' match.
            If xtv.Controls(i).GetType().Name = "TalteNexTreeNode" Then
               ' A control that throws here is skipped by the empty Catch and the search goes on.
               If (CType(xtv.Controls(i), TalteNexTreeNode)).linkedXmlKey = keyIndex Then
                  index = i
                  Exit For
               End If
            End If
         Catch

         End Try
      Next
      Return index
   End Function

#If False Then
   ' Kept out of the build: nothing calls it, and HideNodeAtIndex and ReDo_AfterCheck exist nowhere.
   Private Sub tva_AfterCheck(ByVal keyIndex As Integer)

      ' Keys below 0 take the Else branch, where only the document element's key is looked at.
      If ((totalNodeCount > 0) OrElse (Not currentSegmentTooBig)) And (keyIndex >= 0) Then
         HideNodeAtIndex(keyIndex, 0)
      Else
         If keyIndex = docElemTreeNode.linkedXmlKey Then
            If currentSegment = 0 Then
               Dim uncheckStr As String = topList.Items(keyIndex).ToString()
               ' Flips the node string's flag from "e=false" to "e=true" in place and marks
               ' topList as changed.
               uncheckStr = uncheckStr.Replace("e=false", "e=true")
               topList.Items(keyIndex) = uncheckStr
               topListChanged = True
            End If
         End If
      End If
      If keyIndex = docElemTreeNode.linkedXmlKey Then
         If currentSegment = 0 Then
            ReDo_AfterCheck(docElemTreeNode.linkedXmlKey, True)
         End If
      End If
      dontCheckBox = False

      HideAllNodes = False

   End Sub
#End If

   ''' <summary>
   ''' Reads the number between "&amp;p=" and the next "&amp;" in the node string, for example 12
   ''' from "...&amp;p=12&amp;v=...". Keys outside topList, a missing "&amp;p=", or no "&amp;" after
   ''' it give -1.
   ''' </summary>
   Private Function getUniqueElemKey(ByVal keyIndex As Integer) As Integer
      'GET indexOf p number WITHIN node string
      Dim uniquePath As Integer = -1
      If keyIndex < 0 OrElse keyIndex >= topList.Items.Count Then
         Return -1
      End If
      Dim strNode As String = topList.Items(keyIndex).ToString()
      Dim intFoundAt As Integer = strNode.IndexOf("&p=")
      ' A test of > 0, not >= 0, so a string that starts with "&p=" counts as having none.
      If intFoundAt > 0 Then
         strNode = strNode.Substring(intFoundAt + 3)
         intFoundAt = strNode.IndexOf("&")
         If intFoundAt < 0 Then
            Return -1
         Else
            strNode = strNode.Substring(0, intFoundAt)
            ' A failed TryParse sets uniquePath to 0, so a non-numeric value such as "&p=x&"
            ' returns 0, not -1.
            Integer.TryParse(strNode, uniquePath)
         End If
      Else
         Return -1
      End If

      Return uniquePath
   End Function

   ''' <summary>
   ''' Finds the index in PathList of the path that equals textSearchPath; -1 if none does. Empty
   ''' parts are dropped when counting, but the joined path is compared with the raw text, so a
   ''' doubled or trailing slash never matches.
   ''' </summary>
   Private Function CompareTextSearchPath() As Integer
      Dim pathParts As String() = textSearchPath.Split("/".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
      Dim lenOfTextPath As Integer = pathParts.Length
      Dim pathIndex As Integer = -1

      Dim pathCount As Integer = PathList.Count
      For i As Integer = 0 To pathCount - 1
         ' Paths of another depth are skipped before any string is built.
         If PathList(i).Length = lenOfTextPath Then
            Dim pathPartsToCompare As String() = New String(PathList(i).Length - 1) {}
            ' Each PathList entry is stored leaf first. A copy is reversed so PathList itself
            ' stays as it is: {"c","b","a"} becomes "/a/b/c".
            PathList(i).CopyTo(pathPartsToCompare, 0)
            Array.Reverse(pathPartsToCompare)
            Dim testPath As String = "/" + String.Join("/", pathPartsToCompare)
            If testPath = textSearchPath Then
               pathIndex = i
               Exit For
            End If
         End If
      Next
      Return pathIndex
   End Function

   ''' <summary>
   ''' Makes segmentIndex the current segment. If it is already buffered, only currentSegment
   ''' changes and True is returned; otherwise the segment is fetched again, and a fetch that yields
   ''' nothing restores the earlier state and returns False.
   ''' </summary>
   Private Function EnsureSegmentLoaded(ByVal segmentIndex As Integer) As Boolean
      Dim parsedOK As Boolean = True
      Dim capacity As Integer = 0

      ' Snapshots of the current segment and the buffered list, taken before anything changes, are
      ' what rollback gets if the fetch fails.
      Dim origSegment As Integer = currentSegment
      Dim previouslyBufferedSegments As Integer() = New Integer(bufferedSegments.Count - 1) {}
      bufferedSegments.CopyTo(previouslyBufferedSegments)

      currentSegment = segmentIndex

      If Not bufferedSegments.Contains(segmentIndex) Then
         'swapfile does not exist or cant be prepped, so parse again
         totalCharsBeforeNode = 0
         ' swapAll stays True only for this one write of topList to the swap files.
         swapAll = True
         WriteSegmentSwapFiles(1, topList)
         swapAll = False

         ' Set again after the swap-file write, so FetchData sees the requested segment whatever
         ' that call left in currentSegment.
         currentSegment = segmentIndex
         bufferedSegments.Clear()
         bufferedSegments.Add(currentSegment)
         topList.Items.Clear()
         ' A placeholder item keeps the list from being empty during the fetch. It is removed from
         ' index 0 only when FetchData reports capacity, so fetched items are expected after it.
         topList.Items.Add("xx")

         errorTrace = "LoadSegment"
         capacity = FetchData(currentSegment, currentSegment, 1)
         If capacity > 0 Then topList.Items.RemoveAt(0)

         If capacity = 0 Then
            'lets see how we can keep stable here as opposed to dying. 
            parsedOK = False

            'lets restore some state
            rollback(origSegment, previouslyBufferedSegments)
         End If
      End If
      Return parsedOK
   End Function

   ''' <summary>
   ''' IGNORE ATTRIBUTES IN FindTextInBuffer Feature
   ''' </summary>
   Private Function ZapAttributes(ByVal strData As String) As String
      ' An empty trim array trims white space. A space after some text means the tag may carry
      ' attributes; without one the string is returned as it came.
      Dim indexOfTagEnd As Integer = strData.TrimStart(New Char() {}).IndexOf(" ")
      If indexOfTagEnd > 0 Then
         ' Everything after the last ">" is cut off; with no ">" at all the string becomes empty.
         strData = strData.Substring(0, strData.LastIndexOf(">") + 1)
         Dim xtr As XmlTextReader = Nothing
         xtr = New XmlTextReader(strData, XmlNodeType.Element, Nothing)
         Using xtr
            ' Namespace checking is off, so prefixed names such as xmlns:x are read as plain
            ' names.
            xtr.Namespaces = False
            While xtr.Read
               If xtr.NodeType = XmlNodeType.Element Then
                  While xtr.MoveToNextAttribute
                     If IgnoreAttributes OrElse IgnoreTagNames Then
                        Dim strName As String = xtr.Name
                        ' Replace acts on every copy in the string, so the same name= or quoted
                        ' value elsewhere in the node is blanked too.
                        strData = strData.Replace(strName & "=", New [String](" "c, strName.Length) & "=")
                     End If
                     If IgnoreAttributes Then
                        Dim strVal As String = xtr.Value
                        If Not [String].IsNullOrEmpty(strVal) Then
                           strData = strData.Replace("=" & xtr.QuoteChar & strVal & xtr.QuoteChar, "=" & xtr.QuoteChar & New [String](" "c, strVal.Length) & xtr.QuoteChar)
                        End If
                     End If
                  End While
                  ' Only the first start tag's attributes are handled; a malformed fragment makes
                  ' Read throw, and that is not caught here.
                  Exit While
               End If
            End While
            xtr.Close()
         End Using
      End If
      Return strData

   End Function

#If False Then
   ' Kept out of the build: nothing calls it, and ReplaceAll exists nowhere.
   ''' <summary>
   ''' Used in Find Text feature
   ''' </summary>
   Private Function FindTextInBuffer(ByVal textToFind As String, ByVal caseSensitive As Boolean) As Integer

      If Not caseSensitive Then
         textToFind = textToFind.ToLower()
      End If

      Dim textIndex As Integer = -2
      Dim _type As String = [String].Empty
      Dim strData As String = [String].Empty
      Dim expandedDataForReplace As String = [String].Empty
      Dim nodeIndex As Integer
      Dim nodepartialName As String = [String].Empty
      Dim strZapAttributes As String = [String].Empty
      Dim hasAttributes As Boolean = False
      Dim foundAt As Integer = 0

      Try

         _type = getnodeType(lastMatchKey)

         strData = getData(lastMatchKey, _type)

         If [String].IsNullOrEmpty(strData) Then Return -1

         expandedDataForReplace = strData

         ' Line breaks are removed before searching, so offsets refer to the text without them.
         strData = strData.Replace(vbCrLf, "")
         strData = strData.Replace(vbLf, "")
         strData = ExpandGeneralEntities(strData)

         'lets see if we have attributes to search
         If topList.Items(lastMatchKey).ToString().Contains("&a=true") Then
            hasAttributes = True
         Else
            hasAttributes = False
         End If

         'handle case of ignore attributes - should be independent of setting of ignoretag name
         If IgnoreAttributes AndAlso hasAttributes Then
            strZapAttributes = ZapAttributes(strData)
            If Not [String].IsNullOrEmpty(strZapAttributes) Then strData = strZapAttributes
         End If

         'handle case of ignore attributes - should be independent of setting of ignoretag name
         If IgnoreTagNames Then

            If Not IgnoreAttributes AndAlso hasAttributes Then
               strZapAttributes = ZapAttributes(strData)
               If Not [String].IsNullOrEmpty(strZapAttributes) Then strData = strZapAttributes
            End If

            nodepartialName = getnodeName(lastMatchKey)

            strData = strData.Replace("<" & nodepartialName, "<" & New [String](" "c, nodepartialName.Length))
            strData = strData.Replace("</" & nodepartialName, "</" & New [String](" "c, nodepartialName.Length))
         End If

         If Not caseSensitive Then strData = strData.ToLower()

         ' An offset at or past the end means this node is done: offsets reset and -1 is returned.
         If lastMatchKeyOffset >= strData.Length Then
            lastMatchKeyOffset = 0
            totalCharsBeforeNode = 0
            Return -1
         End If

         If lastMatchKeyOffset >= strData.Length Then
            lastMatchKeyOffset = 0
         End If

         nodeIndex = strData.IndexOf(textToFind, lastMatchKeyOffset)

         If nodeIndex >= 0 Then
            ' The text has been found by IndexOf  HOORAY >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>> 
            If (textSearchPathNumber = -1) OrElse (_type = "EndElement") OrElse (topList.Items(lastMatchKey).ToString().Contains("&p=" & textSearchPathNumber & "&")) Then
               'when not searching by path or when the end tag is found or when the path search matches, the code below is run
               textIndex = lastMatchKey
               lastMatchKeyOffset = nodeIndex + textToFind.Length

               If textReplace AndAlso findAll Then
                  'start is one position past where the textToFind was found
                  lastMatchKeyOffset = nodeIndex + textReplaceString.Length
                  ReplaceAll(lastMatchKey)
                  DataIsDirty = True
                  totalReplaces += 1
               ElseIf textReplace AndAlso (Not findAll) Then
                  strData = expandedDataForReplace
                  If Not caseSensitive Then
                     strData = strData.ToLower()
                  End If

                  Dim nextIndex As Integer = strData.IndexOf(textToFind, totalCharsBeforeNode)
                  If nextIndex >= 0 Then
                     totalCharsBeforeNode = nextIndex + textToFind.Length
                  Else
                     totalCharsBeforeNode = 0
                  End If
               End If

            End If

            ' This runs for every hit except an accepted replace-all, including a path mismatch, so
            ' the next call resumes after it. For example, a hit at 10 on a 3-character search text
            ' resumes at 13.
            If Not (textReplace AndAlso findAll AndAlso textIndex = lastMatchKey) Then lastMatchKeyOffset = nodeIndex + textToFind.Length

         End If
         If nodeIndex = -1 Then
            lastMatchKeyOffset = 0
            totalCharsBeforeNode = 0
         End If
      Catch se As Exception
         errorTrace = "FindTextInBuffer. " & se.Message
         queryState = QueryStatus.[ERROR]
      End Try

      Return textIndex
   End Function
#End If

#Region "CommandHandlers"


   'Summary:
   'Parse the buffer for the special little search that passes an entity reference. 
   'Return the value of the reference from the buffer
   'Remarks:
   'If search term is certain character references or certain predefined entities, will return null if search term is within entity values
   Private Function LookUpGeneralEntity(ByVal entityName As String) As String
      ' Scans the DTD subset text, not the document itself. Nothing found, or any error, gives an
      ' empty string.
      Dim buf As String = dtdSubset
      Dim indexOfEntityStart As Integer = 0
      Dim dataFromIndexToEndNode As String = [String].Empty
      Dim entityValue As String = [String].Empty

      Dim quoteDelimiter As String = """"
      Try

         While indexOfEntityStart >= 0
            indexOfEntityStart = buf.IndexOf("<!ENTITY", indexOfEntityStart)
            If indexOfEntityStart >= 0 Then
               ' Takes the declaration from just after "<!ENTITY" to its first ">". With no ">"
               ' the Substring throws and the Catch returns what was found so far.
               dataFromIndexToEndNode = buf.Substring(indexOfEntityStart + 8)
               Dim indexOfEndTag As Integer = dataFromIndexToEndNode.IndexOf(">")
               dataFromIndexToEndNode = dataFromIndexToEndNode.Substring(0, indexOfEndTag)
               ' The name must have a space on each side. For <!ENTITY ver "2.1"> the slice is '
               ' ver "2.1"', which holds " ver ", so "2.1" is returned.
               If dataFromIndexToEndNode.Contains(" " & entityName & " ") Then
                  ' Double quotes are tried first; a declaration without any uses single quotes.
                  If Not dataFromIndexToEndNode.Contains(quoteDelimiter) Then
                     quoteDelimiter = "'"
                  End If
                  Dim indexOfQuote As Integer = dataFromIndexToEndNode.IndexOf(quoteDelimiter)
                  If indexOfQuote < 0 Then Exit While
                  entityValue = dataFromIndexToEndNode.Substring(indexOfQuote + 1)
                  entityValue = entityValue.Substring(0, entityValue.IndexOf(quoteDelimiter))
                  Exit While
               Else
                  ' Moves on from the current start by the distance to the ">", which lands past
                  ' this declaration's "<!ENTITY" so the next IndexOf finds the following one.
                  indexOfEntityStart = indexOfEntityStart + indexOfEndTag
               End If
            End If
         End While

      Catch se As Exception

      End Try

      Return entityValue
   End Function

   ''' <summary>
   ''' Find next index of string to find between key and end of array
   ''' </summary>
   ''' <returns>key of start node of array where a match can be found or index==-1 returned for no match</returns>
   Private Function FindNextIndex(ByVal textToFind As String, ByVal caseSensitive As Boolean, ByVal minKey As Integer) As Integer
      If Not caseSensitive Then
         textToFind = textToFind.ToLower()
      End If

      Dim index As Integer = -1
      Dim value As String = [String].Empty

      Dim iDataStart As Integer

      Dim keyCtr As Integer = minKey

      While (keyCtr < topList.Items.Count)

         value = topList.Items(keyCtr).ToString()
         ' Items with no "&v=" field are skipped.
         iDataStart = value.IndexOf("&v=")

         If iDataStart >= 0 Then
            value = value.Substring(iDataStart)
            If Not caseSensitive Then
               value = value.ToLower()
            End If

            If value.Contains(textToFind) Then
               index = keyCtr
               Exit While
            End If
         End If
         keyCtr += 1
      End While
      Return index
   End Function
#End Region

   ''' <summary>
   ''' Retrieve the current index of the linked tree node of a given key or -1 if not the right kind of tree node or no match or less than 0
   ''' </summary>
   Private Function GetCurrentIndexOfLinkedTreeNode(ByVal keyIndex As Integer) As Integer
      Dim treeviewIndex As Integer = -1
      Dim i As Integer = 0
      While (i < xtv.Controls.Count)
         Try


            If xtv.Controls(i).GetType().Name = "TalteNexTreeNode" Then
               If (CType(xtv.Controls(i), TalteNexTreeNode)).linkedXmlKey = keyIndex Then
                  Exit While
               End If
            End If
         Catch

         End Try

         i += 1
      End While
      ' The loop only stops short of Count on a match, so reaching Count means -1.
      If i < xtv.Controls.Count Then
         treeviewIndex = i
      End If
      Return treeviewIndex
   End Function

   Private Sub ReadHistorySettings()
      ' The file lives under LocalAppDataFolder, which DateFromEncoded must have set first.
      Dim historyFilename As String = String.Concat(LocalAppDataFolder, AppConstants.HistoryFileName)
      Dim reader As XmlReader = Nothing

      If File.Exists(historyFilename) Then

         Try
            Dim currentElement As String = [String].Empty
            Dim xrs As New XmlReaderSettings()
            ' A DTD in the history file makes the reader throw, which sends control to the Catch
            ' that deletes the file.
            xrs.ProhibitDtd = True
            Dim maxRecentFiles As Integer
            reader = XmlReader.Create(historyFilename, xrs)
            Using reader
               While Not reader.EOF
                  reader.Read()
                  ' Depth 0 is the root element, so settings are its child elements; each Text
                  ' node is applied to the element whose name was seen last.
                  If reader.Depth = 0 Then Continue While
                  If reader.NodeType = XmlNodeType.Element Then
                     currentElement = reader.Name
                  ElseIf reader.NodeType = XmlNodeType.Text Then
                     Select Case currentElement
                        Case AppConstants.QuoteCharKey
                           quoteChr = reader.Value
                           Continue While
                        Case AppConstants.EncodingKey
                           ' Values that match none of the three leave defaultEnc as it was. The
                           ' UTF-8 encoder writes a byte order mark and doesn't throw on bad
                           ' bytes; the Unicode one is little-endian with a byte order mark.
                           If reader.Value = AppConstants.Utf8Value Then
                              defaultEnc = New UTF8Encoding(True, False)
                           End If
                           If reader.Value = AppConstants.UnicodeValue Then
                              defaultEnc = New UnicodeEncoding(False, True)
                           End If
                           If reader.Value = AppConstants.OtherEncodingValue Then
                              defaultEnc = Encoding.GetEncoding(AppConstants.OtherEncodingName)
                           End If
                           Continue While
                        Case AppConstants.InsertNewlineKey
                           InsertNewline = reader.Value = AppConstants.InsertNewlineOn
                           Continue While
                        Case AppConstants.OptimizeParsingKey
                           OptimizeParsing = reader.Value = AppConstants.OptimizeParsingOn
                           Continue While
                        Case AppConstants.AllowIllegalCharsKey
                           AllowIllegalChars = reader.Value = AppConstants.AllowIllegalCharsOn
                           Continue While
                        Case AppConstants.AllowUndeclaredEntityKey
                           AllowUndeclaredEntity = reader.Value = AppConstants.AllowUndeclaredEntityOn
                           Continue While
                        Case AppConstants.ProcessXmlPathsKey
                           ProcessXmlPaths = reader.Value = AppConstants.ProcessXmlPathsOn
                           Continue While
                        Case AppConstants.ShowXmlPathTooltipKey
                           ShowXmlPathTooltip = reader.Value = AppConstants.ShowXmlPathTooltipOn
                           Continue While
                        Case AppConstants.ProhibitDtdKey
                           ProhibitDtd = reader.Value = AppConstants.ProhibitDtdOn
                           Continue While
                        Case AppConstants.IgnoreDtdValidateKey
                           IgnoreDtdValidate = reader.Value = AppConstants.IgnoreDtdValidateOn
                           Continue While
                        Case AppConstants.ProcessInlineSchemaKey
                           ProcessInlineSchema = reader.Value = AppConstants.ProcessInlineSchemaOn
                           Continue While
                        Case AppConstants.ProcessSchemaLocationKey
                           ProcessSchemaLocation = reader.Value = AppConstants.ProcessSchemaLocationOn
                           Continue While
                        Case AppConstants.ProcessIdentityConstraintsKey
                           ProcessIdentityConstraints = reader.Value = AppConstants.ProcessIdentityConstraintsOn
                           Continue While
                        Case AppConstants.AllowXmlAttributesKey
                           AllowXmlAttributes = reader.Value = AppConstants.AllowXmlAttributesOn
                           Continue While
                        Case AppConstants.ValidateOnOpenKey
                           IsValidateOnOpen = reader.Value = AppConstants.ValidateOnOpenOn
                           Continue While
                        Case AppConstants.ReadOnlyMruKey
                           ' A value without a comma is ignored, so a single read-only entry is
                           ' not kept.
                           If reader.Value.Contains(",") Then
                              readOnlyMRUitems = reader.Value
                           End If
                           Continue While
                        Case AppConstants.MaxRecentFilesKey
                           maxRecentFiles = 0
                           ' No range check: 0 or a negative number is taken as given, and text
                           ' that isn't a number leaves the count unchanged.
                           If Integer.TryParse(reader.Value, maxRecentFiles) Then
                              mruCountMax = maxRecentFiles
                           End If
                           Continue While
                        Case AppConstants.ShowIntroKey
                           showIntro = reader.Value = AppConstants.ShowIntroOn
                           Continue While
                     End Select
                  End If
               End While
               reader.Close()
            End Using
         Catch
            Try
               ' On any error the reader is closed and the file deleted, so the next start uses
               ' defaults. Settings applied before the error stay as they are.
               If reader.ReadState <> ReadState.Closed Then reader.Close()
               File.Delete(historyFilename)
               InitializeMRU()
            Catch
            End Try
         End Try
      Else
         InitializeMRU()
      End If
   End Sub

   ''' <summary>
   ''' Puts the recent-files settings back to their defaults when no history settings file can
   ''' be read.
   ''' </summary>
   Private Sub InitializeMRU()
      readOnlyMRUitems = [String].Empty
      mruCountMax = 10
   End Sub


#End Region

End Class
