/*
 * The main configuration manager window, split by a SplitContainer. A tile panel lists the
 * configurations, and a details area shows the name, description, base directory and four further
 * paths, each path with a browse button. A toolstrip offers new, edit, apply, save, delete and
 * close. The new button drops down into two choices: creating a setup with an install, or adding
 * an existing one.
 */
using System.ComponentModel;
using System.IO;
using System.Windows.Forms;

namespace Qualevia.Flex.ConfigurationManager
{
    internal class frmConfigMan : Form
    {
        private ConfigService _service;
        private Configuration _activeConfig;
        private IContainer components;
        private TextBox txtBasisDirectory;
        private TextBox txtPath2;
        private TextBox txtPath3;
        private TextBox txtPath4;
        private TextBox txtPath5;
        private TextBox txtName;
        private Label lblName;
        private Label lblPath1;
        private Label lblPath2;
        private Label lblPath3;
        private Label lblPath4;
        private Label lblPath5;
        private Button btnBrowse1;
        private Button btnBrowse2;
        private Button btnBrowse3;
        private Button btnBrowse4;
        private Button btnBrowse5;
        private Label lblDescription;
        private TextBox txtDescription;
        private ConfigurationsTileLayoutPanel selectableFlowLayoutPanel1;
        private ToolStrip toolStrip1;
        private ToolStripButton mnuItemDelete;
        private ToolStripDropDownButton mnuItemNew;
        private ToolStripMenuItem mnuItemNewWithInstall;
        private ToolStripMenuItem mnuItemNewExisting;
        private SplitContainer splitContainer;
        private Label lblDetails;
        private Label label1;
        private ToolStripButton mnuItemEdit;
        private ToolStripButton mnuItemApply;
        private ToolStripButton mnuItemSave;
        private ToolStripButton mnuItemClose;

        /// <summary>
        /// Returns true only when the path names an existing directory. Because Directory.Exists
        /// returns false for them, a missing path, a file path, null or an empty string all give
        /// false.
        /// </summary>
        private bool ValidatePath(string path)
        {
            if (Directory.Exists(path))
                return true;
            else
                return false;
        }
    }
}
