/*
 * Wraps the Act framework's field descriptors for contacts, companies, groups, opportunities and
 * opportunity products so callers can find fields by name, read them as typed values, write
 * converted values, and create new custom fields. Field names resolve through getFieldDescriptor
 * in three passes, either against the recordType fixed at construction or against the runtime type
 * of a passed entity, depending on the overload. Typed readers all go through the descriptor's
 * GetValue and return fallbacks such as false, DateTime.MinValue, 0, null or an empty string when
 * the stored value is absent or cannot be converted, but name lookups still throw when no field
 * matches. Writers all end in setField(entity, fd, ...), which handles empty values and converts
 * text according to the field's data type; the conditional setters compare display strings before
 * writing. Field creation builds descriptors for recordType and saves them through the framework's
 * field manager.
 */
namespace IxviVex
{
	public partial class MutableEntities
	{
		/// <summary>
		/// Case-sensitive list consulted only by getField_Bool after bool.TryParse fails, so "YES"
		/// counts as true but "yEs" and "y" do not.
		/// </summary>
		private System.Collections.Generic.List<string> TrueValues = new System.Collections.Generic.List<string>() { "yes", "Yes", "YES", "true", "True", "TRUE", "1" };

		/// <summary>
		/// Framework handle copied from ac.actfwk in both constructors; most lookups and writes go
		/// through it, while a few methods reach the same framework through ac.actfwk directly.
		/// </summary>
		internal Act.Framework.ActFramework actfwk;

		/// <summary>
		/// Library object supplying the framework plus helpers (parseDate, parseTime, formatPhone,
		/// PickLists, Users) that the write and lookup paths delegate to.
		/// </summary>
		internal ActLibrary ac;

		/// <summary>
		/// Record type that every overload without an entity or explicit type uses; it is assigned
		/// only by the two-argument constructor, so an instance built with the one-argument
		/// constructor keeps the enum's default value here.
		/// </summary>
		public Act.Framework.RecordType recordType
		{
			get;
			private set;
		}

		/// <summary>
		/// Resolves the name against recordType, so an unknown name throws from getFieldDescriptor
		/// before any criteria column is requested.
		/// </summary>
		public Act.Framework.Lookups.CriteriaColumn GetCriteriaColumn(string fieldName)
		{
			return GetCriteriaColumn(getFieldDescriptor(fieldName));
		}

		public Act.Framework.Lookups.CriteriaColumn GetCriteriaColumn(Act.Framework.MutableEntities.MutableEntityFieldDescriptor field)
		{
			return actfwk.Lookups.GetCriteriaColumn(field);
		}

		/// <summary>
		/// Blank display names are skipped, duplicates are kept, and the sort uses the default
		/// string comparer for the current culture.
		/// </summary>
		public System.Collections.Generic.List<string> GetFieldNames()
		{
			Act.Framework.MutableEntities.MutableEntityFieldDescriptor[] descriptors = getFieldDescriptors(recordType);
			System.Collections.Generic.List<string> names = new System.Collections.Generic.List<string>();
			foreach (Act.Framework.MutableEntities.MutableEntityFieldDescriptor descriptor in descriptors)
			{
				if (!string.IsNullOrWhiteSpace(descriptor.DisplayName))
					names.Add(descriptor.DisplayName);
			}
			if (names.Count > 0)
				names.Sort();
			return names;
		}

		/// <summary>
		/// Picks the record type from the entity's runtime type rather than from recordType, so the
		/// same instance can serve contacts and companies alike.
		/// </summary>
		public Act.Framework.MutableEntities.MutableEntityFieldDescriptor getFieldDescriptor(Act.Framework.MutableEntities.MutableEntity ExampleRecord, string fieldName)
		{
			if (ExampleRecord is Act.Framework.Companies.Company)
				return getFieldDescriptor(Act.Framework.RecordType.Company, fieldName);
			if (ExampleRecord is Act.Framework.Contacts.Contact)
				return getFieldDescriptor(Act.Framework.RecordType.Contact, fieldName);
			if (ExampleRecord is Act.Framework.Groups.Group)
				return getFieldDescriptor(Act.Framework.RecordType.Group, fieldName);
			if (ExampleRecord is Act.Framework.Opportunities.Opportunity)
				return getFieldDescriptor(Act.Framework.RecordType.Opportunity, fieldName);
			if (ExampleRecord is Act.Framework.Opportunities.OpportunityProduct)
				return getFieldDescriptor(Act.Framework.RecordType.OpportunityProduct, fieldName);
			// Reached for a null entity or any type not tested above; the message names the type,
			// or NULL, along with the requested field.
			throw new System.Exception("Invalid " + (ExampleRecord != null ? ExampleRecord.GetType().ToString() : "NULL") + " Field Name: " + fieldName);
		}

		/// <summary>
		/// Unrecognised type names fall through GetRecordType to Contact, so a misspelt type name
		/// searches contact fields instead of failing.
		/// </summary>
		public Act.Framework.MutableEntities.MutableEntityFieldDescriptor getFieldDescriptor(string recordTypeName, string fieldName)
		{
			Act.Framework.RecordType rt = GetRecordType(recordTypeName);
			return getFieldDescriptor(rt, fieldName);
		}

		/// <summary>
		/// The match is exact and case-sensitive, and a null name also reaches the default branch;
		/// "OpportunityProduct" is not listed and therefore maps to Contact.
		/// </summary>
		public Act.Framework.RecordType GetRecordType(string recordTypeName)
		{
			switch (recordTypeName)
			{
				case "Company":
					return Act.Framework.RecordType.Company;
				case "Group":
					return Act.Framework.RecordType.Group;
				case "Opportunity":
					return Act.Framework.RecordType.Opportunity;
				default:
					return Act.Framework.RecordType.Contact;
			}
		}

		/// <summary>
		/// Central name lookup that every name-based overload ends in; it throws rather than
		/// returning null when nothing matches.
		/// </summary>
		public Act.Framework.MutableEntities.MutableEntityFieldDescriptor getFieldDescriptor(Act.Framework.RecordType rt, string fieldName)
		{
			Act.Framework.MutableEntities.MutableEntityFieldDescriptor[] descriptors = getFieldDescriptors(rt);
			if (descriptors == null)
				throw new System.NullReferenceException("Unable to retrieve field descriptor list");

			// First pass matches the qualified "Table.Column" form exactly and case-sensitively,
			// e.g. "TBL_CONTACT.CITY" matches only a descriptor whose TableName is TBL_CONTACT and
			// ColumnName is CITY.
			Act.Framework.MutableEntities.MutableEntityFieldDescriptor result = System.Linq.Enumerable.FirstOrDefault(descriptors, f => f.TableName + "." + f.ColumnName == fieldName);
			if (result != null)
				return result;

			// Second pass matches the display name ignoring case, so "business phone" finds
			// "Business Phone"; the first descriptor in array order wins when display names
			// repeat.
			result = System.Linq.Enumerable.FirstOrDefault(descriptors, f => f.DisplayName.Equals(fieldName, System.StringComparison.CurrentCultureIgnoreCase));
			if (result != null)
				return result;

			// Last pass compares the bare column name ignoring case, which lets callers pass a
			// column name without its table prefix.
			result = System.Linq.Enumerable.FirstOrDefault(descriptors, f => f.ColumnName.Equals(fieldName, System.StringComparison.CurrentCultureIgnoreCase));
			if (result != null)
				return result;

			throw new System.Exception(string.Format("Invalid {0} Field Name: {1}", rt, fieldName));
		}

		public Act.Framework.MutableEntities.MutableEntityFieldDescriptor getFieldDescriptor(string fieldName)
		{
			return getFieldDescriptor(recordType, fieldName);
		}

		/// <summary>
		/// The phone manager is keyed by the "Table.Column" string built from the generic
		/// descriptor, not by the descriptor object itself.
		/// </summary>
		public Act.Framework.Phones.PhoneNumberFieldDescriptor getPhoneNumberFieldDescriptor(Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			return ac.actfwk.PhoneManager.GetPhoneNumberFieldDescriptor(string.Format("{0}.{1}", fd.TableName, fd.ColumnName));
		}

		public Act.Framework.Database.FieldDescriptor[] getAddressFields(Act.Framework.Database.AddressTemplate addressTemplate)
		{
			return getAddressFields(recordType, addressTemplate);
		}

		/// <summary>
		/// Collects the fields of entityType whose VirtualTypeID equals the template's ID; a field
		/// that throws while being compared is left out rather than ending the scan.
		/// </summary>
		public Act.Framework.Database.FieldDescriptor[] getAddressFields(Act.Framework.RecordType entityType, Act.Framework.Database.AddressTemplate addressTemplate)
		{
			System.Collections.Generic.List<Act.Framework.Database.FieldDescriptor> addressFields = new System.Collections.Generic.List<Act.Framework.Database.FieldDescriptor>();
			Act.Framework.Database.FieldDescriptorCollection fields = ac.actfwk.Fields.GetFields(entityType);
			foreach (Act.Framework.Database.FieldDescriptor f in fields)
			{
				try
				{
					if (f.VirtualTypeID == addressTemplate.ID)
						addressFields.Add(f);
				}
				catch
				{
				}
			}
			return addressFields.ToArray();
		}

		/// <summary>
		/// Returns null for any type without a case here, which the recordType-based
		/// getFieldDescriptor turns into a NullReferenceException carrying a message.
		/// </summary>
		private Act.Framework.MutableEntities.MutableEntityFieldDescriptor[] getFieldDescriptors(Act.Framework.RecordType type)
		{
			switch (type)
			{
				case Act.Framework.RecordType.Company:
					return actfwk.Companies.GetCompanyFieldDescriptors();
				case Act.Framework.RecordType.Contact:
					return actfwk.Contacts.GetContactFieldDescriptors();
				case Act.Framework.RecordType.Group:
					return actfwk.Groups.GetGroupFieldDescriptors();
				case Act.Framework.RecordType.Opportunity:
					return actfwk.Opportunities.GetMutableEntityFieldDescriptors();
				case Act.Framework.RecordType.OpportunityProduct:
					return actfwk.Products.OpportunityProductManager.GetCustomEntityFieldDescriptors();
				default:
					return null;
			}
		}

		/// <summary>
		/// Asks the framework for recordType's descriptors restricted to the given data types; the
		/// filtering itself happens inside the framework, and any other record type yields null.
		/// </summary>
		public Act.Framework.MutableEntities.MutableEntityFieldDescriptor[] getFieldDescriptors(Act.Framework.Database.FieldDataType[] fieldDataTypes)
		{
			switch (recordType)
			{
				case Act.Framework.RecordType.Company:
					return actfwk.Companies.GetCompanyFieldDescriptors(fieldDataTypes);
				case Act.Framework.RecordType.Contact:
					return actfwk.Contacts.GetContactFieldDescriptors(fieldDataTypes);
				case Act.Framework.RecordType.Group:
					return actfwk.Groups.GetGroupFieldDescriptors(fieldDataTypes);
				case Act.Framework.RecordType.Opportunity:
					return actfwk.Opportunities.GetOpportunityFieldDescriptors(fieldDataTypes);
				case Act.Framework.RecordType.OpportunityProduct:
					return actfwk.Products.OpportunityProductManager.GetCustomEntityFieldDescriptors(fieldDataTypes);
				default:
					return null;
			}
		}

		/// <summary>
		/// Primary fields for recordType; check_AllPrimaryFieldsHaveValues relies on this list to
		/// decide which fields are required.
		/// </summary>
		public Act.Framework.MutableEntities.MutableEntityFieldDescriptor[] GetPrimaryFieldDescriptors()
		{
			switch (recordType)
			{
				case Act.Framework.RecordType.Company:
					return actfwk.Companies.GetPrimaryFieldDescriptors();
				case Act.Framework.RecordType.Contact:
					return actfwk.Contacts.GetPrimaryFieldDescriptors();
				case Act.Framework.RecordType.Group:
					return actfwk.Groups.GetPrimaryFieldDescriptors();
				case Act.Framework.RecordType.Opportunity:
					return actfwk.Opportunities.GetPrimaryFieldDescriptors();
				case Act.Framework.RecordType.OpportunityProduct:
					return actfwk.Products.OpportunityProductManager.GetPrimaryFieldDescriptors();
				default:
					return null;
			}
		}

		/// <summary>
		/// Returns the first descriptor, in framework order, whose column name begins with the
		/// prefix ignoring case; an empty prefix therefore returns the first descriptor.
		/// </summary>
		public Act.Framework.MutableEntities.MutableEntityFieldDescriptor getFieldDescriptor_ColumnName_StartsWith(string columnName)
		{
			Act.Framework.MutableEntities.MutableEntityFieldDescriptor[] descriptors = getFieldDescriptors(recordType);
			if (descriptors != null)
			{
				foreach (Act.Framework.MutableEntities.MutableEntityFieldDescriptor f in descriptors)
				{
					if (f.ColumnName.StartsWith(columnName, System.StringComparison.InvariantCultureIgnoreCase))
						return f;
				}
			}
			throw new System.Exception(string.Format("Invalid column name: {0}", columnName));
		}

		/// <summary>
		/// Any exception from the lookup, including the one thrown for an unmatched name, becomes
		/// false, so this never throws for a missing field.
		/// </summary>
		public bool FieldExists(string fieldName)
		{
			try
			{
				return getFieldDescriptor(fieldName) != null;
			}
			catch
			{
				return false;
			}
		}

		public object getField(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			return fd.GetValue(entity);
		}

		/// <summary>
		/// Resolves by the entity's type, so an unmatched name or an unsupported entity throws
		/// before any value is read.
		/// </summary>
		public object getField(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd = getFieldDescriptor(entity, fieldName);
			return fd.GetValue(entity);
		}

		/// <summary>
		/// Resolves the descriptor from the entity's type, unlike getField_DateTime or
		/// getField_Int, which resolve against recordType.
		/// </summary>
		public bool getField_Bool(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			return getField_Bool(entity, getFieldDescriptor(entity, fieldName));
		}

		/// <summary>
		/// Converts the raw value to bool in this order: bool as is, string through bool.TryParse
		/// then TrueValues, int and decimal as greater than zero; everything else, including
		/// DBNull, null and negatives, gives false.
		/// </summary>
		public bool getField_Bool(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			if (fd != null && entity != null)
			{
				object value = getField(entity, fd);
				if (value != System.DBNull.Value && value != null)
				{
					if (value is bool)
						return (bool)value;
					if (value is string)
					{
						bool parsed;
						// bool.TryParse accepts "true" or "false" in any letter case, so "FALSE"
						// returns false here without reaching the TrueValues check.
						if (bool.TryParse(value.ToString(), out parsed))
							return parsed;
						if (TrueValues.Contains((string)value))
							return true;
					}
					else
					{
						// Positive numbers only count as true: 1 and 7 give true, while 0 and -1
						// give false.
						if (value is int)
							return (int)value > 0;
						if (value is decimal)
							return (decimal)value > decimal.Zero;
					}
				}
			}
			return false;
		}

		public string getField_Bool(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, string trueValue, string falseValue)
		{
			return getField_Bool(entity, fieldName) ? trueValue : falseValue;
		}

		public string getField_Bool(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, string trueValue, string falseValue)
		{
			return getField_Bool(entity, fd) ? trueValue : falseValue;
		}

		public System.DateTime getField_DateTime(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			return getField_DateTime(entity, getFieldDescriptor(fieldName));
		}

		/// <summary>
		/// DateTime.MinValue stands for missing, unreadable or null input, and getField_DateTimeN
		/// maps it to null.
		/// </summary>
		public System.DateTime getField_DateTime(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			if (fd != null && entity != null)
			{
				object value = getField(entity, fd);
				if (value != System.DBNull.Value && value != null)
				{
					if (value is System.DateTime)
						return (System.DateTime)value;
					if (value is string)
					{
						System.DateTime parsed;
						// Strings are parsed with the current culture's date rules, so the same
						// text can read differently under different cultures.
						if (System.DateTime.TryParse(value.ToString(), out parsed))
							return parsed;
					}
				}
			}
			return System.DateTime.MinValue;
		}

		public System.DateTime? getField_DateTimeN(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			return getField_DateTimeN(entity, getFieldDescriptor(fieldName));
		}

		/// <summary>
		/// A stored value equal to DateTime.MinValue is indistinguishable from a missing one and
		/// also comes back as null.
		/// </summary>
		public System.DateTime? getField_DateTimeN(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			System.DateTime value = getField_DateTime(entity, fd);
			if (value == System.DateTime.MinValue)
				return null;
			return value;
		}

		/// <summary>
		/// Resolves by the entity's type and substitutes defaultValue (zero unless given) whenever
		/// getField_DecimalN yields null.
		/// </summary>
		public decimal getField_Decimal(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, decimal defaultValue = default(decimal))
		{
			return getField_Decimal(entity, getFieldDescriptor(entity, fieldName), defaultValue);
		}

		public decimal getField_Decimal(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, decimal defaultValue = default(decimal))
		{
			decimal? value = getField_DecimalN(entity, fd);
			return value.HasValue ? value.Value : defaultValue;
		}

		public decimal? getField_DecimalN(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd = getFieldDescriptor(entity, fieldName);
			return getField_DecimalN(entity, fd);
		}

		/// <summary>
		/// DBNull is not tested explicitly, but since it is neither decimal, int nor string it
		/// falls through to null like any other unconvertible value.
		/// </summary>
		public decimal? getField_DecimalN(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			if (fd != null && entity != null)
			{
				object value = fd.GetValue(entity);
				if (value != null)
				{
					if (value is decimal)
						return (decimal)value;
					if (value is int)
						return (int)value;
					if (value is string)
					{
						decimal parsed;
						// Parsing uses the current culture's number format, so a string such as
						// "1,5" reads differently depending on the culture's decimal separator.
						if (decimal.TryParse((string)value, out parsed))
							return parsed;
					}
				}
			}
			return null;
		}

		/// <summary>
		/// The name "ID" in any case returns the entity's own ID without a field lookup; other
		/// names resolve against recordType.
		/// </summary>
		public System.Guid getField_Guid(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, string stringFormat = null)
		{
			if (fieldName.Equals("ID", System.StringComparison.CurrentCultureIgnoreCase))
				return entity.ID;
			return getField_Guid(entity, getFieldDescriptor(fieldName), stringFormat);
		}

		/// <summary>
		/// Reads the field as a formatted string and parses it into a Guid; a null string or text
		/// the Guid constructor rejects gives Guid.Empty.
		/// </summary>
		public System.Guid getField_Guid(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, string stringFormat = null)
		{
			string value = getField_StringN(entity, fd, stringFormat);
			if (value == null)
				return System.Guid.Empty;
			try
			{
				return new System.Guid(value);
			}
			catch
			{
				return System.Guid.Empty;
			}
		}

		public int getField_Int(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			return getField_Int(entity, getFieldDescriptor(fieldName));
		}

		/// <summary>
		/// Collapses null from getField_IntN to 0, so a missing value and a stored zero look the
		/// same to callers.
		/// </summary>
		public int getField_Int(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			int? value = getField_IntN(entity, fd);
			return value.HasValue ? value.Value : 0;
		}

		public int? getField_IntN(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			return getField_IntN(entity, getFieldDescriptor(fieldName));
		}

		public int? getField_IntN(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			if (fd != null && entity != null)
			{
				object value = fd.GetValue(entity);
				if (value != null)
				{
					if (value is int)
						return (int)value;
					// Convert.ToInt32 rounds decimals to the nearest integer with ties to even, so
					// 2.5 gives 2 and 3.5 gives 4, and a value outside int range throws.
					if (value is decimal)
						return System.Convert.ToInt32((decimal)value);
					if (value is string)
					{
						int parsed;
						if (int.TryParse((string)value, out parsed))
							return parsed;
					}
				}
			}
			return null;
		}

		public Act.Framework.Phones.PhoneNumber getField_Phone(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			return getField_Phone(entity, getFieldDescriptor(fieldName));
		}

		/// <summary>
		/// Reads through the phone-specific descriptor so the result is a PhoneNumber object rather
		/// than the plain text the generic descriptor returns.
		/// </summary>
		public Act.Framework.Phones.PhoneNumber getField_Phone(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			if (fd != null && entity != null)
			{
				Act.Framework.Phones.PhoneNumberFieldDescriptor phoneDescriptor = getPhoneNumberFieldDescriptor(fd);
				if (phoneDescriptor != null)
					return (Act.Framework.Phones.PhoneNumber)phoneDescriptor.GetValue(entity);
			}
			return null;
		}

		/// <summary>
		/// "ID" in any case returns the entity's ID in hyphenated "d" form; other names resolve by
		/// the entity's type, unlike getField_StringN, which resolves against recordType.
		/// </summary>
		public string getField_String(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, string stringFormat = null, string emptyValue = "")
		{
			if (fieldName.Equals("ID", System.StringComparison.CurrentCultureIgnoreCase))
				return entity.ID.ToString("d");
			return getField_String(entity, getFieldDescriptor(entity, fieldName), stringFormat, emptyValue);
		}

		/// <summary>
		/// Blank or whitespace-only text and a null result both become emptyValue, which defaults
		/// to an empty string.
		/// </summary>
		public string getField_String(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, string stringFormat = null, string emptyValue = "")
		{
			string value = getField_StringN(entity, fd, stringFormat);
			return string.IsNullOrWhiteSpace(value) ? emptyValue : value;
		}

		public string getField_StringN(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, string stringFormat = null)
		{
			return getField_StringN(entity, getFieldDescriptor(fieldName), stringFormat);
		}

		/// <summary>
		/// Produces the display text for a field, choosing a format from the value's type and the
		/// descriptor's ACTFieldType; null comes back only when the entity, descriptor or value is
		/// null.
		/// </summary>
		public string getField_StringN(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, string stringFormat = null)
		{
			bool hasFormat = !string.IsNullOrWhiteSpace(stringFormat);
			if (fd != null && entity != null)
			{
				object value = getField(entity, fd);
				if (value != null)
				{
					if (value is string)
					{
						// The "#" format on a phone field keeps only digits, so "(02) 9555-1234"
						// becomes "0295551234".
						if (fd.ACTFieldType == Act.Framework.Database.FieldDataType.Phone && stringFormat == "#")
						{
							System.Text.StringBuilder digits = new System.Text.StringBuilder();
							foreach (char ch in (string)value)
							{
								if (char.IsDigit(ch))
									digits.Append(ch);
							}
							return digits.ToString();
						}
						return (string)value;
					}
					if (value is System.DateTime)
					{
						System.DateTime date = (System.DateTime)value;
						// A DateTime.MinValue value is treated as an unset date and shown as an
						// empty string before any format is applied.
						if (date == System.DateTime.MinValue)
							return string.Empty;
						if (hasFormat)
							return date.ToString(stringFormat);
						// Without a format, DateTime fields use "g" (short date plus short time),
						// Time fields short time, and every other date type short date, all in the
						// current culture.
						if (fd.ACTFieldType == Act.Framework.Database.FieldDataType.DateTime)
							return date.ToString("g");
						if (fd.ACTFieldType == Act.Framework.Database.FieldDataType.Time)
							return date.ToShortTimeString();
						return date.ToShortDateString();
					}
					if (value is decimal)
					{
						// Currency fields always use the current culture's "C" format, so any
						// stringFormat passed for them is ignored.
						if (fd.ACTFieldType == Act.Framework.Database.FieldDataType.Currency)
							return ((decimal)value).ToString("C");
						if (hasFormat)
							return ((decimal)value).ToString(stringFormat);
					}
					// Any other type, or a decimal with no format, falls back to its ToString() in
					// the current culture.
					return value.ToString();
				}
			}
			return null;
		}

		public string getField_StringHTML(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, string stringFormat = null)
		{
			return getField_StringHTML(entity, getFieldDescriptor(fieldName), stringFormat);
		}

		/// <summary>
		/// Replaces the platform newline when one is present, otherwise bare "\n"; a value mixing
		/// both forms has only the platform newline replaced.
		/// </summary>
		public string getField_StringHTML(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, string stringFormat = null)
		{
			string value = getField_StringN(entity, fd, stringFormat);
			if (!string.IsNullOrEmpty(value))
			{
				if (value.Contains(System.Environment.NewLine))
					value = value.Replace(System.Environment.NewLine, "<br>");
				else if (value.Contains("\n"))
					value = value.Replace("\n", "<br>");
			}
			return value;
		}

		public string getField_String(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, bool returnListDescription)
		{
			return getField_String(entity, getFieldDescriptor(fieldName), returnListDescription);
		}

		/// <summary>
		/// With returnListDescription set, a non-blank value is looked up in the field's pick list
		/// and replaced by that item's description when one exists.
		/// </summary>
		public string getField_String(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, bool returnListDescription)
		{
			string value = getField_String(entity, fd, null, "");
			if (!string.IsNullOrWhiteSpace(value) & returnListDescription)
			{
				Act.Framework.PickLists.PickList pickList = actfwk.PickLists.GetPickList(fd);
				if (pickList != null)
				{
					Act.Framework.PickLists.PickListItem item = pickList.Items.FindByStringValue(value, true);
					// Falls back to the raw value when there is no pick list, no matching item or
					// a blank description.
					if (item != null && !string.IsNullOrWhiteSpace(item.Description))
						return item.Description;
				}
			}
			return value;
		}

		public string getField_String_ToUpper(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			return getField_String_ToUpper(entity, getFieldDescriptor(fieldName));
		}

		/// <summary>
		/// Upper-cases with the current culture; blank values come back as an empty string.
		/// </summary>
		public string getField_String_ToUpper(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			string value = getField_String(entity, fd, null, "");
			return !string.IsNullOrEmpty(value) ? value.ToUpper() : string.Empty;
		}

		public string getField_String_ToLower(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			return getField_String_ToLower(entity, getFieldDescriptor(fieldName));
		}

		public string getField_String_ToLower(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			string value = getField_String(entity, fd, null, "");
			return !string.IsNullOrEmpty(value) ? value.ToLower() : string.Empty;
		}

		public string getField_String_ToInitialCaps(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			return getField_String_ToInitialCaps(entity, getFieldDescriptor(fieldName));
		}

		public string getField_String_ToInitialCaps(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			string value = getField_String(entity, fd, null, "");
			// Delegates the capitalisation to ActLibrary.ToInitialCaps and only guards against
			// empty input here.
			return !string.IsNullOrEmpty(value) ? ActLibrary.ToInitialCaps(value) : string.Empty;
		}

		public System.Collections.Generic.List<string> getField_MultiSelect(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			return getField_MultiSelect(entity, getFieldDescriptor(fieldName));
		}

		/// <summary>
		/// Splits the stored text on ';', drops empty pieces, then trims each one; "A; B;;C " gives
		/// A, B, C, while a piece made only of spaces survives as an empty string because trimming
		/// happens after the split.
		/// </summary>
		public System.Collections.Generic.List<string> getField_MultiSelect(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			System.Collections.Generic.List<string> items;
			string value = getField_String(entity, fd, null, "");
			if (!string.IsNullOrWhiteSpace(value))
			{
				items = new System.Collections.Generic.List<string>(value.Split(new char[] { ';' }, System.StringSplitOptions.RemoveEmptyEntries));
				for (int i = 0; i < items.Count; i++)
					items[i] = items[i].Trim();
			}
			else
			{
				items = new System.Collections.Generic.List<string>();
			}
			return items;
		}

		/// <summary>
		/// Builds a one-line address from column-named fields such as
		/// TBL_CONTACT.&lt;prefix&gt;LINE1; each part is read in its own try block so a missing
		/// column is skipped without losing the others.
		/// </summary>
		public string GetSingleLineAddress_ByColumnName(Act.Framework.MutableEntities.MutableEntity entity, string addressFieldPrefix, out string countryName, bool includeCountry = false, char lineSeparator = ',', bool includeBlankValues = false)
		{
			// Company entities use the company table name; every other entity type uses the
			// contact table name.
			string tableName = "TBL_CONTACT";
			if (entity is Act.Framework.Companies.Company)
				tableName = "TBL_COMPANY";
			System.Text.StringBuilder address = new System.Text.StringBuilder();
			try
			{
				string line1 = getField_String(entity, tableName + "." + addressFieldPrefix + "LINE1", null, "");
				// The non-short-circuit '|' means includeBlankValues keeps an empty part and its
				// separator, preserving positions.
				if (!string.IsNullOrWhiteSpace(line1) | includeBlankValues)
				{
					address.Append(line1);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			try
			{
				string line2 = getField_String(entity, tableName + "." + addressFieldPrefix + "LINE2", null, "");
				if (!string.IsNullOrWhiteSpace(line2) | includeBlankValues)
				{
					address.Append(line2);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			try
			{
				string line3 = getField_String(entity, tableName + "." + addressFieldPrefix + "LINE3", null, "");
				if (!string.IsNullOrWhiteSpace(line3) | includeBlankValues)
				{
					address.Append(line3);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			try
			{
				string city = null;
				try
				{
					city = getField_String(entity, tableName + "." + addressFieldPrefix + "CITY", null, "");
				}
				catch
				{
				}
				if (!string.IsNullOrWhiteSpace(city) | includeBlankValues)
				{
					address.Append(city);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			try
			{
				string state = getField_String(entity, tableName + "." + addressFieldPrefix + "STATE", null, "");
				if (!string.IsNullOrWhiteSpace(state) | includeBlankValues)
				{
					address.Append(state);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			try
			{
				string postalCode = getField_String(entity, tableName + "." + addressFieldPrefix + "POSTALCODE", null, "");
				if (!string.IsNullOrWhiteSpace(postalCode) | includeBlankValues)
				{
					address.Append(postalCode);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			// countryName is filled whenever the column can be read, even when includeCountry is
			// false and the country stays out of the returned string.
			countryName = "";
			try
			{
				countryName = getField_String(entity, tableName + "." + addressFieldPrefix + "COUNTRY", null, "");
				if (includeCountry)
				{
					if (!string.IsNullOrWhiteSpace(countryName) | includeBlankValues)
					{
						address.Append(countryName);
						address.Append(lineSeparator);
					}
				}
			}
			catch
			{
			}
			if (includeBlankValues)
				return address.ToString();
			// Trims every trailing separator: parts "1 Main St", "Town" and "2000" give "1 Main
			// St,Town,2000"; with includeBlankValues the full string, including the final
			// separator, is returned.
			return address.ToString().TrimEnd(lineSeparator);
		}

		/// <summary>
		/// Same assembly as GetSingleLineAddress_ByColumnName, but fields are found by display
		/// name, e.g. prefix "Business" plus "Address 1" gives "Business Address 1".
		/// </summary>
		public string GetSingleLineAddress(Act.Framework.MutableEntities.MutableEntity entity, string addressFieldPrefix, out string countryName, bool includeCountry = false, char lineSeparator = ',', bool includeBlankValues = false)
		{
			System.Text.StringBuilder address = new System.Text.StringBuilder();
			// Appends a single space to a non-blank prefix so "Business" and "Business " resolve
			// to the same field names; a blank prefix is used as is.
			if (!string.IsNullOrWhiteSpace(addressFieldPrefix) && !addressFieldPrefix.EndsWith(" "))
				addressFieldPrefix += " ";
			try
			{
				string line1 = getField_String(entity, addressFieldPrefix + "Address 1", null, "");
				if (!string.IsNullOrWhiteSpace(line1) | includeBlankValues)
				{
					address.Append(line1);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			try
			{
				string line2 = getField_String(entity, addressFieldPrefix + "Address 2", null, "");
				if (!string.IsNullOrWhiteSpace(line2) | includeBlankValues)
				{
					address.Append(line2);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			try
			{
				string line3 = getField_String(entity, addressFieldPrefix + "Address 3", null, "");
				if (!string.IsNullOrWhiteSpace(line3) | includeBlankValues)
				{
					address.Append(line3);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			try
			{
				string city = null;
				try
				{
					// Suburb is tried first; an empty suburb falls back to City, and a failed
					// Suburb lookup falls back to City in the catch below.
					city = getField_String(entity, addressFieldPrefix + "Suburb", null, "");
					if (string.IsNullOrEmpty(city))
					{
						try
						{
							city = getField_String(entity, addressFieldPrefix + "City", null, "");
						}
						catch
						{
						}
					}
				}
				catch
				{
					// If this City lookup also throws, the outer try catches it and the city part
					// is skipped.
					city = getField_String(entity, addressFieldPrefix + "City", null, "");
				}
				if (!string.IsNullOrWhiteSpace(city) | includeBlankValues)
				{
					address.Append(city);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			try
			{
				string state = getField_String(entity, addressFieldPrefix + "State", null, "");
				if (!string.IsNullOrWhiteSpace(state) | includeBlankValues)
				{
					address.Append(state);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			try
			{
				string postcode = getField_String(entity, addressFieldPrefix + "Postcode", null, "");
				if (!string.IsNullOrWhiteSpace(postcode) | includeBlankValues)
				{
					address.Append(postcode);
					address.Append(lineSeparator);
				}
			}
			catch
			{
			}
			countryName = "";
			try
			{
				countryName = getField_String(entity, addressFieldPrefix + "Country", null, "");
				if (includeCountry)
				{
					if (!string.IsNullOrWhiteSpace(countryName) | includeBlankValues)
					{
						address.Append(countryName);
						address.Append(lineSeparator);
					}
				}
			}
			catch
			{
			}
			if (includeBlankValues)
				return address.ToString();
			return address.ToString().TrimEnd(lineSeparator);
		}

		/// <summary>
		/// The argument is passed to Users.GetUser as a logon name; when no user is returned the
		/// entity keeps its current record manager.
		/// </summary>
		public void setRecordManager(Act.Framework.MutableEntities.MutableEntity entity, string userLogon)
		{
			Act.Framework.Users.User user = actfwk.Users.GetUser(userLogon);
			if (user != null)
				entity.SetRecordManager(user);
		}

		/// <summary>
		/// Opportunity Stage and Status are set through their typed properties, and a value of the
		/// wrong type for either is ignored without an error; all other names resolve by the
		/// entity's type.
		/// </summary>
		public void setField(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, object value, string formatString = null)
		{
			if (entity is Act.Framework.Opportunities.Opportunity)
			{
				if (fieldName == "Stage")
				{
					if (value is Act.Framework.Opportunities.Stage)
						((Act.Framework.Opportunities.Opportunity)entity).Stage = (Act.Framework.Opportunities.Stage)value;
					return;
				}
				if (fieldName == "Status")
				{
					if (value is Act.Framework.Opportunities.OpportunityStatus)
						((Act.Framework.Opportunities.Opportunity)entity).Status = (Act.Framework.Opportunities.OpportunityStatus)value;
					return;
				}
			}
			// A non-empty "Record Manager" value is treated as a user logon; an empty one falls
			// through to the ordinary field write.
			if (fieldName == "Record Manager" && value != null && !string.IsNullOrEmpty(value.ToString()))
				setRecordManager(entity, value.ToString());
			else
				setField(entity, getFieldDescriptor(entity, fieldName), value, formatString);
		}

		/// <summary>
		/// Returns false without writing for a null entity or descriptor, a read-only field, or an
		/// empty value on a field that disallows empties; otherwise it writes and returns true, or
		/// throws for an unparseable decimal or number.
		/// </summary>
		public bool setField(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, object value, string formatString = null)
		{
			if (entity == null || fd == null)
				return false;
			if (fd.IsReadOnly)
				return false;

			bool allowEmpty = true;
			try
			{
				// If the attribute is absent or the cast fails, the exception is swallowed and
				// empties stay allowed.
				allowEmpty = ((Act.Framework.MutableEntities.AllowEmptyFieldAttribute)fd.Attributes[typeof(Act.Framework.MutableEntities.AllowEmptyFieldAttribute)]).AllowEmpty;
			}
			catch
			{
			}

			// Only null or a value whose text is exactly empty counts here; whitespace such as " "
			// is not empty at this point but is trimmed to "" further down.
			bool isEmpty = value == null || value.ToString() == string.Empty;
			Act.Framework.Database.FieldDataType fieldType = fd.ACTFieldType;
			// An empty Yes/No value is replaced by the field's default; if no default attribute
			// can be read, the value stays empty.
			if (fieldType == Act.Framework.Database.FieldDataType.YesNo & isEmpty)
			{
				try
				{
					value = ((Act.Framework.MutableEntities.DefaultFieldValueAttribute)fd.Attributes[typeof(Act.Framework.MutableEntities.DefaultFieldValueAttribute)]).DefaultValue;
					isEmpty = false;
				}
				catch
				{
				}
			}
			else if ((fieldType == Act.Framework.Database.FieldDataType.Date || fieldType == Act.Framework.Database.FieldDataType.DateTime || fieldType == Act.Framework.Database.FieldDataType.AnnualEvent) && value is System.DateTime && (System.DateTime)value == System.DateTime.MinValue)
			{
				// DateTime.MinValue on a date field is the same sentinel the readers use, so it
				// clears the field instead of storing that date.
				isEmpty = true;
			}

			if (!allowEmpty & isEmpty)
				return false;

			// Empty values are written as an empty string, which clears the field whatever its
			// type.
			if (isEmpty)
			{
				fd.SetValue(entity, "");
				return true;
			}

			// Trimmed text form of the value, used by every branch that parses or stores text.
			string text = value.ToString().Trim();
			switch (fieldType)
			{
				case Act.Framework.Database.FieldDataType.Date:
				case Act.Framework.Database.FieldDataType.DateTime:
				case Act.Framework.Database.FieldDataType.AnnualEvent:
					if (value is System.DateTime)
					{
						fd.SetValue(entity, value);
					}
					else if (value is System.DateTimeOffset)
					{
						// A DateTimeOffset is shifted to local time and stored without its offset.
						System.DateTimeOffset offsetValue = (System.DateTimeOffset)value;
						fd.SetValue(entity, offsetValue.ToLocalTime().DateTime);
					}
					else if (value is double)
					{
						// A double is read as an OLE Automation date, whose fractional part is the
						// time of day, so .5 stands for noon.
						fd.SetValue(entity, System.DateTime.FromOADate((double)value));
					}
					else
					{
						// Text is parsed by ac.parseDate with the optional formatString; text it
						// cannot parse clears the field rather than raising an error.
						System.DateTime? date = ac.parseDate(text, formatString);
						if (date.HasValue)
							fd.SetValue(entity, date.Value);
						else
							fd.SetValue(entity, "");
					}
					break;
				// Times accept DateTime or an OLE Automation double; anything else, including
				// DateTimeOffset, is parsed from its text by ac.parseTime.
				case Act.Framework.Database.FieldDataType.Time:
					if (value is System.DateTime)
					{
						fd.SetValue(entity, value);
					}
					else if (value is double)
					{
						fd.SetValue(entity, System.DateTime.FromOADate((double)value));
					}
					else
					{
						System.DateTime? time = ac.parseTime(text);
						if (time.HasValue)
							fd.SetValue(entity, time.Value);
						else
							fd.SetValue(entity, "");
					}
					break;
				case Act.Framework.Database.FieldDataType.Phone:
					{
						Act.Framework.Phones.PhoneNumberFieldDescriptor phoneDescriptor = getPhoneNumberFieldDescriptor(fd);
						if (value is Act.Framework.Phones.PhoneNumber)
						{
							phoneDescriptor.SetValue(entity, value);
						}
						else
						{
							string country = actfwk.PhoneManager.CountryNameFromEntity(entity);
							// Text is cut to 32 characters before ac.formatPhone formats it using
							// the country derived from the entity.
							if (text.Length > 32)
								text = text.Substring(0, 32);
							phoneDescriptor.SetValue(entity, ac.formatPhone(text, country, false));
						}
					}
					break;
				// Non-int values first try a whole conversion after stripping a leading '$' and
				// trailing '%', so "$45%" stores 45.
				case Act.Framework.Database.FieldDataType.Number:
					if (value is int)
					{
						fd.SetValue(entity, value);
					}
					else
					{
						try
						{
							fd.SetValue(entity, System.Convert.ToInt32(text.TrimStart('$').TrimEnd('%')));
						}
						catch
						{
							// Fallback keeps digits up to the first '.', so "1,234.56" stores 1234
							// and "12.7" stores 12, truncating rather than rounding.
							string digits = "";
							foreach (char ch in text)
							{
								if (char.IsDigit(ch))
									digits += ch.ToString();
								else if (ch == '.')
									break;
							}
							// Text with no digits before any '.' leaves an empty string here,
							// whose conversion throws out of this method.
							fd.SetValue(entity, System.Convert.ToInt32(digits));
						}
					}
					break;
				case Act.Framework.Database.FieldDataType.Currency:
				case Act.Framework.Database.FieldDataType.Decimal:
					if (value is decimal)
					{
						fd.SetValue(entity, value);
					}
					else
					{
						// Spaces, '$' and a trailing '%' are removed before conversion: "$1
						// 250.50" stores 1250.50, and "50%" stores 50, not 0.5.
						string cleaned = text.Replace(" ", "").Replace("$", "").TrimEnd('%');
						try
						{
							fd.SetValue(entity, System.Convert.ToDecimal(cleaned));
						}
						catch (System.Exception ex)
						{
							// The exception is rethrown with the cleaned text in its message and
							// the original exception as inner exception.
							throw new System.Exception("Invalid decimal value '" + cleaned + "' - " + ex.Message, ex);
						}
					}
					break;
				case Act.Framework.Database.FieldDataType.YesNo:
					if (value is bool)
					{
						fd.SetValue(entity, value);
					}
					else
					{
						bool flag = false;
						// "true", "yes", "y" and "1" in any case mean true and any other text
						// means false; this set includes "y", which getField_Bool does not accept.
						switch (text.ToLower())
						{
							case "true":
							case "yes":
							case "y":
							case "1":
								flag = true;
								break;
						}
						fd.SetValue(entity, flag);
					}
					break;
				case Act.Framework.Database.FieldDataType.Character:
				case Act.Framework.Database.FieldDataType.InitialCaps:
				case Act.Framework.Database.FieldDataType.Lowercase:
				case Act.Framework.Database.FieldDataType.Uppercase:
				case Act.Framework.Database.FieldDataType.Email:
					{
						// Text longer than the field's StringSizeAttribute is cut to that size,
						// e.g. size 10 turns "Hello World!" into "Hello Worl".
						Act.Framework.MutableEntities.StringSizeAttribute sizeAttribute = (Act.Framework.MutableEntities.StringSizeAttribute)fd.Attributes[typeof(Act.Framework.MutableEntities.StringSizeAttribute)];
						if (sizeAttribute.Size < text.Length)
							fd.SetValue(entity, text.Substring(0, (int)sizeAttribute.Size));
						else
							fd.SetValue(entity, text);
					}
					break;
				// Memo fields receive the original value, untrimmed and unconverted.
				case Act.Framework.Database.FieldDataType.Memo:
					fd.SetValue(entity, value);
					break;
				// Any other type stores the trimmed text.
				default:
					fd.SetValue(entity, text);
					break;
			}
			return true;
		}

		/// <summary>
		/// Skips null or whitespace values; the name resolves against recordType and the write goes
		/// through setField_IfDifferent without history.
		/// </summary>
		public bool setField_IfValueNotBlank(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, object value, string formatString = null)
		{
			if (value != null && !string.IsNullOrWhiteSpace(value.ToString()))
				return setField_IfDifferent(entity, getFieldDescriptor(fieldName), value, formatString, false);
			return false;
		}

		public bool setField_IfValueNotBlank(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, object value)
		{
			if (value != null && !string.IsNullOrWhiteSpace(value.ToString()))
				return setField_IfDifferent(entity, fd, value, null, false);
			return false;
		}

		public bool setField_IfFieldBlank(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, object value, string formatString = null)
		{
			return setField_IfFieldBlank(entity, getFieldDescriptor(entity, fieldName), value, formatString);
		}

		/// <summary>
		/// "Blank" means the field's display string is empty, so a Yes/No or numeric field that
		/// formats to text is never considered blank.
		/// </summary>
		public bool setField_IfFieldBlank(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, object value, string formatString = null)
		{
			string current = getField_String(entity, fd, null, "");
			if (string.IsNullOrEmpty(current))
			{
				setField(entity, fd, value, formatString);
				return true;
			}
			return false;
		}

		/// <summary>
		/// Unlike the descriptor overload, this one takes notBlank before formatString; with
		/// notBlank left true, blank values are skipped before any lookup.
		/// </summary>
		public bool setField_IfDifferent(Act.Framework.MutableEntities.MutableEntity entity, string fieldname, object value, bool notBlank = true, string formatString = null, bool addFieldChangeHistory = false)
		{
			if (notBlank && (value == null || string.IsNullOrWhiteSpace(value.ToString())))
				return false;
			Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd = getFieldDescriptor(fieldname);
			if (fd != null)
				return setField_IfDifferent(entity, fd, value, formatString, addFieldChangeHistory);
			return false;
		}

		/// <summary>
		/// Compares display strings, not raw values, so a currency field showing "$5.00" differs
		/// from the value "5" and is rewritten.
		/// </summary>
		public bool setField_IfDifferent(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, object value, string formatString = null, bool addFieldChangeHistory = false)
		{
			string oldValue = getField_String(entity, fd, null, "");
			string newValue = value != null ? value.ToString() : "";
			// The comparison ignores case, so changing only letter case, such as "smith" to
			// "Smith", is not written.
			if (newValue.Equals(oldValue, System.StringComparison.InvariantCultureIgnoreCase))
				return false;

			// Logs the change before writing, so the log line appears even if setField then
			// declines the write.
			Logging.WriteLine(fd.DisplayName + " changes from '" + oldValue + "' to '" + newValue + "'", null, true, false, false, null);
			setField(entity, fd, value, formatString);
			// History is added only for Contact entities, with a "Field Changed" history type and
			// the current time as both start and end.
			if (addFieldChangeHistory && entity is Act.Framework.Contacts.Contact)
			{
				actfwk.Histories.CreateHistory((Act.Framework.Contacts.Contact)entity, System.Guid.Empty, actfwk.Histories.GetHistoryType("Field Changed"), false, System.DateTime.Now, System.DateTime.Now, "Field changed", fd.DisplayName + " changed from '" + oldValue + "' to '" + newValue + "'");
			}
			return true;
		}

		/// <summary>
		/// Reads the pick-list binding for the descriptor and reports whether entries are limited
		/// to the list.
		/// </summary>
		public bool isLimitList(Act.Framework.MutableEntities.MutableEntityFieldDescriptor FD)
		{
			Act.Framework.PickLists.IPickListControlSupport pickListSupport = actfwk.PickLists;
			return pickListSupport.GetPickListBindingInfo(FD).IsLimitToList;
		}

		/// <summary>
		/// New descriptors always belong to recordType, so field creation needs an instance built
		/// with the two-argument constructor.
		/// </summary>
		private Act.Framework.Database.FieldDescriptor newFieldDescriptor(string fieldName, string fieldAlias, Act.Framework.Database.FieldDataType fieldType, bool allowBlank, bool isPrimaryField, bool generateHistory)
		{
			Act.Framework.Database.FieldDescriptor fd = new Act.Framework.Database.FieldDescriptor(fieldName, fieldAlias, recordType, fieldType);
			fd.AllowEmpty = allowBlank;
			fd.IsPrimary = isPrimaryField;
			fd.IsTracked = generateHistory;
			return fd;
		}

		private void addField(string fieldName, string fieldAlias, Act.Framework.Database.FieldDataType fieldType, bool allowBlank, bool isPrimaryField, bool generateHistory)
		{
			Act.Framework.Database.FieldDescriptor fd = newFieldDescriptor(fieldName, fieldAlias, fieldType, allowBlank, isPrimaryField, generateHistory);
			actfwk.Fields.Save(fd);
		}

		/// <summary>
		/// Returns null for a null or empty pick-list name or when no pick list comes back;
		/// otherwise it wraps the list obtained from ac.PickLists.getPickList.
		/// </summary>
		public Act.Framework.Database.PickListAttribute newPickListAttribute(string pickListName, string pickListDescription, System.Collections.Generic.List<Act.Framework.PickLists.PickListItem> pickListItems)
		{
			Act.Framework.Database.PickListAttribute attribute = null;
			if (pickListName != null && pickListName != string.Empty)
			{
				Act.Framework.PickLists.PickList pickList = ac.PickLists.getPickList(pickListName, true, pickListDescription, pickListItems, Act.Framework.PickLists.PickListType.String);
				if (pickList != null)
					attribute = new Act.Framework.Database.PickListAttribute(pickList, false, false, true, false);
			}
			return attribute;
		}

		/// <summary>
		/// Length, default, mask and pick list are applied only to the four character-like types;
		/// any other fieldType is saved with only the basic properties set in newFieldDescriptor.
		/// </summary>
		public void addField_Character(string fieldName, int fieldLength, Act.Framework.Database.FieldDataType fieldType = Act.Framework.Database.FieldDataType.Character, bool allowBlank = true, bool isPrimaryField = false, bool generateHistory = false, string defaultValue = null, string fieldMask = null, Act.Framework.Database.PickListAttribute dropdownList = null)
		{
			Act.Framework.Database.FieldDescriptor fd = newFieldDescriptor(fieldName, fieldName, fieldType, allowBlank, isPrimaryField, generateHistory);
			switch (fieldType)
			{
				case Act.Framework.Database.FieldDataType.Character:
				case Act.Framework.Database.FieldDataType.InitialCaps:
				case Act.Framework.Database.FieldDataType.Lowercase:
				case Act.Framework.Database.FieldDataType.Uppercase:
					fd.Attributes[Act.Framework.Database.FieldProperty.Length] = new Act.Framework.Database.LengthAttribute(fieldLength);
					fd.Attributes[Act.Framework.Database.FieldProperty.DefaultValue] = new Act.Framework.Database.DefaultValueAttribute(defaultValue);
					fd.Attributes[Act.Framework.Database.FieldProperty.Mask] = new Act.Framework.Database.MaskAttribute(fieldMask);
					if (dropdownList != null)
						fd.Attributes[Act.Framework.Database.FieldProperty.PickList] = dropdownList;
					break;
			}
			actfwk.Fields.Save(fd);
		}

		/// <summary>
		/// Currency fields are created with 16 digits before and 2 after the decimal point.
		/// </summary>
		public void addField_Currency(string fieldName, bool allowBlank = true, bool isPrimaryField = false, bool generateHistory = false, decimal defaultValue = default(decimal))
		{
			addField_Decimal(fieldName, fieldName, Act.Framework.Database.FieldDataType.Currency, allowBlank, isPrimaryField, generateHistory, defaultValue, 16, 2, null);
		}

		public void addField_Date(string fieldname, bool allowBlank = true, bool isPrimaryField = false, bool generateHistory = false)
		{
			addField(fieldname, fieldname, Act.Framework.Database.FieldDataType.Date, allowBlank, isPrimaryField, generateHistory);
		}

		public void addField_DateTime(string fieldName, bool allowBlank = true, bool isPrimaryField = false, bool generateHistory = false)
		{
			addField(fieldName, fieldName, Act.Framework.Database.FieldDataType.DateTime, allowBlank, isPrimaryField, generateHistory);
		}

		public void addField_Time(string fieldName, bool allowBlank = true, bool isPrimaryField = false, bool generateHistory = false)
		{
			addField(fieldName, fieldName, Act.Framework.Database.FieldDataType.Time, allowBlank, isPrimaryField, generateHistory);
		}

		/// <summary>
		/// Creates a blank-allowed, non-primary, untracked decimal with a zero default, 16 digits
		/// before and 9 after the point unless given.
		/// </summary>
		public void addField_Decimal(string fieldName, int leftPrecision = 16, int rightPrecision = 9)
		{
			addField_Decimal(fieldName, fieldName, Act.Framework.Database.FieldDataType.Decimal, true, false, false, decimal.Zero, leftPrecision, rightPrecision, null);
		}

		private void addField_Decimal(string fieldName, string fieldAlias, Act.Framework.Database.FieldDataType fieldType, bool allowBlank, bool isPrimaryField, bool generateHistory, decimal defaultValue, int leftPrecision, int rightPrecision, Act.Framework.Database.PickListAttribute dropdownList)
		{
			Act.Framework.Database.FieldDescriptor fd = newFieldDescriptor(fieldName, fieldAlias, fieldType, allowBlank, isPrimaryField, generateHistory);
			// Precision, default and pick list are applied only to Decimal and Currency; other
			// types are saved without them.
			if (fieldType == Act.Framework.Database.FieldDataType.Decimal || fieldType == Act.Framework.Database.FieldDataType.Currency)
			{
				fd.Attributes[Act.Framework.Database.FieldProperty.DecimalPrecision] = new Act.Framework.Database.DecimalPrecisionAttribute(leftPrecision, rightPrecision);
				fd.Attributes[Act.Framework.Database.FieldProperty.DefaultValue] = new Act.Framework.Database.DefaultValueAttribute(defaultValue);
				if (dropdownList != null)
					fd.Attributes[Act.Framework.Database.FieldProperty.PickList] = dropdownList;
			}
			actfwk.Fields.Save(fd);
		}

		/// <summary>
		/// The field name doubles as its alias.
		/// </summary>
		public void addField_YesNo(string fieldName, bool allowBlank = true, bool isPrimaryField = false, bool generateHistory = false, bool defaultValue = false)
		{
			addField_YesNo(fieldName, fieldName, allowBlank, isPrimaryField, generateHistory, defaultValue);
		}

		private void addField_YesNo(string fieldName, string fieldAlias, bool allowBlank = true, bool isPrimaryField = false, bool generateHistory = false, bool defaultValue = false)
		{
			Act.Framework.Database.FieldDescriptor fd = newFieldDescriptor(fieldName, fieldAlias, Act.Framework.Database.FieldDataType.YesNo, allowBlank, isPrimaryField, generateHistory);
			fd.Attributes[Act.Framework.Database.FieldProperty.DefaultValue] = new Act.Framework.Database.DefaultValueAttribute(defaultValue);
			actfwk.Fields.Save(fd);
		}

		public Act.Framework.MutableEntities.Accessor getAccessor_ForTeam(Act.Framework.Teams.Team t)
		{
			return getAccessor_ForTeam(t.Name);
		}

		/// <summary>
		/// Contact accessors are matched on "&lt;AccessorType&gt;-&lt;Name&gt;", case-sensitive,
		/// e.g. "Team-Sales"; an empty name or no match gives Accessor.Empty.
		/// </summary>
		public Act.Framework.MutableEntities.Accessor getAccessor_ForTeam(string teamName)
		{
			if (!string.IsNullOrEmpty(teamName))
			{
				Act.Framework.MutableEntities.Accessor[] accessors = actfwk.Contacts.GetAccessors();
				string key = "Team-" + teamName;
				for (int i = 0; i < accessors.Length; i++)
				{
					if (accessors[i].AccessorType.ToString() + "-" + accessors[i].Name == key)
						return accessors[i];
				}
			}
			return Act.Framework.MutableEntities.Accessor.Empty;
		}

		/// <summary>
		/// Looks the user up by display name, not logon.
		/// </summary>
		public Act.Framework.MutableEntities.Accessor getAccessor_ForUser(Act.Framework.Users.User u)
		{
			return getAccessor_ForUser(u.DisplayName);
		}

		/// <summary>
		/// Same "&lt;AccessorType&gt;-&lt;Name&gt;" matching as the team lookup, with "User-" as
		/// the prefix; an empty name is searched rather than short-circuited.
		/// </summary>
		public Act.Framework.MutableEntities.Accessor getAccessor_ForUser(string userName)
		{
			Act.Framework.MutableEntities.Accessor[] accessors = actfwk.Contacts.GetAccessors();
			string key = "User-" + userName;
			for (int i = 0; i < accessors.Length; i++)
			{
				if (accessors[i].AccessorType.ToString() + "-" + accessors[i].Name == key)
					return accessors[i];
			}
			return Act.Framework.MutableEntities.Accessor.Empty;
		}

		public Act.Framework.MutableEntities.Accessor getAccessor_ForUser_FromField(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
		{
			return getAccessorForUser_FromField(entity, getFieldDescriptor(fieldName));
		}

		/// <summary>
		/// The field's text is treated as a user name passed to ac.Users.getUser; a blank field, a
		/// missing user or an exception during lookup all give Accessor.Empty.
		/// </summary>
		public Act.Framework.MutableEntities.Accessor getAccessorForUser_FromField(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
		{
			if (fd != null)
			{
				string userName = getField_String(entity, fd, null, "");
				if (userName != string.Empty)
				{
					try
					{
						Act.Framework.Users.User user = ac.Users.getUser(userName, null, true);
						if (user != null)
							return getAccessor_ForUser(user);
					}
					catch
					{
					}
				}
			}
			return Act.Framework.MutableEntities.Accessor.Empty;
		}

		/// <summary>
		/// emptyFields receives the display name of each primary field of recordType found missing,
		/// and the method returns true only when that list stays empty.
		/// </summary>
		public bool check_AllPrimaryFieldsHaveValues(Act.Framework.MutableEntities.MutableEntity entity, out System.Collections.Generic.List<string> emptyFields)
		{
			emptyFields = new System.Collections.Generic.List<string>();
			Act.Framework.MutableEntities.MutableEntityFieldDescriptor[] descriptors = GetPrimaryFieldDescriptors();
			foreach (Act.Framework.MutableEntities.MutableEntityFieldDescriptor descriptor in descriptors)
			{
				// A null value, a DBNull or an empty string counts as missing.
				object fieldValue = descriptor.GetValue(entity);
				if (fieldValue == null || fieldValue == System.DBNull.Value || fieldValue.ToString() == string.Empty)
					emptyFields.Add(descriptor.DisplayName);
			}
			return emptyFields.Count == 0;
		}

		/// <summary>
		/// Rebuilds a typed list by collecting every entity ID and fetching those IDs again through
		/// the contact manager.
		/// </summary>
		public Act.Framework.Contacts.ContactList ConvertToContactList(Act.Framework.MutableEntities.MutableEntityList meList)
		{
			System.Collections.Generic.List<System.Guid> ids = new System.Collections.Generic.List<System.Guid>();
			foreach (Act.Framework.MutableEntities.MutableEntity e in meList)
				ids.Add(e.ID);
			return actfwk.Contacts.GetContactsByID(null, ids.ToArray());
		}

		public Act.Framework.Companies.CompanyList ConvertToCompanyList(Act.Framework.MutableEntities.MutableEntityList meList)
		{
			System.Collections.Generic.List<System.Guid> ids = new System.Collections.Generic.List<System.Guid>();
			foreach (Act.Framework.MutableEntities.MutableEntity e in meList)
				ids.Add(e.ID);
			return actfwk.Companies.GetCompaniesByID(null, ids.ToArray());
		}

		public Act.Framework.Groups.GroupList ConvertToGroupList(Act.Framework.MutableEntities.MutableEntityList meList)
		{
			System.Collections.Generic.List<System.Guid> ids = new System.Collections.Generic.List<System.Guid>();
			foreach (Act.Framework.MutableEntities.MutableEntity e in meList)
				ids.Add(e.ID);
			return actfwk.Groups.GetGroupsByID(null, ids.ToArray());
		}

		public Act.Framework.Opportunities.OpportunityList ConvertToOpportunityList(Act.Framework.MutableEntities.MutableEntityList meList)
		{
			System.Collections.Generic.List<System.Guid> ids = new System.Collections.Generic.List<System.Guid>();
			foreach (Act.Framework.MutableEntities.MutableEntity e in meList)
				ids.Add(e.ID);
			return actfwk.Opportunities.GetOpportunitiesByID(null, ids.ToArray());
		}

		/// <summary>
		/// recordType is not set here, so recordType-based methods see the enum's default value.
		/// </summary>
		public MutableEntities(ActLibrary actlibrary)
		{
			ac = actlibrary;
			actfwk = ac.actfwk;
		}

		/// <summary>
		/// Use this constructor before any recordType-based lookup or field creation.
		/// </summary>
		public MutableEntities(ActLibrary actlibrary, Act.Framework.RecordType rt)
		{
			ac = actlibrary;
			actfwk = ac.actfwk;
			recordType = rt;
		}
	}
}
