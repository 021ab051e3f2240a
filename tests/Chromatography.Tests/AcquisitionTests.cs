using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Practice;
using Xunit;

/// <summary>Acquisition from the A/D card (its stand-in replays a signal file) and the peak finder.</summary>
public class AcquisitionTests
{
    /// <summary>
    /// A Gaussian of width 0.004 minutes. At t = at ± 0.004 it falls to height/e, and its area is
    /// height·0.004·√π; for height 0.8 that is about 0.00567, the figure checked in
    /// PeakFinderRules.
    /// </summary>
    private static double Peak(double t, double at, double height) => height * Math.Exp(-Math.Pow((t - at) / 0.004, 2));

    /// <summary>A signal file with two peaks, at 0.03 and 0.07 minutes, on channel 1.</summary>
    private static string SignalFile()
    {
        var text = new StringBuilder("; minutes ch1 ch2\n");
        for (int i = 0; i <= 150; i++)
        {
            double t = i * 0.001;
            text.AppendLine(string.Format(CultureInfo.InvariantCulture, "{0:0.000} {1:0.0000} 0", t, 0.01 + Peak(t, 0.03, 0.8) + Peak(t, 0.07, 0.5)));
        }
        // A new Guid in each name keeps tests from sharing a file.
        string file = Path.Combine(Path.GetTempPath(), "signal-" + Guid.NewGuid().ToString("N") + ".txt");
        File.WriteAllText(file, text.ToString());
        return file;
    }

    private static SequenceForm RunSequence(Ui ui, int runs, Func<SequenceForm, bool> whileRunning = null)
    {
        Environment.SetEnvironmentVariable("MP9401_SIGNAL", SignalFile());
        Environment.SetEnvironmentVariable("MP9401_START_DELAY", "0.3");
        var main = new MainForm();
        main.Show();
        Assert.True(main.deviceList.IsAllDeviceValid());
        ui.Folder = Ui.NewFolder();
        ui.Samples = 1; ui.Runs = runs; ui.RunTime = 1;
        SequenceForm form = ui.OpenSequence(main, SequenceForm.enum_OpenOrNew.New);
        // 0.1 minutes covers both peaks (0.03 and 0.07) but not the file's full 0.15 minutes.
        form.curSequence.sampleList[0].RunTime = 0.1f;
        form.OpenOrCloseSampleRunForm(form.curSampleRunList[0], true);
        Ui.Click(form, "Start");
        // This returns early if the callback asks it to. The next wait also requires the devices
        // to have stopped, each with a 60-second limit.
        Assert.True(Ui.PumpUntil(() => form.curSequence.startToRun == null || (whileRunning != null && whileRunning(form)), 60));
        Assert.True(Ui.PumpUntil(() => form.curSequence.startToRun == null && !form.deviceIsRunning, 60));
        return form;
    }

    /// <summary>The pixels in which the run's picture differs from that of a run without data.</summary>
    private static int PixelsDrawnFromData(SampleRun run, SampleRun empty)
    {
        var a = (System.Drawing.Bitmap)run.GetImage(new System.Drawing.Rectangle(0, 0, 120, 40));
        // The empty run is drawn at the run picture's actual size so that both bitmaps have equal
        // bounds. Index i maps to pixel x = i % width and y = i / width.
        var b = (System.Drawing.Bitmap)empty.GetImage(new System.Drawing.Rectangle(0, 0, a.Width, a.Height));
        return Enumerable.Range(0, a.Width * a.Height).Count(i => a.GetPixel(i % a.Width, i / a.Width) != b.GetPixel(i % a.Width, i / a.Width));
    }

    [Fact]
    public void TwoRunsAreAcquiredShownSavedAsAndReadBackWithTheirPeaks()
    {
        Ui.Run(ui =>
        {
            SequenceForm form = RunSequence(ui, 2);
            for (int i = 0; i < 2; i++)
            {
                form.OpenOrCloseSampleRunForm(form.curSampleRunList[i], true);
                Assert.Equal(2, ((DetectorPeak_UserControl)form.curSampleRunList[i].sampleRunForm.peakList_UC.detectorPeak_UserControlList[0]).listView.Items.Count);
            }
            // A fresh folder is set so that Save As and the reopening work apart from the folder
            // the run was recorded in.
            ui.Folder = Ui.NewFolder();
            Ui.Click(form, "SaveAs");
            SequenceForm opened = ui.OpenSequence(form.mainForm, SequenceForm.enum_OpenOrNew.Open);
            // A run with no data from the same parent list gives the baseline picture.
            var emptyRun = new SampleRun(opened.curSampleRunList[0].Get_ParentObject("SampleRunList"));
            for (int i = 0; i < 2; i++)
            {
                SampleRun run = opened.curSampleRunList[i];
                // Each run's data is loaded from its file and released again after its checks.
                run.CheckToLoadedFormFile();
                DetectorData data = run.detectorDataList[0];
                Assert.True(data.detectorPointList.Count > 50);
                float[] times = data.peakList.Select(p => p.retentionTime).ToArray();
                Assert.Equal(2, times.Length);
                // Each retention time must be within 0.005 minutes of where the file places the
                // peak.
                Assert.InRange(times[0], 0.025f, 0.035f);
                Assert.InRange(times[1], 0.065f, 0.075f);
                Assert.True(data.peakList[0].height > data.peakList[1].height);
                Assert.True(PixelsDrawnFromData(run, emptyRun) > 20);
                run.CheckToReleaseFromFile();
            }
        });
    }

    [Fact]
    public void StopEndsTheRunKeepsItsDataAndStopsTheSequence()
    {
        Ui.Run(ui =>
        {
            SequenceForm form = RunSequence(ui, 2, f =>
            {
                SampleRun first = f.curSampleRunList[0];
                // The test acts only once the first run is really acquiring: it has started, is
                // past waiting for the start signal and holds more than 20 points.
                if (first.detectorDataList.startToRun != null && !first.isInWaitingState && first.detectorDataList[0].detectorPointList.Count > 20)
                {
                    // Closing during a run must leave the form open. Returning false keeps
                    // RunSequence waiting until Stop ends the sequence.
                    f.Close();
                    Assert.False(f.IsDisposed);
                    Ui.Click(f, "Stop");
                }
                return false;
            });
            SequenceForm opened = ui.OpenSequence(form.mainForm, SequenceForm.enum_OpenOrNew.Open);
            SampleRun run1 = opened.curSampleRunList[0], run2 = opened.curSampleRunList[1];
            run1.CheckToLoadedFormFile();
            run2.CheckToLoadedFormFile();
            // The run was cut short before its 0.1-minute run time yet kept what it had read. The
            // second run never began.
            Assert.InRange(run1.detectorDataList[0].detectorPointList.GetMaximumTime(), 0.0001f, 0.09f);
            Assert.Equal(0, run2.detectorDataList[0].detectorPointList.Count);

            Ui.Click(form, "Start");
            Assert.True(Ui.PumpUntil(() => form.curSequence.startToRun == null && !form.deviceIsRunning, 60));
            // After Stop, a new Start runs the first sample through its whole 0.1 minutes again.
            Assert.InRange(form.curSampleRunList[0].timeRun, 0.098f, 0.2f);
        });
    }

    [Fact]
    public void StartWithADetectorOnAPositionWithoutACardIsRefused()
    {
        Ui.Run(ui =>
        {
            Environment.SetEnvironmentVariable("MP9401_SIGNAL", SignalFile());
            var main = new MainForm();
            main.Show();
            ui.Folder = Ui.NewFolder();
            SequenceForm form = ui.OpenSequence(main, SequenceForm.enum_OpenOrNew.New);
            ui.ConfiguredPosition = 3;
            Ui.Click(form, "SequenceConfigurations_barButtonItem");
            Ui.Click(form, "Start");
            Assert.True(Ui.PumpUntil(() => ui.Messages.Count > 0 && !form.deviceIsRunning, 10));
            Assert.Equal("部份或全部樣品測試內所指定的部份或全部的偵檢器來源不存在, 已被變更", ui.Messages.Single());
            Assert.Null(form.curSequence.startToRun);
        });
    }

    /// <summary>
    /// The function takes 301 samples evenly spaced over the given minutes, 0.0005 apart by
    /// default. Peak identification is initialised first and then run.
    /// </summary>
    private static DetectorData Data(Func<double, double> signal, double minutes = 0.15)
    {
        var data = new DetectorData(null);
        for (int i = 0; i <= 300; i++)
        {
            double t = minutes * i / 300;
            data.detectorPointList.Add(new DetectorPoint(data.detectorPointList, (float)t, (float)signal(t)));
        }
        data.Initial_DO_PeakIdentification();
        data.DO_PeakIdentification();
        return data;
    }

    [Fact]
    public void PeakFinderRules()
    {
        DetectorData two = Data(t => 0.01 + Peak(t, 0.03, 0.8) + Peak(t, 0.07, 0.5));
        Assert.Equal(2, two.peakList.Count);
        // The area must be within ±10% of the analytic Gaussian area, and the height within
        // 0.78–0.81 of the 0.8 peak on a 0.01 baseline.
        Assert.InRange(two.peakList[0].area, 0.8 * 0.004 * Math.Sqrt(Math.PI) * 0.9, 0.8 * 0.004 * Math.Sqrt(Math.PI) * 1.1);
        Assert.InRange(two.peakList[0].height, 0.78f, 0.81f);

        Assert.Empty(Data(t => 0.2).peakList);
        // A ripple of amplitude 0.0001 must not count as a peak.
        Assert.Empty(Data(t => 0.2 + 0.0001 * Math.Sin(t * 1000)).peakList);

        // This peak is centred on the last sample (t = 0.15), so it ends at index 300, the last
        // one.
        DetectorData edge = Data(t => 0.01 + Peak(t, 0.15, 0.6));
        Assert.Single(edge.peakList);
        Assert.Equal(300, edge.peakList[0].endIdx);
        Assert.InRange(edge.peakList[0].retentionTime, 0.149f, 0.151f);
    }
}
