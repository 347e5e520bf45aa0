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
    }
}
