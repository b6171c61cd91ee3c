/*
 * Implements the IFtpSession operations over SSH with two clients built from the same connection
 * settings: the ScpClient moves file contents, while the SshClient runs shell commands for
 * existence checks, directory creation, listing and deletion. Open connects whichever client is
 * not yet connected, and Close and Dispose disconnect and release both. Every remote path placed
 * in a command line is wrapped by ShellQuote first.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Renci.SshNet;

namespace MelnoRo.Functions;

public sealed class ScpSession : IFtpSession
{
    private readonly SshClient _ssh;
    private readonly ScpClient _scp;
    private bool _disposed;

    public ScpSession(string host, string user, string password,
        string privateKeyPath = "",
        int port = 22)
    {
        // If building the second client throws, the catch disposes any client already created
        // before rethrowing.
        try
        {
            _ssh = new SshClient(SftpSession.BuildConnectionInfo(host, port, user, password, privateKeyPath));
            _scp = new ScpClient(SftpSession.BuildConnectionInfo(host, port, user, password, privateKeyPath));
        }
        catch
        {
            try { _ssh?.Dispose(); } catch { }
            try { _scp?.Dispose(); } catch { }
            throw;
        }
    }

    private TimeSpan _timeout = TimeSpan.FromSeconds(15);
    public TimeSpan Timeout
    {
        get => _timeout;
        // Only the SCP client's OperationTimeout follows this value, and the 15-second default
        // reaches it only once the setter runs.
        set { _timeout = value; _scp.OperationTimeout = value; }
    }
    public bool IsConnected
    {
        get
        {
            try { return _ssh != null && _scp != null && _ssh.IsConnected && _scp.IsConnected; }
            catch { return false; }
        }
    }

    public void Open()
    {
        if (!_ssh.IsConnected) _ssh.Connect();
        if (!_scp.IsConnected) _scp.Connect();
    }
    public void Close()
    {
        if (_scp != null && _scp.IsConnected) _scp.Disconnect();
        if (_ssh != null && _ssh.IsConnected) _ssh.Disconnect();
    }

    // Escape a path for single-quoted shell use: abc'def -> 'abc'\''def'
    private static string ShellQuote(string value) { return "'" + value.Replace("'", "'\\''") + "'"; }

    /// <summary>
    /// The test outcome is echoed as 1 or 0, so any other output reads as false.
    /// </summary>
    public bool FileExists(string remotePath)
        => _ssh.RunCommand("test -e " + ShellQuote(remotePath) + " && echo 1 || echo 0").Result.Trim() == "1";
    public bool DirectoryExists(string remotePath)
        => _ssh.RunCommand("test -d " + ShellQuote(remotePath) + " && echo 1 || echo 0").Result.Trim() == "1";
    public void CreateDirectory(string remotePath) => _ssh.RunCommand("mkdir -p " + ShellQuote(remotePath));

    public void UploadFile(string localPath, string remotePath, bool binary = true)
        => _scp.Upload(new FileInfo(localPath), remotePath);
    public void DownloadFile(string remotePath, string localPath)
        => _scp.Download(remotePath, new FileInfo(localPath));

    // No native directory listing in SCP: parse `ls -la --time-style=+%s` on the host.
    public IEnumerable<FtpRemoteFile> ListDirectory(string remotePath)
    {
        var lines = _ssh.RunCommand("ls -la --time-style=+%s " + ShellQuote(remotePath)).Result
            .Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
        string prefix = remotePath.TrimEnd('/');
        foreach (string raw in lines)
        {
            string line = raw.TrimEnd('\r');
            if (line.StartsWith("total ")) continue;
            // perms links owner group size epoch name...
            var parts = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            // With --time-style=+%s the time is one epoch token, so field 4 is the size, field 5
            // the epoch seconds and everything from field 6 the name, rejoined with single spaces
            // so runs of spaces in a name collapse.
            if (parts.Length < 7) continue;
            string perms = parts[0];
            string name = string.Join(" ", parts.Skip(6));
            // For symbolic links ls appends " -> target", which is cut so Name holds only the
            // link's own name.
            if (perms.Length > 0 && perms[0] == 'l')
            {
                int arrow = name.IndexOf(" -> ", StringComparison.Ordinal);
                if (arrow >= 0) name = name.Substring(0, arrow);
            }
            if (name == "." || name == "..") continue;
            // An unparsable field leaves size or epoch at zero, giving Length 0 or the Unix epoch
            // in local time.
            long.TryParse(parts[4], out long size);
            double.TryParse(parts[5], NumberStyles.Any, CultureInfo.InvariantCulture, out double epoch);
            yield return new FtpRemoteFile
            {
                Name = name,
                FullName = prefix + "/" + name,
                IsDirectory = perms.Length > 0 && perms[0] == 'd',
                Length = size,
                LastWriteTime = DateTimeOffset.FromUnixTimeSeconds((long)epoch).LocalDateTime
            };
        }
    }

    public void DeleteFile(string remotePath)
    {
        var r = _ssh.RunCommand("rm -f " + ShellQuote(remotePath));
        // rm -f exits zero for a missing file, so only other failures raise the IOException
        // carrying stderr.
        if (r.ExitStatus != 0)
            throw new IOException("SCP delete failed: " + r.Error);
    }

    public void Dispose()
    {
        // Repeat calls return at once; each step swallows exceptions so a failing disconnect does
        // not stop disposal.
        if (_disposed) return;
        _disposed = true;
        try { Close(); } catch { }
        try { _scp?.Dispose(); } catch { }
        try { _ssh?.Dispose(); } catch { }
    }
}
