// Stand-in for Kjs.AppLife.Update.Controller.UpdateController, the client of an update service
// that is not served by any registry: it keeps the properties Form1 sets, and an interactive update
// tells the user that no update was found at UpdateLocation.
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Kjs.AppLife.Update.Controller
{
    public class UpdateController : Component
    {
        public UpdateController(IContainer container)
        {
            container.Add(this);
        }

        public Guid ApplicationId { get; set; }
        public bool BypassProxyOnLocal { get; set; }
        public string PublicKeyToken { get; set; }
        public string UpdateLocation { get; set; }
        public bool UseHostAssemblyVersion { get; set; }

        public void UpdateInteractive(IWin32Window owner)
        {
            MessageBox.Show(owner, "No update was found at " + UpdateLocation, "Update",
                MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }
}
