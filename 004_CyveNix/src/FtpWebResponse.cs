using System;
using System.IO;

namespace CyveNix {

    /// <summary>
    /// One FTP reply: Status is its code and StatusDescription its text. After RETR the response
    /// stream holds the file's bytes and can be seeked.
    /// </summary>
    public class FtpWebResponse : System.Net.WebResponse {

        private int mStatus;
        private string mDescription;
        private Stream mBody;

        public FtpWebResponse(int pStatus, string pDescription) {
            mStatus = pStatus;
            mDescription = pDescription;
        }

        public int Status {
            get { return mStatus; }
        }

        public string StatusDescription {
            get { return mDescription; }
        }

        internal void SetBody(Stream pBody) {
            mBody = pBody;
        }

        public override Stream GetResponseStream() {
            return mBody;
        }
    }
}
