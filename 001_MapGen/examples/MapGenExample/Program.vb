''' <summary>
''' Makes hue, saturation and luminosity noise on a small wrapping region and saves it as a PNG.
''' Use: MapGenExample.exe seed path
''' </summary>
Public Module Program
    ''' <summary>
    ''' Builds one layer by having Generate inflate Region four times, which the tests show doubles
    ''' each size per inflation, so 8 by 8 becomes 128 by 128. Rescale then maps its values onto 0
    ''' to 1.
    ''' </summary>
    Function Noise(ByVal Region As Matrix.Region, ByVal Generator As System.Random) As Matrix.Numbers
        Dim Generating As New MapGen.Generate
        Dim Rescaling As New MapGen.Rescale
        Generating.Region = Region
        Generating.Inflations = 4
        Generating.Generator = Generator
        Generating.Perform()
        Rescaling.Map = Generating.Result
        Rescaling.Minimum = 0
        Rescaling.Maximum = 1
        Rescaling.Perform()
        Return Rescaling.Result
    End Function

    Sub Main(ByVal Args As String())
        Dim Generator As New System.Random(Integer.Parse(Args(0)))
        Dim Region As New Matrix.Region({8, 8}, {True, True})
        Dim Picture As New MapGen.BitmapHSL
        ' All three layers draw from the one Generator in turn, so a seed repeats its picture only
        ' while this order stays.
        Picture.Hue = Noise(Region, Generator)
        Picture.Saturation = Noise(Region, Generator)
        Picture.Luminosity = Noise(Region, Generator)
        Picture.Alpha = New Matrix.Numbers(Picture.Hue.Region)
        For i As Integer = 0 To Picture.Alpha.Region.Last
            Picture.Alpha.Values(i) = 1
        Next i
        Picture.Perform()
        Picture.Result.Save(Args(1), System.Drawing.Imaging.ImageFormat.Png)
    End Sub
End Module
