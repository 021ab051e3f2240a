/*
 * Shows one sample run in a window: a chromatogram panel filling the space, a strip of
 * per-detector peak tables at the bottom, and a status bar. The form and its SampleRun point at
 * each other. The form signals the run's loaded_sampleRunForm event once it has loaded; on dispose
 * it clears the link, resets the event and lets the run release its file. Other threads reach the
 * form through the public delegates, and the panel repaints only the first detector, re-laying out
 * its curves only after a resize or an update has set haveToReArrangeLayOut.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;

namespace Practice
{
    /// <summary>The window of one sample run: its chromatogram above, each detector's peaks below.</summary>
    public class SampleRunForm : Form
    {
        public SampleRun sampleRun;
        public SequenceForm sequenceForm;
        public PeakList_UserControl peakList_UC;
        public DetectorCurve_UserControl detectorCurve_UC;
        private ToolStripStatusLabel statusLabel;

        public delegate void Update_Contents_Delegate();
        public Update_Contents_Delegate update_Contents_Delegate;
        public delegate void Status_barStaticItemCaptionChange_Delegate(string caption);
        public Status_barStaticItemCaptionChange_Delegate status_barStaticItemCaptionChange_Delegate;

        public SampleRunForm(SampleRun sampleRun)
        {
            this.sampleRun = sampleRun;
            sequenceForm = sampleRun.Get_ParentObject("SequenceForm") as SequenceForm;
            // The back reference is set before CheckToLoadedFormFile, so the run already has this
            // form when that call runs.
            sampleRun.sampleRunForm = this;
            sampleRun.CheckToLoadedFormFile();
            // The delegates exist before any control is built. UpdateContents runs only after
            // InitializeComponent because it needs peakList_UC and detectorCurve_UC.
            update_Contents_Delegate = new Update_Contents_Delegate(UpdateContents);
            status_barStaticItemCaptionChange_Delegate = new Status_barStaticItemCaptionChange_Delegate(Status_barStaticItemCaptionChange);
            InitializeComponent();
            UpdateContents();
        }

        /// <summary>
        /// The fill panel is added first because docking lays out the last-added control first: the
        /// status strip takes the bottom edge, the peak list sits above it, and the chromatogram
        /// fills what is left.
        /// </summary>
        private void InitializeComponent()
        {
            detectorCurve_UC = new DetectorCurve_UserControl(sampleRun);
            detectorCurve_UC.Dock = DockStyle.Fill;
            peakList_UC = new PeakList_UserControl();
            peakList_UC.Dock = DockStyle.Bottom;
            peakList_UC.Height = 170;
            statusLabel = new ToolStripStatusLabel("Ready");
            StatusStrip status = new StatusStrip();
            status.Items.Add(statusLabel);
            ClientSize = new Size(800, 560);
            Controls.Add(detectorCurve_UC);
            Controls.Add(peakList_UC);
            Controls.Add(status);
            Load += new EventHandler(SampleRunForm_Load);
            Disposed += new EventHandler(SampleRunForm_Disposed);
        }

        private void Status_barStaticItemCaptionChange(string caption)
        {
            statusLabel.Text = caption;
        }

        private void SampleRunForm_Load(object sender, EventArgs e)
        {
            // Setting this ManualResetEvent releases any thread waiting for the form to load; it
            // stays set until the form is disposed.
            sampleRun.loaded_sampleRunForm.Set();
        }

        private void SampleRunForm_Disposed(object sender, EventArgs e)
        {
            // Undoes the constructor's links in reverse order. The run stops pointing at this
            // form, and waiting threads block again; only then may the run release its file.
            sampleRun.sampleRunForm = null;
            sampleRun.loaded_sampleRunForm.Reset();
            sampleRun.CheckToReleaseFromFile();
        }

        /// <summary>Shows the run's detectors again: one peak list each, and the curve.</summary>
        public void UpdateContents()
        {
            // Rebuilds every peak table from the current detector list, then asks the panel for a
            // full update with -1, -1.
            peakList_UC.SetDetectors(sampleRun.detectorDataList);
            detectorCurve_UC.detectorCurve_DPB.update_DPB_Delegate(-1, -1);
        }
    }

    /// <summary>Holds the run's chromatogram panel.</summary>
    public class DetectorCurve_UserControl : UserControl
    {
        public DetectorCurve_DPB detectorCurve_DPB;

        public DetectorCurve_UserControl(SampleRun sampleRun)
        {
            detectorCurve_DPB = new DetectorCurve_DPB(sampleRun);
            detectorCurve_DPB.Dock = DockStyle.Fill;
            Controls.Add(detectorCurve_DPB);
        }
    }

    /// <summary>Paints the first detector's curve and peaks.</summary>
    public class DetectorCurve_DPB : Panel
    {
        private SampleRun sampleRun;
        /// <summary>
        /// Starts set, so the first paint lays the curves out. Update_DPB and OnResize set it
        /// again, and OnPaint resets it after re-laying out.
        /// </summary>
        public ManualResetEvent haveToReArrangeLayOut = new ManualResetEvent(true);
        public delegate void Update_DPB_Delegate(int startIdx, int endIdx);
        public Update_DPB_Delegate update_DPB_Delegate;

        public DetectorCurve_DPB(SampleRun sampleRun)
        {
            this.sampleRun = sampleRun;
            DoubleBuffered = true;
            BackColor = Color.White;
            update_DPB_Delegate = new Update_DPB_Delegate(Update_DPB);
        }

        // A range of new readings (-1, -1: all of them) widens the shown ranges and repaints.
        private void Update_DPB(int startIdx, int endIdx)
        {
            // With no detector data, no range is reset, but the panel is still flagged and
            // repainted.
            DetectorData data = First();
            if (data != null)
            {
                data.InitialDisplayedRanges(null);
            }
            haveToReArrangeLayOut.Set();
            Invalidate();
        }

        // The acquisition thread asks for an immediate repaint; the window's own thread paints.
        public override void Refresh()
        {
            // BeginInvoke queues the repaint on the window's thread and returns at once, without
            // waiting for the paint.
            if (InvokeRequired)
            {
                BeginInvoke(new MethodInvoker(Refresh));
                return;
            }
            base.Refresh();
        }

        private DetectorData First()
        {
            if (sampleRun.detectorDataList.Count > 0)
            {
                return sampleRun.detectorDataList[0];
            }
            return null;
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            haveToReArrangeLayOut.Set();
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            DetectorData data = First();
            if (data == null)
            {
                return;
            }
            // WaitOne with a zero timeout only tests the flag and never blocks, so layout is
            // recomputed once per update or resize rather than on every paint.
            if (haveToReArrangeLayOut.WaitOne(0, false))
            {
                GraphicRelateds.ReArrangeLayOut_DisplayedCurveList(data.displayedCurveList, null, null, ClientRectangle, data);
                haveToReArrangeLayOut.Reset();
            }
            GraphicRelateds.PaintObjects_DisplayedCurveList(data.displayedCurveList, null, e.Graphics, ClientRectangle, data, Screen.PrimaryScreen.Bounds, false);
        }
    }

    /// <summary>One DetectorPeak_UserControl for each detector of the run.</summary>
    public class PeakList_UserControl : UserControl
    {
        public ArrayList detectorPeak_UserControlList = new ArrayList();

        public void SetDetectors(DetectorDataList detectors)
        {
            // Old tables are dropped first, so the control then holds one table per detector, in
            // list order. Each table is filled at once by calling Update_peakList directly.
            Controls.Clear();
            detectorPeak_UserControlList.Clear();
            for (int i = 0; i < detectors.Count; i++)
            {
                DetectorPeak_UserControl list = new DetectorPeak_UserControl(detectors[i]);
                list.Dock = DockStyle.Fill;
                detectorPeak_UserControlList.Add(list);
                Controls.Add(list);
                list.Update_peakList(DetectorPeak_UserControl.enum_Update_peakList_Purposes.Retrieve_PeakList, false, -1);
            }
        }
    }

    /// <summary>The peaks of one detector: retention time, height, area, start and end.</summary>
    public class DetectorPeak_UserControl : UserControl
    {
        public enum enum_Update_peakList_Purposes { Retrieve_PeakList }
        public delegate void Update_peakList_Delegate(enum_Update_peakList_Purposes purpose, bool flag, int index);
        public Update_peakList_Delegate update_peakList_Delegate;
        public DetectorData detectorData;
        public ListView listView;

        public DetectorPeak_UserControl(DetectorData detectorData)
        {
            this.detectorData = detectorData;
            listView = new ListView();
            listView.Dock = DockStyle.Fill;
            listView.View = View.Details;
            listView.FullRowSelect = true;
            string[] titles;
            // When no SequenceForm parent is found, the cast gives null and English headings are
            // used.
            SequenceForm sequenceForm = (SequenceForm)detectorData.Get_ParentObject("SequenceForm");
            if (sequenceForm != null && sequenceForm.mainForm.language == MainForm.enum_Language.Chinese_Traditional)
            {
                titles = new string[] { "偵檢峰", "滯留時間 (分)", "高度 (V)", "面積 (V·分)", "起點 (分)", "終點 (分)" };
            }
            else
            {
                titles = new string[] { "Peak", "Retention time (min)", "Height (V)", "Area (V·min)", "Start (min)", "End (min)" };
            }
            for (int i = 0; i < titles.Length; i++)
            {
                listView.Columns.Add(titles[i], 120);
            }
            Controls.Add(listView);
            update_peakList_Delegate = new Update_peakList_Delegate(Update_peakList);
        }

        /// <summary>Shows the detector's current peak list.</summary>
        public void Update_peakList(enum_Update_peakList_Purposes purpose, bool flag, int index)
        {
            listView.Items.Clear();
            // The table is cleared and rebuilt on every call from the arrays that ToArray returns.
            DetectorPoint[] points = detectorData.detectorPointList.ToArray();
            DetectorPeak[] peaks = detectorData.peakList.ToArray();
            for (int i = 0; i < peaks.Length; i++)
            {
                DetectorPeak peak = peaks[i];
                string start = "";
                string end = "";
                // A peak index at or beyond the end of the points leaves its cell empty: with 50
                // points, an endIdx of 50 shows no end time.
                if (peak.startIdx < points.Length)
                {
                    start = points[peak.startIdx].time.ToString("0.000");
                }
                if (peak.endIdx < points.Length)
                {
                    end = points[peak.endIdx].time.ToString("0.000");
                }
                // Peaks are numbered from 1. Times use three decimals, and height and area use
                // four, so a retention time of 2.5 shows as 2.500.
                listView.Items.Add(new ListViewItem(new string[] { (i + 1).ToString(), peak.retentionTime.ToString("0.000"),
                    peak.height.ToString("0.0000"), peak.area.ToString("0.0000"), start, end }));
            }
        }
    }
}
