/*
 * Reports the version of the assembly that defines a given type.
 */
using System;

namespace Agent_Service
{
    public class AppUtils
    {
        public static string GetAppVersion(Type type)
        {
            var version = type.Assembly.GetName().Version;

            return string.Format("{0}.{1}.{2}", version.Major, version.Minor, version.Build);
        }
    }
}
