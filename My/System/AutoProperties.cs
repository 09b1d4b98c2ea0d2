/*
 * Static helpers that forward date and text formatting to the DrataVia.Library routines and add
 * local null defaulting and truncation for strings. ClearString, ReturnValue and GetMaxLengthValue
 * are extension methods; the others are called as plain static methods.
 */
namespace System
{
    using Microsoft.VisualBasic.CompilerServices;

    [StandardModule()]
    public sealed class DateExtensions
    {
        public static string ToShortDate(DateTime aDate)
        {
            return global::DrataVia.Library.DateTime.ToShortDate(aDate);
        }
    }


    [StandardModule()]
    public static class StringExtensions
    {
        public static string RemoveAccents(string aString)
        {
            return global::DrataVia.Library.Text.RemoveAccents(aString);
        }

        public static string ClearString(this string aString)
        {
            return global::DrataVia.Library.Text.ClearString(aString);
        }

        public static string HTMLEncodeChars(string aString)
        {
            return global::DrataVia.Library.Text.HTMLEncodeChars(aString);
        }

        public static string HTMLEncode(string aString)
        {
            return global::DrataVia.Library.Text.HTMLEncode(aString);
        }

        /// <summary>
        /// Only null is replaced, with an empty string; empty or whitespace input comes back
        /// unchanged.
        /// </summary>
        public static string ReturnValue(this string aString)
        {
            return aString ?? string.Empty;
        }

        public static string ReturnValue(this string aString, string defaultValue)
        {
            return aString ?? defaultValue;
        }

        /// <summary>
        /// Null, empty or whitespace input gives an empty string, and a length of zero or less
        /// returns the text whole; for example, "abcdef" with 3 gives "abc".
        /// </summary>
        public static string GetMaxLengthValue(this string aString, int length)
        {
            return !string.IsNullOrWhiteSpace(aString) ? length > 0 && aString.Length > length ? aString.Substring(0, length) : aString : string.Empty;
        }
    }
}
