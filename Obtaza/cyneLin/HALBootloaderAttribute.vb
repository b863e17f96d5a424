' Describes a bootloader by model number and revision, and provides a base attribute that carries
' one such description. The two & operators let a description be joined to a string on either
' side, using its ToString text.
Namespace cyneLin
    Friend Class HALBootloaderInfo
        Public ReadOnly ModelNumber As Integer
        Public ReadOnly Revision As Integer
        Public Sub New(ByVal ModelNumber As Integer, ByVal Revision As Integer)
            Me.ModelNumber = ModelNumber
            Me.Revision = Revision
        End Sub
        Public Overrides Function ToString() As String
            Return "Bootloader model " & ModelNumber & " Revision " & Revision
        End Function
        ''' <summary>
        ''' A Nothing description throws here, because ToString is called on it.
        ''' </summary>
        Public Shared Operator &(ByVal X As String, ByVal X2 As HALBootloaderInfo) As String
            Return X + X2.ToString
        End Operator
        Public Shared Operator &(ByVal X As HALBootloaderInfo, ByVal X2 As String) As String
            Return X.ToString() + X2
        End Operator

    End Class

    ''' <summary>Defines the characteristics of cyneLin devices in general.</summary>
    Friend MustInherit Class HALBootloaderAttribute
        Inherits Attribute
        Public ReadOnly Info As HALBootloaderInfo

        Public Sub New(ByVal Info As HALBootloaderInfo)
            MyBase.New()
            Me.Info = Info
        End Sub
    End Class


End Namespace
