/*
 * Drives an FTP session through one request object: the constructor creates it for the given host
 * and can switch it to passive mode, and every later call reuses it by setting Method and
 * CmdParameter before calling GetResponse. Login comes first, transfers and directory changes
 * follow, and Logoff then Close end the session. Each call that gets a reply stores its
 * StatusDescription in mLastResp, so LastResponse returns the reply text of the latest command.
 * Failures are rethrown as a plain Exception carrying the original message plus a bracketed note
 * naming the operation.
 */
using System;
using System.IO;

namespace CyveNix {

    public class FtpClient {

        /// <summary>
        /// Shared by every command; Close sets it to null, so no command may follow Close.
        /// </summary>
        private FtpWebRequest ftpClientReq;
        private string mLastResp;
        private FtpWebResponse mResponse;
        /// <summary>
        /// Bytes requested per Read call in both transfer loops.
        /// </summary>
        private const int SIZETOREAD = 4096;

        public string LastResponse {
            get { return mLastResp; }
        }

        public FtpClient(string pURL, bool pPassive) {

            System.Net.WebRequest.RegisterPrefix("ftp:", new FtpWebRequest());

            try {
                ftpClientReq = (FtpWebRequest)System.Net.WebRequest.Create("ftp://" + pURL);
            } catch (Exception e) {
                throw new Exception(e.Message + " [Could not connect to " + pURL + "]");
            }
            if (pPassive == true) {
                ftpClientReq.SetPassiveMode();
            }

        }

        /// <summary>
        /// Sends USER, then sends PASS only if the server answers 331, and returns true only for a
        /// final 230: 331 then 230 gives true, 331 then 530 gives false, and a direct 230 to USER
        /// also gives false because PASS is skipped.
        /// </summary>
        public bool Login(string pUserID, string pPassword) {
            ftpClientReq.Method = "USER";
            ftpClientReq.CmdParameter = pUserID;
            mResponse = (FtpWebResponse)ftpClientReq.GetResponse();
            mLastResp = mResponse.StatusDescription;
            if (mResponse.Status == 331) {
                ftpClientReq.Method = "PASS";
                ftpClientReq.CmdParameter = pPassword;
                mResponse = (FtpWebResponse)ftpClientReq.GetResponse();
                mLastResp = mResponse.StatusDescription;
            } else {
                return false;
            }

            if (mResponse.Status == 230) {
                return true;
            } else {
                return false;
            }
        }

        public void DownloadFile(string pSrcFile, string pDest) {
            int lSize = 0;
            Stream lReadStream;
            FileStream lFile;
            byte[] lReadFile;

            try {
                lFile = new FileStream(pDest, FileMode.Create, FileAccess.Write);
            } catch (Exception e) {
                throw new Exception(e.Message + "[Unable to open local file " + pDest + " to save]");
            }

            ftpClientReq.Method = "RETR";
            ftpClientReq.CmdParameter = pSrcFile;
            try {
                mResponse = (FtpWebResponse)ftpClientReq.GetResponse();
                mLastResp = mResponse.StatusDescription;
                // The body runs on any 2xx status, such as 226 for a finished transfer.
                if ((mResponse.Status / 100) == 2) {
                    lReadStream = mResponse.GetResponseStream();
                    lReadStream.Position = 0;
                    // Copies until Read returns 0; a 10000-byte file reads 4096, 4096, 1808, then
                    // 0, and the last zero-length Write adds nothing.
                    do {
                        lReadFile = new byte[SIZETOREAD + 1];
                        lSize = lReadStream.Read(lReadFile, 0, SIZETOREAD);
                        lFile.Write(lReadFile, 0, lSize);
                    } while (lSize != 0);
                    lReadStream.Close();
                }
            } catch (Exception e) {
                throw new Exception(e.Message + " [Unable to download the file " + pSrcFile + "]");
            } finally {
                // The local file is closed even when the reply is not 2xx or the download throws.
                lFile.Close();
            }

        }

        public void UploadFile(string pSrcFile, string pDest) {
            int lSize = 0;
            ftpClientReq.Method = "STOR";
            ftpClientReq.CmdParameter = pDest;

            Stream lWriteStream;
            FileStream lFile;
            byte[] lWriteFile;
            try {
                lFile = new FileStream(pSrcFile, FileMode.Open, FileAccess.Read);
            } catch (Exception e) {
                throw new Exception(e.Message + " [Unable to open local file " + pSrcFile + " to upload]");
            }
            try {
                // An empty local file opens no request stream, but the STOR reply is still read
                // below.
                if (lFile.Length > 0) {
                    lWriteStream = ftpClientReq.GetRequestStream();
                    do {
                        lWriteFile = new byte[SIZETOREAD + 1];
                        lSize = lFile.Read(lWriteFile, 0, SIZETOREAD);
                        lWriteStream.Write(lWriteFile, 0, lSize);
                    } while (lSize != 0);
                    lWriteStream.Close();
                }
                // Read only after the data stream is closed, so the reply is the one for the
                // finished upload.
                mResponse = (FtpWebResponse)ftpClientReq.GetResponse();
                mLastResp = mResponse.StatusDescription;
            } catch (Exception e) {
                throw new Exception(e.Message + " [Unable to upload file " + pSrcFile + "]");
            } finally {
                lFile.Close();
            }
        }

        public void ChangeCurrentDirectory(string pDir) {
            ftpClientReq.Method = "CWD";
            ftpClientReq.CmdParameter = pDir;
            try {
                mResponse = (FtpWebResponse)ftpClientReq.GetResponse();
                mLastResp = mResponse.StatusDescription;
            } catch (Exception e) {
                throw new Exception(e.Message + " [Unable to change directory]");
            }
        }

        public bool Logoff() {
            ftpClientReq.Method = "QUIT";
            // Cleared so the previous command's parameter isn't sent with QUIT.
            ftpClientReq.CmdParameter = null;
            try {
                mResponse = (FtpWebResponse)ftpClientReq.GetResponse();
                mLastResp = mResponse.StatusDescription;
            } catch (Exception e) {
                throw new Exception(e.Message + " [Unable to Logoff]");
            }
            return false;
        }

        public bool Close() {
            ftpClientReq = null;
            mResponse = null;
            return false;
        }
    }
}
