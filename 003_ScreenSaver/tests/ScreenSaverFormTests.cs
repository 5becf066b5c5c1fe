/*
 * Tests ScreenSaverForm in this process: a full-screen saver drawing frames, input that ends it by
 * setting Program.TerminateThreads, and a preview sized to a given window. xUnit builds the class
 * anew for each test, so the flag is cleared before every test and set again after it.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ScreenSaver;
using Xunit;

// The forms share one display and Program's static settings.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ScreenSaverFormTests : IDisposable
{
    public ScreenSaverFormTests()
    {
        Program.TerminateThreads = false;
    }

    public void Dispose()
    {
        // Ends the generator threads of the forms that a test made.
        Program.TerminateThreads = true;
    }

    [Fact]
    public void ShownSaverDrawsItsTransitionsIntoTheTexture()
    {
        using (ScreenSaverForm form = new ScreenSaverForm(Screen.PrimaryScreen, new Random(1)))
        {
            form.Show();
            Stopwatch watch = Stopwatch.StartNew();
            // DoEvents lets the form draw while the test waits, for at most 60 seconds.
            while (form.FrameNumber < 2 && watch.ElapsedMilliseconds < 60000)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }

            Assert.True(form.FrameNumber >= 2);
            Assert.Equal(Screen.PrimaryScreen.Bounds, form.Bounds);
            Assert.Equal(new int[] { 128, 128 }, form.SourceH.Maps[0].Region.Sizes);
            // Indexes 3, 7, 11 and so on are left out, so some byte among the other three of every
            // four must be non-zero.
            Assert.Contains(form.Texture.Where((value, i) => i % 4 != 3), value => value != 0);
        }
    }

    [Fact]
    public void KeyClickOrFarMoveEndsTheSaverButASmallMoveDoesNot()
    {
        using (ScreenSaverForm form = new ScreenSaverForm(Screen.PrimaryScreen, new Random(1)))
        {
            // After a first move to (100, 100), a move 40 and 30 pixels away leaves the saver
            // running and one 50 and 50 away ends it.
            Raise(form.OpenTKControl, "OnMouseMove", new MouseEventArgs(MouseButtons.None, 0, 100, 100, 0));
            Raise(form.OpenTKControl, "OnMouseMove", new MouseEventArgs(MouseButtons.None, 0, 140, 130, 0));
            Assert.False(Ended());
            Raise(form.OpenTKControl, "OnMouseMove", new MouseEventArgs(MouseButtons.None, 0, 150, 150, 0));
            Assert.True(Ended());
            // Ended clears the flag, so the key press and the click must each set it again.
            Raise(form.OpenTKControl, "OnKeyPress", new KeyPressEventArgs('a'));
            Assert.True(Ended());
            Raise(form.OpenTKControl, "OnMouseClick", new MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0));
            Assert.True(Ended());
        }
    }

    [Fact]
    public void PreviewTakesTheClientSizeOfItsHostWindow()
    {
        using (Form host = new Form())
        {
            Panel area = new Panel();
            area.Bounds = new Rectangle(10, 10, 200, 150);
            host.Controls.Add(area);
            host.Show();
            // A borderless panel's client size equals its 200 by 150 bounds, which the preview
            // takes.
            using (ScreenSaverForm preview = new ScreenSaverForm(area.Handle))
            {
                Assert.Equal(new Size(200, 150), preview.Size);
            }
        }
    }

    /// <summary>
    /// Whether the saver was told to end since the last look. It also takes the quit message that
    /// each Exit leaves, which would end the next message loop on this thread.
    /// </summary>
    private static bool Ended()
    {
        bool ended = Program.TerminateThreads;
        Program.TerminateThreads = false;
        Application.DoEvents();
        return ended;
    }

    private static void Raise(Control control, string method, EventArgs e)
    {
        // The handlers are protected on Control, so they are looked up there; Invoke still calls
        // the control's overrides.
        typeof(Control).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(control, new object[] { e });
    }
}
