''' <summary>
''' Tests the IList members of both list classes, mostly through Lists.Both so each case runs once
''' per class. Filled adds 0, 1, 2 and so on, so the expected contents can be written out directly.
''' A few tests use the generic class alone: for its Boolean Remove, its typed CopyTo and ToArray,
''' and its mLists field, which holds the blocks and shows when removals join or drop them.
''' </summary>
Public Class ListTests

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub AddAppendsAndReturnsTheNewPosition(list As IList)
        For i = 0 To 5
            Assert.Equal(i, list.Add(i * 10))
        Next

        Assert.Equal(6, list.Count)
        Assert.Equal(50, list(5))
    End Sub

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub InsertPutsTheItemBeforeTheOneAtIndex(list As IList)
        Filled(list, 3).Insert(1, 9)

        Assert.Equal(New Object() {0, 9, 1, 2}, list.Cast(Of Object)())
    End Sub

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub InsertSplitsAFullBlockAppendsAtCountAndThrowsPastCount(list As IList)
        Filled(list, 4)

        ' From 0,1,2,3, inserting 8 at position 3 gives 0,1,2,8,3. Inserting 9 at position 1 then
        ' gives 0,9,1,2,8,3. Inserting at Count appends 7. An index equal to Count is allowed, but
        ' Count + 1 must throw.
        list.Insert(3, 8)
        list.Insert(1, 9)
        list.Insert(list.Count, 7)

        Assert.Equal(New Object() {0, 9, 1, 2, 8, 3, 7}, list.Cast(Of Object)())
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() list.Insert(list.Count + 1, 6))
    End Sub

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub ItemGetsAndSetsByPosition(list As IList)
        Filled(list, 6)

        list(4) = 40

        Assert.Equal(40, list(4))
        Assert.Equal(5, list(5))
    End Sub

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub ItemAndRemoveAtOutOfRangeThrow(list As IList)
        Filled(list, 6)

        Assert.Throws(Of ArgumentOutOfRangeException)(Function() list(6))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() list(-1))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() list(6) = 0)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() list.RemoveAt(6))
    End Sub

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub RemoveAtDropsAnEmptiedBlock(list As IList)
        Filled(list, 9)

        For i = 1 To 4
            ' Removing position 4 four times takes out 4, 5, 6 and 7, which leaves 8 directly
            ' after 3.
            list.RemoveAt(4)
        Next

        Assert.Equal(New Object() {0, 1, 2, 3, 8}, list.Cast(Of Object)())
    End Sub

    <Fact>
    Public Sub RemoveAtJoinsBlocksWhoseSizesAddUpToLessThanTheMergeSize()
        Dim list As New Generic.LinkedArray(Of Integer)(4, 5)
        Filled(list, 10)

        ' Removing position 5 and then position 4 takes out the values 5 and 4. That leaves
        ' 0,1,2,3,6,7,8,9, still held in two blocks.
        list.RemoveAt(5)
        list.RemoveAt(4)
        Assert.Equal(2, list.mLists.Count)
        list.RemoveAt(0)
        list.RemoveAt(0)
        list.RemoveAt(0)
        Assert.Equal(2, list.mLists.Count)
        ' Removing position 1 takes out 6, leaving 3,7,8,9. Only at this point do the two blocks
        ' become one.
        list.RemoveAt(1)

        Assert.Equal(1, list.mLists.Count)
        Assert.Equal({3, 7, 8, 9}, list)
    End Sub

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub RemoveTakesOutTheFirstMatchOnly(list As IList)
        Filled(list, 6).Add(2)

        list.Remove(2)
        ' Removing a value that is not there leaves the list unchanged and does not throw.
        list.Remove(99)

        Assert.Equal(New Object() {0, 1, 3, 4, 5, 2}, list.Cast(Of Object)())
    End Sub

    <Fact>
    Public Sub GenericRemoveSaysWhetherItFoundTheValue()
        Dim list As New Generic.LinkedArray(Of Integer)(4, 3)
        Filled(list, 6)

        Assert.False(list.Remove(99))
        Assert.True(list.Remove(5))
        Assert.Equal(5, list.Count)
    End Sub

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub IndexOfAndContainsFindTheFirstPosition(list As IList)
        Filled(list, 6).Add(5)

        ' The value 5 sits at positions 5 and 6, and IndexOf must report the first.
        Assert.Equal(5, list.IndexOf(5))
        Assert.Equal(-1, list.IndexOf(99))
        Assert.True(list.Contains(5))
        Assert.False(list.Contains(99))
    End Sub

    <Theory, MemberData(NameOf(Lists.Both), MemberType:=GetType(Lists))>
    Public Sub ClearEmptiesTheList(list As IList)
        Filled(list, 6)
        Assert.Equal(6, list.Count)

        list.Clear()

        Assert.Equal(0, list.Count)
        Assert.Empty(list)
    End Sub

    <Fact>
    Public Sub CopyToWritesTheItemsInOrderFromIndex()
        Dim plain = Filled(New LinkedArray(4), 6)
        Dim typed As New Generic.LinkedArray(Of Integer)(4, 3)
        Filled(typed, 6)
        Dim plainCopy(7) As Object
        Dim typedCopy(7) As Integer

        plain.CopyTo(plainCopy, 2)
        typed.CopyTo(typedCopy, 2)

        ' Copying starts at index 2 and leaves the slots before it alone. Those slots keep Nothing
        ' in the Object array and 0 in the Integer array.
        Assert.Equal(New Object() {Nothing, Nothing, 0, 1, 2, 3, 4, 5}, plainCopy)
        Assert.Equal({0, 0, 0, 1, 2, 3, 4, 5}, typedCopy)
        Assert.Equal({0, 1, 2, 3, 4, 5}, typed.ToArray())
        ' The ArrayList constructor reads the generic list through the non-generic ICollection
        ' interface, so this checks that this path gives the same order.
        Assert.Equal(New Object() {0, 1, 2, 3, 4, 5}, New ArrayList(typed).ToArray())
    End Sub

End Class
