Namespace cyneLin

    ''' <summary>
    ''' This class records information about all available firmware applications.
    ''' It is used by the cyneLin driver system to identify the applications available to the 
    ''' system and allocate device code appropriately.
    ''' </summary>
    Public MustInherit Class HalApplicationInfo

        ''' <summary>
        ''' Gets the application number
        ''' </summary>
        Public ReadOnly Number As Integer = 0
        ''' <summary>
        ''' Gets the application description.
        ''' </summary>
        Public ReadOnly Description As String = ""

        ''' <summary>
        ''' This constructor defines the application Numbers, etc
        ''' </summary>
        Friend Sub New(ByVal ApplicationNumber As Integer, ByVal Description As String)
            ' The constructor is Friend, so derived types can only be declared in this assembly.
            Number = ApplicationNumber
            ' Me is required here because the parameter has the same name as the field.
            Me.Description = Description
        End Sub

    End Class

    ''' <summary>This class describes a aiDevice.HSS Firmware Application.</summary>
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)> _
    Friend Class HalApplicationAttribute
        Inherits System.Attribute

        ''' <summary>This is the Firmware Application Number of the application described by this instance.</summary>
        Public ReadOnly Application As HalApplicationInfo

        ''' <summary>This is the minimum version of system firmware to support this application.</summary>
        Public ReadOnly MinimumSoftwareVersion As Version = Nothing

        ''' <summary>This is the maximum version of system firmware to support this application.</summary>
        Public ReadOnly MaximumSoftwareVersion As Version = Nothing

        ''' <summary>
        ''' The bounds are passed as strings because attribute arguments must be constants. An
        ''' omitted bound stays Nothing.
        ''' </summary>
        Public Sub New(ByVal Application As HalApplicationInfo, Optional ByVal MinimumSoftwareVersion As String = Nothing, Optional ByVal MaximumSoftwareVersion As String = Nothing)
            Me.Application = Application
            ' Version.Parse needs at least major.minor, so "1.2" parses and "1" throws. A
            ' malformed bound fails when the attribute is read through reflection, not at compile
            ' time.
            If Not MinimumSoftwareVersion Is Nothing Then Me.MinimumSoftwareVersion = Version.Parse(MinimumSoftwareVersion)
            If Not MaximumSoftwareVersion Is Nothing Then Me.MaximumSoftwareVersion = Version.Parse(MaximumSoftwareVersion)
        End Sub
    End Class

End Namespace
