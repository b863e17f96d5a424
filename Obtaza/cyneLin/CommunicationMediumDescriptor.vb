' Describes a communication medium in the abstract: subclasses supply the medium type and a text
' summary, and ToString always returns the verbose summary. Equality is decided here once both
' operands are non-null and share the same medium type and the same runtime type. The comparison
' is then handed to the USB or COM-port descriptor's own = operator, and any other subclass makes
' the comparison throw.
Namespace cyneLin

    Public MustInherit Class CommunicationMediumDescriptor


        Public Enum SummaryType
            TypeOnly
            Verbose
        End Enum


        Public MustOverride ReadOnly Property MediumType() As CommunicationMediumType
        Public MustOverride Function Summary(Optional ByVal Type As SummaryType = SummaryType.Verbose) As String

        Public Overrides Function ToString() As String
            Return Summary(CommunicationMediumDescriptor.SummaryType.Verbose)
        End Function

        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The null checks must come first, so the MediumType and GetType calls below never run on
        ''' Nothing.
        ''' </summary>
        Public Shared Operator =(ByVal C1 As CommunicationMediumDescriptor, ByVal C2 As CommunicationMediumDescriptor) As Boolean
            If ((C1 Is Nothing) AndAlso (C2 Is Nothing)) Then Return True
            If ((C1 Is Nothing) Xor (C2 Is Nothing)) Then Return False
            If (C1.MediumType <> C2.MediumType) Then Return False
            If (Not (C1.GetType Is C2.GetType)) Then Return False
            If (TypeOf C1 Is USBDescriptor) Then Return CType(C1, USBDescriptor) = CType(C2, USBDescriptor)
            If (TypeOf C1 Is ComPortDescriptor) Then Return CType(C1, ComPortDescriptor) = CType(C2, ComPortDescriptor)
            ' Any other descriptor subclass needs a branch above. Without one, = and <> throw for
            ' it, even when an object is compared with itself.
            Throw New NotImplementedException("Comparisons between " & TypeName(C1) & " and " & TypeName(C2) & " are not yet implemented")
        End Operator

        Public Shared Operator <>(ByVal C1 As CommunicationMediumDescriptor, ByVal C2 As CommunicationMediumDescriptor) As Boolean
            Return Not (C1 = C2)
        End Operator

    End Class

End Namespace
