/*
 * Reads one cell from a DataRow by column name or integer index and converts it to a bool,
 * DateTime, decimal, int, uint or string. The reader returns the caller's default when the column
 * is missing, the column argument is neither string nor int, or the conversion fails.
 * isValidColumn and GetCellValue are shared by every reader, so changing which column types they
 * accept changes all of them.
 */
namespace IxviVex
{
    // Convert data from cells in a data row to simple types
    using System;
    using System.Data;
    using System.Net.NetworkInformation;
    using System.Globalization;

    class DataTables
    {
        /// <summary>
        /// Bool cells are returned directly. Int, decimal and double cells go straight to
        /// Converters.NumberToBoolean, and other integral and float cells are widened to double
        /// first. Any other cell is passed on as a string, where a non-string cell such as a
        /// DateTime becomes null through the as cast.
        /// </summary>
        public static bool ReadData_Bool(DataRow row, object column, bool defaultValue = false)
        {
            if (isValidColumn(row, column))
            {
                var cell = GetCellValue(row, column);
                // A DBNull cell is not null, so it is checked for separately and returns
                // defaultValue.
                if (cell != null)
                {
                    if (cell is bool)
                        return (bool)cell;
                    else if ((cell is int) || (cell is decimal) || (cell is double))
                        return Converters.NumberToBoolean(cell, defaultValue);
                    else if ((cell is long) || (cell is float) || (cell is short) || (cell is byte) || (cell is uint) || (cell is ulong) || (cell is ushort) || (cell is sbyte))
                        return Converters.NumberToBoolean(Convert.ToDouble(cell), defaultValue);
                    else if (cell is DBNull)
                        return defaultValue;
                    else
                        return Converters.StringToBoolean(cell as string, null, defaultValue);
                }
            }
            return defaultValue;
        }


        public static DateTime? ReadData_Date(DataRow row, object column, DateTime? defaultValue = null, string dateFormat = null)
        {
            if (isValidColumn(row, column))
            {
                var cell = GetCellValue(row, column);
                if (cell != null)
                {
                    if (cell is DateTime)
                    {
                        return (DateTime)cell;
                    }
                    else if (cell is double)
                    {
                        // A double cell is treated as an OLE Automation date, so 1.5 becomes noon
                        // on 31 December 1899.
                        return DateTime.FromOADate((double)cell);
                    }
                    DateTime result;
                    if (!(string.IsNullOrWhiteSpace(dateFormat)))
                    {
                        // With a format, parsing uses the en-AU culture and AssumeLocal; without
                        // one, TryParse uses the current culture. A DBNull cell gives empty text,
                        // which fails both and returns the default.
                        IFormatProvider culture = new CultureInfo("en-AU", true);
                        if (DateTime.TryParseExact(cell.ToString(), dateFormat, culture, System.Globalization.DateTimeStyles.AssumeLocal, out result))
                            return result;
                    }
                    else
                    {
                        if (DateTime.TryParse(cell.ToString(), out result))
                            return result;
                    }
                }
            }
            return defaultValue;
        }


        public static decimal? ReadData_Decimal(DataRow row, object column, decimal? defaultValue = null)
        {
            if (isValidColumn(row, column))
            {
                // Read a value from the row, but we must use object to account for the fact that values in a DataTable can be several different datatypes.
                object cell = GetCellValue(row, column);
                if (cell != null)
                {
                    if (cell is decimal)
                    {
                        return (decimal)cell;
                    }
                    // We didn't get a value, so try to work out what we've got instead...
                    decimal result;
                    if ((cell is int) || (cell is long) || (cell is short) || (cell is byte) || (cell is uint) || (cell is ulong) || (cell is ushort) || (cell is sbyte))
                        return Convert.ToDecimal(cell);
                    // Double and float cells are converted through their invariant round-trip "R"
                    // text and parsed back with NumberStyles.Float, which accepts exponent forms.
                    // A float 0.1f is widened first, so it yields 0.10000000149011612.
                    if (((cell is double) || (cell is float)) && decimal.TryParse(Convert.ToDouble(cell).ToString("R", CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out result))
                        return result;
                    string strCurrency = cell as string;
                    if (!(string.IsNullOrWhiteSpace(strCurrency)))
                    {
                        string currencySymbol = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol;
                        // Text that starts with the current culture's currency symbol goes to
                        // Converters.CurrencyToDecimal. Other text is parsed in the current
                        // culture after every percent sign is removed, so "15%" yields 15, not
                        // 0.15.
                        if (strCurrency.StartsWith(currencySymbol))
                            return Converters.CurrencyToDecimal(strCurrency.Trim());

                        if (decimal.TryParse(strCurrency.Replace("%",""), out result))
                            return result;
                    }

                }
            }
            return defaultValue;
        }


        public static int? ReadData_Int(DataRow row, object column, int? defaultValue = null)
        {
            if (isValidColumn(row, column))
            {
                object cell = GetCellValue(row, column);
                if (cell != null)
                {
                    if (cell is int)
                        return (int)cell;
                    int result;
                    // Other cells are parsed from their ToString text in the current culture. A
                    // double 3.0, whose text is "3", parses, while a decimal 3.5 or a DBNull
                    // returns the default.
                    if (int.TryParse(cell.ToString(), out result))
                        return result;
                }
            }
            return defaultValue;
        }


        public static uint? ReadData_UInt(DataRow row, object column, uint? defaultValue = null)
        {
            if (isValidColumn(row, column))
            {
                object cell = GetCellValue(row, column);
                if (cell != null)
                {
                    if (cell is uint)
                        return (uint)cell;
                    // A negative int skips this cast and falls through to parsing, which fails, so
                    // -1 returns the default.
                    if (cell is int && (int)cell >= 0)
                        return (uint)(int)cell;
                    uint result;
                    if (uint.TryParse(cell.ToString(), out result))
                        return result;
                }
            }
            return defaultValue;

        }

        public static string ReadData_String(DataRow row, object column, string defaultValue = null)
        {
            if (isValidColumn(row, column))
            {
                object cell = GetCellValue(row, column);
                // A DBNull cell becomes an empty string rather than defaultValue, because
                // DBNull.ToString returns empty; surrounding whitespace is trimmed.
                if (cell != null)
                    return cell.ToString().Trim();
            }
            return defaultValue;
        }



        /// <summary>
        /// Check if the column name or index is in the table
        /// </summary>
        /// <param name="data"></param>
        /// <param name="column">string | int</param>
        /// <returns></returns>
        private static bool isValidColumn(DataRow data, object column)
        {
            // Accepts only string names present in the table or int indexes below the column
            // count. Any other type, such as a long index, is rejected, and the readers then
            // return their default.
            if (column == null)
                return false;
            else if (column is string)
                return (data.Table.Columns.Contains(column as string));
            else if (column is int)
                return ((int)column < data.Table.Columns.Count);
            else
                return false;
        }


        /// <summary>
        /// Read the cell value by column name or index
        /// </summary>
        /// <param name="data">Row to read from</param>
        /// <param name="column">string | int</param>
        /// <returns>Cell value, or null if the column is not a name or index</returns>
        private static object GetCellValue(DataRow data, object column)
        {
            // A DBNull cell comes back as DBNull.Value, not null, so each reader handles it either
            // explicitly or through ToString.
            if (column == null)
                return null;
            else if (column is string)
                return data[column as string];
            else if (column is int)
                return data[(int)column];
            else
                return null;
        }
    }
}
