''' <summary>
''' Runs the example with seed 42 and a temporary path. It checks that the file is a PNG 128 pixels
''' wide, the 8 by 8 region after four doublings, and that its pixels differ.
''' </summary>
Public Class ExampleTests
    <Fact>
    Public Sub ExampleSavesNoiseAsAPicture()
        Dim Path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.Guid.NewGuid().ToString() & ".png")
        MapGenExample.Program.Main({"42", Path})

        Using Picture As New System.Drawing.Bitmap(Path)
            Assert.Equal(System.Drawing.Imaging.ImageFormat.Png, Picture.RawFormat)
            Assert.Equal(128, Picture.Width)
            Assert.NotEqual(Picture.GetPixel(0, 0), Picture.GetPixel(64, 64))
        End Using
        System.IO.File.Delete(Path)
    End Sub
End Class
