''' <summary>
''' Runs the console speed test on a LinkedArray while capturing console output. It then checks that
''' a timing line was printed for every step and that the list is empty afterwards.
''' </summary>
Public Class BenchmarkTests

    <Fact>
    Public Sub TestPrintsEveryStepAndEmptiesTheList()
        Dim list As New LinkedArray(2220)
        Dim output As New IO.StringWriter
        Dim previous = Console.Out

        ' Output goes to the writer. The Finally block restores the earlier writer, so a failing
        ' run cannot leave later tests writing into it.
        Console.SetOut(output)
        Try
            Module1.Test("LinkedArray", list)
        Finally
            Console.SetOut(previous)
        End Try

        Dim printed = output.ToString()
        Assert.Contains("*** Test speed of LinkedArray ****", printed)
        For Each stepName In {"Append 100,000 items at the end", "Remove last item 100,000 times",
                              "Insert 100,000 items at the beginning", "Remove first object 100,000 times",
                              "Insert 100,000 items at a random position", "Get 100,000 items",
                              "ForEach enumerator", "Remove items randomly", "Total"}
            ' Each line must be the step name, optional dots, a colon, spaces, a number and "sec".
            ' The optional carriage return lets Windows line endings match in multiline mode.
            Assert.Matches("(?m)^" & Text.RegularExpressions.Regex.Escape(stepName) & "\.*: +[0-9.,]+ sec\r?$", printed)
        Next
        Assert.Equal(0, list.Count)
    End Sub

End Class
