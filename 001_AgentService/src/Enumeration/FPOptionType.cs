/*
 * FP option values: -1 for none, then 0, 1 and 2 in declaration order.
 */
namespace Agent_Service.Enumeration
{
    internal enum FPOptionType
    {
        Option_None = -1,
        Option_1,
        Option_2,
        Option_1_2,
    }
}
