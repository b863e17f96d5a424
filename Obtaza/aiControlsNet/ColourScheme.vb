' Holds per-state DisplayColour arrays for background, border, foreground and text, indexed by
' DisplayState value, and raises Changed when an entry is set. Each setter stores into an array
' and calls Change. Change re-derives the Disabled slots from the Normal slots, using reflection
' over the instance's non-public DisplayColour() fields, and then raises the event. Derived scheme
' constructors set _InhibitChanges, assign many entries, then clear the flag and call
' UpdateColourScheme or Change once, so a bulk setup does one refresh rather than one per
' assignment.
Imports Obtaza.aiLibrary

Namespace aiControlsNet
Public Class ColourScheme
    Implements aiLibrary.IChangable

#Region " Change Reporting "

    Public Event Changed(ByVal sender As Object, ByVal e As EventArgs) Implements aiLibrary.IChangable.Changed

    ''' <summary>
    ''' While this is True, Change returns at once, so there is no disabled-colour refresh and no
    ''' Changed event.
    ''' </summary>
    Protected _InhibitChanges As Boolean = False

#End Region

#Region " Change Support "
    ''' <summary>
    ''' The highest DisplayState value, used as the upper bound of every per-state array so that
    ''' each array has one slot for each value from 0 up to this number.
    ''' </summary>
    Protected Shared ReadOnly RequiredStateColours As Integer = GetMaximumStateValue()

    ''' <summary>
    ''' Scans all DisplayState values and keeps the largest. Result starts at 0, so negative values
    ''' never lower it, and an enum whose values are all zero or less yields 0, giving arrays of one
    ''' slot.
    ''' </summary>
    Private Shared Function GetMaximumStateValue() As Integer
        Dim Result As Integer = 0

        For Each State As DisplayState In System.Enum.GetValues(GetType(DisplayState))
            If CInt(State) > Result Then
                Result = CInt(State)
            End If
        Next
        Return Result
    End Function
#End Region

#Region " Construction and Destruction "

    Public Sub New()
        ' ReDim with the highest state value gives Length = max + 1, so every non-negative
        ' DisplayState value is a valid index.
        ReDim _Background(RequiredStateColours)
        ReDim _Border(RequiredStateColours)
        ReDim _ForeGround(RequiredStateColours)
        ReDim _Text(RequiredStateColours)
        ' Notification is inhibited so the per-state assignments below do not each trigger a
        ' refresh and an event. The single UpdateColourScheme after the loop fills gaps and
        ' derives the Disabled slots.
        _InhibitChanges = True
        ' The Background and Border setters map every state except Disabled to the Normal slot.
        ' This loop therefore writes those two slots repeatedly and leaves their other state slots
        ' empty until UpdateColourScheme fills them with Transparent.
        For Each State As DisplayState In System.Enum.GetValues(GetType(DisplayState))
            Background(State) = New DisplayColour(System.Drawing.ColorTranslator.FromOle(RGB(60, 60, 60)))
            Border(State) = New DisplayColour(System.Drawing.ColorTranslator.FromOle(RGB(200, 200, 200)))
            Foreground(State) = New DisplayColour(Color.White)
            Text(State) = New DisplayColour(Color.Black)
        Next
        _InhibitChanges = False
        UpdateColourScheme()
    End Sub

    ''' <summary>
    ''' Every setter calls this path. It refreshes the derived colours, then raises Changed with
    ''' Nothing as the event arguments, so handlers cannot rely on e.
    ''' </summary>
    Protected Sub Change()
        If _InhibitChanges Then Exit Sub
        UpdateColourScheme()
        RaiseEvent Changed(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Walks each non-public instance field that reflection reports for the runtime type. Fields
    ''' that are not DisplayColour arrays, or that are still Nothing, make TryCast return Nothing
    ''' and are skipped.
    ''' </summary>
    Protected Sub UpdateColourScheme()
        For Each fi As System.Reflection.FieldInfo In Me.GetType.GetFields(System.Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim DisplayColours As DisplayColour() = TryCast(fi.GetValue(Me), DisplayColour())

            If DisplayColours IsNot Nothing Then
                ' Empty slots become Transparent, so the getters never return Nothing from a
                ' scanned array.
                For I As Integer = 0 To DisplayColours.Length - 1
                    If DisplayColours(I) Is Nothing Then
                        DisplayColours(I) = New DisplayColour(Color.Transparent)
                    End If
                Next
                ' Exit Sub ends the whole scan, not just this field, when an array has fewer than
                ' two slots.
                If DisplayColours.Length < 2 Then Exit Sub
                ' The Disabled slot is always recomputed from the Normal slot. A value assigned
                ' directly to a Disabled state is therefore replaced at the next refresh.
                DisplayColours(DisplayState.Disabled) = DisplayColours(DisplayState.Normal).Disabled
            End If
        Next

    End Sub
#End Region

#Region " Properties "

    ''' <summary>
    ''' Finds a public instance property whose name matches Name, ignoring case, that is readable,
    ''' returns DisplayColour and takes exactly one DisplayState index, then reads it for State. For
    ''' example, Colour("border", DisplayState.Normal, Color.Red) returns Border(Normal), while an
    ''' unknown name or any exception returns a new flat DisplayColour of Color.Red. This property
    ''' takes three parameters, so it never matches itself.
    ''' </summary>
    Default Public ReadOnly Property Colour(ByVal Name As String, ByVal State As DisplayState, ByVal DefaultColour As System.Drawing.Color) As DisplayColour

        Get
            Try

                For Each pi As System.Reflection.PropertyInfo In Me.GetType.GetProperties(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
                    With pi
                        If String.Compare(.Name, Name, True) = 0 Then

                            If Not .CanRead Then Continue For
                            If Not .PropertyType.Equals(GetType(DisplayColour)) Then Continue For
                            Dim ips As Reflection.ParameterInfo() = .GetIndexParameters
                            If ips.Count = 1 Then
                                Dim ip As Reflection.ParameterInfo = CType(ips.GetValue(0), Reflection.ParameterInfo)

                                If Not ip.ParameterType.Equals(GetType(DisplayState)) Then Continue For
                                ips = Nothing
                                Return CType(pi.GetValue(Me, New Object() {State}), DisplayColour)
                            End If

                        End If
                    End With
                Next

            Catch ex As Exception

            End Try

            Return New DisplayColour(DefaultColour)


        End Get
    End Property


    ''' <summary>
    ''' Only Disabled has its own slot. Every other state reads and writes the Normal slot, so the
    ''' HotTracked and Selected backgrounds always equal the Normal one.
    ''' </summary>
    Public Property Background(Optional ByVal State As DisplayState = DisplayState.Normal) As DisplayColour
        Get
            Select Case State
                Case DisplayState.Disabled
                    Return _Background(State)
                Case Else
                    Return _Background(DisplayState.Normal)
            End Select
        End Get
        Set(ByVal value As DisplayColour)
            Select Case State
                Case DisplayState.Disabled
                    _Background(State) = value
                Case Else
                    _Background(DisplayState.Normal) = value
            End Select
            Change()
        End Set
    End Property
    ''' <summary>
    ''' Unlike Background and Border, Foreground keeps a separate slot per state. An index above
    ''' RequiredStateColours throws IndexOutOfRangeException.
    ''' </summary>
    Public Property Foreground(Optional ByVal State As DisplayState = DisplayState.Normal) As DisplayColour
        Get
            Return _ForeGround(State)
        End Get
        Set(ByVal value As DisplayColour)
            _ForeGround(State) = value
            Change()
        End Set
    End Property
    ''' <summary>
    ''' Uses the same mapping as Background: Disabled has its own slot and all other states share
    ''' the Normal slot.
    ''' </summary>
    Public Property Border(Optional ByVal State As DisplayState = DisplayState.Normal) As DisplayColour
        Get
            Select Case State
                Case DisplayState.Disabled
                    Return _Border(State)
                Case Else
                    Return _Border(DisplayState.Normal)
            End Select
        End Get
        Set(ByVal value As DisplayColour)
            Select Case State
                Case DisplayState.Disabled
                    _Border(State) = value
                Case Else
                    _Border(DisplayState.Normal) = value
            End Select

            Change()
        End Set
    End Property


    ''' <summary>
    ''' Keeps one slot per state, like Foreground. The setter refreshes and raises Changed unless
    ''' notification is inhibited.
    ''' </summary>
    Public Property Text(Optional ByVal State As DisplayState = DisplayState.Normal) As DisplayColour
        Get
            Return _Text(State)
        End Get
        Set(ByVal value As DisplayColour)
            _Text(State) = value

            Change()
        End Set
    End Property

#End Region

#Region " Implementation "

    ''' <summary>
    ''' Each array is sized in the constructor to RequiredStateColours + 1 entries and indexed by
    ''' DisplayState value.
    ''' </summary>
    Private _Background() As DisplayColour
    Private _Border() As DisplayColour
    Private _ForeGround() As DisplayColour
    Private _Text() As DisplayColour


#End Region

End Class
End Namespace
