/*
 * Test harness for the WinForms program. Run executes a test body on a dedicated STA thread with a
 * 100 ms timer whose ticks scan the open forms. Each tick fills in and closes the folder,
 * new-sequence, configurations and message dialogs from the public fields the test set. Because
 * modal dialogs pump messages on that same thread, the timer still fires while a click is blocked
 * inside one. Message texts collect in Messages, and reflection helpers reach private fields, menu
 * items and the sequence grid.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Practice;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Runs the program's windows on their own UI thread and answers its modal dialogs as a user
/// would: the folder dialog with a chosen folder, the new-sequence dialog with chosen numbers,
/// message boxes with a chosen button (their texts are recorded).
/// </summary>
public class Ui
{
    /// <summary>
    /// Path handed to the folder dialog, which is also where NewSequence writes.
    /// </summary>
    public string Folder;
    /// <summary>
    /// Numbers typed into the new-sequence dialog.
    /// </summary>
    public int Samples = 1, Runs = 1, RunTime = 1;
    public bool CancelNewSequence;
    public int ConfiguredPosition, ConfiguredChannel;
    /// <summary>
    /// Button chosen for message boxes that offer more than OK.
    /// </summary>
    public DialogResult MessageAnswer = DialogResult.Yes;
    public readonly List<string> Messages = new List<string>();
    private System.Windows.Forms.Timer answerer;
    /// <summary>
    /// Message boxes already recorded, so a box still visible on later ticks is counted once.
    /// </summary>
    private readonly List<Form> answered = new List<Form>();

    public static void Run(Action<Ui> body)
    {
        Exception failure = null;
        var thread = new Thread(() =>
        {
            var ui = new Ui();
            ui.answerer = new System.Windows.Forms.Timer { Interval = 100 };
            ui.answerer.Tick += (s, e) => ui.Answer();
            ui.answerer.Start();
            // Exceptions, failed asserts included, are caught here so they do not end this thread
            // unseen; they are rethrown on the calling thread after Join.
            try { body(ui); }
            catch (Exception ex) { failure = ex; }
            ui.answerer.Stop();
            // Every form still open is disposed, so the next test starts with none.
            foreach (Form f in AllForms()) f.Dispose();
        });
        // WinForms windows and dialogs need a single-threaded apartment.
        thread.SetApartmentState(ApartmentState.STA);
        thread.Start();
        thread.Join();
        // Wrapping keeps the original exception, with its stack trace, as the inner exception.
        if (failure != null) throw new Exception(failure.Message, failure);
    }

    private static Form[] AllForms()
    {
        var forms = new List<Form>();
        // Copied to an array because answering or disposing forms changes Application.OpenForms
        // while callers iterate.
        foreach (Form f in Application.OpenForms) forms.Add(f);
        return forms.ToArray();
    }

    private void Answer()
    {
        foreach (Form form in AllForms())
        {
            // Only visible forms are answered; any form type not matched below is left alone.
            if (!form.Visible) continue;
            string type = form.GetType().FullName;
            if (type.EndsWith("CommonDialog+DialogForm"))
            {
                // The common-dialog window keeps its dialog in the private field owner. The
                // selected path is written straight into that dialog, and OK closes it.
                object dialog = form.GetType().GetField("owner", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
                if (dialog is FolderBrowserDialog)
                {
                    typeof(FolderBrowserDialog).GetField("selectedPath", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(dialog, Folder);
                    form.DialogResult = DialogResult.OK;
                }
            }
            else if (type.EndsWith("MessageBoxForm"))
            {
                // A message box shown by another thread closes on that thread's next turn: answer it once.
                if (answered.Contains(form)) continue;
                answered.Add(form);
                Messages.Add((string)form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form));
                var buttons = (MessageBoxButtons)form.GetType().GetField("msgbox_buttons", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
                // A box offering only OK gets OK; any other gets MessageAnswer.
                form.DialogResult = buttons == MessageBoxButtons.OK ? DialogResult.OK : MessageAnswer;
            }
            else if (form is SequenceConfigurations_Form configurations)
            {
                configurations.position.Text = ConfiguredPosition.ToString();
                configurations.channel.Text = ConfiguredChannel.ToString();
                configurations.ok.PerformClick();
            }
            else if (form is SetNewSequenceForm newSequence)
            {
                newSequence.samples.Value = Samples;
                newSequence.runs.Value = Runs;
                newSequence.runTime.Value = RunTime;
                (CancelNewSequence ? newSequence.cancel : newSequence.ok).PerformClick();
            }
        }
    }

    /// <summary>Pumps window messages until the condition holds or the time runs out.</summary>
    public static bool PumpUntil(Func<bool> condition, double seconds)
    {
        // Checks once more after the deadline, so the result reflects the state at the end.
        DateTime end = DateTime.Now.AddSeconds(seconds);
        while (DateTime.Now < end)
        {
            Application.DoEvents();
            if (condition()) return true;
            Thread.Sleep(20);
        }
        return condition();
    }

    public static T Field<T>(object owner, string name)
    {
        // Looks up a public or private instance field on the runtime type. A wrong name makes
        // GetField return null and GetValue throw NullReferenceException; a wrong type makes the
        // cast throw.
        return (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).GetValue(owner);
    }

    /// <summary>Chooses a menu item of a window, as a click on it does.</summary>
    public static void Click(object form, string item)
    {
        Field<DevExpress.XtraBars.BarItem>(form, item).PerformClick();
        // DoEvents lets work queued by the click run before the test checks results.
        Application.DoEvents();
    }

    public static string NewFolder()
    {
        // A GUID in N format keeps each folder name unique.
        string folder = Path.Combine(Path.GetTempPath(), "sequence-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        return folder;
    }

    /// <summary>Opens a new or existing sequence in its window, the way the main window's menu does.</summary>
    public SequenceForm OpenSequence(MainForm main, SequenceForm.enum_OpenOrNew openOrNew)
    {
        // Forms open before the click are remembered so that only a newly shown SequenceForm is
        // returned.
        var before = new List<Form>(AllForms());
        Click(main, openOrNew == SequenceForm.enum_OpenOrNew.New ? "barButtonItem_NewSequence" : "barButtonItem_OpenSequence");
        // Returns null when the click leaves no new visible window, as after a cancelled dialog or
        // a loading error.
        foreach (Form f in AllForms()) if (f is SequenceForm s && !before.Contains(s) && s.Visible && !s.IsDisposed) return s;
        return null;
    }

    /// <summary>
    /// The first child of the grid control is the DataGridView the tests edit.
    /// </summary>
    public static DataGridView Grid(SequenceForm form) { return (DataGridView)form.gridControl_Sequence.Controls[0]; }
}
