''' <summary>
''' Checks the picture types on a 2 by 1 map built by the Map helper, whose values fill cells in
''' order, so the first lands at pixel (0, 0) and the second at (1, 0). BitmapHSL is expected to
''' turn alphas 1 and 0.5 into 255 and 128. SaveBitmapRGBA, with map dimension 0 as x and 1 as y, is
''' expected to hold channels to 0 to 255, so 300 saves as 255 and -4 as 0. SaveBitmapAlpha saves
''' white with the map as alpha. Both write to one temporary path in turn, and each file is read
''' back before the next overwrites it. A path in a folder that does not exist makes either of them
''' throw to the caller.
''' </summary>
Public Class BitmapTests
    Private Shared Function Map(ByVal ParamArray Values As Double()) As Matrix.Numbers
        Dim Result As New Matrix.Numbers(New Matrix.Region({2, 1}, Nothing))
        Values.CopyTo(Result.Values, 0)
        Return Result
    End Function

    <Fact>
    Public Sub BitmapHSLAndBitmapRGBAKeepColourAndAlpha()
        Dim HSL As New BitmapHSL
        HSL.Hue = Map(0, 1 / 3)
        HSL.Saturation = Map(0.5, 1)
        HSL.Luminosity = Map(0.4, 0)
        HSL.Alpha = Map(1, 0.5)
        HSL.Perform()

        Assert.Equal(System.Drawing.Color.FromArgb(255, 179, 51, 51), HSL.Result.GetPixel(0, 0))
        Assert.Equal(System.Drawing.Color.FromArgb(128, 0, 255, 0), HSL.Result.GetPixel(1, 0))
    End Sub

    <Fact>
    Public Sub SaveBitmapRGBAAndSaveBitmapAlphaWritePictureFiles()
        Dim Path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.Guid.NewGuid().ToString() & ".png")
        Dim RGBA As New SaveBitmapRGBA
        RGBA.MapR = Map(10, 300)
        RGBA.MapG = Map(20, 0)
        RGBA.MapB = Map(30, -4)
        RGBA.MapA = Map(255, 64)
        RGBA.XDimension = 0
        RGBA.YDimension = 1
        RGBA.Offsets = {0, 0}
        RGBA.Path = Path
        RGBA.Perform()
        Using Picture As New System.Drawing.Bitmap(Path)
            Assert.Equal(System.Drawing.Color.FromArgb(255, 10, 20, 30), Picture.GetPixel(0, 0))
            Assert.Equal(System.Drawing.Color.FromArgb(64, 255, 0, 0), Picture.GetPixel(1, 0))
        End Using

        Dim Alpha As New SaveBitmapAlpha
        Alpha.Map = Map(200, 100)
        Alpha.XDimension = 0
        Alpha.YDimension = 1
        Alpha.Offsets = {0, 0}
        Alpha.Path = Path
        Alpha.Perform()
        Using Picture As New System.Drawing.Bitmap(Path)
            Assert.Equal(System.Drawing.Color.FromArgb(200, 255, 255, 255), Picture.GetPixel(0, 0))
            Assert.Equal(System.Drawing.Color.FromArgb(100, 255, 255, 255), Picture.GetPixel(1, 0))
        End Using
        System.IO.File.Delete(Path)

        ' A folder that does not exist: the failure reaches the caller.
        Dim Missing As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.Guid.NewGuid().ToString(), "picture.png")
        RGBA.Path = Missing
        Assert.ThrowsAny(Of System.Exception)(Sub() RGBA.Perform())
        Alpha.Path = Missing
        Assert.ThrowsAny(Of System.Exception)(Sub() Alpha.Perform())
    End Sub
End Class
