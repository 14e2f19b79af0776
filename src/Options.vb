' Lets the user view and change the application's settings, which are held as members of Form1.
' Options_Load copies each Form1 setting into a control. btnOK_Click writes every control back to
' Form1 and then calls Form1.SaveConfiguration. Cancel and the reset handlers never touch Form1,
' so their changes last only until OK. The CheckedChanged handlers clear options that conflict
' with each other, but only when the user changes the focused checkbox.
Imports System.Text
Imports System.Windows.Forms
Imports System.IO

Public Class Options
    Private Sub Options_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.KeyPreview = True
        Me.CenterToParent()

        ' Checked means a double quote, unchecked a single quote, matching how btnOK_Click writes
        ' quoteChr back.
        Me.chkQuoteChar.Checked = (Form1.quoteChr = """")

        ' Only these three BodyName values select a radio button here. For any other encoding this
        ' code checks none, and btnOK_Click's If chain has no Else, so defaultEnc then stays as it
        ' was.
        If Form1.defaultEnc.BodyName = "utf-8" Then
            Me.rbutf8.Checked = True
        ElseIf Form1.defaultEnc.BodyName = "utf-16" Then
            Me.rbutf16.Checked = True
        ElseIf Form1.defaultEnc.BodyName = "iso-8859-1" Then
            Me.rbiso8859.Checked = True
        End If

        Me.chkInsertNewline.Checked = Form1.InsertNewline
        Me.chkOptimizeParsing.Checked = Form1.OptimizeParsing
        Me.chkIllegal.Checked = Form1.AllowIllegalChars
        Me.chkAllowUndeclaredEntity.Checked = Form1.AllowUndeclaredEntity

        Me.chkDisplayXmlPaths.Checked = Form1.ProcessXmlPaths
        Me.chkXmlPathTooltip.Checked = Form1.ShowXmlPathTooltip

        Me.chkProhibitDtd.Checked = Form1.ProhibitDtd
        Me.chkIgnoreDtd.Checked = Form1.IgnoreDtdValidate
        Me.chkProcessInlineSchemas.Checked = Form1.ProcessInlineSchema
        Me.chkProcessSchemaLocation.Checked = Form1.ProcessSchemaLocation
        Me.chkProcessIdentityConstraints.Checked = Form1.ProcessIdentityConstraints
        Me.chkAllowXmlAttributes.Checked = Form1.AllowXmlAttributes
        ' Index 0 is the preset that btnReset_Click treats as high security.
        Me.cbResetSchemaOptions.SelectedIndex = 0
        Me.chkValidateOnOpen.Checked = Form1.IsValidateOnOpen

        Me.tipOptions.SetToolTip(Me.chkOptimizeParsing, "Use before opening XML with a large number of unique node names. See Help - Options for details.")
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If Me.chkQuoteChar.Checked = True Then
            Form1.quoteChr = """"
        Else
            Form1.quoteChr = "'"
        End If
        If Me.rbutf8.Checked = True Then
            ' UTF8Encoding(True, False) writes a byte order mark and does not throw on invalid
            ' bytes.
            Form1.defaultEnc = New System.Text.UTF8Encoding(True, False)
        ElseIf Me.rbutf16.Checked = True Then
            ' UnicodeEncoding(False, True) is little-endian and writes a byte order mark.
            Form1.defaultEnc = New System.Text.UnicodeEncoding(False, True)
        ElseIf Me.rbiso8859.Checked = True Then
            Form1.defaultEnc = System.Text.Encoding.GetEncoding("iso-8859-1")

        End If

        If Me.chkInsertNewline.Checked = True Then
            Form1.InsertNewline = True
        Else
            Form1.InsertNewline = False
        End If

        If Me.chkOptimizeParsing.Checked = True Then
            Form1.OptimizeParsing = True
        Else
            Form1.OptimizeParsing = False
        End If
        If Me.chkIllegal.Checked = True Then
            Form1.AllowIllegalChars = True
        Else
            Form1.AllowIllegalChars = False
        End If
        If Me.chkAllowUndeclaredEntity.Checked = True Then
            Form1.AllowUndeclaredEntity = True
        Else
            Form1.AllowUndeclaredEntity = False
        End If

        ' This must run before ProcessXmlPaths is overwritten below, because it tests the old
        ' value. Only a switch from off to on deletes the ".stb" file next to Form1.xmlfile, and
        ' any delete failure is silently ignored.
        If Me.chkDisplayXmlPaths.Checked = True Then
            If Form1.ProcessXmlPaths = False Then
                Dim savfil As String
                savfil = Form1.xmlfile & ".stb"
                Try
                    If File.Exists(savfil) Then
                        File.Delete(savfil)
                    End If
                Catch
                End Try
            End If
        End If

        If Me.chkDisplayXmlPaths.Checked = True Then
            Form1.ProcessXmlPaths = True
        Else
            Form1.ProcessXmlPaths = False
        End If

        If Me.chkXmlPathTooltip.Checked = True Then
            Form1.ShowXmlPathTooltip = True
        Else
            Form1.ShowXmlPathTooltip = False
        End If

        If Me.chkProhibitDtd.Checked = True Then
            Form1.ProhibitDtd = True
        Else
            Form1.ProhibitDtd = False
        End If

        If Me.chkIgnoreDtd.Checked = True Then
            Form1.IgnoreDtdValidate = True
        Else
            Form1.IgnoreDtdValidate = False
        End If

        If Me.chkProcessInlineSchemas.Checked = True Then
            Form1.ProcessInlineSchema = True
        Else
            Form1.ProcessInlineSchema = False
        End If
        If Me.chkProcessSchemaLocation.Checked = True Then
            Form1.ProcessSchemaLocation = True
        Else
            Form1.ProcessSchemaLocation = False
        End If
        If Me.chkProcessIdentityConstraints.Checked = True Then
            Form1.ProcessIdentityConstraints = True
        Else
            Form1.ProcessIdentityConstraints = False
        End If
        If Me.chkAllowXmlAttributes.Checked = True Then
            Form1.AllowXmlAttributes = True
        Else
            Form1.AllowXmlAttributes = False
        End If

        If Me.chkValidateOnOpen.Checked = True Then
            Form1.IsValidateOnOpen = True
        Else
            Form1.IsValidateOnOpen = False
        End If
        ' Persistence happens only after every Form1 field above has been assigned.
        Form1.SaveConfiguration()
        Me.Close()
    End Sub

    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ' Reset Security options based on selection 
        ' No effect until OK is clicked
        If (cbResetSchemaOptions.SelectedIndex = 0) Then
            ' High Security
            chkProcessIdentityConstraints.Checked = False
            chkProcessSchemaLocation.Checked = False
            chkProcessInlineSchemas.Checked = False
            chkProhibitDtd.Checked = True
        ElseIf (cbResetSchemaOptions.SelectedIndex = 1) Then
            chkProcessIdentityConstraints.Checked = True
            chkProcessSchemaLocation.Checked = True
            chkProcessInlineSchemas.Checked = True
            chkProhibitDtd.Checked = False

        End If

        ' This runs for every combo selection, including indices other than 0 and 1, which change
        ' nothing else. The focus guard in chkValidateOnOpen_CheckedChanged stops this change from
        ' raising its warnings.
        chkValidateOnOpen.Checked = False
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' No Form1 field is written, so all control edits made in the dialog are discarded.
        Me.Close()
    End Sub


    Private Sub Options_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.F1 Then
            ' The dialog is sent behind other windows before help opens. A new RichTextBox serves
            ' as the parent control for ShowHelp, and the help file is loaded from the
            ' application's startup folder.
            Me.SendToBack()
            Dim h As New System.Windows.Forms.RichTextBox
            Help.ShowHelp(h, System.Windows.Forms.Application.StartupPath & _
            "\taltenex.chm", HelpNavigator.KeywordIndex, "options")
        End If
        If e.Modifiers = (Keys.Control) Then
            If e.KeyCode = Keys.I Then
                If Me.chkAllowUndeclaredEntity.Focused Then
                    Me.chkIllegal.Visible = True
                End If
            End If
        End If
    End Sub

    Private Sub chkValidateOnOpen_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkValidateOnOpen.CheckedChanged
        ' test for incompatibility
        If Not Me.chkValidateOnOpen.Focused Then
            Exit Sub
        End If
        ' Each conflict is handled on its own: a warning is shown and the other checkbox is
        ' cleared, so one click can produce two messages.
        If (Me.chkValidateOnOpen.Checked = True And Me.chkAllowUndeclaredEntity.Checked = True) Then
            MessageBox.Show("Allow undeclared entities option is checked which is not compatible with Validation on file open.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.chkAllowUndeclaredEntity.Checked = False
        End If
        If (Me.chkValidateOnOpen.Checked = True And Me.chkOptimizeParsing.Checked = True) Then
            MessageBox.Show("Optimize Parsing option is checked: if the schema references a namespace, validation will not work properly.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.chkOptimizeParsing.Checked = False
        End If
    End Sub

    Private Sub chkIgnoreDTD_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkIgnoreDtd.CheckedChanged
        ' The same focus guard applies here, so chkResetIgnoreDTD_CheckedChanged setting this box
        ' does not trigger the warning.
        If Not Me.chkIgnoreDtd.Focused Then
            Exit Sub
        End If
        If (Me.chkIgnoreDtd.Checked = True And Me.chkProcessSchemaLocation.Checked = True) Then
            MessageBox.Show("Process schema location hints option is checked which is not compatible with Ignore DTD.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.chkProcessSchemaLocation.Checked = False
        End If


    End Sub

    Private Sub chkResetIgnoreDTD_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkResetIgnoreDTD.CheckedChanged
        ' Only checking the box applies the preset, and unchecking it changes nothing. Because
        ' schema location hints are cleared directly, the Ignore DTD conflict is resolved without
        ' a warning.
        If Me.chkResetIgnoreDTD.Checked = True Then
            Me.chkProhibitDtd.Checked = False
            Me.chkIgnoreDtd.Checked = True
            Me.chkProcessSchemaLocation.Checked = False

        End If
    End Sub
End Class
