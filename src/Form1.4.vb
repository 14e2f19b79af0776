' Keeps the program's settings, trial state and licence on disk, and manages the recent-files list
' and a reset helper for the main form. SaveConfiguration rewrites the config XML from the shared
' option fields. Before it writes, GetVersion and GetTag read the previous version and tag, which
' are carried forward unless IsUpgrade reports an upgrade and a new trial start is stamped
' instead. IsTrialExpired decodes the tag to find the trial start date and sets daysLeft and
' validatedate, and ᢄ and DoTrialMsg rerun it before limited features. The licence methods write
' and read a small XML file and accept a key only when LicenseTypeOfKey validates it and the
' stored version matches this build.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml

Partial Public Class Form1
    Inherits Form

#Region "Form1 Declarations(Original)"

    Private lnNoPanel As System.Windows.Forms.Panel
    Private vsBar As System.Windows.Forms.VScrollBar
    Private StatusStripProgBar As System.Windows.Forms.ToolStripProgressBar
    Private treeDocument As TreeViewEx
    ''' <summary>
    ''' Set by IsTrialExpired to the decoded trial start plus maxTrialDays; IsTrialExpired compares
    ''' currentdate against it on its next run.
    ''' </summary>
    Private validatedate As Date
    ''' <summary>
    ''' IsCloseTraversable polls this flag, so the background reader must clear it when it stops, or
    ''' closing waits forever.
    ''' </summary>
    Private AsyncReadRunning As Boolean
    Private treeSchema As TreeViewEx
    Private XmlValidator As ValidateOpen
    ''' <summary>
    ''' IsTrialExpired compares this with validatedate; nothing in this file sets it.
    ''' </summary>
    Private currentdate As DateTime


#End Region
#Region "Form1 Declarations"

    ' The row list and the buffered segment list exist from the start: File > New fills them
    ' before any file was opened.
    Friend Shared topList As New ListBox
    ''' <summary>
    ''' Written to the config file as the TrialPeriod element by SaveConfiguration.
    ''' </summary>
    Private Shared trialPeriod As Integer
    ''' <summary>
    ''' GetTopListStart and GetTopListEnd compare the first entry with 0 and the last with
    ''' segmentCount, so both need the list to hold at least one entry.
    ''' </summary>
    Friend Shared bufferedSegments As New List(Of Integer)
    Private Shared configFileTag As String
    ''' <summary>
    ''' Caption for the error and question boxes shown by this form.
    ''' </summary>
    Private Shared ErrorCaption As String

#End Region

#Region "Form1 Configuration and Helpers"

    ''' <summary>
    ''' Any failure in writing is swallowed, so callers get no signal and the old file may be left
    ''' partly overwritten, because XmlWriter.Create truncates it on open.
    ''' </summary>
    Friend Shared Sub SaveConfiguration()
        Dim ec As New ErrorContainer()
        Dim comparedversion As String = String.Empty
        Dim comparedtag As String = String.Empty
        ' GetVersion and GetTag must run before XmlWriter.Create opens the config path for
        ' writing. If either call fails, its value stays empty, IsUpgrade then returns True, and a
        ' fresh trial start is written.
        Try
            comparedversion = GetVersion()
            comparedtag = GetTag()
        Catch ex As Exception
        End Try
        ' The path is plain concatenation, so the separator must come from the folder value or
        ' from the file name constant.
        Dim configFile As String = LocalAppDataFolder + TalteNexConfig.ConfigFile
        Dim xws As New XmlWriterSettings()

        Try
            ' Each option is written as its ToString text, for example True or False for a
            ' Boolean, one element per line under the root element.
            Using writer As XmlWriter = XmlWriter.Create(configFile, xws)
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteStartElement(TalteNexConfig.RootDocNode)
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.SegmentChar, quoteChr)
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.XmlEncoding, defaultEnc.BodyName)
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.PreserveSpace, InsertNewline.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.OptimizeParse, OptimizeParsing.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.AllowIllegalChars, AllowIllegalChars.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.AllowUndeclaredEntity, AllowUndeclaredEntity.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.ProcessXmlPaths, ProcessXmlPaths.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.ShowXmlPathTooltip, ShowXmlPathTooltip.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.ProhibitDtd, ProhibitDtd.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.IgnoreDtdValidate, IgnoreDtdValidate.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.ProcessInlineSchema, ProcessInlineSchema.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.ProcessSchemaLocation, ProcessSchemaLocation.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.ProcessIdentityConstraints, ProcessIdentityConstraints.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.AllowXmlAttributes, AllowXmlAttributes.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.IsValidateOnOpen, IsValidateOnOpen.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.Copyright, configFileTag)
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.TrialPeriod, trialPeriod.ToString())
                writer.WriteWhitespace(Environment.NewLine)
                writer.WriteElementString(TalteNexConfig.introValue, showIntro.ToString())
                writer.WriteWhitespace(Environment.NewLine)

                ' Either a fresh trial is stamped, with the product version without dots as the
                ' upgrade marker and an encrypted start string holding today's short date followed
                ' by a space, or the version and tag read at the top are carried over unchanged.
                ' IsTrialExpired later reads the text before that space.
                If Not File.Exists(configFile) OrElse IsUpgrade(Application.ProductVersion.Replace(".", ""), comparedversion) Then
                    writer.WriteElementString(TalteNexConfig.UpgradeDate, Application.ProductVersion.Replace(".", ""))
                    writer.WriteWhitespace(Environment.NewLine)
                    writer.WriteElementString(TalteNexConfig.trialStartDate, ec.TextEncrypt(TalteNexConfig.StartDate + DateTime.Now.ToShortDateString() + " "))
                    writer.WriteWhitespace(Environment.NewLine)
                Else
                    writer.WriteElementString(TalteNexConfig.InstalledVersion, comparedversion)
                    writer.WriteWhitespace(Environment.NewLine)
                    writer.WriteElementString(TalteNexConfig.ConfigFileTag2, comparedtag)
                    writer.WriteWhitespace(Environment.NewLine)
                End If
                writer.WriteEndElement()
                writer.Flush()
            End Using
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Truncates the run log and writes only its header. False means the file could not be created
    ''' or written, for example a missing folder or no write access.
    ''' </summary>
    Friend Shared Function CreateLogFiles(folder As String) As Boolean
        Dim result As Boolean = True
        Dim logfile As String = folder + TalteNexConfig.RunLogFile
        Dim sw As StreamWriter = Nothing
        Try
            sw = New StreamWriter(logfile, False)
            Using sw
                sw.WriteLine(TalteNexConfig.RunLogHeader)
                sw.Close()
            End Using
        Catch
            result = False
        End Try


        Return result
    End Function

    ''' <summary>
    ''' True only if the settings file exists and can be opened for both reading and writing. A file
    ''' that is locked by another process or read-only gives False.
    ''' </summary>
    Friend Shared Function SettingsFileExists() As Boolean
        Dim result As Boolean = True
        Dim localSettingFile As String = LocalAppDataFolder + TalteNexConfig.SettingsFile
        If Not File.Exists(localSettingFile) Then
            Return False
        End If
        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(localSettingFile, FileMode.Open, FileAccess.ReadWrite)
            Using fs
                fs.Close()
                fs.Dispose()
            End Using
        Catch
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the text of the first child of the first TagNode element. A missing file, element or
    ''' child, or a load error, gives an empty string. The XML resolver is cleared so that loading
    ''' fetches no external resources.
    ''' </summary>
    Friend Shared Function GetTag() As String
        Dim result As String = String.Empty
        Dim configfile As String = LocalAppDataFolder + TalteNexConfig.ConfigFileT
        If File.Exists(configfile) Then
            Dim ec As New ErrorContainer()
            Try
                Dim xmldoc As New XmlDocument()
                xmldoc.XmlResolver = Nothing
                xmldoc.Load(configfile)
                Dim ntag As XmlNode = xmldoc.GetElementsByTagName(TalteNexConfig.TagNode)(0).ChildNodes(0)
                result = ntag.Value
            Catch
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Streams the file with DTDs prohibited and returns the first text found whose nearest
    ''' preceding element is named VersionNode. Anything else gives an empty string.
    ''' </summary>
    Friend Shared Function GetVersion() As String
        Dim result As String = String.Empty
        Dim configfile As String = LocalAppDataFolder + TalteNexConfig.ConfigFileV

        If File.Exists(configfile) Then
            Try
                Dim majorTag As String = String.Empty
                Dim xrs As New XmlReaderSettings
                xrs.ProhibitDtd = True
                Using reader As XmlReader = XmlReader.Create(configfile, xrs)
                    While Not reader.EOF
                        reader.Read()
                        ' Depth 0 holds the declaration and the root element itself, so only nodes
                        ' inside the root are looked at.
                        If reader.Depth = 0 Then
                            Continue While
                        End If

                        If reader.NodeType = XmlNodeType.Element Then
                            majorTag = reader.Name
                        ElseIf reader.NodeType = XmlNodeType.Text Then
                            If majorTag = TalteNexConfig.VersionNode Then
                                result = reader.Value
                                Exit While
                            End If
                        End If
                    End While
                    reader.Close()
                End Using
            Catch
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Compares only the thousands part of each version number, after the dots were removed.
    ''' Example: "2001" against "1999" gives 2 - 1 = 1, an upgrade; "1234" against "1099" gives 1 -
    ''' 1 = 0, no upgrade.
    ''' </summary>
    Friend Shared Function IsUpgrade(currentVersion As String, installedVersion As String) As Boolean
        Dim p As Boolean = False

        ' A missing version on either side is treated as an upgrade, which makes callers start a
        ' new trial.
        If String.IsNullOrEmpty(currentVersion) OrElse String.IsNullOrEmpty(installedVersion) Then
            Return True
        End If

        Try
            Dim pVersion As Integer = -1
            Dim iVersion As Integer = -1
            Dim vDifference As Integer = -1
            ' If either string is not an integer, the result stays False.
            If Integer.TryParse(currentVersion, pVersion) AndAlso Integer.TryParse(installedVersion, iVersion) Then
                vDifference = ((pVersion \ 1000) - (iVersion \ 1000))
                If vDifference >= 1 Then
                    p = True
                End If
            End If
        Catch
        End Try

        Return p
    End Function

    ''' <summary>
    ''' Grants one renewal. A tag that already decrypts to a string ending in RenewalProcessed is
    ''' refused. Otherwise the upgrade marker is set to this version, and the trial start is
    ''' rewritten with today's date and the renewal mark that later blocks a second renewal.
    ''' </summary>
    Private Sub Extendtrialperiod()
        Dim ec As New ErrorContainer()
        Dim ts As String = GetTag()
        Dim decstring As String
        If Not String.IsNullOrEmpty(ts) Then
            ' Tags of 20 characters or more are not decrypted, so they never block the renewal.
            If ts.Length < 20 Then
                decstring = ec.TextDecrypt(ts)
                If decstring.EndsWith(TalteNexConfig.RenewalProcessed) Then
                    MessageBox.Show(TalteNexConfig.NotifyExpire)
                    Exit Sub
                End If
            End If
        End If

        Dim configFile As String = LocalAppDataFolder + TalteNexConfig.ConfigFileE
        Dim xmldoc As XmlDocument = Nothing
        Dim newtag As XmlNode = Nothing

        Try
            xmldoc = New XmlDocument()
            xmldoc.XmlResolver = Nothing
            xmldoc.Load(configFile)
            ' If the node or its text child is missing, this throws and the failure message is
            ' shown before anything is saved.
            newtag = xmldoc.GetElementsByTagName(TalteNexConfig.UpgradeDateNode)(0).ChildNodes(0)
            newtag.Value = Application.ProductVersion.Replace(".", "")
            Using sw As New StreamWriter(configFile)
                xmldoc.Save(sw)
                sw.Close()
                sw.Dispose()
            End Using

            ' The file is reloaded so that the second edit starts from the saved result of the
            ' first. If this second step fails, the upgrade marker is already saved but the start
            ' date is not.
            xmldoc = New XmlDocument()
            xmldoc.XmlResolver = Nothing
            xmldoc.Load(configFile)
            newtag = xmldoc.GetElementsByTagName(TalteNexConfig.TrialStartNode)(0).ChildNodes(0)
            newtag.Value = ec.TextEncrypt(TalteNexConfig.RenewStartDate + DateTime.Now.ToShortDateString() + TalteNexConfig.RenewalTag)
            Using sw As New StreamWriter(configFile)
                xmldoc.Save(sw)
                sw.Close()
                sw.Dispose()
            End Using

            MessageBox.Show(TalteNexConfig.ExtendSuccess)
        Catch
            MessageBox.Show(TalteNexConfig.ExtendUnsuccess)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the trial is over. As side effects it may run the renewal, delete the data
    ''' file, and set daysLeft and validatedate.
    ''' </summary>
    Private Function IsTrialExpired(confirmme As Boolean) As Boolean
        Dim result As Boolean = False
        Dim configFileXml As String = LocalAppDataFolder + TalteNexConfig.DataFile

        ' A renewal request skips the date comparison but still goes through the tag check below,
        ' which reads the newly written start date.
        If extendTrial Then
            Extendtrialperiod()
        ElseIf currentdate > validatedate Then
            If IsUpgrade(Application.ProductVersion.Replace(".", ""), GetVersion()) Then
                Try
                    File.Delete(configFileXml)
                    result = False
                    daysLeft = maxTrialDays
                Catch

                End Try
            Else
                Return True
            End If

        End If

        ' A tag that is missing, 20 characters or longer, or not valid for TextDecrypt leaves
        ' encStr empty. The checks below are then skipped and the earlier result stands.
        Dim tag As String = GetTag()
        Dim encStr As String = String.Empty
        If Not String.IsNullOrEmpty(tag) Then
            Try
                Dim tc As New ErrorContainer()
                If tag.Length < 20 Then
                    encStr = tc.TextDecrypt(tag)
                End If

            Catch ex As FormatException
            End Try
        End If

        If encStr.Length > 10 Then
            ' The prefix is compared on the upper-cased text. The date is the text after the first
            ' four characters and before the first space.
            If encStr.ToUpper().StartsWith(TalteNexConfig.TrialStart) Then
                ' A tag with no date before a space cannot be read: it counts as expired rather
                ' than throwing past the check.
                If encStr.IndexOf(" ") < 4 Then Return True
                Dim dateExtract As String = encStr.Substring(0, encStr.IndexOf(" "))
                dateExtract = dateExtract.Substring(4)
                Dim dt As Date = New Date()
                ' Example: with maxTrialDays 30 and a start 12 days ago, daysLeft is 18 and the
                ' trial is valid. A start date in the future gives a negative day count and counts
                ' as expired, and so does a date that does not parse.
                If Date.TryParse(dateExtract, dt) Then
                    daysLeft = maxTrialDays - (DateTime.Now - dt).Days
                    validatedate = dt.AddDays(maxTrialDays)
                    If ((DateTime.Now - dt).Days < 0) Then
                        result = True
                    ElseIf daysLeft < 0 Then
                        result = True
                    ElseIf DateTime.Compare(DateTime.Now, validatedate) > 0 Then
                        result = True
                    End If
                Else
                    result = True
                End If

            End If

            ' An expired trial is reset once for an upgraded version, in the same way as the date
            ' check above.
            If result AndAlso IsUpgrade(Application.ProductVersion.Replace(".", ""), GetVersion()) Then
                Try
                    File.Delete(configFileXml)
                    result = False
                    daysLeft = maxTrialDays
                Catch

                End Try

            End If

        End If


        Return result
    End Function

    ''' <summary>
    ''' Recheck expiration dates before a trial-limited feature runs. The /D extension was
    ''' handled once at start-up and is not repeated here. A check that fails counts as expired,
    ''' and an expired trial gets the same file size limits as at start-up.
    ''' </summary>
    Private Sub ᢄ()
        Dim expired As Boolean
        ' Clearing the flag makes IsTrialExpired take its date path instead of calling
        ' Extendtrialperiod again.
        extendTrial = False
        Try
            expired = IsTrialExpired(False)
        Catch
            expired = True
        End Try
        If expired Then
            IsTrialOver = True
            If Not IsRegistered Then
                MAXBIGFILESIZE = 500000
                MAXFILESIZE = 500000
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rechecks the trial before a trial-limited feature and tells the user when the trial
    ''' period is over and the feature's results are limited.
    ''' </summary>
    Private Sub DoTrialMsg()
        ᢄ()
        ' Checked after ᢄ, so the message reflects the check just made rather than the state at
        ' start-up.
        If IsTrialOver Then
            MessageBox.Show(maxTrialDays.ToString() & " Day Trial period has expired. Features are limited.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Returns the folder of the most recent file, which is the first line of the list. If the file
    ''' is empty or missing, the result is empty. If FileInfo rejects the line, the raw line is
    ''' returned because it was already assigned.
    ''' </summary>
    Private Function GetMRU() As String
        Dim mruItem As String = String.Empty
        Dim mrufile As String = LocalAppDataFolder + "\TaltenexRecentfiles.cfg"
        If File.Exists(mrufile) Then
            Try
                Using fileStream As New StreamReader(mrufile)

                    While Not fileStream.EndOfStream
                        mruItem = fileStream.ReadLine()
                        mruItem = New FileInfo(mruItem).DirectoryName
                        Exit While
                    End While

                    fileStream.Close()
                End Using
            Catch
            End Try
        End If
        Return mruItem
    End Function

    ''' <summary>
    ''' Fills the combo with every line of the recent-files file, newest first, and selects the top
    ''' entry. An empty file leaves no item at index 0, so the selection throws and the error
    ''' message is shown.
    ''' </summary>
    Private Sub PopulateMRU()
        Dim rectentFile As String = LocalAppDataFolder + "\TaltenexRecentfiles.cfg"
        If File.Exists(rectentFile) Then
            Try
                recentFilesCombo.BeginUpdate()
                Using fileStream As New StreamReader(rectentFile)
                    Dim mruItem As String

                    While Not fileStream.EndOfStream
                        mruItem = fileStream.ReadLine()
                        recentFilesCombo.Items.Add(mruItem)
                    End While

                    fileStream.Close()
                End Using
                recentFilesCombo.EndUpdate()
                recentFilesCombo.SelectedIndex = 0

            Catch msg As Exception
                MessageBox.Show("Unable to populate recent files combo" + Environment.NewLine + msg.Message, ErrorCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Moves the current file to the top of both the recent-files file and the combo, keeping at
    ''' most mrucap entries. Nothing happens when no file is loaded or the loaded file no longer
    ''' exists.
    ''' </summary>
    Private Sub UpdateMRU()
        Dim mrucap As Integer = 10
        If String.IsNullOrEmpty(xmlfile) OrElse Not File.Exists(xmlfile) Then
            Exit Sub
        End If
        Dim rectentFile As String = LocalAppDataFolder + "\TaltenexRecentfiles.cfg"
        Try
            If Not File.Exists(rectentFile) Then
                Using fileStream As New StreamWriter(rectentFile, False, System.Text.Encoding.UTF8)
                    fileStream.WriteLine(xmlfile)
                    fileStream.Close()
                End Using
                recentFilesCombo.Items.Add(xmlfile)
                recentFilesCombo.SelectedIndex = 0
            Else
                Dim strData As New List(Of String)

                Using fileStream As New StreamReader(rectentFile)

                    While Not fileStream.EndOfStream
                        strData.Add(fileStream.ReadLine())
                    End While

                    fileStream.Close()
                End Using

                Using sw As New StreamWriter(rectentFile, False, System.Text.Encoding.UTF8)
                    ' count rises for every old entry, including a skipped duplicate of xmlfile,
                    ' and the loop stops after nine old entries. The file therefore holds at most
                    ' ten lines: the current file plus up to nine earlier ones.
                    Dim count As Integer = 1
                    sw.WriteLine(xmlfile) 'write last loaded filename
                    For Each fn As String In strData 'then add the other values from strdata but not xmlfile name
                        If fn <> xmlfile Then
                            sw.WriteLine(fn)
                        End If
                        count += 1
                        If count >= mrucap Then
                            Exit For
                        End If
                    Next
                    sw.Close()
                End Using

                Dim idx As Integer = recentFilesCombo.FindStringExact(xmlfile)
                ' Index 0 means the file is already on top, so the list is left as it is.
                If idx > 0 Then 'file name exists and its not position zero
                    recentFilesCombo.Items.RemoveAt(idx)
                    recentFilesCombo.Items.Insert(0, xmlfile)
                ElseIf idx = -1 Then
                    recentFilesCombo.Items.Insert(0, xmlfile)
                End If
                ' Only one item is removed here, which is enough because at most one item was
                ' added.
                If recentFilesCombo.Items.Count > mrucap Then
                    recentFilesCombo.Items.RemoveAt(recentFilesCombo.Items.Count - 1)
                End If
                ' Mono keeps index 0 after Insert(0, ...), so 0 alone would leave the old text.
                recentFilesCombo.SelectedIndex = -1
                recentFilesCombo.SelectedIndex = 0
            End If
        Catch
        End Try
    End Sub

#If False Then
    ' Kept out of the build: nothing calls it, and GetParentIndex, CanExpand and SetExpandTag exist nowhere.
    Private Sub SetExpandTagsList(ByVal idx As Integer, ByVal bExpand As Boolean)
        Dim parent As Integer = GetParentIndex(idx)
        If parent < 0 Then
            Exit Sub
        End If

        Try
            For i As Integer = idx To topList.Items.Count - 2
                If Me.getnodeType(i) = "Element" AndAlso CanExpand(i) Then
                    SetExpandTag(i, bExpand)
                ElseIf getnodeType(i) = "EndElement" Then
                    SetExpandTag(i, bExpand)
                    If GetParentIndex(i) = parent Then
                        Exit For
                    End If
                End If
            Next
        Catch s As System.StackOverflowException
            ShowMessage(s.Message, ErrorCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch se As System.IndexOutOfRangeException
            ShowMessage(se.Message, ErrorCaption, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End If

    ''' <summary>
    ''' Index of the first non-blank row in topList, but only when the buffer starts at segment 0;
    ''' otherwise -1. If every row is blank, the result equals Items.Count.
    ''' </summary>
    Private Function GetTopListStart() As Integer
        If bufferedSegments(0) <> 0 Then
            Return -1
        End If

        Dim retvalue As Integer = 0
        While retvalue < topList.Items.Count
            If topList.Items(retvalue).ToString().Trim() <> String.Empty Then
                Exit While
            End If
            retvalue += 1
        End While
        Return retvalue
    End Function

    ''' <summary>
    ''' Index of the last non-blank row in topList, but only when the buffer ends at the last
    ''' segment; otherwise -1. If every row is blank, the result is also -1.
    ''' </summary>
    Private Function GetTopListEnd() As Integer
        If bufferedSegments(bufferedSegments.Count - 1) <> segmentCount Then
            Return -1
        End If

        Dim retvalue As Integer = topList.Items.Count - 1
        While retvalue >= 0
            If topList.Items(retvalue).ToString().Trim() <> String.Empty Then
                Exit While
            End If
            retvalue -= 1
        End While
        Return retvalue
    End Function

#If False Then
    ' Kept out of the build: nothing calls it, and GetParentIndex exists nowhere.
    Private Function NextExpandTag(ByVal nextIdx As Integer, ByVal topparent As Integer) As Integer
        Dim initIdx As Integer = nextIdx
        Dim parent As Integer = -1
        nextIdx += 1
        While nextIdx < topList.Items.Count
            If ExpandedState(nextIdx) Then
                Exit While
            End If
            parent = Me.GetParentIndex(nextIdx)
            If parent > -1 AndAlso parent <= topparent Then
                Exit While
            End If
            nextIdx += 1
        End While

        If nextIdx >= topList.Items.Count Then
            nextIdx = initIdx - 1
            While nextIdx >= 0
                If ExpandedState(nextIdx) Then
                    Exit While
                End If
                parent = Me.GetParentIndex(nextIdx)
                If parent > -1 AndAlso parent <= topparent Then
                    Exit While
                End If
                nextIdx -= 1
            End While
        End If

        Return nextIdx
    End Function
#End If

    ''' <summary>
    ''' Returns False only if the user chooses to keep reading. Otherwise it sets killAsync and
    ''' blocks this thread, checking every half second, until the reader clears AsyncReadRunning.
    ''' </summary>
    Private Function IsCloseTraversable() As Boolean
        If AsyncReadRunning Then
            If ShowMessage(xmlfile + " is still being read. Do you want to stop?", ErrorCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                Return False
            Else
                killAsync = True
                While AsyncReadRunning
                    Thread.Sleep(500)
                End While
                Return True
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reports the failure, unless it came from the XmlException path that handled its own
    ''' reporting. It then closes the open schema and validator sources and puts the scroll bar,
    ''' progress bar, dirty flag and cursor back to their idle state.
    ''' </summary>
    Private Sub ResetControls(ByVal caption As String)
        If errorTrace <> "LBFS XmlException" Then
            WriteErrorFile(New System.Exception(caption))
            Dim mdlg As New ErrorReport
            mdlg.ShowDialog()
        End If
        treeSchema.CloseSourceFile()

        If XmlValidator IsNot Nothing Then
            XmlValidator.CloseSourceFile()
        End If

        CancelQueryOrXpath()
        ' The value is set while the old minimum still applies, so it is always in range when the
        ' minimum is lowered afterwards.
        vsBar.Value = vsBar.Minimum
        vsBar.Minimum = 0
        StatusStripProgBar.Value = 0
        DataIsDirty = False
        Me.Cursor = Cursors.Default
    End Sub

#If False Then
    ' Kept out of the build: nothing calls it, and no editbox_* handler is ever added.
    Private Sub RemoveTreeeditHandlers()
        For i As Integer = 0 To treeDocument.Controls.Count - 1
            ' Controls are matched by type name and then cast to RichTextBox, so TalteNexTreeNode
            ' must derive from it or the cast throws.
            If treeDocument.Controls(i).GetType.Name = "TalteNexTreeNode" Then
                RemoveHandler CType(treeDocument.Controls(i), RichTextBox).KeyDown, AddressOf editbox_KeyDown
                RemoveHandler CType(treeDocument.Controls(i), RichTextBox).KeyUp, AddressOf editbox_keyup
                RemoveHandler CType(treeDocument.Controls(i), RichTextBox).Click, AddressOf editbox_click
                RemoveHandler CType(treeDocument.Controls(i), RichTextBox).Leave, AddressOf editbox_leave
                RemoveHandler CType(treeDocument.Controls(i), RichTextBox).DoubleClick, AddressOf editbox_doubleclick
                RemoveHandler CType(treeDocument.Controls(i), RichTextBox).MouseWheel, AddressOf editbox_mousewheel
            End If
        Next
    End Sub
#End If


#If False Then
    ' Kept out of the build: nothing calls it, and no schemaEdit_* handler is ever added.
    Private Sub RemoveSchemaEditHandlers()
        For i As Integer = 2 To lnNoPanel.Controls.Count - 1
            If i Mod 2 = 0 Then
                RemoveHandler lnNoPanel.Controls.Item(i).KeyUp, AddressOf schemaEdit_keyUp
                RemoveHandler lnNoPanel.Controls.Item(i).Enter, AddressOf schemaEdit_Enter
                RemoveHandler lnNoPanel.Controls.Item(i).TextChanged, AddressOf schemaEdit_TextChanged

                RemoveHandler lnNoPanel.Controls.Item(i).Leave, AddressOf schemaEdit_Leave
                RemoveHandler lnNoPanel.Controls.Item(i).KeyDown, AddressOf schemaEdit_keyDown
                RemoveHandler lnNoPanel.Controls.Item(i).Validating, AddressOf schemaEdit_Validating
            End If
        Next
    End Sub
#End If

#End Region


#Region "Licence"
    ''' <summary>
    ''' The licence types a key's checksum stands for. Misc.CheckSum gives 0 or 10 to 80, so no
    ''' entered key reaches either value: this build holds no licence values.
    ''' </summary>
    Friend Const ZSINGLEUSER As Integer = -101
    Friend Const ZSERVER As Integer = -202
    ''' <summary>
    ''' The key accepted by RegForm or read back from the licence file.
    ''' </summary>
    Friend Shared registrationKey As String = String.Empty
    ''' <summary>
    ''' The folder shared by all users, which holds licenseFolder.
    ''' </summary>
    Friend Shared ReadOnly commonAppFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    ''' <summary>
    ''' Set by getInstances and read by XFeaturesItems. It stays 0 until getInstances has run.
    ''' </summary>
    Private Shared instanceCount As Integer = 0

    ''' <summary>
    ''' The licence type of a key: ZSINGLEUSER or ZSERVER when the key decrypts and its last ten
    ''' digits give one of them, otherwise 0. Whatever DecryptKey throws makes the key invalid.
    ''' </summary>
    Private Shared Function LicenseTypeOfKey(ByVal key As String) As Integer
        If String.IsNullOrEmpty(key) Then Return 0
        Try
            Dim util As New Misc()
            Dim decoded As String = util.DecryptKey(key)
            ' A decoded string shorter than ten characters has no checksum part and gives 0.
            If decoded.Length >= 10 Then
                Dim licType As Integer = util.CheckSum(decoded.Substring(decoded.Length - 10))
                If licType = ZSINGLEUSER OrElse licType = ZSERVER Then
                    Return licType
                End If
            End If
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' True when the licence folder exists or can be made and a file can be written in it, and
    ''' an existing licence file can be opened for writing.
    ''' </summary>
    Friend Shared Function HasWritableCU() As Boolean
        If String.IsNullOrEmpty(licenseFolder) Then Return False
        Try
            Directory.CreateDirectory(licenseFolder)
            ' A random file name keeps the probe from touching the licence file itself.
            Dim probe As String = Path.Combine(licenseFolder, Path.GetRandomFileName())
            File.WriteAllText(probe, String.Empty)
            File.Delete(probe)
            If File.Exists(licenseFile) Then
                ' FileMode.Open with read-write access checks that the licence file is not locked
                ' or read-only without changing its content.
                Using fs As New FileStream(licenseFile, FileMode.Open, FileAccess.ReadWrite)
                    fs.Close()
                End Using
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes registrationKey, its licence type and this version to the licence file. The key is
    ''' checked again here: an invalid key is never written, and False is returned.
    ''' </summary>
    Friend Shared Function Save_CU_License_Settings() As Boolean
        Dim licType As Integer = LicenseTypeOfKey(registrationKey)
        If licType = 0 OrElse String.IsNullOrEmpty(licenseFile) Then Return False
        Try
            Directory.CreateDirectory(licenseFolder)
            Dim xws As New XmlWriterSettings()
            xws.Indent = True
            ' XmlWriter.Create replaces any existing licence file completely.
            Using writer As XmlWriter = XmlWriter.Create(licenseFile, xws)
                writer.WriteStartElement("License")
                writer.WriteElementString("Key", registrationKey)
                writer.WriteElementString("Type", licType.ToString())
                ' The full version string, dots included, is stored because
                ' Load_CU_License_Settings compares it exactly with Application.ProductVersion.
                writer.WriteElementString("Version", Application.ProductVersion)
                writer.WriteEndElement()
                writer.Flush()
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the licence file back. Only a key that validates again, stored for this version,
    ''' sets registrationKey, licenseType and IsRegistered; the file existing proves nothing.
    ''' </summary>
    Friend Shared Sub Load_CU_License_Settings()
        If String.IsNullOrEmpty(licenseFile) OrElse Not File.Exists(licenseFile) Then Return
        Try
            Dim xmldoc As New XmlDocument()
            xmldoc.XmlResolver = Nothing
            xmldoc.Load(licenseFile)
            ' Both paths start at the root, so a file whose root element is not License loads
            ' nothing.
            Dim keyNode As XmlNode = xmldoc.SelectSingleNode("/License/Key")
            Dim versionNode As XmlNode = xmldoc.SelectSingleNode("/License/Version")
            If keyNode Is Nothing OrElse versionNode Is Nothing Then Return
            ' A licence is registered for each new version installed.
            If versionNode.InnerText <> Application.ProductVersion Then Return
            Dim licType As Integer = LicenseTypeOfKey(keyNode.InnerText)
            If licType <> 0 Then
                registrationKey = keyNode.InnerText
                licenseType = licType
                IsRegistered = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shows the loaded licence in the main window: a registered copy drops the trial title.
    ''' </summary>
    Friend Shared Sub UpdateCU()
        If Not IsRegistered Then Return
        ' Every open Form1 gets the plain product title, so more than one main window is updated
        ' alike.
        For Each openForm As Form In Application.OpenForms
            If TypeOf openForm Is Form1 Then
                openForm.Text = Application.ProductName & " " & Application.ProductVersion
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts the running copies of this program for the registration request.
    ''' </summary>
    Friend Shared Sub getInstances()
        Try
            ' The count includes this process. If the process query fails, the count is taken as
            ' 1.
            instanceCount = Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length
        Catch
            instanceCount = 1
        End Try
    End Sub

    ''' <summary>
    ''' The features in use, sent with the registration request: the options that are on and the
    ''' number of running copies found by getInstances.
    ''' </summary>
    Friend Shared Function XFeaturesItems() As String
        ' Items come in a fixed order, with the instance count always last. Example: with XmlPaths
        ' and OptimizeParsing on and two copies running, the result is
        ' XmlPaths,OptimizeParsing,Instances:2.
        Dim items As New List(Of String)
        If ProcessXmlPaths Then items.Add("XmlPaths")
        If ShowXmlPathTooltip Then items.Add("XmlPathTooltip")
        If IsValidateOnOpen Then items.Add("ValidateOnOpen")
        If OptimizeParsing Then items.Add("OptimizeParsing")
        items.Add("Instances:" & instanceCount.ToString())
        Return String.Join(",", items.ToArray())
    End Function
#End Region

End Class
