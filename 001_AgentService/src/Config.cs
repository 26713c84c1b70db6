/*
 * Holds process-wide settings as mutable static fields, read and changed without an instance.
 */
using System.Collections.Generic;

namespace Agent_Service
{
    public class Config
    {
        /// <summary>
        /// The constructor does nothing, since every member is static.
        /// </summary>
        public Config()
        {
        }

        public static bool EnableLicense = true;
        public static string LicenseFile = "839b7128357b81be9a57bd6ee82e1ba3801a3be6c107bd76e6ff6054ba16d797";
        public static string SerialPrefix = "Kamnan";

        public static string LogFileName = "debug.log";

        /// <summary>
        /// Every listed component starts disabled, and keys are matched with the default
        /// case-sensitive ordinal comparison.
        /// </summary>
        public static Dictionary<string, bool> ComponentList = new Dictionary<string, bool>
        {
            {"About", false},
            {"Sample", false},
            {"Smart Card (Public read)", false},
            {"Smart Card (Verify)", false},
            {"AMI", false}
        };
    }
}
