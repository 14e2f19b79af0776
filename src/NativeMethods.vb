Imports System.Runtime.InteropServices

Public Class NativeMethods
    Private Declare Unicode Function IsDebuggerPresent Lib "kernel32.dll" _
                            () As Integer
    Private Sub New()
    End Sub
    ' Detects whether a native (unmanaged) debugger is attached to the process.
    Public Shared Function unmanagedDebuggerPresent() As Boolean
        ' Only a return of exactly 1 counts as a debugger being attached.
        Return IsDebuggerPresent = 1
    End Function
End Class
