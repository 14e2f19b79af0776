''' <summary>
''' Reads available physical memory in megabytes from the Memory performance counter, converted to
''' an integer.
''' </summary>
Public Class perfCounter
    Protected ramCounter As System.Diagnostics.PerformanceCounter
    Friend Sub New()
        ramCounter = New System.Diagnostics.PerformanceCounter("Memory", "Available MBytes")

    End Sub

    Public Function Ram() As Integer
        Return Convert.ToInt32(ramCounter.NextValue())
    End Function
End Class
