/*
 * Declares remote file transfer, file inspection and command operations, each reporting its
 * outcome as a returned status string.
 */
using System;

namespace BeldeLix.Console.Comm.Client
{
    public interface ISadFsq
    {
        String putFile(String pstrRemoteFile, String pstrContent, String pstrEncoding);

        String copyFile(String pstrLocalFile, String pstrRemoteFile);

        String moveFile(String pstrLocalFile, String pstrRemoteFile);

        String getFile(String pstrRemoteFile, String pstrLocalFile);

        String getFile(String pstrRemoteFile, out Byte[] pbyteBuffer);

        String delFile(String pstrRemoteFile);

        String isFileExist(String pstrRemoteFile);

        String getFileSize(String pstrRemoteFile, out int pnSize);

        /// <summary>
        /// Besides the status, hands back the command's standard output and standard error
        /// separately.
        /// </summary>
        String runCmd(String pstrCommand, out String pstrStdOut, out String pstrStdErr);

        String readFile(String pstrRemoteFile, out String pstrFileContent, String pstrEncoding);
    }
}
