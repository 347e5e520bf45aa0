/*
 * Reads and writes key/value pairs in the sections of the INI file named by Path. It does this
 * through two kernel32 profile functions imported with Unicode strings.
 */
using System;
using System.Reflection;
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

    /// <summary>
    /// Uses the INI file at IniPath, or else the program's name with .ini beside the program.
    /// </summary>
    public IniFile(string IniPath = null)
    {
        EXE = Assembly.GetExecutingAssembly().GetName().Name;
        Path = System.IO.Path.GetFullPath(IniPath ?? System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, EXE + ".ini"));
    }

    /// <summary>
    /// Returns the value of Key in Section, or an empty string when it is absent.
    /// </summary>
    public string Read(string Key, string Section)
    {
        var RetVal = new StringBuilder(1024);
        GetPrivateProfileString(Section, Key, "", RetVal, RetVal.Capacity, Path);
        return RetVal.ToString();
    }

    public void Write(string Key, string Value, string Section)
    {
        WritePrivateProfileString(Section, Key, Value, Path);
    }

    public void DeleteSection(string Section)
    {
        WritePrivateProfileString(Section, null, null, Path);
    }
}
