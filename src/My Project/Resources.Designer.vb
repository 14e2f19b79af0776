Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  The program's own strongly-typed resources (Resources.resx, compiled by resgen at build time).
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("TalteNex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property hugewave() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("hugewave"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property pen() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("pen"), Global.System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
