using System;
using System.IO;

namespace TelroLix.Helpers
{
    /// <summary>
    /// Locations of a program's shared data. The program data folder of an application is
    /// CommonApplicationData\appName unless ProgramDataFolderOverride names another folder (a
    /// writable root for runs and tests), which then stands for it.
    /// </summary>
    public static class SpecialFolderHelper
    {
        public static string ProgramDataFolderOverride { get; set; }

        public static string GetProgramDataFolder(string appName)
        {
            if (!string.IsNullOrEmpty(ProgramDataFolderOverride))
                return ProgramDataFolderOverride;
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), appName);
        }
    }
}
