/*
 * Runs the built ConsoleApp.exe under mono with piped input and output and checks its console
 * behaviour end to end. Start appends each output line to a shared buffer from the event thread,
 * and WaitFor polls that buffer under the same lock.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

public class ConsoleAppTests
{
    readonly StringBuilder output = new StringBuilder();

    /// <summary>Starts the built program under Mono as a user does, collecting what it prints.</summary>
    Process Start()
    {
        var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConsoleApp.exe") + "\"")
        {
            UseShellExecute = false,
            RedirectStandardInput = true,
            RedirectStandardOutput = true
        };
        Process program = Process.Start(start);
        // e.Data is null when the stream closes, and AppendLine then adds only a line break.
        program.OutputDataReceived += (sender, e) => { lock (output) output.AppendLine(e.Data); };
        program.BeginOutputReadLine();
        return program;
    }

    /// <summary>Waits up to 20 s for the output to match; returns the match.</summary>
    Match WaitFor(string pattern)
    {
        // 200 tries of 100 ms give the 20 s limit; the whole buffer is searched each time, so text
        // printed before the call can match.
        for (int tries = 0; tries < 200; tries++)
        {
            Match match;
            lock (output) match = Regex.Match(output.ToString(), pattern);
            if (match.Success) return match;
            Thread.Sleep(100);
        }
        lock (output) throw new Exception("No '" + pattern + "' in:\n" + output);
    }

    [Fact]
    public void RunsTheSevenTasksShowsTheirCountersAndExitsOnMinusNine()
    {
        Process program = Start();

        foreach (int id in Enumerable.Range(1, 7))
            WaitFor(@" TaskID: " + id + @", Timestamp: .+, Object pointer: x[0-9A-F]+, Pooled Thread ID: \d+");
        program.StandardInput.WriteLine();
        // The empty line asks for help; the pattern needs seven counter lines with nonzero counts,
        // and group 1 keeps one capture per repetition.
        Match help = WaitFor(@"Tasks execution counter:\n(?: \.TaskID (\d) executed ([1-9]\d*) times\n){7}");
        // TaskIDs 1 to 7, in order, join to "1234567".
        Assert.Equal("1234567", string.Concat(help.Groups[1].Captures.Cast<Capture>().Select(c => c.Value)));
        program.StandardInput.WriteLine("-9");

        Assert.True(program.WaitForExit(10000));
        Assert.Equal(0, program.ExitCode);
    }

    [Fact]
    public void EightStartsAWatchdogThatMinusNineEnds()
    {
        Process program = Start();

        program.StandardInput.WriteLine("8");
        program.StandardInput.WriteLine();
        // The watchdog's id is read back from the output and checked under /proc while the program
        // still runs.
        int watchdog = int.Parse(WaitFor(@"Watchdog Process ID: (\d+)").Groups[1].Value);
        Assert.True(Directory.Exists("/proc/" + watchdog));
        program.StandardInput.WriteLine("-9");

        Assert.True(program.WaitForExit(10000));
        // The watchdog may briefly outlive the program, so its /proc entry gets up to 50 × 100 ms
        // to disappear.
        for (int tries = 0; tries < 50 && Directory.Exists("/proc/" + watchdog); tries++)
            Thread.Sleep(100);
        Assert.False(Directory.Exists("/proc/" + watchdog));
    }
}
