''' <summary>
''' Fills Region from Map, each cell taking the Map cell at the same place in proportion, so a 4 by
''' 4 map stretched to 8 by 8 gives 2 by 2 blocks.
''' </summary>
Public Class Stretch
    Public Map As Matrix.Numbers
    Public Region As Matrix.Region
    Public Result As Matrix.Numbers
    Public Sub Perform()
        Dim UpperX As Integer
        Dim i As Integer
        Dim Position As Integer()
        Dim j As Integer
        UpperX = Region.Sizes.GetUpperBound(0)
        Result = New Matrix.Numbers(Region)
        For i = 0 To Result.Region.Last
            Position = Result.Region.GetPosition(i)
            For j = 0 To UpperX
                Position(j) = Position(j) * Map.Region.Sizes(j) \ Region.Sizes(j)
            Next j
            Result.Values(i) = Map.Values(Map.Region.GetNumber(Position))
        Next i
    End Sub
End Class
