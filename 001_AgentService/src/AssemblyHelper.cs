using System.Security.Cryptography;

internal sealed class AssemblyHelper
{
    internal static uint ComputeStringHash(string s)
    {
        uint hash = 0;
        // FNV-1a: 2166136261 and 16777619 are a suggested offset basis and prime
        // multiplier for use with 32-bit hashes.
        if (s != null)
        {
            hash = 2166136261;
            for (int i = 0; i < s.Length; i++)
            {
                hash = (s[i] ^ hash) * 16777619;
            }
        }
        return hash;
    }
}
