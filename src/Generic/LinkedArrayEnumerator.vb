' Walks a LinkedArray block by block, keeping the current block and an offset inside it, so each
' step costs constant time instead of a positional lookup. It copies the collection's mVersion
' when created and compares it in MoveNext and Reset, throwing once the collection has changed. A
' shared sentinel object in mCurrentElement marks "no current item", so a stored Nothing still
' counts as a real element.
Imports LinkedArrayCollection.Generic

Namespace Generic
Public Class LinkedArrayEnumerator(Of type)
    Implements IEnumerator(Of type)

    ''' <summary>
    ''' Sentinel shared by all enumerators of this element type and never returned as an element.
    ''' </summary>
    Private Shared mDummyObject As New Object

    Private mCurrentElement As Object
    Private mCurrentList As List(Of type)

    Private mIndex1 As Integer
    Private mIndex2 As Integer
    Private mLinkedArray As LinkedArray(Of type)
    Private mVersion As Integer

    Friend Sub New(ByVal list As LinkedArray(Of type))
        Me.mLinkedArray = list
        ' -1 in both indexes means not started; Current checks mIndex1 = -1 to choose its error.
        mIndex1 = -1
        mIndex2 = -1
        mVersion = list.mVersion
        mCurrentList = Nothing
        mCurrentElement = mDummyObject
    End Sub

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        If mVersion <> mLinkedArray.mVersion Then
            Throw New InvalidOperationException("InvalidOperation_EnumFailedVersion")
        End If
        ' After the end it keeps returning False and leaves the parked indexes as they are.
        If mIndex1 = Int32.MaxValue Then Return False

        ' Switches blocks when none is held yet or the offset sits on the current block's last
        ' item; with blocks [a, b] and [c], the third call moves to block 1 at offset -1, which
        ' the increment below turns into 0, yielding c.
        If mCurrentList Is Nothing OrElse mIndex2 >= mCurrentList.Count - 1 Then
            If mIndex1 < mLinkedArray.mLists.Count - 1 Then
                mIndex1 += 1
                mCurrentList = mLinkedArray.mLists.Item(mIndex1)
                mIndex2 = -1
            End If
        End If

        mIndex2 += 1
        ' Running past the last block, or a collection with no blocks, ends here; both indexes are
        ' parked at Int32.MaxValue so later calls return False at once.
        If mCurrentList Is Nothing OrElse mIndex2 >= mCurrentList.Count Then
            mCurrentElement = mDummyObject
            mIndex1 = Int32.MaxValue
            mIndex2 = Int32.MaxValue
            Return False
        Else
            mCurrentElement = mCurrentList(mIndex2)
            Return True
        End If
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        If (mVersion <> mLinkedArray.mVersion) Then
            Throw New InvalidOperationException("InvalidOperation_EnumFailedVersion")
        End If
        mCurrentElement = mDummyObject
        mIndex1 = -1
        mIndex2 = -1
        mCurrentList = Nothing
    End Sub

    Public ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get
            If mCurrentElement IsNot mDummyObject Then
                Return mCurrentElement
            End If

            ' Before the first MoveNext mIndex1 is still -1; after the end it is parked, giving
            ' the ended message.
            If mIndex1 = -1 Then
                Throw New InvalidOperationException("InvalidOperation_EnumNotStarted")
            Else
                Throw New InvalidOperationException("InvalidOperation_EnumEnded")
            End If
        End Get
    End Property

    Private ReadOnly Property Current1() As type Implements System.Collections.Generic.IEnumerator(Of type).Current
        Get
            If mCurrentElement IsNot mDummyObject Then
                Return CType(mCurrentElement, type)
            End If
            ' The generic Current returns the element type's default rather than throwing when no
            ' item is current.
            Return Nothing
        End Get
    End Property

    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' No resources are held; the flag only records that Dispose ran.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region "IDisposable Support"
    ' Ce code est ajouté par Visual Basic pour implémenter de manière appropriée le modèle pouvant être supprimé.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
