using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;

namespace Practice
{
    /// <summary>One reading of a detector: time since the start signal (minutes) and voltage.</summary>
    [Serializable]
    public class DetectorPoint
    {
        public float time;
        public float volts;

        public DetectorPoint(DetectorPointList pointList, float timeMinutes, float volts)
        {
            time = timeMinutes;
            this.volts = volts;
        }
    }

    /// <summary>The readings of one detector; filled by the acquisition thread while the windows paint it.</summary>
    public class DetectorPointList
    {
        private readonly List<DetectorPoint> points = new List<DetectorPoint>();
        public DetectorData owner;

        public DetectorPointList(DetectorData owner) { this.owner = owner; }

        public int Count { get { lock (points) return points.Count; } }
        public DetectorPoint this[int index] { get { lock (points) return points[index]; } }
        public void Add(DetectorPoint point) { lock (points) points.Add(point); }
        public void Clear() { lock (points) points.Clear(); }
        public DetectorPoint[] ToArray() { lock (points) return points.ToArray(); }

        public float GetMinimumTime() { lock (points) return points.Count == 0 ? -1 : points.Min(p => p.time); }
        public float GetMaximumTime() { lock (points) return points.Count == 0 ? -1 : points.Max(p => p.time); }
    }

    /// <summary>A peak found in a detector's readings.</summary>
    [Serializable]
    public class DetectorPeak
    {
        public int startIdx, apexIdx, endIdx;
        public float retentionTime;   // minutes, at the apex
        public float height;          // volts above the baseline
        public float area;            // volt-minutes above the baseline
        public float baseline;        // volts
    }

    public class DetectorPeakList : List<DetectorPeak> { }

    /// <summary>The ranges and plot area in which a detector's curve is shown.</summary>
    public class DisplayedCurveList
    {
        public enum enum_Purposes_CopyFrom { ForImage }

        public object parent;
        public float timeMin = 0, timeMax = 1, voltMin = 0, voltMax = 1;
        public Rectangle plotArea;
        public bool haveToFillGraphPathOfPeaks = false;

        public DisplayedCurveList(object parent) { this.parent = parent; }

        public void CopyFrom(DisplayedCurveList other, enum_Purposes_CopyFrom purpose)
        {
            timeMin = other.timeMin; timeMax = other.timeMax;
            voltMin = other.voltMin; voltMax = other.voltMax;
            plotArea = other.plotArea;
        }

        public void SetAll_haveToFillGraphPathOfPeaks() { haveToFillGraphPathOfPeaks = true; }

        public void Clear()
        {
            timeMin = 0; timeMax = 1; voltMin = 0; voltMax = 1;
            plotArea = Rectangle.Empty;
        }

        // The curve windows here have no zooming or scrolling controls of their own.
        public void DisposeZommingAndScrollingControls() { }
    }

    /// <summary>The data of one detector of a sample run: readings, peaks and how they are shown.</summary>
    [Serializable]
    public class DetectorData : MBRObj
    {
        public DetectorPointList detectorPointList;
        public DetectorPeakList peakList = new DetectorPeakList();
        public DisplayedCurveList displayedCurveList;
        public int pCInterfacePos = 0;
        public int deviceChannel = 0;
        private DetectorDataList ownerList = null;
        private float baseline, threshold, minimumHeight;

        public DetectorData(object parent) : this(parent, 1) { }

        public DetectorData(object parent, int detectorCount) : base(parent)
        {
            detectorPointList = new DetectorPointList(this);
            displayedCurveList = new DisplayedCurveList(this);
        }

        public int PCInterfacePos { get { return pCInterfacePos; } set { pCInterfacePos = value; MemberModified = true; } }
        public int DeviceChannel { get { return deviceChannel; } set { deviceChannel = value; MemberModified = true; } }
        internal DetectorDataList OwnerList { get { return ownerList; } set { ownerList = value; } }

        public void Update_displayedCurveList() { InitialDisplayedRanges(null); }

        /// <summary>
        /// Sets the shown ranges to the readings (time from 0 to the run time or the last reading,
        /// voltage from the lowest to the highest reading).
        /// </summary>
        public void InitialDisplayedRanges(DisplayedCurveList curves)
        {
            if (curves == null) curves = displayedCurveList;
            DetectorPoint[] points = detectorPointList.ToArray();
            SampleRun sampleRun = (SampleRun)Get_ParentObject("SampleRun");
            curves.timeMin = 0;
            curves.timeMax = Math.Max(sampleRun != null ? sampleRun.RunTime : 1, points.Length > 0 ? points.Max(p => p.time) : 0);
            if (curves.timeMax <= 0) curves.timeMax = 1;
            if (points.Length == 0)
            {
                curves.voltMin = 0; curves.voltMax = 1;
                return;
            }
            float low = points.Min(p => p.volts), high = points.Max(p => p.volts);
            float margin = Math.Max((high - low) * 0.05f, 0.001f);
            curves.voltMin = low - margin;
            curves.voltMax = high + margin;
        }

        public override void Serialize(Stream stream, IFormatter formatter)
        {
            base.Serialize(stream, formatter);
            formatter.Serialize(stream, pCInterfacePos);
            formatter.Serialize(stream, deviceChannel);
            DetectorPoint[] points = detectorPointList.ToArray();
            formatter.Serialize(stream, points.Select(p => p.time).ToArray());
            formatter.Serialize(stream, points.Select(p => p.volts).ToArray());
            formatter.Serialize(stream, peakList.ToArray());
        }

        public override bool DeSerialize(Stream stream, IFormatter formatter)
        {
            base.DeSerialize(stream, formatter);
            pCInterfacePos = (int)formatter.Deserialize(stream);
            deviceChannel = (int)formatter.Deserialize(stream);
            float[] times = (float[])formatter.Deserialize(stream);
            float[] volts = (float[])formatter.Deserialize(stream);
            detectorPointList.Clear();
            for (int i = 0; i < times.Length; i++) detectorPointList.Add(new DetectorPoint(detectorPointList, times[i], volts[i]));
            peakList.Clear();
            peakList.AddRange((DetectorPeak[])formatter.Deserialize(stream));
            MemberModified = false;
            return true;
        }

        /// <summary>
        /// Estimates the baseline (the median reading) and the noise (the median distance from
        /// it); a peak must rise above the baseline by the larger of five times the noise and a
        /// tenth of the highest rise.
        /// </summary>
        public void Initial_DO_PeakIdentification()
        {
            peakList.Clear();
            float[] volts = detectorPointList.ToArray().Select(p => p.volts).ToArray();
            if (volts.Length == 0) return;
            baseline = Median(volts);
            float noise = Median(volts.Select(v => Math.Abs(v - baseline)).ToArray()) * 1.4826f;
            float rise = volts.Max() - baseline;
            minimumHeight = Math.Max(5 * noise, 1e-6f);
            threshold = baseline + Math.Max(minimumHeight / 2, rise * 0.1f);
        }

        /// <summary>
        /// Finds the peaks: each run of readings above the threshold, widened to where the curve
        /// stops falling towards the baseline, is one peak with its apex, height and area.
        /// </summary>
        public void DO_PeakIdentification()
        {
            DetectorPoint[] p = detectorPointList.ToArray();
            int n = p.Length;
            if (n < 3 || p.Max(x => x.volts) - baseline < minimumHeight) return;
            int i = 0;
            while (i < n)
            {
                if (p[i].volts <= threshold) { i++; continue; }
                int start = i, end = i;
                while (end + 1 < n && p[end + 1].volts > threshold) end++;
                i = end + 1;
                while (start > 0 && p[start - 1].volts < p[start].volts && p[start - 1].volts > baseline) start--;
                while (end < n - 1 && p[end + 1].volts < p[end].volts && p[end + 1].volts > baseline) end++;
                int apex = start;
                for (int k = start; k <= end; k++) if (p[k].volts > p[apex].volts) apex = k;
                if (p[apex].volts - baseline < minimumHeight) continue;
                float area = 0;
                for (int k = start; k < end; k++)
                    area += (Math.Max(0, p[k].volts - baseline) + Math.Max(0, p[k + 1].volts - baseline)) / 2 * (p[k + 1].time - p[k].time);
                peakList.Add(new DetectorPeak
                {
                    startIdx = start, apexIdx = apex, endIdx = end, retentionTime = p[apex].time,
                    height = p[apex].volts - baseline, area = area, baseline = baseline
                });
                i = Math.Max(i, end + 1);
            }
        }

        /// <summary>Marks the data changed, so the peaks are written into the run's file.</summary>
        public void Finallize_DO_PeakIdentification() { MemberModified = true; }

        private static float Median(float[] values)
        {
            float[] sorted = values.OrderBy(v => v).ToArray();
            int m = sorted.Length / 2;
            return sorted.Length % 2 == 1 ? sorted[m] : (sorted[m - 1] + sorted[m]) / 2;
        }
    }

    /// <summary>Layout and painting of a detector's curve and peaks, and the grid's font helper.</summary>
    public static class GraphicRelateds
    {
        /// <summary>The largest font (4 to 30 points) in which the text fits the given box.</summary>
        public static Font CalculateFontHeightAndWidth(Graphics g, string text, int width, int height)
        {
            for (float size = 30; size > 4; size -= 1)
            {
                Font font = new Font(FontFamily.GenericSansSerif, size);
                SizeF needed = g.MeasureString(text, font);
                if (needed.Width <= width && needed.Height <= height) return font;
                font.Dispose();
            }
            return new Font(FontFamily.GenericSansSerif, 4);
        }

        /// <summary>Places the plot area inside the rectangle, leaving room for the axis labels when it is large.</summary>
        public static void ReArrangeLayOut_DisplayedCurveList(DisplayedCurveList curves, object a, object b, Rectangle rectangle, DetectorData detectorData)
        {
            bool large = rectangle.Width > 200 && rectangle.Height > 120;
            int left = large ? 60 : 2, bottom = large ? 30 : 2, top = large ? 10 : 2, right = large ? 15 : 2;
            curves.plotArea = new Rectangle(rectangle.Left + left, rectangle.Top + top,
                Math.Max(1, rectangle.Width - left - right), Math.Max(1, rectangle.Height - top - bottom));
        }

        public static void PaintObjects_DisplayedCurveList(DisplayedCurveList curves, object a, Graphics g, Rectangle rectangle, DetectorData detectorData, Rectangle screen, bool printing)
        {
            Rectangle area = curves.plotArea;
            g.FillRectangle(Brushes.White, rectangle);
            g.DrawRectangle(Pens.Gray, area);
            bool large = area.Width > 150 && area.Height > 80;
            if (large)
            {
                using (Font font = new Font(FontFamily.GenericSansSerif, 8))
                {
                    g.DrawString(curves.voltMax.ToString("0.###") + " V", font, Brushes.Black, rectangle.Left + 2, area.Top);
                    g.DrawString(curves.voltMin.ToString("0.###") + " V", font, Brushes.Black, rectangle.Left + 2, area.Bottom - font.Height);
                    g.DrawString(curves.timeMin.ToString("0.##"), font, Brushes.Black, area.Left, area.Bottom + 2);
                    string end = curves.timeMax.ToString("0.##") + " min";
                    g.DrawString(end, font, Brushes.Black, area.Right - g.MeasureString(end, font).Width, area.Bottom + 2);
                }
            }
            DetectorPoint[] points = detectorData.detectorPointList.ToArray();
            if (points.Length < 2) return;
            float tSpan = Math.Max(curves.timeMax - curves.timeMin, 1e-6f), vSpan = Math.Max(curves.voltMax - curves.voltMin, 1e-6f);
            Func<float, float, PointF> map = (t, v) => new PointF(
                area.Left + (t - curves.timeMin) / tSpan * area.Width,
                area.Bottom - (v - curves.voltMin) / vSpan * area.Height);
            Region clip = g.Clip;
            g.SetClip(area);
            if (curves.haveToFillGraphPathOfPeaks || large)
            {
                foreach (DetectorPeak peak in detectorData.peakList.ToArray())
                {
                    if (peak.endIdx >= points.Length) continue;
                    var outline = new List<PointF> { map(points[peak.startIdx].time, peak.baseline) };
                    for (int k = peak.startIdx; k <= peak.endIdx; k++) outline.Add(map(points[k].time, points[k].volts));
                    outline.Add(map(points[peak.endIdx].time, peak.baseline));
                    using (Brush fill = new SolidBrush(Color.FromArgb(120, Color.Orange))) g.FillPolygon(fill, outline.ToArray());
                }
            }
            g.DrawLines(Pens.Blue, points.Select(p => map(p.time, p.volts)).ToArray());
            if (large)
            {
                using (Font font = new Font(FontFamily.GenericSansSerif, 8))
                {
                    foreach (DetectorPeak peak in detectorData.peakList.ToArray())
                    {
                        PointF apex = map(peak.retentionTime, peak.baseline + peak.height);
                        g.DrawString(peak.retentionTime.ToString("0.00"), font, Brushes.DarkRed, apex.X - 10, apex.Y - font.Height - 2);
                    }
                }
            }
            g.Clip = clip;
        }
    }
}
