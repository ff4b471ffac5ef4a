/*
 * Returns a display name for the running Windows release by mapping the NT version's major, minor
 * and build numbers to release names, and falls back to the raw version string on non-NT platforms
 * and on unknown major versions.
 */
using System;

namespace CyclopsLogger
{
    /// <summary>
    /// The name of the Windows version the program runs on, e.g. "Windows XP".
    /// </summary>
    public static class OSInfo
    {
        public static string Name
        {
            get
            {
                OperatingSystem os = Environment.OSVersion;
                if (os.Platform != PlatformID.Win32NT)
                    return os.VersionString;
                Version v = os.Version;
                // Without a compatibility manifest, Windows 8.1 and later report 6.2.
                switch (v.Major)
                {
                    case 5:
                        // Version 5.0 gives Windows 2000, and every other 5.x, such as 5.1 or 5.2,
                        // gives Windows XP.
                        return v.Minor == 0 ? "Windows 2000" : "Windows XP";
                    case 6:
                        switch (v.Minor)
                        {
                            case 0: return "Windows Vista";
                            case 1: return "Windows 7";
                            case 2: return "Windows 8";
                            // Any minor of 3 or above lands here, so 6.3 gives Windows 8.1.
                            default: return "Windows 8.1";
                        }
                    case 10:
                        // Windows 11 still reports major 10, so only the build separates them:
                        // build 22621 gives Windows 11, build 19045 gives Windows 10.
                        return v.Build >= 22000 ? "Windows 11" : "Windows 10";
                    default:
                        return os.VersionString;
                }
            }
        }
    }
}
