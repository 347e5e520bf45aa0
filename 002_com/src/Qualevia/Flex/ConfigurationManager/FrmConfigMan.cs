/*
 * The main configuration manager window, split by a SplitContainer. A tile panel lists the
 * configurations, and a details area shows the name, description, base directory and four further
 * paths, each path with a browse button. A toolstrip offers new, edit, apply, save, delete and
 * close. The new button drops down into two choices: creating a setup with an install, or adding
 * an existing one.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Windows.Forms;

namespace Qualevia.Flex.ConfigurationManager
{
    internal partial class frmConfigMan : Form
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

        public frmConfigMan(ConfigService service)
        {
            _service = service;
            InitializeComponent();
        }

        /// <summary>
        /// The boxes of paths 1 to 5 (path 1 is the base directory) and their browse buttons.
        /// </summary>
        private TextBox[] PathBoxes => new[] { txtBasisDirectory, txtPath2, txtPath3, txtPath4, txtPath5 };

        private Button[] BrowseButtons => new[] { btnBrowse1, btnBrowse2, btnBrowse3, btnBrowse4, btnBrowse5 };

        private void frmConfigMan_Load(object sender, EventArgs e)
        {
            foreach (Configuration config in _service.Configurations)
                selectableFlowLayoutPanel1.Controls.Add(new ConfigTile(config));
        }

        /// <summary>
        /// Shows the selected configuration in the details, read-only.
        /// </summary>
        private void selectableFlowLayoutPanel1_SelectedTileChanged(object sender, EventArgs e)
        {
            _activeConfig = selectableFlowLayoutPanel1.SelectedTile?.Configuration;
            Configuration config = _activeConfig ?? new Configuration();
            txtName.Text = config.Name;
            txtDescription.Text = config.Description;
            txtBasisDirectory.Text = config.BasisDirectory;
            txtPath2.Text = config.Path2;
            txtPath3.Text = config.Path3;
            txtPath4.Text = config.Path4;
            txtPath5.Text = config.Path5;
            SetEditing(false);
        }

        private void SetEditing(bool editing)
        {
            txtName.ReadOnly = txtDescription.ReadOnly = !editing;
            foreach (TextBox box in PathBoxes)
                box.ReadOnly = !editing;
            foreach (Button button in BrowseButtons)
                button.Enabled = editing;
            mnuItemApply.Enabled = editing;
        }

        private void mnuItemEdit_Click(object sender, EventArgs e)
        {
            SetEditing(_activeConfig != null);
        }

        /// <summary>
        /// Writes the details into the active configuration when every filled path is an existing
        /// folder, else names the wrong path and changes nothing.
        /// </summary>
        private void mnuItemApply_Click(object sender, EventArgs e)
        {
            TextBox[] paths = PathBoxes;
            Label[] labels = { lblPath1, lblPath2, lblPath3, lblPath4, lblPath5 };
            for (int i = 0; i < paths.Length; i++)
                if (paths[i].Text.Length > 0 && !ValidatePath(paths[i].Text))
                {
                    MessageBox.Show(this, labels[i].Text + " \"" + paths[i].Text + "\" is not an existing folder.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
            _activeConfig.Name = txtName.Text;
            _activeConfig.Description = txtDescription.Text;
            _activeConfig.BasisDirectory = txtBasisDirectory.Text;
            _activeConfig.Path2 = txtPath2.Text;
            _activeConfig.Path3 = txtPath3.Text;
            _activeConfig.Path4 = txtPath4.Text;
            _activeConfig.Path5 = txtPath5.Text;
            selectableFlowLayoutPanel1.SelectedTile.UpdateView();
            SetEditing(false);
        }

        private void btnBrowse_Click(object sender, EventArgs e)
        {
            TextBox box = PathBoxes[Array.IndexOf(BrowseButtons, sender)];
            using (FolderBrowserDialog dialog = new FolderBrowserDialog { SelectedPath = box.Text })
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    box.Text = dialog.SelectedPath;
        }

        private void mnuItemSave_Click(object sender, EventArgs e)
        {
            _service.Save();
        }

        private void mnuItemDelete_Click(object sender, EventArgs e)
        {
            ConfigTile tile = selectableFlowLayoutPanel1.SelectedTile;
            if (tile == null)
                return;
            _service.Delete(tile.Configuration);
            selectableFlowLayoutPanel1.Controls.Remove(tile);
            tile.Dispose();
        }

        private void mnuItemClose_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void mnuItemNewWithInstall_Click(object sender, EventArgs e)
        {
            AddNew(true);
        }

        private void mnuItemNewExisting_Click(object sender, EventArgs e)
        {
            AddNew(false);
        }

        /// <summary>
        /// Opens frmAddConfig; the configuration it returns becomes a new tile, selected.
        /// </summary>
        private void AddNew(bool withInstall)
        {
            using (frmAddConfig form = new frmAddConfig(_service, withInstall))
            {
                if (form.ShowDialog(this) != DialogResult.OK || form.NewConfig == null)
                    return;
                ConfigTile tile = new ConfigTile(form.NewConfig);
                selectableFlowLayoutPanel1.Controls.Add(tile);
                tile.PerformClick();
            }
        }

        /// <summary>
        /// Returns true only when the path names an existing directory. Because Directory.Exists
        /// returns false for them, a missing path, a file path, null or an empty string all give
        /// false.
        /// </summary>
        private bool ValidatePath(string path)
        {
            return Directory.Exists(path);
        }
    }
}
