' A Label that holds an integer key, given at construction and readable or replaceable later
' through linkedXmlKey.
Partial Class ExpandButton
    Inherits Label
    Private _linkedXmlKey As Integer
    Friend Sub New(ByVal linkedXmlKey As Integer)
        Me._linkedXmlKey = linkedXmlKey
        InitializeComponent()
    End Sub
    Friend Property linkedXmlKey() As Integer
        Get
            Return Me._linkedXmlKey
        End Get
        Set(ByVal Value As Integer)
            Me._linkedXmlKey = Value
        End Set
    End Property
End Class
