' Expander attributes that default to Size 10 and filled, plus an Expanded flag. Setting Expanded
' raises no Changed event, unlike setting Size or Filled.
#Region "Imports"

Imports Obtaza.aiLibrary

#End Region

Namespace aiControlsNet

    Public Class ExpanderStyleAttributes
        Inherits GraphicalEllementAttributes

        Public Sub New()
            MyBase.Size = 10
            MyBase.Filled = True
        End Sub

        Private _Expanded As Boolean = False
        Public Property Expanded() As Boolean
            Get
                Return _Expanded
            End Get
            Set(ByVal Value As Boolean)
                _Expanded = Value
            End Set
        End Property

    End Class

End Namespace
