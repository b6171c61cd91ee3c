/*
 * Holds one remote directory entry as produced by either session's ListDirectory.
 */
using System;

namespace MelnoRo.Functions
{
    public sealed class FtpRemoteFile
    {
        public string Name { get; set; }
        public string FullName { get; set; }
        public bool IsDirectory { get; set; }
        public long Length { get; set; }
        public DateTime LastWriteTime { get; set; }
    }
}
