/*
 * One configuration of the manager: its name, description, base directory (path 1), four further
 * paths and the install file it was set up with.
 */
namespace Qualevia.Flex.ConfigurationManager
{
    internal class Configuration
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public string BasisDirectory { get; set; }
        public string Path2 { get; set; }
        public string Path3 { get; set; }
        public string Path4 { get; set; }
        public string Path5 { get; set; }
        public string InstallFile { get; set; }

        /// <summary>
        /// A configuration is a network one when its base directory is a network path.
        /// </summary>
        public bool IsNetwork
        {
            get { return BasisDirectory != null && (BasisDirectory.StartsWith("//") || BasisDirectory.StartsWith(@"\\")); }
        }
    }
}
