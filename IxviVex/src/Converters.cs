using System;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace IxviVex
{
    /// <summary>
    /// Converts stored values (RTF and HTML text, times, cells read from data tables) to plain
    /// values.
    /// </summary>
    public static class Converters
    {
        static readonly string[] trueStrings = { "yes", "y", "true", "t", "1", "on" };

        /// <summary>
        /// The text of an RTF document, as a rich text box reads it. Text that is not RTF is
        /// returned unchanged.
        /// </summary>
        public static string RTFToPlainText(string rtf)
        {
            if (string.IsNullOrWhiteSpace(rtf) || !rtf.StartsWith(@"{\rtf"))
                return rtf;
            using (RichTextBox box = new RichTextBox())
            {
                box.Rtf = rtf;
                return box.Text;
            }
        }

        /// <summary>
        /// Drops head, style and script blocks and every tag; line and paragraph breaks become new
        /// lines and entities are decoded.
        /// </summary>
        public static string HTMLToPlainText(string html)
        {
            if (string.IsNullOrWhiteSpace(html))
                return html;
            string text = Regex.Replace(html, @"<(head|style|script)\b.*?</\1\s*>", "", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            text = Regex.Replace(text, @"<!--.*?-->|<!DOCTYPE[^>]*>", "", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            text = Regex.Replace(text, @"<br\s*/?>|</p\s*>|</div\s*>|</tr\s*>|</li\s*>", Environment.NewLine, RegexOptions.IgnoreCase);
            text = Regex.Replace(text, @"<[^>]*>", "");
            text = WebUtility.HtmlDecode(text).Replace('\u00A0', ' ');
            return text.Trim();
        }

        /// <summary>
        /// RTF or HTML text as plain text (see ActLibrary.clean_Details); other text is unchanged.
        /// </summary>
        public static string ToPlainText(string formattedText)
        {
            return ActLibrary.clean_Details(formattedText);
        }

        /// <summary>
        /// The time as it reads in the given zone; a null zone leaves it unchanged.
        /// </summary>
        public static DateTime ChangeTimezone(DateTime dateTime, TimeZoneInfo timeZone)
        {
            if (timeZone == null)
                return dateTime;
            return TimeZoneInfo.ConvertTime(dateTime, timeZone);
        }

        /// <summary>
        /// The first letter of each word, upper case: "AUS Eastern Standard Time" gives "AEST".
        /// </summary>
        public static string ToInitials(string text)
        {
            if (string.IsNullOrWhiteSpace(text))
                return string.Empty;
            return new string(text.Split(new[] { ' ', '\t', '-' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(word => char.ToUpper(word[0])).ToArray());
        }

        /// <summary>
        /// Any non-zero number is true; a value that is not a number gives defaultValue.
        /// </summary>
        public static bool NumberToBoolean(object number, bool defaultValue)
        {
            try
            {
                return Convert.ToDecimal(number, CultureInfo.InvariantCulture) != 0;
            }
            catch (Exception)
            {
                return defaultValue;
            }
        }

        /// <summary>
        /// True when the text (trimmed, any case) is one of trueValues, or of yes/y/true/t/1/on
        /// when trueValues is null; a blank text gives defaultValue.
        /// </summary>
        public static bool StringToBoolean(string text, string[] trueValues, bool defaultValue)
        {
            if (string.IsNullOrWhiteSpace(text))
                return defaultValue;
            string value = text.Trim();
            return (trueValues ?? trueStrings).Any(t => string.Equals(t, value, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// A currency amount in the current culture ("$1,234.50", "($5.00)"); null when it does not
        /// parse.
        /// </summary>
        public static decimal? CurrencyToDecimal(string currency)
        {
            decimal result;
            if (decimal.TryParse(currency, NumberStyles.Currency, CultureInfo.CurrentCulture, out result))
                return result;
            return null;
        }
    }
}
