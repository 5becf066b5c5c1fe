
namespace Matrix
{
    /// <summary>
    /// The shape of a map: its size in each dimension, and which dimensions wrap round so that
    /// their last cell neighbours their first. Cells are numbered with dimension 0 varying fastest.
    /// </summary>
    public class Region
    {
        public readonly int[] Sizes;
        public readonly bool[] Wrapping;
        public readonly int Count;

        /// <summary>
        /// A null wrapping means that no dimension wraps.
        /// </summary>
        public Region(int[] sizes, bool[] wrapping)
        {
            this.Sizes = sizes;
            this.Wrapping = wrapping;
            this.Count = 1;
            foreach (int size in sizes)
            {
                this.Count *= size;
            }
        }

        public int Last
        {
            get
            {
                return this.Count - 1;
            }
        }

        public int GetNumber(int[] position)
        {
            int number = 0;
            for (int i = this.Sizes.Length - 1; i >= 0; i--)
            {
                number = number * this.Sizes[i] + position[i];
            }
            return number;
        }

        /// <summary>
        /// Each call returns a new array, which the caller may change.
        /// </summary>
        public int[] GetPosition(int number)
        {
            int[] position = new int[this.Sizes.Length];
            for (int i = 0; i < this.Sizes.Length; i++)
            {
                position[i] = number % this.Sizes[i];
                number /= this.Sizes[i];
            }
            return position;
        }

        /// <summary>
        /// Brings each coordinate into 0 to size - 1 first, so -1 is the last cell and size the
        /// first.
        /// </summary>
        public int GetNumberWrapped(int[] position)
        {
            int[] wrapped = new int[this.Sizes.Length];
            for (int i = 0; i < this.Sizes.Length; i++)
            {
                wrapped[i] = position[i] % this.Sizes[i];
                if (wrapped[i] < 0) wrapped[i] += this.Sizes[i];
            }
            return this.GetNumber(wrapped);
        }
    }
}
