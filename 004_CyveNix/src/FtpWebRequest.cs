/*
 * Sends FTP commands over one control connection, which Connect opens on first use and every later
 * call on the same object reuses. RETR and STOR first go through OpenData, which sets binary type
 * and then either connects to the address a PASV reply names or listens on a free local port that
 * it announces with PORT. AcceptData then yields the data socket either way. An upload spans two
 * calls: GetRequestStream sends STOR and hands out the data stream, and the next GetResponse
 * closes that stream and reads the final reply.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace CyveNix {

    /// <summary>
    /// One FTP control connection (RFC 959) that sends one command per GetResponse. The first call
    /// connects to the URI's host and port (21 when none) and reads the greeting. RETR and STOR run
    /// over a binary data connection, passive (PASV) after SetPassiveMode, else active (PORT).
    /// Replies of 400 and up throw a WebException, except those to USER and PASS, whose codes the
    /// caller reads.
    /// </summary>
    public class FtpWebRequest : WebRequest, IWebRequestCreate {

        private Uri mUri;
        private string mMethod;
        private string mCmdParameter;
        private bool mPassive;
        private TcpClient mControl;
        private StreamReader mReader;
        private Stream mWriter;
        private TcpListener mListener;
        private TcpClient mData;
        /// <summary>
        /// Non-null only between GetRequestStream and the next GetResponse, and that is what makes
        /// GetResponse finish the upload rather than send a new command.
        /// </summary>
        private Stream mUpload;

        public FtpWebRequest() {
        }

        private FtpWebRequest(Uri pUri) {
            mUri = pUri;
        }

        WebRequest IWebRequestCreate.Create(Uri pUri) {
            return new FtpWebRequest(pUri);
        }

        public override Uri RequestUri {
            get { return mUri; }
        }

        public override string Method {
            get { return mMethod; }
            set { mMethod = value; }
        }

        public string CmdParameter {
            get { return mCmdParameter; }
            set { mCmdParameter = value; }
        }

        public void SetPassiveMode() {
            mPassive = true;
        }

        /// <summary>
        /// Opens the data connection and sends STOR; the bytes written go to the server until
        /// GetResponse ends the upload.
        /// </summary>
        public override Stream GetRequestStream() {
            OpenData();
            Command(mMethod + " " + mCmdParameter);
            // Command comes before AcceptData because in active mode the server connects back only
            // after it has received the STOR. Accepting first would wait for a connection that
            // never comes.
            mUpload = AcceptData().GetStream();
            return mUpload;
        }

        public override WebResponse GetResponse() {
            Stream lBody = null;
            FtpWebResponse lReply;
            if (mUpload != null) {
                mUpload.Close();
                mUpload = null;
                CloseData();
                return Reply();
            }
            // A STOR that reaches here without GetRequestStream opens and closes the data
            // connection with nothing written. An empty file is stored and the response body is an
            // empty stream.
            if (mMethod == "RETR" || mMethod == "STOR") {
                OpenData();
                Command(mMethod + " " + mCmdParameter);
                NetworkStream lData = AcceptData().GetStream();
                lBody = new MemoryStream();
                if (mMethod == "RETR") {
                    // CopyTo reads until the server closes the data connection, which marks the
                    // end of the file in FTP's stream mode. The whole file is held in memory.
                    lData.CopyTo(lBody);
                }
                lData.Close();
                CloseData();
            } else {
                Connect();
                Send(mCmdParameter == null ? mMethod : mMethod + " " + mCmdParameter);
                return Reply();
            }
            // Command already read and checked the preliminary reply to RETR or STOR, so this
            // reads the reply that follows the transfer.
            lReply = Reply();
            lReply.SetBody(lBody);
            return lReply;
        }

        private void Connect() {
            if (mControl != null) {
                return;
            }
            // An ftp URI without a port has IsDefaultPort true. For a scheme with no default port,
            // Uri gives -1, which also falls back to 21.
            mControl = new TcpClient(mUri.Host, mUri.IsDefaultPort || mUri.Port < 0 ? 21 : mUri.Port);
            mWriter = mControl.GetStream();
            mReader = new StreamReader(mWriter, Encoding.ASCII);
            Check(ReadReply(), "CONNECT");
        }

        private void Send(string pLine) {
            byte[] lBytes = Encoding.ASCII.GetBytes(pLine + "\r\n");
            mWriter.Write(lBytes, 0, lBytes.Length);
        }

        private FtpWebResponse ReadReply() {
            string lLine = mReader.ReadLine();
            if (lLine == null || lLine.Length < 3) {
                throw new WebException("The FTP server closed the connection");
            }
            string lText = lLine;
            // A multi-line reply starts with "nnn-" and ends with a line that starts with "nnn ".
            if (lLine.Length > 3 && lLine[3] == '-') {
                string lEnd = lLine.Substring(0, 3) + " ";
                do {
                    lLine = mReader.ReadLine();
                    if (lLine == null) {
                        throw new WebException("The FTP server closed the connection");
                    }
                    lText = lText + "\n" + lLine;
                } while (!lLine.StartsWith(lEnd));
            }
            return new FtpWebResponse(int.Parse(lLine.Substring(0, 3)), lText);
        }

        private FtpWebResponse Check(FtpWebResponse pReply, string pCommand) {
            if (pReply.Status >= 400) {
                throw new WebException(pCommand + ": " + pReply.StatusDescription);
            }
            return pReply;
        }

        private FtpWebResponse Reply() {
            FtpWebResponse lReply = ReadReply();
            // USER and PASS replies come back unchecked, so the caller can tell 331 (password
            // needed) from 530 (not logged in) without catching an exception.
            if (mMethod == "USER" || mMethod == "PASS") {
                return lReply;
            }
            return Check(lReply, mMethod);
        }

        private FtpWebResponse Command(string pLine) {
            Send(pLine);
            return Check(ReadReply(), pLine.Split(' ')[0]);
        }

        private void OpenData() {
            Connect();
            Command("TYPE I");
            if (mPassive) {
                // 227 Entering Passive Mode (h1,h2,h3,h4,p1,p2)
                string lText = Command("PASV").StatusDescription;
                int lStart = lText.IndexOf('(') + 1;
                string[] lParts = lText.Substring(lStart, lText.IndexOf(')') - lStart).Split(',');
                mData = new TcpClient(string.Join(".", lParts, 0, 4), int.Parse(lParts[4]) * 256 + int.Parse(lParts[5]));
            } else {
                // The listener binds to the local address the control connection uses, on a port
                // the system picks. PORT sends it as six numbers: the IPv4 address with its dots
                // turned into commas, then the port split in two, so 5001 becomes "19,137".
                IPAddress lLocal = ((IPEndPoint)mControl.Client.LocalEndPoint).Address;
                mListener = new TcpListener(lLocal, 0);
                mListener.Start();
                int lPort = ((IPEndPoint)mListener.LocalEndpoint).Port;
                Command("PORT " + lLocal.ToString().Replace('.', ',') + "," + (lPort / 256) + "," + (lPort % 256));
            }
        }

        private TcpClient AcceptData() {
            if (mListener != null) {
                // This blocks until the server connects. The listener takes that one connection
                // and is then stopped, so each transfer gets a new listener from OpenData.
                mData = mListener.AcceptTcpClient();
                mListener.Stop();
                mListener = null;
            }
            return mData;
        }

        private void CloseData() {
            if (mData != null) {
                mData.Close();
                mData = null;
            }
        }
    }
}
