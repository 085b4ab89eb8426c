' Stores a growing sequence of objects as an ordered series of ArrayList chunks, so inserting in
' the middle shifts only the items of one chunk. Add fills the last chunk up to the chunk size and
' then opens a new one, while Insert splits a full chunk in two before inserting. Lookups by
' position go through InternalGetIndex and lookups by value go through InternalSearch, and both
' hand back the chunk and the offset inside it so callers can edit that chunk directly. The
' running count and a version number are kept beside the chunks and read by LinkedArrayEnumerator,
' which fails once the version changes.
Imports System.Collections.Generic

''' <summary>
''' A linked list of array lists
''' </summary>
Public Class LinkedArray : Implements IList

  ''' <summary>
  ''' Largest number of items a chunk holds before Add opens a new chunk or Insert splits it.
  ''' </summary>
  Const DEFAULT_ARRAY_SIZE As Integer = 2220

  ''' <summary>
  ''' Chunk capacity for this instance; a split leaves half of it, rounded down, in the first chunk.
  ''' </summary>
  Dim mArraySize As Integer

    Public Sub New(Optional ByVal arraySize As Integer = DEFAULT_ARRAY_SIZE)

        mArraySize = arraySize

        mLists = New List(Of ArrayList)

    End Sub

    ''' <summary>
    ''' Copies one chunk after another, advancing the target index by each chunk's size so the items
    ''' land contiguously in list order.
    ''' </summary>
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo

        For Each list As ArrayList In Me.mLists
            list.CopyTo(array, index)
            index += list.Count
        Next

    End Sub

    Public ReadOnly Property Count As Integer Implements System.Collections.ICollection.Count
        Get

            Return mCount

        End Get
    End Property

    Public ReadOnly Property IsSynchronized As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get

            Return False

        End Get
    End Property

    Public ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
        Get

            Return mLists

        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        Return New LinkedArrayEnumerator(Me)

    End Function

    ''' <summary>
    ''' The new item always goes at the end, so its position is the count minus one.
    ''' </summary>
    Public Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add

        Dim list As ArrayList = Nothing

        If mLists.Count > 0 Then
            list = mLists(mLists.Count - 1)
        End If
        ' A new chunk is added when there are no chunks or the last one is full; earlier chunks
        ' with free space are not refilled here.
        If list Is Nothing OrElse list.Count >= mArraySize Then
            list = New ArrayList
            mLists.Add(list)
        End If

        ' Bumping the version makes any enumerator created before this change throw.
        mVersion += 1
        mCount += 1

        list.Add(value)

        Return mCount - 1

    End Function

    Public Sub Clear() Implements System.Collections.IList.Clear

        For Each list As ArrayList In Me.mLists
            list.Clear()
        Next

        mLists.Clear()

        mVersion += 1
        mCount = 0

    End Sub

    Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains

        Return (Me.IndexOf(value) >= 0)

    End Function

    Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf

        Return InternalSearch(value)

    End Function

    ''' <summary>
    ''' Scans the chunks in order and adds up the sizes of those skipped, so the first match is
    ''' reported as a position in the whole collection. The ByRef outputs give Remove the chunk
    ''' index, the chunk and the offset. A value not found in any chunk gives -1.
    ''' </summary>
    Private Function InternalSearch(ByVal value As Object, Optional ByRef index1 As Integer = 0, Optional ByRef list As ArrayList = Nothing, Optional ByRef index2 As Integer = 0) As Integer

        Dim pos As Integer = 0

        For index1 = 0 To mLists.Count - 1
            list = mLists(index1)
            index2 = list.IndexOf(value)
            If index2 >= 0 Then
                Return pos + index2
            End If
            pos += list.Count
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Maps a position to a chunk and an offset. Positions in the first half are found by walking
    ''' from the front, and the others by walking from the back. For example, with chunk sizes 4, 4
    ''' and 2 and index 7 of 10, the backward walk skips the last chunk, which starts at 8, and
    ''' stops in the middle chunk, which starts at 4, giving offset 3.
    ''' </summary>
    Private Function InternalGetIndex(ByVal index As Integer, Optional ByRef index1 As Integer = 0, Optional ByRef list As ArrayList = Nothing, Optional ByRef index2 As Integer = 0) As Boolean

        If index < 0 OrElse index >= mCount Then
            Return False
        End If

        If index < mCount \ 2 Then

            Dim pos1 As Integer = 0
            Dim pos2 As Integer = 0

            For index1 = 0 To mLists.Count - 1
                list = mLists(index1)
                pos2 = pos1 + list.Count
                If index < pos2 Then
                    index2 = index - pos1
                    Return True
                End If
                pos1 = pos2
            Next

        Else

            ' Starts at the end of the collection and subtracts each chunk's size to find where
            ' that chunk begins.
            Dim pos1 As Integer = mCount
            Dim pos2 As Integer = 0

            For index1 = mLists.Count - 1 To 0 Step -1
                list = mLists(index1)
                pos2 = pos1 - list.Count
                If index >= pos2 Then
                    index2 = index - pos2
                    Return True
                End If
                pos1 = pos2
            Next

        End If

        Return False

    End Function

    ''' <summary>
    ''' Inserts into the chunk that holds the item now at the target position. A position equal to
    ''' the count falls through the loop and is appended with Add, and a larger position throws.
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert

        Dim list As ArrayList = Nothing
        Dim pos1 As Integer = 0
        Dim pos2 As Integer = 0

        Dim i As Integer

        For i = 0 To mLists.Count - 1

            list = mLists(i)
            pos2 = pos1 + list.Count

            If index = pos2 Then
                index = pos2
            End If

            If index < pos2 Then

                ' A full chunk is split by moving its items past half the capacity into a new
                ' chunk placed right after it. With capacity 4 and index 3 in a full first chunk,
                ' items 2 and 3 move out and the first chunk now ends at 2, so the new value goes
                ' to offset 1 of the new chunk.
                If list.Count >= mArraySize Then

                    Dim l2 As New ArrayList

                    mLists.Insert(i + 1, l2)

                    Dim a(0 To list.Count - mArraySize \ 2 - 1) As Object

                    list.CopyTo(list.Count - a.Length, a, 0, a.Length)
                    l2.AddRange(a)

                    list.RemoveRange(mArraySize \ 2, a.Length)

                    pos2 = pos1 + list.Count

                    ' A position exactly at the new end of the first half stays in the first chunk
                    ' and is appended there.
                    If index > pos2 Then

                        pos1 = pos2
                        list = l2

                    End If

                End If

                ' Turns the collection position into an offset inside the chosen chunk.
                index -= pos1

                mVersion += 1

                mCount += 1

                list.Insert(index, value)

                Exit Sub

            End If

            pos1 = pos2

        Next

        ' After the loop pos1 equals the item count, so only a position at the very end reaches
        ' Add.
        If index > pos1 Then
            Throw New ArgumentOutOfRangeException("index", index, "Parameter out of range")
        End If

        Add(value)

    End Sub

    Public ReadOnly Property IsFixedSize As Boolean Implements System.Collections.IList.IsFixedSize
        Get

            Return False

        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements System.Collections.IList.IsReadOnly
        Get

            Return False

        End Get
    End Property

    Public Property Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get

            Dim list As ArrayList = Nothing
            Dim index2 As Integer

            If InternalGetIndex(index, , list, index2) Then
                Return list.Item(index2)
            End If

            Throw New ArgumentOutOfRangeException("index", index, "Parameter out of range")

        End Get
        Set(ByVal value As Object)

            Dim list As ArrayList = Nothing
            Dim index2 As Integer

            If InternalGetIndex(index, , list, index2) Then

                ' Replacing an item counts as a change, so open enumerators fail after a set.
                mVersion += 1

                list.Item(index2) = value

            Else

                Throw New ArgumentOutOfRangeException("index", index, "Parameter out of range")

            End If

        End Set
    End Property

    ''' <summary>
    ''' Removes only the first match; a value that is not found leaves both the items and the
    ''' version unchanged.
    ''' </summary>
    Public Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove

        Dim index1 As Integer
        Dim list As ArrayList = Nothing
        Dim index2 As Integer

        If Me.InternalSearch(value, index1, list, index2) >= 0 Then

            list.RemoveAt(index2)

            ' A chunk emptied by a removal is dropped from the chain.
            If list.Count = 0 Then
                mLists.RemoveAt(index1)
            End If

            mVersion += 1
            mCount -= 1

        End If

    End Sub

    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt

        Dim index1 As Integer
        Dim list As ArrayList = Nothing
        Dim index2 As Integer

        If InternalGetIndex(index, index1, list, index2) Then

            list.RemoveAt(index2)

            If list.Count = 0 Then
                mLists.RemoveAt(index1)
            End If

            mVersion += 1
            mCount -= 1

        Else
            Throw New ArgumentOutOfRangeException("index", "ArgumentOutOfRange_Index")
        End If

    End Sub

    ''' <summary>
    ''' Chunks in list order; LinkedArrayEnumerator walks them directly.
    ''' </summary>
    Friend mLists As List(Of ArrayList)

    ''' <summary>
    ''' Total items across all chunks, updated by every add, insert and removal so that Count needs
    ''' no scan.
    ''' </summary>
    Friend mCount As Integer

    ''' <summary>
    ''' Incremented on each change; enumerators compare it with the value they captured.
    ''' </summary>
    Friend mVersion As Integer

End Class
