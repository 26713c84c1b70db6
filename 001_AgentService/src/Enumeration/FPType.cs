/*
 * FP selector values: -1 for none, 0 for FP_1 and 1 for FP_2.
 */
namespace Agent_Service.Enumeration
{
    internal enum FPType
    {
        FP_None = -1,
        FP_1,
        FP_2,
    }
}
