using System;
using System.Diagnostics;
using System.Configuration.Install;
using System.ComponentModel;
using System.ServiceProcess;
using Microsoft.Win32;
using System.Messaging;


namespace CyveNix {
    /// <summary>
    /// RunInstaller(true) lets installutil find this class and run it.
    /// </summary>
    [RunInstaller(true)]
    public class QXMLInstall:System.Configuration.Install.Installer {

        //Service to be Installed
        private ServiceInstaller mServiceInstaller;
        private ServiceProcessInstaller mProcessInstaller;
        private PerformanceCounterInstaller mPerfCounterInstaller;
        private EventLogInstaller mELogInstaller;
        private MessageQueueInstaller mMSMQInstaller;

        /// <summary>
        /// base.Install runs first, because the service installer creates the Services\QXMLTransfer
        /// key that the defaults go under. The defaults are a 15000 ms timer, path "c:\" and FTPTo
        /// "ftpserver.example".
        /// </summary>
        public override void Install(System.Collections.IDictionary state) {
            base.Install(state);
            try {
                RegistryKey RegKey = Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\QXMLTransfer", true);
                RegistryKey ValueKey = RegKey.CreateSubKey("RunningValues");
                ValueKey.SetValue("Timer", 15000);
                ValueKey.SetValue("Path", "c:\\");
                ValueKey.SetValue("FTPTo", "ftpserver.example");
                ValueKey.Close();
                RegKey.Close();
            } catch (Exception e) {
                Services.WriteLog("Default parameters were not created.",false);
            }
        }

        /// <summary>
        /// The defaults subkey is deleted before base.Uninstall removes the service key. Leaving it
        /// in place would stop the service key from being deleted.
        /// </summary>
        public override void Uninstall(System.Collections.IDictionary state) {
            try {
                RegistryKey RegKey = Registry.LocalMachine.OpenSubKey("System\\CurrentControlSet\\Services\\QXMLTransfer", true);
                RegKey.DeleteSubKey("RunningValues");
                RegKey.Close();
            } catch (Exception e) {
                Services.WriteLog("Default parameters were not uninstalled.",false);
            } finally {
                // Sits in finally, so the service is still uninstalled when the subkey cannot be
                // removed.
                base.Uninstall(state);
            }
        }

        //You can Create object of more then one service
        //(but i don't want to do)
        public QXMLInstall() {
            // Instantiate installers for process and services.
            mProcessInstaller = new ServiceProcessInstaller();
            mServiceInstaller = new ServiceInstaller();
            mPerfCounterInstaller = new PerformanceCounterInstaller();
            mELogInstaller = new EventLogInstaller();
            mMSMQInstaller = new MessageQueueInstaller();


            // "Files" is the count from the last pass and "Total Files" is the running total. Both
            // are 32-bit item counts, which the service sets and increments.
            CounterCreationData objFilesPerfCounter = new CounterCreationData();
            CounterCreationData objTotFilesPerfCounter = new CounterCreationData();
            objFilesPerfCounter.CounterHelp = "The number of files processed in the last interval.";
            objFilesPerfCounter.CounterName = "Files";
            objFilesPerfCounter.CounterType = PerformanceCounterType.NumberOfItems32;
            objTotFilesPerfCounter.CounterHelp = "The total number of files processed by this service since it was restarted.";
            objTotFilesPerfCounter.CounterName = "Total Files";
            objTotFilesPerfCounter.CounterType = PerformanceCounterType.NumberOfItems32;
            mPerfCounterInstaller.CategoryName = "Talrevex XML Transfer";
            mPerfCounterInstaller.Counters.Add(objFilesPerfCounter);
            mPerfCounterInstaller.Counters.Add(objTotFilesPerfCounter);

            // Registers the TalrevexXMLTransfer source, which Services.LogText writes to, in its
            // own "Talrevex Applications" log.
            mELogInstaller.Log = "Talrevex Applications";
            mELogInstaller.Source = Services.TALREVEX_CUSTLOG_SOURCE;

            //Service will run under system account
            mProcessInstaller.Account = ServiceAccount.LocalSystem;


            //Service will have Start Type of Manual
            mServiceInstaller.StartType = ServiceStartMode.Manual;

            //Set the service name.  This is how it'll appear in the Services
            //Control Panel.
            mServiceInstaller.ServiceName = "QXMLTransfer";
            mServiceInstaller.DisplayName = "Talrevex XML Transfer";

            //Set up the queue to use.
            mMSMQInstaller.Label = "MilaraDocQueue";
            mMSMQInstaller.UninstallAction = UninstallAction.Remove;
            mMSMQInstaller.UseJournalQueue = true;
            mMSMQInstaller.Transactional = true;
            mMSMQInstaller.Path = @".\Private$\TalrevexDocs";

            // Attached to this installer, whose events installutil raises after Install and Uninstall;
            // Mono's Installer.Install runs no child installer, so mServiceInstaller raises none.
            this.AfterInstall += new InstallEventHandler(mServiceInstaller_AfterInstall);
            this.AfterUninstall += new InstallEventHandler(mServiceInstaller_AfterUninstall);

            //Add installer to collection.
            Installers.Add(mServiceInstaller);
            Installers.Add(mProcessInstaller);
            Installers.Add(mPerfCounterInstaller);
            Installers.Add(mELogInstaller);
            Installers.Add(mMSMQInstaller);

        }
        //Here you can write AfterInstall to write constomize message on successful installation of service
        //or any other thing
        public void mServiceInstaller_AfterInstall(object sender,System.Configuration.Install.InstallEventArgs e) {
            Services.WriteLog("The service was installed successfully.",false);
        }
        //Here you can write BeforeUnInstall to write constomize message on successful uninstallation of service
        //or any other thing
        public void mServiceInstaller_AfterUninstall(object sender,System.Configuration.Install.InstallEventArgs e) {
            Services.WriteLog("The service was uninstalled successfully.",false);
        }

    }
}
