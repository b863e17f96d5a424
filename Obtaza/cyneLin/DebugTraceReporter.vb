' Builds plain-text debug reports: HorizontalLine returns a dash separator, and GetReport writes
' each readable, non-indexed instance property of an object, public or not, as a Name=Value line.
' GetReport recurses into property values until RecursionLevels reaches zero, unless the object's
' type or a base type carries DebugTraceNoRecursionAttribute.
Imports System.Reflection
Imports System.IO

Namespace cyneLin
    ''' <summary>Provides tools to assemble an object report of any object</summary>
    Friend Class DebugTraceReporter
        Public Shared Function HorizontalLine(Optional ByVal TITLE As String = Nothing) As String
            If TITLE Is Nothing OrElse TITLE.Length <= 0 Then
                Return StrDup(100, "-"c)
            End If
            ' A 10-character title gives C=44, so the line is 44+1+10+1+44=100 characters long;
            ' titles longer than 94 characters still get two dashes on each side.
            Dim C As Integer = (100 - TITLE.Length - 2) \ 2
            If C < 2 Then C = 2
            Return StrDup(C, "-"c) & " " & TITLE & " " & StrDup(C, "-"c)
        End Function

        ''' <summary>Produce a summary report of a given object</summary>
        Public Shared Sub GetReport(ByVal Obj As Object, ByRef F As System.IO.TextWriter, Optional ByVal RecursionLevels As Integer = 0)
            If Obj Is Nothing Then Exit Sub
            If F Is Nothing Then Exit Sub
            Dim ObjType As Type = Obj.GetType()
            Dim NoRecursion As Boolean = False
            For Each A In ObjType.GetCustomAttributes(True)
                If TypeOf A Is DebugTraceNoRecursionAttribute Then NoRecursion = True
            Next
            For Each P As PropertyInfo In ObjType.GetProperties(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public)
                If Not P.CanRead Then Continue For
                If P.GetIndexParameters().Count() = 0 Then
                    ' A getter that throws only skips that property, and the loop moves on.
                    Try
                        Dim V As Object = P.GetValue(Obj, {})
                        Dim VS As String = ""
                        Dim PN As String = P.Name.Replace("_"c, " "c)
                        If V IsNot Nothing Then VS = V.ToString
                        ' Values whose text contains the property's type name, as default ToString
                        ' output does, are left out.
                        If Not VS.Contains(P.PropertyType.Name) Then F.WriteLine(PN & "=" & VS)
                        If V IsNot Nothing AndAlso RecursionLevels > 0 AndAlso Not NoRecursion Then GetReport(V, F, RecursionLevels - 1)
                    Catch ex As Exception

                    End Try

                End If
            Next
        End Sub
    End Class
End Namespace
