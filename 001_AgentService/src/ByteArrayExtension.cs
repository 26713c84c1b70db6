/*
 * Adds an extension method that encodes a byte array as Base64 text.
 */
using System;

namespace Agent_Service
{
    public static class ByteArrayExtension
    {
        public static string ConvertToBase64String(this byte[] source)
        {
            return Convert.ToBase64String(source);
        }
    }
}
