''' <summary>
''' Each cell becomes the mean of the cells no further than Radius from it. A dimension that wraps
''' reaches across its edge to the opposite side; in one that does not, cells beyond the edge are
''' left out of the mean.
''' </summary>
Public Class SmoothRadius
    Public Map As Matrix.Numbers
    Public Radius As Double
    Public Result As Matrix.Numbers
    Public Sub Perform()
        Dim UpperX As Integer
        Dim Reach As Integer
        Dim OffsetSizes As Integer()
        Dim Offsets As Matrix.Region
        Dim Offset As Integer()
        Dim Within As New List(Of Integer())
        Dim Length As Double
        Dim i As Integer
        Dim j As Integer
        Dim Position As Integer()
        Dim Neighbour As Integer()
        Dim Inside As Boolean
        Dim Total As Double
        Dim Count As Integer
        UpperX = Map.Region.Sizes.GetUpperBound(0)
        Reach = Math.Floor(Radius)

        ' The offsets to take are those of a cube of side 2 * Reach + 1 round the cell that lie
        ' within Radius of its centre.
        ReDim OffsetSizes(UpperX)
        For j = 0 To UpperX
            OffsetSizes(j) = 2 * Reach + 1
        Next j
        Offsets = New Matrix.Region(OffsetSizes, Nothing)
        For i = 0 To Offsets.Last
            Offset = Offsets.GetPosition(i)
            Length = 0
            For j = 0 To UpperX
                Offset(j) -= Reach
                Length += Offset(j) * Offset(j)
            Next j
            If Math.Sqrt(Length) <= Radius Then Within.Add(Offset)
        Next i

        Result = New Matrix.Numbers(Map.Region)
        ReDim Neighbour(UpperX)
        For i = 0 To Map.Region.Last
            Position = Map.Region.GetPosition(i)
            Total = 0
            Count = 0
            For Each Offset In Within
                Inside = True
                For j = 0 To UpperX
                    Neighbour(j) = Position(j) + Offset(j)
                    If Neighbour(j) < 0 Or Neighbour(j) >= Map.Region.Sizes(j) Then
                        If Map.Region.Wrapping Is Nothing OrElse Not Map.Region.Wrapping(j) Then Inside = False
                    End If
                Next j
                If Inside Then
                    Total += Map.Values(Map.Region.GetNumberWrapped(Neighbour))
                    Count += 1
                End If
            Next Offset
            Result.Values(i) = Total / Count
        Next i
    End Sub
End Class
