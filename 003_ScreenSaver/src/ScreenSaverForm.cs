/*
 * Draws an animated colour field with OpenGL, either full screen on one monitor or inside a
 * preview window. Five Transitions objects each produce random maps on background threads. For
 * each cell, the X and Y picker maps give a coordinate that looks up hue, saturation and
 * luminosity in the three source maps. The Shown handler lays out the maps, starts the generators,
 * waits until every channel has filled its slots and the GL context exists, and then starts the
 * timer. Each tick advances the channels, blends the new colours into an RGBA texture and draws it
 * stretched over the window. Moving the mouse far enough, clicking or pressing a key exits.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using OpenTK;
using OpenTK.Graphics;
using OpenTK.Graphics.OpenGL;
using KeyPressEventArgs = System.Windows.Forms.KeyPressEventArgs;

namespace ScreenSaver
{
    public class ScreenSaverForm : Form
    {
        /// <summary>
        /// SetParent and GetClientRect embed the form in the preview window in the second
        /// constructor.
        /// </summary>
        [DllImport("user32.dll")]
        static extern IntPtr SetParent(IntPtr hWndChild, IntPtr hWndNewParent);
        [DllImport("user32.dll")]
        static extern int SetWindowLong(IntPtr hWnd, int nIndex, IntPtr dwNewLong);
        [DllImport("user32.dll", SetLastError = true)]
        static extern int GetWindowLong(IntPtr hWnd, int nIndex);
        [DllImport("user32.dll")]
        static extern bool GetClientRect(IntPtr hWnd, out Rectangle lpRect);

        /// <summary>
        /// The picker channels map each screen cell to a position in the source maps; SourceH,
        /// SourceS and SourceL hold the colour components looked up there.
        /// </summary>
        internal readonly Transitions PickersX = new Transitions();
        internal readonly Transitions PickersY = new Transitions();
        internal readonly Transitions SourceH = new Transitions();
        internal readonly Transitions SourceS = new Transitions();
        internal readonly Transitions SourceL = new Transitions();

        /// <summary>
        /// Requests 32-bit colour, a 24-bit depth buffer, no stencil buffer and one sample.
        /// </summary>
        internal readonly GLControl OpenTKControl = new OpenTK.GLControl(new GraphicsMode(new ColorFormat(32), 24, 0, 1));

        /// <summary>
        /// Initializing stops the Shown setup from running twice; Drawing stops a tick from
        /// starting while the previous one is still running.
        /// </summary>
        internal bool Initializing;
        internal bool Drawing;
        /// <summary>
        /// Texture holds 4 bytes (RGBA) for each cell of TextureRegion, a square whose side is a
        /// power of two.
        /// </summary>
        internal Matrix.Region TextureRegion;
        internal byte[] Texture;
        /// <summary>
        /// Counts drawn frames; its parity chooses which half of the checkerboard is updated when
        /// interlacing.
        /// </summary>
        internal long FrameNumber;

        /// <summary>
        /// Null until the first mouse move, which records the reference point for the exit
        /// distance.
        /// </summary>
        internal MousePosition MousePos;
        internal Random Random;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Timer DisplayTimer;

        /// <summary>
        /// Full-screen form placed over the given screen, topmost with the cursor hidden. The exit
        /// handlers are attached to both the form and the GL control, because the control later
        /// fills the form and receives the input.
        /// </summary>
        public ScreenSaverForm(Screen target, Random random)
        {
            InitializeComponent();

            this.Random = random;

            WindowState = FormWindowState.Normal;
            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.Manual;
            Bounds = target.Bounds;
            Cursor.Hide();
            TopMost = true;

            this.MouseMove += Handler_MouseMove;
            this.MouseClick += Handler_MouseClick;
            this.KeyPress += Handler_KeyPress;

            OpenTKControl.MouseMove += Handler_MouseMove;
            OpenTKControl.MouseClick += Handler_MouseClick;
            OpenTKControl.KeyPress += Handler_KeyPress;
        }

        /// <summary>
        /// Preview form placed inside the window with the given handle and sized to its client
        /// area; it attaches no input handlers.
        /// </summary>
        public ScreenSaverForm(IntPtr windowHandle)
        {
            InitializeComponent();

            SetParent(this.Handle, windowHandle);

            WindowState = FormWindowState.Normal;
            FormBorderStyle = FormBorderStyle.None;
            Rectangle parentRect;
            GetClientRect(windowHandle, out parentRect);
            Size = parentRect.Size;
            Location = new Point(0, 0);

            this.Random = new Random();
        }

        /// <summary>
        /// Periods are in milliseconds, because each tick adds FrameInterval to Progress; for
        /// example, a picker exponent of 4 gives 16000 ms per map and a source exponent of 6 gives
        /// 64000 ms.
        /// </summary>
        private void GenerateLayouts()
        {
            DisplayTimer.Interval = Math.Max(Program.FrameInterval,1);
            int gridLCMLoopPeriod = 1000;
            int periodPickers = gridLCMLoopPeriod << Program.PickerPeriodExponent;
            int periodSource = gridLCMLoopPeriod << Program.SourcePeriodExponent;

            // The bounds handed to Rescale put each hue map's minimum between 0 and 4 with a span
            // of 1, so the tick folds hue back into 0 to 1; saturation and luminosity always get 0
            // to 1.
            Matrix.Region sourceReg = new Matrix.Region( new int[] { 1, 1 }, new bool[] { true,true } );
            this.SourceH.Generator.Inflations = 7;
            this.SourceH.Generator.Region = sourceReg;
            this.SourceH.MinMin = 0.00;
            this.SourceH.MinRange = 4.00;
            this.SourceH.RangeMin = 1.00;
            this.SourceH.RangeRange = 0.00;
            this.SourceH.Period = periodSource;

            sourceReg = new Matrix.Region( new int[] { 1, 1 }, new bool[] { true,true } );
            this.SourceS.Generator.Inflations = 6;
            this.SourceS.Generator.Region = sourceReg;
            this.SourceS.MinMin = 0.00;
            this.SourceS.MinRange = 0.00;
            this.SourceS.RangeMin = 1.00;
            this.SourceS.RangeRange = 0.00;
            this.SourceS.Period = periodSource;

            sourceReg = new Matrix.Region( new int[] { 1, 1 }, new bool[] { true,true } );
            this.SourceL.Generator.Inflations = 7;
            this.SourceL.Generator.Region = sourceReg;
            this.SourceL.MinMin = 0.00;
            this.SourceL.MinRange = 0.00;
            this.SourceL.RangeMin = 1.00;
            this.SourceL.RangeRange = 0.00;
            this.SourceL.Period = periodSource;

            // One picker cell covers up to 256 pixels on each axis; for example, a 1920x1080
            // screen gives 8x5.
            Matrix.Region pickerRegion = new Matrix.Region( new int[] { (int)Math.Ceiling(this.Bounds.Width/256.00), (int)Math.Ceiling(this.Bounds.Height/256.00) }, new bool[] { false, false } );

            this.PickersX.Generator.Inflations = Program.PickerDetail;
            this.PickersX.Generator.Region = pickerRegion;
            this.PickersX.MinMin = 0.00;
            this.PickersX.MinRange = 2.00;
            this.PickersX.RangeMin = 1.00;
            this.PickersX.RangeRange = 0.00;
            this.PickersX.Period = periodPickers;

            this.PickersY.Generator.Inflations = Program.PickerDetail;
            this.PickersY.Generator.Region = pickerRegion;
            this.PickersY.MinMin = 0.00;
            this.PickersY.MinRange = 2.00;
            this.PickersY.RangeMin = 1.00;
            this.PickersY.RangeRange = 0.00;
            this.PickersY.Period = periodPickers;


            // The texture side is the smallest power of two that covers the picker size shifted by
            // PickerDetail; 8<<5 = 256 and 5<<5 = 160 give a side of 256.
            int textureWidth = pickerRegion.Sizes[0] << Program.PickerDetail;
            int textureHeight = pickerRegion.Sizes[1] << Program.PickerDetail;
            int textureSide=1;
            while (textureSide < textureWidth || textureSide < textureHeight)
            {
                textureSide <<= 1;
            }
            this.TextureRegion = new Matrix.Region(new int[] { textureSide, textureSide }, null);
            this.Texture = new byte[this.TextureRegion.Count * 4];
            // Alpha is set to opaque once here, because each tick writes only the RGB bytes.
            for (int i = 0; i < this.TextureRegion.Count; i++)
            {
                this.Texture[i * 4 + 3] = 255;
            }
        }

        /// <summary>
        /// Checks that all five channels have a pending map before shifting any of them, so the
        /// channels always hold the same number of filled slots.
        /// </summary>
        private bool ShiftPickers()
        {
            if (this.PickersX.NextMap == null) return false;
            if (this.PickersY.NextMap == null) return false;
            if (this.SourceH.NextMap == null) return false;
            if (this.SourceS.NextMap == null) return false;
            if (this.SourceL.NextMap == null) return false;
            this.PickersX.Shift();
            this.PickersY.Shift();
            this.SourceH.Shift();            
            this.SourceS.Shift();         
            this.SourceL.Shift();
            return true;
        }

        /// <summary>
        /// Distance is measured from the first recorded position, not the last one, so small moves
        /// add up. An offset of (40,50) is about 64.03, which truncates to 64 and does not exit; a
        /// further step does.
        /// </summary>
        private void Handler_MouseMove(object sender, MouseEventArgs e)
        {
            Point dst= new Point(e.X, e.Y);

            if (MousePos == null)
            {
                MousePos = new MousePosition(dst);
            }
            else
            {                
                int diffx= dst.X - MousePos.Value.X;
                int diffy= dst.Y - MousePos.Value.Y;
                int distance= (int)Math.Sqrt( diffx*diffx + diffy*diffy );
                if (distance > 64) Exit();
            }
        }

        /// <summary>
        /// Sets the flag so the generator threads leave their loops, then ends the message loop,
        /// which closes every form.
        /// </summary>
        private void Exit()
        {
            Program.TerminateThreads = true;
            Application.Exit();
        }

        private void Handler_KeyPress(object sender, KeyPressEventArgs e)
        {
            Exit();
        }

        private void Handler_MouseClick(object sender, MouseEventArgs e)
        {
            Exit();
        }

        private void DisplayTimer_Tick(object sender, EventArgs e)
        {
            // Lets a form notice an exit started elsewhere, such as by another screen's form.
            if (Program.TerminateThreads) Application.Exit();

            if (Drawing) return;

                        
            this.Drawing = true;     
            bool thingsPresent = true;
            // The && chain stops at the first channel without a ready map, so the later channels
            // are not tried this tick and the frame is skipped with Progress unchanged; the next
            // tick tries again.
            thingsPresent = thingsPresent && SourceH.TryShift();
            thingsPresent = thingsPresent && SourceS.TryShift();
            thingsPresent = thingsPresent && SourceL.TryShift();
            thingsPresent = thingsPresent && PickersX.TryShift();
            thingsPresent = thingsPresent && PickersY.TryShift();

            if (thingsPresent == false)
            {
                Drawing = false;
                return;
            }
          
            // Blend weights are recomputed from each channel's current Progress before any
            // GetValue call.
            SourceH.UpdateT();
            SourceS.UpdateT();
            SourceL.UpdateT();
            PickersX.UpdateT();
            PickersY.UpdateT();

            // The loop runs over the cells of the picker map, which the generator may have
            // enlarged beyond pickerRegion.
            Matrix.Region region = PickersX.Maps[0].Region;

            for(int i=0;i< region.Count;i++)
            {
                int[] position=region.GetPosition(i);
                // With interlacing, cells whose x and y have the same parity, such as (0,0), are
                // written on odd frames, and the others, such as (1,0), on even frames, so each
                // cell changes every second frame.
                if(Program.Interlace ==false ||((position[0]%2 == 0) == (position[1]%2 == 0)) != (FrameNumber % 2 == 0))
                {
                    double px=this.PickersX.GetValue(i);
                    double py=this.PickersY.GetValue(i);
                    // A picker value times a density, floored, becomes an integer source position;
                    // 1.37 * 128 gives 175. GetNumberWrapped folds positions beyond the source
                    // map's size back in.
                    double valueL=Math.Floor(px * Program.LuminosityDensity);
                    double valueL2=Math.Floor(py * Program.LuminosityDensity);
                    int[] posL= new int[]{(int)valueL, (int)valueL2};

                    double lValue=(float)this.SourceL.GetValue(this.SourceL.Maps[0].Region.GetNumberWrapped(posL));
                    // Reshapes luminosity along a sine curve and then squares it: 0.5 becomes 0.5
                    // and then 0.25, while 1 stays 1, so mid tones darken.
                    double lValueD=(float)( ( Math.Sin(((lValue - 0.5) * Math.PI)) + 1.00) / 2.00);
                    lValueD *= lValueD;
                    double valueH=Math.Floor(px * Program.HueDensity);
                    double valueH2=Math.Floor(py * Program.HueDensity);
                    int[] posH= new int[] { (int)valueH, (int)valueH2 };

                    RGBProject.HSL hsl= new RGBProject.HSL();
                    // Hue can reach about 5 from the source range, so it is folded into [0,1);
                    // 3.25 becomes 0.25. The check on the next line throws if the result still
                    // falls outside that range.
                    hsl.Hue = UnsignedMod((float)SourceH.GetValue(SourceH.Maps[0].Region.GetNumberWrapped(posH)), 1f);
                    if ((hsl.Hue < 0.00) || (hsl.Hue >= 1.00)) throw new Exception();

                    // Saturation samples its map at twice the density of hue and luminosity, so
                    // its pattern varies faster across the screen.
                    double valueS=Math.Floor(px * Program.SaturationDensity);
                    double valueS2=Math.Floor(py * Program.SaturationDensity);
                    int[] posS = new int[] { (int)valueS, (int)valueS2 };

                    hsl.Saturation = (float)this.SourceS.GetValue(SourceS.Maps[0].Region.GetNumberWrapped(posS));
                    hsl.Luminosity = (float)lValueD;

                    RGBProject.RGB rgb= hsl.ToRGB();
                    // Blend weight of the new colour: 2^(-blur/2), so blur 0 replaces the old
                    // colour, blur 2 mixes half and half, and blur 6 keeps 0.125 of the new
                    // colour. Each channel is scaled by 256, floored and capped at 255.
                    float opacity=(float) Math.Pow(2.00, Program.BlurExponent / -2.00);
                    // The byte index comes from the cell's position in the texture's coordinates,
                    // which works because the texture is at least as large as the picker region.
                    int num=this.TextureRegion.GetNumber(position) * 4;
                    Texture[num] = (byte)Math.Min(255.00, Math.Floor(256f*((rgb.Red * opacity) + ((Texture[num]/255f) * (1f - opacity)))));
                    Texture[num + 1] = (byte)Math.Min(255.00, Math.Floor(256f*((rgb.Green * opacity) + ((Texture[num + 1]/255f) * (1f - opacity)))));
                    Texture[num + 2] = (byte)Math.Min(255.00, Math.Floor(256f*((rgb.Blue * opacity) + ((Texture[num + 2]/255f) * (1f - opacity)))));
                }
            }

            // A texture is created and uploaded each frame, then deleted after the buffers are
            // swapped.
            int texH=GL.GenTexture();
            this.OpenTKControl.MakeCurrent();

            GL.BindTexture(TextureTarget.Texture2D, texH);
            // Mirrored repeat wrapping on both axes; DrawSmooth selects linear or nearest
            // magnification.
            GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureWrapS, (int)TextureWrapMode.MirroredRepeat);
            GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureWrapT, (int)TextureWrapMode.MirroredRepeat);
            if (Program.DrawSmooth)
            {
                GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureMagFilter, (int)TextureMagFilter.Linear);
            }
            else
            {
                GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureMagFilter, (int)TextureMagFilter.Nearest);
            }
            GL.TexParameter(TextureTarget.Texture2D, TextureParameterName.TextureMinFilter, (int)TextureMinFilter.Nearest); //nearest
            GL.TexImage2D(TextureTarget.Texture2D, 0, PixelInternalFormat.Rgba8, this.TextureRegion.Sizes[0], this.TextureRegion.Sizes[1], 0, PixelFormat.Rgba, PixelType.UnsignedByte, this.Texture);
            GL.BindTexture(TextureTarget.Texture2D, 0);

            GL.Viewport(new Rectangle(new Point(0, 0), new Size(this.OpenTKControl.Width, this.OpenTKControl.Height)));
            GL.Clear(ClearBufferMask.DepthBufferBit | ClearBufferMask.ColorBufferBit);
            GL.MatrixMode(MatrixMode.Projection);
            // The projection maps the unit square onto the viewport, so the quad from (0,0) to
            // (1,1) fills the control.
            Matrix4 ortMat = Matrix4.CreateOrthographicOffCenter(0.00f, 1.00f, 0.00f, 1.00f, -1.00f, 1.00f);
            GL.LoadMatrix(ref ortMat);
            GL.MatrixMode(MatrixMode.Modelview);
            GL.LoadIdentity();

            // Only part of the power-of-two texture holds data; a 256x160 picker in a 256 texture
            // gives tcx 1 and tcy 0.625, so only the filled area is stretched over the screen.
            float tcx=(float)region.Sizes[0] / this.TextureRegion.Sizes[0];
            float tcy=(float)region.Sizes[1] / this.TextureRegion.Sizes[1];

            // Replace mode uses the texel colours directly and ignores the vertex colour.
            GL.TexEnv(TextureEnvTarget.TextureEnv, TextureEnvParameter.TextureEnvMode, (int)TextureEnvMode.Replace);
            GL.BindTexture(TextureTarget.Texture2D, texH);
            GL.Begin(BeginMode.Quads);
            GL.Color3(1.00f, 1.00f, 1.00f);
            GL.TexCoord2(0.00f, 0.00f); GL.Vertex2(0.00f, 0.00f);
            GL.TexCoord2(0.00f, tcy); GL.Vertex2(0.00f, 1.00f);
            GL.TexCoord2(tcx, tcy); GL.Vertex2(1.00f, 1.00f);
            GL.TexCoord2(tcx, 0.00f); GL.Vertex2(1.00f, 0.00f);
            GL.End();

            GL.BindTexture(TextureTarget.Texture2D, 0);
            GL.Flush();

            this.OpenTKControl.SwapBuffers();

            GL.DeleteTexture(texH);

            // Progress advances by the nominal interval, not by the time that actually passed, so
            // late ticks slow the animation rather than making it skip.
            long length=Program.FrameInterval;

            SourceH.Progress += length;
            SourceS.Progress += length;
            SourceL.Progress += length;
            PickersX.Progress += length;
            PickersY.Progress += length;

            FrameNumber++;

            Drawing = false;
        }

        /// <summary>
        /// Like %, but for a positive modulus the result lies in [0, modulus); -0.25 mod 1 gives
        /// 0.75.
        /// </summary>
        private int UnsignedMod(int number, int modulus)
        {
            int value = number % modulus;
            if (value < 0) value += modulus;
            return value;            
        }

        private float UnsignedMod(float number, float modulus)
        {
            float value = number % modulus;
            if (value<0) value += modulus;
            return value;
        }

        private double UnsignedMod(double number, double modulus)
        {
            double value = number % modulus;
            if (value<0) value += modulus;
            return value;            
        }

        /// <summary>
        /// Fills a 32-bit integer with random bytes, so the seed may be negative.
        /// </summary>
        private int NextRandomInteger()
        {
            byte[] bytes = new byte[4];
            Random.NextBytes(bytes);
            return BitConverter.ToInt32(bytes, 0);
        }

        /// <summary>
        /// GenerateLayouts must run before Start, because the generator threads read the regions
        /// and bounds it sets. The shift loop below fills all TransitionsCount slots, so no Maps
        /// entry is null by the first tick. DoEvents keeps the form responsive during each wait.
        /// </summary>
        private void ScreenSaverForm_Shown(object sender, EventArgs e)
        {
            if (Initializing) return;
            Initializing = true;

            GenerateLayouts();

            SourceH.Start(NextRandomInteger());
            SourceS.Start(NextRandomInteger());
            SourceL.Start(NextRandomInteger());
            PickersX.Start(NextRandomInteger());
            PickersY.Start(NextRandomInteger());

            // Fill all three transition slots with generated maps

            int sources = 0;

            while (sources < Program.TransitionsCount)
            {
                while (ShiftPickers() == false)
                {
                    System.Threading.Thread.Sleep(10);
                    Application.DoEvents();
                }

                sources++;
            }

            // Wait for the OpenGL context

            while (OpenTKControl.Context == null)
            {
                System.Threading.Thread.Sleep(50);
                Application.DoEvents();
            }

            this.Controls.Add(OpenTKControl);
            OpenTKControl.Dock = DockStyle.Fill;
            OpenTKControl.BackColor = Color.Black;

            OpenTKControl.MakeCurrent();
            GL.ShadeModel(ShadingModel.Smooth);
            GL.Enable(EnableCap.Texture2D);
            GL.Viewport(new Rectangle(new Point(0, 0), new Size(this.OpenTKControl.Width, this.OpenTKControl.Height)));
            GL.ClearColor(0.00f, 0.00f, 0.00f, 1.00f);
            GL.Clear(ClearBufferMask.DepthBufferBit | ClearBufferMask.ColorBufferBit);
            GL.Flush();
            OpenTKControl.SwapBuffers();

            // The interval is clamped to between 1 and 60000 ms; the largest FrameInterval, 3200
            // ms, already fits.
            DisplayTimer.Interval = Math.Min( Math.Max(Program.FrameInterval,1), 60000 );

            // The timer starts only here, after the maps and GL state are ready.
            DisplayTimer.Enabled = true;
        }

        /// <summary>
        /// Closing any one form ends the whole application.
        /// </summary>
        private void ScreenSaverForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            Exit();
        }

        /// <summary>
        /// Exits when the form no longer has a Parent.
        /// </summary>
        private void ScreenSaverForm_ParentChanged(object sender, EventArgs e)
        {
            if (Parent == null)
            {
                Exit();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.DisplayTimer = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // DisplayTimer
            // 
            this.DisplayTimer.Interval = 60000;
            this.DisplayTimer.Tick += new System.EventHandler(this.DisplayTimer_Tick);
            // 
            // ScreenSaverForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Black;
            this.ClientSize = new System.Drawing.Size(757, 462);
            this.Name = "ScreenSaverForm";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.ScreenSaverForm_FormClosed);
            this.Shown += new System.EventHandler(this.ScreenSaverForm_Shown);
            this.ParentChanged += new System.EventHandler(this.ScreenSaverForm_ParentChanged);
            this.ResumeLayout(false);
        }
    }
}
