Public Class Colour
    ''' <summary>
    ''' Gives "#AARRGGBB", the form in which ColorTranslator.FromHtml keeps the alpha.
    ''' </summary>
    Public Shared Function BytesToColourHex(ByVal R As Byte, ByVal G As Byte, ByVal B As Byte, ByVal A As Byte) As String
        Return "#" & A.ToString("X2") & R.ToString("X2") & G.ToString("X2") & B.ToString("X2")
    End Function
End Class
