Namespace cyneLin
Public Class FirmwareVersionDescriptor
    'These fields describe a version of analyzer firmware - so OK, it's not
    ' a device, but it's too small to call a class of its own...

    ''' <summary>The time that the firmware version was made</summary>
    Public ReadOnly SetupTime As DateTime

    ''' <summary>The release number (image number) of this version</summary>
    Public ReadOnly Release As Integer

    ''' <summary>Version description</summary>
    Public ReadOnly VersionDescription As String = ""

    ''' <summary>Release type (e.g. alpha, beta)</summary>
    Public ReadOnly ReleaseType As String = ""

    ''' <summary>
    ''' Only code in this assembly can build a descriptor; all four fields are read-only once it is
    ''' built.
    ''' </summary>
    Friend Sub New(ByVal SetupTime As DateTime, ByVal ImageNumber As Integer, _
                   ByVal VersionDescription As String, ByVal ReleaseType As String)
        Me.SetupTime = SetupTime
        Release = ImageNumber
        Me.VersionDescription = VersionDescription
        Me.ReleaseType = ReleaseType
    End Sub

    Public Overrides Function ToString() As String
        ' Example: release 12, type "beta", description "test" gives "Release 12 beta (test)". An
        ' empty release type leaves two spaces.
        Return "Release " & Release & " " & ReleaseType & " (" & VersionDescription & ")"
    End Function
End Class
End Namespace
