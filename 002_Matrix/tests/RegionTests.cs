/*
 * Checks Region's numbering on a 2 by 3 by 4 region: the count, each dimension's step, GetPosition
 * undoing GetNumber, and wrapped coordinates.
 */
using Matrix;
using Xunit;

public class RegionTests
{
    [Fact]
    public void NumbersCellsWithDimensionZeroFastest()
    {
        Region region = new Region(new int[] { 2, 3, 4 }, null);

        Assert.Equal(24, region.Count);
        Assert.Equal(23, region.Last);
        Assert.Equal(1, region.GetNumber(new int[] { 1, 0, 0 }));
        Assert.Equal(2, region.GetNumber(new int[] { 0, 1, 0 }));
        // Dimension 2 steps by the product of the sizes before it, 2 times 3.
        Assert.Equal(6, region.GetNumber(new int[] { 0, 0, 1 }));
        for (int i = 0; i <= region.Last; i++)
        {
            Assert.Equal(i, region.GetNumber(region.GetPosition(i)));
        }
    }

    [Fact]
    public void WrappedNumberingBringsEveryCoordinateIntoRange()
    {
        Region region = new Region(new int[] { 2, 3, 4 }, new bool[] { true, true, true });

        Assert.Equal(region.GetNumber(new int[] { 1, 0, 3 }), region.GetNumberWrapped(new int[] { -1, 3, -1 }));
        // 8 % 2 is 0, -7 % 3 is -1 and becomes 2, and 97 % 4 is 1.
        Assert.Equal(region.GetNumber(new int[] { 0, 2, 1 }), region.GetNumberWrapped(new int[] { 8, -7, 97 }));
    }
}
