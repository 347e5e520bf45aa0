/*
 * A form for entering a new configuration: its name, description, base directory and install path.
 * Each of the two paths has its own browse button, and the form is backed by a ConfigService.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

namespace Qualevia.Flex.ConfigurationManager
{
    internal partial class frmAddConfig : Form
    {
        private ConfigService _service;
        private IContainer components;
        private Label lblConfigMain;
        private Label lblAddNew;
        private Button btnAddNew;
        private Button btnClose;
        private TextBox txtInstallPath;
        private TextBox txtBasisDir;
        private TextBox txtConfigName;
        private TextBox txtDescription;
        private Button btnInstallPath;
        private Button btnBasisDir;
        private Label lblInstallFile;
        private Label lblBasisDir;
        private Label lblName;
        private Label lblDesc;
        private Label lblNewConfig;

        /// <summary>
        /// The private setter means only the form can assign the new configuration, while callers
        /// can only read it.
        /// </summary>
        public Configuration NewConfig { get; private set; } 

        private readonly bool _withInstall;

        /// <summary>
        /// withInstall is false for an existing configuration, which has no install file.
        /// </summary>
        public frmAddConfig(ConfigService service, bool withInstall)
        {
            _service = service;
            _withInstall = withInstall;
            InitializeComponent();
            lblInstallFile.Visible = txtInstallPath.Visible = btnInstallPath.Visible = withInstall;
        }

        private void btnBasisDir_Click(object sender, EventArgs e)
        {
            using (FolderBrowserDialog dialog = new FolderBrowserDialog { SelectedPath = txtBasisDir.Text })
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    txtBasisDir.Text = dialog.SelectedPath;
        }

        private void btnInstallPath_Click(object sender, EventArgs e)
        {
            using (OpenFileDialog dialog = new OpenFileDialog { FileName = txtInstallPath.Text })
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    txtInstallPath.Text = dialog.FileName;
        }

        /// <summary>
        /// Refuses an empty name, a base directory that is not an existing folder or a missing
        /// install file; with install, runs the install file in the base directory first. Then the
        /// service takes the new configuration and the dialog closes with OK.
        /// </summary>
        private void btnAddNew_Click(object sender, EventArgs e)
        {
            string error = txtConfigName.Text.Trim().Length == 0 ? "Please enter a name."
                : !Directory.Exists(txtBasisDir.Text) ? "The base directory is not an existing folder."
                : _withInstall && !File.Exists(txtInstallPath.Text) ? "The install file does not exist." : null;
            if (error != null)
            {
                MessageBox.Show(this, error, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            if (_withInstall)
                using (Process install = Process.Start(new ProcessStartInfo(txtInstallPath.Text) { WorkingDirectory = txtBasisDir.Text }))
                    install?.WaitForExit();
            NewConfig = new Configuration
            {
                Name = txtConfigName.Text,
                Description = txtDescription.Text,
                BasisDirectory = txtBasisDir.Text,
                InstallFile = _withInstall ? txtInstallPath.Text : null
            };
            _service.Add(NewConfig);
            DialogResult = DialogResult.OK;
        }
    }
}
