/*
 * Wraps an SSH.NET SftpClient behind IFtpSession, so the transfer helpers use SFTP the same way as
 * the FTP session. The constructor builds connection details with key and/or password
 * authentication but does not connect. Open connects, the path operations call the client
 * directly, and Dispose disconnects and releases it. The timeout lives in one field and is copied
 * to the client's OperationTimeout, which bounds each SFTP request. File transfers go through
 * local FileStreams that the methods open and close themselves.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Renci.SshNet;
using Renci.SshNet.Sftp;

namespace MelnoRo.Functions
{
    public sealed class SftpSession : IFtpSession
    {
        private readonly SftpClient _client;
        private bool _disposed;
        private TimeSpan _timeout = TimeSpan.FromSeconds(15);

        public SftpSession(string host, string user, string password, string privateKeyPath = "", int port = 22)
        {
            try
            {
                _client = new SftpClient(BuildConnectionInfo(host, port, user, password, privateKeyPath));
                // Every request uses the 15 second default until Timeout is set.
                _client.OperationTimeout = _timeout;
            }
            catch
            {
                // Releases a partly built client before rethrowing the original exception.
                try { _client?.Dispose(); } catch { }
                throw;
            }
        }

        /// <summary>
        /// Builds the authentication list in order. The private key comes first, added only when
        /// the path is non-empty and the file exists locally. The password follows when it is not
        /// empty. Example: a missing key file with password "x" yields password authentication
        /// only.
        /// </summary>
        internal static ConnectionInfo BuildConnectionInfo(string host, int port, string user, string password, string privateKeyPath)
        {
            var methods = new List<AuthenticationMethod>();
            if (!string.IsNullOrEmpty(privateKeyPath) && File.Exists(privateKeyPath))
                methods.Add(new PrivateKeyAuthenticationMethod(user, new PrivateKeyFile(privateKeyPath)));
            if (!string.IsNullOrEmpty(password))
                methods.Add(new PasswordAuthenticationMethod(user, password));
            // With neither key nor password, a single password method with an empty string is
            // added, so ConnectionInfo always receives at least one method.
            if (methods.Count == 0)
                methods.Add(new PasswordAuthenticationMethod(user, password ?? ""));
            return new ConnectionInfo(host, port, user, methods.ToArray());
        }

        public TimeSpan Timeout
        {
            get { return _timeout; }
            set
            {
                _timeout = value;
                // Applied unchanged, without the one-second floor that the FTP session uses.
                _client.OperationTimeout = value;
            }
        }

        public bool IsConnected
        {
            get
            {
                try { return _client != null && _client.IsConnected; }
                catch { return false; }
            }
        }

        public void Open()
        {
            // Connects only when needed, so repeated Open calls are harmless.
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
            return _client.Exists(remotePath);
        }

        public bool DirectoryExists(string remotePath)
        {
            // Same check as FileExists: Exists is true for a file or a directory at this path.
            return _client.Exists(remotePath);
        }

        public void CreateDirectory(string remotePath)
        {
            // Checks first, so an existing directory is not an error.
            if (!_client.Exists(remotePath))
                _client.CreateDirectory(remotePath);
        }

        public void UploadFile(string localPath, string remotePath, bool binary = true)
        {
            using (var fs = File.OpenRead(localPath))
            {
                // true lets SSH.NET overwrite an existing remote file; the local stream is closed
                // whether the upload ends or throws.
                _client.UploadFile(fs, remotePath, true);
            }
        }

        public void DownloadFile(string remotePath, string localPath)
        {
            // File.Create truncates an existing local file before the transfer starts.
            using (var fs = File.Create(localPath))
            {
                _client.DownloadFile(remotePath, fs);
            }
        }

        public IEnumerable<FtpRemoteFile> ListDirectory(string remotePath)
        {
            foreach (ISftpFile item in _client.ListDirectory(remotePath))
            {
                // SSH.NET listings include the current and parent directory entries; they are
                // dropped so callers see only real children.
                if (item.Name == "." || item.Name == "..")
                    continue;

                yield return new FtpRemoteFile
                {
                    Name = item.Name,
                    FullName = item.FullName,
                    IsDirectory = item.IsDirectory,
                    Length = item.Length,
                    LastWriteTime = item.LastWriteTime
                };
            }
        }

        public void DeleteFile(string remotePath)
        {
            _client.DeleteFile(remotePath);
        }

        public void Dispose()
        {
            // Second and later calls do nothing; errors from disconnecting or disposing are
            // swallowed.
            if (_disposed) return;
            _disposed = true;
            try { Close(); } catch { }
            try { _client?.Dispose(); } catch { }
        }
    }
}
