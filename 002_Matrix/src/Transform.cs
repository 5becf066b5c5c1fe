/*
 * Groups a source Values, three per-dimension integer arrays and a destination Values, and has no
 * logic.
 */
namespace Matrix
{
    public class Transform<DataType>
    {
        public Values<DataType> Values;
        public int[] DimensionSources;
        public int[] DimensionOffsets;
        public int[] DimensionIntervals;
        public Values<DataType> Destination;
    }
}
