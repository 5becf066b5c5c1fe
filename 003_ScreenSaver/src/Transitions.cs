/*
 * Supplies the maps for one channel, a rolling set of TransitionsCount maps plus one pending map.
 * A background thread generates a map into NextMap whenever it is empty. The UI thread moves
 * NextMap into Maps each time Progress passes Period, which empties NextMap and prompts the next
 * generation. UpdateT turns Progress into cosine weights, and GetValue blends the maps with them,
 * so the oldest map fades out just as it is dropped.
 */
using System;
using System.Threading;
using MapGen;
using Matrix;

namespace ScreenSaver
{
    class Transitions
    {
        public readonly Numbers[] Maps = new Numbers[Program.TransitionsCount];
        public readonly Generate Generator = new Generate();
        public Numbers NextMap;
        public Thread Thread;
        public double MinMin;
        public double MinRange;
        public double RangeMin;
        public double RangeRange;
        public long Period;
        public long Progress;
        public double[] MapsT;

        /// <summary>
        /// Generator's Region and the bounds below must be set first, because the new thread starts
        /// generating at once.
        /// </summary>
        public void Start(int seed)
        {
            Generator.Generator = new Random(seed);

            Thread=new Thread(this.GenerateLoop);
            Thread.IsBackground=true;
            Thread.Start();
            
        }

        /// <summary>
        /// Returns true with no change until a period has elapsed. After that it returns false
        /// while no map is ready, keeping Progress at or above Period so later calls retry.
        /// </summary>
        public bool TryShift()
        {
            if (Progress < Period) return true;
            if (NextMap == null) return false;
            Shift();
            Progress -= Period;
            return true;
        }

        public void UpdateT()
        {
            double scalef= (double)Progress / Period;
            MapsT= new double[Program.TransitionsCount];

            double totT=0.00;
            for (int i=0;i<Program.TransitionsCount;i++)
            {
                // At scalef 0 the raw weights are 0.75, 0.75 and 0, so slot 2, the newest, is
                // silent; at scalef 1 they are 0, 0.75 and 0.75. After Shift moves each map down
                // one slot, the weights carry on smoothly.
                double curT = ((1.00 - Math.Cos(((i+1.00-scalef) * Math.PI * 2.00) / 3.00)) / 2.00);
                MapsT[i] = curT;
                totT += curT;
            }
            for (int i = 0; i < Program.TransitionsCount; i++)
            {
                this.MapsT[i] /= totT;
            }
        }

        /// <summary>
        /// Drops Maps[0], moves the rest down one slot, puts NextMap last and clears it, which lets
        /// GenerateLoop generate the next map.
        /// </summary>
        public bool Shift()
        {
            if (NextMap == null) throw new Exception();
            int i=0;
            for (;i<Program.TransitionsCount - 1; i++) this.Maps[i] = this.Maps[i + 1];
            this.Maps[i] = this.NextMap;
            this.NextMap = null;
            return true;
        }

        /// <summary>
        /// Generates whenever no map is pending and checks again every 50 ms otherwise; it returns
        /// once TerminateThreads is set.
        /// </summary>
        public void GenerateLoop()
        {
            while (true)
            {
                if (Program.TerminateThreads == true)
                {
                    return;
                }
                if (NextMap == null) Generate();
                else
                {
                    System.Threading.Thread.Sleep(50);
                }
            }
        }
        public void Generate()
        {
            if (this.NextMap != null) throw new Exception();
            Generator.Perform();
            Rescale rescaler=new Rescale();
            // The bounds passed to Rescale: minimum = MinMin + rand * MinRange and maximum =
            // minimum + RangeMin + rand * RangeRange; for hue that gives a minimum in [0,4) and a
            // maximum one higher.
            rescaler.Minimum = this.MinMin + (this.Generator.Generator.NextDouble() * this.MinRange);
            rescaler.Maximum = rescaler.Minimum + this.RangeMin + (this.Generator.Generator.NextDouble() * this.RangeRange);
            rescaler.Map = this.Generator.Result;
            rescaler.Perform();
            this.NextMap = rescaler.Result;
        }

        /// <summary>
        /// Needs UpdateT to have run and every slot to be filled; address indexes each map's Values
        /// directly.
        /// </summary>
        public double GetValue(int address)
        {
            double value=0.00;
            for (int i=0;i<Program.TransitionsCount;i++) value += this.MapsT[i] * this.Maps[i].Values[address];
            return value;
        }
    }

}
