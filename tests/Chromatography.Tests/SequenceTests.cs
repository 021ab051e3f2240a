/*
 * Drives the sequence window end to end through Ui. Each test opens a main window and creates a
 * sequence in a fresh temporary folder through the new-sequence dialog. It then acts on grid rows
 * and menu items and checks both the rows shown and the .sru run files plus sequence_structure.bin
 * on disk. Reopening through the open menu item confirms what was written. Ui answers every dialog
 * and records the message texts, so tests assert on Ui.Messages instead of seeing boxes.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Practice;
using Xunit;

/// <summary>Sequences in their window: new, open, edit, and their files.</summary>
public class SequenceTests
{
    /// <summary>
    /// xunit builds a new instance per test, so every test starts with MP9401_SIGNAL unset in the
    /// process, since environment variables are process wide.
    /// </summary>
    public SequenceTests() { Environment.SetEnvironmentVariable("MP9401_SIGNAL", null); }

    /// <summary>
    /// Labels each grid row as sample name and SampleRumINF joined by a slash. The expected values
    /// read as run number over run count: the second of two runs of S1 gives "S1/2/2". Only as many
    /// list entries are read as the grid has rows.
    /// </summary>
    private static string[] Names(SequenceForm form) =>
        Enumerable.Range(0, Ui.Grid(form).RowCount).Select(i => form.curSampleRunList[i].SampleName + "/" + form.curSampleRunList[i].SampleRumINF).ToArray();

    /// <summary>
    /// File names only, sorted, so the comparison does not depend on the order the directory
    /// returns them in.
    /// </summary>
    private static string[] Files(string folder) => Directory.GetFiles(folder).Select(Path.GetFileName).OrderBy(f => f).ToArray();

    /// <summary>
    /// Points Ui at a new empty folder and sets the numbers the new-sequence dialog will be given,
    /// then clicks New. Returns null when no window appears, as when the dialog is cancelled.
    /// </summary>
    private static SequenceForm NewSequence(Ui ui, MainForm main, int samples, int runs, int runTime)
    {
        ui.Folder = Ui.NewFolder();
        ui.Samples = samples; ui.Runs = runs; ui.RunTime = runTime;
        return ui.OpenSequence(main, SequenceForm.enum_OpenOrNew.New);
    }

    [Fact]
    public void ANewSequenceIsWrittenAndOpensAgainWithTheSameRuns()
    {
        Ui.Run(ui =>
        {
            var main = new MainForm();
            main.Show();
            SequenceForm form = NewSequence(ui, main, 2, 2, 7);
            // Two samples by two runs give four rows, ordered by sample and then run.
            Assert.Equal(new[] { "S1/1/2", "S1/2/2", "S2/1/2", "S2/2/2" }, Names(form));
            // One run file per row, named sample_Rrun, plus the structure file.
            Assert.Equal(new[] { "S1_R1.sru", "S1_R2.sru", "S2_R1.sru", "S2_R2.sru", "sequence_structure.bin" }, Files(ui.Folder));
            Assert.Equal("Ready", Ui.Field<DevExpress.XtraBars.BarStaticItem>(form, "Status_barStaticItem").Caption);
            // A new sequence counts as saved: the title gains a trailing * only after edits, as
            // the rename test shows.
            Assert.DoesNotMatch("\\*$", form.Text);
            form.Dispose();

            // Open gets the same ui.Folder from the folder dialog, so it reads back what New just
            // wrote.
            SequenceForm opened = ui.OpenSequence(main, SequenceForm.enum_OpenOrNew.Open);
            Assert.Equal(new[] { "S1/1/2", "S1/2/2", "S2/1/2", "S2/2/2" }, Names(opened));
            // The run time of 7 typed into the dialog comes back in both RunTime_Sample and
            // runTime of every run.
            Assert.All(Enumerable.Range(0, 4), i => Assert.Equal(7f, opened.curSampleRunList[i].RunTime_Sample));
            Assert.All(Enumerable.Range(0, 4), i => Assert.Equal(7f, opened.curSampleRunList[i].runTime));
            // Loading one run's file and releasing it again must not mark the sequence as changed.
            opened.curSampleRunList[0].CheckToLoadedFormFile();
            opened.curSampleRunList[0].CheckToReleaseFromFile();
            Assert.DoesNotMatch("\\*$", opened.Text);
        });
    }

    [Fact]
    public void InsertAndDeleteRenumberTheRunFiles()
    {
        Ui.Run(ui =>
        {
            var main = new MainForm();
            main.Show();
            SequenceForm form = NewSequence(ui, main, 1, 3, 5);
            // With no detector, Start only shows a message and leaves startToRun null.
            Ui.Click(form, "Start");
            Assert.Equal(main.language == MainForm.enum_Language.English ? " No detector available " : " 無偵檢器 ", ui.Messages.Single());
            Assert.Null(form.curSequence.startToRun);
            // With deviceIsRunning set, Start is refused with a second, different message, so
            // exactly two are recorded.
            form.deviceIsRunning = true;
            Ui.Click(form, "Start");
            Assert.Equal(main.language == MainForm.enum_Language.English ? "Sequence or Sample is Running " : "已有序列或樣品已啟動", ui.Messages.Last());
            Assert.Equal(2, ui.Messages.Count);
            Assert.Null(form.curSequence.startToRun);
            form.deviceIsRunning = false;
            // Deleting at row 0 removes one run of S1. The remaining files are renamed so
            // numbering stays 1..n with no gap, and every label's run count drops to 2.
            form.bandedGridView_Sequence.FocusedRowHandle = 0;
            Ui.Click(form, "Delete_SampleRun");
            Assert.Equal(new[] { "S1/1/2", "S1/2/2" }, Names(form));
            Assert.Equal(new[] { "S1_R1.sru", "S1_R2.sru", "sequence_structure.bin" }, Files(ui.Folder));
            form.bandedGridView_Sequence.FocusedRowHandle = 0;
            Ui.Click(form, "Insert_SampleRun");
            Assert.Equal(new[] { "S1/1/3", "S1/2/3", "S1/3/3" }, Names(form));
            Assert.Equal(new[] { "S1_R1.sru", "S1_R2.sru", "S1_R3.sru", "sequence_structure.bin" }, Files(ui.Folder));
            // Add_Sample appends a sample named New with the same three runs.
            Ui.Click(form, "Add_Sample");
            Assert.Equal(new[] { "S1/1/3", "S1/2/3", "S1/3/3", "New/1/3", "New/2/3", "New/3/3" }, Names(form));
            // Row 4 is the second run of New. Deleting that sample removes all three of its rows,
            // and none of its files remain.
            form.bandedGridView_Sequence.FocusedRowHandle = 4;
            Ui.Grid(form).BeginEdit(true);
            Ui.Click(form, "Delete_Sample");
            Assert.Equal(new[] { "S1/1/3", "S1/2/3", "S1/3/3" }, Names(form));
            Assert.DoesNotContain("New_R1.sru", Files(ui.Folder));
            // A second Delete_Sample leaves S1's three rows in place.
            Ui.Click(form, "Delete_Sample");
            Assert.Equal(3, Names(form).Length);
            form.bandedGridView_Sequence.FocusedRowHandle = 0;
            // Adding a run gives four, each with the run time 5 from the dialog, and the value
            // survives a dispose and reopen.
            Ui.Click(form, "Add_SampleRun");
            Assert.All(Enumerable.Range(0, 4), i => Assert.Equal(5f, form.curSampleRunList[i].RunTime));
            form.Dispose();
            SequenceForm opened = ui.OpenSequence(main, SequenceForm.enum_OpenOrNew.Open);
            Assert.All(Enumerable.Range(0, 4), i => Assert.Equal(5f, opened.curSampleRunList[i].RunTime));
        });
    }

    [Fact]
    public void RenamingRefusesATakenNameAndRunTimeOutsideItsRange()
    {
        Ui.Run(ui =>
        {
            var main = new MainForm();
            main.Show();
            // English is chosen first so the recorded message texts can be compared literally.
            Ui.Field<DevExpress.XtraBars.BarEditItem>(main, "barEditItem_Language").EditValue = MainForm.enum_Language.English;
            SequenceForm form = NewSequence(ui, main, 2, 1, 5);
            DataGridView grid = Ui.Grid(form);
            // Types text into one cell and commits it, returning whether the commit was accepted.
            // A refused commit is cancelled so the grid leaves edit mode before the next call.
            Func<int, int, string, bool> edit = (row, column, text) =>
            {
                grid.CurrentCell = grid.Rows[row].Cells[column];
                grid.BeginEdit(true);
                grid.EditingControl.Text = text;
                bool ok = grid.EndEdit();
                if (!ok) grid.CancelEdit();
                return ok;
            };
            // Renaming S1 to its own name is accepted without asking anything.
            Assert.True(edit(0, 0, "S1"));
            Assert.Empty(ui.Messages);
            // Renaming to S2, which the other sample holds, first asks for confirmation (answered
            // Yes) and is then refused.
            Assert.False(edit(0, 0, "S2"));
            Assert.Equal(new[] { "Sure to change name？", " file with same name exists" }, ui.Messages);
            // Column 1 is run time; 300 lies outside 0 to 200 and is refused.
            Assert.False(edit(0, 1, "300"));
            Assert.Equal("Values are limited between 0 and 200", ui.Messages.Last());
            // An accepted rename renames the run file on disk too: S1_R1.sru becomes Blank_R1.sru.
            Assert.True(edit(0, 0, "Blank"));
            Assert.Equal("Blank", form.curSequence.sampleList[0].Name);
            Assert.Contains("Blank_R1.sru", Files(ui.Folder));
            Assert.DoesNotContain("S1_R1.sru", Files(ui.Folder));
            Assert.True(edit(0, 1, "12"));
            Assert.Equal(12f, form.curSequence.sampleList[0].RunTime);
            // A file named Standard in the working directory stays untouched when a sample takes
            // that name; the test removes it afterwards.
            File.WriteAllText("Standard", "kept");
            Assert.True(edit(0, 0, "Standard"));
            Assert.Equal("kept", File.ReadAllText("Standard"));
            File.Delete("Standard");
            // The edits leave the window unsaved, marked by * at the end of its title.
            Assert.EndsWith("*", form.Text);
            // Answering Cancel to the close prompt keeps the window open. Save with Yes then
            // writes the run time 12, which a reopen reads back.
            ui.MessageAnswer = DialogResult.Cancel;
            form.Close();
            Assert.False(form.IsDisposed);
            ui.MessageAnswer = DialogResult.Yes;
            Ui.Click(form, "Save");
            Assert.Equal(12f, ui.OpenSequence(main, SequenceForm.enum_OpenOrNew.Open).curSequence.sampleList[0].RunTime);
        });
    }

    [Fact]
    public void ConfigurationsApplyToEveryRunAndCancelDropsANewSequence()
    {
        Ui.Run(ui =>
        {
            var main = new MainForm();
            main.Show();
            SequenceForm form = NewSequence(ui, main, 2, 1, 5);
            // These values are typed into the configurations dialog when it appears.
            ui.ConfiguredPosition = 2;
            ui.ConfiguredChannel = 1;
            Ui.Click(form, "SequenceConfigurations_barButtonItem");
            // Reopening shows the detector position and channel stored in the sequence; each run
            // file carries the channel too once it is loaded.
            SequenceForm opened = ui.OpenSequence(main, SequenceForm.enum_OpenOrNew.Open);
            Assert.Equal(2, opened.curSequence.usedDetectorList[0].pCInterfacePos);
            Assert.Equal(1, opened.curSequence.usedDetectorList[0].channelIndexIn_Device);
            foreach (SampleRun run in new[] { opened.curSampleRunList[0], opened.curSampleRunList[1] })
            {
                run.CheckToLoadedFormFile();
                Assert.Equal(1, run.detectorDataList[0].deviceChannel);
                Assert.Equal(1, run.usedDetectorList[0].channelIndexIn_Device);
            }

            // Cancelling the new-sequence dialog gives no window, and the fresh folder NewSequence
            // chose stays empty.
            ui.CancelNewSequence = true;
            Assert.Null(NewSequence(ui, main, 1, 1, 5));
            Assert.Empty(Files(ui.Folder));
        });
    }

    [Fact]
    public void OpeningADamagedSequenceGivesTheLoadingError()
    {
        Ui.Run(ui =>
        {
            var main = new MainForm();
            main.Show();
            ui.Folder = Ui.NewFolder();
            // A structure file holding arbitrary text makes Open fail: no window, and the loading
            // error in either language.
            File.WriteAllText(Path.Combine(ui.Folder, "sequence_structure.bin"), "not a sequence");
            SequenceForm form = ui.OpenSequence(main, SequenceForm.enum_OpenOrNew.Open);
            Assert.Null(form);
            Assert.Contains(ui.Messages, m => m == "File loading error" || m == "載入檔案錯誤，檔案無法完整開啟");
        });
    }
}
