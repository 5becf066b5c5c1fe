''' <summary>
''' Tests the map operations by building small maps from flat value lists and checking each
''' operation's Result against worked numbers. The Map helper fills a region's values in flat order,
''' where the first dimension varies fastest. The Generated helper runs Generate from a fixed seed,
''' so the tests that use it can compare runs.
''' </summary>
Public Class MapTests
    Private Shared Function Map(ByVal Sizes As Integer(), ByVal Wrapping As Boolean(), ByVal ParamArray Values As Double()) As Matrix.Numbers
        Dim Result As New Matrix.Numbers(New Matrix.Region(Sizes, Wrapping))
        Values.CopyTo(Result.Values, 0)
        Return Result
    End Function

    ''' <summary>
    ''' Uses a 2 by 3 region that wraps only in its first dimension; the same seed gives the same
    ''' values.
    ''' </summary>
    Private Shared Function Generated(ByVal Inflations As Integer, ByVal Seed As Integer) As Matrix.Numbers
        Dim Generator As New Generate
        Generator.Region = New Matrix.Region({2, 3}, {True, False})
        Generator.Inflations = Inflations
        Generator.Generator = New System.Random(Seed)
        Generator.Perform()
        Return Generator.Result
    End Function

    <Fact>
    Public Sub GenerateDoublesEveryDimensionPerInflation()
        Dim Inflated As Matrix.Numbers = Generated(3, 7)

        ' Three inflations double each size three times, so 2 and 3 become 16 and 24.
        Assert.Equal({2, 3}, Generated(0, 7).Region.Sizes)
        Assert.Equal({16, 24}, Inflated.Region.Sizes)
        Assert.Equal({True, False}, Inflated.Region.Wrapping)
        Assert.Equal(Inflated.Values, Generated(3, 7).Values)
        Assert.NotEqual(Inflated.Values, Generated(3, 8).Values)
        Assert.True(Inflated.Values.Max() > Inflated.Values.Min())
    End Sub

    <Fact>
    Public Sub RescaleMapsOntoTheRangeAndAFlatMapOntoItsMidpoint()
        Dim Rescaler As New Rescale
        Rescaler.Map = Map({3}, Nothing, 2, 3, 6)
        Rescaler.Minimum = 0
        Rescaler.Maximum = 1
        Rescaler.Perform()
        ' The values 2, 3 and 6 span a width of 4, so (3 - 2) / 4 gives 0.25.
        Assert.Equal({0, 0.25, 1}, Rescaler.Result.Values)

        Rescaler.Map = Map({2}, Nothing, 4, 4)
        Rescaler.Maximum = 10
        Rescaler.Perform()
        ' A flat map has no spread to scale, so every cell takes the midpoint of 0 and 10.
        Assert.Equal({5.0, 5.0}, Rescaler.Result.Values)
    End Sub

    <Fact>
    Public Sub ClampHoldsValuesInRange()
        Dim Clamper As New Clamp
        Clamper.Map = Map({3}, Nothing, -4, 0.5, 300)
        Clamper.Minimum = 0
        Clamper.Maximum = 1
        Clamper.Perform()

        Assert.Equal({0, 0.5, 1}, Clamper.Result.Values)
    End Sub

    <Fact>
    Public Sub MultiplyDivideAndToPowerSignedWorkCellByCell()
        Dim Product As New Multiply
        Product.SourceA = Map({2}, Nothing, 3, -2)
        Product.SourceB = Map({2}, Nothing, 4, 5)
        Product.Perform()
        Dim Quotient As New Divide
        Quotient.Numerator = Map({2}, Nothing, 3, 1)
        Quotient.Denominator = Map({2}, Nothing, 4, 0)
        Quotient.Perform()
        Dim Power As New ToPowerSigned
        Power.Map = Map({2}, Nothing, -8, 9)
        Power.Exponent = Map({2}, Nothing, 1 / 3, 0.5)
        Power.Perform()

        Assert.Equal({12, -10}, Product.Result.Values)
        Assert.Equal({0.75, Double.PositiveInfinity}, Quotient.Result.Values)
        Assert.Equal(-2, Power.Result.Values(0), 10)
        Assert.Equal(3, Power.Result.Values(1), 10)
    End Sub

    <Fact>
    Public Sub SumCollapsesTheFlaggedDimensions()
        Dim Summer As New Sum
        ' The first dimension varies fastest, so each row of four values (1 to 4, 10 to 40, then
        ' 0, 0, 0, 1) sums to 10, 100 and 1.
        Summer.Map = Map({4, 3}, Nothing, 1, 2, 3, 4, 10, 20, 30, 40, 0, 0, 0, 1)
        Summer.Dimensions = {True, False}
        Summer.Perform()

        Assert.Equal({1, 3}, Summer.Result.Region.Sizes)
        Assert.Equal({10, 100, 1}, Summer.Result.Values)
    End Sub

    <Fact>
    Public Sub DistanceFadeFallsFromTheCentre()
        Dim Fade As New DistanceFade
        Fade.Sizes = {3, 3}
        Fade.Perform()

        ' Cell 4 is the centre of the 3 by 3 grid, cell 1 is an edge neighbour and cell 0 is a
        ' corner.
        Assert.Equal(1, Fade.Result.Values(4), 10)
        Assert.Equal(0.5, Fade.Result.Values(1), 10)
        Assert.Equal(1 - Math.Sqrt(0.5), Fade.Result.Values(0), 10)
    End Sub

    <Fact>
    Public Sub ResizeTakesAWindowThatWrapsRoundTheMap()
        Dim Resizer As New Resize
        Resizer.Map = Map({3, 3}, Nothing, 0, 1, 2, 3, 4, 5, 6, 7, 8)
        Resizer.Offset = {2, 2}
        Resizer.Size = {2, 2}
        Resizer.Perform()

        ' The window starts at (2, 2) and steps past the edge back to 0, giving cells 8, 6, 2 and
        ' 0.
        Assert.Equal({8, 6, 2, 0}, Resizer.Result.Values)
    End Sub

    <Fact>
    Public Sub SmoothRadiusReachesAcrossOnlyAWrappingEdge()
        Dim Smooth As New SmoothRadius
        Smooth.Radius = 1
        Smooth.Map = Map({5}, {False}, 0, 0, 0, 0, 12)
        Smooth.Perform()
        ' Without wrapping, cell 3 averages 0, 0 and 12, giving 4, and cell 4 has only itself and
        ' cell 3, so (0 + 12) / 2 gives 6.
        Assert.Equal({0, 0, 0, 4, 6}, Smooth.Result.Values)

        Smooth.Map = Map({5}, {True}, 0, 0, 0, 0, 12)
        Smooth.Perform()
        ' With wrapping, cell 0 reaches cell 4, so it averages 12, 0 and 0, giving 4.
        Assert.Equal({4, 0, 0, 4, 4}, Smooth.Result.Values)

        Smooth.Radius = 1.5
        Smooth.Map = Map({3, 3}, Nothing, 9, 0, 0, 0, 0, 0, 0, 0, 0)
        Smooth.Perform()
        ' A radius of 1.5 takes in the diagonals, so the corner averages four cells and the centre
        ' averages all nine.
        Assert.Equal(9 / 4, Smooth.Result.Values(0), 10)
        Assert.Equal(1, Smooth.Result.Values(4), 10)
    End Sub
End Class
