using System;
using System.Collections.Generic;
using Microsoft.VisualBasic.FileIO;
using System.IO;
using System.Data;
using System.Text;
using System.Windows.Forms;

namespace IxviVex
{
    public class ParseTextData
    {

        #region File import functions

        /// <summary>
        /// Import a text file into a datatable
        /// </summary>
        /// <param name="filename">The full path and filename of the file to import</param>
        /// <param name="fieldDelimiter">Character that separates each column in the file. Default is a comma</param>
        /// <param name="firstRowIsHeaders">If True the first row of the file will be used as column names</param>
        /// <returns>DataTable</returns>
        public static DataTable TextFileToDataTable(string filename, char fieldDelimiter = ',', bool firstRowIsHeaders = true, bool mismatchRowLengths = false)
        {
            FileStream inputStream = null;
            DataTable retVal = null;

            // A missing file gives null, not an empty table, so callers must check for null.
            if (File.Exists(filename))
            {
                // The mismatched path reads the whole file into memory with File.ReadAllLines
                // instead of streaming it.
                if (mismatchRowLengths == true) { retVal = ProcessFile_MissMatchedRows(filename, fieldDelimiter, firstRowIsHeaders); }
                else
                {
                    // If ProcessFile throws, this stream is never closed.
                    inputStream = new FileStream(filename, FileMode.Open, FileAccess.Read);
                    retVal = ProcessFile(inputStream, fieldDelimiter, firstRowIsHeaders);

                    try
                    {
                        inputStream.Close();
                    }
                    catch
                    {
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// Import a CSV file into a datatable
        /// </summary>
        /// <param name="filename">The full path and filename of the file to import</param>
        /// <param name="firstRowIsHeaders">If True the first row of the file will be used as column names</param>
        /// <returns>DataTable</returns>
        public static DataTable CSVFileToDataTable(string filename, bool firstRowIsHeaders = true, bool mismatchedRowLengths = false)
        {
            return TextFileToDataTable(filename, ',', firstRowIsHeaders, mismatchedRowLengths);
        }

        /// <summary>
        /// Read and parse an input file into a datatable
        /// </summary>
        /// <param name="inputStream">InputStream</param>
        /// <param name="fieldDelimiter">field delimiter - Default is a comma</param>
        /// <param name="firstRowIsHeaders">True to use the first row as column names</param>
        /// <returns>DataTable</returns>
        private static DataTable ProcessFile(Stream inputStream, char fieldDelimiter = ',', bool firstRowIsHeaders = true)
        {
            DataTable retVal, dt;
            TextFieldParser reader = null;
            string[] fields;
            string colName;
            bool hasHeaders;

            dt = new DataTable();

            try
            {
                reader = new TextFieldParser(inputStream);
                reader.TextFieldType = FieldType.Delimited;
                reader.SetDelimiters(fieldDelimiter.ToString());
                // Trimming applies to every field, so leading and trailing spaces in values are
                // lost on import.
                reader.TrimWhiteSpace = true;
                // ReadFields returns null on an empty file, which gives an empty table.
                fields = reader.ReadFields();
                if (fields == null) { return dt; }
                hasHeaders = firstRowIsHeaders;

                if (hasHeaders == true)
                {
                    foreach (string fie in fields)
                    {
                        colName = fie;

                        int i = 1;

                        // Duplicate headings get a numeric suffix so column names stay unique, for
                        // example "Name", "Name", "Name" become "Name", "Name (1)", "Name (2)".
                        // The loop keeps counting if a suffixed name is already taken.
                        while (dt.Columns.Contains(colName))
                        {
                            colName = string.Format("{0} ({1})", fie, i++);
                        }

                        dt.Columns.Add(colName, Type.GetType("System.String"));
                    }
                }
                else
                {
                    int m = 1;

                    foreach (string fie in fields)
                    {
                        dt.Columns.Add(string.Format("Column{0}", m++), Type.GetType("System.String"));
                    }

                    // Without headings the first record is data, so it is added as a row after the
                    // generic Column1..ColumnN names have been created.
                    dt.Rows.Add(fields);
                }

                while (!reader.EndOfData)
                {
                    fields = reader.ReadFields();
                    // Each record must have no more fields than the first row had columns, or
                    // Rows.Add throws. Use the mismatched-rows path for ragged files.
                    dt.Rows.Add(fields);
                }

                reader.Close();
            }
            finally
            {
                if (reader != null) { reader.Dispose(); }
            }

            retVal = dt;

            return retVal;
        }

        private static DataTable ProcessFile_MissMatchedRows(string filename, char fieldDelimiter = ',', bool firstRowIsHeaders = true)
        {
            DataTable dt = null;
            string[] lines = null, fields = null;
            int i = 0;
            bool hasHeaders;
            string[] fs;
            int m = 1;
            string colName;
            string cName;

            hasHeaders = false;

            dt = new DataTable();
            lines = File.ReadAllLines(filename);

            foreach (string line in lines)
            {
                fields = SepearateColumns(lines[i], fieldDelimiter);

                if (firstRowIsHeaders == true)
                {
                    if (i == 0)
                    {
                        // The heading row is split on the raw delimiter instead of through
                        // SepearateColumns, so a blank first line still yields one column with an
                        // empty name.
                        fs = lines[i].Split(fieldDelimiter);

                        foreach (string fie in fs)
                        {
                            colName = fie;

                            int j = 1;

                            while (dt.Columns.Contains(colName))
                            {
                                colName = string.Format("{0} ({1})", fie, j++);
                            }

                            dt.Columns.Add(colName, Type.GetType("System.String"));
                        }
                    }
                    else
                    {
                        // Blank or whitespace-only lines give an empty field array and are
                        // skipped. A row with more fields than there are columns adds columns
                        // for the extra fields before the row is added.
                        if (fields.Length > 0) { AddRaggedRow(dt, fields); }
                    }                    
                }
                else
                {
                    // The first line read sets the column count and is kept as a data row. Later
                    // lines add rows, and add columns when they hold more fields.
                    if (hasHeaders == false)
                    {
                        fs = fields;

                        foreach (string c in fs)
                        {
                            cName = string.Format("Column{0}", m++);
                            dt.Columns.Add(cName, Type.GetType("System.String"));
                        }

                        dt.Rows.Add(fields);
                        hasHeaders = true;
                    }
                    else
                    {
                        if (fields.Length > 0) { AddRaggedRow(dt, fields); }
                    }
                }

                i++;
            }

            return dt;
        }

        private static void AddRaggedRow(DataTable dt, string[] fields)
        {
            int n = dt.Columns.Count;

            while (dt.Columns.Count < fields.Length)
            {
                string cName = string.Format("Column{0}", ++n);
                if (!dt.Columns.Contains(cName)) { dt.Columns.Add(cName, Type.GetType("System.String")); }
            }

            dt.Rows.Add(fields);
        }

        private static string[] SepearateColumns(string line, char fieldDelimiter)
        {
            List<string> lst;
            bool goAdd;
            string[] retVal;

            lst = new List<string>();

            // Null, empty and whitespace-only lines give a zero-length array, which callers use to
            // skip the line.
            goAdd = !(string.IsNullOrWhiteSpace(line));

            if (goAdd == true)
            {
                // Quoted fields are read as on the TextFieldParser path. A line with unbalanced
                // quotes falls back to a plain split.
                using (TextFieldParser parser = new TextFieldParser(new StringReader(line)))
                {
                    parser.SetDelimiters(fieldDelimiter.ToString());
                    parser.HasFieldsEnclosedInQuotes = true;
                    parser.TrimWhiteSpace = false;
                    try { lst.AddRange(parser.ReadFields()); }
                    catch (MalformedLineException) { lst.AddRange(line.Split(new char[] { fieldDelimiter }, StringSplitOptions.None)); }
                }
            }

            retVal = lst.ToArray();

            return retVal;
        }

        /// <summary>
        /// Format a value for export in csv and txt formats.
        /// </summary>
        /// <param name="fieldValue">Field value.</param>
        /// <param name="removeRTFHTML">True to clean RTF and HTML from the value. Default of false leaves the text unchanged.</param>
        /// <returns></returns>
        private static string FormatStringValue(object fieldValue, bool removeRTFHTML = false)
        {
            // Null and empty values are written as an empty string.
            string retVal = "";
            string s;

            if (fieldValue != null)
            {
                s = fieldValue.ToString();

                if (!string.IsNullOrEmpty(s))
                {
                    if (removeRTFHTML == true)
                    {
                        retVal = ActLibrary.clean_Details(s);
                    }
                    else
                    {
                        retVal = s;
                    }

                    // Carriage returns become spaces so a value cannot start a new line on its
                    // own. Line feeds are kept, and callers quote values that hold a delimiter,
                    // a quote or a line feed.
                    if (!(string.IsNullOrWhiteSpace(retVal)))
                    {
                        retVal = retVal.Replace("\r", " ");
                    }                        
                }
            }

            return retVal;
        }

        internal static string QuoteField(string value, char fieldDelimiter)
        {
            if (value.IndexOf(fieldDelimiter) >= 0 || value.IndexOf('"') >= 0 || value.IndexOf('\n') >= 0 || value.IndexOf('\r') >= 0)
            {
                return "\"" + value.Replace("\"", "\"\"") + "\"";
            }

            return value;
        }
        #endregion

        #region Export Data Functions

        public static void DataGridViewToTextFile(System.Windows.Forms.DataGridView grid, string filename, char fieldDelimiter = ',', bool includeColumnHeadings = true)
        {
            StringBuilder sb = new StringBuilder();

            using (StreamWriter sw = new StreamWriter(filename))
            {
                try
                {
                    if (includeColumnHeadings == true)
                    {
                        foreach (DataGridViewColumn dataGridViewColumn in grid.Columns)
                        {
                            // A column named "Select" is always left out, both from the headings
                            // and from every row, so the columns stay aligned.
                            if (dataGridViewColumn.Name != "Select")
                            {
                                // Each field is prefixed with the delimiter and the first
                                // character is dropped with Substring(1) when the line is written.
                                // For example ",a,b" is written as "a,b".
                                sb.Append(string.Format("{0}{1}", fieldDelimiter, QuoteField(FormatStringValue(dataGridViewColumn.HeaderText, false), fieldDelimiter)));
                            }
                        }

                        if (sb.Length > 0) { sw.WriteLine(sb.ToString().Substring(1)); }
                    }

                    // The loop includes the grid's new-row placeholder when it is shown, which
                    // gives a line of empty fields.
                    foreach (DataGridViewRow dataGridViewRow in grid.Rows)
                    {
                        // Clearing the builder here also removes the heading text before the first
                        // row is built.
                        sb.Clear();

                        foreach (DataGridViewColumn dataGridViewColumn in grid.Columns)
                        {
                            if (dataGridViewColumn.Name != "Select")
                            {
                                sb.Append(string.Format("{0}{1}", fieldDelimiter, QuoteField(FormatStringValue(dataGridViewRow.Cells[dataGridViewColumn.Index].Value, false), fieldDelimiter)));
                            }
                        }

                        // A grid with only a "Select" column leaves the builder empty and writes
                        // no line at all.
                        if (sb.Length > 0) { sw.WriteLine(sb.ToString().Substring(1)); }
                    }
                }
                finally
                {
                    // The using block would dispose the writer anyway. This explicit close only
                    // repeats that.
                    sw.Close();
                }
            }
        }

        /// <summary>
        /// Build a string or column heading names for a datatable
        /// </summary>
        /// <param name="row">The datatable row containing the column headings to convert to a string</param>
        /// <param name="fieldDelimiter">The character used to separate the columns. Default is a comma.</param>
        /// <returns>string</returns>
        public static string DataColumnHeadingsToText(DataRow row, char fieldDelimiter = ',')
        {
            StringBuilder sb;
            string colName;

            sb = new StringBuilder();

            foreach (DataColumn dc in row.Table.Columns)
            {
                sb.AppendFormat("{0}{1}", fieldDelimiter, QuoteField(FormatStringValue(dc.ColumnName), fieldDelimiter));
            }

            // The row only gives access to its table, so the headings here match those of the
            // table overload.
            if (sb.Length > 0) { colName = sb.ToString().Substring(1); }
            else { colName = string.Empty; }

            return colName;
        }

        /// <summary>
        /// Build a string or column heading names for a datatable
        /// </summary>
        /// <param name="table">The datatable containing the columns to convert to a string</param>
        /// <param name="fieldDelimiter">The character used to separate the columns. Default is a comma.</param>
        /// <returns>string</returns>
        public static string DataColumnHeadingsToText(DataTable table, char fieldDelimiter = ',')
        {
            StringBuilder sb;

            sb = new StringBuilder();

            foreach (DataColumn dc in table.Columns)
            {
                sb.AppendFormat("{0}{1}", fieldDelimiter, QuoteField(FormatStringValue(dc.ColumnName), fieldDelimiter));
            }

            if (sb.Length > 0) { return sb.ToString().Substring(1); }
            else { return string.Empty; }
        }

        /// <summary>
        /// Turn a single datarow into a string
        /// </summary>
        /// <param name="row">The datarow to turn into a string</param>
        /// <param name="fieldDelimiter">The string used to delimit the fields. Default is a comma.</param>
        /// <param name="removeRTFHTML">Not used; values are always written unchanged.</param>   
        /// <returns>string</returns>
        public static string DataRowToText(DataRow row, char fieldDelimiter = ',', bool removeRTFHTML = false)
        {
            StringBuilder sb = new StringBuilder();

            foreach (DataColumn dc in row.Table.Columns)
            {
                sb.Append(string.Format("{0}{1}", fieldDelimiter, QuoteField(FormatStringValue(row[dc], false), fieldDelimiter)));
            }

            // A table with no columns makes Substring(1) throw on the empty builder.
            return sb.ToString().Substring(1);
        }

        /// <summary>
        /// Write a datatable to a file
        /// </summary>
        /// <param name="table">Datatable to output to the file</param>
        /// <param name="filename">The full path and filename of the output file</param>
        /// <param name="fieldDelimiter">The character used to separate the columns. Default is a comma.</param>
        /// <param name="includeColumnHeadings">True to include a heading to ID each column.</param>
        public static void DataTableToTextFile(DataTable table, string filename, char fieldDelimiter = ',', bool includeColumnHeadings = true)
        {
            // StreamWriter overwrites any existing file and writes UTF-8 without a byte order
            // mark.
            using (StreamWriter sw = new StreamWriter(filename))
            {
                try
                {
                    if (includeColumnHeadings == true)
                    {
                        string headings = DataColumnHeadingsToText(table, fieldDelimiter);
                        // A heading line that is blank or whitespace only is not written.
                        if (!(string.IsNullOrWhiteSpace(headings))) { sw.WriteLine(headings); }
                    }

                    foreach (DataRow row in table.Rows)
                    {
                        bool notEmpty;
                        string txt;

                        // Rows are written unchanged, whatever removeRTFHTML is set to.
                        txt = DataRowToText(row, fieldDelimiter, false);

                        notEmpty = !(string.IsNullOrWhiteSpace(txt));

                        // Rows whose text is whitespace only are left out. A row of empty fields
                        // with more than one column still contains delimiters and is written.
                        if (notEmpty == true)
                        {
                            sw.WriteLine(txt);
                        }
                    }
                }
                finally
                {
                    sw.Close();
                }
            }
        }
        #endregion
    }
}
