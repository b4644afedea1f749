/*
 * Wraps the Act framework's opportunity and opportunity-product calls for the rest of the program.
 * It reads and writes product fields by display name, "Table.Column" name or descriptor, and
 * creates and attaches products. It also reads and writes the eight opportunity user fields,
 * manages the earliest details note, runs field lookups, and resolves processes, stages and status
 * text. A field read resolves a name to a descriptor, takes the boxed value from GetValue, and
 * converts it by the descriptor's ACTFieldType, falling back to an empty string, zero, false, null
 * or DateTime.MinValue. Writes go through setField, which converts text or boxed values per field
 * type before PropertyDescriptor.SetValue. Framework calls go through actfwk and helpers through
 * ac, both reached from the MutableEntities base.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

using Act.Framework;
using Act.Framework.Companies;
using Act.Framework.ComponentModel;
using Act.Framework.Contacts;
using Act.Framework.CustomEntities;
using Act.Framework.Database;
using Act.Framework.Lookups;
using Act.Framework.MutableEntities;
using Act.Framework.Notes;
using Act.Framework.Opportunities;
using Act.Framework.Phones;
using Act.Framework.Users;
using Act.Shared.Collections;

using Process = Act.Framework.Opportunities.Process;

namespace IxviVex {
	/// <summary>
	/// Opportunity layer over MutableEntities; it declares no fields of its own, so its methods
	/// depend only on the actfwk and ac members they reach and can be called in any order.
	/// </summary>
	public class Opportunities : MutableEntities {

		/// <summary>
		/// Fixes the record type to Opportunity for the base class; the product helpers below query
		/// OpportunityProductManager directly instead.
		/// </summary>
		public Opportunities(ActLibrary actLibrary) : base(actLibrary, Act.Framework.RecordType.Opportunity) { }

		#region - Total Pricing -

		/// <summary>
		/// Sums the discount over every product on the opportunity as (Price - DiscountPrice) *
		/// Quantity. Example: Price 100, DiscountPrice 80 and Quantity 3 give 60, and a second line
		/// with equal Price and DiscountPrice adds 0. A null opportunity, a null product list or an
		/// empty list gives 0, and a DiscountPrice above Price contributes a negative amount.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public decimal TotalDiscount(Act.Framework.Opportunities.Opportunity opportunity) {
			decimal total = 0;

			if (opportunity != null) {
				CustomEntityList<OpportunityProduct> products = opportunity.GetProducts(null);
				if (products != null && products.Count > 0) {
					foreach (OpportunityProduct product in products) {
						total += (product.Price - product.DiscountPrice) * product.Quantity;
					}
				}
			}
			return total;
		}

		#endregion

		#region - Opportunity -
		/// <summary>
		/// Fetches the opportunity with the given ID through GetOpportunitiesByID with no sort, and
		/// returns the first element of the resulting list.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Act.Framework.Opportunities.Opportunity getOppportunity(Guid _ID) {
			return actfwk.Opportunities.GetOpportunitiesByID(null, new Guid[] { _ID })[0];
		}

		/// <summary>
		/// Returns the catalog product that Products.GetProductByName resolves for the given name.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Product getProduct(string _Name) {
			return actfwk.Products.GetProductByName(_Name);
		}

		/// <summary>
		/// Same as getProduct but keyed on the product's item number.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Product getProductByItemNumber(string _ItemNumber) {
			return actfwk.Products.GetProductByItemNumber(_ItemNumber);
		}

		#endregion

		#region - opportunityProduct -
		/// <summary>
		/// Finds an opportunity-product descriptor by its exact, case-sensitive "Table.Column" name
		/// or by its display name compared ignoring case. The first match in GetFieldDescriptors
		/// order wins. A miss, a null _FieldName reaching ToLower, or a descriptor that can't be
		/// cast to CustomEntityFieldDescriptor all end in the same "not found" exception.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public CustomEntityFieldDescriptor getOpportunityProductFieldDescriptor(string _FieldName) {
			try {
				foreach (DBFieldDescriptor fd in actfwk.Products.OpportunityProductManager.GetFieldDescriptors()) {
					// The display-name test skips descriptors without a display name; an
					// exception here lands in the empty catch and ends the search.
					if (fd.TableName + "." + fd.ColumnName == _FieldName // i.e. [TblProducts.BidNumber]
						|| (fd.DisplayName != null && (fd.DisplayName).ToLower() == _FieldName.ToLower())) {
						return (CustomEntityFieldDescriptor)fd;
					}
				}
			}
			catch {
			}

			throw new Exception("opportunity product field descriptor not found '" + _FieldName + "'");
		}

		/// <summary>
		/// Delegates to getSuperProductFieldDescriptor, so it matches display names only and never
		/// "Table.Column" names.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public CustomEntityFieldDescriptor getProductFieldDescriptor(string _FieldName) {
			return getSuperProductFieldDescriptor(_FieldName);
		}

		/// <summary>
		/// Searches only the custom-entity descriptors of OpportunityProductManager, matching
		/// display names ignoring case, so "bid number" finds a field shown as "Bid Number".
		/// Descriptors with a null display name are skipped. A miss or any exception during the
		/// scan ends in the "not found" exception, so callers never receive null.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public CustomEntityFieldDescriptor getSuperProductFieldDescriptor(string _FieldName) {
			try {
				foreach (CustomEntityFieldDescriptor fd in actfwk.Products.OpportunityProductManager.GetCustomEntityFieldDescriptors()) {
					if (fd.DisplayName != null && _FieldName.ToLower() == (fd.DisplayName).ToLower()) {
						return fd;
					}
				}
			}
			catch {
			}

			throw new System.Exception("opportunity FieldDescriptor not found '" + _FieldName + "'");
		}

		/// <summary>
		/// Matches the exact, case-sensitive "Table.Column" string against the custom-entity
		/// descriptors, such as "TblProducts.BidNumber", without consulting display names. It
		/// throws the same "not found" exception on a miss.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public CustomEntityFieldDescriptor getProductFieldDescriptor_ByColumnName(string _FieldName) {
			try {
				foreach (CustomEntityFieldDescriptor fd in actfwk.Products.OpportunityProductManager.GetCustomEntityFieldDescriptors()) {
					if (_FieldName == (fd.TableName + "." + fd.ColumnName)) {
						return fd;
					}
				}
			}
			catch {
			}

			throw new System.Exception("opportunity FieldDescriptor not found '" + _FieldName + "'");
		}

		/// <summary>
		/// Resolves the name with getFieldDescriptor rather than the product descriptor lookups,
		/// then reads through the descriptor overload.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public DateTime getProductField_DateTime(OpportunityProduct _OppProduct, string _FieldName) {
			MutableEntityFieldDescriptor fd = getFieldDescriptor(_FieldName);
			return getProductField_DateTime(_OppProduct, fd);
		}

		/// <summary>
		/// Returns a value stored as a DateTime, or a string that DateTime.TryParse accepts under
		/// the current culture. Null arguments, null, DBNull, unparsable text and any other type
		/// all give DateTime.MinValue, which callers must read as "no date".
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public DateTime getProductField_DateTime(OpportunityProduct _OppProduct, MutableEntityFieldDescriptor _FieldDescriptor) {
			object objValue;

			if (_FieldDescriptor != null && _OppProduct != null) {
				objValue = _FieldDescriptor.GetValue(_OppProduct);
				if (objValue != System.DBNull.Value && objValue != null) {
					if (objValue.GetType() == typeof(DateTime)) {
						return (DateTime)objValue;
					}

					if (objValue.GetType() == typeof(string)) {
						DateTime dt;
						if (DateTime.TryParse(objValue.ToString(), out dt))
							return dt;
					}
				}
			}

			return DateTime.MinValue;
		}

		/// <summary>
		/// Formats a product field for display after resolving the name with
		/// getOpportunityProductFieldDescriptor, which accepts a display name or "Table.Column" and
		/// throws if neither matches. A null product returns empty before any lookup. Dates and
		/// annual events become a short date; with _LongDateFormat they become a two-digit month
		/// and day, a four-digit year and 12-hour time with AM/PM. Currency becomes "$#,##0.00", so
		/// 1234.5 yields "$1,234.50".
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string getProductField_String(OpportunityProduct _OppProduct, string _FieldName, bool _LongDateFormat = false) {
			object value;

			if (_OppProduct == null)
				return string.Empty;

			CustomEntityFieldDescriptor fd = getOpportunityProductFieldDescriptor(_FieldName);

			value = getProductField(_OppProduct, fd);
			if (value == null)
				return "";

			if ((fd.ACTFieldType == FieldDataType.Date || fd.ACTFieldType == FieldDataType.AnnualEvent) && value is DateTime) {
				if (_LongDateFormat)
					return ((DateTime)value).ToString("MM/dd/yyyy hh:mm tt");
				else
					return ((DateTime)value).ToShortDateString();
			}

			// The exact-type test means a Currency field boxed as anything other than decimal
			// skips formatting and falls through to plain ToString.
			if (fd.ACTFieldType == FieldDataType.Currency && value.GetType() == typeof(decimal)) {
				decimal v = (decimal)value;
				return v.ToString("$#,##0.00");
			}

			// DBNull can't pass the DateTime or decimal type tests above, so it lands here and
			// becomes an empty string rather than DBNull's own text.
			if (value == System.DBNull.Value)
				return "";

			return value.ToString();
		}

		/// <summary>
		/// Builds HTML from the plain formatter. If the text contains Environment.NewLine, each
		/// occurrence becomes "&lt;br /&gt;"; otherwise lone carriage returns do, so "a\r\nb" gives
		/// "a&lt;br /&gt;b". Only one of the two replacements runs, so text holding a newline
		/// sequence keeps any separate lone "\r".
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string getProductField_StringHTML(OpportunityProduct _OppProduct, CustomEntityFieldDescriptor _FieldDescriptor, string _StringFormat = null) {
			string result = getProductField_String(_OppProduct, _FieldDescriptor, _StringFormat);
			if (!string.IsNullOrEmpty(result)) {
				if (result.Contains(Environment.NewLine))
					result = result.Replace(Environment.NewLine, "<br />");
				else if (result.Contains("\r"))
					result = result.Replace("\r", "<br />");
			}
			return result;
		}

		/// <summary>
		/// Unlike the name-based overload, this descriptor-based formatter tells the date types
		/// apart. Time gives a short time, DateTime gives the default full ToString, and Date or
		/// AnnualEvent gives a short date. Currency decimals use "$#,##0.00". A null product, null
		/// descriptor, null value and DBNull all return an empty string, and any other value uses
		/// ToString.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string getProductField_String(OpportunityProduct _OppProduct, CustomEntityFieldDescriptor _FieldDescriptor, string _StringFormat = null) {
			object value;
			if (_FieldDescriptor != null && _OppProduct != null) {
				value = _FieldDescriptor.GetValue(_OppProduct);
				if (value != null && value != System.DBNull.Value) {
					if ((_FieldDescriptor.ACTFieldType == FieldDataType.Date || _FieldDescriptor.ACTFieldType == FieldDataType.AnnualEvent) && value is DateTime) {
						DateTime dateTime = (DateTime)value;
						return dateTime.ToShortDateString();
					}

					if (_FieldDescriptor.ACTFieldType == FieldDataType.Time && value is DateTime) {
						DateTime time = (DateTime)value;
						return time.ToShortTimeString();
					}

					if (_FieldDescriptor.ACTFieldType == FieldDataType.DateTime && value is DateTime) {
						DateTime dateTime = (DateTime)value;
						return dateTime.ToString();
					}

					if (_FieldDescriptor.ACTFieldType == FieldDataType.Currency && value is decimal) {
						decimal amount = (decimal)value;
						return amount.ToString("$#,##0.00");
					}

					return value.ToString();
				}
				else
					return "";
			}

			return string.Empty;
		}

		/// <summary>
		/// Raw read shared by the typed getters: returns whatever GetValue boxes, which may be
		/// DBNull, or null when either argument is null.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public object getProductField(OpportunityProduct _OppProduct, CustomEntityFieldDescriptor _FieldDescriptor) {
			object retVal;
			if (_OppProduct != null) {
				if (_FieldDescriptor != null)
					retVal = _FieldDescriptor.GetValue(_OppProduct);
				else
					retVal = null;
			}
			else
				retVal = null;

			return retVal;
		}

		/// <summary>
		/// The name goes through the display-name-only lookup, which throws on a miss before the
		/// value is read.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Nullable<int> getProductField_IntN(OpportunityProduct oppProduct, string fieldName) {
			return getProductField_IntN(oppProduct, getProductFieldDescriptor(fieldName));
		}

		/// <summary>
		/// Converts a field to a nullable int. Number fields holding a boxed int return it as is.
		/// Currency or Decimal fields holding a decimal are rounded by Convert.ToInt32 to the
		/// nearest integer with ties to even, so 2.6 gives 3, 2.5 gives 2 and 3.5 gives 4. Null
		/// inputs and DBNull give null.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Nullable<int> getProductField_IntN(OpportunityProduct _OppProduct, CustomEntityFieldDescriptor _FieldDescriptor) {
			if (_FieldDescriptor != null && _OppProduct != null) {
				object field_Value = _FieldDescriptor.GetValue(_OppProduct);
				if (field_Value != null) {
					if (_FieldDescriptor.ACTFieldType == FieldDataType.Number && field_Value is int)
						return (int)field_Value;
					if ((_FieldDescriptor.ACTFieldType == FieldDataType.Currency || _FieldDescriptor.ACTFieldType == FieldDataType.Decimal) && field_Value is Decimal)
						return Convert.ToInt32(field_Value);
				}
				// Any other non-null value is unboxed directly as int, so it must already be a
				// boxed int; a boxed string, long or double throws InvalidCastException here.
				if (field_Value != System.DBNull.Value && field_Value != null)
					return (int)field_Value;
				return null;
			}
			return null;
		}

		/// <summary>
		/// Returns zero for a null product or a null or DBNull value, while a name that matches no
		/// display name throws from the lookup.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public decimal getProductField_Decimal(OpportunityProduct _OppProduct, string _FieldName) {
			CustomEntityFieldDescriptor fd = getProductFieldDescriptor(_FieldName);
			return getProductField_Decimal(_OppProduct, fd);
		}

		/// <summary>
		/// Wraps the plain decimal result in a nullable, so the result always has a value and an
		/// empty field reads as 0, not null.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Nullable<decimal> getProductField_DecimalN(OpportunityProduct _OppProduct, string _FieldName) {
			decimal val;
			CustomEntityFieldDescriptor fd = getProductFieldDescriptor(_FieldName);
			val = getProductField_Decimal(_OppProduct, fd);
			return val;
		}

		/// <summary>
		/// _DefaultValue reaches the caller only when the product or descriptor is null, because
		/// the nullable built here always has a value. An empty field, null or DBNull, still
		/// returns zero.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public decimal getProductField_Decimal(OpportunityProduct _OppProduct, string _FieldName, decimal _DefaultValue) {
			CustomEntityFieldDescriptor fd = getProductFieldDescriptor(_FieldName);
			Nullable<decimal> nDecVal = new Nullable<decimal>(getProductField_Decimal(_OppProduct, fd, _DefaultValue));
			if (nDecVal.HasValue)
				return nDecVal.Value;

			return _DefaultValue;
		}

		/// <summary>
		/// Reads a decimal and uses the fallback only for null arguments. Null or DBNull values
		/// give zero, and a boxed decimal is returned whatever the field type. Any other value is
		/// unboxed as decimal, so a boxed int or double throws InvalidCastException.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public decimal getProductField_Decimal(OpportunityProduct _OppProduct, CustomEntityFieldDescriptor _FieldDescriptor, decimal _DefaultValue) {
			object val;

			if (_FieldDescriptor != null && _OppProduct != null) {
				val = _FieldDescriptor.GetValue(_OppProduct);
				if (val == System.DBNull.Value)
					return decimal.Zero;
				if (val == null)
					return decimal.Zero;
				if (_FieldDescriptor.ACTFieldType == FieldDataType.Decimal && val is decimal) // This is a Decimal value
					return (Decimal)val;
				if ((_FieldDescriptor.ACTFieldType == FieldDataType.Currency || _FieldDescriptor.ACTFieldType == FieldDataType.Decimal) && val is Decimal)
					return Convert.ToDecimal(val);
				return (Decimal)val;
			}
			return _DefaultValue;
		}

		/// <summary>
		/// Same conversion as the default-taking overload, but it reads through getProductField and
		/// returns zero for null arguments, null and DBNull. Example: a Currency field holding
		/// 19.99m returns 19.99, and an empty field returns 0.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public decimal getProductField_Decimal(OpportunityProduct _OppProduct, CustomEntityFieldDescriptor _FieldDescriptor) {
			object val;
			decimal retVal;
			if (_FieldDescriptor != null && _OppProduct != null) {
				val = getProductField(_OppProduct, _FieldDescriptor);
				if (val == System.DBNull.Value)
					retVal = decimal.Zero;
				else if (val == null)
					retVal = decimal.Zero;
				else if (_FieldDescriptor.ACTFieldType == FieldDataType.Decimal && val is decimal)
					retVal = (Decimal)val;
				else if ((_FieldDescriptor.ACTFieldType == FieldDataType.Currency || _FieldDescriptor.ACTFieldType == FieldDataType.Decimal) && val is Decimal)
					retVal = Convert.ToDecimal(val);
				else
					retVal = (Decimal)val;
			}
			else
				retVal = decimal.Zero;

			return retVal;
		}

		/// <summary>
		/// An empty or null name returns false without any lookup; otherwise the display-name
		/// lookup throws on a miss rather than returning false. YesNo fields holding a bool return
		/// it directly. Other values go through bool.TryParse on their text, which accepts only
		/// "true" or "false" in any case, so "Yes", "1" or DBNull's empty text give false.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool getProductField_Bool(OpportunityProduct _OppProduct, string _FieldName) {
			object objValue;
			bool bitValue = false;
			if (!string.IsNullOrEmpty(_FieldName)) {
				CustomEntityFieldDescriptor fd = getProductFieldDescriptor(_FieldName);
				if (fd != null && _OppProduct != null) {
					objValue = getProductField(_OppProduct, fd);
					if (objValue != null) {
						if (fd.ACTFieldType == FieldDataType.YesNo && objValue is bool)
							return (bool)objValue;
						if (bool.TryParse(objValue.ToString(), out bitValue))
							return bitValue;
					}
				}
			}
			return false;
		}

		/// <summary>
		/// Descriptor form of the bool reader with the same rules; null arguments and text that
		/// doesn't parse give false.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public bool getProductField_Bool(OpportunityProduct _OppProduct, CustomEntityFieldDescriptor _FieldDescriptor) {
			object objValue;

			bool retVal = false;
			if (_FieldDescriptor != null && _OppProduct != null) {
				objValue = getProductField(_OppProduct, _FieldDescriptor);
				if (objValue != null) {
					if (_FieldDescriptor.ACTFieldType == FieldDataType.YesNo && objValue is bool)
						return (bool)objValue;
					bool bitValue;
					if (bool.TryParse(objValue.ToString(), out bitValue))
						return bitValue;
				}
			}
			return retVal;
		}

		/// <summary>
		/// Returns defaultValue only when the nullable reader yields null, meaning a null product
		/// or a null or DBNull value; a name with no match throws from the lookup first.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public int getProductField_Int(OpportunityProduct oppProduct, string fieldname, int defaultValue) {
			Nullable<int> nInt = getProductField_IntN(oppProduct, fieldname);
			if (nInt.HasValue)
				return nInt.Value;
			return defaultValue;
		}

		/// <summary>
		/// Descriptor form: _DefaultValue replaces only a null reading, so a stored 0 is returned
		/// as 0.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public int getProductField_Int(OpportunityProduct _OppProduct, CustomEntityFieldDescriptor _FieldDescriptor, int _DefaultValue) {
			Nullable<int> nInt = getProductField_IntN(_OppProduct, _FieldDescriptor);
			if (nInt.HasValue)
				return nInt.Value;
			return _DefaultValue;
		}

		/// <summary>
		/// Writes a product field by display name. The name "Work Number (Phone)" with a non-empty
		/// value is intercepted: the value goes to ac.Users.getUser, any User returned becomes the
		/// record manager, and no field is written even when no user comes back. An empty value for
		/// that name is not intercepted and continues to the normal lookup. Any failure, including
		/// "not found", is rethrown as a new Exception carrying the field name and the original
		/// message.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public void setProductField(OpportunityProduct _Product, string _FieldName, object _FieldValue) {
			try {
				bool isPhone = _FieldName == "Work Number (Phone)";

				if (isPhone && _FieldValue != null && !string.IsNullOrEmpty(_FieldValue.ToString())) {
					User recordManager = ac.Users.getUser(null, _FieldValue.ToString(), false);
					if (recordManager != null)
						_Product.SetRecordManager(recordManager);
					return;
				}

				CustomEntityFieldDescriptor fd = getSuperProductFieldDescriptor(_FieldName);
				if (fd != null) {
					// A null value is passed on as an empty string, which setField turns into a
					// cleared field.
					if (_FieldValue != null) {
						setField(_Product, fd, _FieldValue);
					}
					else
						setField(_Product, fd, "");
				}
			}
			catch(Exception ex) {
				throw new Exception("Error (method:setProductField) : " + _FieldName + " : " + ex.Message);
			}
		}

		/// <summary>
		/// Descriptor form with no name-based interception at this level, although setField still
		/// checks the display name. A null descriptor does nothing, and errors are rethrown with
		/// only the original message.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public void setProductField(OpportunityProduct _Product, CustomEntityFieldDescriptor _FieldDescriptor, object _FieldValue) {
			try {
				if (_FieldDescriptor != null) {
					if (_FieldValue != null)
						setField(_Product, _FieldDescriptor, _FieldValue);
					else
						setField(_Product, _FieldDescriptor, "");
				}
			}
			catch (Exception ex) {
				throw new Exception("Error (method:setProductField) : " + ex.Message);
			}
		}

		/// <summary>
		/// Converts _FieldValue to the field's type and stores it through
		/// PropertyDescriptor.SetValue; a null descriptor is ignored. Null, or a value whose text
		/// is empty, clears the field by writing an empty string. For number, money and date fields
		/// the boxed type is tested first, and the ToString text is parsed only after those tests
		/// fail.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public void setField(OpportunityProduct _Product, CustomEntityFieldDescriptor _FieldDescriptor, object _FieldValue) {
			if (_FieldDescriptor == null)
				return;

			if (_FieldValue == null || _FieldValue.ToString() == string.Empty) {
				((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, "");
				return;
			}

			string txtValue = _FieldValue.ToString();
			// Same record-manager interception as the name-based setter, so a write to this field
			// by descriptor never stores the text itself either.
			if (_FieldDescriptor.DisplayName == "Work Number (Phone)") {
				User recordManager = ac.Users.getUser(null, txtValue, false);
				if (recordManager != null)
					_Product.SetRecordManager(recordManager);
				return;
			}

			switch (_FieldDescriptor.ACTFieldType) {
				// Accepts anything bool.TryParse reads, "true" or "false" in any case, plus "yes"
				// in any case as true; all other text, such as "no", "Y" or "1", stores false
				// rather than failing.
				case FieldDataType.YesNo:
					bool bitValue;
					if (bool.TryParse(txtValue, out bitValue))
						((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, bitValue);
					else if (txtValue.ToLower() == "yes")
						((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, true);
					else
						((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, false);
					break;
				case FieldDataType.Character:
				case FieldDataType.InitialCaps:
				case FieldDataType.Lowercase:
				case FieldDataType.Uppercase:
					// Text fields are cut to the declared StringSizeAttribute size instead of
					// being rejected: with a size of 10, a 15-character value stores its first 10
					// characters.
					StringSizeAttribute sizeAttribute = (StringSizeAttribute)_FieldDescriptor.Attributes[typeof(StringSizeAttribute)];
					if (sizeAttribute.Size < txtValue.Length)
						((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, txtValue.Substring(0, (int)sizeAttribute.Size));
					else
						((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, txtValue);
					break;
				// The literal "N/A" clears the field, and an int equal to Int32.MinValue or
				// Int32.MaxValue is stored as empty. Other text has a trailing % trimmed and is
				// parsed by Convert.ToDecimal under the current culture, then cast to int toward
				// zero, so "12.7%" stores 12 and "-3.9" stores -3. Text that doesn't parse throws
				// FormatException to the caller.
				case FieldDataType.Number:
					if (txtValue == "N/A")
						((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, "");
					else if (_FieldValue is int) {
						if ((Int32)_FieldValue == Int32.MinValue || (Int32)_FieldValue == Int32.MaxValue)
							((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, "");
						else
							((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, _FieldValue);
					}
					else
						((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, (int)Convert.ToDecimal(txtValue.TrimEnd(new char[] { '%' })));
					break;
				// Currency and Decimal share one path: "N/A" clears the field, decimals are stored
				// as is, and doubles go through Convert.ToDecimal.
				case FieldDataType.Currency:
				case FieldDataType.Decimal:
					if (txtValue == "N/A")
						((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, "");
					else if (_FieldValue is decimal)
						((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, _FieldValue);
					else if (_FieldValue is double)
						((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, Convert.ToDecimal(_FieldValue));
					else {
						// Text has every "$" and "," removed and trailing % trimmed before
						// parsing, so "$1,234.50" stores 1234.50 and "15%" stores 15, not 0.15.
						var amt = txtValue.Replace("$", "").Replace(",", "").TrimEnd(new char[] { '%' });
						((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, Convert.ToDecimal(amt));
					}
					break;
				// A DateTime other than MinValue is stored directly. A double or decimal is read
				// as an OLE Automation date, whose whole part counts days and whose fraction is
				// the time of day, so a .5 fraction means noon. DateTime.MinValue and all other
				// values go as text to ac.parseDate, and a null result clears the field. Any
				// exception in this block is swallowed and setField returns normally.
				case FieldDataType.Date:
				case FieldDataType.DateTime:
				case FieldDataType.AnnualEvent:
					try {
						if (_FieldValue is DateTime && (DateTime)_FieldValue != DateTime.MinValue)
							((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, _FieldValue);
						else if (_FieldValue is double)
							((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, DateTime.FromOADate((double)_FieldValue));
						else if (_FieldValue is decimal)
							((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, DateTime.FromOADate(Convert.ToDouble((decimal)_FieldValue)));
						else {
							DateTime? fdDate = ac.parseDate(txtValue);
							if (fdDate.HasValue)
								((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, fdDate.Value);
							else
								((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, "");
						}
					}
					catch {
					}
					break;
				// Phone fields are written through the PhoneNumberFieldDescriptor found by the
				// same "Table.Column" name. The text is passed through ac.formatPhone with the
				// country name that PhoneManager derives from the product.
				case FieldDataType.Phone:
					PhoneNumberFieldDescriptor fdPhone = (PhoneNumberFieldDescriptor)actfwk.PhoneManager.GetPhoneNumberFieldDescriptor(_FieldDescriptor.TableName + "." + _FieldDescriptor.ColumnName);
					string countryName = actfwk.PhoneManager.CountryNameFromEntity(_Product);
					((System.ComponentModel.PropertyDescriptor)fdPhone).SetValue(_Product, ac.formatPhone(txtValue, countryName, false));
					break;
				// Remaining field types receive the raw text unchanged.
				default:
					((System.ComponentModel.PropertyDescriptor)_FieldDescriptor).SetValue(_Product, txtValue);
					break;
			}
		}

		#endregion


		#region - Methods -
		#region - new_OpportunityProduct -
		/// <summary>
		/// Short form that passes an empty item number and a zero discount.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public OpportunityProduct new_OpportunityProduct(string _Name, decimal _Cost, decimal _Price, decimal _Quantity, Act.Framework.Opportunities.Opportunity opportunity = null) {
			return new_OpportunityProduct(_Name, "", _Cost, _Price, _Quantity, 0, opportunity);
		}

		/// <summary>
		/// Creates a product entity and sets its name, item number, cost, price, quantity and
		/// discount. Only when an opportunity is given is the product linked to it and saved with
		/// Update. Without one, the returned entity is unlinked and unsaved, and the caller must
		/// link it and call Update.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public OpportunityProduct new_OpportunityProduct(string _Name, string _ItemNumber, decimal _Cost, decimal _Price, decimal _Quantity, decimal _Discount, Act.Framework.Opportunities.Opportunity opportunity = null) {
			OpportunityProduct oppProduct;

			oppProduct = actfwk.Products.OpportunityProductManager.CreateCustomEntity();
			oppProduct.Name = _Name;
			oppProduct.ItemNumber = _ItemNumber;
			oppProduct.Cost = _Cost;
			oppProduct.Price = _Price;
			oppProduct.Quantity = _Quantity;
			oppProduct.Discount = _Discount;
			if(opportunity != null) {
				// GetOpportunityAsOpportunityList turns the single opportunity into the
				// OpportunityList that SetOpportunities takes.
				oppProduct.SetOpportunities(actfwk.Opportunities.GetOpportunityAsOpportunityList(opportunity));
				oppProduct.Update();
			}

			return oppProduct;
		}


		#endregion

		#region - add_OpportunityProduct -
		/// <summary>
		/// Short form with an empty item number; it goes through the retrying overload below.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Act.Framework.Opportunities.OpportunityProduct add_OpportunityProduct(Act.Framework.Opportunities.Opportunity _Opp, string _Name, decimal _Cost, decimal _Price, decimal _Quantity) {
			return add_OpportunityProduct(_Opp, _Name, "", _Cost, _Price, _Quantity);
		}

		/// <summary>
		/// Retries the full add until it succeeds or five attempts have failed, showing a modal
		/// error box after each failure. Trace: failures one to four raise patience to 1 through 4,
		/// show the message and loop. The fifth failure sets patience to 5, shows the message and
		/// returns null. Each attempt creates a fresh product entity.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Act.Framework.Opportunities.OpportunityProduct add_OpportunityProduct(Act.Framework.Opportunities.Opportunity _Opp, string _Name, string _ItemNumber, decimal _Cost, decimal _Price, decimal _Quantity) {
			int patience = 0;

			while (true) {
				try {
					return add_OpportunityProduct(_Opp, _Name, _ItemNumber, _Cost, _Price, _Quantity, 0);
				}
				catch (Exception err) {
					patience++;
					if (patience < 5) {
						MessageBox.Show("Error trying to add product: " + err.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
						continue;
					}

					MessageBox.Show("Error trying to add product: " + err.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
					return null;
				}
			}
		}


		/// <summary>
		/// Non-retrying short form with an empty item number; exceptions reach the caller.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public OpportunityProduct add_OpportunityProduct(Act.Framework.Opportunities.Opportunity _Opp, string _Name, decimal _Cost, decimal _Price, decimal _Quantity, decimal _Discount) {
			return add_OpportunityProduct(_Opp, _Name, "", _Cost, _Price, _Quantity, _Discount);
		}

		/// <summary>
		/// Creates the product without an opportunity, so new_OpportunityProduct doesn't save it.
		/// It then links the product, overwrites the empty item number and zero discount, and saves
		/// once with Update. Errors propagate to the caller; only the six-argument overload catches
		/// and retries.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public OpportunityProduct add_OpportunityProduct(Act.Framework.Opportunities.Opportunity _Opp, string _Name, string _ItemNumber, decimal _Cost, decimal _Price, decimal _Quantity, decimal _Discount) {
			OpportunityProduct oppProd;
			OpportunityProduct result;
			oppProd = new_OpportunityProduct(_Name, _Cost, _Price, _Quantity);
			oppProd.SetOpportunities(actfwk.Opportunities.GetOpportunityAsOpportunityList(_Opp));
			oppProd.Discount = _Discount;
			oppProd.ItemNumber = _ItemNumber;
			oppProd.Update();
			result = oppProd;
			return result;
		}
		#endregion


		#region - UserField Methods -
		/// <summary>
		/// Maps user-field numbers 1 through 8 to the User1 through User8 properties. Any other
		/// number, such as 0 or 9, gives null without touching the opportunity, while a null
		/// opportunity with a number in range throws.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		private object getUserFieldValue(Act.Framework.Opportunities.Opportunity _Opportunity, int _UserFieldNumber) {
			object objUserFieldValue;

			switch (_UserFieldNumber) {
				case 1:
					objUserFieldValue = _Opportunity.User1;
					break;
				case 2:
					objUserFieldValue = _Opportunity.User2;
					break;
				case 3:
					objUserFieldValue = _Opportunity.User3;
					break;
				case 4:
					objUserFieldValue = _Opportunity.User4;
					break;
				case 5:
					objUserFieldValue = _Opportunity.User5;
					break;
				case 6:
					objUserFieldValue = _Opportunity.User6;
					break;
				case 7:
					objUserFieldValue = _Opportunity.User7;
					break;
				case 8:
					objUserFieldValue = _Opportunity.User8;
					break;
				default:
					objUserFieldValue = null;
					break;
			}

			return objUserFieldValue;
		}


		/// <summary>
		/// Returns the user field only when it is boxed as exactly decimal. An int, double or
		/// numeric string, an out-of-range number, or an empty field all give zero. Example: User3
		/// holding 12.5m returns 12.5, but holding the string "12.5" it returns 0.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public decimal getUserField_Decimal(Act.Framework.Opportunities.Opportunity _Opportunity, int _UserFieldNumber) {
			object objValue;
			decimal retVal;

			objValue = getUserFieldValue(_Opportunity, _UserFieldNumber);
			if (objValue != null) {
				if (objValue.GetType() == typeof(decimal))
					retVal = (decimal)objValue;
				else
					retVal = decimal.Zero;
			}
			else
				retVal = decimal.Zero;

			return retVal;
		}

		/// <summary>
		/// Returns a stored DateTime or a string that DateTime.TryParse accepts. Other types,
		/// unparsable text, empty fields and out-of-range numbers give DateTime.MinValue.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public DateTime getUserField_DateTime(Act.Framework.Opportunities.Opportunity _Opportunity, int _UserFieldNumber) {
			object objValue;
			DateTime retVal;

			objValue = getUserFieldValue(_Opportunity, _UserFieldNumber);
			if (objValue != null) {
				if (objValue.GetType() == typeof(DateTime))
					retVal = (DateTime)objValue;
				else {
					if (objValue.GetType() == typeof(string)) {
						DateTime dateValue;
						if (DateTime.TryParse(objValue.ToString(), out dateValue)) {
							retVal = dateValue;
							return retVal;
						}
					}
					retVal = DateTime.MinValue;
				}
			}
			else
				retVal = DateTime.MinValue;

			return retVal;
		}

		/// <summary>
		/// Assigns the value unconverted to User1 through User8 by number; any other number is
		/// ignored without error.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public void setUserField(Act.Framework.Opportunities.Opportunity _Opportunity, int _UserFieldNumber, object _FieldValue) {
			switch (_UserFieldNumber) {
				case 1:
					_Opportunity.User1 = _FieldValue;
					break;
				case 2:
					_Opportunity.User2 = _FieldValue;
					break;
				case 3:
					_Opportunity.User3 = _FieldValue;
					break;
				case 4:
					_Opportunity.User4 = _FieldValue;
					break;
				case 5:
					_Opportunity.User5 = _FieldValue;
					break;
				case 6:
					_Opportunity.User6 = _FieldValue;
					break;
				case 7:
					_Opportunity.User7 = _FieldValue;
					break;
				case 8:
					_Opportunity.User8 = _FieldValue;
					break;
			}
		}
		#endregion

		#region - Notes/Details routines -
		/// <summary>
		/// Takes the earliest note on the opportunity, sorted ascending by date performed, and
		/// returns its text after Converters.ToPlainText, or an empty string when there is none.
		/// GetDetailsNote picks the same note, so the two stay consistent.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string GetDetailsText(Act.Framework.Opportunities.Opportunity opportunity) {
			string retVal;
			Act.Framework.Notes.NoteSortCriteria[] noteSortCriteria = new Act.Framework.Notes.NoteSortCriteria[]
			{
				new Act.Framework.Notes.NoteSortCriteria(new NoteFieldDescriptor(NoteField.DatePerformed), System.ComponentModel.ListSortDirection.Ascending)
			};

			NoteList detailsList = (NoteList)actfwk.Notes.GetNotes(noteSortCriteria, opportunity, null, false);
			if (detailsList != null && detailsList.Count > 0)
				retVal = Converters.ToPlainText(detailsList[0].NoteText);
			else
				retVal = "";

			return retVal;
		}

		/// <summary>
		/// Returns the earliest note by date performed, or null when the opportunity has none.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Note GetDetailsNote(Act.Framework.Opportunities.Opportunity opportunity) {
			Act.Framework.Notes.NoteSortCriteria[] orderBy = new Act.Framework.Notes.NoteSortCriteria[] {
				new Act.Framework.Notes.NoteSortCriteria(new NoteFieldDescriptor(NoteField.DatePerformed), System.ComponentModel.ListSortDirection.Ascending) };

			Act.Framework.Notes.NoteList noteList = (Act.Framework.Notes.NoteList)actfwk.Notes.GetNotes(orderBy, opportunity, null, false);
			if (noteList != null && noteList.Count > 0)
				return noteList[0];
			return null;
		}

		/// <summary>
		/// Creates a Memo note linked only to this opportunity, dated now unless a date is given,
		/// with the current user in both user-ID arguments, and saves it with Update.
		/// GetDetailsNote and GetDetailsText take the earliest note, so this note becomes the
		/// details note only if its date is the earliest.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public void AddDetailsNote(Act.Framework.Opportunities.Opportunity opportunity, string noteDetails, DateTime? noteDateTime = default(DateTime?)) {
			if (!noteDateTime.HasValue) noteDateTime = DateTime.Now;
			Act.Framework.Opportunities.OpportunityList opportunityList = actfwk.Opportunities.GetOpportunityAsOpportunityList(opportunity);
			Act.Framework.Notes.NoteType noteType = new Act.Framework.Notes.NoteType(SystemNoteType.Memo);
			Note details = actfwk.Notes.CreateNote(noteType, noteDetails, noteDateTime.Value, false, null, null, null, opportunityList, null, actfwk.CurrentUser.ID, actfwk.CurrentUser.ID);
			details.Update();
		}
		#endregion

		/// <summary>
		/// Looks up opportunities whose "_EditTime" is strictly after the given moment, so an edit
		/// at exactly that time is excluded. The date enters the criteria as DateTime.ToString()
		/// text in the current culture. Returns null when the descriptor is missing, and the list
		/// comes back unsorted.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Act.Framework.Opportunities.OpportunityList getOpportunitiesEditedAfter(DateTime _EditDate) {
			Act.Framework.MutableEntities.MutableEntityFieldDescriptor editTimeFd = getFieldDescriptor("_EditTime");
			if (editTimeFd != null) {
				Act.Framework.Lookups.Criteria[] critTableSearch = new Act.Framework.Lookups.Criteria[] {
					new Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.None, 0, 0,actfwk.Lookups.GetCriteriaColumn(editTimeFd),
					Act.Framework.Lookups.OperatorEnum.GreaterThan, _EditDate.ToString()) };

				return actfwk.Lookups.LookupOpportunitiesReplace(critTableSearch).GetOpportunities(null);
			}

			return null;
		}

		/// <summary>
		/// The name is resolved with getFieldDescriptor, and a null descriptor makes the lookup
		/// below return null.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Act.Framework.Opportunities.OpportunityList getOpportunitiesByField(string _SearchFieldName, object _SearchValue) {
			Act.Framework.MutableEntities.MutableEntityFieldDescriptor searchField = getFieldDescriptor(_SearchFieldName);
			return getOpportunitiesByField(searchField, _SearchValue);
		}

		/// <summary>
		/// Runs an equality lookup on one field and returns the matches sorted by creation time,
		/// oldest first; a null field returns null rather than an empty list.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Act.Framework.Opportunities.OpportunityList getOpportunitiesByField(MutableEntityFieldDescriptor _SearchField, object _SearchValue) {
			if (_SearchField != null) {
				Criteria[] critTableSearch = new Criteria[] { 
					new Criteria(LogicalOperator.None, 0, 0, actfwk.Lookups.GetCriteriaColumn(_SearchField), OperatorEnum.Equal, _SearchValue) };
				Act.Framework.Opportunities.OpportunityList ool = actfwk.Lookups.LookupOpportunitiesReplace(critTableSearch).GetOpportunities(SortByCreateDate);
				return ool;
			}
			return null;
		}

		/// <summary>
		/// Builds a single ascending sort on the named field through getFieldDescriptor, in the
		/// form GetOpportunities takes.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public SortCriteria[] SortByField(string _FieldName) {
			return new SortCriteria[] { new SortCriteria((PropertyDescriptor)getFieldDescriptor(_FieldName), ListSortDirection.Ascending) };
		}

		/// <summary>
		/// Builds a new one-element ascending sort on "_CreateTime" on each access;
		/// getOpportunitiesByField uses it.
		/// </summary>
		public SortCriteria[] SortByCreateDate {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
			get {
				return new SortCriteria[] { new SortCriteria((PropertyDescriptor)getFieldDescriptor("_CreateTime"), ListSortDirection.Ascending) };
			}
		}

		/// <summary>
		/// Returns the first linked contact under the ac.Contacts.SortBy_ContactName sort, or null
		/// when none is linked.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Act.Framework.Contacts.Contact getContact(Act.Framework.Opportunities.Opportunity _Opportunity) {
			Act.Framework.Contacts.ContactList contactList = _Opportunity.GetContacts(ac.Contacts.SortBy_ContactName);
			if (contactList != null && contactList.Count > 0)
				return contactList[0];

			return null;
		}

		/// <summary>
		/// Returns the first linked company under the ac.Companies.SortBy_CompanyName sort, or null
		/// when none is linked.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Act.Framework.Companies.Company getCompany(Act.Framework.Opportunities.Opportunity _Opportunity) {
			Act.Framework.Companies.CompanyList companiesList = _Opportunity.GetCompanies(ac.Companies.SortBy_CompanyName);
			if (companiesList != null && companiesList.Count > 0)
				return companiesList[0];

			return null;
		}

		#region - Stage and Process -
		/// <summary>
		/// Searches only the active processes, comparing each trimmed process name to processName
		/// exactly and case-sensitively; the argument itself is not trimmed. Example: a stored name
		/// "Sales " matches "Sales", but " Sales" matches nothing. The first match wins, and no
		/// match throws rather than returning null.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Act.Framework.Opportunities.Process GetProcess(string processName) {
			Process[] processes = actfwk.StageManager.ActiveProcesses;
			Process p = null;

			for (int processNum = 0; processNum < processes.Length; processNum++) {
				p = processes[processNum];
				if (p.Name.Trim() == processName) {
					return p;
				}
			}

			throw new Exception(String.Format("Unable to locate a process named '{0}'.  Please check configuration.", processName));
		}

		/// <summary>
		/// Parses "Process/Stage" text, so "Sales/Qualify" looks up stage "Qualify" in process
		/// "Sales". Anything after a second slash is ignored, so "A/B/C" uses A and B. Text with no
		/// slash returns null, while an unknown process or stage throws from the overloads below.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Stage GetStage(string processStageNames) {
			string[] stageLocation = processStageNames.Split(new char[] { '/' });
			if (stageLocation.Length > 1) {
				return GetStage(stageLocation[0], stageLocation[1]);
			}

			return null;
		}

		/// <summary>
		/// Resolves the process by name, then the stage by name; a miss at either step throws.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Stage GetStage(string processName, string stageName) {
			Process p = GetProcess(processName);
			return GetStage(p, stageName);
		}

		/// <summary>
		/// Compares stage names exactly and case-sensitively without trimming; the first stage in
		/// Stages order wins, and no match throws.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Stage GetStage(Process process, string stageName) {
			Stage[] stages = process.Stages;
			Stage stage;
			for (int stageNum = 0; stageNum < stages.Length; stageNum++) {
				stage = stages[stageNum];
				if (stage.Name == stageName) {
					return stage;
				}
			}

			throw new Exception(string.Format("Unable to locate a stage named '{0}' in process `{1}'. Please check configuration", process.Name, stageName));
		}

		/// <summary>
		/// The process lookup throws on a miss, then the stage is matched by its Number.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Stage GetStage(string processName, int stageNumber) {
			Process p = GetProcess(processName);
			return GetStage(p, stageNumber);
		}

		/// <summary>
		/// Matches Stage.Number rather than the array position, so stage number 1 need not sit at
		/// index 0; no match throws.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public Stage GetStage(Process process, int stageNumber) {
			Stage[] stages = process.Stages;
			Stage stage;
			for (int stageNum = 0; stageNum < stages.Length; stageNum++) {
				stage = stages[stageNum];
				if (stage.Number == stageNumber)
					return stage;
			}
			throw new Exception(string.Format("Unable to locate a stage number '{0}' in process `{1}'. Please check configuration", process.Name, stageNumber));

		}

		/// <summary>
		/// Maps status codes 0 to 3 to "Open", "Won", "Closed" and "Inactive"; any other number
		/// gives an empty string.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public string StatusNumberToString(int statusNumber) {
			string result;

			switch (statusNumber) {
				case 0:
					result = "Open";
					break;
				case 1:
					result = "Won";
					break;
				case 2:
					result = "Closed";
					break;
				case 3:
					result = "Inactive";
					break;
				default:
					result = "";
					break;
			}

			return result;
		}

		/// <summary>
		/// Inverse of StatusNumberToString with exact, case-sensitive text. Null, an empty string,
		/// lower-case "open" and any unknown text all map to Open. Example: StatusNumberToString(7)
		/// gives "", which maps back to Open, not 7.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
		public OpportunityStatus GetOpportunityStatus(string statusString) {
			OpportunityStatus result;

			string checkthis = statusString;
			switch (checkthis) {
				case "Open":
					result = OpportunityStatus.Open;
					break;
				case "Won":
					result = OpportunityStatus.Won;
					break;
				case "Closed":
					result = OpportunityStatus.Closed;
					break;
				case "Inactive":
					result = OpportunityStatus.Inactive;
					break;
				default:
					result = OpportunityStatus.Open;
					break;
			}

			return result;
		}
		#endregion

		#endregion
	}
}
