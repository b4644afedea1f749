using System;
using System.Collections.Generic;
using System.ComponentModel;
using Act.Framework;
using Act.Framework.Companies;
using Act.Framework.ComponentModel;
using Act.Framework.Contacts;
using Act.Framework.Database;
using Act.Framework.Groups;
using Act.Framework.Lookups;
using Act.Framework.MutableEntities;
using Act.Framework.Opportunities;
using Act.Framework.Phones;
using Act.Shared;
using Act.Shared.Windows.Forms;

namespace IxviVex
    {
    public partial class MutableEntities
        {
        // Attributes
        //
        internal ActLibrary       ac;
        internal ActFramework     actfwk;
        private List<string> TrueValues;


        // Properties
        //
        public RecordType recordType { get; private set; }

        /// <summary>
        /// Constructor used for the purposes of populating a list of
        /// all the MutableEntityFields that exist in ACT!.
        /// </summary>
        /// <param name="actlibrary"></param>
        public MutableEntities( ActLibrary actlibrary )
        {
            // Strings treated as a true value; both constructors build the same list.
            TrueValues = new List<string> { HiddenStrings.StringTable.GetString(41936), HiddenStrings.StringTable.GetString(41946), HiddenStrings.StringTable.GetString(41956), HiddenStrings.StringTable.GetString(41966), "T", "y", "Y" };

            ac        = actlibrary;
            actfwk    = ac.actfwk;

            return;
        }


        /// <summary>
        /// Constructor used to gain access to a specific RecordType's entity fields.
        /// </summary>
        /// <param name="actlibrary"></param>
        public MutableEntities( ActLibrary actlibrary, RecordType rt )
        {
            recordType = rt;
            ac         = actlibrary;
            actfwk     = ac.actfwk;
            TrueValues = new List<string> { HiddenStrings.StringTable.GetString(41936), HiddenStrings.StringTable.GetString(41946), HiddenStrings.StringTable.GetString(41956), HiddenStrings.StringTable.GetString(41966), "T", "y", "Y" };

            return;
        }


        /// <summary>
        /// Retrieve the CriteriaColumn for a Mutable Entity field.
        /// </summary>
        /// <param name="fieldName">
        /// Name of a field of the current record type.
        /// </param>
        /// <returns></returns>
        public CriteriaColumn GetCriteriaColumn( string fieldName )
        {
            // Resolves against the current record type; throws if the field cannot be found.
            return GetCriteriaColumn( getFieldDescriptor( fieldName ) );
        }
        public CriteriaColumn GetCriteriaColumn( MutableEntityFieldDescriptor field )
        {
            // The lookup result is cast directly, so an unexpected lookup type throws
            // InvalidCastException.
            return (CriteriaColumn) (actfwk.LookupManager(LookupType.CriteriaColumn).GetLookup( field ));
        }

        /// <summary>
        /// Return the sorted list of field names (aka DisplayName) 
        /// for the fields available for the current record type.
        /// </summary>
        /// <returns></returns>
        public List<string> GetFieldNames()
        {
            // Uses the current record type, which is unset when the single-argument constructor
            // was used.
            MutableEntityFieldDescriptor[] mutableEntityDescriptors = getFieldDescriptors( recordType );

            List<string> list = new List<string>();

            // Fields with a null, empty or whitespace display name are left out so the list holds
            // only names a user can pick.
            foreach (MutableEntityFieldDescriptor fd in mutableEntityDescriptors)
                if (!String.IsNullOrWhiteSpace(fd.DisplayName))
                list.Add( fd.DisplayName );

            if (list.Count > 0)
                list.Sort();

            return list;
        }

        
        /// <summary>
        /// Get the field descriptor for the record type of the given example record.
        /// </summary>
        /// <param name="ExampleRecord"></param>
        /// <param name="fieldName"></param>
        /// <returns></returns>
        public MutableEntityFieldDescriptor getFieldDescriptor(MutableEntity ExampleRecord, string fieldName)
        {                
            MutableEntityFieldDescriptor field;

            // The order of the type tests decides which record type is used if a record matches
            // more than one; a null record or any other type throws with the type name in the
            // message.
            if (ExampleRecord is Contact)
                field = getFieldDescriptor( RecordType.Contact,       fieldName );

            else if (ExampleRecord is Group)
                field = getFieldDescriptor( RecordType.Group,         fieldName );

            else if (ExampleRecord is Act.Framework.Opportunities.Opportunity)
                field = getFieldDescriptor( RecordType.Opportunity,   fieldName );

            else if (ExampleRecord is Act.Framework.Opportunities.OpportunityProduct)
                field = getFieldDescriptor( RecordType.OpportunityProduct, fieldName );

            else if (ExampleRecord is Act.Framework.Companies.Company)
                field = getFieldDescriptor( RecordType.Company,       fieldName );

            else
                throw new Exception(
                  String.Format(HiddenStrings.StringTable.GetString(42080),
                      ExampleRecord != null ? ExampleRecord.GetType().ToString() : HiddenStrings.StringTable.GetString(42100),
                      HiddenStrings.StringTable.GetString(42112),
                      fieldName
                      )
                     );

            return field;
        }



        /// <summary>
        /// Get the field descriptor for the record type with the given name.
        /// </summary>
        /// <param name="recordTypeName"></param>
        /// <param name="fieldName"></param>
        /// <returns></returns>
        public MutableEntityFieldDescriptor getFieldDescriptor(string recordTypeName, string fieldName)
        {                
            RecordType rt = GetRecordType( recordTypeName );

            return getFieldDescriptor( rt, fieldName );
        }



        /// <summary>
        /// Map a record type name to its RecordType; unknown names map to Contact.
        /// </summary>
        /// <param name="recordTypeName"></param>
        /// <returns></returns>
        public RecordType GetRecordType(string recordTypeName)
        {
            string s = recordTypeName;


            RecordType rt;

            // Names are compared exactly and case-sensitively; any unmatched name, including null,
            // falls back to Contact, and no name maps to OpportunityProduct.
            if      (s == HiddenStrings.StringTable.GetString(42142))
                rt = RecordType.Company;

            else if (s == HiddenStrings.StringTable.GetString(42160))
                rt = RecordType.Contact;

            else if (s == HiddenStrings.StringTable.GetString(42178))
                rt = RecordType.Group;

            else if (s == HiddenStrings.StringTable.GetString(42192))
                rt = RecordType.Opportunity;

            else
                rt = RecordType.Contact;

            return rt;
        }



        /// <summary>
        /// Look the field up by ColumnName when the name looks like a
        /// column name, otherwise by DisplayName:
        ///
        ///     FieldNameType.ColumnName
        ///     FieldNameType.DisplayName
        ///
        /// If that fails, the field descriptors of the record type are
        /// searched by name, ignoring case.
        /// </summary>
        /// <param name="rt"></param>
        /// <param name="fieldName"></param>
        /// <returns></returns>
        /// <exception cref="Exception"></exception>
        /// <exception cref="NullReferenceException"></exception>
        public MutableEntityFieldDescriptor getFieldDescriptor(RecordType rt, string fieldName)
        {            
            MutableEntityFieldDescriptor field = null;

            // A name counts as a column name only when it contains the marker string and its
            // second character is upper case; a name shorter than two characters that contains the
            // marker throws IndexOutOfRangeException here, before the try block.
            bool isColumnName = fieldName.IndexOf(HiddenStrings.StringTable.GetString(42218)) > -1
                             && Char.IsUpper(fieldName[1]);

            try
            {
                // Record types not listed in the switch skip the direct lookup and go straight to
                // the descriptor search.
                switch (rt)
                {
                    case RecordType.Contact:
                        if (isColumnName)
                            field = actfwk.Contacts.GetContactFieldDescriptor( fieldName, FieldNameType.ColumnName );
                        else
                            field = actfwk.Contacts.GetContactFieldDescriptor( HiddenStrings.StringTable.GetString(42224) + fieldName, FieldNameType.DisplayName );
                        break;

                    case RecordType.Company:
                        if (isColumnName)
                            field = actfwk.Companies.GetCompanyFieldDescriptor( fieldName, FieldNameType.ColumnName );
                        else
                            field = actfwk.Companies.GetCompanyFieldDescriptor( fieldName, FieldNameType.DisplayName );
                        break;

                    case RecordType.Group:
                        if (isColumnName)
                            field = actfwk.Groups.GetGroupFieldDescriptor( fieldName, FieldNameType.ColumnName );
                        else
                            field = actfwk.Groups.GetGroupFieldDescriptor( fieldName, FieldNameType.DisplayName );
                        break;

                    case RecordType.Opportunity:
                        if (isColumnName)
                            field = actfwk.Opportunities.GetOpportunityFieldDescriptor( fieldName, FieldNameType.ColumnName );
                        else
                            field = actfwk.Opportunities.GetOpportunityFieldDescriptor( fieldName, FieldNameType.DisplayName );
                        break;

                    case RecordType.OpportunityProduct:
                        if (isColumnName)
                            field = actfwk.Products.OpportunityProductManager.GetOpportunityProductFieldDescriptor( fieldName, FieldNameType.ColumnName );
                        else
                            field = actfwk.Products.OpportunityProductManager.GetOpportunityProductFieldDescriptor( fieldName, FieldNameType.DisplayName );
                        break;
                }
            }
            catch (Exception) {}

            if (field != null)
                return field;

            // Fallback: compare the name against each descriptor's ToString(), ignoring case under
            // the invariant culture, and return the first match.
            MutableEntityFieldDescriptor[] mutableEntityDescriptors = getFieldDescriptors( rt );

            if (mutableEntityDescriptors == null)
                throw new NullReferenceException(HiddenStrings.StringTable.GetString(42244));

            foreach (MutableEntityFieldDescriptor fd in mutableEntityDescriptors)
                if (fd != null && String.Equals( fieldName, fd.ToString(), StringComparison.InvariantCultureIgnoreCase ))
                    return fd;

            // Reaching here means neither lookup matched, so callers get an exception rather than
            // null.
            throw new Exception(String.Format(HiddenStrings.StringTable.GetString(42328), rt, fieldName));
        }
        


        /// <summary>
        /// Note: this is the preferred method by which to 
        ///       access the MutableEntityFieldDescriptor
        ///       of the current record type.
        /// </summary>
        /// <param name="fieldName"></param>
        /// <returns></returns>
        public MutableEntityFieldDescriptor getFieldDescriptor(string fieldName)
        {            
            return getFieldDescriptor(recordType, fieldName);
        }



        /// <summary>
        /// Get the phone number field descriptor for a field descriptor.
        /// </summary>
        /// <param name="fd"></param>
        /// <returns></returns>
        public PhoneNumberFieldDescriptor getPhoneNumberFieldDescriptor( MutableEntityFieldDescriptor fd )
        {
            // The phone descriptor is found by a qualified name formatted from the owning entity's
            // column name and the field's column name.
            return ac.actfwk.PhoneManager().GetPhoneNumberFieldDescriptor( 
                   String.Format(HiddenStrings.StringTable.GetString(42386), fd.Entity().ColumnName, fd.ColumnName) 
                   );
        }



        /// <summary>
        /// Get all available PostalAddress fields for a given AddressTemplate.
        /// </summary>
        /// <param name="addressTemplate"></param>
        /// <returns></returns>
        public FieldDescriptor[] getAddressFields( AddressTemplate addressTemplate )
        {
            List<FieldDescriptor> fieldDescriptors = new List<FieldDescriptor>();

            // Uses the record type fixed at construction, so a MutableEntities built without one
            // uses the default RecordType value.
            FieldDescriptorCollection fields = ac.actfwk.DescriptorManager().GetPostalAddressFields( recordType );
            // A descriptor whose qualified name cannot be read, or a null template, is skipped
            // silently; the result holds only the fields whose qualified name starts with the
            // template ID.
            foreach (FieldDescriptor fieldDescriptor in fields)
                try
                {
                    if (fieldDescriptor.QualifiedName.StartsWith(addressTemplate.ID))
                        fieldDescriptors.Add( fieldDescriptor );

                } catch {}

            return fieldDescriptors.ToArray();
        }
        }
    }
