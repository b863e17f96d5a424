' Connection media; numbering starts at 1, so 0 names neither member.
Namespace cyneLin

    Public Enum CommunicationMediumType As Integer
        USB = 1
        COM = 2
    End Enum

End Namespace
