''' <summary>
''' Tests the enumerators of both list classes. For Each must walk items across block boundaries in
''' order. An enumerator taken before a change must refuse to go on. Reset must restart it, and
''' Current must be invalid at both ends. Most cases run once per class through Lists.Both, whose
''' small blocks spread a few items over several blocks.
''' </summary>
Public Class EnumeratorTests

    <Fact>
    Public Sub ForEachVisitsEveryItemOfEveryBlockInOrder()
        Dim plain As New LinkedArray(4)
        ' Ten items spread over several small blocks, so each enumerator must step from one block
        ' into the next without skipping or repeating.
        Dim typed As New Generic.LinkedArray(Of Integer)(4, 3)
        Dim fromPlain As New List(Of Object)
        Dim fromTyped As New List(Of Integer)
        Filled(plain, 10)
        Filled(typed, 10)

        For Each item In plain
            fromPlain.Add(item)
        Next
        For Each item In typed
            fromTyped.Add(item)
        Next

        Assert.Equal(Enumerable.Range(0, 10).Cast(Of Object)(), fromPlain)
        Assert.Equal(Enumerable.Range(0, 10), fromTyped)
    End Sub

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub AChangeAfterTheEnumeratorIsMadeMakesMoveNextAndResetThrow(list As IList)
        Filled(list, 6)
        Dim items = list.GetEnumerator()

        ' Setting an item counts as a change even though Count stays at six.
        list(5) = 7

        Assert.Throws(Of InvalidOperationException)(Function() items.MoveNext())
        Assert.Throws(Of InvalidOperationException)(Sub() items.Reset())
    End Sub

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub ResetStartsOver(list As IList)
        Dim items = Filled(list, 6).GetEnumerator()
        items.MoveNext()
        items.MoveNext()

        items.Reset()

        Assert.True(items.MoveNext())
        Assert.Equal(0, items.Current)
    End Sub

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub CurrentThrowsBeforeTheStartAndAfterTheEnd(list As IList)
        Dim items = Filled(list, 5).GetEnumerator()

        ' Current is invalid before the first MoveNext, and again once MoveNext has returned
        ' False.
        Assert.Throws(Of InvalidOperationException)(Function() items.Current)
        While items.MoveNext()
        End While
        Assert.Throws(Of InvalidOperationException)(Function() items.Current)
    End Sub

End Class
