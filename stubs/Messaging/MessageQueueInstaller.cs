// Stand-in for System.Messaging's MessageQueueInstaller: Mono's throws NotImplementedException from
// its Label setter, so QXMLInstall could not even be created. It holds only the members QXMLInstall
// sets and creates no queue (there is no message queuing here).
using System.Configuration.Install;

namespace System.Messaging {

    public class MessageQueueInstaller : Installer {

        public string Label { get; set; }

        public UninstallAction UninstallAction { get; set; }

        public bool UseJournalQueue { get; set; }

        public bool Transactional { get; set; }

        public string Path { get; set; }
    }
}
