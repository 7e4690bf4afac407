''' <summary>
''' Hue, saturation and luminance of a colour, each on a 0-1 scale.
''' </summary>
Friend Class RGBHSL
    Public Structure HSL
        Public H As Double
        Public S As Double
        Public L As Double
    End Structure

    Public Shared Function RGB_to_HSL(ByVal c As Color) As HSL
        Dim result As HSL
        result.H = c.GetHue() / 360
        result.S = c.GetSaturation()
        result.L = c.GetBrightness()
        Return result
    End Function
End Class
