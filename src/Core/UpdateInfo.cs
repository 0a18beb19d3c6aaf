/*
 * Describes a program update offered by the update server: its version and release notes.
 * IsNewer compares the offered version with the running one (AppConfig.AppVersion).
 */
using System;

namespace Zenretra.Core
{
    public class UpdateInfo
    {
        public string Version;
        /// <summary>
        /// Release notes; may be null.
        /// </summary>
        public string Notes;

        /// <summary>
        /// True when Version is a valid version above the running program's; an unreadable
        /// version is never newer.
        /// </summary>
        public bool IsNewer
        {
            get
            {
                System.Version offered, current;
                if (!System.Version.TryParse((Version ?? string.Empty).Trim(), out offered)) return false;
                if (!System.Version.TryParse(AppConfig.AppVersion, out current)) return false;
                // Compared on three parts, as AppVersion has them: "1.4" and "1.4.0" are the same.
                return new System.Version(offered.Major, offered.Minor, Math.Max(0, offered.Build))
                    > new System.Version(current.Major, current.Minor, Math.Max(0, current.Build));
            }
        }
    }
}
