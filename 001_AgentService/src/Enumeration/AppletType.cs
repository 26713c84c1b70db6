/*
 * Byte-sized applet codes from 0 to 6 that tag every SMCLayout group.
 */
namespace Agent_Service.Enumeration
{
    internal enum AppletType : byte
    {
        Applet_ADM = 0x00,
        Applet_MOI,
        Applet_MOI2,
        Applet_MOI3,
        Applet_MOI4,
        Applet_MOI5,
        Applet_NHSO,
    }
}
