/*
 * A form for entering a new configuration: its name, description, base directory and install path.
 * Each of the two paths has its own browse button, and the form is backed by a ConfigService.
 */
using System.ComponentModel;
using System.Windows.Forms;

namespace Qualevia.Flex.ConfigurationManager
{
    internal class frmAddConfig : Form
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
    }
}
