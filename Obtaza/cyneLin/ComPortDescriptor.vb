' Immutable description of a serial port and its line settings; ComPort opens a port from it and
' builds a fresh one whenever its settings change.
Namespace cyneLin

Public Class ComPortDescriptor
    Inherits CommunicationMediumDescriptor

    Public ReadOnly PortName As String = ""
    Public ReadOnly BaudRate As Integer = 9600
    Public ReadOnly Parity As Ports.Parity = Ports.Parity.None
    Public ReadOnly DataBits As Integer = 8
    Public ReadOnly StopBits As Ports.StopBits = Ports.StopBits.One

    ''' <summary>
    ''' The single-name form defaults to 9600 baud, no parity, 8 data bits and one stop bit, as
    ''' ComPort.AvailableMediums relies on.
    ''' </summary>
    Public Sub New(ByVal PortName As String)
        Me.New(PortName, 9600, Ports.Parity.None, 8, Ports.StopBits.One)
    End Sub

    Public Sub New(ByVal PortName As String, _
                   ByVal BaudRate As Integer, _
                   ByVal Parity As Ports.Parity, _
                   ByVal DataBits As Integer, _
                   ByVal StopBits As Ports.StopBits)
        MyBase.New()
        Me.PortName = PortName
        Me.BaudRate = BaudRate
        Me.Parity = Parity
        Me.DataBits = DataBits
        Me.StopBits = StopBits
    End Sub

    Public Overrides Function Summary(Optional ByVal Type As SummaryType = SummaryType.Verbose) As String
        Select Case Type
            Case SummaryType.TypeOnly : Return PortName
            ' StopBits prints as its enum number, so OnePointFive shows as 3 and Two as 2.
            Case Else : Return "COM Port [" & PortName & " Baud=" & BaudRate & " DataBits=" & DataBits & " StopBits=" & CInt(StopBits) & "]"
        End Select
    End Function

    Public Overrides ReadOnly Property MediumType() As CommunicationMediumType
        Get
            Return CommunicationMediumType.COM
        End Get
    End Property

    ''' <summary>
    ''' Compares PortName only, so two descriptors for the same port at different baud rates are
    ''' equal; two Nothings are equal, and exactly one Nothing is not.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal C1 As ComPortDescriptor, ByVal C2 As ComPortDescriptor) As Boolean
        If C1 Is Nothing And C2 Is Nothing Then Return True
        If (C1 Is Nothing) Xor (C2 Is Nothing) Then Return False

        Return C1.PortName = C2.PortName
    End Operator

    Public Overloads Shared Operator <>(ByVal C1 As ComPortDescriptor, ByVal C2 As ComPortDescriptor) As Boolean
        Return Not (C1 = C2)
    End Operator

End Class

End Namespace
