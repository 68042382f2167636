/*
 * Runs UpApp.exe under Mono in a fresh folder and checks the results on disk: files from Temp
 * replace or join those next to the exe, a log is written, and the tool named by the first
 * argument is restarted. Each test builds its folder with NewAppFolder, fills Temp, calls RunUpApp
 * and then inspects the folder.
 */
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Microsoft.CSharp;
using Xunit;

/// <summary>UpApp.exe run under Mono as the utility starts it.</summary>
public class UpAppTests
{
    // A stand-in for the updated tool: it writes the arguments it was started with into its working
    // folder (under Mono its base directory comes from UpApp's backslash path).
    const string RecorderSource = @"
        class Recorder {
            static void Main(string[] args) {
                System.IO.File.WriteAllText(""args.txt"", string.Join("" "", args));
            }
        }";

    static string NewAppFolder()
    {
        // A new GUID per call keeps tests from sharing files.
        string folder = Path.Combine(Path.GetTempPath(), "UpAppTests", Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(folder, "Temp"));
        // UpApp finds Temp and Logs from its own directory, so its copy must sit in this folder.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UpApp.exe"), Path.Combine(folder, "UpApp.exe"));
        return folder;
    }

    static void RunUpApp(string folder, string arguments)
    {
        var start = new ProcessStartInfo("mono", "UpApp.exe " + arguments)
        {
            WorkingDirectory = folder,
            UseShellExecute = false
        };
        // MONO_IOMAP=all lets Mono resolve the backslash paths UpApp builds, such as appPath +
        // "\\Temp".
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        using (var process = Process.Start(start))
        {
            // An exit timeout of 60 seconds fails the test if UpApp hangs.
            Assert.True(process.WaitForExit(60000));
        }
    }

    [Fact]
    public void ReplacesTheFilesFromTempAndRestartsTheAppWithTheSameArguments()
    {
        string folder = NewAppFolder();
        var parameters = new CompilerParameters { GenerateExecutable = true, OutputAssembly = Path.Combine(folder, "Recorder.exe") };
        var compiled = new CSharpCodeProvider().CompileAssemblyFromSource(parameters, RecorderSource);
        Assert.False(compiled.Errors.HasErrors);
        File.WriteAllText(Path.Combine(folder, "settings.txt"), "old");
        File.WriteAllText(Path.Combine(folder, "Temp", "settings.txt"), "new");
        File.WriteAllText(Path.Combine(folder, "Temp", "added.txt"), "added");

        // "start" keeps UpApp silent so no dialog can block the run.
        RunUpApp(folder, "Recorder start");

        Assert.Equal("new", File.ReadAllText(Path.Combine(folder, "settings.txt")));
        Assert.Equal("added", File.ReadAllText(Path.Combine(folder, "added.txt")));
        Assert.Empty(Directory.GetFiles(Path.Combine(folder, "Temp")));
        string log = File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(folder, "Logs"))));
        Assert.Contains("Обновление утилиты Recorder.", log);
        Assert.Contains("Обновление выполнено.", log);

        string recorded = Path.Combine(folder, "args.txt");
        // UpApp starts Recorder without waiting, so this polls up to 100 times at 200 ms, about 20
        // seconds.
        for (int i = 0; i < 100 && !File.Exists(recorded); i++) Thread.Sleep(200);
        // Neither argument has a space, so both pass unquoted.
        Assert.Equal("Recorder start", File.ReadAllText(recorded));
    }

    [Fact]
    public void WithoutArgumentsNothingIsDoneAndNoLogIsWritten()
    {
        string folder = NewAppFolder();
        File.WriteAllText(Path.Combine(folder, "Temp", "added.txt"), "added");

        RunUpApp(folder, "");

        Assert.True(File.Exists(Path.Combine(folder, "Temp", "added.txt")));
        Assert.False(File.Exists(Path.Combine(folder, "added.txt")));
        // Without arguments UpApp returns before creating Logs.
        Assert.False(Directory.Exists(Path.Combine(folder, "Logs")));
    }
}
