// Stand-in for the QLM licence wizard (QlmControls.QlmLicenseWizard): a plain form that asks the
// licence library to activate the key typed in and shows its answer. The library stand-in
// refuses every activation, so the wizard never unlocks anything.
using System.Windows.Forms;
using QlmLicenseLib;

namespace QlmControls
{
    public class QlmLicenseWizard : Form
    {
        public QlmWizardControl qlmWizardControl = new QlmWizardControl();

        public QlmLicenseWizard()
        {
            Text = "License Wizard";
            Width = 420;
            Height = 180;
            qlmWizardControl.Dock = DockStyle.Fill;
            Controls.Add(qlmWizardControl);
        }

        public void LoadSettings(string settingsFile, string activationKey)
        {
            qlmWizardControl.License.LoadSettings(settingsFile);
            qlmWizardControl.KeyBox.Text = activationKey ?? "";
        }
    }

    public class QlmWizardControl : UserControl
    {
        public QlmLicense License { get; } = new QlmLicense();
        public TextBox KeyBox { get; } = new TextBox { Dock = DockStyle.Top };
        private readonly Label status = new Label { Dock = DockStyle.Fill };
        private readonly Button activate = new Button { Text = "Activate", Dock = DockStyle.Bottom };

        public QlmWizardControl()
        {
            Controls.Add(status);
            Controls.Add(KeyBox);
            Controls.Add(activate);
            activate.Click += (s, e) =>
            {
                License.ActivateLicense("", KeyBox.Text, System.Environment.MachineName, System.Environment.MachineName, License.Version, "", out var response);
                ILicenseInfo info = null;
                License.ParseResults(response, ref info, out var message);
                status.Text = message;
            };
        }

        public void PostInitialize()
        {
            status.Text = "Enter your activation key.";
        }
    }
}
