/*
 * Builds the settings dialog in code from Program's current values, and saves all seven back
 * through Program's save methods only when OK is clicked; Cancel or the Escape key just closes it.
 * Each row is placed by the shared Rows counter, which then places the buttons and sets the
 * dialog's height, so every row must be added before the buttons.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ScreenSaver
{
    /// <summary>
    /// The settings dialog. It shows the settings that Program.Main has loaded and saves them on
    /// OK. It holds no type of the embedded libraries, so it opens before they are resolved.
    /// </summary>
    public class ConfigurationForm : Form
    {
        internal NumericUpDown DetailInput;
        internal NumericUpDown BlurInput;
        internal NumericUpDown RedrawIntervalInput;
        internal NumericUpDown SourcePeriodInput;
        internal NumericUpDown PickerPeriodInput;
        internal CheckBox SmoothInput;
        internal CheckBox InterlaceInput;
        internal Button ButtonOK;
        internal Button ButtonCancel;

        /// <summary>
        /// Rows added so far; each row sits 30 pixels below the one before.
        /// </summary>
        private int Rows;

        public ConfigurationForm()
        {
            InitializeComponent();
        }

        private void ButtonOK_Click(object sender, EventArgs e)
        {
            Program.SettingSaveInt("detail", (int)DetailInput.Value);
            Program.SettingSaveBool("smooth", SmoothInput.Checked);
            Program.SettingSaveInt("blur", (int)BlurInput.Value);
            Program.SettingSaveInt("redrawInterval", (int)RedrawIntervalInput.Value);
            Program.SettingSaveBool("interlace", InterlaceInput.Checked);
            Program.SettingSaveInt("sourcePeriod", (int)SourcePeriodInput.Value);
            Program.SettingSaveInt("pickerPeriod", (int)PickerPeriodInput.Value);
            Close();
        }

        private void ButtonCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// The range is the one that Program.Main clamps the setting to.
        /// </summary>
        private NumericUpDown AddNumber(string text, int value, int minimum, int maximum)
        {
            NumericUpDown input = new NumericUpDown();
            input.Minimum = minimum;
            input.Maximum = maximum;
            // Value is set after the range because NumericUpDown throws on a value outside its
            // current range.
            input.Value = value;
            AddRow(text, input);
            return input;
        }

        private CheckBox AddCheck(string text, bool value)
        {
            CheckBox input = new CheckBox();
            input.Checked = value;
            AddRow(text, input);
            return input;
        }

        private void AddRow(string text, Control input)
        {
            Label label = new Label();
            label.Text = text;
            label.AutoSize = true;
            // Labels sit 4 pixels below the tops of their inputs; row 2 puts its label at y 76 and
            // its input at y 72.
            label.Location = new Point(12, 16 + 30 * Rows);
            input.Location = new Point(140, 12 + 30 * Rows);
            input.Width = 60;
            this.Controls.Add(label);
            this.Controls.Add(input);
            Rows++;
        }

        /// <summary>
        /// After the seven rows Rows is 7, so the buttons sit at y 226 and the client height is 56
        /// + 210 = 266.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.DetailInput = AddNumber("Detail", Program.PickerDetail, 0, 6);
            this.SmoothInput = AddCheck("Smooth", Program.DrawSmooth);
            this.BlurInput = AddNumber("Blur", Program.BlurExponent, 0, 6);
            this.RedrawIntervalInput = AddNumber("Redraw interval", Program.FrameIntervalExponent, 0, 6);
            this.InterlaceInput = AddCheck("Interlace", Program.Interlace);
            this.SourcePeriodInput = AddNumber("Source period", Program.SourcePeriodExponent, 2, 8);
            this.PickerPeriodInput = AddNumber("Picker period", Program.PickerPeriodExponent, 2, 8);
            // 
            // ButtonOK
            // 
            this.ButtonOK = new Button();
            this.ButtonOK.Text = "OK";
            this.ButtonOK.Location = new Point(12, 16 + 30 * Rows);
            this.ButtonOK.Click += new System.EventHandler(this.ButtonOK_Click);
            // 
            // ButtonCancel
            // 
            this.ButtonCancel = new Button();
            this.ButtonCancel.Text = "Cancel";
            this.ButtonCancel.Location = new Point(125, 16 + 30 * Rows);
            this.ButtonCancel.Click += new System.EventHandler(this.ButtonCancel_Click);
            // 
            // ConfigurationForm
            // 
            this.Controls.Add(this.ButtonOK);
            this.Controls.Add(this.ButtonCancel);
            this.AcceptButton = this.ButtonOK;
            this.CancelButton = this.ButtonCancel;
            this.ClientSize = new Size(212, 56 + 30 * Rows);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ConfigurationForm";
            this.Text = "Turbulence Screen Saver Settings";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
