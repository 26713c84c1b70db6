/*
 * Authorization modes: -1 for none, then 0 for FP and 1 for PIN.
 */
namespace Agent_Service.Enumeration
{
    internal enum AuthorizeType
    {
        Authorize_None = -1,
        Authorize_FP,
        Authorize_PIN,
    }
}
