/*
 * Checks the main window with no A/D card present. It checks the window title and picture and that
 * it finds no devices. It checks that the About commands of the main and sequence windows pass
 * their page to the desktop's opener. It checks that the language choice changes captions and
 * keeps the previous language when given a value not in the list.
 */
using System;
using System.IO;
using System.Linq;
using Practice;
using Xunit;

/// <summary>The main window: start, language, and the way to the sequence window.</summary>
public class MainWindowTests
{
    public MainWindowTests() { Environment.SetEnvironmentVariable("MP9401_SIGNAL", null); }

    [Fact]
    public void StartsWithItsPictureAndNoCardFound()
    {
        Ui.Run(ui =>
        {
            var main = new MainForm();
            main.Show();
            Assert.StartsWith("OBVENOR", main.Text);
            Assert.NotNull(main.BackgroundImage);
            Assert.Equal(0, main.deviceList.Count);
            Assert.False(main.deviceList.IsAllDeviceValid());
        });
    }

    [Fact]
    public void SupportAndAboutHandTheirPageToTheDesktopsOpener()
    {
        // A fake xdg-open script placed first on PATH appends its arguments to the record file
        // instead of opening anything.
        string bin = Ui.NewFolder(), record = Path.Combine(bin, "opened"), path = Environment.GetEnvironmentVariable("PATH");
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh\necho \"$@\" >> '" + record + "'\n");
        System.Diagnostics.Process.Start("chmod", "+x " + Path.Combine(bin, "xdg-open")).WaitForExit();
        Environment.SetEnvironmentVariable("PATH", bin + ":" + path);
        try
        {
            Ui.Run(ui =>
            {
                var main = new MainForm();
                main.Show();
                Ui.Click(main, "barButtonItem_AboutPractice");
                ui.Folder = Ui.NewFolder();
                Ui.Click(ui.OpenSequence(main, SequenceForm.enum_OpenOrNew.New), "AboutPractice");
                // The record needs two lines: one from the main window's item and one from the
                // sequence window's.
                Assert.True(Ui.PumpUntil(() => File.Exists(record) && File.ReadAllLines(record).Length == 2, 10));
            });
            Assert.Equal(new[] { "Images/Practice.htm", "Images/Practice.htm" }, File.ReadAllLines(record));
        }
        finally
        {
            // PATH is restored even when an assertion fails, since it is shared by the whole
            // process.
            Environment.SetEnvironmentVariable("PATH", path);
        }
    }

    [Fact]
    public void LanguageSwitchesCaptionsAndRefusesAValueNotInTheList()
    {
        Ui.Run(ui =>
        {
            var main = new MainForm();
            main.Show();
            var language = Ui.Field<DevExpress.XtraBars.BarEditItem>(main, "barEditItem_Language");
            var file = Ui.Field<DevExpress.XtraBars.BarSubItem>(main, "barSubItem_File");
            language.EditValue = MainForm.enum_Language.English;
            Assert.Equal("File", file.Caption);
            Assert.EndsWith("Chromatography Data System: Practice 1.3", main.Text);
            language.EditValue = MainForm.enum_Language.Chinese_Traditional;
            Assert.Equal("檔案", file.Caption);
            // A value that is not an enum_Language shows one message. It leaves both the form's
            // language and the editor's value at the last valid choice.
            language.EditValue = "Klingon";
            Ui.PumpUntil(() => ui.Messages.Count > 0, 5);
            Assert.Equal("無效數值", ui.Messages.Single());
            Assert.Equal(MainForm.enum_Language.Chinese_Traditional, main.language);
            Assert.Equal(MainForm.enum_Language.Chinese_Traditional, language.EditValue);
        });
    }
}
