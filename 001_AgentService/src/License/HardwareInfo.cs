/*
 * Queries WMI's Win32_BaseBoard class and returns the trimmed serial of the first board that
 * reports one, or null when none does; the licence code hashes this value.
 */
using System.Management;

namespace Agent_Service.License
{
    public class HardwareInfo
    {
        public static string getMainboardSerialNo()
        {
            ManagementObjectSearcher searcher = new ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BaseBoard");

            foreach (ManagementObject mo in searcher.Get())
            {
                if (mo["SerialNumber"] != null)
                    return mo["SerialNumber"].ToString().Trim();
            }

            return null;
        }
    }
}
