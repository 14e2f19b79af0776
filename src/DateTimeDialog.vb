''' <summary>
''' Options of Convert DateTime: which dates and times found in the text are converted to the XML
''' (ISO 8601) form, and whether the date or the time part is left out of the converted value. On
''' OK the choices are left in the Form1 DTR fields that ConvertDateToXml and GetIsoFormat read.
''' </summary>
Partial Public Class DateTimeDialog
    Inherits Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub DateTimeDialog_Load(ByVal sender As Object, ByVal e As EventArgs)
        Me.CenterToParent()
        rbDateOnly.Checked = Form1.DTRDateOnly
        rbTimeOnly.Checked = Form1.DTRTimeOnly
        rbDateAndTime.Checked = Form1.DTRDateAndTime
        rbDateOrTime.Checked = Form1.DTRDateOrTime OrElse Not (Form1.DTRDateOnly OrElse Form1.DTRTimeOnly OrElse Form1.DTRDateAndTime)
        chkRemoveDate.Checked = Form1.DTRRemoveDate
        chkRemoveTime.Checked = Form1.DTRRemoveTime
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        If chkRemoveDate.Checked AndAlso chkRemoveTime.Checked Then
            MessageBox.Show("Leaving out both the date and the time would leave nothing.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Form1.DTRDateOnly = rbDateOnly.Checked
        Form1.DTRTimeOnly = rbTimeOnly.Checked
        Form1.DTRDateAndTime = rbDateAndTime.Checked
        Form1.DTRDateOrTime = rbDateOrTime.Checked
        Form1.DTRRemoveDate = chkRemoveDate.Checked
        Form1.DTRRemoveTime = chkRemoveTime.Checked
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
