/*
 * Wraps a FluentFTP client behind IFtpSession, so the transfer helpers can drive plain or
 * explicit-TLS FTP the same way as SFTP. The constructor builds and configures the client without
 * connecting. Open connects, the file and directory calls go straight to the client, and Dispose
 * disconnects and releases it. Timeout is kept in one field and copied into all four connect and
 * read timeouts of the client whenever it changes, so the value set before Open governs the
 * connection. Upload and download turn a Failed status into an IOException.
 */
using System;
using System.Collections.Generic;
using System.IO;
using FluentFTP;

namespace MelnoRo.Functions
{
    public sealed class FluentFtpSession : IFtpSession
    {
        /// <summary>
        /// Created once in the constructor; the session never replaces it.
        /// </summary>
        private readonly FtpClient _client;
        /// <summary>
        /// Set by the first Dispose so that later calls return at once.
        /// </summary>
        private bool _disposed;
        private TimeSpan _timeout = TimeSpan.FromSeconds(15);

        public FluentFtpSession(string host, string user, string password, bool useSsl, int port = 21)
        {
            try
            {
                _client = new FtpClient(host, user, password, port);
                // Explicit mode connects on the normal control port and then upgrades to TLS;
                // false leaves the connection unencrypted.
                _client.Config.EncryptionMode = useSsl ? FtpEncryptionMode.Explicit : FtpEncryptionMode.None;
                _client.Config.ValidateAnyCertificate = false;
                // Passive mode: the client opens the data connection to a port that the server
                // announces.
                _client.Config.DataConnectionType = FtpDataConnectionType.PASV;
                ApplyTimeout();
            }
            catch
            {
                // Releases a client that was created but failed during configuration, then
                // rethrows the original exception.
                try { _client?.Dispose(); } catch { }
                throw;
            }
        }

        public TimeSpan Timeout
        {
            get { return _timeout; }
            set
            {
                _timeout = value;
                ApplyTimeout();
            }
        }

        // Aplica timeout (ms) em controle e dados.
        private void ApplyTimeout()
        {
            // Sets a floor of one second: a Timeout of 500 ms becomes 1000, and the 15 s default
            // becomes 15000.
            int ms = (int)Math.Max(1000, _timeout.TotalMilliseconds);
            _client.Config.ConnectTimeout = ms;
            _client.Config.ReadTimeout = ms;
            _client.Config.DataConnectionConnectTimeout = ms;
            _client.Config.DataConnectionReadTimeout = ms;
        }

        public bool IsConnected
        {
            get
            {
                // Errors raised while reading the client's state are reported as not connected.
                try { return _client != null && _client.IsConnected; }
                catch { return false; }
            }
        }

        public void Open()
        {
            // Connects only when not already connected, so calling Open twice is harmless.
            if (!_client.IsConnected)
                _client.Connect();
        }

        public void Close()
        {
            if (_client != null && _client.IsConnected)
                _client.Disconnect();
        }

        public bool FileExists(string remotePath)
        {
            return _client.FileExists(remotePath);
        }

        public bool DirectoryExists(string remotePath)
        {
            return _client.DirectoryExists(remotePath);
        }

        public void CreateDirectory(string remotePath)
        {
            _client.CreateDirectory(remotePath);
        }

        public void UploadFile(string localPath, string remotePath, bool binary = true)
        {
            // Existing remote files are overwritten, and the trailing true lets FluentFTP create
            // missing remote directories. Only Failed throws, so any other status counts as
            // success here.
            var status = _client.UploadFile(localPath, remotePath, FtpRemoteExists.Overwrite, true);
            if (status == FtpStatus.Failed)
                throw new IOException("FTP upload failed: " + localPath + " -> " + remotePath);
        }

        public void DownloadFile(string remotePath, string localPath)
        {
            // FluentFTP takes the local path first; an existing local file is overwritten.
            var status = _client.DownloadFile(localPath, remotePath, FtpLocalExists.Overwrite);
            if (status == FtpStatus.Failed)
                throw new IOException("FTP download failed: " + remotePath + " -> " + localPath);
        }

        public IEnumerable<FtpRemoteFile> ListDirectory(string remotePath)
        {
            // Iterator method: GetListing runs only when the caller starts enumerating.
            // Directories are recognised from the item type.
            var items = _client.GetListing(remotePath);
            foreach (var item in items)
            {
                yield return new FtpRemoteFile
                {
                    Name = item.Name,
                    FullName = item.FullName,
                    IsDirectory = item.Type == FtpObjectType.Directory,
                    Length = item.Size,
                    LastWriteTime = item.Modified
                };
            }
        }

        public void DeleteFile(string remotePath)
        {
            _client.DeleteFile(remotePath);
        }


        public void Dispose()
        {
            // Repeat calls do nothing. Close and client disposal each swallow their own errors, so
            // Dispose does not throw.
            if (_disposed) return;
            _disposed = true;
            try { Close(); } catch { }
            try { _client?.Dispose(); } catch { }
        }
    }
}
