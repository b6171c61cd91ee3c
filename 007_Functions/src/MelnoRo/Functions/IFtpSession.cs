using System;
using System.Collections.Generic;

namespace MelnoRo.Functions
{
    /// <summary>
    /// One open connection to a file server (FTP/FTPS, SFTP or SCP), as ckSftp drives it. Paths are remote
    /// paths with "/" separators; Open connects, Close disconnects, Dispose closes and frees the client.
    /// </summary>
    public interface IFtpSession : IDisposable
    {
        TimeSpan Timeout { get; set; }
        bool IsConnected { get; }
        void Open();
        void Close();
        bool FileExists(string remotePath);
        bool DirectoryExists(string remotePath);
        void CreateDirectory(string remotePath);
        void UploadFile(string localPath, string remotePath, bool binary = true);
        void DownloadFile(string remotePath, string localPath);
        IEnumerable<FtpRemoteFile> ListDirectory(string remotePath);
        void DeleteFile(string remotePath);
    }
}
