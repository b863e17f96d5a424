' Styling values for painted elements, defaulting to Size 4 and filled. Each setter stores its
' value and calls Change, which raises the IChangable Changed event with Nothing as arguments.
#Region " Imports "

Imports Obtaza.aiLibrary

#End Region

Namespace aiControlsNet

    ''' <summary>
    ''' Styling attributes for a graphical ellement
    ''' </summary>
    ''' <remarks></remarks>
    Public Class GraphicalEllementAttributes
        Implements IChangable

        Private _Size As Integer = 4
        Private _Filled As Boolean = True

        Public Event Changed As IChangable.ChangedEventHandler Implements IChangable.Changed

        Public Property Size() As Integer
            Get
                Return _Size
            End Get
            Set(ByVal Value As Integer)
                ' Changed fires on every assignment, even when the value is unchanged.
                _Size = Value
                Change()
            End Set
        End Property

        Public Property Filled() As Boolean
            Get
                Return _Filled
            End Get
            Set(ByVal Value As Boolean)
                _Filled = Value
                Change()
            End Set
        End Property

        ''' <summary>
        ''' This is Protected, so subclasses can signal their own edits.
        ''' </summary>
        Protected Sub Change()
            RaiseEvent Changed(Me, Nothing)
        End Sub

    End Class

End Namespace
