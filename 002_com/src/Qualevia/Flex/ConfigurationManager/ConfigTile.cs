/*
 * A tile of the configurations panel: the local or network image of its configuration, in the
 * selected version while the tile is selected, beside the configuration's name and description. A
 * click anywhere on the tile counts as a click on the tile.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Qualevia.Flex.ConfigurationManager
{
    internal class ConfigTile : Panel
    {
        private readonly PictureBox _picture = new PictureBox { Location = new Point(6, 11), Size = new Size(32, 32) };
        private readonly Label _lblName = new Label { Location = new Point(44, 6), Size = new Size(170, 18) };
        private readonly Label _lblDescription = new Label { Location = new Point(44, 26), Size = new Size(170, 26) };
        private bool _selected;

        public ConfigTile(Configuration config)
        {
            Configuration = config;
            Size = new Size(220, 56);
            BorderStyle = BorderStyle.FixedSingle;
            _lblName.Font = new Font(Font, FontStyle.Bold);
            Controls.AddRange(new Control[] { _picture, _lblName, _lblDescription });
            foreach (Control control in Controls)
                control.Click += (sender, e) => OnClick(e);
            UpdateView();
        }

        public Configuration Configuration { get; }

        public bool Selected
        {
            get { return _selected; }
            set { _selected = value; UpdateView(); }
        }

        public void PerformClick()
        {
            OnClick(EventArgs.Empty);
        }

        /// <summary>
        /// Shows the configuration's name, description and image anew.
        /// </summary>
        public void UpdateView()
        {
            _lblName.Text = Configuration.Name;
            _lblDescription.Text = Configuration.Description;
            BackColor = _selected ? SystemColors.Highlight : SystemColors.Window;
            ForeColor = _selected ? SystemColors.HighlightText : SystemColors.WindowText;
            if (Parent is ConfigurationsTileLayoutPanel panel)
                _picture.Image = Configuration.IsNetwork
                    ? (_selected ? panel.Image32NetworkSelected : panel.Image32Network)
                    : (_selected ? panel.Image32LocalSelected : panel.Image32Local);
        }

        protected override void OnParentChanged(EventArgs e)
        {
            base.OnParentChanged(e);
            UpdateView();
        }
    }
}
