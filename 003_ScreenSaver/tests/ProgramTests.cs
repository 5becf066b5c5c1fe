/*
 * Tests Program through the settings dialog and the registry, through Main with an unknown
 * argument, and through a preview run as a separate mono process with only the exe in its folder.
 * The settings test clears Program's registry key under the current user before and after, so
 * values stored by earlier runs can't pass for a save.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using ScreenSaver;
using Xunit;

public class ProgramTests
{
    [Fact]
    public void ConfigurationFormSavesOnOKAndNotOnCancel()
    {
        // The false argument makes the delete pass quietly when the key is absent.
        Registry.CurrentUser.DeleteSubKeyTree(Program.RegistryKey, false);
        using (ConfigurationForm form = new ConfigurationForm())
        {
            // PerformClick only clicks a button that can be selected, and that needs the form
            // shown.
            form.Show();
            form.DetailInput.Value = 2;
            form.ButtonCancel.PerformClick();
        }
        int detail = -1;
        Assert.False(Program.SettingLoadInt("detail", ref detail, 0, 6));

        using (ConfigurationForm form = new ConfigurationForm())
        {
            form.Show();
            form.DetailInput.Value = 2;
            form.SmoothInput.Checked = !Program.DrawSmooth;
            form.BlurInput.Value = 3;
            form.RedrawIntervalInput.Value = 4;
            form.InterlaceInput.Checked = !Program.Interlace;
            form.SourcePeriodInput.Value = 7;
            form.PickerPeriodInput.Value = 8;
            form.ButtonOK.PerformClick();
        }
        // The slots start at 0 and the booleans at the current defaults, none equal to the values
        // set above, so a load that leaves them unchanged fails an assert.
        int[] numbers = new int[5];
        bool smooth = Program.DrawSmooth;
        bool interlace = Program.Interlace;
        Program.SettingLoadInt("detail", ref numbers[0], 0, 6);
        Program.SettingLoadInt("blur", ref numbers[1], 0, 6);
        Program.SettingLoadInt("redrawInterval", ref numbers[2], 0, 6);
        Program.SettingLoadInt("sourcePeriod", ref numbers[3], 2, 8);
        Program.SettingLoadInt("pickerPeriod", ref numbers[4], 2, 8);
        Program.SettingLoadBool("smooth", ref smooth);
        Program.SettingLoadBool("interlace", ref interlace);
        // The key is deleted before the asserts so that a failed assert leaves no settings behind.
        Registry.CurrentUser.DeleteSubKeyTree(Program.RegistryKey, false);

        Assert.Equal(new int[] { 2, 3, 4, 7, 8 }, numbers);
        Assert.Equal(!Program.DrawSmooth, smooth);
        Assert.Equal(!Program.Interlace, interlace);
    }

    [Fact]
    public void UnknownArgumentShowsTheInvalidArgumentMessage()
    {
        string message = null;
        // This Windows Forms timer ticks on this thread's message loop, which keeps running inside
        // the modal message box that Main shows.
        using (Timer timer = new Timer())
        {
            // Mono's message box keeps its text in this field.
            timer.Tick += delegate
            {
                // Forms are copied to a list first because closing one changes
                // Application.OpenForms.
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                {
                    FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                    if (text == null) continue;
                    message = (string)text.GetValue(form);
                    form.Close();
                }
            };
            timer.Start();
            typeof(Program).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { new string[] { "/x" } });
        }

        Assert.Equal("Command line argument is invalid", message);
    }

    [Fact]
    public void ExeAloneInAFolderStartsThePreviewInTheGivenWindow()
    {
        string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
        Directory.CreateDirectory(folder);
        string exe = Path.Combine(folder, "ScreenSaver.exe");
        File.Copy(typeof(Program).Assembly.Location, exe);
        using (Form host = new Form())
        {
            host.Show();
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + exe + "\" /p:" + host.Handle);
            start.UseShellExecute = false;
            // If the process ends, its error output becomes the assert message.
            start.RedirectStandardError = true;
            using (Process process = Process.Start(start))
            {
                // A preview runs until its window goes; a start that fails ends at once.
                bool ended = process.WaitForExit(5000);
                if (!ended) process.Kill();
                Assert.False(ended, process.StandardError.ReadToEnd());
            }
        }
        Directory.Delete(folder, true);
    }
}
