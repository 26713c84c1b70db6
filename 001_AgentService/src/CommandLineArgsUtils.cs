/*
 * Checks whether exact flags appear among the process's command-line arguments.
 */
using System;

namespace Agent_Service
{
    public class CommandLineArgsUtils
    {
        public static bool IsDebug() => FindCommandLineArgs("--debug");

        [Obsolete("Method นี้ถูกยกเลิก เนื่องจากยกเลิกการเรียกใช้งานผ่าน URI Scheme")]
        public static bool IsStartWithAgentProtocol() => FindCommandLineArgs("agent:start");

        /// <summary>
        /// Matching is exact and case-sensitive, and the array's first element is the executable
        /// path.
        /// </summary>
        private static bool FindCommandLineArgs(string arg) =>
            (Array.IndexOf(Environment.GetCommandLineArgs(), arg) == -1) ? false : true;
    }
}
