Public Class SearchRTB
    Inherits Form
End Class
