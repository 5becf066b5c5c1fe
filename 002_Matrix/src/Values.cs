/*
 * Stores a grid's cells in one flat array sized by a Region, which turns position arrays into cell
 * numbers. The indexer reads and writes cells through the Region's wrapped numbering. ToArray
 * copies cells into a .NET array of rank one to three through the plain numbering. Creator builds
 * Values for a Region assigned to it beforehand, and Numbers exposes a double grid's flat cells
 * directly.
 */
using System;
using System.Data;
using System.Runtime.CompilerServices;

namespace Matrix
{
    public class Values<DataType>
    {
        /// <summary>
        /// One cell per Region.Count; the reference can't be reassigned, but its elements can be
        /// written.
        /// </summary>
        public readonly DataType[] Cells;
        public readonly Region Region;

        public Values(Region region)
        {
            this.Region = region;
            this.Cells = new DataType[region.Count];
        }

        /// <summary>
        /// Gives the indexer the name Position in metadata, for languages that see it as a property
        /// rather than this[].
        /// </summary>
        [IndexerName("Position")]
        public virtual DataType this[params int[] positions]
        {
            get
            {
                return this.Cells[this.Region.GetNumberWrapped(positions)];
            }
            set
            {
                this.Cells[this.Region.GetNumberWrapped(positions)] = value;
            }
        }

        public virtual Array ToArray
        {
            get
            {
                // Chooses the result's rank from the number of dimension sizes.
                switch (this.Region.Sizes.GetLength(0))
                {
                    case 0:
                        // With no dimensions there is nothing to copy, so null is returned instead
                        // of an empty array.
                        return null;
                    case 1:
                        {
                            DataType[] a = new DataType[this.Region.Sizes[0]];
                            for (int x = 0; x <= this.Region.Sizes[0] - 1; x++)
                            {
                                a[x] = this.Cells[this.Region.GetNumber(new int[] { x })];
                            }
                            return a;
                        }
                    case 2:
                        {
                            // Each cell is fetched by its position through GetNumber, so the loop
                            // order only changes visiting order. For example, sizes {2, 3} give a
                            // 2 by 3 array with a[x, y] for x below 2 and y below 3.
                            DataType[,] a = new DataType[this.Region.Sizes[0], this.Region.Sizes[1]];
                            for (int y = 0; y <= this.Region.Sizes[1] - 1; y++)
                            {
                                for (int x = 0; x <= this.Region.Sizes[0] - 1; x++)
                                {
                                    a[x, y] = this.Cells[this.Region.GetNumber(new int[] { x, y })];
                                }
                            }
                            return a;
                        }
                    case 3:
                        {
                            DataType[,,] a = new DataType[this.Region.Sizes[0], this.Region.Sizes[1], this.Region.Sizes[2]];
                            for (int z = 0; z <= this.Region.Sizes[2] - 1; z++)
                            {
                                for (int y = 0; y <= this.Region.Sizes[1] - 1; y++)
                                {
                                    for (int x = 0; x <= this.Region.Sizes[0] - 1; x++)
                                    {
                                        a[x, y, z] = this.Cells[this.Region.GetNumber(new int[] { x, y, z })];
                                    }
                                }
                            }
                            return a;
                        }
                    default:
                        // Ranks above three have no copy case and throw.
                        throw new ConstraintException();
                }
            }
        }

        public class Creator
        {
            /// <summary>
            /// Must be set before Create, since the Values constructor reads the region's Count.
            /// </summary>
            public Region Region;

            public Creator()
            {
            }

            public virtual Values<DataType> Create()
            {
                return new Values<DataType>(this.Region);
            }
        }
    }

    public class Numbers : Values<double>
    {
        public Numbers(Region region) : base(region)
        {
        }

        /// <summary>
        /// The cells by number, under the name that MapGen's maps use.
        /// </summary>
        public double[] Values
        {
            get
            {
                // Returns the same array as Cells, so writes through it change this grid's cells.
                return this.Cells;
            }
        }
    }
}
