Imports System.ComponentModel

Partial Class ExpandButton
    Inherits Label
    Private lblExpand As Label
    Private components As System.ComponentModel.Container = Nothing
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
#Region "Designer Code"
    Private Sub InitializeComponent()
        Me.lblExpand = New System.Windows.Forms.Label
        Me.SuspendLayout()
        ' 
        'lblExpand
        ' 
        Me.lblExpand.BackColor = System.Drawing.Color.White
        Me.lblExpand.Name = "lblExpand"
        Me.Font = New Font("Courier New", Form1.fontSize, FontStyle.Regular)
        Me.lblExpand.TabIndex = 0
        Me.ResumeLayout(False)
    End Sub
#End Region
End Class
