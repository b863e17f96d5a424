' Registers arrow drawing styles. When the type is first used, every subclass of ArrowStyle in the
' executing assembly is instantiated once into a shared read-only list. GetArrowStyle searches
' that list by each instance's Style value and falls back to a fresh ScrollButtonArrowStyle when
' nothing matches.
Namespace aiControlsNet
Public MustInherit Class ArrowStyle
    Inherits GraphicalEllement

    Public Enum Style
        ScrollButtonArrow = 1
    End Enum

    ''' <summary>
    ''' Built once by reflection: one instance of every ArrowStyle subclass in this assembly. Each
    ''' subclass needs a constructor with no arguments.
    ''' </summary>
    Public Shared ReadOnly AvailableStyles As ObjectModel.ReadOnlyCollection(Of ArrowStyle) = New Collections.ObjectModel.ReadOnlyCollection(Of ArrowStyle)(GetAvailableArrows)

    ''' <summary>
    ''' Friend, so only code in this assembly can derive from ArrowStyle.
    ''' </summary>
    Friend Sub New()
    End Sub

    Public Shared Function GetDefaultStyle() As ArrowStyle
        Return New ScrollButtonArrowStyle
    End Function

    Private Shared Function GetAvailableArrows() As Generic.List(Of ArrowStyle)
        Dim T As Type = GetType(ArrowStyle)
        Dim L As New Generic.List(Of ArrowStyle)
        Dim Types As Type() = System.Reflection.Assembly.GetExecutingAssembly.GetTypes
        For Each cT As Type In Types
            If cT.IsSubclassOf(T) Then
                ' True lets Activator use the non-public constructor.
                L.Add(DirectCast(Activator.CreateInstance(cT, True), ArrowStyle))
            End If
        Next
        Return L
    End Function

    Public Shared Function GetArrowStyle(ByVal ByStyle As ArrowStyle.Style) As ArrowStyle
        For Each A As ArrowStyle In AvailableStyles
            If A.ArrowStyle = ByStyle Then Return A
        Next
        ' An unmatched style gets a new instance, not the shared one from the list.
        Return GetDefaultStyle()
    End Function

    Public MustOverride ReadOnly Property ArrowStyle() As Style

End Class
End Namespace
