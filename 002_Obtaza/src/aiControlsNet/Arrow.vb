Namespace aiControlsNet
''' <summary>
''' Base for arrow styles. The Friend constructor keeps subclasses inside this assembly.
''' </summary>
Public MustInherit Class Arrow
    Inherits GraphicalEllement

    Public Enum Style
        ScrollButtonArrow = 1
    End Enum

    ''' <summary>
    ''' Built once by reflection: one instance of every Arrow subclass in this assembly. Each
    ''' subclass needs a constructor with no arguments.
    ''' </summary>
    Public Shared ReadOnly AvailableStyles As ObjectModel.ReadOnlyCollection(Of Arrow) = New Collections.ObjectModel.ReadOnlyCollection(Of Arrow)(GetAvailableArrows)

    Friend Sub New()
    End Sub

    Public Shared Function GetDefaultStyle() As Arrow
        Return New ScrollButtonArrowStyle
    End Function

    Private Shared Function GetAvailableArrows() As Generic.List(Of Arrow)
        Dim T As Type = GetType(Arrow)
        Dim L As New Generic.List(Of Arrow)
        Dim Types As Type() = System.Reflection.Assembly.GetExecutingAssembly.GetTypes
        For Each cT As Type In Types
            If cT.IsSubclassOf(T) Then
                L.Add(DirectCast(Activator.CreateInstance(cT, True), Arrow))
            End If
        Next
        Return L
    End Function

    ''' <summary>
    ''' Returns the shared instance from AvailableStyles. An unmatched style gets a new default
    ''' instance.
    ''' </summary>
    Public Shared Function GetArrowStyle(ByVal ByStyle As Arrow.Style) As Arrow
        For Each A As Arrow In AvailableStyles
            If A.ArrowStyle = ByStyle Then Return A
        Next
        Return GetDefaultStyle()
    End Function

    Public MustOverride ReadOnly Property ArrowStyle() As Style

End Class
End Namespace
