' Walks a LinkedArray chunk by chunk, keeping the current chunk index and the offset inside it,
' and reads the list's chunk and version fields directly. MoveNext and Reset compare the version
' captured at creation with the list's version, so changing the list during enumeration makes them
' throw. A private sentinel object stands for the current element before the start and after the
' end, which lets Current tell those states apart from a real item.
Imports System.Collections.Generic

Public Class LinkedArrayEnumerator : Implements IEnumerator

    ''' <summary>
    ''' Sentinel meaning there is no current item; because it is private, no stored item can be this
    ''' object.
    ''' </summary>
    Private Shared mDummyObject As New Object

    Friend Sub New(ByVal list As LinkedArray)

        Me.mList = list

        Me.mIndex1 = -1
        Me.mIndex2 = -1
        Me.mVersion = list.mVersion

        Me.mCurrentList = Nothing
        Me.mCurrentElement = mDummyObject

    End Sub

    ''' <summary>
    ''' At the end of a chunk it moves to the next one and resets the offset to -1, so the increment
    ''' lands on offset 0. On an empty list no chunk is found, the current chunk stays Nothing, and
    ''' the first call returns False.
    ''' </summary>
    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext

        If Me.mVersion <> Me.mList.mVersion Then
            Throw New InvalidOperationException("InvalidOperation_EnumFailedVersion")
        End If

        ' After the end it keeps returning False and leaves the parked indexes as they are.
        If Me.mIndex1 = Integer.MaxValue Then Return False

        If Me.mCurrentList Is Nothing OrElse Me.mIndex2 >= Me.mCurrentList.Count - 1 Then

            If Me.mIndex1 < Me.mList.mLists.Count - 1 Then
                Me.mIndex1 += 1
                Me.mCurrentList = Me.mList.mLists(Me.mIndex1)
                Me.mIndex2 = -1
            End If

        End If

        Me.mIndex2 += 1

        If Me.mCurrentList Is Nothing OrElse Me.mIndex2 >= Me.mCurrentList.Count Then

            Me.mCurrentElement = mDummyObject
            ' Parking mIndex1 away from -1 makes Current report the ended state instead of not
            ' started.
            Me.mIndex1 = Integer.MaxValue
            Me.mIndex2 = Integer.MaxValue

            Return False

        End If

        Me.mCurrentElement = Me.mCurrentList.Item(Me.mIndex2)

        Return True

    End Function

    ''' <summary>
    ''' Keeps the captured version, so a list that has changed since creation still throws here
    ''' instead of restarting.
    ''' </summary>
    Public Sub Reset() Implements System.Collections.IEnumerator.Reset

        If Me.mVersion <> Me.mList.mVersion Then
            Throw New InvalidOperationException("InvalidOperation_EnumFailedVersion")
        End If

        Me.mCurrentElement = mDummyObject
        Me.mIndex1 = -1
        Me.mIndex2 = -1
        Me.mCurrentList = Nothing

    End Sub
    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get

            ' The comparison is by reference against the sentinel, so a Nothing stored in the list
            ' is returned as a real item.
            If mDummyObject IsNot Me.mCurrentElement Then
                Return Me.mCurrentElement
            End If
            If Me.mIndex1 = -1 Then
                Throw New InvalidOperationException("InvalidOperation_EnumNotStarted")
            End If

            Throw New InvalidOperationException("InvalidOperation_EnumEnded")

        End Get

    End Property

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub


#End Region


    Private mCurrentElement As Object

    Private mCurrentList As ArrayList

    Private mIndex1 As Integer
    Private mIndex2 As Integer

    Private mList As LinkedArray

    Private mVersion As Integer

End Class
