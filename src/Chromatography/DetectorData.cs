/*
 * Holds a detector's readings, finds peaks in them, and paints the curve with its peaks into a
 * plot area. The reading list locks on every access, because the acquisition thread adds to it
 * while the windows copy it for painting. Peak finding takes three calls in order.
 * Initial_DO_PeakIdentification clears the peaks and stores the baseline, threshold and minimum
 * height in fields. DO_PeakIdentification uses those fields to add peaks, and
 * Finallize_DO_PeakIdentification marks the data modified. For drawing, InitialDisplayedRanges
 * sets the time and voltage ranges, ReArrangeLayOut_DisplayedCurveList sets the plot area, and
 * PaintObjects_DisplayedCurveList maps readings into that area. Layout must run before painting,
 * because the plot area starts empty.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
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
        /// <summary>
        /// Every member locks this list. Count and the indexer are separate locks, so the list can
        /// grow between them; callers that loop should use a ToArray snapshot.
        /// </summary>
        private List<DetectorPoint> points = new List<DetectorPoint>();
        public DetectorData owner;

        public DetectorPointList(DetectorData owner)
        {
            this.owner = owner;
        }

        public int Count
        {
            get
            {
                lock (points)
                {
                    return points.Count;
                }
            }
        }

        public DetectorPoint this[int index]
        {
            get
            {
                lock (points)
                {
                    return points[index];
                }
            }
        }

        public void Add(DetectorPoint point)
        {
            lock (points)
            {
                points.Add(point);
            }
        }

        public void Clear()
        {
            lock (points)
            {
                points.Clear();
            }
        }

        public DetectorPoint[] ToArray()
        {
            lock (points)
            {
                return points.ToArray();
            }
        }

        /// <summary>
        /// Returns -1 for an empty list. It scans all readings instead of taking the first one, so
        /// the result does not depend on the order of the list.
        /// </summary>
        public float GetMinimumTime()
        {
            lock (points)
            {
                if (points.Count == 0)
                {
                    return -1;
                }
                float minimum = points[0].time;
                for (int i = 1; i < points.Count; i++)
                {
                    if (points[i].time < minimum)
                    {
                        minimum = points[i].time;
                    }
                }
                return minimum;
            }
        }

        public float GetMaximumTime()
        {
            lock (points)
            {
                if (points.Count == 0)
                {
                    return -1;
                }
                float maximum = points[0].time;
                for (int i = 1; i < points.Count; i++)
                {
                    if (points[i].time > maximum)
                    {
                        maximum = points[i].time;
                    }
                }
                return maximum;
            }
        }
    }

    /// <summary>A peak found in a detector's readings.</summary>
    [Serializable]
    public class DetectorPeak
    {
        /// <summary>
        /// Indexes into the reading list as it was when the peak was found. Painting skips a peak
        /// whose endIdx is past the current readings.
        /// </summary>
        public int startIdx;
        public int apexIdx;
        public int endIdx;
        public float retentionTime;   // minutes, at the apex
        public float height;          // volts above the baseline
        public float area;            // volt-minutes above the baseline
        public float baseline;        // volts
    }

    public class DetectorPeakList : List<DetectorPeak>
    {
    }

    /// <summary>The ranges and plot area in which a detector's curve is shown.</summary>
    public class DisplayedCurveList
    {
        public enum enum_Purposes_CopyFrom { ForImage }

        public object parent;
        /// <summary>
        /// The 0 to 1 defaults keep both spans above zero before any ranges are computed.
        /// </summary>
        public float timeMin = 0;
        public float timeMax = 1;
        public float voltMin = 0;
        public float voltMax = 1;
        public Rectangle plotArea;
        public bool haveToFillGraphPathOfPeaks = false;

        public DisplayedCurveList(object parent)
        {
            this.parent = parent;
        }

        /// <summary>
        /// Copies the ranges and plot area only; the parent and the peak-fill flag stay as they
        /// were.
        /// </summary>
        public void CopyFrom(DisplayedCurveList other, enum_Purposes_CopyFrom purpose)
        {
            timeMin = other.timeMin;
            timeMax = other.timeMax;
            voltMin = other.voltMin;
            voltMax = other.voltMax;
            plotArea = other.plotArea;
        }

        public void SetAll_haveToFillGraphPathOfPeaks()
        {
            haveToFillGraphPathOfPeaks = true;
        }

        /// <summary>
        /// Resets ranges and plot area to the constructor's defaults but leaves
        /// haveToFillGraphPathOfPeaks unchanged.
        /// </summary>
        public void Clear()
        {
            timeMin = 0;
            timeMax = 1;
            voltMin = 0;
            voltMax = 1;
            plotArea = Rectangle.Empty;
        }

        // The curve windows here have no zooming or scrolling controls of their own.
        public void DisposeZommingAndScrollingControls()
        {
        }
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
        private float baseline;
        private float threshold;
        private float minimumHeight;

        public DetectorData(object parent)
            : this(parent, 1)
        {
        }

        public DetectorData(object parent, int detectorCount)
            : base(parent)
        {
            // The reading list and the curve ranges get this object as their owner and parent.
            detectorPointList = new DetectorPointList(this);
            displayedCurveList = new DisplayedCurveList(this);
        }

        public int PCInterfacePos
        {
            get
            {
                return pCInterfacePos;
            }
            set
            {
                pCInterfacePos = value;
                MemberModified = true;
            }
        }

        public int DeviceChannel
        {
            get
            {
                return deviceChannel;
            }
            set
            {
                deviceChannel = value;
                MemberModified = true;
            }
        }

        /// <summary>
        /// Unlike PCInterfacePos and DeviceChannel, setting this does not mark the data modified.
        /// </summary>
        internal DetectorDataList OwnerList
        {
            get
            {
                return ownerList;
            }
            set
            {
                ownerList = value;
            }
        }

        public void Update_displayedCurveList()
        {
            InitialDisplayedRanges(null);
        }

        /// <summary>
        /// Sets the shown ranges to the readings (time from 0 to the run time or the last reading,
        /// voltage from the lowest to the highest reading).
        /// </summary>
        public void InitialDisplayedRanges(DisplayedCurveList curves)
        {
            if (curves == null)
            {
                curves = displayedCurveList;
            }
            DetectorPoint[] points = detectorPointList.ToArray();
            // Found by class name up the parent chain; without a SampleRun above, the time range
            // starts at 0 to 1.
            SampleRun sampleRun = (SampleRun)Get_ParentObject("SampleRun");
            curves.timeMin = 0;
            if (sampleRun != null)
            {
                curves.timeMax = sampleRun.RunTime;
            }
            else
            {
                curves.timeMax = 1;
            }
            // Readings past the run time widen the range. For example, with a 30-minute run and a
            // last reading at 32.5, timeMax becomes 32.5.
            for (int i = 0; i < points.Length; i++)
            {
                if (points[i].time > curves.timeMax)
                {
                    curves.timeMax = points[i].time;
                }
            }
            // Covers a run time of zero or less when no reading lies beyond it.
            if (curves.timeMax <= 0)
            {
                curves.timeMax = 1;
            }
            if (points.Length == 0)
            {
                curves.voltMin = 0;
                curves.voltMax = 1;
                return;
            }
            float low = points[0].volts;
            float high = points[0].volts;
            for (int i = 1; i < points.Length; i++)
            {
                if (points[i].volts < low)
                {
                    low = points[i].volts;
                }
                if (points[i].volts > high)
                {
                    high = points[i].volts;
                }
            }
            // Adds a 5% margin on each side, but at least 0.001 V, so a flat signal still gets a
            // span above zero. For example, readings from 0.2 to 1.2 V give a margin of 0.05 and a
            // range of 0.15 to 1.25 V.
            float margin = Math.Max((high - low) * 0.05f, 0.001f);
            curves.voltMin = low - margin;
            curves.voltMax = high + margin;
        }

        public override void Serialize(Stream stream, IFormatter formatter)
        {
            base.Serialize(stream, formatter);
            formatter.Serialize(stream, pCInterfacePos);
            formatter.Serialize(stream, deviceChannel);
            // Readings are written as two parallel float arrays of times and voltages, which
            // ProgramTypesBinder accepts as arrays of primitives. The peaks follow as one array.
            DetectorPoint[] points = detectorPointList.ToArray();
            float[] times = new float[points.Length];
            float[] volts = new float[points.Length];
            for (int i = 0; i < points.Length; i++)
            {
                times[i] = points[i].time;
                volts[i] = points[i].volts;
            }
            formatter.Serialize(stream, times);
            formatter.Serialize(stream, volts);
            formatter.Serialize(stream, peakList.ToArray());
        }

        public override bool DeSerialize(Stream stream, IFormatter formatter)
        {
            base.DeSerialize(stream, formatter);
            pCInterfacePos = (int)formatter.Deserialize(stream);
            deviceChannel = (int)formatter.Deserialize(stream);
            // The two arrays are paired by index, and the count comes from the times array.
            float[] times = (float[])formatter.Deserialize(stream);
            float[] volts = (float[])formatter.Deserialize(stream);
            detectorPointList.Clear();
            for (int i = 0; i < times.Length; i++)
            {
                detectorPointList.Add(new DetectorPoint(detectorPointList, times[i], volts[i]));
            }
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
            // Clears the peaks even when there are no readings; in that case the baseline,
            // threshold and minimum height keep their earlier values.
            peakList.Clear();
            DetectorPoint[] points = detectorPointList.ToArray();
            if (points.Length == 0)
            {
                return;
            }
            float[] volts = new float[points.Length];
            float highest = points[0].volts;
            for (int i = 0; i < points.Length; i++)
            {
                volts[i] = points[i].volts;
                if (volts[i] > highest)
                {
                    highest = volts[i];
                }
            }
            baseline = Median(volts);
            float[] distances = new float[volts.Length];
            for (int i = 0; i < volts.Length; i++)
            {
                distances[i] = Math.Abs(volts[i] - baseline);
            }
            // The median distance times 1.4826 is the usual scaling of the median absolute
            // deviation to a standard deviation for normally distributed noise. For example,
            // readings {1,1,1,2,9} give baseline 1, distances {0,0,0,1,8}, noise 0, minimumHeight
            // 1e-6 and threshold 1 + 0.8 = 1.8.
            float noise = Median(distances) * 1.4826f;
            float rise = highest - baseline;
            minimumHeight = Math.Max(5 * noise, 1e-6f);
            threshold = baseline + Math.Max(minimumHeight / 2, rise * 0.1f);
        }

        /// <summary>
        /// Finds the peaks: each run of readings above the threshold, widened to where the curve
        /// stops falling towards the baseline, is one peak with its apex, height and area.
        /// </summary>
        public void DO_PeakIdentification()
        {
            // Uses the baseline, threshold and minimumHeight left by
            // Initial_DO_PeakIdentification, and adds to peakList without clearing it first.
            DetectorPoint[] p = detectorPointList.ToArray();
            int n = p.Length;
            if (n < 3)
            {
                return;
            }
            int i = 0;
            while (i < n)
            {
                if (p[i].volts <= threshold)
                {
                    i++;
                    continue;
                }
                int start = i;
                int end = i;
                // Extends the peak over each consecutive reading above the threshold; the scan
                // resumes after this run of readings.
                while (end + 1 < n && p[end + 1].volts > threshold)
                {
                    end++;
                }
                i = end + 1;
                // Widens each side while the next reading outwards is lower and still above the
                // baseline. This catches the flanks below the threshold.
                while (start > 0 && p[start - 1].volts < p[start].volts && p[start - 1].volts > baseline)
                {
                    start--;
                }
                while (end < n - 1 && p[end + 1].volts < p[end].volts && p[end + 1].volts > baseline)
                {
                    end++;
                }
                int apex = start;
                for (int k = start; k <= end; k++)
                {
                    if (p[k].volts > p[apex].volts)
                    {
                        apex = k;
                    }
                }
                // A peak whose apex rises less than minimumHeight above the baseline is dropped.
                // The scan then goes on from the end of its run above the threshold, not from the
                // widened end.
                if (p[apex].volts - baseline < minimumHeight)
                {
                    continue;
                }
                float area = 0;
                // Sums trapezoids of the height above the baseline, with dips below the baseline
                // counted as 0, in volt-minutes. For readings {1,1,1,2,9} at minutes 0 to 4 with
                // baseline 1, the peak spans indices 3 to 4, has its apex at index 4 with height
                // 8, and its area is (1+8)/2×1 = 4.5.
                for (int k = start; k < end; k++)
                {
                    area += (Math.Max(0, p[k].volts - baseline) + Math.Max(0, p[k + 1].volts - baseline)) / 2 * (p[k + 1].time - p[k].time);
                }
                DetectorPeak peak = new DetectorPeak();
                peak.startIdx = start;
                peak.apexIdx = apex;
                peak.endIdx = end;
                peak.retentionTime = p[apex].time;
                peak.height = p[apex].volts - baseline;
                peak.area = area;
                peak.baseline = baseline;
                peakList.Add(peak);
                // Resumes the scan after the widened end, so the trailing flank cannot start
                // another peak.
                i = Math.Max(i, end + 1);
            }
        }

        /// <summary>Marks the data changed, so the peaks are written into the run's file.</summary>
        public void Finallize_DO_PeakIdentification()
        {
            MemberModified = true;
        }

        private static float Median(float[] values)
        {
            // Sorts a copy so the caller's array keeps its order. With an even count it averages
            // the two middle values; for example, {1,2,3,4} gives 2.5.
            float[] sorted = (float[])values.Clone();
            Array.Sort(sorted);
            int middle = sorted.Length / 2;
            if (sorted.Length % 2 == 1)
            {
                return sorted[middle];
            }
            return (sorted[middle - 1] + sorted[middle]) / 2;
        }
    }

    /// <summary>Layout and painting of a detector's curve and peaks, and the grid's font helper.</summary>
    public static class GraphicRelateds
    {
        /// <summary>The largest font (4 to 30 points) in which the text fits the given box.</summary>
        public static Font CalculateFontHeightAndWidth(Graphics g, string text, int width, int height)
        {
            // Tries sizes 30, 29 down to 5 and disposes each font that does not fit. If none fits,
            // a 4-point font is returned even though it may not fit. The returned font is not
            // disposed here.
            for (float size = 30; size > 4; size -= 1)
            {
                Font font = new Font(FontFamily.GenericSansSerif, size);
                SizeF needed = g.MeasureString(text, font);
                if (needed.Width <= width && needed.Height <= height)
                {
                    return font;
                }
                font.Dispose();
            }
            return new Font(FontFamily.GenericSansSerif, 4);
        }

        /// <summary>Places the plot area inside the rectangle, leaving room for the axis labels when it is large.</summary>
        public static void ReArrangeLayOut_DisplayedCurveList(DisplayedCurveList curves, object a, object b, Rectangle rectangle, DetectorData detectorData)
        {
            int left = 2;
            int bottom = 2;
            int top = 2;
            int right = 2;
            // Small areas get 2-pixel margins and no room for labels. Larger areas keep 60 pixels
            // on the left for voltage labels and 30 below for time labels. For example, 400×300 at
            // the origin gives a plot area at (60, 10) sized 325×260. Width and height are kept at
            // least 1.
            if (rectangle.Width > 200 && rectangle.Height > 120)
            {
                left = 60;
                bottom = 30;
                top = 10;
                right = 15;
            }
            curves.plotArea = new Rectangle(rectangle.Left + left, rectangle.Top + top,
                Math.Max(1, rectangle.Width - left - right), Math.Max(1, rectangle.Height - top - bottom));
        }

        /// <summary>The point of the plot area at which a time and a voltage are drawn.</summary>
        private static PointF Map(DisplayedCurveList curves, float time, float volts)
        {
            Rectangle area = curves.plotArea;
            // The spans are kept at least 1e-6 so the division cannot be by zero. Y is counted up
            // from the bottom edge because screen y grows downwards. For example, with times 0 to
            // 30 over an area left 60 and width 325, minute 15 maps to x = 222.5.
            float timeSpan = Math.Max(curves.timeMax - curves.timeMin, 1e-6f);
            float voltSpan = Math.Max(curves.voltMax - curves.voltMin, 1e-6f);
            return new PointF(area.Left + (time - curves.timeMin) / timeSpan * area.Width,
                area.Bottom - (volts - curves.voltMin) / voltSpan * area.Height);
        }

        public static void PaintObjects_DisplayedCurveList(DisplayedCurveList curves, object a, Graphics g, Rectangle rectangle, DetectorData detectorData, Rectangle screen, bool printing)
        {
            Rectangle area = curves.plotArea;
            g.FillRectangle(Brushes.White, rectangle);
            g.DrawRectangle(Pens.Gray, area);
            // Axis labels and apex labels are drawn only when the plot area is larger than 150×80
            // pixels.
            bool large = area.Width > 150 && area.Height > 80;
            if (large)
            {
                Font font = new Font(FontFamily.GenericSansSerif, 8);
                g.DrawString(curves.voltMax.ToString("0.###") + " V", font, Brushes.Black, rectangle.Left + 2, area.Top);
                g.DrawString(curves.voltMin.ToString("0.###") + " V", font, Brushes.Black, rectangle.Left + 2, area.Bottom - font.Height);
                g.DrawString(curves.timeMin.ToString("0.##"), font, Brushes.Black, area.Left, area.Bottom + 2);
                string end = curves.timeMax.ToString("0.##") + " min";
                g.DrawString(end, font, Brushes.Black, area.Right - g.MeasureString(end, font).Width, area.Bottom + 2);
                font.Dispose();
            }
            DetectorPoint[] points = detectorData.detectorPointList.ToArray();
            // With fewer than two readings, only the frame and labels are drawn, because DrawLines
            // needs two points. This return comes before the clip is changed, so there is nothing
            // to restore.
            if (points.Length < 2)
            {
                return;
            }
            Region clip = g.Clip;
            // The curve and the peak fills are clipped to the plot area, and the previous clip is
            // put back at the end.
            g.SetClip(area);
            DetectorPeak[] peaks = detectorData.peakList.ToArray();
            if (curves.haveToFillGraphPathOfPeaks || large)
            {
                Brush fill = new SolidBrush(Color.FromArgb(120, Color.Orange));
                for (int i = 0; i < peaks.Length; i++)
                {
                    DetectorPeak peak = peaks[i];
                    if (peak.endIdx >= points.Length)
                    {
                        continue;
                    }
                    // The outline is the baseline below the start, every reading from start to
                    // end, then the baseline below the end, so it has endIdx − startIdx + 3
                    // points.
                    PointF[] outline = new PointF[peak.endIdx - peak.startIdx + 3];
                    outline[0] = Map(curves, points[peak.startIdx].time, peak.baseline);
                    for (int k = peak.startIdx; k <= peak.endIdx; k++)
                    {
                        outline[k - peak.startIdx + 1] = Map(curves, points[k].time, points[k].volts);
                    }
                    outline[outline.Length - 1] = Map(curves, points[peak.endIdx].time, peak.baseline);
                    g.FillPolygon(fill, outline);
                }
                fill.Dispose();
            }
            // The curve is drawn after the fills so the line stays on top of them.
            PointF[] curve = new PointF[points.Length];
            for (int i = 0; i < points.Length; i++)
            {
                curve[i] = Map(curves, points[i].time, points[i].volts);
            }
            g.DrawLines(Pens.Blue, curve);
            if (large)
            {
                Font font = new Font(FontFamily.GenericSansSerif, 8);
                for (int i = 0; i < peaks.Length; i++)
                {
                    // Each label shows the retention time just above the apex, at baseline plus
                    // height.
                    PointF apex = Map(curves, peaks[i].retentionTime, peaks[i].baseline + peaks[i].height);
                    g.DrawString(peaks[i].retentionTime.ToString("0.00"), font, Brushes.DarkRed, apex.X - 10, apex.Y - font.Height - 2);
                }
                font.Dispose();
            }
            g.Clip = clip;
        }
    }
}
