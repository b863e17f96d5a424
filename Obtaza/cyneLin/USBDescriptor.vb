' Identifies a USB device by serial number and description; CommunicationMedium.Connect routes
' these descriptors to USB.Connect.
Namespace cyneLin

Public Class USBDescriptor
    Inherits CommunicationMediumDescriptor

    Public ReadOnly SerialNumber As String = ""
    Public ReadOnly Description As String = ""
    ''' <summary>
    ''' Friend, so only code in the same assembly creates these.
    ''' </summary>
    Friend Sub New(ByVal Serial As String, ByVal Description As String)
        MyBase.New()
        Me.SerialNumber = Serial
        Me.Description = Description
    End Sub

    Public Overrides Function Summary(Optional ByVal Type As SummaryType = SummaryType.Verbose) As String
        Select Case Type
            ' TypeOnly yields just "USB", leaving out the serial number.
            Case SummaryType.TypeOnly : Return "USB"
            Case Else : Return "USB [Serial=" & SerialNumber & " " & Description & "]"
        End Select
    End Function

    ''' <summary>
    ''' Equal when both are Nothing or their serial numbers match; Description plays no part.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal X1 As USBDescriptor, ByVal X2 As USBDescriptor) As Boolean
        If X1 Is Nothing And X2 Is Nothing Then Return True
        If (X1 Is Nothing) Xor (X2 Is Nothing) Then Return False

        Return X1.SerialNumber = X2.SerialNumber
    End Operator

    Public Overloads Shared Operator <>(ByVal X1 As USBDescriptor, ByVal X2 As USBDescriptor) As Boolean
        Return Not (X1 = X2)
    End Operator
    Public Overrides ReadOnly Property MediumType() As CommunicationMediumType
        Get
            Return CommunicationMediumType.USB
        End Get
    End Property

End Class

End Namespace
