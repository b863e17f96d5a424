Namespace cyneLin
''' <summary>
''' A firmware, hardware or file-system version as the devices report it, such as "3.14". Components
''' left unset compare lower than zero, and Nothing compares lower than any version.
''' </summary>
Public Class Version
    ''' <summary>
    ''' Both constructors assign this field. Parse goes through System.Version.Parse, which throws
    ''' on bad text instead of returning Nothing, so a constructed Version always wraps a value.
    ''' </summary>
    Private ReadOnly _Version As System.Version

    ''' <summary>
    ''' Only Major and Minor are set, so ToString gives "Major.Minor". System.Version throws
    ''' ArgumentOutOfRangeException for a negative component.
    ''' </summary>
    Public Sub New(ByVal Major As Integer, ByVal Minor As Integer)
        _Version = New System.Version(Major, Minor)
    End Sub

    Private Sub New(ByVal Version As System.Version)
        _Version = Version
    End Sub

    ''' <summary>
    ''' Parses major.minor[.build[.revision]], such as "2.1"; "1" alone throws.
    ''' </summary>
    Public Shared Function Parse(ByVal Text As String) As Version
        ' Trim runs first, so " 3.14 " parses. A Nothing Text fails on Trim, before any parsing.
        Return New Version(System.Version.Parse(Text.Trim))
    End Function

    ''' <summary>
    ''' Parses the text between the first Open and the next Close character, so "AI-5620 Software
    ''' Version [3.14] (1)" with "["c and "]"c gives 3.14.
    ''' </summary>
    Public Shared Function Parse(ByVal Text As String, ByVal Open As Char, ByVal Close As Char) As Version
        ' Worked example with '[' and ']': for "V[3.14]", Start is 1 and Finish is 6, so the
        ' substring starts at 2 and is 6 - 1 - 1 = 4 characters long, giving "3.14".
        Dim Start As Integer = Text.IndexOf(Open)
        If Start < 0 Then Throw New FormatException("No '" & Open & "' in version string: " & Text)
        ' The search for Close starts just after Open, so a Close that appears earlier in the text
        ' is ignored.
        Dim Finish As Integer = Text.IndexOf(Close, Start + 1)
        If Finish < 0 Then Throw New FormatException("No '" & Close & "' in version string: " & Text)
        ' Adjacent delimiters such as "[]" give an empty string, which Parse rejects.
        Return Parse(Text.Substring(Start + 1, Finish - Start - 1))
    End Function

    ''' <summary>
    ''' Nothing sorts below every version and two Nothings are equal, so every operator below
    ''' accepts Nothing on either side.
    ''' </summary>
    Private Shared Function Compare(ByVal V1 As Version, ByVal V2 As Version) As Integer
        If V1 Is Nothing Then Return If(V2 Is Nothing, 0, -1)
        If V2 Is Nothing Then Return 1
        ' Components compare as numbers, one at a time, so 3.2 is less than 3.14 (2 < 14), and
        ' 1.40 is greater than 1.5.
        Return V1._Version.CompareTo(V2._Version)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' TypeOf is False for Nothing, so Equals(Nothing) returns False even though Compare treats
        ' two Nothings as equal.
        Return TypeOf obj Is Version AndAlso Compare(Me, CType(obj, Version)) = 0
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Equal instances wrap System.Versions that compare equal and so hash alike, which keeps
        ' this consistent with Equals.
        Return _Version.GetHashCode
    End Function

    Public Overrides Function ToString() As String
        Return _Version.ToString
    End Function

    Public Shared Operator =(ByVal V1 As Version, ByVal V2 As Version) As Boolean
        Return Compare(V1, V2) = 0
    End Operator

    Public Shared Operator <>(ByVal V1 As Version, ByVal V2 As Version) As Boolean
        Return Compare(V1, V2) <> 0
    End Operator

    Public Shared Operator <(ByVal V1 As Version, ByVal V2 As Version) As Boolean
        Return Compare(V1, V2) < 0
    End Operator

    Public Shared Operator >(ByVal V1 As Version, ByVal V2 As Version) As Boolean
        Return Compare(V1, V2) > 0
    End Operator

    Public Shared Operator <=(ByVal V1 As Version, ByVal V2 As Version) As Boolean
        Return Compare(V1, V2) <= 0
    End Operator

    Public Shared Operator >=(ByVal V1 As Version, ByVal V2 As Version) As Boolean
        Return Compare(V1, V2) >= 0
    End Operator

    Public Shared Operator &(ByVal Text As String, ByVal V As Version) As String
        ' CStr goes through the widening CType below, so concatenating a Nothing Version adds
        ' nothing instead of throwing.
        Return Text & CStr(V)
    End Operator

    Public Shared Operator &(ByVal V As Version, ByVal Text As String) As String
        Return CStr(V) & Text
    End Operator

    ''' <summary>
    ''' Being widening, this conversion applies implicitly wherever a String is expected. The tests
    ''' rely on it when they compare firmware versions as text.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal V As Version) As String
        If V Is Nothing Then Return ""
        Return V.ToString
    End Operator
End Class
End Namespace
