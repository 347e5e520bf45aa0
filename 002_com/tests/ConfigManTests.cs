/*
 * Behind the licence check: the configuration manager's windows, created directly,
 * over an INI file in a temp folder, read and written through the kernel32 stand-in.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Qualevia.Flex.ConfigurationManager;
using Xunit;

namespace ConfigMan.Tests
{
    public class ConfigManTests : IDisposable
    {
        private readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "configman-" + Guid.NewGuid().ToString("N"))).FullName;

        private string Ini => Path.Combine(_dir, "ConfigMan.ini");

        public void Dispose()
        {
            foreach (Form form in Application.OpenForms.Cast<Form>().Where(form => form is frmConfigMan || form is frmAddConfig).ToArray())
                form.Dispose();
            Directory.Delete(_dir, true);
        }

        private static T Find<T>(Control form, string name) where T : Control => (T)form.Controls.Find(name, true).Single();

        private static ToolStripItem Menu(Form form, string name) => Find<ToolStrip>(form, "toolStrip1").Items[name];

        private static ConfigTile[] Tiles(Form form) => Find<ConfigurationsTileLayoutPanel>(form, "selectableFlowLayoutPanel1").Controls.Cast<ConfigTile>().ToArray();

        private static T Shown<T>(T form) where T : Form
        {
            form.Show();
            Application.DoEvents();
            return form;
        }

        /// <summary>
        /// Runs open, and onModal on the window (dialog or message box) that it opens modally.
        /// </summary>
        private static void WithModal(Action open, Action<Form> onModal)
        {
            Form[] before = Application.OpenForms.Cast<Form>().ToArray();
            bool seen = false;
            using (Timer timer = new Timer { Interval = 50 })
            {
                timer.Tick += (sender, e) =>
                {
                    Form modal = Application.OpenForms.Cast<Form>().FirstOrDefault(form => !before.Contains(form) && form.Visible);
                    if (modal == null)
                        return;
                    timer.Stop();
                    seen = true;
                    onModal(modal);
                };
                timer.Start();
                open();
            }
            Assert.True(seen, "no modal window opened");
        }

        private void Save(params Configuration[] configs)
        {
            ConfigService service = new ConfigService(Ini);
            foreach (Configuration config in configs)
                service.Add(config);
            service.Save();
        }

        [Fact]
        public void AddedConfigurationBecomesSelectedTileAndSurvivesSaveAndNewWindow()
        {
            frmConfigMan form = Shown(new frmConfigMan(new ConfigService(Ini)));
            WithModal(() => ((ToolStripDropDownItem)Menu(form, "mnuItemNew")).DropDownItems["mnuItemNewExisting"].PerformClick(), dialog =>
            {
                Assert.False(Find<TextBox>(dialog, "txtInstallPath").Visible);
                Find<TextBox>(dialog, "txtConfigName").Text = "Site A";
                Find<TextBox>(dialog, "txtDescription").Text = "First";
                Find<TextBox>(dialog, "txtBasisDir").Text = _dir;
                Find<Button>(dialog, "btnAddNew").PerformClick();
            });
            Assert.True(Assert.Single(Tiles(form)).Selected);
            Assert.Equal("Site A", Find<TextBox>(form, "txtName").Text);
            Menu(form, "mnuItemSave").PerformClick();
            form.Close();

            frmConfigMan again = Shown(new frmConfigMan(new ConfigService(Ini)));
            Configuration loaded = Assert.Single(Tiles(again)).Configuration;
            Assert.Equal(("Site A", "First", _dir), (loaded.Name, loaded.Description, loaded.BasisDirectory));
        }

        [Fact]
        public void ApplyRefusesMissingFolderAndKeepsOldValue()
        {
            Save(new Configuration { Name = "A", BasisDirectory = _dir });
            frmConfigMan form = Shown(new frmConfigMan(new ConfigService(Ini)));
            ConfigTile tile = Assert.Single(Tiles(form));
            tile.PerformClick();
            TextBox name = Find<TextBox>(form, "txtName"), path4 = Find<TextBox>(form, "txtPath4");
            Assert.True(name.ReadOnly);
            Menu(form, "mnuItemEdit").PerformClick();
            Assert.False(name.ReadOnly);

            name.Text = "B";
            path4.Text = Path.Combine(_dir, "missing");
            WithModal(() => Menu(form, "mnuItemApply").PerformClick(), box => box.Close());
            Assert.Equal(("A", ""), (tile.Configuration.Name, tile.Configuration.Path4));

            path4.Text = Directory.CreateDirectory(Path.Combine(_dir, "sub")).FullName;
            Menu(form, "mnuItemApply").PerformClick();
            Assert.Equal(("B", path4.Text), (tile.Configuration.Name, tile.Configuration.Path4));
            Assert.True(name.ReadOnly);
        }

        [Fact]
        public void DeleteRemovesTileAndAfterSaveTheIniEntry()
        {
            Save(new Configuration { Name = "A", BasisDirectory = _dir }, new Configuration { Name = "B", BasisDirectory = _dir });
            frmConfigMan form = Shown(new frmConfigMan(new ConfigService(Ini)));
            Tiles(form)[0].PerformClick();
            Menu(form, "mnuItemDelete").PerformClick();
            Assert.Equal("B", Assert.Single(Tiles(form)).Configuration.Name);
            Assert.Equal("", Find<TextBox>(form, "txtName").Text);

            Menu(form, "mnuItemSave").PerformClick();
            Assert.Equal("B", Assert.Single(new ConfigService(Ini).Configurations).Name);
            Assert.DoesNotContain("[Config2]", File.ReadAllText(Ini));
        }

        [Theory]
        [InlineData(" ", true, false)]
        [InlineData("A", false, false)]
        [InlineData("A", true, true)]
        public void AddNewRefusesEmptyNameMissingFolderOrMissingInstallFile(string name, bool folderExists, bool withInstall)
        {
            ConfigService service = new ConfigService(Ini);
            frmAddConfig dialog = Shown(new frmAddConfig(service, withInstall));
            Find<TextBox>(dialog, "txtConfigName").Text = name;
            Find<TextBox>(dialog, "txtBasisDir").Text = folderExists ? _dir : Path.Combine(_dir, "missing");
            Find<TextBox>(dialog, "txtInstallPath").Text = Path.Combine(_dir, "setup.sh");
            WithModal(() => Find<Button>(dialog, "btnAddNew").PerformClick(), box => box.Close());
            Assert.Equal((DialogResult.None, null, 0), (dialog.DialogResult, dialog.NewConfig, service.Configurations.Count));

            Find<Button>(dialog, "btnClose").PerformClick();
            Assert.Equal((DialogResult.Cancel, null), (dialog.DialogResult, dialog.NewConfig));
        }

        [Fact]
        public void AddNewWithInstallRunsInstallFileInBaseDirectoryFirst()
        {
            string setup = Path.Combine(_dir, "setup.sh"), basis = Directory.CreateDirectory(Path.Combine(_dir, "site")).FullName;
            File.WriteAllText(setup, "#!/bin/sh\necho done > installed.txt\n");
            Process.Start("chmod", "+x \"" + setup + "\"").WaitForExit();
            ConfigService service = new ConfigService(Ini);
            frmAddConfig dialog = Shown(new frmAddConfig(service, true));
            Find<TextBox>(dialog, "txtConfigName").Text = "Installed";
            Find<TextBox>(dialog, "txtBasisDir").Text = basis;
            Find<TextBox>(dialog, "txtInstallPath").Text = setup;
            Find<Button>(dialog, "btnAddNew").PerformClick();

            Assert.True(File.Exists(Path.Combine(basis, "installed.txt")));
            Assert.Equal(DialogResult.OK, dialog.DialogResult);
            Assert.Same(dialog.NewConfig, Assert.Single(service.Configurations));
            Assert.Equal(setup, dialog.NewConfig.InstallFile);
        }

        [Fact]
        public void TileShowsLocalOrNetworkImageInSelectedVersionWhileSelected()
        {
            ConfigurationsTileLayoutPanel panel = new ConfigurationsTileLayoutPanel();
            ConfigTile local = new ConfigTile(new Configuration { Name = "L", BasisDirectory = "/srv/site" });
            ConfigTile network = new ConfigTile(new Configuration { Name = "N", BasisDirectory = @"\\server\share" });
            ConfigTile slashes = new ConfigTile(new Configuration { Name = "S", BasisDirectory = "//server/share" });
            panel.Controls.AddRange(new Control[] { local, network, slashes });
            int changed = 0;
            panel.SelectedTileChanged += (sender, e) => changed++;
            Func<ConfigTile, System.Drawing.Image> image = tile => tile.Controls.OfType<PictureBox>().Single().Image;

            network.PerformClick();
            Assert.Equal((network, 1), (panel.SelectedTile, changed));
            Assert.Equal(new[] { panel.Image32Local, panel.Image32NetworkSelected, panel.Image32Network }, new[] { local, network, slashes }.Select(image));
            local.PerformClick();
            Assert.Equal(new[] { panel.Image32LocalSelected, panel.Image32Network }, new[] { local, network }.Select(image));
        }
    }
}
