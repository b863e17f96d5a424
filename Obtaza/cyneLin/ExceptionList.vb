Imports Obtaza.aiLibrary

Namespace cyneLin

    ''' <summary>
    ''' List of defined exceptions
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ExceptionList
        Implements IEnumerable

        ' Storage of exceptions
        Private _List As New Collections.FIFO(Of aiDeviceException)(10, Collections.FIFO(Of aiDeviceException).OverflowBehaviour.DropNewest)

        ''' <summary>
        ''' Friend constructor, so only this assembly can create the list. Outside callers can only
        ''' read it and clear it.
        ''' </summary>
        Friend Sub New()
        End Sub

        ' Mechanism to add new exceptions
        Friend Sub Add(ByVal Ex As aiDeviceException)
            ' The FIFO holds at most 10 entries. What happens on overflow is set by its DropNewest
            ' behaviour, not by this class.
            _List.Enqueue(Ex)
        End Sub

        ''' <summary>
        ''' Return the specified exception in the list
        ''' </summary>
        ''' <param name="Index">The exception index</param>
        ''' <returns></returns>
        Public Function Item(ByVal Index As Integer) As aiDeviceException
            Return _List.Item(Index)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _List.Length
            End Get
        End Property

        Public Sub Clear()
            _List.Clear()
        End Sub

#Region "IEnumerable Support"
        ''' <summary>
        ''' Kept private through Implements, so For Each works while the class exposes no public
        ''' GetEnumerator.
        ''' </summary>
        Private Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return _List.GetEnumerator
        End Function
#End Region

    End Class

End Namespace
