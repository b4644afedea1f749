/*
 * Looks up Act! framework field descriptors for a record type and reads field values from
 * entities, converting them to bool, DateTime, decimal or Guid. The descriptor lookups switch on a
 * record type, either passed in or taken from the recordType field, and call the matching
 * framework manager through actfwk. The typed getters resolve a descriptor by name when given one,
 * read the raw value through the descriptor, then convert it. When a value is missing or cannot be
 * converted they return a fallback (false, DateTime.MinValue, null or a caller default) instead of
 * throwing.
 */
using IxviVex.Messages;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Act.Framework.MutableEntities;
using Act.Framework;
using Act.Framework.Database;
using System.Net.NetworkInformation;
using System.Data;
using Act.Framework.Contacts;
using Act.Framework.Companies;
using Act.Framework.Opportunities;
using Act.Framework.Groups;

namespace IxviVex
{
    public partial class MutableEntities
    {
        #region METHODS

        /// <summary>
        /// Collects the address field descriptors for entityType, leaving out columns whose names
        /// end in "_id". With AnyCountry every template is kept; otherwise only fields whose
        /// AddressTemplate equals the one given. Returns an empty array when nothing matches.
        /// </summary>
        public FieldDescriptor[] getAddressFields(RecordType entityType, AddressTemplate addressTemplate)
        {
            List<FieldDescriptor> l;
            // The call goes through dynamic, so GetAddressFields is bound at run time. A binding
            // failure here is thrown to the caller because it sits outside the per-field try.
            FieldDescriptorCollection fdc = ((dynamic)ac.actfwk.Entities).GetAddressFields(entityType);
            l = new List<FieldDescriptor>();
            foreach (FieldDescriptor f in fdc)
                try
                {
                    // EndsWith here is case-sensitive, so "_id" is excluded but "_ID" is kept.
                    if (f.FieldName.EndsWith("_id") == false)
                    {
                        bool addToList;
                        // Any exception while reading a field's name or template lands in the
                        // empty catch, which skips that field and keeps going through the rest of
                        // the list.
                        if (addressTemplate == Act.Framework.Database.AddressTemplate.AnyCountry)
                            addToList = true;

                        else
                            addToList = f.AddressTemplate == addressTemplate;

                        if (addToList == true)
                            l.Add(f);
                    }
                }
                catch
                {
                }

            return l.ToArray();
        }

        /// <summary>
        /// Takes the record type as a parameter rather than reading the recordType field. Any type
        /// not in the switch returns null, so callers must handle a null array.
        /// </summary>
        private MutableEntityFieldDescriptor[] getFieldDescriptors(RecordType type)
        {
            MutableEntityFieldDescriptor[] a;

            switch (type)
            {
                case RecordType.Contact:
                    a = actfwk.Contacts.GetContactFieldDescriptors(); ;
                    break;

                case RecordType.Group:
                    a = ((GroupManager)actfwk.Groups).GetGroupFieldDescriptors();
                    break;

                case RecordType.Campaign:
                    // Campaign returns straight from the switch; in effect this is the same as
                    // assigning a and breaking.
                    return (MutableEntityFieldDescriptor[])actfwk.Campaigns.GetCampaignFieldDescriptors();

                case RecordType.OpportunityProduct:
                    a = (MutableEntityFieldDescriptor[])((Act.Framework.Opportunities.ProductManager)actfwk.Opportunities).OpportunityProductManager.GetFieldDescriptors();
                    break;

                default:
                    return null;

                case RecordType.Company:
                    a = actfwk.Companies.GetCompanyFieldDescriptors();
                    break;
            }

            return a;
        }

        /// <summary>
        /// Same dispatch as the private overload, but it switches on the recordType field and asks
        /// each manager only for fields whose data type is in fieldDataTypes.
        /// </summary>
        public MutableEntityFieldDescriptor[] getFieldDescriptors(Act.Framework.Database.FieldDataType[] fieldDataTypes)
        {
            MutableEntityFieldDescriptor[] a;

            switch (recordType)
            {
                case RecordType.Contact:
                    a = (MutableEntityFieldDescriptor[])actfwk.Contacts.GetContactFieldDescriptors(fieldDataTypes); ;
                    break;

                case RecordType.Group:
                    a = (MutableEntityFieldDescriptor[])actfwk.Groups.GetGroupFieldDescriptors(fieldDataTypes);
                    break;

                case RecordType.Campaign:
                    return (MutableEntityFieldDescriptor[])actfwk.Campaigns.GetCampaignFieldDescriptors(fieldDataTypes);

                case RecordType.OpportunityProduct:
                    a = (MutableEntityFieldDescriptor[])((Act.Framework.Opportunities.ProductManager)actfwk.Opportunities).OpportunityProductManager.GetFieldDescriptors(fieldDataTypes);
                    break;

                default:
                    return null;

                case RecordType.Company:
                    a = (MutableEntityFieldDescriptor[])actfwk.Companies.GetCompanyFieldDescriptors(fieldDataTypes);
                    break;
            }

            return a;
        }

        /// <summary>
        /// Returns the primary field descriptors for the current recordType, or null for any type
        /// the switch does not list.
        /// </summary>
        public Act.Framework.MutableEntities.MutableEntityFieldDescriptor[] GetPrimaryFieldDescriptors()
        {
            Act.Framework.MutableEntities.MutableEntityFieldDescriptor[] a;

            switch(this.recordType)
            {
                case Act.Framework.RecordType.Contact:
                    a = actfwk.Contacts.GetPrimaryFieldDescriptors(); ;
                    break;

                case Act.Framework.RecordType.Group:
                    a = actfwk.Groups.GetPrimaryFieldDescriptors();
                    break;

                case Act.Framework.RecordType.Campaign:
                    a = actfwk.Campaigns.GetPrimaryFieldDescriptors();
                    break;

                case Act.Framework.RecordType.OpportunityProduct:
                    a = ((Act.Framework.Opportunities.ProductManager)actfwk.Opportunities).OpportunityProductManager.GetPrimaryFieldDescriptors();
                    break;

                default:
                    a = null;
                    break;

                case Act.Framework.RecordType.Company:
                    a = actfwk.Companies.GetPrimaryFieldDescriptors();
                    break;
            }

            return a;
        }

        /// <summary>
        /// Scans the descriptors for recordType in order and returns the first one whose ColumnName
        /// starts with columnName, ignoring case. For example, "ADDR" returns whichever of
        /// "ADDRESS_1" or "ADDRESS_2" comes first in the array.
        /// </summary>
        public Act.Framework.MutableEntities.MutableEntityFieldDescriptor getFieldDescriptor_ColumnName_StartsWith(string columnName)
        {
            MutableEntityFieldDescriptor[] ffd;
            int i;
            MutableEntityFieldDescriptor fd;

            ffd = getFieldDescriptors(recordType);
            i = 0;
            
            // The loop reads ffd.Length, so recordType must be one of the types
            // getFieldDescriptors(RecordType) handles.
            while (i < ffd.Length)
            {
                fd = ffd[i];

                if (fd.ColumnName.StartsWith(columnName, StringComparison.InvariantCultureIgnoreCase))
                    return fd;

                i++;
            }

            // A prefix that matches no column raises a plain Exception rather than returning null.
            throw new Exception(string.Format("GetFieldDescriptor_ColumnName_StartsWith does not find {0}.", columnName));
        }

        /// <summary>
        /// Reports false both when the lookup returns null and when it throws, so callers never see
        /// a lookup exception from here.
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

        /// <summary>
        /// Every value read in this file ends in a descriptor's GetValue, either through this
        /// wrapper or called directly.
        /// </summary>
        public object getField(Act.Framework.MutableEntities.MutableEntity entity, MutableEntityFieldDescriptor fd)
        {
            return fd.GetValue(entity);
        }

        public object getField(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
        {
            MutableEntityFieldDescriptor fd;
            object v;

            fd = getFieldDescriptor(entity, fieldName);
            v = getField(entity, fd);
            
            return v;
        }

        public bool getField_Bool(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
        {
            return getField_Bool(entity, getFieldDescriptor(entity, fieldName));
        }

        /// <summary>
        /// Converts a field value to bool. A bool is returned as it is. A string is parsed, so
        /// "True" or "false" work. An int or decimal is true only when greater than zero, so 3
        /// gives true while 0 and -1 give false. A null entity, a null descriptor, null, DBNull and
        /// any other type all give false.
        /// </summary>
        public bool getField_Bool(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
        {
            object v;
            bool result;
            bool isBool;
            bool parsed;
            bool parsedResult;

            if (fd != null && entity != null)
            {
                v = getField(entity, fd);

                if(v != null && v != System.DBNull.Value)
                {
                    isBool = v is bool;

                    if(isBool == true)
                        result = (bool)v;

                    else if(v is string)
                    {
                        // When bool.TryParse fails, the string is checked against TrueValues, so a
                        // value such as "yes" counts as true only if that set contains it exactly.
                        // Anything else is false.
                        parsed = bool.TryParse(v.ToString(), out parsedResult);

                        if(parsed == true)
                            result = parsedResult;

                        else if (TrueValues.Contains((string)v) == true)
                            result = true;

                        else
                            result = false;
                    }

                    else if (v is int)
                        result = (int)v > 0;

                    else if (v is decimal)
                        result = (decimal)v > 0;

                    else
                        result = false;
                }

                else
                    result = false;
            }

            else
                result = false;

            return result;
        }

        /// <summary>
        /// Maps the bool result onto the caller's own strings, for example "Y" or "N" for display
        /// or export.
        /// </summary>
        public string getField_Bool(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, string trueValue, string falseValue)
        {
            return getField_Bool(entity, fieldName) ? trueValue : falseValue;
        }

        public string getField_Bool(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, string trueValue, string falseValue)
        {
            return getField_Bool(entity, fd) ? trueValue : falseValue;
        }

        /// <summary>
        /// This overload resolves the descriptor from the field name alone, unlike the bool and
        /// decimal overloads, which also pass the entity.
        /// </summary>
        public DateTime getField_DateTime(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
        {
            return getField_DateTime(entity, getFieldDescriptor(fieldName));
        }

        /// <summary>
        /// Converts a field value to DateTime. A DateTime is returned as it is, and a string is
        /// parsed with DateTime.TryParse under the current culture. DateTime.MinValue stands for
        /// "no value": it is returned for a null entity or descriptor, for null or DBNull, for text
        /// that will not parse, and for any other type.
        /// </summary>
        public DateTime getField_DateTime(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
        {
            object v;
            bool isAppropriateType;
            DateTime result;
            bool parsed;
            DateTime parsedResult;

            if (fd != null && entity != null)
            {
                v = getField(entity, fd);
                if (v != null && v != System.DBNull.Value)
                {
                    // This is an exact type check, so only string values are parsed. An object of
                    // any other type goes straight to MinValue.
                    isAppropriateType = v.GetType().Equals(typeof(string));

                    if (v is DateTime)
                        result = (DateTime)v;

                    else if (isAppropriateType == true)
                    {
                        parsed = DateTime.TryParse(v.ToString(), out parsedResult);

                        if(parsed == true)
                            result = parsedResult;

                        else
                            result = DateTime.MinValue;
                    }

                    else
                        result = DateTime.MinValue;
                }

                else
                    return DateTime.MinValue;
            }

            else
                return DateTime.MinValue;

            return result;
        }

        public DateTime? getField_DateTimeN(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
        {
            return getField_DateTimeN(entity, getFieldDescriptor(fieldName));
        }

        /// <summary>
        /// Turns the MinValue sentinel into null. A field that really holds DateTime.MinValue
        /// therefore also comes back as null.
        /// </summary>
        public DateTime? getField_DateTimeN(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
        {
            DateTime result = getField_DateTime(entity, fd);

            if (result == DateTime.MinValue)
                return null;

            else
                return result;
        }
        
        /// <summary>
        /// defaultValue is returned whenever getField_DecimalN gives null, for example 0.0M for an
        /// empty or non-numeric field.
        /// </summary>
        public decimal getField_Decimal(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, decimal defaultValue = 0.0M)
        {
            return getField_Decimal(entity, getFieldDescriptor(entity, fieldName), defaultValue);
        }

        public decimal getField_Decimal(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd, decimal defaultValue = 0.0M)
        {
            decimal? result;

            result = getField_DecimalN(entity, fd);
            
            if(result.HasValue == true)
                return result.Value;

            else
                return defaultValue;
        }

        public decimal? getField_DecimalN(Act.Framework.MutableEntities.MutableEntity entity, string fieldName)
        {
            Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd = getFieldDescriptor(entity, fieldName);
            return getField_DecimalN(entity, fd);
        }

        /// <summary>
        /// Reads the raw value with fd.GetValue and accepts only decimal, int or a numeric string.
        /// For example, int 7 gives 7M and "12.5" gives 12.5M. DBNull, text that will not parse and
        /// other numeric types such as double all fall through to null.
        /// </summary>
        public decimal? getField_DecimalN(Act.Framework.MutableEntities.MutableEntity entity, Act.Framework.MutableEntities.MutableEntityFieldDescriptor fd)
        {
            Object value;
            bool parsed;
            decimal parsedValue;

            if(fd != null && entity != null)
            {
                value = fd.GetValue(entity);
                
                if(value != null)
                {
                    if (value is decimal)
                        return (decimal)value;

                    if (value is int)
                        return (int)value;

                    if (value is string)
                    {
                        // decimal.TryParse uses the current culture, so the decimal separator it
                        // accepts depends on the machine's settings.
                        parsed = decimal.TryParse((string)value, out parsedValue);

                        if (parsed == true)
                            return parsedValue;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// "OwningSystem", compared without regard to case, is read from the entity's OwningSystem
        /// property with no descriptor lookup. Any other name is resolved to a descriptor and
        /// passed, with stringFormat, to the descriptor overload.
        /// </summary>
        public Guid getField_Guid(Act.Framework.MutableEntities.MutableEntity entity, string fieldName, string stringFormat = null)
        {
            bool fieldIsOwningSystem;
            Guid result;
            
            fieldIsOwningSystem = fieldName.Equals("OwningSystem", StringComparison.CurrentCultureIgnoreCase);

            if (fieldIsOwningSystem == true)
                result = entity.OwningSystem;

            else
                result = getField_Guid(entity, getFieldDescriptor(fieldName), stringFormat);

            return result;
        }
        #endregion
    }
}
