using System;
using System.Collections.Generic;

using Act.Framework.ComponentModel;
using Act.Framework.Contacts;
using Act.Framework.Database;
using Act.Framework.MutableEntities;
using Act.Framework.PickLists;
using Act.Framework.Teams;
using Act.Framework.Users;

/// <summary>
/// Application-specific extensions to the basic MutableEntities facilities for this application.<para />
/// </summary>
namespace IxviVex
{
	public partial class MutableEntities
	{
		public bool setField_IfValueNotBlank(MutableEntity entity, string fieldName, object value, string formatString = null)
		{
			// valueBlank is true only when value is non-null and has visible text, and only then
			// is setField_IfDifferent called. Null or whitespace returns false.
			bool valueBlank = false;

			//	same, but allows null value, treated same as String.Empty
			if (value != null)
				valueBlank = !string.IsNullOrWhiteSpace(value.ToString());

			return (valueBlank ?
					this.setField_IfDifferent(entity, this.getFieldDescriptor(fieldName), value, formatString)
					: false);
		}

		/// <summary>Sets the <paramref name="fd"/> field value only if the given value is not blank.<para /></summary>
		/// <param name="entity">Data entity whose data element is to be set.</param>
		/// <param name="fd">Field to set the data for..</param>
		/// <param name="value">Value to set into the field.</param>
		/// <returns>True if the data value was set; otherwise false.</returns>
		public bool setField_IfValueNotBlank(MutableEntity entity, MutableEntityFieldDescriptor fd, object value)
		{
			// This uses the same test as the name-based overload, but this one takes the
			// descriptor directly and applies no format string.
			bool valueBlank = false;
			if (value != null)
				valueBlank = !string.IsNullOrWhiteSpace(value.ToString());

			return (valueBlank ? this.setField_IfDifferent(entity, fd, value, formatString: null) : false);
		}

		public void setField_IfFieldBlank(MutableEntity entity, string fieldName, object value, string formatString = null)
		{
			// The return value of the descriptor overload is dropped here.
			this.setField_IfFieldBlank(entity, this.getFieldDescriptor(entity, fieldName), value, formatString);
		}
		public bool setField_IfFieldBlank(MutableEntity entity, MutableEntityFieldDescriptor fd, object value, string formatString = null)
		{
			// The field counts as blank when its current string is blank as judged by StringLib. A
			// null current value becomes "".
			string currentValue = this.getField_String(entity, fd, defaultValue: "");
			bool fieldBlank = StringLib.StringIsBlank(currentValue);
			if (!fieldBlank)
			{
				return false;
			}
			else
			{
				// This writes without comparing, so it returns true even when value equals the
				// current content.
				this.setField(entity, fd, value, formatString); return true;
			}
		}

		/// <summary>
		/// Set the field value if the value is different - may include an optional format string for formatting data when
		/// making comparison.  When <paramref name="notBlank"/> is set, a blank value is not set.
		/// </summary>
		/// <returns>True if the data value was updated; False if it was not.</returns>
		public bool setField_IfDifferent(MutableEntity entity,
		                                    string fieldname,
		                                    object value,
		                                    bool notBlank = true,
		                                    string formatString = null,
		                                    bool addFieldChangeHistory = false)
		{
			MutableEntityFieldDescriptor fd;
			bool valueUpdated;

			// With notBlank, a null or whitespace value returns false before the descriptor
			// lookup, so an unknown field name is not looked up then.
			if (notBlank && (value == null || string.IsNullOrWhiteSpace(value.ToString())))
			{
				valueUpdated = false;
			}
			else
			{
				fd = this.getFieldDescriptor(fieldname);
				// An unknown field name returns false instead of throwing.
				if (fd != null)
					valueUpdated = this.setField_IfDifferent(entity, fd, value, formatString, addFieldChangeHistory);
				else
					valueUpdated = false;
			}
			return valueUpdated;
		}

		/// <summary>Sets a new field value on an entity data object if the value is different from the current value.<para /></summary>
		/// <remarks>Only use <paramref name="formatString"/> when a value change can be detected - remmber that we assemble the values
		/// from multiple formats when changing or comparing.  The <paramref name="formatString"/> governs the "common" storage format
		/// for the comparison (as a idea to derived the most specific comparison - special case: decimal values &amp; 0.0).<para /></remarks>
		/// <param name="entity">Data entity to update.</param>
		/// <param name="fd">Identifier for the field.</param>
		/// <param name="value">Value to set into the field FD.</param>
		/// <param name="formatString">Format string for the value.</param>
		/// <param name="addFieldChangeHistory">True to record field changes in the history table for a Contact entity; ignored otherwise.</param>
		/// <returns>True if the value changed and the data was updated; otherwise false.</returns>
		public bool setField_IfDifferent(Act.Framework.MutableEntities.MutableEntity entity,
			Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd,
			object value,
			string formatString = null,
			bool addFieldChangeHistory = false)
		{
			string currentValue, valueAsString;
			bool valueUpdated;

			// get the value to be set into the entity, as a string, for comparison to current value.
			if (value != null)
				valueAsString = value.ToString();
			else
				valueAsString = String.Empty;

			// get the current value (if none exists, then COALESCE to the empty string)...
			currentValue = this.getField_String(entity, fd, defaultValue: "");

			// perform a case insensitive comparison of the values...
			//	If the two values are different...
			if (!String.Equals(valueAsString, currentValue, StringComparison.InvariantCultureIgnoreCase))
			{
				Logging.WriteLine(fd.ToString() + "; the current value, '" + currentValue + "' does not equal the desired value, '" + valueAsString + "'.",
					null, true, false, false, null);

				// ... then set the new value of the field
				this.setField(entity, fd, value, formatString);

				// ...and add a field change history entry
				//	Do this even if the value changes from non-blank to blank.
				if (addFieldChangeHistory)
				{
					if (entity is Contact contact)
					{
						// Both the start and end times are the local time of the change. The note
						// quotes the old and new strings as they were compared, not as they were
						// formatted.
						this.actfwk.Histories.CreateHistory(contact, Guid.Empty,
							this.actfwk.Histories.GetHistoryType("Field Change"),
							false, DateTime.Now, DateTime.Now,
							"Field value changed",
							fd.ToString() + " value changed from \"" + currentValue + "\" to \"" + valueAsString + "\"");
					}
				}

				valueUpdated = true;
			}
			else
			{
				valueUpdated = false;
			}

			return (valueUpdated);

		} // setField_IfDifferent

		public bool isLimitList(MutableEntityFieldDescriptor FD)
		{
			IPickListControlSupport ipclcs = (IPickListControlSupport)this.actfwk;
			// This cast assumes the descriptor is a DBFieldDescriptor and that actfwk supports
			// IPickListControlSupport. Otherwise the cast throws.
			PickListFieldBindingInfo pickListInfo = ipclcs.GetPickListBindingInfo((DBFieldDescriptor)FD);
			bool isLimitList = pickListInfo.IsLimitToList;
			return (isLimitList);
		}

		private FieldDescriptor newFieldDescriptor(string fieldName,
										 string fieldAlias,
										 FieldDataType fieldType,
										 bool allowBlank,
										 bool isPrimaryField,
										 bool generateHistory)
		{
			FieldDescriptor fd, rtn;

			// The descriptor is built for this.recordType. Callers choose the field type and
			// flags, and the alias equals the name in every public add method.
			fd = new FieldDescriptor(fieldName, fieldAlias, this.recordType, fieldType);

			fd.AllowBlank = allowBlank;

			fd.IsPrimaryField = isPrimaryField;

			fd.GenerateHistory = generateHistory;

			rtn = fd;
			return (rtn);
		}

		private void addField(string fieldName,
								 string fieldAlias,
								 FieldDataType fieldType,
								 bool allowBlank,
								 bool isPrimaryField,
								 bool generateHistory)
		{
			FieldDescriptor fd;

			fd = this.newFieldDescriptor(fieldName, fieldAlias, fieldType, allowBlank, isPrimaryField, generateHistory);

			this.actfwk.Fields.Add(fd);
		} // addField

		public PickListAttribute newPickListAttribute(string pickListName, string pickListDescription, List<PickListItem> pickListItems)
		{
			PickList pl;
			PickListAttribute pla = null;
			// A null or empty pick-list name yields null, so the field is created without a
			// drop-down.
			if (pickListName != null && pickListName != string.Empty)
			{
				// getPickList is called with true alongside the description and items. Null from
				// it also yields a null attribute.
				pl = this.ac.PickLists.getPickList(pickListName, true, pickListDescription, pickListItems, PickListType.Character);
				if (pl != null)
					pla = new PickListAttribute(pl, false, false, true, false);
			}
			return (pla);
		}

		public void addField_Character(
									string fieldName, int fieldLength,
									FieldDataType fieldType = FieldDataType.Character,
									bool allowBlank = true,
									bool isPrimaryField = false,
									bool generateHistory = false,
									string defaultValue = null,
									string fieldMask = null,
									PickListAttribute dropdownList = null)
		{
			string fieldAlias = fieldName;
			FieldDescriptor fd = this.newFieldDescriptor(fieldName, fieldAlias, fieldType,
				allowBlank, isPrimaryField, generateHistory);

			FieldDataType dataType = fieldType;

			// only the character-like types carry a length and the remaining attributes
			if (dataType >= FieldDataType.Character && dataType <= FieldDataType.Character + 3)
			{
				fd.Attributes[FieldProperty.Length] = new LengthAttribute(fieldLength);

				fd.Attributes[FieldProperty.DefaultValue] = new DefaultValueAttribute(defaultValue);

				fd.Attributes[FieldProperty.Mask] = new MaskAttribute(fieldMask);

				if (dropdownList != null)
					fd.Attributes[FieldProperty.PickList] = dropdownList;
			}

			// This path calls Fields.Save, while the other add methods call Fields.Add.
			this.actfwk.Fields.Save(fd);

		} // addField_Character

		public void addField_Currency(string fieldName,
									   bool allowBlank = true,
									   bool isPrimaryField = false,
									   bool generateHistory = false,
									   decimal defaultValue = 0M)
		{
			// Currency is passed as the type, so addField_Decimal skips its Decimal-only block.
			// The 16/2 precision and defaultValue are not applied here.
			this.addField_Decimal(
										 fieldName, fieldName, // name & alias
										 FieldDataType.Currency,
										 allowBlank, isPrimaryField, generateHistory,
										 defaultValue,
										 16, 2, // precision
										 null); // dropdown not allowed for currency
		} // addField_Currency

		public void addField_Date(string fieldname,
								   bool allowBlank = true,
								   bool isPrimaryField = false,
								   bool generateHistory = false)
		{
			this.addField(fieldname, fieldname, FieldDataType.Date, allowBlank, isPrimaryField, generateHistory);
		}
		public void addField_DateTime(string fieldName,
										bool allowBlank = true,
										bool isPrimaryField = false,
										bool generateHistory = false)
		{
			this.addField(fieldName, fieldName, FieldDataType.DateTime, allowBlank, isPrimaryField, generateHistory);
		}
		public void addField_Time(string fieldName,
									bool allowBlank = true,
									bool isPrimaryField = false,
									bool generateHistory = false)
		{
			this.addField(fieldName, fieldName, FieldDataType.Time, allowBlank, isPrimaryField, generateHistory);
		}

		/// <summary>
		/// Adds decimal number field to the fw.
		/// </summary>
		public void addField_Decimal(
									string fieldName,
									int leftPrecision = 16,
									int rightPrecision = 9)
		{
			// The defaults give 16 digits left and 9 right of the point, a blank allowed, no
			// history and a default of 0.
			this.addField_Decimal(
										 fieldName, fieldName, // name & alias
										 FieldDataType.Decimal,
										 true, false, false, // allsowBlank, isPrimaryField, generateHistory
										 0M,
										 leftPrecision, rightPrecision, // precision
										 null);
		}

		private void addField_Decimal(string fieldName,
									  string fieldAlias,
									  FieldDataType fieldType,
									  bool allowBlank,
									  bool isPrimaryField,
									  bool generateHistory,
									  decimal defaultValue,
									  int leftPrecision, int rightPrecision,
									  PickListAttribute dropdownList)
		{
			FieldDescriptor fd;

			fd = this.newFieldDescriptor(fieldName, fieldAlias, fieldType, allowBlank, isPrimaryField, generateHistory);

			// Precision, default and drop-down are attached only for FieldDataType.Decimal.
			if (fieldType == FieldDataType.Decimal)
			{
				fd.Attributes[FieldProperty.Precision] = new DecimalPrecisionAttribute(leftPrecision, rightPrecision);

				fd.Attributes[FieldProperty.DefaultValue] = new DefaultValueAttribute(defaultValue);

				if (dropdownList != null)
					fd.Attributes[FieldProperty.PickList] = dropdownList;
			}

			this.actfwk.Fields.Add(fd);

		} // addField_Decimal

		public void addField_YesNo(string fieldName,
			bool allowBlank = true, bool isPrimaryField = false, bool generateHistory = false, bool defaultValue = false)
		{
			this.addField_YesNo(fieldName, fieldName, allowBlank, isPrimaryField, generateHistory, defaultValue);
		}

		private void addField_YesNo(string fieldName,
									  string fieldAlias,
									  bool allowBlank = true,
									  bool isPrimaryField = false,
									  bool generateHistory = false,
									  bool defaultValue = false)
		{
			FieldDescriptor fd;

			fd = this.newFieldDescriptor(fieldName, fieldAlias, FieldDataType.YesNo, allowBlank, isPrimaryField, generateHistory);

			// Unlike the decimal path, the yes/no default is always attached.
			fd.Attributes[FieldProperty.DefaultValue] = new DefaultValueAttribute(defaultValue);

			this.actfwk.Fields.Add(fd);
		}


		/// <summary>
		/// A null team throws here when Name is read.
		/// </summary>
		public Accessor getAccessor_ForTeam(Team t)
		{ return (this.getAccessor_ForTeam(t.Name)); }

		public Accessor getAccessor_ForTeam(string teamName)
		{
			bool teamNameNotEmpty;
			Act.Framework.MutableEntities.Accessor[] accessors;
			string lookupKey;
			int i;
			string searchKey;
			AccessorType at;
			bool keyMatch;
			Act.Framework.MutableEntities.Accessor accessor;

			// An empty team name skips the scan and returns Accessor.Empty.
			teamNameNotEmpty = (!teamName.EmptyString(trimNullValue: false));
			if (teamNameNotEmpty)
			{
				accessors = this.actfwk.FieldUpdateAccessors.ToArray();
				// Keys compare case-sensitively as "<AccessorType>:<Name>". For example, a team
				// "Sales" matches only an accessor whose type prints as "Team" and whose name is
				// exactly "Sales".
				lookupKey = "Team:" + teamName;
				i = 0;
				// The do/while(false) runs exactly once. The break only leaves the inner for loop,
				// so afterwards i holds the index of the first matching accessor, or
				// accessors.Length when nothing matched.
				do
				{
					for (; i < accessors.Length; i++)
					{
						at = accessors[i].Type;
						searchKey = at.ToString() + ":" + accessors[i].Name;
						keyMatch = string.Equals(searchKey, lookupKey);
						if (keyMatch)
							break;
					}
				}
				while (false);

				// When no accessor matched, i equals accessors.Length and Accessor.Empty is
				// returned, so callers never get null.
				if (i < accessors.Length)
					accessor = accessors[i];
				else
					accessor = Accessor.Empty;
			}
			else
			{
				accessor = Accessor.Empty;
			}

			return (accessor);
		} // getAccessor_ForTeam

		/// <summary>
		/// A null user throws here when Name is read.
		/// </summary>
		public Accessor getAccessor_ForUser(User u)
		{ return (this.getAccessor_ForUser(u.Name)); } // getAccessor_ForUser
	}
}
