using Act.Framework;
using Act.Framework.Database;
using System;
using System.Linq;
using Act.Framework.PickLists;
using Act.UI.MaintenanceManager;
using Microsoft.VisualBasic.FileIO;
using SimpleMessageSender;

namespace IxviVex
{
    public class DBFields
    {
        /// <summary>
        /// The designer object needs to be passed here; see the Fields Control Script Router for an example.
        /// </summary>
        protected ActFramework actfwk;
        protected Act.UI.ActApplication actapp;
        public DBFields(ActFramework actframework, Act.UI.ActApplication actapplication)
        {
            actfwk = actframework;
            actapp = actapplication;
        }

        /// <summary>
        /// Determines an enum RecordType value based on a given string.
        /// </summary>
        /// <remarks>
        /// Please note that 'Document' is not implemented within ACT! interestingly.
        /// </remarks>
        /// <param name="typeString">a string containing "Contact", "Companies", "Group", "Opportunity", or "Document" which are
        /// all available RecordType types</param>
        /// <returns>The matching RecordType, or RecordType.Contact if none matches</returns>
        public RecordType GetRecordType(string typeString)
        {
            RecordType rt;

            // Null, empty or whitespace input falls back to Contact, just as an unknown name does,
            // so a misspelled type quietly maps to Contact.
            if (string.IsNullOrWhiteSpace(typeString))
            {
                rt = RecordType.Contact;
            }
            else if (typeString.Equals("Contact", StringComparison.OrdinalIgnoreCase))
            {
                rt = RecordType.Contact;
            }
            else if (typeString.Equals("Companies", StringComparison.OrdinalIgnoreCase))
            {
                rt = RecordType.Company;
            }
            else if (typeString.Equals("Group", StringComparison.OrdinalIgnoreCase))
            {
                rt = RecordType.Group;
            }
            else if (typeString.Equals("Opportunity", StringComparison.OrdinalIgnoreCase))
            {
                rt = RecordType.Opportunity;
            }
            else if (typeString.Equals("Document", StringComparison.OrdinalIgnoreCase))
            {
                rt = RecordType.Document;
            }
            else
            {
                rt = RecordType.Contact;
            }

            return rt;
        }

        /// <summary>
        /// Allows us to return a FieldDescriptor from a given field name and the desired record type.
        /// </summary>
        /// <remarks>
        /// Note that if it is not found, it will return a Null/nothing object.
        /// </remarks>
        /// <param name="fieldname">String containing the exact field name to search for, i.e., "Contact ID"</param>
        /// <param name="rt">An enumerated RecordType value representing a Contact or Company</param>
        /// <returns>The found FieldDescriptor object, or Null if it is not found</returns>
        public FieldDescriptor GetFieldDescriptor(string fieldname, RecordType rt)
        {
            // This is a linear scan over every field of the record type, run on each call.
            FieldDescriptorCollection fcol = actfwk.Fields.GetFields(rt);
            foreach (FieldDescriptor f in fcol)
            {
                // The comparison is exact and case-sensitive. It is made against Name, so a field
                // renamed through RenameField is found only by its new name.
                if (f.Name == fieldname)
                {
                    return f;
                }
            }

            // A null result means no field with that exact name exists for this record type.
            // Callers must check for it before calling RenameField or DeleteField.
            return null;
        }

        /// <summary>
        /// The recommended way to rename an ACT! field, simply set the field's descriptors name to what it should be.
        /// </summary>
        /// <remarks>
        /// Note that the Field Descriptor needs to be directly accessible, so GetFieldDescriptor has
        /// to be called before calling RenameField.
        /// </remarks>
        /// <param name="field">An existing FieldDescriptor object we wish to rename</param>
        /// <param name="newName">A string containing what the new name should be</param>
        public void RenameField(FieldDescriptor field, string newName)
        {
            // The name changes in memory first and is persisted only by the Save below. If Save
            // throws, the descriptor object keeps the new name while the database does not.
            field.Name = newName;
            actfwk.Fields.Save(field);
        }

        /// <summary>
        /// All removable fields in ACT! can be removed, including standard ACT! fields.  
        /// </summary>
        public void DeleteField(FieldDescriptor field)
        {
            if (field.IsRemovable)
            {
                actfwk.Fields.Delete(field);
                return;
            }

            // Fields that are not removable always end here rather than returning quietly, so
            // callers must expect an exception for any field whose IsRemovable is false.
            throw new Exception($"Sorry, but field {field.Name} is not able to be removed by this program.");
        }

        public FieldDescriptor NewField(string name, RecordType rt,
                                FieldDataType ft,
                                bool isprimary = false,
                                bool generatehistory = false,
                                bool isreadonly = false)
        {
            // This only builds the descriptor and nothing is saved. Callers must call Fields.Save
            // themselves, and the overloads below do that after adding attributes such as length
            // or precision.
            FieldDescriptor f = new FieldDescriptor(name, rt, ft);
            {
                f.IsPrimary = isprimary;
                f.IsTracked = generatehistory; // keep track of changes
                f.IsReadOnly = isreadonly;
            }

            return f;
        }

        public void newContactField_Character(string lockreason, string name, bool isPrimary, bool isTracked, bool isReadonly, int maxCharacters)
        {

            // ACT! insists on having the database locked to modify fields
            if (LockActDatabase(lockreason))
            {

                // Create a character field
                FieldDescriptor field = NewField(name, RecordType.Contact, FieldDataType.Text, isPrimary, isTracked, isReadonly);

                // Restrict the character limit
                field.Attributes[FieldProperty.Text] = new LengthAttribute(maxCharacters);

                // Save the field descriptor
                try
                {
                    // A failed save unlocks the database and passes the exception on to the
                    // caller. On success the unlock below runs.
                    actfwk.Fields.Save(field);
                }
                catch
                {
                    actfwk.Database.UnlockDatabase();
                    throw;
                }
                // Remember to unlock the database after editing
                actfwk.Database.UnlockDatabase();
            }
        }

        public FieldDescriptor newContactField(string name, FieldDataType ft, bool isPrimary, bool isTracked, bool isReadonly)
        {
            // The lock reason is built from the field name. When the lock cannot be obtained,
            // nothing is created and the method returns null.
            if (LockActDatabase("Adding new ACT! field to use with SimpleMessageSender(Postie): " + name))
            {
                FieldDescriptor fd = NewField(name, RecordType.Contact, ft, isPrimary, isTracked, isReadonly);

                // Save the field descriptor
                try
                {
                    // A failed save unlocks the database and yields null, as a failed lock does.
                    // The descriptor is returned only when the save succeeded.
                    actfwk.Fields.Save(fd);
                }
                catch
                {
                    actfwk.Database.UnlockDatabase();
                    return null;
                }

                // Remember to unlock the database after editing
                actfwk.Database.UnlockDatabase();

                // The database is already unlocked at this point.
                return fd;
            }
            return null;
        }

        /// <summary>
        /// Creates a new field of the given record type and data type, saves it and returns its FieldDescriptor.
        /// </summary>
        public FieldDescriptor NewField( RecordType type, string name, FieldDataType ft,
                                bool isPrimary = false,
                                bool isTracked = false,
                                bool isReadonly = false)
        {
            // This overload takes no database lock. The caller either holds one already (see
            // LockActDatabase) or relies on Save working without it. Errors are logged rather than
            // thrown, so the returned descriptor may be unsaved.
            FieldDescriptor fd = NewField(name, type, ft, isPrimary, isTracked, isReadonly);
            try
            {
                actfwk.Fields.Save(fd);
                Logging.WriteLine($"Successfully added new ACT! field Type: {ft} Name: {name}.");
            }
            catch (Exception ex)
            {
                Logging.WriteLine($"Error adding new ACT! field Type: {ft} Name: {name} Error: {ex.Message}.");
            }

            return fd;
        }

        /// <summary>
        /// Will create a new Act Character field and return the FieldDescriptor object to it.
        /// Method based on example here: http://www.act.com/documentation/act_framework/default.htm#../act_framework/act_framework_databases_fields_addnewfield_code_autogen.htm%3FTocPath%3DFramework%2520Technical%2520Reference%25201.30%7C_____20
        /// </summary>
        /// <param name="pickList">Optional pick list to attach to the field</param>
        public FieldDescriptor NewField_Character(RecordType type, 
            string name,
            int length = 20,
            bool isPrimary = false,
            bool isTracked = false,
            bool isReadonly = false,
            PickList pickList = null)
        {
            FieldDescriptor f1 = NewField(name, type, FieldDataType.Text, isPrimary, isTracked, isReadonly);
            // This limits the text length. For example, the default of 20 allows at most 20
            // characters in the field.
            f1.Attributes[FieldProperty.Text] = new LengthAttribute(length);

            if (pickList != null)
            {
                // The pick list is attached only when one is given. A null pick list leaves the
                // field as free text.
                PickListAttribute pla = new PickListAttribute(pickList, false, false, true, false);
                f1.Attributes[FieldProperty.PickList] = pla;
            }

            try
            {
                // Failures are logged, not thrown, so a caller cannot tell from the return value
                // whether the field exists in the database.
                actfwk.Fields.Save(f1);
                Logging.WriteLine($"Successfully created Text field {name}");
            }
            catch (Exception ex)
            {
                Logging.WriteLine($"Error creating Text field '{name}' Error: {ex.Message}");
            }

            return f1;
        }

        public FieldDescriptor NewField_Decimal(RecordType type, string name, 
            int left_digits = 16,
            int right_digits = 4,
            bool isPrimary = false,
            bool isTracked = false,
            bool isReadonly = false)
        {
            FieldDescriptor f = NewField(name, type, FieldDataType.Decimal, isPrimary, isTracked, isReadonly);
            // This sets the digits before and after the decimal point. The defaults of 16 and 4
            // allow values up to 16 integer digits with 4 decimal places, for example 1234.5678.
            f.Attributes[FieldProperty.Precision] = new DecimalPrecisionAttribute(left_digits, right_digits);

            try
            {
                actfwk.Fields.Save(f);
                Logging.WriteLine($"Successfully added new ACT! field Name: {name}");
            }
            catch (Exception ex)
            {
                Logging.WriteLine($"Error adding new ACT! field Name: {name} Error: {ex.Message}");
            }


            return f;
        }

        /// <summary>
        /// Will programmatically create a new Act Currency field and return the FieldDescriptor object to it.
        /// Works just like any currency field in the ACT! UI - by default $16E2, 
        /// which means 16 digits to left of decimal, 2 to right.
        /// </summary>
        /// <param name="type">Record Type, i.e., RecordType.Contact</param>
        /// <param name="name">Internal field name, ie, "My Currency";
        /// UI name will appear to be "My Currency" also.</param>
        /// <param name="left_digits">Left digits</param>
        /// <param name="right_digits">Right digits</param>
        public FieldDescriptor NewField_Currency(RecordType type, string name, 
            int left_digits = 16,
            int right_digits = 2,
            bool isPrimary = false,
            bool isTracked = false,
            bool isReadonly = false)
        {
            FieldDescriptor f1 = NewField(name, type, FieldDataType.Currency, isPrimary, isTracked, isReadonly);
            // With the defaults of 16 and 2, values such as 1234567.89 fit: up to 16 digits before
            // the point and 2 after.
            f1.Attributes[FieldProperty.Precision] = new DecimalPrecisionAttribute(left_digits, right_digits);

            try
            {
                actfwk.Fields.Save(f1);
                Logging.WriteLine("Successfully created Currency field " + name);
            }
            catch (Exception ex)
            {
                Logging.WriteLine("Error creating Currency field '" + name + "' Error: " + ex.Message);
            }

            return f1;

        }

        public FieldDescriptor NewField_Number(RecordType type, string name,
            bool isPrimary = false,
            bool isTracked = false,
            bool isReadonly = false)
        {
            // Will programmatically create a new Act field with number formatting and return the FieldDescriptor object to it.
            // Works just like any number field in the ACT! UI
            FieldDescriptor f1 = NewField(name, type, FieldDataType.Number, isPrimary, isTracked, isReadonly);

            try
            {
                actfwk.Fields.Save(f1);
                Logging.WriteLine($"Successfully created Number field {name}");
            }
            catch (Exception ex)
            {
                Logging.WriteLine($"Error creating Number field '{name}' Error: {ex.Message}");
            }

            return f1;
        }

        /// <summary>
        /// Some updates to ACT! fields requires that the database to be exclusively locked.  This
        /// is a wrapper method that tries to lock the database to make those updates.
        /// </summary>
        /// <param name="lockreason">The reason shown for the database lock</param>
        /// <returns>True if the database was locked</returns>
        public Boolean LockActDatabase(string lockreason)
        {
            // Act! insists on having the database locked to modify fields
            Boolean i = false;

            // Try a direct lock first. Only when that is refused does the maintenance manager get
            // involved, and availability is then checked a second time. The method returns false,
            // and takes no lock, if the database still cannot be locked immediately.
            if (actfwk.Database.CanILockImmediately())
            {
                actfwk.Database.LockDatabase(DatabaseLockReason.EditRecords, lockreason);
                i = true;
            }
            else
            {
                // This call's result is not used. The CanILockImmediately check that follows
                // decides whether the lock is actually taken.
                actapp.UIMaintenanceManager.LockDatabase();
                Boolean b = actfwk.Database.CanILockImmediately();

                if (b)
                {
                    actfwk.Database.LockDatabase(DatabaseLockReason.EditRecords, lockreason);
                    i = true;
                }
            }

            return i;
        }
    }
}
