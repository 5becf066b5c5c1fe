/*
 * Sets up the process and then runs the screen saver mode named on the command line. Before any
 * library type is touched, it loads five assemblies from embedded resources and answers the
 * runtime's resolve requests with them. Settings come from a per-user registry key and are clamped
 * into range. The static fields below are shared with the configuration and screen saver forms.
 * The first argument selects the mode: /c or no argument opens the configuration form, /p draws
 * into a given window, and /s opens a full-screen form on each screen.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;

namespace ScreenSaver
{
    static class Program
    {
        /// <summary>
        /// Registry path under HKEY_CURRENT_USER that holds every setting read and written below.
        /// </summary>
        internal const string RegistryKey = @"SOFTWARE\TurbulenceScreenSaver";
        /// <summary>
        /// Number of maps blended at once per channel; Transitions sizes its Maps and weight arrays
        /// by it.
        /// </summary>
        internal const int TransitionsCount = 3;

        internal static int PickerDetail = 5;
        internal static bool DrawSmooth = false;
        /// <summary>
        /// The frame interval in milliseconds is 50 times two to this power; the default of 1 gives
        /// 100 ms.
        /// </summary>
        internal static int FrameIntervalExponent = 1;
        internal static int FrameInterval;
        internal static int BlurExponent = 1;
        internal static bool Interlace = true;
        internal static double HueDensity = 128.00;
        internal static double SaturationDensity = 256.00;
        internal static double LuminosityDensity = 128.00;
        internal static int SourcePeriodExponent = 6;
        internal static int PickerPeriodExponent = 4;
        /// <summary>
        /// Set by the forms' Exit; the generator threads and the display timer poll it to stop.
        /// </summary>
        public static bool TerminateThreads = false;

        /// <summary>
        /// Keyed by the assembly's full name, which is the form AssemblyResolve receives in
        /// args.Name.
        /// </summary>
        private static readonly Dictionary<string, Assembly> Assemblies = new Dictionary<string, Assembly>();

        /// <summary>
        /// Reads the whole resource into memory and loads it from bytes; Add throws if two
        /// resources carry the same full name.
        /// </summary>
        private static void AssemblyLoad(string resource)
        {
            using (Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resource))
            {
                byte[] bytes = new byte[stream.Length];
                stream.Read(bytes, 0, (int)stream.Length);

                Assembly assembly = Assembly.Load(bytes);

                Assemblies.Add(assembly.FullName, assembly);
            }
        }

        /// <summary>
        /// Returns null for any name not loaded here, so the runtime reports its usual load
        /// failure.
        /// </summary>
        private static Assembly AssemblyResolve(object sender, ResolveEventArgs args)
        {
            Assembly result = null;
            Assemblies.TryGetValue(args.Name, out result);

            return result;
        }

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            // These loads must come before any code that names a library type, which is why Main
            // calls helpers for the screen saver and preview forms.
            AssemblyLoad("ScreenSaver.Matrix.dll");
            AssemblyLoad("ScreenSaver.MapGen.dll");
            AssemblyLoad("ScreenSaver.RGBProject.dll");
            AssemblyLoad("ScreenSaver.OpenTK.dll");
            AssemblyLoad("ScreenSaver.OpenTK.GLControl.dll");

            AppDomain.CurrentDomain.AssemblyResolve += AssemblyResolve;

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // Each integer is clamped to the given bounds; missing values keep the defaults above.
            SettingLoadInt("detail", ref PickerDetail, 0, 6);
            SettingLoadBool("smooth", ref DrawSmooth);
            SettingLoadInt("blur", ref BlurExponent, 0, 6);
            SettingLoadInt("redrawInterval", ref FrameIntervalExponent, 0, 6);
            SettingLoadBool("interlace", ref Interlace);
            SettingLoadInt("sourcePeriod", ref SourcePeriodExponent, 2, 8);
            SettingLoadInt("pickerPeriod", ref PickerPeriodExponent, 2, 8);
            // Example: a stored redrawInterval of 6 gives 50 * 64 = 3200 ms between frames.
            FrameInterval = 50 * (1 << FrameIntervalExponent);

            if (args.Length > 0)
            {
                // The handle may arrive joined to the switch, as "/p:1234", or as a second
                // argument; Substring(3) skips the switch and one separator character.
                string arg = args[0].ToLower().Trim();
                string windowHandle = null;

                if (arg.Length > 2)
                {
                    windowHandle = arg.Substring(3).Trim();
                    arg = arg.Substring(0, 2);
                }
                else if (args.Length > 1)
                {
                    windowHandle = args[1];
                }
                if (arg == "/c")
                {
                    Application.Run(new ConfigurationForm());
                }
                else if (arg == "/p")
                {
                    Preview(windowHandle);
                }
                else if (arg == "/s")
                {
                    // The full-screen forms are only shown, not passed to Run, so the message loop
                    // runs until Application.Exit is called.
                    ScreenSaver();
                    Application.Run();
                }
                else
                {
                    MessageBox.Show("Command line argument is invalid", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
            }
            else
            {
                Application.Run(new ConfigurationForm());
            }
        }
        /// <summary>
        /// One Random is shared by all screens, so each form draws different seeds from it.
        /// </summary>
        private static void ScreenSaver()
        {
            Random rnd=new Random();
            foreach (Screen screen in Screen.AllScreens)
            {
                ScreenSaverForm ssForm = new ScreenSaverForm(screen, rnd);
                ssForm.Show();
            }
        }
        /// <summary>
        /// Kept out of Main, as ScreenSaver() is, so that Main names no type of the embedded
        /// libraries.
        /// </summary>
        private static void Preview(string windowHandle)
        {
            // long.Parse throws if no handle was given or the handle is not a number.
            Application.Run(new ScreenSaverForm(new IntPtr(long.Parse(windowHandle))));
        }
        /// <summary>
        /// Returns true whenever a string value exists, even one that does not parse; in that case
        /// TryParse sets the result to false. A missing key or value leaves the result unchanged.
        /// </summary>
        internal static bool SettingLoadBool(string name, ref bool result)
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(RegistryKey))
            {
                if (key != null) 
                {
                    object value = key.GetValue(name);
                    if (value is string)
                    {
                        bool.TryParse((string)value, out result);
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Only DWORD values, which arrive as int, are accepted; a stored 9 with bounds 0 to 6
        /// becomes 6.
        /// </summary>
        internal static bool SettingLoadInt(string name, ref int result, int min, int max)
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(RegistryKey))
            {
                if (key != null)
                {
                    object value = key.GetValue(name);
                    if (value is int)
                    {
                        result = Math.Min( Math.Max( (int)value, min), max);
                        return true;
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Stored as the strings "True" or "False", which SettingLoadBool parses back; CreateSubKey
        /// creates the key if it is missing.
        /// </summary>
        internal static void SettingSaveBool(string name, bool value)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(RegistryKey))
            {
                key.SetValue(name, value.ToString());
            }
        }
        /// <summary>
        /// Stored as a DWORD so that SettingLoadInt's int check accepts it.
        /// </summary>
        internal static void SettingSaveInt(string name, int value)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(RegistryKey))
            {
                key.SetValue(name, value);
            }
        }
    }
}
