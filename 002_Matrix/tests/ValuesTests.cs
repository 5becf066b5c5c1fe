/*
 * Checks that a map reaches one cell alike through its indexer, its flat Values array and ToArray,
 * and that the rank of ToArray's array follows the region.
 */
using System.Data;
using Matrix;
using Xunit;

public class ValuesTests
{
    [Fact]
    public void IndexerToArrayAndNumbersValuesReachTheSameCell()
    {
        Numbers map = new Numbers(new Region(new int[] { 3, 2 }, null));

        map[2, 1] = 7.5;
        // Flat index 1 is position (1, 0), since dimension 0 varies fastest.
        map.Values[1] = 2.5;

        double[,] array = (double[,])map.ToArray;
        Assert.Equal(7.5, array[2, 1]);
        Assert.Equal(7.5, map.Values[map.Region.GetNumber(new int[] { 2, 1 })]);
        Assert.Equal(2.5, map[1, 0]);
        Assert.Equal(2.5, array[1, 0]);
    }

    [Fact]
    public void ToArrayTakesTheRankOfTheRegion()
    {
        Values<int>.Creator creator = new Values<int>.Creator();
        creator.Region = new Region(new int[] { 4 }, null);
        Values<int> line = creator.Create();
        line[3] = 9;
        // The same creator builds a second map with another region, while the first map keeps its
        // one dimension.
        creator.Region = new Region(new int[] { 2, 3, 4 }, null);
        Values<int> cube = creator.Create();
        cube[1, 2, 3] = 5;

        Assert.Equal(new int[] { 0, 0, 0, 9 }, line.ToArray);
        Assert.Equal(5, ((int[,,])cube.ToArray)[1, 2, 3]);
        Assert.Null(new Values<int>(new Region(new int[0], null)).ToArray);
        Assert.Throws<ConstraintException>(() => new Values<int>(new Region(new int[] { 1, 1, 1, 1 }, null)).ToArray);
    }
}
