/*
 * Three modal dialogs of the chromatography program, all built with the shared DialogLayout
 * helper, which lays labelled fields in a two-column table with OK and Cancel beneath. Each dialog
 * picks Traditional Chinese or English captions from the main form's language when it is
 * constructed. On OK, the new-sequence dialog copies its boxes into public fields, while the
 * configuration dialog writes its boxes back into the sequence's first detector and saves the
 * sequence. Every number is read through DialogLayout.TypedValue, so a number that has been typed
 * but not yet committed to a NumericUpDown is still taken.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Practice
{
    /// <summary>Asks for the numbers of samples and of runs per sample, and the run time, of a new sequence.</summary>
    public class SetNewSequenceForm : Form
    {
        /// <summary>
        /// The defaults match the boxes' starting values, so these fields hold 1, 1 and 30 until OK
        /// is pressed; Cancel leaves them untouched.
        /// </summary>
        public int sampleCount = 1;
        public int sampleRunCount = 1;
        public float sampleRunTime = 30;
        public NumericUpDown samples;
        public NumericUpDown runs;
        public NumericUpDown runTime;
        public Button ok;
        public Button cancel;

        public SetNewSequenceForm(SequenceForm sequenceForm)
        {
            samples = new NumericUpDown();
            samples.Minimum = 1;
            samples.Maximum = 100;
            samples.Value = 1;
            runs = new NumericUpDown();
            runs.Minimum = 1;
            runs.Maximum = 100;
            runs.Value = 1;
            runTime = new NumericUpDown();
            // A run time of 0 minutes is accepted; only the upper bound of 200 is enforced.
            runTime.Minimum = 0;
            runTime.Maximum = 200;
            runTime.Value = 30;
            ok = DialogLayout.NewButton("OK", DialogResult.OK);
            cancel = DialogLayout.NewButton("Cancel", DialogResult.Cancel);
            if (sequenceForm.mainForm.language == MainForm.enum_Language.Chinese_Traditional)
            {
                Text = "新增樣品序列";
                DialogLayout.Build(this, ok, cancel, "樣品數", samples, "每個樣品的測試數", runs, "進行時間 (分)", runTime);
            }
            else
            {
                Text = "New Sample Sequence";
                DialogLayout.Build(this, ok, cancel, "Samples", samples, "Runs per sample", runs, "Run time (min)", runTime);
            }
            // Build makes ok the AcceptButton, so pressing Enter also runs this handler; the
            // button's DialogResult closes the dialog after the handler returns.
            ok.Click += new EventHandler(ok_Click);
        }

        private void ok_Click(object sender, EventArgs e)
        {
            // The casts truncate: 2.7 typed into the samples box sets Value to 2.7, which becomes
            // 2.
            sampleCount = (int)DialogLayout.TypedValue(samples);
            sampleRunCount = (int)DialogLayout.TypedValue(runs);
            sampleRunTime = (float)DialogLayout.TypedValue(runTime);
        }
    }

    /// <summary>The sequence's detector configuration, applied to every run of the sequence.</summary>
    public class SequenceConfigurations_Form : Form
    {
        public SequenceForm sequenceForm;
        public NumericUpDown position;
        public NumericUpDown channel;
        public CheckBox autoPeaks;
        public Button ok;
        public Button cancel;

        public SequenceConfigurations_Form(SequenceForm sequenceForm)
        {
            this.sequenceForm = sequenceForm;
            position = new NumericUpDown();
            position.Minimum = 0;
            position.Maximum = 11;
            channel = new NumericUpDown();
            channel.Minimum = 0;
            channel.Maximum = 1;
            autoPeaks = new CheckBox();
            autoPeaks.AutoSize = true;
            ok = DialogLayout.NewButton("OK", DialogResult.OK);
            cancel = DialogLayout.NewButton("Cancel", DialogResult.Cancel);
            // Only the first detector of the sequence is shown and edited, so usedDetectorList
            // must have at least one entry before this dialog is built.
            Used_Device detector = sequenceForm.curSequence.usedDetectorList[0];
            position.Value = detector.pCInterfacePos;
            channel.Value = detector.channelIndexIn_Device;
            autoPeaks.Checked = detector.auto_DoPeakIdentification;
            if (sequenceForm.mainForm.language == MainForm.enum_Language.Chinese_Traditional)
            {
                Text = "樣品序列組態";
                DialogLayout.Build(this, ok, cancel, "介面位置", position, "通道", channel, "自動辨識偵檢峰", autoPeaks);
            }
            else
            {
                Text = "Sequence Configurations";
                DialogLayout.Build(this, ok, cancel, "Interface position", position, "Channel", channel, "Automatic peak identification", autoPeaks);
            }
            ok.Click += new EventHandler(ok_Click);
        }

        private void ok_Click(object sender, EventArgs e)
        {
            Apply();
        }

        /// <summary>
        /// Public so the settings can be applied without the OK click. It writes through the
        /// detector's properties, then marks the sequence modified, updates the sample runs'
        /// detector data and serializes, so what is saved already holds the new settings.
        /// </summary>
        public void Apply()
        {
            Sequence sequence = sequenceForm.curSequence;
            Used_Device detector = sequence.usedDetectorList[0];
            detector.PCInterfacePos = (int)DialogLayout.TypedValue(position);
            detector.ChannelIndexIn_Device = (int)DialogLayout.TypedValue(channel);
            detector.Auto_DoPeakIdentification = autoPeaks.Checked;
            sequence.MemberModified = true;
            sequence.CheckToUpdateDetectorDataList_ForAll_SampleRuns();
            sequence.Serialize();
        }
    }

    /// <summary>Names the program and its version.</summary>
    public class AboutPractice : Form
    {
        public AboutPractice()
        {
            Label label = new Label();
            label.Text = "Practice 1.3\nGeneric chromatography data system";
            label.Dock = DockStyle.Fill;
            label.TextAlign = ContentAlignment.MiddleCenter;
            Text = "About Practice";
            ClientSize = new Size(360, 90);
            Controls.Add(label);
        }
    }

    internal static class DialogLayout
    {
        /// <summary>Lays out labelled fields in two columns with OK and Cancel below.</summary>
        public static void Build(Form form, Button ok, Button cancel, params object[] labelsAndFields)
        {
            TableLayoutPanel table = new TableLayoutPanel();
            table.ColumnCount = 2;
            table.AutoSize = true;
            table.Dock = DockStyle.Fill;
            table.Padding = new Padding(8);
            // labelsAndFields alternates a caption string with its Control, so its length must be
            // even. The two-column table fills row by row, putting each caption to the left of its
            // field: three pairs fill three rows, and OK and Cancel take the fourth.
            for (int i = 0; i < labelsAndFields.Length; i += 2)
            {
                Label label = new Label();
                label.Text = (string)labelsAndFields[i];
                label.AutoSize = true;
                label.Anchor = AnchorStyles.Left;
                table.Controls.Add(label);
                table.Controls.Add((Control)labelsAndFields[i + 1]);
            }
            table.Controls.Add(ok);
            table.Controls.Add(cancel);
            form.Controls.Add(table);
            // Enter clicks OK and Escape clicks Cancel.
            form.AcceptButton = ok;
            form.CancelButton = cancel;
            form.FormBorderStyle = FormBorderStyle.FixedDialog;
            form.StartPosition = FormStartPosition.CenterParent;
            form.MaximizeBox = false;
            form.MinimizeBox = false;
            form.AutoSize = true;
            form.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        }

        public static Button NewButton(string text, DialogResult result)
        {
            Button button = new Button();
            button.Text = text;
            button.DialogResult = result;
            return button;
        }

        /// <summary>The box's value with the number typed into it taken in (Mono keeps a typed number out of Value).</summary>
        public static decimal TypedValue(NumericUpDown box)
        {
            decimal typed;
            // Text that does not parse leaves Value unchanged. Parsed text is first clamped to the
            // box's range, which keeps the Value setter from throwing: 250 typed into a box with a
            // maximum of 100 sets Value to 100.
            if (decimal.TryParse(box.Text, out typed))
            {
                box.Value = Math.Max(box.Minimum, Math.Min(box.Maximum, typed));
            }
            return box.Value;
        }
    }
}
