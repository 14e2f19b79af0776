''' <summary>
''' Collects match strings and hands them out one at a time through Next, which moves a cursor that
''' starts at -1. Clear empties the list and resets the cursor so Next begins again at the first
''' item.
''' </summary>
Class XPathNoIndex
    Public Sub AddItem(ByVal elementCount As String)
        elementList.Add(elementCount.ToString)

    End Sub

    Public ReadOnly Property MatchCount() As Integer
        Get
            Return elementList.Count
        End Get
    End Property

    Public ReadOnly Property [Next]() As String
        Get
            ' For example, with two items Next returns index 0, then 1, then an empty string
            ' without moving the cursor.
            If currentMatchIndex + 1 >= MatchCount Then Return String.Empty
            currentMatchIndex += 1
            Return elementList(currentMatchIndex)
        End Get
    End Property

    Public Sub Clear()
        elementList.Clear()
        currentMatchIndex = -1
    End Sub

    Private elementList As New List(Of String)
    Public currentMatchIndex As Integer = -1

End Class
