/*
 * Runs the scan worker as a separate process and checks what it leaves in its output folder:
 * numbered page_NNNNN.tif files and a scan_result.json with a status and, on failure, an error
 * code. Start builds the command line, going through mono when Mono.Runtime is present, and passes
 * the sheet count in the environment; Finish waits up to a minute and returns the exit code.
 */
using System.Diagnostics;
using Functions.Scanning;
using Xunit;

// The scan worker out/bin/GarnoTor.exe run as a process against the stand-in scanner (NTwain stand-in, whose feeder
// holds NTWAIN_STANDIN_SHEETS pages): started by the desktop's GarnoTorClient, and started plainly.
public class ScanWorkerTests
{
    /// <summary>
    /// The path is resolved two folders up from the test output folder, so the worker must already
    /// be built into bin there.
    /// </summary>
    static readonly string Exe = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "bin", "GarnoTor.exe"));

    static string NewDir() => Path.Combine(Path.GetTempPath(), "scanworker-test-" + Guid.NewGuid().ToString("N"));

    static Process Start(string outDir, int sheets, params string[] args)
    {
        bool mono = Type.GetType("Mono.Runtime") != null;
        var psi = new ProcessStartInfo(mono ? "mono" : Exe,
            (mono ? "\"" + Exe + "\" " : "") + "--out \"" + outDir + "\" " + string.Join(" ", args)) { UseShellExecute = false };
        psi.EnvironmentVariables["MONO_IOMAP"] = "all";
        psi.EnvironmentVariables["NTWAIN_STANDIN_SHEETS"] = sheets.ToString();
        return Process.Start(psi);
    }

    static int Finish(Process p)
    {
        if (!p.WaitForExit(60000)) { p.Kill(); Assert.Fail("worker did not end"); }
        return p.ExitCode;
    }

    [Fact]
    public async Task Client_StartsWorker_HandsPagesOverInOrder()
    {
        string dir = NewDir();
        var handed = new List<string>();
        // Five sheets in the feeder against pagesToScan 3: the assertions below expect exactly
        // pages 1 to 3, handed over in that order.
        Environment.SetEnvironmentVariable("NTWAIN_STANDIN_SHEETS", "5");

        var result = await GarnoTorClient.RunScanWorkerAndMonitorAsync(Exe, dir, "", false, handed.Add, pagesToScan: 3);

        Assert.True(result.Success, result.Error);
        Assert.Equal("COMPLETED", result.status);
        Assert.Equal(Enumerable.Range(1, 3).Select(n => Path.Combine(dir, $"page_{n:00000}.tif")), handed);
        Assert.Equal(3, Directory.GetFiles(dir, "page_*.tif").Length);
    }

    [Fact]
    public void BadArgument_FailsWithInvalidArgument()
    {
        string dir = NewDir();
        // A non-numeric --pages value must end the worker with exit code 2 before any page is
        // written.
        Assert.Equal(2, Finish(Start(dir, 5, "--pages", "three")));
        string json = File.ReadAllText(Path.Combine(dir, "scan_result.json"));
        Assert.Contains("\"status\": \"FAILED\"", json);
        Assert.Contains("\"code\": \"INVALID_ARGUMENT\"", json);
        Assert.Empty(Directory.GetFiles(dir, "page_*.tif"));
    }

    [Fact]
    public void CancelFile_StopsTheScan()
    {
        string dir = NewDir();
        // With --pages -1 and 100 sheets the scan runs long enough to be cancelled midway; the
        // loop waits for the first page so that the cancel request arrives after scanning has
        // begun.
        var p = Start(dir, 100, "--pages", "-1");
        var wait = Stopwatch.StartNew();
        while (!File.Exists(Path.Combine(dir, "page_00001.tif")) && wait.Elapsed.TotalSeconds < 60) Thread.Sleep(50);
        File.WriteAllText(Path.Combine(dir, "cancel.req"), "");
        Assert.Equal(0, Finish(p));
        // At least one page is written before the cancel and fewer than all 100 after it, and a
        // cancelled scan still reports COMPLETED with exit code 0.
        Assert.InRange(Directory.GetFiles(dir, "page_*.tif").Length, 1, 99);
        Assert.Contains("\"status\": \"COMPLETED\"", File.ReadAllText(Path.Combine(dir, "scan_result.json")));
    }
}
