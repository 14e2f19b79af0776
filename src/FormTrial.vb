' Presents the expired-trial notice. Load centers the form, hides the close and buy buttons, and
' fills the message label and store text box with purchase and contact wording. The buttons
' reappear only in T5_Shown, which runs once the form has first been displayed. There the buy
' button takes focus, so pressing Enter activates it.
Imports System.Math
Imports System.Xml.XPath
Imports System.Diagnostics.FileVersionInfo


Public Class FormTrial

    Private Sub FormTrial_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

        CenterToParent()
        ' Both buttons stay hidden until T5_Shown, so they are off screen until the notice itself
        ' has appeared.
        btnClose.Visible = False
        btnBuy.Visible = False

        lblMsg.Text = "Your TalteNex trial period has expired. It will function but with significant feature limits."

        ' Each paragraph is appended after two new lines, which leaves one blank line between
        ' paragraphs in the label.
        lblMsg.Text += Environment.NewLine & Environment.NewLine & "Please purchase at our online store. Most forms of payment are accepted including all major credit cards, PO, check, and others."

        lblMsg.Text += Environment.NewLine & Environment.NewLine & "Questions? Email us at the link below, or call us at 1-800-555-0100"

        txtStore.Text = "Purchase TalteNex at our online store." & Environment.NewLine & "All purchases have a 30 day 100% money-back guarantee"

    End Sub

    Private Sub T5_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs)

        btnClose.Visible = True
        btnBuy.Visible = True
        btnBuy.Focus()

    End Sub


    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Me.Close()

    End Sub

    Private Sub btnBuy_click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Hands the store address to the shell, which opens it in the default browser, while the
        ' close button only closes this form.
        System.Diagnostics.Process.Start("http://www.vendor.example")

    End Sub

    Private Sub linkEmail_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)

        System.Diagnostics.Process.Start("mailto: support@vendor.example")

    End Sub
End Class
