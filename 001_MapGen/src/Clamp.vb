''' <summary>
''' Provides operations on Matrix.Numbers maps. Each is configured through public fields and run by
''' Perform, which puts a newly built map in Result and writes nothing into its inputs. Element-wise
''' operations pair operands by flat index, so the operands must share one region layout, and the
''' result takes the first operand's region. Other operations reshape maps by summing dimensions
''' away, copying a window, or building a radial fade. Generate builds random noise by alternating
''' perturbation, smoothing and grid doubling, with a hook after each doubling.
''' </summary>
Public Class Rescale
    Public Map As Matrix.Numbers
    Public Minimum As Double
    Public Maximum As Double
    Public Result As Matrix.Numbers
    Public Sub Perform()
        Dim ValueMin As Double
        Dim ValueMax As Double
        Dim i As Integer
        Dim Factor As Double
        Dim Multiplier As Double
        ValueMin = Double.MaxValue
        ValueMax = Double.MinValue
        For i = 0 To Map.Region.Last
            If Map.Values(i) < ValueMin Then ValueMin = Map.Values(i)
            If Map.Values(i) > ValueMax Then ValueMax = Map.Values(i)
        Next i
        Result = New Matrix.Numbers(Map.Region)
        ' A flat map has no range to stretch, so every cell gets the midpoint of the target range
        ' instead of a division by zero.
        If ValueMax - ValueMin = 0 Then
            Factor = (Minimum + Maximum) / 2
            For i = 0 To Result.Region.Last
                Result.Values(i) = Factor
            Next
        Else
            ' The source range is mapped linearly onto Minimum to Maximum: for values 2 to 6 and a
            ' target of 0 to 1, the multiplier is 0.25, so 3 maps to 0.25.
            Multiplier = (Maximum - Minimum) / (ValueMax - ValueMin)
            For i = 0 To Result.Region.Last
                Result.Values(i) = Minimum + (Map.Values(i) - ValueMin) * Multiplier
            Next
        End If
    End Sub
End Class

''' <summary>
''' Result has Region's sizes doubled once per inflation. An 8 by 8 region with Inflations 2 gives
''' 32 by 32, with noise amplitudes below 1, 0.5 and 0.25 added at 8, 16 and 32 cells per side.
''' Generator must be set before Perform.
''' </summary>
Public Class Generate
    Public Region As Matrix.Region
    Public Inflations As Integer
    Public Generator As System.Random
    Public Result As Matrix.Numbers
    Protected ToInflate As Matrix.Numbers
    Protected Sub Randomize(ByVal multiplier As Double)
        Dim i As Integer
        Dim Position As Integer()
        Dim Value As Double
        For i = 0 To ToInflate.Region.Last
            Position = ToInflate.Region.GetPosition(i)
            Value = ToInflate.Values(i) + Generator.NextDouble * multiplier
            ToInflate.Position(Position) = Value
        Next i
    End Sub
    Public Sub Perform()
        Dim UpperX As Integer
        Dim Stretcher As Stretch
        Dim NewSize As Integer()
        Dim Smooth As SmoothRadius
        Dim Count As Integer
        Dim Multiplier As Double
        Dim i As Integer

        UpperX = Region.Sizes.GetUpperBound(0)
        ToInflate = New Matrix.Numbers(Region)

        Stretcher = New Stretch
        Smooth = New SmoothRadius
        Smooth.Radius = 2.5

        Multiplier = 1
        Count = 0
        Do
            Randomize(Multiplier)
            Multiplier *= 0.5

            Smooth.Map = ToInflate
            Smooth.Perform()
            ToInflate = Smooth.Result

            ' The exit test sits after smoothing but before stretching, so the last and finest
            ' grid is randomized and smoothed but never stretched.
            If Count = Inflations Then Exit Do Else Count += 1

            Stretcher.Map = ToInflate

            ReDim NewSize(UpperX)
            For i = 0 To UpperX
                NewSize(i) = ToInflate.Region.Sizes(i) * 2
            Next i
            Stretcher.Region = New Matrix.Region(NewSize, Region.Wrapping)

            Stretcher.Perform()
            ToInflate = Stretcher.Result

            ' Subclasses receive the amplitude that the next Randomize will use, and they can
            ' change ToInflate before that pass.
            AfterInflate(Multiplier)
        Loop

        Result = ToInflate
    End Sub
    Protected Overridable Sub AfterInflate(ByVal multiplier As Double)
    End Sub
End Class
Public Class Multiply
    Public SourceA As Matrix.Numbers
    Public SourceB As Matrix.Numbers
    Public Result As Matrix.Numbers
    Public Sub Perform()
        Dim i As Integer
        Result = New Matrix.Numbers(SourceA.Region)
        For i = 0 To Result.Region.Last
            Result.Values(i) = SourceA.Values(i) * SourceB.Values(i)
        Next i
    End Sub
End Class
Public Class ToPowerSigned
    Public Map As Matrix.Numbers
    Public Exponent As Matrix.Numbers
    Public Result As Matrix.Numbers
    Public Sub Perform()
        Dim i As Integer
        Result = New Matrix.Numbers(Map.Region)
        For i = 0 To Result.Region.Last
            ' Raising the magnitude and then restoring the sign avoids the NaN that Math.Pow
            ' returns for a negative base with a fractional exponent: -8 with exponent 1/3 gives
            ' -2.
            Result.Values(i) = Math.Sign(Map.Values(i)) * Math.Pow(Math.Abs(Map.Values(i)), Exponent.Values(i))
        Next i
    End Sub
End Class
Public Class Divide
    Public Numerator As Matrix.Numbers
    Public Denominator As Matrix.Numbers
    Public Result As Matrix.Numbers
    Public Sub Perform()
        Dim i As Integer
        Result = New Matrix.Numbers(Numerator.Region)
        For i = 0 To Result.Region.Last
            Result.Values(i) = Numerator.Values(i) / Denominator.Values(i)
        Next i
    End Sub
End Class
''' <summary>
''' Sums away each dimension flagged True, and Dimensions needs one flag per dimension. For example,
''' a 3 by 4 map with flags {False, True} becomes 3 by 1, and each cell holds the total of its four
''' values along the second dimension.
''' </summary>
Public Class Sum
    Public Map As Matrix.Numbers
    Public Dimensions As Boolean()
    Public Result As Matrix.Numbers
    Public Sub Perform()
        Dim UpperDimensions As Integer
        Dim ResultSizes As Integer()
        Dim i As Integer
        Dim Position As Integer()
        Dim j As Integer
        UpperDimensions = Map.Region.Sizes.GetUpperBound(0)

        ReDim ResultSizes(UpperDimensions)
        For i = 0 To UpperDimensions
            If Dimensions(i) Then
                ResultSizes(i) = 1
            Else
                ResultSizes(i) = Map.Region.Sizes(i)
            End If
        Next i
        Result = New Matrix.Numbers(New Matrix.Region(ResultSizes, Nothing))
        For i = 0 To Map.Region.Last
            Position = Map.Region.GetPosition(i)
            For j = 0 To UpperDimensions
                If Dimensions(j) Then
                    Position(j) = 0
                End If
            Next j
            Result.Values(Result.Region.GetNumber(Position)) += Map.Values(i)
        Next i
    End Sub
End Class
Public Class Clamp
    Public Map As Matrix.Numbers
    Public Minimum As Double
    Public Maximum As Double
    Public Result As Matrix.Numbers
    Public Sub Perform()
        Dim i As Integer
        Result = New Matrix.Numbers(Map.Region)
        For i = 0 To Map.Region.Last
            ' Max is applied before Min, so if Minimum exceeds Maximum, every cell ends up at
            ' Maximum.
            Result.Values(i) = Math.Min(Math.Max(Map.Values(i), Minimum), Maximum)
        Next i
    End Sub
End Class
Public Class DistanceFade
    Public Sizes As Integer()
    Public Result As Matrix.Numbers
    Public Sub Perform()
        Dim UpperRank As Integer
        Dim i As Integer
        Dim Position As Integer()
        Dim Distance As Double
        Dim j As Integer
        Dim Factor As Double
        UpperRank = Sizes.GetUpperBound(0)
        Result = New Matrix.Numbers(New Matrix.Region(Sizes, Nothing))
        For i = 0 To Result.Region.Last
            Position = Result.Region.GetPosition(i)
            Distance = 0
            For j = 0 To UpperRank
                ' Position p of n maps to (p+1)/(n+1)*2-1, so the cells sit symmetrically and
                ' never reach -1 or 1. For n = 3 they are -0.5, 0 and 0.5, giving 1 at the centre
                ' of a 3 by 3 map and about 0.29 at its corners.
                Factor = ((Position(j) + 1) / (Sizes(j) + 1)) * 2 - 1
                Distance += Factor * Factor
            Next j
            Result.Values(i) = Math.Max(1 - Math.Sqrt(Distance), 0)
        Next i
    End Sub
End Class
Public Class Resize
    Public Map As Matrix.Numbers
    Public Offset As Integer()
    Public Size As Integer()
    Public Result As Matrix.Numbers
    Public Sub Perform()
        Dim UpperRank As Integer
        Dim i As Integer
        Dim Position As Integer()
        Dim SourcePosition As Integer()
        Dim j As Integer
        Dim SourceNumber As Integer
        UpperRank = Map.Region.Sizes.GetUpperBound(0)
        Result = New Matrix.Numbers(New Matrix.Region(Size, Nothing))
        For i = 0 To Result.Region.Last
            Position = Result.Region.GetPosition(i)
            ReDim SourcePosition(UpperRank)
            For j = 0 To UpperRank
                SourcePosition(j) = Offset(j) + Position(j)
            Next j
            ' The lookup uses GetNumberWrapped, unlike the GetNumber calls elsewhere. With Offset
            ' {2,0}, result cell (0,0) reads source cell (2,0).
            SourceNumber = Map.Region.GetNumberWrapped(SourcePosition)
            Result.Values(i) = Map.Values(SourceNumber)
        Next i
    End Sub
End Class
