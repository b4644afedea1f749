/*
 * Static wrappers that each take loosely typed object arguments, cast them to a concrete type
 * (string, StringBuilder, char[], List, PropertyDescriptor or an Act framework type) and forward
 * to a single member call, returning the result boxed as object where it is a reference. Callers
 * can therefore handle strings, descriptors and entity managers without naming their types, but
 * every cast is checked at run time: a wrong type throws InvalidCastException. A null cast to
 * string or another class passes through, so null handling is left to the member being called.
 * Array-taking lookups expect exact array types, which GuidListToArray can produce from a List of
 * Guid.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Act.Framework;
using Act.Framework.Companies;
using Act.Framework.ComponentModel;
using Act.Framework.Contacts;
using Act.Framework.Database;
using Act.Framework.Groups;
using Act.Framework.Histories;
using Act.Framework.MutableEntities;
using Act.Framework.Opportunities;
using Act.Framework.Phones;
using Act.Framework.PickLists;
using Act.Framework.Teams;
using Act.Framework.Users;
using Act.Shared.Collections;

namespace IxviVex
{
    /// <summary>
    /// Helper routines used when working with companies, contacts, groups and opportunities.
    /// </summary>
    public partial class MutableEntities
    {
        #region String Helpers

        /// <summary>
        /// An empty value always returns true; a null text throws NullReferenceException on the
        /// call, and a null value throws ArgumentNullException.
        /// </summary>
        internal static bool StringStartsWith(object text, object value, StringComparison comparison)
        {
            return ((string)text).StartsWith((string)value, comparison);
        }

        /// <summary>
        /// Fills a composite format with one argument, so "{0} items" with 3 gives "3 items"; a
        /// format that refers to "{1}" throws FormatException, and a null format throws
        /// ArgumentNullException.
        /// </summary>
        internal static object FormatString(object format, object arg)
        {
            return string.Format((string)format, arg);
        }

        /// <summary>
        /// Null is accepted here, since a null reference casts to string without error; a
        /// non-string object still throws InvalidCastException.
        /// </summary>
        internal static bool IsNullOrWhiteSpace(object text)
        {
            return string.IsNullOrWhiteSpace((string)text);
        }

        internal static bool IsNullOrEmpty(object text)
        {
            return string.IsNullOrEmpty((string)text);
        }

        /// <summary>
        /// Reads one character; an index below zero or at or past the length throws
        /// IndexOutOfRangeException.
        /// </summary>
        internal static char GetChar(object text, int index)
        {
            return ((string)text)[index];
        }

        /// <summary>
        /// char.IsDigit is true for any Unicode decimal digit, not only ASCII 0 to 9, so a later
        /// numeric conversion can still reject a character that passes here.
        /// </summary>
        internal static bool IsDigit(char c)
        {
            return char.IsDigit(c);
        }

        internal static int GetLength(object text)
        {
            return ((string)text).Length;
        }

        internal static object GetNewLine()
        {
            return Environment.NewLine;
        }

        /// <summary>
        /// An ordinal, case-sensitive search; an empty value is always found.
        /// </summary>
        internal static bool StringContains(object text, object value)
        {
            return ((string)text).Contains((string)value);
        }

        /// <summary>
        /// Replaces every occurrence; an empty oldValue throws ArgumentException, and a null
        /// newValue removes the matches.
        /// </summary>
        internal static object StringReplace(object text, object oldValue, object newValue)
        {
            return ((string)text).Replace((string)oldValue, (string)newValue);
        }

        /// <summary>
        /// Uses the current culture's casing rules, so results can differ between machines; ToLower
        /// below does the same.
        /// </summary>
        internal static object ToUpper(object text)
        {
            return ((string)text).ToUpper();
        }

        internal static object ToLower(object text)
        {
            return ((string)text).ToLower();
        }

        internal static object ToInitialCaps(object text)
        {
            return ActLibrary.ToInitialCaps((string)text);
        }

        /// <summary>
        /// Returns the same builder it was given, so calls can be chained on the result.
        /// </summary>
        internal static object AppendChar(object builder, char c)
        {
            return ((StringBuilder)builder).Append(c);
        }

        /// <summary>
        /// A null text appends nothing and returns the builder unchanged.
        /// </summary>
        internal static object AppendString(object builder, object text)
        {
            return ((StringBuilder)builder).Append((string)text);
        }

        /// <summary>
        /// A null or empty character array makes TrimEnd remove white space instead of specific
        /// characters; TrimStartChars below behaves the same way.
        /// </summary>
        internal static object TrimEndChars(object text, object trimChars)
        {
            return ((string)text).TrimEnd((char[])trimChars);
        }

        internal static object TrimStartChars(object text, object trimChars)
        {
            return ((string)text).TrimStart((char[])trimChars);
        }

        internal static object TrimString(object text)
        {
            return ((string)text).Trim();
        }

        /// <summary>
        /// Takes length characters from startIndex, so "abcdef" with 2 and 3 gives "cde"; a range
        /// past the end throws ArgumentOutOfRangeException.
        /// </summary>
        internal static object SubstringOf(object text, int startIndex, int length)
        {
            return ((string)text).Substring(startIndex, length);
        }

        /// <summary>
        /// Null elements are joined as empty strings, but a null array throws
        /// ArgumentNullException.
        /// </summary>
        internal static object ConcatStrings(object values)
        {
            return string.Concat((string[])values);
        }

        /// <summary>
        /// Any null argument is treated as an empty string, so the result is never null.
        /// </summary>
        internal static object ConcatThree(object first, object second, object third)
        {
            return string.Concat((string)first, (string)second, (string)third);
        }

        #endregion

        #region Value Helpers

        internal static bool DecimalGreaterThan(decimal left, decimal right)
        {
            return left > right;
        }

        /// <summary>
        /// Turns a runtime type handle, such as one produced by typeof, into its Type object for
        /// comparison with TypesEqual.
        /// </summary>
        internal static Type GetTypeFromHandle(RuntimeTypeHandle handle)
        {
            return Type.GetTypeFromHandle(handle);
        }

        internal static bool TypesEqual(Type left, Type right)
        {
            return left == right;
        }

        /// <summary>
        /// DateTime equality compares ticks only and ignores DateTimeKind, so a local and a UTC
        /// value with the same ticks are equal.
        /// </summary>
        internal static bool DatesEqual(DateTime left, DateTime right)
        {
            return left == right;
        }

        /// <summary>
        /// The whole part of an OLE Automation date counts days and the fraction is the time of
        /// day, so a fraction of .5 is noon; values out of range throw ArgumentException.
        /// </summary>
        internal static DateTime FromOADate(double value)
        {
            return DateTime.FromOADate(value);
        }

        /// <summary>
        /// A null text gives 0 rather than an error; non-numeric text throws FormatException and
        /// values beyond Int32 throw OverflowException, parsed with the current culture.
        /// </summary>
        internal static int ConvertToInt32(object text)
        {
            return Convert.ToInt32((string)text);
        }

        /// <summary>
        /// As with ConvertToInt32, null gives 0 and the current culture decides the decimal
        /// separator.
        /// </summary>
        internal static decimal ConvertToDecimal(object text)
        {
            return Convert.ToDecimal((string)text);
        }

        internal static int GetStringListCount(object list)
        {
            return ((List<string>)list).Count;
        }

        /// <summary>
        /// Produces the Guid array that the lookup helpers below require, since they cast their ids
        /// argument to Guid[] and reject a List.
        /// </summary>
        internal static object GuidListToArray(object list)
        {
            return ((List<Guid>)list).ToArray();
        }

        #endregion

        #region Property Helpers

        internal static object GetPropertyValue(object property, object component)
        {
            return ((System.ComponentModel.PropertyDescriptor)property).GetValue(component);
        }

        /// <summary>
        /// The descriptor's own SetValue decides what happens on a read-only property;
        /// IsPropertyReadOnly can be checked first.
        /// </summary>
        internal static void SetPropertyValue(object property, object component, object value)
        {
            ((System.ComponentModel.PropertyDescriptor)property).SetValue(component, value);
        }

        internal static bool IsPropertyReadOnly(object property)
        {
            return ((System.ComponentModel.PropertyDescriptor)property).IsReadOnly;
        }

        internal static object GetMemberAttributes(object member)
        {
            return ((System.ComponentModel.MemberDescriptor)member).Attributes;
        }

        /// <summary>
        /// Looks the attribute up by its Type; the AttributeCollection indexer can return null or a
        /// type's default instance when the member does not carry it, and the getters below do not
        /// check for null.
        /// </summary>
        internal static object GetAttributeOfType(object attributes, Type attributeType)
        {
            return ((System.ComponentModel.AttributeCollection)attributes)[attributeType];
        }

        internal static bool GetAllowEmpty(object attribute)
        {
            return ((AllowEmptyFieldAttribute)attribute).AllowEmpty;
        }

        internal static object GetDefaultValue(object attribute)
        {
            return ((DefaultFieldValueAttribute)attribute).DefaultValue;
        }

        internal static ushort GetStringSize(object attribute)
        {
            return ((StringSizeAttribute)attribute).Size;
        }

        #endregion

        #region Entity Helpers

        internal static Guid GetEntityID(object entity)
        {
            return ((Act.Framework.Entities.Entity)entity).ID;
        }

        internal static FieldDataType GetActFieldType(object fieldDescriptor)
        {
            return ((DBFieldDescriptor)fieldDescriptor).ACTFieldType;
        }

        internal static object GetPickLists(object framework)
        {
            return ((ActFramework)framework).PickLists;
        }

        internal static object GetPickList(object pickListManager, object fieldDescriptor)
        {
            return ((PickListManager)pickListManager).GetPickList((DBFieldDescriptor)fieldDescriptor);
        }

        /// <summary>
        /// Compares with the PickListItem != operator, which is reference inequality unless that
        /// type overloads it.
        /// </summary>
        internal static bool PickListItemsDiffer(object left, object right)
        {
            return (PickListItem)left != (PickListItem)right;
        }

        internal static object GetPickListItemDescription(object item)
        {
            return ((PickListItem)item).Description;
        }

        internal static object GetUsers(object framework)
        {
            return ((ActFramework)framework).Users;
        }

        internal static void SetOpportunityStage(object opportunity, object stage)
        {
            ((Opportunity)opportunity).Stage = (Stage)stage;
        }

        internal static void SetOpportunityStatus(object opportunity, OpportunityStatus status)
        {
            ((Opportunity)opportunity).Status = status;
        }

        internal static object GetCountryNameFromEntity(object phoneManager, object entity)
        {
            return ((PhoneManager)phoneManager).CountryNameFromEntity((MutableEntity)entity);
        }

        internal static object FormatPhone(object library, object phone, object country, bool removeCountryCode)
        {
            // removeCountryCode is passed through unchanged to the library's formatPhone, along
            // with the country name, which can come from GetCountryNameFromEntity.
            return ((ActLibrary)library).formatPhone((string)phone, (string)country, removeCountryCode);
        }

        internal static object GetHistories(object framework)
        {
            return ((ActFramework)framework).Histories;
        }

        internal static object GetHistoryType(object historyManager, object name)
        {
            return ((HistoryManager)historyManager).GetHistoryType((string)name);
        }

        /// <summary>
        /// Casts and forwards each argument in the same order to the history manager; regarding and
        /// details must be strings or null.
        /// </summary>
        internal static object CreateHistory(object historyManager, object contact, Guid id, object historyType, bool isPrivate, DateTime startTime, DateTime endTime, object regarding, object details)
        {
            return ((HistoryManager)historyManager).CreateHistory((Contact)contact, id, (HistoryType)historyType, isPrivate, startTime, endTime, (string)regarding, (string)details);
        }

        #endregion

        #region Field Descriptor Helpers

        internal static void SetAllowEmpty(object fieldDescriptor, bool allowEmpty)
        {
            ((FieldDescriptor)fieldDescriptor).AllowEmpty = allowEmpty;
        }

        internal static void SetIsPrimary(object fieldDescriptor, bool isPrimary)
        {
            ((FieldDescriptor)fieldDescriptor).IsPrimary = isPrimary;
        }

        internal static void SetIsTracked(object fieldDescriptor, bool isTracked)
        {
            ((FieldDescriptor)fieldDescriptor).IsTracked = isTracked;
        }

        /// <summary>
        /// Passes the descriptor to the manager's Save.
        /// </summary>
        internal static void SaveFieldDescriptor(object fieldDescriptorManager, object fieldDescriptor)
        {
            ((FieldDescriptorManager)fieldDescriptorManager).Save((FieldDescriptor)fieldDescriptor);
        }

        internal static object GetFieldDescriptorAttributes(object fieldDescriptor)
        {
            return ((FieldDescriptor)fieldDescriptor).Attributes;
        }

        /// <summary>
        /// Assigning through the FieldProperty key replaces whatever attribute the collection held
        /// for that property.
        /// </summary>
        internal static void SetFieldDescriptorAttribute(object attributes, FieldProperty property, object attribute)
        {
            ((FieldDescriptor.FieldDescriptorAttributeCollection)attributes)[property] = (FieldDescriptorAttribute)attribute;
        }

        #endregion

        #region Access Helpers

        internal static object GetTeamName(object team)
        {
            return ((Team)team).Name;
        }

        internal static object GetAccessors(object entityManager)
        {
            return ((MutableEntityManager)entityManager).GetAccessors();
        }

        internal static AccessorType GetAccessorType(object accessor)
        {
            return ((Accessor)accessor).AccessorType;
        }

        internal static object GetUserDisplayName(object user)
        {
            return ((User)user).DisplayName;
        }

        internal static object GetAccessorName(object accessor)
        {
            return ((Accessor)accessor).Name;
        }

        #endregion

        #region Lookup Helpers

        /// <summary>
        /// The sort criteria and ids must already be exact SortCriteria[] and Guid[] arrays;
        /// GetCompaniesByID and GetGroupsByID below have the same requirement.
        /// </summary>
        internal static object GetContactsByID(object contactManager, object sortCriteria, object ids)
        {
            return ((ContactManager)contactManager).GetContactsByID((SortCriteria[])sortCriteria, (Guid[])ids);
        }

        /// <summary>
        /// The enumerator comes back as object, so a caller must cast it before stepping through
        /// the list.
        /// </summary>
        internal static object GetDataListEnumerator(object list)
        {
            return ((DataList)list).GetEnumerator();
        }

        internal static object GetCompaniesByID(object companyManager, object sortCriteria, object ids)
        {
            return ((CompanyManager)companyManager).GetCompaniesByID((SortCriteria[])sortCriteria, (Guid[])ids);
        }

        internal static object GetGroupsByID(object groupManager, object sortCriteria, object ids)
        {
            return ((GroupManager)groupManager).GetGroupsByID((SortCriteria[])sortCriteria, (Guid[])ids);
        }

        #endregion
    }
}
