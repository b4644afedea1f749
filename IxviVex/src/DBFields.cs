/*
 * Wraps an ActFramework, and optionally an ActApplication, to look up, create, rename, delete and
 * secure database fields for a given record type. The NewField_* helpers first search the existing
 * fields by exact name through GetFieldDescriptor and return any match unchanged. Otherwise they
 * build a descriptor through the name-first NewField, set type-specific attributes and save again.
 * The newContactField methods take the database lock through LockActDatabase before creating a
 * field and release it in a finally block, while the NewField overloads and RenameField take no
 * lock themselves. setFieldSecurity_ByTeam applies a default access level and then per-team access
 * entries.
 */
namespace IxviVex
{ 
    using System;
    using System.Linq;
    using System.Collections.Generic;
    using Act.Framework;
    using Act.Framework.Database;
    using Act.Framework.Teams;
    using Act.Framework.PickLists;
    using Act.UI;
    using Act.UI.Controls;

    public class DBFields
    {
        protected ActFramework actfwk;
        /// <summary>
        /// Stays null when the framework-only constructor is used; LockActDatabase reaches it only
        /// through a null-conditional call.
        /// </summary>
        protected ActApplication actapp;


        public DBFields(ActFramework actframework, ActApplication actapplication)
        {
            actfwk = actframework;
            actapp = actapplication;
        }

        public DBFields(ActFramework actframework)
        {
            actfwk = actframework;
        }


        /// <summary>
        /// Maps a case-insensitive type name to a RecordType. Null, blank or unrecognised strings
        /// fall through to Contact, so a name such as "CONTACTS" yields Contact rather than an
        /// error.
        /// </summary>
        public RecordType GetRecordType(string typeString)
        {
            if (!string.IsNullOrWhiteSpace(typeString))
            {
                if (typeString.Equals("CONTACT", StringComparison.OrdinalIgnoreCase))
                    return RecordType.Contact;
                else if (typeString.Equals("COMPANY", StringComparison.OrdinalIgnoreCase))
                    return RecordType.Company;
                else if (typeString.Equals("GROUP", StringComparison.OrdinalIgnoreCase))
                    return RecordType.Group;
                else if (typeString.Equals("OPPORTUNITY", StringComparison.OrdinalIgnoreCase))
                    return RecordType.Opportunity;
                else if (typeString.Equals("PRODUCT_SERVICE", StringComparison.OrdinalIgnoreCase))
                    return RecordType.ProductService;
            }

            return RecordType.Contact;
        }


        /// <summary>
        /// Does a linear scan of every field for the record type, comparing names with
        /// case-sensitive ordinal string equality. It returns null when nothing matches, and the
        /// NewField_* helpers use that null to decide whether to create a field.
        /// </summary>
        public FieldDescriptor GetFieldDescriptor(string fieldname, RecordType rt)
        {
            FieldDescriptorCollection fieldsCollection = actfwk.Fields.GetFields(rt);
            foreach (FieldDescriptor fieldDescriptor in fieldsCollection)
            {
                if (fieldDescriptor.Name == fieldname)
                    return fieldDescriptor;
            }

            return null;
        }


        /// <summary>
        /// Changes the name on the descriptor and persists it at once. No lock is taken here, so a
        /// caller that needs one must hold it through LockActDatabase.
        /// </summary>
        public void RenameField(FieldDescriptor field, string newName)
        {
            field.Name = newName;
            // Save this new field's settings to the database
            actfwk.Fields.Save(field);
        }

        /// <summary>
        /// Only fields reporting IsRemovable are deleted. Any other field makes this throw a plain
        /// Exception naming the field, which the caller must catch.
        /// </summary>
        public void DeleteField(FieldDescriptor field)
        {
            // Delete the field from ACT!'s database
            if (field.IsRemovable)
            {
                actfwk.Fields.Delete(field);
            }
            else
            {
                throw new Exception("Cannot delete System field [" + field.Name + "]");
            }
        }


        /// <summary>
        /// Create a new field 
        /// The user must have security rights on the database lock, and the field for access (read or read-write)
        /// </summary>
        /// <param name="type"></param>
        /// <param name="name"></param>
        /// <param name="ft"></param>
        /// <param name="isprimary"></param>
        /// <param name="generatehistory"></param>
        /// <param name="isreadonly"></param>
        /// <returns></returns>
        public FieldDescriptor NewField(string name, RecordType rt, FieldDataType ft, bool isprimary = false, bool generatehistory = false, bool isreadonly = false)
        {
            // Builds the descriptor, applies the three flags and saves once; generatehistory sets
            // IsTracked. There is no duplicate-name check here, unlike the RecordType-first
            // overload further down, whose arguments come in a different order.
            FieldDescriptor fd = new FieldDescriptor(name, rt, ft);
            fd.IsPrimary = isprimary;
            fd.IsTracked = generatehistory;
            fd.IsReadOnly = isreadonly;

            actfwk.Fields.Save(fd);
            return fd;
        }

        /// <summary>
        /// Creates a contact character field with a length limit. If the lock cannot be taken,
        /// nothing is created and nothing is reported to the caller.
        /// </summary>
        public void newContactField_Character(string lockreason, string name, bool isPrimary, bool isTracked, bool isReadonly, int maxCharacters)
        {
            if (LockActDatabase(lockreason))
            {
                try
                {
                    FieldDescriptor fd = NewField(name, RecordType.Contact, FieldDataType.Character, isPrimary, isTracked, isReadonly);
                    // NewField has already saved the field, so the Save that follows this
                    // attribute is what persists the length.
                    fd.Attributes[FieldProperty.Length] = new LengthAttribute(maxCharacters);
                    actfwk.Fields.Save(fd);
                }
                finally
                {
                    // Save the results - and release the lock
                    actfwk.Database.UnlockDatabase();
                }
            }
        }

        /// <summary>
        /// Returns null when the lock cannot be taken. Otherwise it returns the new descriptor, and
        /// the finally block releases the lock even if a Save throws.
        /// </summary>
        public FieldDescriptor newContactField(string name, FieldDataType ft, bool isPrimary, bool isTracked, bool isReadonly)
        {
            if (LockActDatabase("Create new field - " + name))
            {
                try
                {
                    FieldDescriptor fd = NewField(name, RecordType.Contact, ft, isPrimary, isTracked, isReadonly);
                    actfwk.Fields.Save(fd);
                    return fd;
                }
                finally
                {
                    // Save the results - and release the lock
                    actfwk.Database.UnlockDatabase();
                }
            }
            else 
                return null;
        }


        /// <summary>
        /// Matches on name only: an existing field with the same exact name is returned as it is,
        /// even if its data type or flags differ from the arguments, and nothing is logged.
        /// </summary>
        public FieldDescriptor NewField(RecordType type, string name, FieldDataType ft, bool isPrimary = false, bool isTracked = false, bool isReadonly = false)
        {
            FieldDescriptor fd = GetFieldDescriptor(name, type);
            if (fd != null)
                return fd;

            fd = NewField(name, type, ft, isPrimary, isTracked, isReadonly);
            actfwk.Fields.Save(fd);
            Logging.WriteLine($"{ft.ToString()} field created: {name}");
            return fd;
        }


        /// <summary>
        /// The default length is 20 characters. The pick list is attached only to a newly created
        /// field; an existing field is returned without one being added.
        /// </summary>
        public FieldDescriptor NewField_Character(RecordType type, string name, int length = 20, bool isPrimary = false, bool isTracked = false, bool isReadonly = false, PickList pickList = null)
        {
            FieldDescriptor fd = GetFieldDescriptor(name, type);
            if (fd != null)
                return fd;

            fd = NewField(name, type, FieldDataType.Character, isPrimary, isTracked, isReadonly);
            fd.Attributes[FieldProperty.Length] = new LengthAttribute(length);
            if (pickList != null)
            {
                PickListAttribute pickListAttribute = pickList == null ? null : new PickListAttribute(pickList, false, false, true, false);
                fd.Attributes[FieldProperty.PickList] = pickListAttribute;
            }

            actfwk.Fields.Save(fd);
            Logging.WriteLine($"Character field created: {name}");
            return fd;
        }


        /// <summary>
        /// left_digits and right_digits are passed to DecimalPrecisionAttribute in that order, with
        /// defaults of 16 and 4.
        /// </summary>
        public FieldDescriptor NewField_Decimal(RecordType type, string name, int left_digits = 16, int right_digits = 4, bool isPrimary = false, bool isTracked = false, bool isReadonly = false)
        {
            FieldDescriptor fd = GetFieldDescriptor(name, type);
            if (fd != null)
                return fd;

            fd = NewField(name, type, FieldDataType.Decimal, isPrimary, isTracked, isReadonly);
            fd.Attributes[FieldProperty.Precision] = new DecimalPrecisionAttribute(left_digits, right_digits);
            actfwk.Fields.Save(fd);
            Logging.WriteLine($"Decimal field created: {name}");
            return fd;
        }


        /// <summary>
        /// Same as the decimal helper but with Currency type, and the right-hand default is 2
        /// digits.
        /// </summary>
        public FieldDescriptor NewField_Currency(RecordType type, string name, int left_digits = 16, int right_digits = 2, bool isPrimary = false, bool isTracked = false, bool isReadonly = false)
        {
            FieldDescriptor fd = GetFieldDescriptor(name, type);
            if (fd != null)
                return fd;

            fd = NewField(name, type, FieldDataType.Currency, isPrimary, isTracked, isReadonly);
            fd.Attributes[FieldProperty.Precision] = new DecimalPrecisionAttribute(left_digits, right_digits);
            actfwk.Fields.Save(fd);
            Logging.WriteLine($"Currency field created: {name}");
            return fd;
        }

        /// <summary>
        /// Creates an Integer field; no length or precision attribute is set.
        /// </summary>
        public FieldDescriptor NewField_Number(RecordType type, string name, bool isPrimary = false, bool isTracked = false, bool isReadonly = false)
        {
            FieldDescriptor fd = GetFieldDescriptor(name, type);
            if (fd != null)
                return fd;

            fd = NewField(name, type, FieldDataType.Integer, isPrimary, isTracked, isReadonly);
            actfwk.Fields.Save(fd);
            Logging.WriteLine("Number field created: " + name);
            return fd;
        }


        /// <summary>
        /// Sets the default access first, then builds one access entry per team found by name. If
        /// no team resolves, SecuritySetTeams and Save are skipped, so only the
        /// SecuritySetDefaultAccess call has been made.
        /// </summary>
        public void setFieldSecurity_ByTeam(FieldDescriptor fd, string[] readwriteTeams, string[] readonlyTeams, FieldSecurityAccessEnum defaultAccess)
        {
            if (fd != null)
            {
                actfwk.Fields.SecuritySetDefaultAccess(fd, defaultAccess);
                var TeamAccessList = new List<FieldSecurityAccessListItem>();
                // Each read-write team is granted Write access, then each read-only team Read access.
                foreach (var (teams, access) in new[] { (readwriteTeams, FieldSecurityAccessEnum.Write), (readonlyTeams, FieldSecurityAccessEnum.Read) })
                {
                    // A null or empty array contributes nothing; the other array is still
                    // processed.
                    if ((teams == null) || (teams.Length == 0))
                        continue;
                    foreach (string teamName in teams)
                    {
                        // Teams are looked up by name, and names that return null are skipped
                        // without notice.
                        Team t = actfwk.Teams.GetTeam(teamName);
                        if (t != null)
                        {
                            // The entry is built through Reflection.invokeConstructor with the
                            // descriptor, the team ID formatted with "d", the team name, the char
                            // 'D' and the access level as an int. A team listed in both arrays
                            // gets two entries, Write first and then Read.
                            TeamAccessList.Add(
                                (FieldSecurityAccessListItem)Reflection.invokeConstructor(typeof(FieldSecurityAccessListItem),
                                    new Type[] { fd.GetType(), typeof(string), typeof(string), typeof(char), typeof(int) },
                                    new object[] { fd, t.ID.ToString("d"), t.Name, 'D', (int)access }
                                )
                            );
                        }
                    }
                }

                if (TeamAccessList.Count > 0)
                {
                    actfwk.Fields.SecuritySetTeams(fd, TeamAccessList.ToArray());
                    actfwk.Fields.Save(fd);
                }
            }
        }


        /// <summary>
        /// Returns true at once when ActLibrary reports the database as locked, and in that case
        /// takes no lock itself; callers such as newContactField still call UnlockDatabase in their
        /// finally blocks. Otherwise it tries an immediate lock, then falls back to the UI
        /// maintenance manager and tries again.
        /// </summary>
        public bool LockActDatabase(string lockreason)
        {
            ActLibrary actDB = new ActLibrary(actfwk);
            if (actDB.actDB.isDBLocked)
            {
                return true;
            }
            else
            {
                if (actfwk.Database.CanILockImmediately())
                {
                    // Takes the lock with the Maintenance reason and the caller's text.
                    actfwk.Database.LockDatabase(DatabaseLockReason.Maintenance, lockreason);
                    return true;
                }
                else
                {
                    // This step needs the ActApplication constructor. With the framework-only
                    // constructor actapp is null, the step is skipped and the check below decides.
                    actapp?.UIMaintenanceManager.LockDatabase();
                    // This second check runs after the UI maintenance step, or straight after the
                    // first failure when actapp is null.
                    if (actfwk.Database.CanILockImmediately())
                    {
                        actfwk.Database.LockDatabase(DatabaseLockReason.Maintenance, lockreason);
                        return true;
                    }
                    else
                    {
                        // ERROR - ACT database is NOT locked; User doesn't have access to lock database
                        return false;
                    }
                }
            }
        }


        /// <summary>
        /// Any exception from UnlockDatabase is swallowed and reported as false.
        /// </summary>
        public bool UnlockActDatabase()
        {
            // ACT database is locked to us, unlock it
            try
            {
                actfwk.Database.UnlockDatabase();
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
