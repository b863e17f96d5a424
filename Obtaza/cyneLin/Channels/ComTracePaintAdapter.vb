' Base paint adapter for trace rows. Each row is a filled rectangle coloured by the item's kind,
' holding the item's time stamp and text. Subclasses change the text by overriding GetText and
' name themselves for the selector through ToString. AvailableAdapters holds one instance of each
' concrete subclass in the executing assembly. These are found by reflection once, during type
' initialisation, and the same instances are shared by every caller.
Imports System.Reflection
Imports Obtaza.aiControlsNet
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Globalization

Namespace cyneLin.Channels
Friend MustInherit Class ComTracePaintAdapter
    Inherits DefaultReportPaintAdapter

    Public Shared ReadOnly AvailableAdapters As New ObjectModel.ReadOnlyCollection(Of ComTracePaintAdapter)(GetAvailableAdapters())
    Private Shared Function GetAvailableAdapters() As List(Of ComTracePaintAdapter)
        ' Collect an instance of every concrete subclassed paint adapter.
        Dim l As List(Of ComTracePaintAdapter) = New List(Of ComTracePaintAdapter)
        For Each Info As Type In Reflection.Assembly.GetExecutingAssembly().GetTypes()
            With Info
                If Not .IsSubclassOf(GetType(ComTracePaintAdapter)) Then
                    Continue For
                End If
                If .IsAbstract Then
                    Continue For
                End If
                Dim A As ComTracePaintAdapter = Nothing
                Try
                    ' Passing True allows a non-public parameterless constructor. A type that
                    ' cannot be created, or whose constructor throws, is left out of the list
                    ' without notice.
                    A = CType(Activator.CreateInstance(Info, True), ComTracePaintAdapter)
                Catch Ex As Exception
                    A = Nothing
                End Try
                If A IsNot Nothing Then
                    l.Add(A)
                End If
            End With
        Next
        Return l
    End Function

    ' determine a texial reperesetnaiton of this object.
    Protected Overrides Function GetText() As String
        Dim Com As Communication = TryCast(_Item, Communication)
        If Com IsNot Nothing Then
            Return Com.TraceName
        End If
        Dim Ex As Exception = TryCast(_Item, Exception)
        If Ex IsNot Nothing Then
            Return Ex.Message
        End If

        Return MyBase.GetText()
    End Function

    Protected Overridable Function GetItemTime() As String
        Dim Com As Communication = TryCast(_Item, Communication)
        If Com Is Nothing Then
            Return ""
        End If
        ' Items with no direction get no time stamp, so their row text starts with only the two
        ' separator spaces.
        If Com.Direction = Communication.TransmissionDirection.None Then Return ""
        ' HH is the 24-hour clock, so 14:05:09 and 7 ms shows as "14:05:09.007".
        Return Com.TimeOnWire.ToString("HH:mm:ss.", CultureInfo.InvariantCulture) & Com.TimeOnWire.Millisecond.ToString("000")
    End Function

    Public Overrides Function Paint(ByVal Top As Integer, ByVal Left As Integer, ByVal Right As Integer, ByVal Args As PaintArguments, ByVal Sender As Object, ByVal g As System.Drawing.Graphics, ByRef ExpanderOffset As Integer) As System.Drawing.Rectangle
        Dim Com As Communication = TryCast(_Item, Communication)
        If Com IsNot Nothing Then
            ' Colours are chosen in order: received is green, sent is blue, and a Notification
            ' that is not a communication is yellow. An Exception is checked last and overrides
            ' any earlier choice with red and white text.
            Select Case Com.Direction
                Case Communication.TransmissionDirection.Received
                    Args.Colour_Foreground = New DisplayColour(Color.PaleGreen)
                Case Communication.TransmissionDirection.Sent
                    Args.Colour_Foreground = New DisplayColour(Color.PowderBlue)
            End Select
        Else
            Dim Note As Notification = TryCast(_Item, Notification)
            If Note IsNot Nothing Then
                Args.Colour_Foreground = New DisplayColour(Color.Yellow)
            End If
        End If
        Dim Ex As Exception = TryCast(_Item, Exception)
        If Ex IsNot Nothing Then
            Args.Colour_Foreground = New DisplayColour(Color.Red)
            Args.Colour_Text = New DisplayColour(Color.White)
        End If

        Dim S As String = GetItemTime() & "  " & GetText()


        Dim ListCtrl As aiReportList = TryCast(Sender, aiReportList)
        ' The row height comes from the text measured at the row width with a 1000 pixel cap, plus
        ' the list's ItemMargin when the sender is an aiReportList.
        Dim TextSize As Size = TextRenderer.MeasureText(S, Args.Font, New Size(Right - Left, 1000), TextFormatFlags.VerticalCenter Or TextFormatFlags.WordEllipsis)
        Dim Height As Integer = TextSize.Height
        If ListCtrl IsNot Nothing Then
            Height += ListCtrl.ItemMargin
        End If

        Dim Rect As New Rectangle(Left, Top, Right - Left, Height)
        aiControlsNet.Drawing.DrawFilledRectangle(g, Rect, Args.Colour_Foreground)
        System.Windows.Forms.TextRenderer.DrawText(g, S, Args.Font, Rect, CType(Args.Colour_Text, Color), Color.Transparent, TextFormatFlags.VerticalCenter Or TextFormatFlags.WordEllipsis)
        ' This is half the text height, rounded to even by Convert.ToInt32: a height of 15 gives
        ' 7.5 and thus 8, and a height of 17 gives 8.5 and thus 8.
        ExpanderOffset = Convert.ToInt32(TextSize.Height / 2)

        Return Rect
    End Function
End Class
End Namespace
