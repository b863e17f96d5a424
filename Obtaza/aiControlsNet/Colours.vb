' Converts colours between RGB bytes and hue/saturation/value doubles and derives new colours in
' HSV space. The HSVColour constructors and ToColor route through the private RGBtoHSV and
' HSVtoRGB routines. The public helpers build an HSVColour from a Color, change its components
' through setters that clamp them, and convert back. ColourContrast works on the RGB channels
' directly.
Namespace aiControlsNet
Public Class Colours

    ''' <summary>
    ''' Yields hue in degrees [0, 360) and saturation and value in [0, 1]. Example: (255, 128, 0)
    ''' gives max 1 and min 0, so Value 1, Saturation 1 and Hue 0.502 * 60, about 30.
    ''' </summary>
    Private Shared Sub RGBtoHSV(ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer, ByRef Hue As Double, ByRef Saturation As Double, ByRef Value As Double)

        Dim MaxV As Double
        Dim MinV As Double
        Dim R As Double
        Dim G As Double
        Dim B As Double
        Dim D As Double

        ' And 255 keeps only the low byte, so 256 is read as 0.
        R = (Red And 255) / 255 'Scale R to [0..1]'
        G = (Green And 255) / 255 'Scale G to [0..1]'
        B = (Blue And 255) / 255 'Scale B to [0..1]'

        'Find Max, Min and Δ of {R,G,B}'

        If (R < G) Then 'Min'
            MinV = R
        Else
            MinV = G
        End If
        If (B < MinV) Then MinV = B

        If (R > G) Then 'Max'
            MaxV = R
        Else
            MaxV = G
        End If
        If (B > MaxV) Then MaxV = B

        D = (MaxV - MinV)

        Value = MaxV

        'Calculate Saturation'
        If (MaxV <> 0) Then
            Saturation = D / MaxV
        Else
            Saturation = 0
            Hue = 0 ' Undefined, really, Color is black {R=G=B=0}'
            Exit Sub
        End If

        'Calculate Hue'
        If (D = 0) Then
            Hue = 0 ' Undiffentiated Colour {R=G=B}'
        ElseIf (R = MaxV) Then
            ' The channel tests run R, then G, then B, so a tie for the maximum goes to the
            ' earlier channel.
            Hue = (G - B) / D ' Between Yellow and Magenta'
        ElseIf (G = MaxV) Then
            Hue = 2 + (B - R) / D ' Between Cyan and Yellow'
        Else
            Hue = 4 + (R - G) / D ' Between Magenta and Cyan'
        End If
        Hue = Hue * 60 ' Convert to degrees on a colour wheel'
        ' Only the red branch can go negative: (255, 0, 128) gives (0 - 0.502) * 60, about -30,
        ' which is stored as 330.
        If (Hue < 0) Then Hue = Hue + 360 ' Degrees are non-negative'

    End Sub

    ''' <summary>
    ''' Greys a colour by taking v - s/2, pulling it halfway toward 1 and zeroing saturation. For
    ''' example, v 0.8 and s 0.4 give 0.6 and then 0.8, a grey of 204, while v 0.1 and s 1 give -0.4
    ''' and then 0.3.
    ''' </summary>
    Public Shared Function GetDisabledColour(ByVal iColor As Color) As Color
        Dim HSV As New HSVColour(iColor)
        Dim v As Double = HSV.Value
        Dim s As Double = HSV.Saturation
        Dim m As Double = v - s / 2.0
        m += (1 - m) / 2.0
        HSV.Value = m
        HSV.Saturation = 0
        Return HSV.ToColor
    End Function

    Private Shared Sub HSVtoRGB(ByVal Hue As Double, ByVal Saturation As Double, ByVal Value As Double, ByRef Red As Byte, ByRef Green As Byte, ByRef Blue As Byte)

        Dim f As Double
        Dim p As Double
        Dim q As Double
        Dim t As Double
        Dim r As Double
        Dim g As Double
        Dim b As Double
        Dim I As Integer

        If (Saturation = 0) Then
            ' achromatic (grey)
            r = Value
            g = Value
            b = Value
        Else

            Hue = Hue / 60 ' sector 0 to 5
            ' Int truncates to the sector number; f is how far the hue lies into that sector.
            I = Int(Hue)

            f = Hue - I ' fractional part of h
            p = Value * (1 - Saturation)
            q = Value * (1 - Saturation * f)
            t = Value * (1 - Saturation * (1 - f))

            ' Each sector fixes one channel at Value, one at p and slides the third through q or
            ' t. Example: Hue 90, S 1, V 1 gives sector 1, f 0.5 and q 0.5, so (0.5, 1, 0), which
            ' becomes bytes (128, 255, 0).
            Select Case I
                Case 0
                    r = Value
                    g = t
                    b = p

                Case 1
                    r = q
                    g = Value
                    b = p

                Case 2
                    r = p
                    g = Value
                    b = t

                Case 3
                    r = p
                    g = q
                    b = Value

                Case 4
                    r = t
                    g = p
                    b = Value

                Case Else
                    ' case 5:
                    r = Value
                    g = p
                    b = q
            End Select
        End If


        If r < 0 Then r = 0
        If r > 255 Then r = 255
        If g < 0 Then g = 0
        If g > 255 Then g = 255
        If b < 0 Then b = 0
        If b > 255 Then b = 255

        ' Channels are 0 to 1 here, so scaling by 255 and rounding with CInt gives the byte, and
        ' And 255 keeps the result within Byte range.
        Red = CByte(CInt(r * 255) And 255)
        Green = CByte(CInt(g * 255) And 255)
        Blue = CByte(CInt(b * 255) And 255)

    End Sub


    ''' <summary>
    ''' Scales each component by its factor. The setters then clamp saturation and value to [0, 1]
    ''' and reset a hue outside [0, 360] to 0, so Hue 200 with HPercent 2 comes back as 0.
    ''' </summary>
    Public Shared Function AdjustHSV(ByVal iColor As System.Drawing.Color, ByVal HPercent As Double, ByVal SPercent As Double, ByVal VPercent As Double) As System.Drawing.Color
        Dim CA As New HSVColour(iColor)
        CA.Hue *= HPercent
        CA.Saturation *= SPercent
        CA.Value *= VPercent

        Return CA.ToColor
    End Function

    ''' <summary>
    ''' Mean absolute channel difference scaled to [0, 1]: black against white gives 1, pure red
    ''' against black gives 1/3.
    ''' </summary>
    Public Shared Function ColourContrast(ByVal C1 As System.Drawing.Color, ByVal C2 As System.Drawing.Color) As Double
        Dim Contrast As Double 'This holds the returned colour delta value

        Contrast += (Math.Abs(CInt(C1.R) - CInt(C2.R))) / 255 'RED
        Contrast += (Math.Abs(CInt(C1.G) - CInt(C2.G))) / 255 'GREEN
        Contrast += (Math.Abs(CInt(C1.B) - CInt(C2.B))) / 255 'BLUE

        Return (Contrast / 3) ' Divide colour contrast by 3 to average the contrast across the three colour channels

    End Function


    ''' <summary>
    ''' Turns the hue half a circle and raises the value by half, wrapping past 1: V 0.2 becomes 0.7
    ''' and V 0.8 becomes 0.3.
    ''' </summary>
    Public Shared Function ContrastingColour(ByVal Colour As Color) As Color
        Dim HSV As Colours.HSVColour = New Colours.HSVColour(Colour)

        ' Wrapping here keeps the hue inside the range the Hue setter accepts.
        Dim H As Double = HSV.Hue + 180
        If H >= 360 Then H -= 360
        If H < 0 Then H += 360

        Dim S As Double = HSV.Saturation + 1
        If S > 1 Then S -= 1
        If S < 0 Then S += 1

        Dim V As Double = HSV.Value + 0.5
        If V > 1 Then V -= 1
        If V < 0 Then V += 1

        Dim N As Colours.HSVColour = New Colours.HSVColour(H, S, V)
        Return N.ToColor
    End Function


    Public Structure RGBColour
        Public Red As Byte
        Public Green As Byte
        Public Blue As Byte

        Sub New(ByVal Colour As Color)
            Red = Colour.R
            Blue = Colour.B
            Green = Colour.G
        End Sub

        Public Function ToColor() As Color
            ' RGBColour has no alpha field, so transparency is lost on the round trip through this
            ' structure.
            Return System.Drawing.ColorTranslator.FromOle(RGB(CInt(Red), CInt(Green), CInt(Blue)))
        End Function

        Public Function ToHSV() As HSVColour
            Dim H, S, V As Double
            RGBtoHSV(Red, Green, Blue, H, S, V)
            Return New HSVColour(H, S, V)
        End Function

    End Structure

    Public Structure HSVColour

        Private _Hue As Double
        Property Hue() As Double
            Get
                Return _Hue
            End Get
            Set(ByVal value As Double)
                ' An out-of-range hue is reset to 0 rather than wrapped.
                If value > 360 Or value < 0 Then value = 0
                _Hue = value
            End Set
        End Property

        Private _Saturation As Double
        Property Saturation() As Double
            Get
                Return _Saturation
            End Get
            Set(ByVal value As Double)
                If value > 1 Then value = 1
                If value <= 0 Then value = 0
                _Saturation = value
            End Set
        End Property

        Private _Value As Double
        Property Value() As Double
            Get
                Return _Value
            End Get
            Set(ByVal value As Double)
                If value > 1 Then value = 1
                If value < 0 Then value = 0
                _Value = value
            End Set
        End Property

        Sub New(ByVal H As Double, ByVal S As Double, ByVal V As Double)
            Hue = H
            Saturation = S
            Value = V
        End Sub

        Sub New(ByVal Colour As Color)
            Dim RGB As RGBColour = New RGBColour(Colour)
            ' Writes the fields directly through ByRef, bypassing the clamping setters; RGBtoHSV
            ' already yields in-range values.
            RGBtoHSV(RGB.Red, RGB.Green, RGB.Blue, _Hue, _Saturation, _Value)
        End Sub

        Public Function ToRGB() As RGBColour
            Dim R As RGBColour
            HSVtoRGB(_Hue, _Saturation, _Value, R.Red, R.Green, R.Blue)
            Return R
        End Function

        Public Function ToColor() As Color
            Return ToRGB.ToColor
        End Function


    End Structure


End Class
End Namespace
