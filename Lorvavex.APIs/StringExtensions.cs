using System;
using System.IO;
using System.Linq;

namespace Lorvavex.APIs
{
    /// <summary>
    /// Conversions of the API: encoded ids from the routes, file names, and dates in the forms of
    /// the HTML inputs that show them (date, time and datetime-local).
    /// </summary>
    public static class StringExtensions
    {
        public static int DecNumber(this string encodedNumber)
        {
            return DrataVia.Library.Encryption.DecNumber(encodedNumber);
        }

        /// <summary>
        /// Characters a file name cannot hold (on this system) become "_", e.g. "Rules A/B" gives
        /// "Rules A_B".
        /// </summary>
        public static string CoerceValidFileName(this string fileName)
        {
            if (string.IsNullOrWhiteSpace(fileName)) return "export";
            char[] invalid = Path.GetInvalidFileNameChars();
            return new string(fileName.Trim().Select(c => invalid.Contains(c) ? '_' : c).ToArray());
        }

        public static string ToShortDate(this DateTime value)
        {
            return value.ToString("yyyy-MM-dd");
        }

        public static string ToShortTime(this DateTime value)
        {
            return value.ToString("HH:mm");
        }

        public static string ToShortDateTime(this DateTime value)
        {
            return value.ToString("yyyy-MM-ddTHH:mm");
        }

        /// <summary>
        /// No date (e.g. a repository not published) gives null.
        /// </summary>
        public static string ToShortDateTime(this DateTimeOffset? value)
        {
            return value.HasValue ? value.Value.LocalDateTime.ToShortDateTime() : null;
        }
    }
}
