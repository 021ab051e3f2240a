/*
 * Runs Profile.exe under mono as a child process, feeds answers to its prompts on standard input,
 * and checks the exit code, output and error stream. Complete input prints the profile back, while
 * a non-numeric age stops the program with a FormatException.
 */
using System.Diagnostics;
using System.IO;
using Xunit;

public class ProfileTests
{
    // Runs the program as its users do (mono Profile.exe), typing the lines on standard input.
    private static (int exit, string output, string error) Run(string input)
    {
        string exe = Path.Combine(Path.GetDirectoryName(typeof(ProfileTests).Assembly.Location), "Profile.exe");
        var info = new ProcessStartInfo("mono", "\"" + exe + "\"")
        {
            UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true
        };
        using (var p = Process.Start(info))
        {
            p.StandardInput.Write(input);
            // Closing input gives the program end of file after the typed lines.
            p.StandardInput.Close();
            string output = p.StandardOutput.ReadToEnd();
            string error = p.StandardError.ReadToEnd();
            p.WaitForExit();
            return (p.ExitCode, output, error);
        }
    }

    [Fact]
    public void PrintsTheProfileAsEntered()
    {
        var run = Run("Anna\n25\nreading, climbing\n165\n55\n\n");
        Assert.Equal(0, run.exit);
        // Carriage returns are dropped so the check holds for either line ending.
        Assert.Contains("This is your girlfriend's info\nName:Anna\nAge:25\nHobbies:reading, climbing\nHeight:165\nWeight:55", run.output.Replace("\r", ""));
    }

    [Fact]
    public void ALetterForTheAgeEndsWithAFormatException()
    {
        var run = Run("Anna\nx\n");
        Assert.NotEqual(0, run.exit);
        Assert.Contains("System.FormatException", run.error);
        // The program stops before asking the next question.
        Assert.DoesNotContain("input your gf's hobbies", run.output);
    }
}
