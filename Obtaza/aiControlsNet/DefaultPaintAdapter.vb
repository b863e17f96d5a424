' Supplies the fallback painter for items that have no more specific adapter. Load stores any
' object, and Paint draws that object's ToString text, or "(Nothing)" for a null item, through the
' shared PaintBasicText helper, which other painters can also call. Instances are duplicated with
' a shallow memberwise clone, so each copy keeps its own item reference once Load is called on it.
Namespace aiControlsNet


Public Class DefaultPaintAdapter
  Implements IPaintAdapter

  Protected _Item As Object = Nothing


  ''' <summary>
  ''' Accepts every item, so this adapter never turns down anything offered to it.
  ''' </summary>
  Public Overridable Function TestAdapter(ByVal item As Object) As Boolean Implements IAdapter.TestAdapter

    Return True

  End Function

  Public Overridable Function Copy() As Obtaza.AIControlsNet.IAdapter Implements Obtaza.AIControlsNet.IAdapter.Copy

    Return TryCast(MyBase.MemberwiseClone, IAdapter)

  End Function

  Public Overridable Function Load(ByVal Obj As Object) As Boolean Implements IAdapter.Load

    _Item = Obj

    Return True

  End Function

  Public Overridable Function Paint(ByVal Top As Integer, ByVal Left As Integer, ByVal Right As Integer, _
            ByVal Args As PaintArguments, ByVal Sender As Object, ByVal g As Graphics, _
            ByRef ExpanderOffset As Integer) As Rectangle Implements IPaintAdapter.Paint

    Return PaintBasicText(If(_Item Is Nothing, "(Nothing)", _Item.ToString), Top, Left, Right, Args, Sender, g, ExpanderOffset)


  End Function

  Public Shared Function PaintBasicText(ByVal DisplayText As String, ByVal Top As Integer, ByVal Left As Integer, _
              ByVal Right As Integer, ByVal Args As PaintArguments, _
              ByVal Sender As Object, ByVal g As Graphics, _
              ByRef ExpanderOffset As Integer) As Rectangle

    With Args
      Dim Flags As TextFormatFlags = TextFormatFlags.WordBreak Or TextFormatFlags.WordEllipsis
      ' Text wraps to the Right minus Left width and is capped at 1000 pixels high, and the
      ' resulting rectangle is only as wide as the measured text.
      Dim Size As Size = TextRenderer.MeasureText(DisplayText, .Font, New Size(Right - Left, 1000), Flags)
      Dim Area As Rectangle = New Rectangle(Left, Top, Size.Width, Size.Height)


      Drawing.DrawFilledRectangle(g, Area, .Colour_Foreground)
      TextRenderer.DrawText(g, DisplayText, .Font, Area, .Colour_Text, Color.Transparent, Flags)

      ' Half the drawn text height, rounded by CInt to the nearest even integer on a tie: a
      ' 15-pixel-high block gives 8, and a 13-pixel one gives 6.
      ExpanderOffset = CInt(Size.Height / 2)

      Return Area
    End With
  End Function

End Class

End Namespace
