''' <summary>
''' Renders numeric maps as System.Drawing bitmaps. The RGBA classes read a two-dimensional slice of
''' a map that may have more dimensions. Offsets gives a coordinate for every dimension, XDimension
''' and YDimension choose the dimensions walked as columns and rows, and each sampled value is
''' clamped into a 0 to 255 byte. The saving classes write the bitmap to Path and dispose it, while
''' BitmapRGBA leaves it in Result for the caller. BitmapHSL turns hue, saturation, luminosity and
''' alpha maps into channel maps scaled by 256 and passes them to BitmapRGBA.
''' </summary>
Public Class SaveBitmapRGBA
    Public MapR As Matrix.Numbers
    Public MapG As Matrix.Numbers
    Public MapB As Matrix.Numbers
    Public MapA As Matrix.Numbers
    Public XDimension As Integer
    Public YDimension As Integer
    Public Offsets As Integer()
    Public Path As String
    Public Sub Perform()
        Dim Region As Matrix.Region
        Dim UpperX As Integer
        Dim Bitmap As System.Drawing.Bitmap
        Dim Offset As Integer()
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim R, G, B, A As Byte
        ' All four channel maps are indexed through MapR's region, so they must share its sizes
        ' and layout.
        Region = MapR.Region
        UpperX = Region.Sizes.GetUpperBound(0)
        Bitmap = New System.Drawing.Bitmap(Region.Sizes(XDimension), Region.Sizes(YDimension))
        For y = 0 To Region.Sizes(YDimension) - 1
            For x = 0 To Region.Sizes(XDimension) - 1
                ' A fresh array is built from Offsets for each pixel, so Offsets needs an entry
                ' for every dimension of the region.
                ReDim Offset(UpperX)
                For i = 0 To UpperX
                    Offset(i) = Offsets(i)
                Next i
                Offset(XDimension) = x
                Offset(YDimension) = y
                ' Clamping to 255.9999 before flooring keeps the result a valid byte: 300 becomes
                ' 255, -3 becomes 0 and 12.7 becomes 12.
                R = Math.Floor(Math.Min(Math.Max(MapR.Values(Region.GetNumber(Offset)), 0), 255.9999))
                G = Math.Floor(Math.Min(Math.Max(MapG.Values(Region.GetNumber(Offset)), 0), 255.9999))
                B = Math.Floor(Math.Min(Math.Max(MapB.Values(Region.GetNumber(Offset)), 0), 255.9999))
                A = Math.Floor(Math.Min(Math.Max(MapA.Values(Region.GetNumber(Offset)), 0), 255.9999))
                Bitmap.SetPixel(x, y, System.Drawing.ColorTranslator.FromHtml(Colour.BytesToColourHex(R, G, B, A)))
            Next x
        Next y
        Try
            Bitmap.Save(Path)
        Finally
            Bitmap.Dispose()
        End Try
    End Sub
End Class
Public Class SaveBitmapAlpha
    Public Map As Matrix.Numbers
    Public XDimension As Integer
    Public YDimension As Integer
    Public Offsets As Integer()
    Public Path As String
    Public Sub Perform()
        Dim UpperX As Integer
        Dim Bitmap As System.Drawing.Bitmap
        Dim Offset As Integer()
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim V As Byte
        UpperX = Map.Region.Sizes.GetUpperBound(0)
        Bitmap = New System.Drawing.Bitmap(Map.Region.Sizes(XDimension), Map.Region.Sizes(YDimension))
        For y = 0 To Map.Region.Sizes(YDimension) - 1
            For x = 0 To Map.Region.Sizes(XDimension) - 1
                ReDim Offset(UpperX)
                For i = 0 To UpperX
                    Offset(i) = Offsets(i)
                Next i
                ' Unlike SaveBitmapRGBA, x and y are added to the offsets rather than replacing
                ' them, so the X and Y entries of Offsets shift the sampled window.
                Offset(XDimension) += x
                Offset(YDimension) += y
                V = Math.Floor(Math.Min(Math.Max(Map.Values(Map.Region.GetNumber(Offset)), 0), 255.9999))
                Bitmap.SetPixel(x, y, System.Drawing.ColorTranslator.FromHtml(Colour.BytesToColourHex(255, 255, 255, V)))
            Next x
        Next y
        Try
            Bitmap.Save(Path)
        Finally
            Bitmap.Dispose()
        End Try
    End Sub
End Class
''' <summary>
''' Builds the same clamped RGBA image as SaveBitmapRGBA but keeps it in Result, so disposing the
''' bitmap falls to the caller.
''' </summary>
Public Class BitmapRGBA
    Public MapR As Matrix.Numbers
    Public MapG As Matrix.Numbers
    Public MapB As Matrix.Numbers
    Public MapA As Matrix.Numbers
    Public XDimension As Integer
    Public YDimension As Integer
    Public Offsets As Integer()
    Public Result As System.Drawing.Bitmap
    Public Sub Perform()
        Dim Region As Matrix.Region
        Dim UpperX As Integer
        Dim Offset As Integer()
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim R, G, B, A As Byte
        Region = MapR.Region
        UpperX = Region.Sizes.GetUpperBound(0)
        Result = New System.Drawing.Bitmap(Region.Sizes(XDimension), Region.Sizes(YDimension))
        For y = 0 To Region.Sizes(YDimension) - 1
            For x = 0 To Region.Sizes(XDimension) - 1
                ReDim Offset(UpperX)
                For i = 0 To UpperX
                    Offset(i) = Offsets(i)
                Next i
                Offset(XDimension) = x
                Offset(YDimension) = y
                R = Math.Floor(Math.Min(Math.Max(MapR.Values(Region.GetNumber(Offset)), 0), 255.9999))
                G = Math.Floor(Math.Min(Math.Max(MapG.Values(Region.GetNumber(Offset)), 0), 255.9999))
                B = Math.Floor(Math.Min(Math.Max(MapB.Values(Region.GetNumber(Offset)), 0), 255.9999))
                A = Math.Floor(Math.Min(Math.Max(MapA.Values(Region.GetNumber(Offset)), 0), 255.9999))
                ' Fully opaque pixels skip the hex round trip: the RGB function puts red in the
                ' low byte, which is the OLE colour layout that FromOle reads.
                If A = 255 Then
                    Result.SetPixel(x, y, System.Drawing.ColorTranslator.FromOle(RGB(R, G, B)))
                Else
                    Result.SetPixel(x, y, System.Drawing.ColorTranslator.FromHtml(Colour.BytesToColourHex(R, G, B, A)))
                End If
            Next x
        Next y
    End Sub
End Class
Public Class BitmapHSL
    Public Hue As Matrix.Numbers
    Public Saturation As Matrix.Numbers
    Public Luminosity As Matrix.Numbers
    Public Alpha As Matrix.Numbers
    Public Result As System.Drawing.Bitmap
    Public Sub Perform()
        Dim Region As Matrix.Region
        Dim RGB As BitmapRGBA
        Dim WeightR, WeightG, WeightB As Double
        Dim BaseLine As Double
        Dim HueOffsetG, HueOffsetB As Double
        Dim i As Integer
        Dim Grey As Double
        Region = Hue.Region
        RGB = New BitmapRGBA
        RGB.MapR = New Matrix.Numbers(Region)
        RGB.MapG = New Matrix.Numbers(Region)
        RGB.MapB = New Matrix.Numbers(Region)
        RGB.MapA = New Matrix.Numbers(Region)
        ' Each offset lies half a turn past a channel's peak hue, so red peaks at hue 0, green at
        ' one third and blue at two thirds.
        BaseLine = 0.5
        HueOffsetG = (1 / 2 + 1 / 3)
        HueOffsetB = (1 / 2 - 1 / 3)
        For i = 0 To Hue.Region.Last
            ' Each weight is a clamped triangle around its channel's peak. With t as the distance
            ' from the peak in half turns, the weight is 1 up to t = 1/3 and falls to 0 at t =
            ' 2/3. Adding 1 keeps the Mod operand non-negative for hues of 0 and up, because Mod
            ' keeps the sign of the dividend. At hue 1/6, red and green both weigh 1, which gives
            ' yellow.
            WeightR = Math.Min(Math.Max(2 - 3 * Math.Abs(2 * ((1 + Hue.Values(i) - BaseLine) Mod 1) - 1), 0), 1)
            WeightG = Math.Min(Math.Max(2 - 3 * Math.Abs(2 * ((1 + Hue.Values(i) - HueOffsetG) Mod 1) - 1), 0), 1)
            WeightB = Math.Min(Math.Max(2 - 3 * Math.Abs(2 * ((1 + Hue.Values(i) - HueOffsetB) Mod 1) - 1), 0), 1)
            ' Saturation blends the hue colour with a grey of level L. For example, hue 0, S 0.5
            ' and L 0.4 give Grey 0.2, red 179.2, and green and blue 51.2, floored later to 179,
            ' 51 and 51.
            Grey = Luminosity.Values(i) * (1 - Saturation.Values(i))
            ' Scaling by 256 splits 0 to 1 into 256 equal bins; a full value of 1 gives 256, and
            ' BitmapRGBA's clamp brings that back to 255.
            RGB.MapR.Values(i) = 256 * (WeightR * Saturation.Values(i) + Grey)
            RGB.MapG.Values(i) = 256 * (WeightG * Saturation.Values(i) + Grey)
            RGB.MapB.Values(i) = 256 * (WeightB * Saturation.Values(i) + Grey)
            RGB.MapA.Values(i) = 256 * Alpha.Values(i)
        Next i
        ' The channel maps share Hue's region, so its dimension 0 becomes columns and dimension 1
        ' becomes rows, with no offset.
        RGB.Offsets = {0, 0}
        RGB.XDimension = 0
        RGB.YDimension = 1
        RGB.Perform()
        Result = RGB.Result
    End Sub
End Class
