Friend Class DateTimeRoutines
    Friend Class ParsedDateTime
    End Class
End Class
