/*
 * Runs as a Windows service that wakes on a timer and counts the *.xml entries in a configured
 * folder. OnStart reads Timer, Path and FTPTo from the RunningValues registry key, builds the
 * timer, sets mActive and starts it. Each tick stops the timer, runs ProcessFiles and restarts it
 * only while mActive is true, so the interval runs from the end of one pass to the start of the
 * next. ProcessFiles logs each entry, then writes the pass count to the Files counter and adds it
 * to Total Files. Pause and continue toggle mActive and the timer; stop and shutdown share
 * TearDown, which zeroes both counters and disposes the timer.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.ServiceProcess;
using System.Configuration.Install;
using Microsoft.Win32;
using System.IO;

namespace CyveNix {
    public class QXMLTransfer : System.ServiceProcess.ServiceBase {

        #region Class Variables

        /// <summary>
        /// Milliseconds, from the Timer registry value, 30000 when that value is absent.
        /// </summary>
        private int mInterval;
        private string mPath;
        private string mFTP;
        private System.Timers.Timer mProcess;
        /// <summary>
        /// False once the service is paused or stopped, so a pass that ends then leaves the timer off.
        /// </summary>
        private bool mActive;
        /// <summary>
        /// A relative path, so the text log is written in the process's current directory.
        /// </summary>
        private string mLogFile = "QXMLTransfer.log";
        /// <summary>
        /// Pattern for Directory.GetFileSystemEntries, which returns directories as well as files,
        /// so a matching subfolder is counted too.
        /// </summary>
        private string mCriteria = "*.xml";
        private string mArchivePath = Environment.CurrentDirectory + @"\Archive";

        private System.ComponentModel.Container components = null;

        #endregion


        #region  Constructors



        /// <summary>
        /// The constructor for the service.
        /// </summary>
        public QXMLTransfer() {
            this.ServiceName = "QXMLTransfer";
            this.CanShutdown = true;
            this.CanStop = true;
            this.CanPauseAndContinue = true;
            this.AutoLog = true;
            InitializeComponent();
        }

        #endregion

        #region Helper Functions
        /// <summary>
        /// Process all the XML files in the source directory
        /// </summary>
        private void ProcessFiles() {
            int lFiles = 0;
            try {
                // If mPath is missing or unreadable the enumeration throws, the outer catch logs
                // it, and the finally still reports 0 files.
                foreach (string lFile in Directory.GetFileSystemEntries(mPath, mCriteria)) {
                    System.IO.FileInfo iFile = new System.IO.FileInfo(lFile);
                    try {
                    } catch (Exception e) {
                        Services.LogText("An error occurred processing file: " + e.Message, mLogFile, true, false);
                    } finally {
                        // Runs for every entry even after an error, so lFiles counts entries
                        // visited; pFileOnly keeps these per-file lines out of the event log.
                        Services.LogText("Processed " + iFile.FullName, mLogFile, false, true);
                        lFiles = lFiles + 1;
                    }
                }
            } catch (Exception e) {
                Services.LogText("An error occurred processing files: " + e.Message, mLogFile, true, false);
            } finally {
                Services.LogText("Processed " + lFiles.ToString() + " files.", mLogFile, false, false);
                // The counters exist only if the installer created the category; a pass over 3
                // entries sets Files to 3 and raises Total Files by 3, say from 5 to 8.
                if (PerformanceCounterCategory.Exists("Talrevex XML Transfer")) {
                    PerformanceCounter lCounter = new PerformanceCounter("Talrevex XML Transfer", "Files",false);
                    lCounter.RawValue = lFiles;
                    lCounter.Dispose();
                    lCounter = new PerformanceCounter("Talrevex XML Transfer", "Total Files",false);
                    lCounter.IncrementBy(lFiles);
                    lCounter.Dispose();
                } else {
                    Services.LogText("Could not write performance information.", mLogFile, true, false);
                }
            }
        }


        private bool GetRegValues() {
            try {
                RegistryKey RegKey = Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\QXMLTransfer\\RunningValues", false);
                mInterval = Convert.ToInt32(RegKey.GetValue("Timer", 30000));
                // A missing Path or FTPTo value, or a missing RunningValues key, makes this line
                // or an earlier one throw, so the method returns false and OnStart throws, and the
                // service does not start.
                mPath = RegKey.GetValue("Path").ToString();
                mFTP = RegKey.GetValue("FTPTo").ToString();
            } catch (Exception e) {
                Services.LogText("Could not get registry parameters.", mLogFile, true, false);
                return false;
            }
            return true;
        }
        #endregion



        /// <summary>
        /// Create the components using the visual designer.
        /// But in this case, we're making it manually!
        /// </summary>
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            this.ServiceName = "QXMLTransfer";
        }


        /// <summary>
        /// Timer elapsed: process the waiting files
        /// </summary>
        private void OnTimer(object source, System.Timers.ElapsedEventArgs e) {
            // Stopped first so the timer doesn't fire again while this pass is running.
            mProcess.Stop();
            Services.LogText("QXMLTransfer Waking up", mLogFile, false, false);
            this.ProcessFiles();
            if (mActive) mProcess.Start();
        }

        // Stop this service.
        /// <summary>
        /// Disposes any items created while the service was running
        /// </summary>
        private void TearDown() {
            mActive = false;
            mProcess.Stop();
            // Resets both counters to 0, so after a stop they show no activity.
            PerformanceCounter lCounter = new PerformanceCounter("Talrevex XML Transfer", "Total Files", false);
            lCounter.RawValue = 0;
            lCounter.Dispose();
            lCounter = new PerformanceCounter("Talrevex XML Transfer", "Files", false);
            lCounter.RawValue = 0;
            lCounter.Dispose();
            mProcess.Close();
            mProcess.Dispose();
            Services.LogText("QXMLTransfer Service stopped.", mLogFile, false, false);
        }


        /// <summary>
        /// Service is starting: read RunningValues and start the timer
        /// </summary>
        protected override void OnStart(string[] args) {
            if (!this.GetRegValues()) {
                throw new Exception("Could not get registry parameters.");
            }
            // The timer exists only once OnStart gets this far, and OnPause, OnContinue and
            // TearDown all use it.
            mProcess = new System.Timers.Timer(mInterval);
            mProcess.Elapsed += new System.Timers.ElapsedEventHandler(OnTimer);
            Services.LogText("QXMLTransfer Service started.", mLogFile, false, false);
            // Set before Start so that the closing check in the first tick restarts the timer.
            mActive = true;
            mProcess.Start();
        }


        /// <summary>
        /// Service is stopping
        /// </summary>
        protected override void OnStop() {
            this.TearDown();
        }


        /// <summary>
        /// Service is being shutdown
        /// </summary>
        protected override void OnShutdown() {
            this.TearDown();
        }


        #region Additional Service Controls
        /// <summary>
        /// Service was paused
        /// </summary>
        protected override void OnPause() {
            mActive = false;
            mProcess.Stop();
            Services.LogText("QXMLTransfer Service Paused.", mLogFile, false, false);
        }


        /// <summary>
        /// Service was told to continue
        /// </summary>
        protected override void OnContinue() {
            mActive = true;
            mProcess.Start();
            Services.LogText("QXMLTransfer Service Continued.", mLogFile, false, false);
        }


        #endregion
    }
}
