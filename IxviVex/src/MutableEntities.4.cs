using System;
using System.Linq;
using System.Text;
using System.Runtime.CompilerServices;

using Act.Framework;
using Act.UI.Core;
using Act.UI.Email;
using Act.Framework.Query;
using Act.Framework.Query.Base;
using Act.Framework.Users;
using Act.Framework.Companies;
using Act.Framework.Contacts;
using Act.Framework.Settings;
using Act.Framework.Activities;
using Act.Framework.Opportunities;

namespace IxviVex
{
	public partial class MutableEntities
	{
		/// <summary>
		/// Return a formated string representing the current entities address fields
		/// </summary>
		/// <param name="entity">Current entity</param>
		/// <param name="addressFieldPrefix">Prefix used in the Act! database to identify a specific addres field type</param>
		/// <param name="countryName">Account of Country name found in the address fields if any (information removed by default by the method)</param>
		/// <param name="includeCountry">Add the country in the address (true/false)</param>
		/// <param name="lineSeparator">character used as separator between every address lines</param>
		/// <param name="includeBlankValues">indicate if the fields with blank values should be added in the string</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public string GetSingleLineAddress_ByColumnName(Act.Framework.MutableEntities.MutableEntity entity, string addressFieldPrefix, out string countryName, bool includeCountry = false, char lineSeparator = ',', bool includeBlankValues = false)
		{
			String companyPrefix = "";

			// Company address fields live under the "ACCOUNT." column prefix; for any other entity
			// the names are used without it.
			if (entity is Company)
				companyPrefix = "ACCOUNT.";

			// Add the dot only when a prefix is given
			if (!string.IsNullOrWhiteSpace(addressFieldPrefix))
				addressFieldPrefix += ".";

			StringBuilder adrBuilder = new StringBuilder();

			try { string adr = this.getField_String(entity, companyPrefix + addressFieldPrefix + "ADDRESS_1", null, ""); if (!adr.IsBlank() || includeBlankValues) { adrBuilder.Append(adr); adrBuilder.Append(lineSeparator); } } catch { }
			try { string atn = this.getField_String(entity, companyPrefix + addressFieldPrefix + "ADDRESS_ATTENTION", null, ""); if (!atn.IsBlank() || includeBlankValues) { adrBuilder.Append(atn); adrBuilder.Append(lineSeparator); } } catch { }
			try { string str = this.getField_String(entity, companyPrefix + addressFieldPrefix + "ADDRESS_STR", null, ""); if (!str.IsBlank() || includeBlankValues) { adrBuilder.Append(str); adrBuilder.Append(lineSeparator); } } catch { }
			// STATE is read first and STATE_ISO only when STATE is blank; COUNTY is read only when
			// reading STATE throws, and if that read throws too, no state part is appended.
			try {
				string state = null ;
				try {
					state = this.getField_String(entity, companyPrefix + addressFieldPrefix + "STATE", null, "");
					if (state.IsBlank()) {
						try {
							state = this.getField_String(entity, companyPrefix + addressFieldPrefix + "STATE_ISO", null, "");
						}
						catch {}
					}
				} catch {
					// This read is outside any inner try, so an exception here falls to the outer
					// catch and the state part is skipped.
					state = this.getField_String(entity, companyPrefix + addressFieldPrefix + "COUNTY", null, "");
				}
				if (!state.IsBlank() || includeBlankValues) { adrBuilder.Append(state); adrBuilder.Append(lineSeparator); } 
			} catch { }
			try { string city = this.getField_String(entity, companyPrefix + addressFieldPrefix + "CITY", null, ""); if (!city.IsBlank() || includeBlankValues) { adrBuilder.Append(city); adrBuilder.Append(lineSeparator); } } catch { }
			try
			{

				string postalCode = this.getField_String(entity, companyPrefix + addressFieldPrefix + "POSTALCODE", null, "");
				if (!string.IsNullOrWhiteSpace(postalCode) || includeBlankValues)
				{
					adrBuilder.Append(postalCode);
					adrBuilder.Append(lineSeparator);
				}
			}
			catch { }

			// countryName is always assigned, even when the read fails, so the out parameter is
			// set on every path; it is filled whether or not includeCountry is true.
			countryName = "";
			try { countryName = this.getField_String(entity, companyPrefix + addressFieldPrefix + "COUNTRY", null, ""); if (includeCountry && (!countryName.IsBlank() || includeBlankValues)) { adrBuilder.Append(countryName); adrBuilder.Append(lineSeparator); } } catch { }

			// With blank values included, the trailing separator is kept so every field keeps its
			// position, e.g. six empty fields with ',' give ",,,,,,".
			if (includeBlankValues)
				return adrBuilder.ToString();

			// TrimEnd removes every trailing separator, not only the last one, e.g. "1 Main
			// St,Paris," becomes "1 Main St,Paris".
			return adrBuilder.ToString().TrimEnd(lineSeparator);
		}

		
		/// <summary>
		/// Return a formated string representing the current entities address fields
		/// </summary>
		/// <param name="entity">Current entity</param>
		/// <param name="addressFieldPrefix">Prefix used in the Act! database to identify a specific addres field type</param>
		/// <param name="countryName">Account of Country name found in the address fields if any (information removed by default by the method)</param>
		/// <param name="includeCountry">Add the country in the address (true/false)</param>
		/// <param name="lineSeparator">character used as separator between every address lines</param>
		/// <param name="includeBlankValues">indicate if the fields with blank values should be added in the string</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public string GetSingleLineAddress(Act.Framework.MutableEntities.MutableEntity entity, string addressFieldPrefix, out string countryName, bool includeCountry = false, char lineSeparator = ',', bool includeBlankValues = false)
		{
			// Add the dot only when a prefix is given and does not end with it
			if ( ! string.IsNullOrWhiteSpace(addressFieldPrefix) && ! addressFieldPrefix.EndsWith(".") )
				addressFieldPrefix += ".";

			StringBuilder adrBuilder = new StringBuilder();

			// Each field is read in its own try so a missing column skips only that part; order is
			// street, attention, street 2, state, city, postal code, then country.
			try {
				string a1    = getField_String(entity, addressFieldPrefix + "ADDRESS_1",  null, "");
				if ( ! string.IsNullOrWhiteSpace(a1) || includeBlankValues )
				{
					adrBuilder.Append(a1);
					adrBuilder.Append(lineSeparator);
				}
			} catch { }
			try {
				string atn   = getField_String(entity, addressFieldPrefix + "ADDRESS_ATTENTION",  null, "");
				if ( ! string.IsNullOrWhiteSpace(atn) || includeBlankValues )
				{
					adrBuilder.Append(atn);
					adrBuilder.Append(lineSeparator);
				}
			}
			catch { }
			try {
				string str = getField_String(entity, addressFieldPrefix + "ADDRESS_STR",  null, "");
				if ( ! string.IsNullOrWhiteSpace(str) || includeBlankValues )
				{
					adrBuilder.Append(str);
					adrBuilder.Append(lineSeparator);
				}
			} catch { }
			try {

				string state = null;

				try {
					state = getField_String(entity, addressFieldPrefix + "STATE",  null, "");

					if (string.IsNullOrWhiteSpace(state))
					{
						try {
							state = getField_String(entity, addressFieldPrefix + "STATE_ISO",  null, "");
						} catch { }
					}

				} catch {
					// Reached only when reading STATE throws; a failure here is caught by the
					// outer catch and the state part is left out.
					state = getField_String(entity, addressFieldPrefix + "COUNTY",  null, "");
				}
	
				if ( ! string.IsNullOrWhiteSpace(state) || includeBlankValues )
				{
					adrBuilder.Append(state);
					adrBuilder.Append(lineSeparator);
				}
			}
			catch {	}
			try {
				string city  = getField_String(entity, addressFieldPrefix + "CITY",  null, "");
				if ( ! string.IsNullOrWhiteSpace(city) || includeBlankValues )
				{
					adrBuilder.Append(city);
					adrBuilder.Append(lineSeparator);
				}
			} catch { }
			try { 
				string postalCode = getField_String(entity, addressFieldPrefix + "POSTALCODE",  null, "");			
				if ( ! string.IsNullOrWhiteSpace(postalCode) || includeBlankValues )
				{
					adrBuilder.Append(postalCode);
					adrBuilder.Append(lineSeparator);
				}
			} catch { }

			countryName = "";
			try {
				countryName = getField_String(entity, addressFieldPrefix + "COUNTRY", null, "");
				if ( includeCountry && ( ! string.IsNullOrWhiteSpace(countryName) || includeBlankValues ) )
				{
					adrBuilder.Append(countryName);
					adrBuilder.Append(lineSeparator);
				}
			} catch { }

			// Blank values keep the trailing separator so each field keeps a fixed position;
			// otherwise all trailing separators are trimmed.
			if ( includeBlankValues )
				return adrBuilder.ToString();

			return adrBuilder.ToString().TrimEnd(lineSeparator);
		}
		
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void setRecordManager(Act.Framework.MutableEntities.MutableEntity entity, string userLogon)
		{
			// If no user matches the logon, the record manager is left unchanged.
			User luser = this.actfwk.Users.GetUser(userLogon);
			if (luser == null) return;
			entity.SetRecordManager(luser);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public void setField(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, object value, string formatString = null)
		{
			// Opportunity stage and status are not written through the field descriptor; they go
			// through dedicated setters.
			if (entity is Opportunity)
			{
				if (fieldName == ("STAGE"))
				{
					// A value of the wrong type is ignored, and the method still returns without
					// writing the field.
					if (value is Stage)
						OpportunityExtension.SetStage((Opportunity)entity, (Stage)value);
					return;
				}
				if (fieldName == ("STATUS"))
				{
					if (value is OpportunityStatus)
						((Opportunity)entity).SetStatus((OpportunityStatus)value);
					return;
				}
			}
			// MODEBY with a non-blank value sets the record manager from a user logon instead of
			// writing the field; a null or blank value falls through to the generic write.
			if (fieldName == ("MODEBY") && value != null && !(value.ToString().IsBlank()))
			{
				this.setRecordManager(entity, value.ToString());
				return;
			}
#pragma warning disable 0618
			// This resolves the descriptor by name and calls the descriptor overload, whose use
			// raises warning 0618, suppressed only around this call.
			this.setField(entity, this.getFieldDescriptor(entity, fieldName), value, formatString);
#pragma warning restore 0618
		}

	}
}
