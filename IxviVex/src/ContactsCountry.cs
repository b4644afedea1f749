/*
 * Builds lists of countries with dialling codes, read either from a comma-separated file or from
 * the dialling-rules registry key, and lists of countries with currency abbreviations, read from a
 * comma-separated file. Both types show as "Name [code]". The static helpers turn lists into
 * sorted observable string lists and pull the bracketed code back out of such a string.
 * Comparisons use only the country name.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;

using IxviVex;

namespace IxviVex
{
    public class Country : IComparable<Country>
    {
        private string name;
        private int code;

        public string CountryName
        {
            get { return name; }
            set { name = value; }
        }
        public int CountryCode
        {
            get { return code; }
            set { code = value; }
        }

        public Country(int countryCode, string name)
        {
            CountryCode = countryCode;

            this.CountryName = name;
        }

        /// <summary>
        /// Shown in lists as the name followed by the numeric code in brackets, e.g. "Xland [123]",
        /// which is the form ExtractCountryCode parses back.
        /// </summary>
        public string Display { get { return string.Format("{0} [{1}]", CountryName, CountryCode); } }
        public override string ToString() { return Display; }

        /// <summary>
        /// Reads a CSV file containing a list of countries and their corresponding access codes and returns a collection of Country objects.
        /// </summary>
        /// <param name="filename">The CSV file containing the countries and their codes.</param>
        /// <returns>List of Country objects.</returns>
        public static List<Country> CountryCodesFromCSVFile(string filename)
        {
            // A missing file, an unreadable table, no rows or fewer than two columns all give an
            // empty list rather than null.
            List<Country> countries = new List<Country>();
            if (System.IO.File.Exists(filename))
            {
                DataTable dt = ParseTextData.TextFileToDataTable(filename, ',', true, false);
                if (dt != null)
                {
                    if ((dt.Rows.Count > 0) && (dt.Columns.Count >= 2))
                    {
                        // Sorting the default view by the first column and copying it with ToTable
                        // makes the result come out in ascending name order.
                        dt.DefaultView.Sort = dt.Columns[0].ColumnName + " ASC";
                        DataTable dtOutput = dt.DefaultView.ToTable();
                        foreach (DataRow dr in dtOutput.Rows)
                        {
                            string country = DataTables.ReadData_String(dr, 0, null);
                            int? code = DataTables.ReadData_Int(dr, 1);

                            // Rows with a blank name or a code that does not read as an int are
                            // skipped silently.
                            if ((!string.IsNullOrWhiteSpace(country)) && (code.HasValue))
                                countries.Add(new Country(code.Value, country));
                        }
                    }
                }
            }
            return countries;
        }

        /// <summary>
        /// Reads each subkey under the dialling-rules key, taking its Territory value as the
        /// fallback name and its Base(Country) Code value as the code. Subkeys without a Territory
        /// value are left out.
        /// </summary>
        public static List<Country> CountryCodesFromRegistry(bool DISPLAY_LOAD_PROGRESS)
        {
            var registryLocation = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Communications\Phone Number Dialing Rules";
            var osv = System.Environment.OSVersion.Version; // major = 6 = Vista and up; 10 = Win 10
            if (osv.Major >= 6)
            {
                // Versions 6.2 and up, such as 10.0, take the WOW6432Node path; 6.1 keeps the
                // plain path. Older than 6 also keeps it.
                if ((osv.Major > 6) || (osv.Minor >= 2))
                {
                    registryLocation = @"SOFTWARE\WOW6432Node" + @"\Microsoft\Windows\CurrentVersion\Communications\Phone Number Dialing Rules";
                }
            }

            List<Country> countries = new List<Country>();

            if (WOW64.RegCanOpenKey(WOW64.RegHive.HKEY_LOCAL_MACHINE, WOW64.RegView.KEY_WOW64_64KEY, registryLocation, false))
            {
                string[] subKeys = WOW64.RegGetSubKeyNames(WOW64.RegHive.HKEY_LOCAL_MACHINE, WOW64.RegView.KEY_WOW64_64KEY, registryLocation);
                if ((subKeys != null) && (subKeys.Length > 0))
                {
                    ProgressForm pForm = null;
                    if (DISPLAY_LOAD_PROGRESS)
                    {
                        // The progress bar is sized to the subkey count and stepped once per
                        // subkey that has a Territory value.
                        pForm = new ProgressForm("Loading Country Dialling Codes from the Registry...", "", subKeys.Length);
                        pForm.Show();
                        pForm.Refresh();
                    }

                    foreach (string sk in subKeys)
                    {
                        string reg_key = registryLocation + "\\" + sk;
                        object reg_value = WOW64.RegGetValue(WOW64.RegHive.HKEY_LOCAL_MACHINE, WOW64.RegView.KEY_WOW64_64KEY, reg_key, "Territory");
                        if (reg_value != null)
                        {
                            if (pForm != null)
                                pForm.stepprogresbar((string)reg_value);
                            // Prefers a name from the resources keyed by the subkey name and falls
                            // back to the registry Territory text.
                            string alphacode = RegistryCountries.GetResourcedName(sk, (string)reg_value);
                            reg_value = WOW64.RegGetValue(WOW64.RegHive.HKEY_LOCAL_MACHINE, WOW64.RegView.KEY_WOW64_64KEY, reg_key, "Base(Country) Code");
                            // The cast expects the code value to come back as a boxed int.
                            int digitcode = (int)reg_value;
                            countries.Add(new Country(digitcode, alphacode));
                        }
                    }
                    // The form is closed only after every subkey has been read.
                    if (pForm != null)
                        pForm.Close();
                }
            }
            return countries;
        }

        /// <summary>
        /// Sorts the Display strings, so order follows the name text and not the numeric code; null
        /// or empty input yields an empty collection.
        /// </summary>
        public static ObservableCollection<string> CountryListToObservableStringList(List<Country> countries)
        {
            List<string> countryList = new List<string>();
            if ((countries != null) && (countries.Count > 0))
            {
                foreach (Country c in countries)
                {
                    countryList.Add(c.Display);
                }
                countryList.Sort();
            }
            return new ObservableCollection<string>(countryList);
        }

        /// <summary>
        /// Reverses Display: for "Xland [123]", '[' is at 6 and ']' at 10, so Substring(7, 3) gives
        /// "123". Blank input, no '[', no ']' or a non-numeric value inside the brackets all return
        /// 61.
        /// </summary>
        public static int ExtractCountryCode(string CountryNameCode)
        {
            if (string.IsNullOrWhiteSpace(CountryNameCode))
                return 61;
            bool hasCode = true;
            int ic = CountryNameCode.IndexOf('[');
            hasCode = (ic > -1);
            int io = CountryNameCode.IndexOf(']');
            string CODE = null;
            // With '[' missing, ic is -1 and the substring starts at 0, but hasCode already being
            // false makes the result 61 anyway.
            if (io > -1)
                CODE = CountryNameCode.Substring(ic + 1, io - ic - 1); // get rid of [-] characters

            int code;
            if ((!hasCode) || (!int.TryParse(CODE, out code)))
                return 61;
            return code;
        }

        /// <summary>
        /// Allows us to compare Countries, so lists can be sorted, searched, etc.
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public int CompareTo(Country other)
        {
            int result = 0; // same // +1 to make this after
            if (other != null)
            {
                if (other != this)
                    result = CountryName.CompareTo(other.CountryName); // '+' means greater
            }
            else
                result = 1; // after

            return result;
        }
    }

    /// <summary>
    /// Pairs a country name with a currency abbreviation, shown as "Name [ABC]" and ordered by name
    /// only.
    /// </summary>
    public class CountryCurrency : IComparable<CountryCurrency>
    {
        public string CountryName
        {
            get; set;
        }
        public string CurrencyAbbrev
        {
            get; set;
        }

        public string Display { get { return CountryName + " [" + CurrencyAbbrev + "]"; } }

        public CountryCurrency(string country, string currencyAbbrev)
        {
            this.CountryName = country;
            this.CurrencyAbbrev = currencyAbbrev;
        }

        public override string ToString() { return Display; }

        /// <summary>
        /// Allows us to compare Countries, so lists can be sorted, searched, etc.
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public int CompareTo(CountryCurrency other)
        {
            int result = 0; // same // +1 to make this after
            if (other != null)
            {
                if (other != this)
                    result = this.CountryName.CompareTo(other.CountryName); // '+' means greater
            }
            else
                result = 1; // after

            return result;
        }

        /// <summary>
        /// Reads a CSV file containing a list of countries and their corresponding currency abbreviations and returns a collection of CountryCurrency objects.
        /// </summary>
        /// <param name="filename">The CSV file containing the countries and their currencies.</param>
        /// <returns>List of CountryCurrency objects.</returns>
        public static List<CountryCurrency> CountryCurrenciesFromCSVFile(string filename)
        {
            List<CountryCurrency> countries = new List<CountryCurrency>();
            if (System.IO.File.Exists(filename))
            {
                DataTable dt = ParseTextData.TextFileToDataTable(filename, ',', true, false);
                if (dt != null)
                {
                    if ((dt.Rows.Count > 0) && (dt.Columns.Count >= 2))
                    {
                        dt.DefaultView.Sort = dt.Columns[0].ColumnName + " ASC";
                        DataTable dtOutput = dt.DefaultView.ToTable();
                        foreach (DataRow dr in dtOutput.Rows)
                        {
                            string country = DataTables.ReadData_String(dr, 0, null);
                            string currency = DataTables.ReadData_String(dr, 1, null);

                            if ((!string.IsNullOrWhiteSpace(country)) && (!string.IsNullOrWhiteSpace(currency)))
                                countries.Add(new CountryCurrency(country, currency));
                        }
                    }
                }
            }
            return countries;
        }

        /// <summary>
        /// For "Xland [ABC]" returns "ABC". Returns null for blank input or when either bracket is
        /// missing, so callers must check for null rather than get a default.
        /// </summary>
        public static string ExtractCurrencyCode(string CountryNameCurrencyCode)
        {
            if (string.IsNullOrWhiteSpace(CountryNameCurrencyCode))
                return null;
            bool hasCodes = true;
            int ic = CountryNameCurrencyCode.IndexOf('[');
            hasCodes = (ic > -1);
            int io = CountryNameCurrencyCode.IndexOf(']');
            string CODE = null;
            if (hasCodes && (io > -1))
                CODE = CountryNameCurrencyCode.Substring(ic + 1, io - ic - 1); // get rid of [-] characters

            return CODE;
        }

        /// <summary>
        /// Produces the Display strings in text order; null or empty input gives an empty
        /// collection.
        /// </summary>
        public static ObservableCollection<string> CountryCurrencyListToObservableStringList(List<CountryCurrency> countries)
        {
            List<string> countryList = new List<string>();
            if ((countries != null) && (countries.Count > 0))
            {
                foreach (CountryCurrency c in countries)
                {
                    countryList.Add(c.Display);
                }
                countryList.Sort();
            }
            return new ObservableCollection<string>(countryList);

        }
    }
}
