/*
 * A flow layout panel that holds configuration tiles and keeps one of them as the current
 * selection. It also offers icons for local and network setups, each in a normal and a selected
 * version.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Qualevia.Flex.ConfigurationManager
{
    internal class ConfigurationsTileLayoutPanel : FlowLayoutPanel
    {
        private ConfigTile _selectedTile;

        public event EventHandler SelectedTileChanged;

        public Image Image32LocalSelected { get; private init; }

        /// <summary>
        /// Callers outside the panel can only read the selection.
        /// </summary>
        public ConfigTile SelectedTile
        {
            get { return _selectedTile; }
        }

        public Image Image32Local { get; private init; }

        public Image Image32Network { get; private init; }

        public Image Image32NetworkSelected { get; private init; }

        public ConfigurationsTileLayoutPanel()
        {
            Image32Local = Placeholder(Color.SteelBlue);
            Image32LocalSelected = Placeholder(Color.Navy);
            Image32Network = Placeholder(Color.SeaGreen);
            Image32NetworkSelected = Placeholder(Color.DarkGreen);
        }

        /// <summary>
        /// A blank 32x32 image of one colour, standing for the missing art.
        /// </summary>
        private static Image Placeholder(Color color)
        {
            Bitmap image = new Bitmap(32, 32);
            using (Graphics graphics = Graphics.FromImage(image))
                graphics.Clear(color);
            return image;
        }

        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            e.Control.Click += Tile_Click;
        }

        protected override void OnControlRemoved(ControlEventArgs e)
        {
            base.OnControlRemoved(e);
            e.Control.Click -= Tile_Click;
            if (e.Control == _selectedTile)
            {
                _selectedTile = null;
                SelectedTileChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Clicking a tile makes it the selection.
        /// </summary>
        private void Tile_Click(object sender, EventArgs e)
        {
            if (_selectedTile != null)
                _selectedTile.Selected = false;
            _selectedTile = (ConfigTile)sender;
            _selectedTile.Selected = true;
            SelectedTileChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
