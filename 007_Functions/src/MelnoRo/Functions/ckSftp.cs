/*
 * Runs file transfers through any IFtpSession. It handles uploads with automatic parent-directory
 * creation and optional name numbering, bulk downloads that feed each file to a ThBatch workset,
 * and single downloads. CheckFtpServer picks the FTP, SFTP or SCP session type, opens it and hands
 * it to the caller. The upload and download methods then use that session and dispose it in their
 * finally blocks, so one opened session serves one transfer call. Failures come back as false with
 * a message in errMsg, tracked through ckConfig.TrackEx, instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DraviVo;
using Functions;
using Functions.Security;

namespace MelnoRo.Functions
{
   public static class ckSftp
    {
        /// <summary>
        /// Parent directories are created first, then the final name is chosen, then the timeout is
        /// applied before any transfer. ftpFileName arrives without an extension and, being ref,
        /// returns as the name actually used.
        /// </summary>
        public static bool UploadFile(IFtpSession mySession, int ftpTimeout, string ftpFileToUploadPath, ref string ftpFileName, string ftpFileExtension, bool ftpSerializeDocumentName, string indexFileStreamPath, ref string errMsg)
        {
            try
            {
                // For "/a/b/doc" the split gives "", "a", "b", "doc". The loop stops before the
                // last part, skips the empty one, and creates "/a" then "/a/b" if missing.
                // Segments are always joined from the root, so "a/b/doc" also creates "/a" and
                // "/a/b".
                if (ftpFileName.IndexOf("/", StringComparison.Ordinal) >= 0)
                {
                    var sftpSplited = ftpFileName.Split('/');
                    var sftpCombinado = "";
                    for (var i = 0; i <= sftpSplited.Length - 2; i++)
                    {
                        if (sftpSplited[i] == "") continue;
                        sftpCombinado += "/" + sftpSplited[i];
                        if (!mySession.FileExists(sftpCombinado)) mySession.CreateDirectory(sftpCombinado);
                    }
                }

                // On a name clash, numbering keeps the upload from replacing the existing file.
                // Without numbering the call fails with a localized message and uploads nothing.
                if (mySession.FileExists(ftpFileName + "." + ftpFileExtension))
                {
                    if (ftpSerializeDocumentName)
                    {
                        var iCounter = 0;
                        // Index 0 means the bare name, already known to exist here, so the loop
                        // runs at least once; suffixes have four digits. Example: with doc.pdf and
                        // doc_0001.pdf taken, iCounter ends at 2 and the name becomes doc_0002.
                        while (mySession.FileExists(ftpFileName + (iCounter == 0 ? "" : "_" + iCounter.ToString("D4")) + "." + ftpFileExtension))
                        {
                            iCounter++;
                        }

                        ftpFileName = ftpFileName + (iCounter == 0 ? "" : "_" + iCounter.ToString("D4"));
                    }
                    else
                    {
                        errMsg = Localizations.ckLocalizations.FTPFileAlreadyExists + " " + ftpFileName + "." + ftpFileExtension;
                        return false;
                    }
                }
                // Clamps the timeout to 10..20 seconds: 5 becomes 10 and 30 becomes 20.
                if (ftpTimeout < 10)
                {
                    ftpTimeout = 10;
                }
                if (ftpTimeout > 20)
                {
                    ftpTimeout = 20;
                }

                mySession.Timeout = TimeSpan.FromSeconds(ftpTimeout);
                // Exceptions from the session land in the catch below, so the index file goes up
                // only if the main upload returned normally.
                mySession.UploadFile(ftpFileToUploadPath, ftpFileName + "." + ftpFileExtension);
                Console.WriteLine(@"Upload of {0} succeeded", ftpFileName + "." + ftpFileExtension);

                if (!string.IsNullOrWhiteSpace(indexFileStreamPath))
                {
                    // The index file shares the final base name, including any number suffix, with
                    // a .TXT extension; a blank path skips it.
                    mySession.UploadFile(indexFileStreamPath, ftpFileName + ".TXT");
                    Console.WriteLine(@"Upload of {0} succeeded", ftpFileName + ".TXT");
                }

                return true;
            }
            catch (Exception ex)
            {
                // Any failure, including creating directories, is tracked and reported through
                // errMsg rather than rethrown.
                ckConfig.TrackEx(ex, 1);
                errMsg = ex.Message;
                return false;
            }
            finally
            {
                // Runs on success as well, so the caller cannot reuse the session after this call;
                // a dispose error is tracked, not rethrown.
                try { mySession?.Dispose(); } catch (Exception ex2) { ckConfig.TrackEx(ex2, 4); }
            }
        }

        /// <summary>
        /// Same upload, with the error message discarded.
        /// </summary>
        public static bool UploadFile(IFtpSession mySession, int ftpTimeout, string ftpFileToUploadPath, ref string ftpFileName, string ftpFileExtension, bool ftpSerializeDocumentName, string indexFileStreamPath)
        {
            var errMsg = "";
            return UploadFile(mySession, ftpTimeout, ftpFileToUploadPath, ref ftpFileName, ftpFileExtension, ftpSerializeDocumentName, indexFileStreamPath, ref errMsg);

        }

        /// <summary>
        /// Passes an empty index path, so no .TXT index is uploaded.
        /// </summary>
        public static bool UploadFile(IFtpSession mySession, int ftpTimeout, string ftpFileToUploadPath, ref string ftpFileName, string ftpFileExtension, bool ftpSerializeDocumentName)
        {
            var errMsg = "";
            return UploadFile(mySession, ftpTimeout, ftpFileToUploadPath, ref ftpFileName, ftpFileExtension, ftpSerializeDocumentName, "", ref errMsg);

        }
        
        /// <summary>
        /// Processes up to iDownloadFilesLimit matching files from one remote folder. Each file is
        /// downloaded into the Temp folder under the root path and handed to the batch when one is
        /// supplied. It is then optionally validated and published, deleted locally, and removed
        /// from the server when asked. The method returns false at the first failing step.
        /// </summary>
        public static bool DownloadFiles(IFtpSession mySession, int ftpTimeout, string ftpSourcePath, List<string> ftpExtensionList, int iDownloadFilesLimit, bool removeFileAfterSuccessDownload, ref ThBatch oThBatchAddIn, bool bValidateAndPublish, ref string capturedFileName, ref string errMsg)
        {
            try
            {
                var sourceFileName = ckConfig.RootPathGet() + "TempFTPImport-" + Guid.NewGuid();
                var iCounter = 0;
                // ToList fetches the whole listing before any transfer, so remote deletes inside
                // the loop cannot disturb the enumeration.
                foreach (var item in mySession.ListDirectory(ftpSourcePath).ToList())
                {
                    if (item.IsDirectory) continue;
                    // Extensions are compared in upper case with the leading dot, so list entries
                    // must look like ".PDF"; List.Contains is case-sensitive.
                    var extension = Path.GetExtension(item.FullName).ToUpperInvariant();
                    if (!ftpExtensionList.Contains(extension)) continue;
                    var tempFolder = ckConfig.RootPathGet() + "Temp\\";
                    // Only the last path part of the server's name is kept. The check below also
                    // skips any entry that would still resolve outside Temp, such as "..".
                    var localName = Path.GetFileName(item.Name);
                    sourceFileName = tempFolder + localName;
                    if (string.IsNullOrEmpty(localName) || !IsInsideFolder(tempFolder, sourceFileName)) continue;
                    // Set before the download, so after a failure it names the remote file being
                    // handled; on success it holds the last file processed.
                    capturedFileName = item.FullName;
                    if (File.Exists(sourceFileName))
                    {
                        // A local file of the same name is left alone; the new copy gets "_" plus
                        // a GUID before its extension, so scan.pdf becomes scan_, then the GUID,
                        // then .pdf.
                        sourceFileName = tempFolder + Path.GetFileNameWithoutExtension(localName) + "_" + Guid.NewGuid() + Path.GetExtension(localName);
                        if (!IsInsideFolder(tempFolder, sourceFileName)) continue;
                    }
                    mySession.DownloadFile(item.FullName, sourceFileName);
                    //send to add-in if the parameter is not null
                    if (oThBatchAddIn != null)
                    {
                        // With validate-and-publish on, an add failure goes to WorksetProcessError
                        // and its result is not checked, so processing continues. Otherwise the
                        // method returns false at once.
                        if (!oThBatchAddIn.AddFile(sourceFileName, ref errMsg))
                        {
                            if (bValidateAndPublish)
                            {
                                DraviVo.ThImgOps.ThGdip.oUserCredential.WorksetProcessError(errMsg, oThBatchAddIn, "File", sourceFileName,
                                    false, true, ref errMsg);
                            }
                            else
                                return false;
                        }

                        if (bValidateAndPublish)
                        {
                            if (!oThBatchAddIn.BatchValidateAndPublish(ref errMsg))
                            {
                                // If WorksetProcessError also reports failure, the error message
                                // names the file, the batch is deleted and the method stops.
                                if (!DraviVo.ThImgOps.ThGdip.oUserCredential.WorksetProcessError(errMsg, oThBatchAddIn, "File",
                                    sourceFileName,
                                    false, true, ref errMsg))
                                {
                                    errMsg = "Ftp.ProcError FTPFile: " + Path.GetFileNameWithoutExtension(sourceFileName) + " Err: " + errMsg;
                                    oThBatchAddIn.BatchDelete(true, ref errMsg);
                                    return false;
                                }
                            }
                            // Each published file closes its batch: the workset name is kept, the
                            // old batch is deleted, and a fresh batch is started under JobsTemp
                            // with a new GUID. Because oThBatchAddIn is ref, the caller ends up
                            // holding the new batch.
                            var sWorsksetName = oThBatchAddIn.WorksetName;
                            oThBatchAddIn.BatchDelete(true, ref errMsg);
                            //Create new batch
                            oThBatchAddIn = new ThBatch { bPreventSaving = true };
                            // If the new batch cannot start, the method returns false and the
                            // caller's reference points at the unstarted batch.
                            if (!oThBatchAddIn.BatchStartup(sWorsksetName, "JobsTemp", Guid.NewGuid().ToString(), ref errMsg))
                            {
                                errMsg = "Ftp.ProcError FTPFile: " + Path.GetFileNameWithoutExtension(sourceFileName) + " Err: " + errMsg;
                                return false;
                            }

                            oThBatchAddIn.BatchState = "CAPTURING";
                        }

                        // Saves the batch, then removes the local temp copy now that the file is
                        // in the batch.
                        oThBatchAddIn.BatchSave(false);
                        File.Delete(sourceFileName);
                    }
                    else
                    {
                        // Without a batch, the downloaded copy is simply removed again.
                        ckConfig.TryDeleteFile(sourceFileName);
                    }
                    //Delete FTP file
                    if (removeFileAfterSuccessDownload)
                    {
                        // The remote file is deleted only after local handling succeeded. A
                        // failure appends the message, with line breaks removed, and stops the
                        // loop.
                        try
                        {
                            mySession.DeleteFile(item.FullName);
                        }
                        catch (Exception ftpEx)
                        {
                            errMsg = errMsg + ftpEx.Message.Replace("\r\n", "");
                            return false;
                        }

                    }

                    // Counts handled files, so a limit of 3 returns after the third. A limit of
                    // zero or less still lets one file through, since the check follows the
                    // increment.
                    iCounter++;
                    if (iCounter >= iDownloadFilesLimit)
                        return true;
                }

                return true;
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1);
                errMsg = "ckSftp.DownloadFiles: " + ex.Message;
                return false;
            }
            finally
            {
                // As in UploadFile, the session is disposed here whatever the outcome.
                try { mySession?.Dispose(); } catch (Exception ex2) { ckConfig.TrackEx(ex2, 4); }
            }
        }

        /// <summary>
        /// True only for paths strictly below folder. Both paths are made absolute first, so ".."
        /// segments are resolved. The trailing separator stops "C:\Temp2\x" from matching
        /// "C:\Temp", the comparison ignores case, and the length check rejects the folder itself.
        /// </summary>
        private static bool IsInsideFolder(string folder, string path)
        {
            var baseFull = Path.GetFullPath(folder);
            if (!baseFull.EndsWith(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal))
                baseFull += Path.DirectorySeparatorChar;
            var full = Path.GetFullPath(path);
            return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) && full.Length > baseFull.Length;
        }

        /// <summary>
        /// Same bulk download, with the captured name and error message discarded.
        /// </summary>
        public static bool DownloadFiles(IFtpSession mySession, int ftpTimeout, string ftpSourcePath, List<string> ftpExtensionList, int iDownloadFilesLimit, bool removeFileAfterSuccessDownload, ref ThBatch oThBatchAddIn, bool bValidateAndPublish)
        {
            var capturedFileName = "";
            var errMsg = "";
            return DownloadFiles(mySession, ftpTimeout, ftpSourcePath, ftpExtensionList, iDownloadFilesLimit, removeFileAfterSuccessDownload, ref oThBatchAddIn, bValidateAndPublish, ref capturedFileName, ref errMsg);
        }

        /// <summary>
        /// Also turns validate-and-publish off.
        /// </summary>
        public static bool DownloadFiles(IFtpSession mySession, int ftpTimeout, string ftpSourcePath, List<string> ftpExtensionList, int iDownloadFilesLimit, bool removeFileAfterSuccessDownload, ref ThBatch oThBatchAddIn)
        {
            var capturedFileName = "";
            var errMsg = "";
            return DownloadFiles(mySession, ftpTimeout, ftpSourcePath, ftpExtensionList, iDownloadFilesLimit, removeFileAfterSuccessDownload, ref oThBatchAddIn, false, ref capturedFileName, ref errMsg);
        }

        /// <summary>
        /// Downloads one remote file to a fixed local path. With a batch, the file is added through
        /// AddFileSimple and the local copy deleted; without one, it stays at the destination. The
        /// remote delete runs only after that step succeeded.
        /// </summary>
        public static bool DownloadFile(IFtpSession mySession, int ftpTimeout, string ftpSourcePath, string ftpDestinationPath, bool removeFileAfterSuccessDownload, ref ThBatch oThBatchAddIn, ref string CapturedFileName, ref string errMsg)
        {
            try
            {
                mySession.DownloadFile(ftpSourcePath, ftpDestinationPath);
                //send to wf workset if the parameter is not null
                if (oThBatchAddIn != null)
                {
                    // An add failure returns false before the server copy is deleted.
                    if (!oThBatchAddIn.AddFileSimple(ftpDestinationPath, ref errMsg))
                        return false;
                    File.Delete(ftpDestinationPath);
                }
                if (removeFileAfterSuccessDownload)
                {
                    //Delete FTP file
                    try
                    {
                        mySession.DeleteFile(ftpSourcePath);
                    }
                    catch (Exception ftpEx)
                    {
                        errMsg = errMsg + ftpEx.Message.Replace("\r\n", "");
                        return false;
                    }

                }

                return true;
            }
            catch (Exception ex)
            {
                ckConfig.TrackEx(ex, 1);
                errMsg = "ckSftp.DownloadFile: " + ex.Message;
                return false;
            }
            finally
            {
                try { mySession?.Dispose(); } catch (Exception ex2) { ckConfig.TrackEx(ex2, 4); }
            }
        }
        public static bool DownloadFile(IFtpSession mySession, int ftpTimeout, string ftpSourcePath, string ftpDestinationPath, bool removeFileAfterSuccessDownload, ref ThBatch oThBatchAddIn)
        {
            var capturedFileName = "";
            var errMsg = "";
            return DownloadFile(mySession, ftpTimeout, ftpSourcePath, ftpDestinationPath, removeFileAfterSuccessDownload, ref oThBatchAddIn, ref capturedFileName, ref errMsg);
        }
        /// <summary>
        /// Loads connection settings from the named security file through SecFileSftp and lets it
        /// open the session; mySession stays null when the file cannot be loaded.
        /// </summary>
        public static bool CheckFtpServer(string secFileName, out IFtpSession mySession, ref string errMsg)
        {
            mySession = null;
            var sec = new SecFileSftp();
            if (!sec.getObject(secFileName, true))
            {
                errMsg = "SecFile invalid: " + secFileName;
                return false;
            }

            if (!sec.OpenSession(out mySession, ref errMsg))
                return false;

            return true;
        }
        /// <summary>
        /// Builds the session named by sFTPServerType, matched exactly as "FTP", "SFTP" or "SCP",
        /// and connects it. The SSL flag applies only to FTP. ftpCertificate goes to the SFTP and
        /// SCP sessions, and SftpSession treats it as a private key path. FTP and SFTP use their
        /// constructors' default ports, 21 and 22.
        /// </summary>
        public static bool CheckFtpServer(string sFTPServerType, string sFTPServerName, string ftpUserName, string ftpPassword, bool ftpEnableSsl, ref string ftpCertificate, out IFtpSession mySession, ref string errMsg)
        {
            mySession = null;
            try
            {
                switch (sFTPServerType)
                {
                    case "FTP":
                        mySession = new FluentFtpSession(sFTPServerName, ftpUserName, ftpPassword, ftpEnableSsl);
                        break;
                    case "SFTP":
                        mySession = new SftpSession(sFTPServerName, ftpUserName, ftpPassword, ftpCertificate ?? "");
                        break;
                    case "SCP":
                        mySession = new ScpSession(sFTPServerName, ftpUserName, ftpPassword, ftpCertificate ?? "");
                        break;
                    default:
                        errMsg = "Unexpected Server Protocol (FTP/SFTP/SCP)";
                        return false;
                }
                // On success the caller owns the open session; the transfer helpers above dispose
                // it when they finish.
                mySession.Open();
                return true;
            }
            catch (Exception ex)
            {
                // On failure the partly built session is released and the out value reset to null,
                // so a false result always comes with no session.
                try { mySession?.Dispose(); } catch { }
                mySession = null;
                ckConfig.TrackEx(ex, 1);
                // Interpolating the inner exception uses its ToString, so the message also carries
                // its type and stack trace.
                if (ex.InnerException == null)
                    errMsg = "ckSftp.CheckFtpServer: " + ex.Message;
                else
                    errMsg = $"ckSftp.CheckFtpServer: {ex.Message} ErrInner: {ex.InnerException}";
                return false;
            }
        }

        /// <summary>
        /// Same check, with the error message discarded.
        /// </summary>
        public static bool CheckFtpServer(string sFTPServerType, string sFTPServerName, string ftpUserName, string ftpPassword, bool ftpEnableSsl, ref string ftpCertificate, out IFtpSession mySession)
        {
            var errMsg = "";
            return CheckFtpServer(sFTPServerType, sFTPServerName, ftpUserName, ftpPassword, ftpEnableSsl,
                ref ftpCertificate, out mySession, ref errMsg);
        }


    }
}
