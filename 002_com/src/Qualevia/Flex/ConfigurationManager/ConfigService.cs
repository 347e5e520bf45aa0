/*
 * Keeps the configurations in the INI file, their number under Count in the section
 * Configurations and each in a section of its own (Config1, Config2, ...).
 */
using System.Collections.Generic;
using Qualevia.Common;

namespace Qualevia.Flex.ConfigurationManager
{
    internal class ConfigService
    {
        private readonly IniFile _ini;

        public List<Configuration> Configurations { get; } = new List<Configuration>();

        /// <summary>
        /// Loads the configurations of the INI file at iniPath, or of the program's own INI file.
        /// </summary>
        public ConfigService(string iniPath = null)
        {
            _ini = new IniFile(iniPath);
            int.TryParse(_ini.Read("Count", "Configurations"), out int count);
            for (int i = 1; i <= count; i++)
            {
                string section = "Config" + i;
                Configurations.Add(new Configuration
                {
                    Name = _ini.Read("Name", section),
                    Description = _ini.Read("Description", section),
                    BasisDirectory = _ini.Read("BasisDirectory", section),
                    Path2 = _ini.Read("Path2", section),
                    Path3 = _ini.Read("Path3", section),
                    Path4 = _ini.Read("Path4", section),
                    Path5 = _ini.Read("Path5", section),
                    InstallFile = _ini.Read("InstallFile", section)
                });
            }
        }

        public void Add(Configuration config)
        {
            Configurations.Add(config);
        }

        public void Delete(Configuration config)
        {
            Configurations.Remove(config);
        }

        /// <summary>
        /// Writes every configuration to the INI file and removes the sections of deleted ones.
        /// </summary>
        public void Save()
        {
            int.TryParse(_ini.Read("Count", "Configurations"), out int count);
            _ini.Write("Count", Configurations.Count.ToString(), "Configurations");
            int i = 0;
            foreach (Configuration config in Configurations)
            {
                string section = "Config" + ++i;
                _ini.Write("Name", config.Name, section);
                _ini.Write("Description", config.Description, section);
                _ini.Write("BasisDirectory", config.BasisDirectory, section);
                _ini.Write("Path2", config.Path2, section);
                _ini.Write("Path3", config.Path3, section);
                _ini.Write("Path4", config.Path4, section);
                _ini.Write("Path5", config.Path5, section);
                _ini.Write("InstallFile", config.InstallFile, section);
            }
            while (i < count)
                _ini.DeleteSection("Config" + ++i);
        }
    }
}
