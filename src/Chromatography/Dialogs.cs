using System;
using System.Drawing;
using System.Windows.Forms;

namespace Practice
{
    /// <summary>Asks for the numbers of samples and of runs per sample, and the run time, of a new sequence.</summary>
    public class SetNewSequenceForm : Form
    {
        public int sampleCount = 1;
        public int sampleRunCount = 1;
        public float sampleRunTime = 30;
        public NumericUpDown samples = new NumericUpDown { Minimum = 1, Maximum = 100, Value = 1 };
        public NumericUpDown runs = new NumericUpDown { Minimum = 1, Maximum = 100, Value = 1 };
        public NumericUpDown runTime = new NumericUpDown { Minimum = 0, Maximum = 200, Value = 30 };
        public Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
        public Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };

        public SetNewSequenceForm(SequenceForm sequenceForm)
        {
            bool chinese = sequenceForm.mainForm.language == MainForm.enum_Language.Chinese_Traditional;
            Text = chinese ? "新增樣品序列" : "New Sample Sequence";
            DialogLayout.Build(this, ok, cancel,
                chinese ? "樣品數" : "Samples", samples,
                chinese ? "每個樣品的測試數" : "Runs per sample", runs,
                chinese ? "進行時間 (分)" : "Run time (min)", runTime);
            ok.Click += (s, e) =>
            {
                sampleCount = (int)DialogLayout.TypedValue(samples);
                sampleRunCount = (int)DialogLayout.TypedValue(runs);
                sampleRunTime = (float)DialogLayout.TypedValue(runTime);
            };
        }
    }

    /// <summary>The sequence's detector configuration, applied to every run of the sequence.</summary>
    public class SequenceConfigurations_Form : Form
    {
        public SequenceForm sequenceForm;
        public NumericUpDown position = new NumericUpDown { Minimum = 0, Maximum = 11 };
        public NumericUpDown channel = new NumericUpDown { Minimum = 0, Maximum = 1 };
        public CheckBox autoPeaks = new CheckBox { AutoSize = true };
        public Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
        public Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };

        public SequenceConfigurations_Form(SequenceForm sequenceForm)
        {
            this.sequenceForm = sequenceForm;
            bool chinese = sequenceForm.mainForm.language == MainForm.enum_Language.Chinese_Traditional;
            Text = chinese ? "樣品序列組態" : "Sequence Configurations";
            Used_Device detector = sequenceForm.curSequence.usedDetectorList[0];
            position.Value = detector.pCInterfacePos;
            channel.Value = detector.channelIndexIn_Device;
            autoPeaks.Checked = detector.auto_DoPeakIdentification;
            DialogLayout.Build(this, ok, cancel,
                chinese ? "介面位置" : "Interface position", position,
                chinese ? "通道" : "Channel", channel,
                chinese ? "自動辨識偵檢峰" : "Automatic peak identification", autoPeaks);
            ok.Click += (s, e) => Apply();
        }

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
            Text = "About Practice";
            ClientSize = new Size(360, 90);
            Controls.Add(new Label { Text = "Practice 1.3\nGeneric chromatography data system", Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter });
        }
    }

    internal static class DialogLayout
    {
        /// <summary>Lays out labelled fields in two columns with OK and Cancel below.</summary>
        public static void Build(Form form, Button ok, Button cancel, params object[] labelsAndFields)
        {
            var table = new TableLayoutPanel { ColumnCount = 2, AutoSize = true, Dock = DockStyle.Fill, Padding = new Padding(8) };
            for (int i = 0; i < labelsAndFields.Length; i += 2)
            {
                table.Controls.Add(new Label { Text = (string)labelsAndFields[i], AutoSize = true, Anchor = AnchorStyles.Left });
                table.Controls.Add((Control)labelsAndFields[i + 1]);
            }
            table.Controls.Add(ok);
            table.Controls.Add(cancel);
            form.Controls.Add(table);
            form.AcceptButton = ok;
            form.CancelButton = cancel;
            form.FormBorderStyle = FormBorderStyle.FixedDialog;
            form.StartPosition = FormStartPosition.CenterParent;
            form.MaximizeBox = form.MinimizeBox = false;
            form.AutoSize = true;
            form.AutoSizeMode = AutoSizeMode.GrowAndShrink;
        }

        /// <summary>The box's value with the number typed into it taken in (Mono keeps a typed number out of Value).</summary>
        public static decimal TypedValue(NumericUpDown box)
        {
            decimal typed;
            if (decimal.TryParse(box.Text, out typed))
            {
                box.Value = Math.Max(box.Minimum, Math.Min(box.Maximum, typed));
            }
            return box.Value;
        }
    }
}
