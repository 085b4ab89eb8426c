''' <summary>
''' Both list classes, with small blocks so that a few items spread over several blocks.
''' </summary>
Public Module Lists

    Public Function Both() As IEnumerable(Of Object())
        Return {New Object() {New LinkedArray(4)}, New Object() {New Generic.LinkedArray(Of Integer)(4, 3)}}
    End Function

    Public Function Filled(list As IList, count As Integer) As IList
        For i = 0 To count - 1
            list.Add(i)
        Next
        Return list
    End Function

End Module
