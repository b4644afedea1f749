namespace IxviVex
{
    // Classes to hold Country lookups for PRINOLIO
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.IO;
    using System.Linq;
    using System.Data;
    using Act.Framework.PickLists;
    using Act.UI;
    using Act.Framework;
    using Act.Framework.Database;
    using Microsoft.Win32;
    using IxviVex;

    /// <summary>
    /// Orders by CountryName only, so two entries with the same name compare equal even when their
    /// codes differ.
    /// </summary>
    public class Country : IComparable<Country>
    {
        public string   CountryName { get; set; }
        public int      CountryCode { get; set; }

        public Country(int countryCode, string name)
        {
            CountryCode = countryCode;
            CountryName = name;
        }

        public string Display
        {
            get => $"{CountryName} [{CountryCode}]";
        }
        

        public override string ToString()
        {
            return Display;
        }

        /// <summary>
        /// Retrieve list of Countries and their respective phone codes from a comma-delimited file
        /// where the first field (index 0) is the country name, and the second field (index 1) is the phone code
        /// </summary>
        /// <param name="filename">Comma-delimited file to read from</param>
        /// <returns>List of Country-Code objects, sorted by the name of the country</returns>
        public static List<Country> CountryCodesFromCSVFile(string filename)
        {
            var CountryCodes = new List<Country>();

            if (File.Exists(filename))
            {
                // The first line is taken as a header, so the data starts on the second line of
                // the file.
                DataTable CountryData = ParseTextData.TextFileToDataTable(filename, ',', HAS_HEADER: true, TRIM_WHITESPACE: false);
                // Files with no data rows or fewer than two columns give an empty list instead of
                // an exception.
                if ((CountryData != null) && (CountryData.Rows.Count > 0) && (CountryData.Columns.Count >= 2))
                {
                    // Sort the table by Title before using
                    CountryData.DefaultView.Sort = CountryData.Columns[0].ColumnName + " asc";
                    // ToTable copies the rows in the view's sort order; iterating CountryData.Rows
                    // directly would ignore the sort.
                    DataTable permissionsSortedByTitle = CountryData.DefaultView.ToTable();

                    foreach (DataRow dr in permissionsSortedByTitle.Rows)
                    {
                        string name = DataTables.ReadData_String(dr, 0);
                        // A code that is not a whole number comes back null, and the row is
                        // dropped rather than added with a guessed code.
                        int? code = DataTables.ReadData_Int(dr, 1);
                        if ((!string.IsNullOrWhiteSpace(name)) && code.HasValue)
                            CountryCodes.Add(new Country((int)code, name));
                    }
                }
            }

            return CountryCodes;
        }

        /// <summary>
        /// Pull the list of Country codes from Windows registry
        /// </summary>
        /// <param name="DISPLAY_LOAD_PROGRESS">Display the ProgressForm while loading the data</param>
        /// <returns>List of Countries and their respective Country codes</returns>
        public static List<Country> CountryCodesFromRegistry(bool DISPLAY_LOAD_PROGRESS)
        {
            // Windows XP and earlier have a different registry key for Telephony (registered tapi support - RegisteredTAPI)
            string REG_TELEPHONY = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Telephony\Country List";
            // The key name changed on Windows 8 / Server 2012, which report version 6.2. The check
            // accepts 6.2 and any later version, such as 10.0, and uses the newer key name for them.
            if ((Environment.OSVersion.Version.Major > 6) || ((Environment.OSVersion.Version.Major == 6) && (Environment.OSVersion.Version.Minor >= 2))) // Windows/Server 2012 + (and Windows 8+)
                REG_TELEPHONY = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Telephony\Country/region List";

            var CountryCodes = new List<Country>();
            // Reads the 64-bit registry view explicitly so a 32-bit host process does not get
            // redirected to the WOW6432Node copy.
            if (WOW64.RegCanOpenKey(WOW64.RegHive.HKEY_LOCAL_MACHINE, WOW64.RegView.KEY_WOW64_64KEY, REG_TELEPHONY))
            {
                string[] SubKeys = WOW64.RegGetSubKeyNames(WOW64.RegHive.HKEY_LOCAL_MACHINE, WOW64.RegView.KEY_WOW64_64KEY, REG_TELEPHONY);
                if ((SubKeys != null) && (SubKeys.Length > 0))
                {
                    ProgressForm progressForm = null;
                    if (DISPLAY_LOAD_PROGRESS)
                    {
                        // The bar's maximum is the subkey count, but it only steps for subkeys
                        // that have a Name value, so it may not reach the end.
                        progressForm = new ProgressForm("Retrieving Country Code data from System Registry..", "", SubKeys.Length);
                        progressForm.Show();
                        progressForm.Refresh();
                    }

                    foreach (string subKey in SubKeys)
                    {
                        string readKey = REG_TELEPHONY + @"\" + subKey;

                        // Each subkey is one country; subkeys without a Name value are skipped
                        // entirely.
                        object objLanguageId = WOW64.RegGetValue(WOW64.RegHive.HKEY_LOCAL_MACHINE, WOW64.RegView.KEY_WOW64_64KEY, readKey, "Name");
                        if (objLanguageId != null)
                        {
                            if (progressForm != null)
                                progressForm.stepprogresbar((string)objLanguageId);

                            // Get the LocalisedCountryName from the resource file, incase it has been previously translated
                            string sLocalisedCountryName = RegistryCountries.GetResourcedName(subKey, (string)objLanguageId);

                            // Get the country code from the registry
                            objLanguageId = WOW64.RegGetValue(WOW64.RegHive.HKEY_LOCAL_MACHINE, WOW64.RegView.KEY_WOW64_64KEY, readKey, "CountryCode");
                            // This unboxing cast needs CountryCode to be stored as a DWORD. Any
                            // other type, or a missing value, throws, and the progress form is
                            // then left open.
                            int iCountryCode = (int)objLanguageId;

                            // Registry order is kept; unlike the CSV loader, this list is not
                            // sorted by name.
                            CountryCodes.Add(new Country(iCountryCode, sLocalisedCountryName));
                        }
                    }
                    if (progressForm != null)
                        progressForm.Close();
                }
            }

            return CountryCodes;
        }

        /// <summary>
        /// Convert a list of CountryCode objects into a StringList for UI binding
        /// </summary>
        /// <param name="countries">List of countries to sort and convert</param>
        /// <returns>UI-bindable list of Country [Code] strings</returns>
        public static ObservableCollection<string> CountryListToObservableStringList(List<Country> countries)
        {
            List<string> strings = new List<string>();
            if ((countries != null) && (countries.Count > 0))
            {
                foreach (Country country in countries)
                {
                    strings.Add(country.Display);
                }

                // Sorting the display strings gives the same order as sorting by name except where
                // one name is a prefix of another, because the " [" suffix then takes part in the
                // comparison.
                strings.Sort();
            }

            ObservableCollection<string> obsList = new ObservableCollection<string>(strings);
            return obsList;
        }

        /// <summary>
        /// Extract the Country Code contained within a Country Name/Code display string, 
        /// in the format [Country Name] [#Country Code]
        /// </summary>
        /// <param name="CountryNameCode"></param>
        /// <returns>Integer representation of Country Code</returns>
        public static int ExtractCountryCode(string CountryNameCode)
        {
            if (!string.IsNullOrWhiteSpace(CountryNameCode))
            {
                // Uses the first '[' and the first ']', so a country name that contains brackets
                // will give the wrong slice.
                int indexCode = CountryNameCode.IndexOf('[');
                if (indexCode > -1)
                {
                    int indexClosingCode = CountryNameCode.IndexOf(']');
                    // Example: "Australia [61]" gives '[' at 10 and ']' at 13, so the code is read
                    // from index 11 with length 2, giving "61".
                    if (indexClosingCode > indexCode)
                    {
                        // Snip out the country code
                        string s_code = CountryNameCode.Substring(indexCode + 1, indexClosingCode - indexCode - 1);
                        // and get it back as a number
                        if (int.TryParse(s_code, out int code))
                            return code;
                    }
                }
            }

            // Default to Australian codes
            return 61;
        }

        // IComparable
        public int CompareTo(Country other)
        {
            // Reference equality catches comparing an object with itself before any field is read.
            if ((object)other == (object)this)
                return 0;
            // A null value means that this object is greater.
            if (other is null)
                return 1;
            else
                return this.CountryName.CompareTo(other.CountryName);
        }
    }

    /// <summary>
    /// Like Country, ordering and equality use only CountryName, so two currencies for one country
    /// compare equal.
    /// </summary>
    public class CountryCurrency : IComparable<CountryCurrency>
    {
        public string   CountryName { get; set; }
        public string   CurrencyAbbrev { get; set; }
        /// <summary>
        /// The text between the brackets is the value that ExtractCurrencyCode reads back.
        /// </summary>
        public string Display
        {
            get => $"{ CountryName } [{ CurrencyAbbrev }]";
        }
        
        public CountryCurrency(string country, string currencyAbbrev)
        {
            CountryName = country;
            CurrencyAbbrev = currencyAbbrev;
        }
                
        public override string ToString()
        {
            return Display;
        }
        
        public int CompareTo(CountryCurrency other)
        {
            if ((object)other == (object)this)
                return 0;
            // A null value means that this object is greater.
            if (other is null)
                return 1;
            else
                return CountryName.CompareTo(other.CountryName);
        }

        /// <summary>
        /// Retrieve list of Countries and the currencies they use from a comma-delimited file
        /// where the first field (index 0) is the country name, and the second field (index 1) is the currency abbreviation
        /// </summary>
        /// <param name="filename">Comma-delimited file to read from</param>
        /// <returns>List of Country-Currency objects, sorted by the name of the country</returns>
        public static List<CountryCurrency> CountryCurrenciesFromCSVFile(string filename)
        {
            List<CountryCurrency> CountryCurrencies = new List<CountryCurrency>();
            
            if (File.Exists(filename))
            {
                DataTable CurrencyData = ParseTextData.TextFileToDataTable(filename, ',', HAS_HEADER: true, TRIM_WHITESPACE: false);
                if ((CurrencyData != null) && (CurrencyData.Rows.Count > 0) && (CurrencyData.Columns.Count >= 2))
                {
                    // Sort the table by Title before using
                    CurrencyData.DefaultView.Sort = CurrencyData.Columns[0].ColumnName + " asc";
                    // Rows are read from the sorted copy, so the returned list follows the file's
                    // first column in ascending order.
                    DataTable dataSortedByTitle = CurrencyData.DefaultView.ToTable();

                    foreach (DataRow dr in dataSortedByTitle.Rows)
                    {
                        string name = DataTables.ReadData_String(dr, 0);
                        string currency = DataTables.ReadData_String(dr, 1);
                        // A row is skipped if either the name or the currency is blank after
                        // trimming.
                        if ((!string.IsNullOrWhiteSpace(name)) && (!string.IsNullOrWhiteSpace(currency)))
                            CountryCurrencies.Add(new CountryCurrency(name, currency));
                    }
                }
            }

            return CountryCurrencies;
        }
        
        /// <summary>
        /// Extract the Currency contained within a Country Name/Currency display string, 
        /// in the format [Country Name] [Currency abbreviation]
        /// </summary>
        /// <param name="CountryNameCurrencyCode"></param>
        /// <returns>Currency Symbol value</returns>
        public static string ExtractCurrencyCode(string CountryNameCurrencyCode)
        {
            if (!string.IsNullOrWhiteSpace(CountryNameCurrencyCode))
            {
                int indexCode = CountryNameCurrencyCode.IndexOf('[');
                if (indexCode > -1)
                {
                    int indexClosingCode = CountryNameCurrencyCode.IndexOf(']');
                    // Only checks that ']' exists, not that it comes after '['. For example, in
                    // "A] [B" the length works out negative and Substring throws.
                    if (indexClosingCode > -1)
                    {
                        // Snip out the Currency
                        return CountryNameCurrencyCode.Substring(indexCode + 1, indexClosingCode - indexCode - 1);
                    }
                }
            }

            // Null, not an empty string, tells the caller that no bracketed currency was found.
            return null;
        }

        /// <summary>
        /// Convert a list of CountryCurrency objects into a StringList for UI binding
        /// </summary>
        /// <param name="countries">List of countries to sort and convert</param>
        /// <returns>UI-bindable list of CountryCurrency [CuurencyAbbr] strings</returns>
        public static ObservableCollection<string> CountryCurrencyListToObservableStringList(List<CountryCurrency> countries)
        {
            List<string> strings = new List<string>();
            if ((countries != null) && (countries.Count > 0))
            {
                foreach (CountryCurrency country in countries)
                {
                    strings.Add(country.Display);
                }

                // The bracketed abbreviation is part of each string, so a name that is a prefix of
                // another can sort differently from a sort by CountryName.
                strings.Sort();
            }

            ObservableCollection<string> obsList = new ObservableCollection<string>(strings);
            return obsList;
        }
    }
}
