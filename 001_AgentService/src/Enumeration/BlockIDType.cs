/*
 * Byte-sized block numbers 0 and 1 that tag each layout group.
 */
namespace Agent_Service.Enumeration
{
    internal enum BlockIDType : byte
    {
        BlockID0 = 0x00,
        BlockID1,
    }
}
