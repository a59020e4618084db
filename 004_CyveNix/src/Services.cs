/*
 * Holds the process entry point, which hands a QXMLTransfer instance to ServiceBase.Run, and the
 * two logging helpers the service and installer share. WriteLog writes to the Application event
 * log under the QXMLTransfer source and swallows its own failures, which makes it the last
 * fallback. LogText appends to a text file and to the custom event log, and reports its own
 * failures through WriteLog.
 */
using System;
using System.Diagnostics;
using System.ServiceProcess;
using System.Configuration.Install;
using Microsoft.Win32;
using System.IO;

namespace CyveNix {
    static class Services {

        public const string TALREVEX_APPLOG_SOURCE = "QXMLTransfer";
        public const string TALREVEX_CUSTLOG_SOURCE = "TalrevexXMLTransfer";

        /// <summary>
        /// The main entry point for the process
        /// </summary>
        [STAThread]
        public static void Main() {
            QXMLTransfer InawebfServer = new QXMLTransfer();
            ServiceBase.Run(InawebfServer);
        }

        internal static void WriteLog(string pMessage, bool pError) {
            EventLog lEventLog = new EventLog("Application");
            lEventLog.Source = Services.TALREVEX_APPLOG_SOURCE;
            try {
                // Creates the source on first use; any exception here or in WriteEntry is
                // swallowed, so a logging failure never reaches the caller.
                if (!(EventLog.SourceExists(lEventLog.Source)))
                   EventLog.CreateEventSource(lEventLog.Source, "Application");
                if (pError)
                    lEventLog.WriteEntry(pMessage, System.Diagnostics.EventLogEntryType.Error);
                else
                    lEventLog.WriteEntry(pMessage, System.Diagnostics.EventLogEntryType.Information);
            } catch (Exception e) { }
            finally { lEventLog.Dispose(); }

        }

        /// <summary>
        /// Appends one line to the text log at pFile and, unless pFileOnly is set, also writes the
        /// message to the event log under the TalrevexXMLTransfer source.
        /// </summary>
        public static void LogText(string pMessage, string pFile, bool pError, bool pFileOnly) {
            FileStream logfile = null;
            try {
                StreamWriter logwriter;
                logfile = new FileStream(pFile, FileMode.OpenOrCreate, FileAccess.Write);
                logwriter = new StreamWriter(logfile);
                // OpenOrCreate keeps existing content, so seeking to the end appends; each line
                // reads "Log Entry : <short time> <short date>:<message>".
                logwriter.BaseStream.Seek(0, SeekOrigin.End);
                logwriter.Write("Log Entry : ");
                logwriter.Write("{0} {1}", DateTime.Now.ToShortTimeString(),
                DateTime.Now.ToShortDateString());

                logwriter.WriteLine(":" + pMessage);
                logwriter.Flush();
                logwriter.Close();
            } catch (Exception e) {
                // Closes the stream only when something failed; on success logwriter.Close above
                // has already closed it.
                if (logfile != null) logfile.Close();
                WriteLog("Could not create or open " + pFile + ": " + e.Message, true);
            } finally {
                // Placed in finally so the event-log entry is written even when the text file
                // could not be opened.
                if (!(pFileOnly)) {
                    try {
                        if (pError)
                            EventLog.WriteEntry(Services.TALREVEX_CUSTLOG_SOURCE, pMessage, EventLogEntryType.Error);
                        else
                            EventLog.WriteEntry(Services.TALREVEX_CUSTLOG_SOURCE, pMessage, EventLogEntryType.Information);
                    } catch (Exception e) {
                        WriteLog("Could not write to Talrevex log.", true);
                    }
                }
            }
        }
    }
}
