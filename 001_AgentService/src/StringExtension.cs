/*
 * Extension methods that re-encode strings between UTF-8 and code page 874, the Windows Thai page
 * based on TIS-620. ConvertEncoding encodes with the source encoding, converts the bytes and
 * decodes with the target. The overloads that take actualSourceEncoding first reinterpret the text
 * through ConvertEncodingUnknownToActual, to repair strings decoded with the wrong code page.
 */
using System;
using System.Text;

namespace Agent_Service
{
    public static class StringExtension
	{
        public static string ConvertEncodingUTF8toTIS620(this string source)
        {
            return ConvertEncoding(source, System.Text.Encoding.UTF8, System.Text.Encoding.GetEncoding(874));
        }

        public static string ConvertEncodingUTF8toTIS620(this string source, System.Text.Encoding actualSourceEncoding)
        {
            string decodedSource = ConvertEncodingUnknownToActual(source, actualSourceEncoding);
            return ConvertEncoding(decodedSource, System.Text.Encoding.UTF8, System.Text.Encoding.GetEncoding(874));
        }

        public static string ConvertEncodingTIS620toUTF8(this string source)
        {
            return ConvertEncoding(source, System.Text.Encoding.GetEncoding(874), System.Text.Encoding.UTF8);
        }

        public static string ConvertEncodingTIS620toUTF8(this string source, System.Text.Encoding actualSourceEncoding)
        {
            string decodedSource = ConvertEncodingUnknownToActual(source, actualSourceEncoding);
            return ConvertEncoding(decodedSource, System.Text.Encoding.GetEncoding(874), System.Text.Encoding.UTF8);
        }

        /// <summary>
        /// Because .NET strings are UTF-16, a representable character survives unchanged; for
        /// example, Thai ก becomes one byte in 874, three in UTF-8, and decodes back to ก. Only
        /// characters missing from an encoding are altered, by that encoding's replacement
        /// fallback.
        /// </summary>
        public static string ConvertEncoding(this string source , System.Text.Encoding sourceEncoding, System.Text.Encoding targetEncoding)
        {
            byte[] bytes = sourceEncoding.GetBytes(source);
            byte[] newBytes = Encoding.Convert(sourceEncoding, targetEncoding, bytes);

            return targetEncoding.GetString(newBytes);
        }

        /// <summary>
        /// Encoding.Default is the system ANSI code page on .NET Framework. Re-encoding with it
        /// recovers the original bytes only if the string was first decoded with that same page.
        /// </summary>
        public static string ConvertEncodingUnknownToActual(this string source, System.Text.Encoding actualSourceEncoding)
        {
            byte[] bytes = System.Text.Encoding.Default.GetBytes(source);

            return actualSourceEncoding.GetString(bytes);
        }
    }
}
