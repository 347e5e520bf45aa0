/*
 * Reads and writes key/value pairs in the sections of the INI file named by Path. It does this
 * through two kernel32 profile functions imported with Unicode strings.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace Qualevia.Common;

internal class IniFile
{
    private string EXE = "";
    public string Path { get; private init; }

    /// <summary>
    /// Copies the value of Key in Section into RetVal, at most Size characters including the
    /// terminator, and returns how many characters it copied. Default is copied instead when the
    /// key is absent.
    /// </summary>
    [DllImport("kernel32", CharSet = CharSet.Unicode)]
    private static extern int GetPrivateProfileString(string Section,
                                                      string Key,
                                                      string Default,
                                                      StringBuilder RetVal,
                                                      int Size,
                                                      string FilePath);

    /// <summary>
    /// Writes Value under Key in Section, creating the section or file as needed.
    /// </summary>
    [DllImport("kernel32", CharSet = CharSet.Unicode)]
    private static extern long WritePrivateProfileString(string Section,
                                                         string Key,
                                                         string Value,
                                                         string FilePath);
}
