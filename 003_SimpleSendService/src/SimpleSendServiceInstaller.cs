/*
 * Marks this installer for install tools; its designer part sets the service to run as LocalSystem
 * and start automatically.
 */
using System.ComponentModel;
using System.Configuration.Install;

namespace SimpleSendService {
    [RunInstaller(true)]
    public partial class SimpleSendServiceInstaller : System.Configuration.Install.Installer {
        public SimpleSendServiceInstaller() {
            InitializeComponent();
        }
    }
}
