' Stores a list as an ordered chain of smaller List blocks, so an insert or removal shifts only
' the items of one block rather than the whole sequence. Each positional or value-based operation
' first maps its target to a block number and an offset inside that block, using InternalGetIndex
' for indexes and InternalSearch for values. Add and Insert grow blocks up to mArraySize, and
' Insert splits a full block in two. Remove and RemoveAt call InternalMerge afterwards to drop an
' empty block or join small neighbours. mCount caches the total across blocks, and mVersion
' changes on every mutation so LinkedArrayEnumerator can detect modification during a loop.
Imports System

Imports LinkedArrayCollection.Generic

Namespace Generic
Public Class LinkedArray(Of type)
    Implements IList(Of type)
    Implements System.Collections.IList

    ''' <summary>
    ''' Upper bound for a block: Add starts a new block once the last one holds this many items, and
    ''' Insert splits a block of this size in half before inserting.
    ''' </summary>
    Private Const DEFAULT_ARRAY_SIZE As Integer = 2220
    ''' <summary>
    ''' Two neighbouring blocks are joined only when their combined count stays strictly below this
    ''' value; with the defaults that is half the block size.
    ''' </summary>
    Private Const DEFAULT_MERGE_ARRAY_SIZE As Integer = 1110

    Private mArraySize As Integer
    Private mMergeArraySize As Integer
    ''' <summary>
    ''' Blocks in list order, whose concatenation is the collection's contents; Friend so the
    ''' enumerator can walk them directly.
    ''' </summary>
    Friend mLists As List(Of List(Of type))
    ''' <summary>
    ''' Sum of every block's Count, kept in step by each mutating method so Count and index checks
    ''' need no walk over the blocks.
    ''' </summary>
    Friend mCount As Integer
    ''' <summary>
    ''' Change counter compared by LinkedArrayEnumerator; Add, Insert, Remove, RemoveAt, Clear and
    ''' the indexed setter all increment it.
    ''' </summary>
    Friend mVersion As Integer

    ''' <summary>
    ''' Sizes are stored as given without checks; blocks are created lazily by Add and Insert, so a
    ''' new collection holds none.
    ''' </summary>
    Public Sub New(Optional ByVal arraySize As Integer = DEFAULT_ARRAY_SIZE, Optional ByVal mergeArraySize As Integer = DEFAULT_MERGE_ARRAY_SIZE)
        mArraySize = arraySize
        mMergeArraySize = mergeArraySize
        mLists = New List(Of List(Of type))
    End Sub

    ''' <summary>
    ''' Scans blocks front to back with List.IndexOf, adding each earlier block's Count to turn the
    ''' first match's offset into a global position; e.g. blocks of 2220 and 500 with the value at
    ''' offset 7 of the second give 2227. On a hit the ByRef outputs name the block and offset, as
    ''' Remove needs; on a miss it returns -1 and those outputs must not be used.
    ''' </summary>
    Private Function InternalSearch(ByVal value As type, ByRef index1 As Integer, ByRef list As List(Of type), ByRef index2 As Integer) As Integer
        Dim nbItems As Integer

        nbItems = 0
        For index1 = 0 To mLists.Count - 1
            list = mLists(index1)
            index2 = list.IndexOf(value)
            If index2 >= 0 Then
                Return nbItems + index2
            End If
            nbItems += list.Count
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Resolves a global index, returning False outside 0..mCount-1, and walks from the nearer end:
    ''' with blocks 2220, 2220, 560 (mCount 5000), index 100 is found at offset 100 of block 0 going
    ''' forward, while index 4500 is at least 2500, so the backward pass starts at c2 = 5000, gets
    ''' c1 = 4440 for the last block and returns offset 60.
    ''' </summary>
    Private Function InternalGetIndex(ByVal index As Integer, ByRef index1 As Integer, ByRef list As List(Of type), ByRef index2 As Integer) As Boolean
        Dim c1 As Integer
        Dim c2 As Integer

        If index < 0 OrElse index >= mCount Then
            Return False
        End If

        If index < mCount \ 2 Then
            c1 = 0
            For index1 = 0 To mLists.Count - 1
                list = mLists.Item(index1)
                c2 = c1 + list.Count
                If index < c2 Then
                    index2 = index - c1
                    Return True
                End If
                c1 = c2
            Next
        Else
            c2 = mCount
            For index1 = mLists.Count - 1 To 0 Step -1
                list = mLists.Item(index1)
                c1 = c2 - list.Count
                If index >= c1 Then
                    index2 = index - c1
                    Return True
                End If
                c2 = c1
            Next
        End If
        Return False
    End Function

    Public Sub Add(ByVal item As type) Implements System.Collections.Generic.ICollection(Of type).Add
        Dim list As List(Of type) = Nothing

        If mLists.Count > 0 Then
            list = mLists(mLists.Count - 1)
        End If

        ' Only the last block is examined, so appending never touches earlier blocks; with a size
        ' of 2220 the 2221st appended item opens a second block.
        If list Is Nothing OrElse list.Count >= mArraySize Then
            list = New List(Of type)
            mLists.Add(list)
        End If

        mVersion += 1
        mCount += 1
        list.Add(item)
    End Sub

    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of type).Clear, System.Collections.IList.Clear
        ' Each block is emptied before the outer list is cleared, and the version bump invalidates
        ' any open enumeration.
        For Each list As List(Of type) In mLists
            list.Clear()
        Next
        mLists.Clear()
        mVersion += 1
        mCount = 0
    End Sub

    Public Function Contains(ByVal item As type) As Boolean Implements System.Collections.Generic.ICollection(Of type).Contains
        ' Linear scan over all blocks through IndexOf, so cost grows with the position of the
        ' first match.
        Return (IndexOf(item) >= 0)
    End Function

    Public Sub CopyTo(ByVal array() As type, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of type).CopyTo
        ICollection_CopyTo(array, arrayIndex)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of type).Count, System.Collections.ICollection.Count
        Get
            Return mCount
        End Get
    End Property

    ''' <summary>
    ''' Tidies the block at index1 after a removal: an empty block is dropped, otherwise it is
    ''' joined to the previous and then the next block whenever each combined size stays below
    ''' mMergeArraySize. E.g. with 1110, a block cut to 500 beside a previous block of 600 makes
    ''' 1100 and merges; a following block of 20 would then give 1120 and stay apart. Callers pass
    ''' the block number found before removing.
    ''' </summary>
    Private Sub InternalMerge(ByVal index1 As Integer)
        Dim list1 As List(Of type), c1 As Integer
        Dim list0 As List(Of type), list2 As List(Of type)

        list1 = mLists(index1)
        c1 = list1.Count

        If c1 = 0 Then
            ' La liste est maintenant vide, on doit l'enlever
            mLists.RemoveAt(index1)

        Else
            ' Tentons de fusionner avec une des deux listes existantes: précédente ou suivante

            ' Liste précédente
            If index1 > 0 Then
                list0 = mLists(index1 - 1)
                If list0.Count + c1 < mMergeArraySize Then
                    ' Les deux listes peuvent être fusionnées
                    mLists.RemoveAt(index1)
                    list0.AddRange(list1)
                    ' index1 and list1 now point at the merged block, so the next-neighbour check
                    ' below compares against the combined count.
                    index1 -= 1
                    list1.Clear()
                    list1 = list0
                    c1 = list1.Count
                End If
            End If

            ' Liste suivante
            If index1 < mLists.Count - 1 Then
                list2 = mLists(index1 + 1)
                If c1 + list2.Count < mMergeArraySize Then
                    ' Les deux listes peuvent être fusionnées
                    mLists.RemoveAt(index1 + 1)
                    list1.AddRange(list2)
                    list2.Clear()
                End If
            End If
        End If
    End Sub

    Public Function Remove(ByVal item As type) As Boolean Implements System.Collections.Generic.ICollection(Of type).Remove
        Dim index1 As Integer, index2 As Integer, list As List(Of type) = Nothing

        ' Only the first match is removed; the block shrinks before InternalMerge so the merge
        ' sees its new count.
        If InternalSearch(item, index1, list, index2) >= 0 Then
            list.RemoveAt(index2)
            InternalMerge(index1)
            mVersion += 1
            mCount -= 1
            Return True
        End If

        Return False
    End Function

    Public Function IndexOf(ByVal item As type) As Integer Implements System.Collections.Generic.IList(Of type).IndexOf
        Return Me.InternalSearch(item, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Walks blocks keeping c1 as the first global index of the current block and c2 as one past
    ''' its end, then inserts into the first block with index &lt; c2. An index equal to a block's
    ''' c2 fails that test and goes to the head of the next block; after the loop, an index equal to
    ''' the total count is passed to Add and a larger one throws.
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal item As type) Implements System.Collections.Generic.IList(Of type).Insert
        Dim list As List(Of type) = Nothing
        Dim c1, c2 As Integer, index1 As Integer

        c1 = 0
        For index1 = 0 To mLists.Count - 1
            list = mLists(index1)
            c2 = c1 + list.Count
            If index = c2 Then
                ' Deux listes sont coalisées et l'index correspondant à la fin de la première
                ' L'élément doit être inséré dans la première liste
                index = c2
            End If
            If index < c2 Then
                ' A full block is split before inserting so no block exceeds mArraySize: with
                ' 2220, the 1110 items from offset 1110 on are copied into a new block placed
                ' right after it, leaving 1110 in the original.
                If list.Count >= mArraySize Then
                    ' Liste saturée, on la divise en deux
                    Dim list2 = New List(Of type)()
                    mLists.Insert(index1 + 1, list2)
                    Dim data() As type
                    ReDim data(list.Count - mArraySize \ 2 - 1)
                    list.CopyTo(list.Count - data.Length, data, 0, data.Length)
                    list2.AddRange(data)
                    list.RemoveRange(mArraySize \ 2, data.Length)

                    ' Déterminons dans quelle liste doit être inséré
                    c2 = c1 + list.Count
                    ' The recomputed c2 is the end of the shortened block; a larger index belongs
                    ' to the new block, whose first global index is that c2. E.g. c1 = 0 and index
                    ' 1500 give c2 = 1110, so the item goes to offset 390 of the new block.
                    If index > c2 Then
                        c1 = c2
                        list = list2
                    End If
                End If
                ' Converts to an offset inside the chosen block, so List.Insert shifts only that
                ' block's items.
                index -= c1
                mVersion += 1
                mCount += 1
                list.Insert(index, item)
                Return
            End If
            c1 = c2
        Next

        If index > c1 Then
            Throw New ArgumentOutOfRangeException("index", index, "Parameter out of range")
        Else
            ' L'index est à la fin de la liste, donc ajoutons
            Add(item)
        End If
    End Sub

    Default Public Property Item(ByVal index As Integer) As type Implements System.Collections.Generic.IList(Of type).Item
        Get
            Dim index2 As Integer, list As List(Of type) = Nothing

            ' Nothing discards the block number; reading needs only the block and offset.
            If InternalGetIndex(index, Nothing, list, index2) Then
                Return list(index2)
            End If

            Throw New ArgumentOutOfRangeException("index", index, "Parameter out of range")
        End Get
        Set(ByVal value As type)
            Dim index2 As Integer, list As List(Of type) = Nothing

            If InternalGetIndex(index, Nothing, list, index2) Then
                ' Overwriting counts as a change, so a running enumerator throws on its next step.
                mVersion += 1
                list(index2) = value
            Else
                Throw New ArgumentOutOfRangeException("index", index, "Parameter out of range")
            End If
        End Set
    End Property

    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of type).RemoveAt, System.Collections.IList.RemoveAt
        Dim index1 As Integer, index2 As Integer, list As List(Of type) = Nothing
        ' Unlike the indexer, the block number is kept because InternalMerge needs it.
        If InternalGetIndex(index, index1, list, index2) Then
            list.RemoveAt(index2)
            InternalMerge(index1)
            mVersion += 1
            mCount -= 1
        Else
            Throw New ArgumentOutOfRangeException("index", "ArgumentOutOfRange_Index")
        End If
    End Sub

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of type) Implements System.Collections.Generic.IEnumerable(Of type).GetEnumerator
        Return New LinkedArrayEnumerator(Of type)(Me)
    End Function

    Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Sub ICollection_CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        ' Each block copies itself, so any array that accepts the items will do, Object() included.
        For Each list As System.Collections.ICollection In mLists
            list.CopyTo(array, index)
            ' Each block starts where the previous one ended, so items land in list order from the
            ' caller's index.
            index += list.Count
        Next
    End Sub

#Region "System.Collections.IList Interface"
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            ' IsSynchronized reports False, and the block list doubles as the lock object handed
            ' to callers.
            Return mLists
        End Get
    End Property

    Public Function IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        Add(value)
        ' Add always appends, so the new item sits at the last position.
        Return mCount - 1
    End Function

    Public Function IList_Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        Return Contains(value)
    End Function

    Public Function IList_IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Return IndexOf(value)
    End Function

    Public Sub IList_Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        Insert(index, value)
    End Sub

    Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly, System.Collections.Generic.ICollection(Of type).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Private Property IListItem(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return Me.Item(index)
        End Get
        Set(ByVal value As Object)
            ' The Object is converted to the element type before the generic indexer stores it.
            Me.Item(index) = CType(value, type)
        End Set
    End Property

    Public Sub IList_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        Remove(value)
    End Sub

#End Region

End Class

End Namespace
