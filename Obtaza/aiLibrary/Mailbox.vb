Imports Obtaza.aiLibrary.Collections

Namespace aiLibrary

    ''' <summary>
    ''' A simple class for inter-thread communications
    ''' </summary>
    ''' <typeparam name="T">The object type being transported by the mailbox</typeparam>
    ''' <remarks>Only one-way communications</remarks>
    Public Class Mailbox(Of T)

        ''' <summary>
        ''' This list is replaced, not cleared, by CheckMail.
        ''' </summary>
        Dim _Contents As New List(Of T)
        Dim _Lock As New Object

        ''' <summary>
        ''' Add an item to the mailbox 
        ''' </summary>
        ''' <param name="Obj"></param>
        ''' <remarks>Thread safe</remarks>
        Public Sub AddMail(ByVal Obj As T)
            SyncLock _Lock
                _Contents.Add(Obj)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Read the current mail and empty the mailbox  
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Thread safe</remarks>
        Public Function CheckMail() As List(Of T)
            Dim Temp As List(Of T)
            SyncLock _Lock
                ' The swap hands the caller a list that no writer can reach any more, so it can be
                ' read without locking. An empty mailbox gives an empty list, never Nothing.
                Temp = _Contents
                _Contents = New List(Of T)
            End SyncLock
            Return Temp
        End Function

    End Class

End Namespace
