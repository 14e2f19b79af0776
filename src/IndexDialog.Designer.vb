Partial Friend Class IndexDialog
    Inherits System.Windows.Forms.Form
    Private components As System.ComponentModel.IContainer
    Private btnCancel As New System.Windows.Forms.Button
    Private Label1 As New System.Windows.Forms.Label

    '----------------------------------------------------------------------
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    '----------------------------------------------------------------------
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container

        btnCancel = New System.Windows.Forms.Button()
        Label1 = New System.Windows.Forms.Label()
        SuspendLayout()
        '
        'btnCancel
        '
        btnCancel.Location = New System.Drawing.Point(50, 50)
        btnCancel.Size = New System.Drawing.Size(125, 30)
        btnCancel.Name = "btnCancel"
        btnCancel.Text = "Cancel"
        AddHandler btnCancel.Click, AddressOf btnCancelClick
        AddHandler btnCancel.KeyPress, AddressOf btnCancelKeyPress

        '
        'Label1
        '
        Label1.Location = New System.Drawing.Point(50, 25)
        Label1.Size = New System.Drawing.Size(75, 20)
        Label1.Name = "Label1"
        Label1.Text = ""
        '
        'ClientSize
        '
        ClientSize = New System.Drawing.Size(200, 118)
        Name = "IndexDialog"
        Text = "Processing"
        ControlBox = False
        CenterToParent()
        KeyPreview = True

        Controls.AddRange(New System.Windows.Forms.Control() {Me.btnCancel, _
                    Me.Label1})
        ResumeLayout(False)

    End Sub 'InitializeComponent 

End Class
