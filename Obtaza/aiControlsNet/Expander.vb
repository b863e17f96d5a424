' Base class for expander glyph styles; each style reports its Style and whether tree lines apply.
' When the type initialises, AvailableStyles is filled with one instance of every subclass in this
' assembly. GetExpander returns the first of these whose ExpanderStyle matches.
#Region " Imports "

Imports System.Drawing

#End Region

Namespace aiControlsNet

    Public MustInherit Class Expander
        Inherits GraphicalEllement

        Public MustOverride ReadOnly Property ExpanderStyle() As Style
        Public MustOverride ReadOnly Property CanUseTreeLines() As Boolean

        Public Enum Style
            Arrows
            PlusMinusBox
        End Enum

#Region " Shared "

        Public Shared ReadOnly AvailableStyles As ObjectModel.ReadOnlyCollection(Of Expander) = New ObjectModel.ReadOnlyCollection(Of Expander)(Expander.GetAvailableExpanders())

        Friend Sub New()
        End Sub

        Public Shared Function GetDefaultStyle() As Expander
            Return New PlusMinusExpanderStyle
        End Function

        Private Shared Function GetAvailableExpanders() As List(Of Expander)

            Dim T As Type = GetType(Expander)
            Dim V As New List(Of Expander)

            For Each SubType As Type In Reflection.Assembly.GetExecutingAssembly.GetTypes

                If SubType.IsSubclassOf(T) = True Then
                    ' Passing True lets Activator use a non-public parameterless constructor.
                    V.Add(Activator.CreateInstance(SubType, True))
                End If

            Next

            Return V

        End Function

        Public Shared Function GetExpander(ByVal ByStyle As Style) As Expander
            For Each E As Expander In AvailableStyles

                If E.ExpanderStyle = ByStyle Then
                    Return E
                End If
            Next

            ' If nothing matches, this returns a new PlusMinusExpanderStyle, not one of the shared
            ' instances.
            Return GetDefaultStyle()

        End Function

#End Region

#Region " Routines "

        Protected Shared Function ExpanderRectangle(ByVal Center As Point, ByVal Size As Integer) As Rectangle
            ' Integer division centres the square: Size 7 at (20, 30) gives (17, 27, 7, 7).
            Return New Rectangle(Center.X - (Size \ 2), Center.Y - (Size \ 2), Size, Size)
        End Function

#End Region

    End Class

End Namespace
