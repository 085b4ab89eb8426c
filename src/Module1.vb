''' <summary>
''' Console benchmark that times the same sequence of list operations on several IList
''' implementations, NB_ITEMS items at a time, printing one timing line per step and a total. Each
''' step writes its label first and WriteResult completes the line with the elapsed seconds.
''' </summary>
Module Module1
    Const NB_ITEMS As Integer = 100000

    Public Sub Main()
        Menu()
    End Sub

    Public Sub Menu()

        Test("ArrayList", New ArrayList)
        Test("List(Of Integer)", New List(Of Integer))
        Test("LinkedArray", New LinkedArray(2220))
        ' Uses the default block and merge sizes.
        Test("LinkedArray(Of Integer)", New Generic.LinkedArray(Of Integer))
        Console.Write("Program completed. Press a key to exit")
        Console.ReadKey()
    End Sub

    Public Sub Test(ByVal TestName As String, ByVal l As IList)
        Dim start As Date
        Console.WriteLine("*** Test speed of " & TestName & " ****")
        start = Now

        ' Order matters: RemoveLast empties what Append built, RemoveFirst what InsertFirst built,
        ' and RemoveRandom drains the list RunEnumerator filled.
        Append(l)
        RemoveLast(l)
        InsertFirst(l)
        RemoveFirst(l)
        InsertRandom(l)
        FetchItems(l)
        RunEnumerator(l)
        RemoveRandom(l)
        l.Clear()

        Console.Write("Total")
        ' The total also counts the untimed filling in FetchItems and RunEnumerator and all
        ' console output.
        WriteResult(Now.Subtract(start))
        Console.WriteLine()
    End Sub

    ''' <summary>
    ''' Pads with dots up to column 45 and right-aligns the time in 12 characters; e.g. 1.5 seconds
    ''' formats as "1.500 sec" (9 characters) and gets 3 leading spaces.
    ''' </summary>
    Private Sub WriteResult(ByVal ts As TimeSpan)
        Dim s As String
        s = ts.TotalSeconds.ToString("#,##0.000 sec")
        If Console.CursorLeft < 45 Then
            Console.Write(StrDup(45 - Console.CursorLeft, "."))
        End If
        If s.Length < 12 Then s = Space(12 - s.Length) & s
        Console.WriteLine(":" & s)
    End Sub

#Region "tests"
    Public Sub Append(ByVal l As IList)
        Dim i As Integer
        Dim start As Date

        l.Clear()
        Console.Write("Append {0} items at the end", NB_ITEMS.ToString("#,##0"))
        start = Now
        For i = 1 To NB_ITEMS
            l.Add(i)
        Next
        WriteResult(Now.Subtract(start))
    End Sub

    Public Sub InsertFirst(ByVal l As IList)
        Dim i As Integer
        Dim start As Date

        l.Clear()
        Console.Write("Insert {0} items at the beginning", NB_ITEMS.ToString("#,##0"))
        start = Now
        For i = 1 To NB_ITEMS
            l.Insert(0, i)
        Next
        WriteResult(Now.Subtract(start))
    End Sub

    Public Sub InsertRandom(ByVal l As IList)
        Dim i As Integer, pos As Integer
        Dim start As Date, rand As Random

        l.Clear()
        Console.Write("Insert {0} items at a random position", NB_ITEMS.ToString("#,##0"))
        start = Now
        rand = New Random
        For i = 1 To NB_ITEMS
            ' Random.Next(Count) yields 0..Count-1, and 0 for an empty list, so each position
            ' refers to an existing item or the start.
            pos = rand.Next(l.Count)
            l.Insert(pos, i)
        Next
        WriteResult(Now.Subtract(start))
    End Sub

    Public Sub FetchItems(ByVal l As IList)
        Dim i As Integer, tmp As Object
        Dim start As Date

        l.Clear()
        Console.Write("Get {0} items", NB_ITEMS.ToString("#,##0"))
        ' Filling happens before start is taken, so only the indexed reads are timed.
        For i = 1 To NB_ITEMS
            l.Add(i)
        Next
        start = Now
        For i = 1 To NB_ITEMS
            tmp = l(i - 1)
        Next
        WriteResult(Now.Subtract(start))
    End Sub

    Public Sub RemoveLast(ByVal l As IList)
        Dim start As Date

        Console.Write("Remove last item {0} times", NB_ITEMS.ToString("#,##0"))
        start = Now
        ' Each pass removes the current last position until the list left by Append is empty.
        Do While l.Count > 0
            l.RemoveAt(l.Count - 1)
        Loop
        WriteResult(Now.Subtract(start))
    End Sub

    Public Sub RemoveFirst(ByVal l As IList)
        Dim start As Date

        Console.Write("Remove first object {0} times", NB_ITEMS.ToString("#,##0"))
        start = Now
        Do While l.Count > 0
            ' Removing position 0 each time shifts every remaining item in a plain list, which
            ' this step measures.
            l.RemoveAt(0)
        Loop
        WriteResult(Now.Subtract(start))
    End Sub

    Public Sub RemoveRandom(ByVal l As IList)
        Dim start As Date, rand As Random, pos As Integer

        Console.Write("Remove items randomly", NB_ITEMS.ToString("#,##0"))
        start = Now
        rand = New Random

        Do While l.Count > 0
            pos = rand.Next(l.Count)
            l.RemoveAt(pos)
        Loop
        WriteResult(Now.Subtract(start))
    End Sub

    Public Sub RunEnumerator(ByVal l As IList)
        Dim obj
        Dim start As Date

        l.Clear()
        Console.Write("ForEach enumerator")
        ' As in FetchItems, the list is filled before timing starts, so only the For Each loop is
        ' measured.
        For i = 1 To NB_ITEMS
            l.Add(i)
        Next
        start = Now
        For Each obj In l
        Next
        WriteResult(Now.Subtract(start))
    End Sub
#End Region

End Module
