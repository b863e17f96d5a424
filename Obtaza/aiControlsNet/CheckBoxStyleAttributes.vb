' Carries the checked flag that XPCheckBoxStyle reads when painting.
Namespace aiControlsNet
Public Class CheckBoxStyleAttributes
    Inherits GraphicalEllementAttributes

    Private _Checked As Boolean = False

    ''' <summary>
    ''' Default side length of 10 for the drawn box.
    ''' </summary>
    Sub New()
        Size = 10
    End Sub

    Friend Property [Checked]() As Boolean
        Get
            Return _Checked
        End Get
        Set(ByVal Value As Boolean)
            _Checked = Value
        End Set
    End Property


End Class
End Namespace
