/*
 * Wraps the Act framework's contact API for the rest of the program: it resolves contact field
 * descriptors by name, splits a contact's full name into parts, issues the next numeric ID held in
 * a text field, builds searches and sort orders, and copies a contact. Most searches follow one
 * path: a field descriptor becomes a criteria column, one or more Criteria are chained with the
 * last one marked loEnd, LookupContactsReplace runs them, and GetContacts applies a SortCriteria
 * array. The lookupContacts methods default that sort to SortBy_ContactName. The framework
 * instance actfwk and the getFieldDescriptor helpers are inherited from MutableEntities, which the
 * constructor binds to RecordType.Contact.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using System.Runtime.ConstrainedExecution;
using Act.Shared.Collections;
using Act.Shared;
using Act.Shared.Rendering;
using Act.Framework;
using Act.Framework.MutableEntities;
using Act.Framework.Activities;
using Act.Framework.Lookups;
using Act.Framework.Database;

using Act.Framework.Contacts;
using Act.Framework.Companies;
using Act.Framework.Communications;
using Act.Framework.Opportunities;
using Act.Framework.Notes;

using Act.Framework.ComponentModel;
using System.ComponentModel;
using System.Net.Mail;
using Act.Framework.CommonUtilities;

namespace IxviVex
{
    public class Contacts : MutableEntities
    {
        public static string MenuURN = "SMSForAct.Contacts";

        /// <summary>
        /// Passing RecordType.Contact makes the inherited descriptor and field helpers resolve
        /// names against contact fields.
        /// </summary>
        public Contacts(ActLibrary actLibrary) : base(actLibrary, RecordType.Contact)
        {
        }

        /// <summary>
        /// The new modifier hides the inherited member of the same name. A null descriptor passes
        /// through the cast as null, but a descriptor of another type makes the cast throw
        /// InvalidCastException.
        /// </summary>
        public new ContactFieldDescriptor GetContactFieldDescriptor(string fieldName)
        {
            return (Act.Framework.Contacts.ContactFieldDescriptor)getFieldDescriptor(fieldName);
        }

        /// <summary>
        /// These properties resolve the descriptor again on every access, because nothing is
        /// cached.
        /// </summary>
        public ContactFieldDescriptor fdContactName { get { return GetContactFieldDescriptor("ContactName"); } }

        public ContactFieldDescriptor fdCompanyName { get { return GetContactFieldDescriptor("CompanyName"); } }

        public ContactFieldDescriptor fdEmail { get { return GetContactFieldDescriptor("Email"); } }

        /// <summary>
        /// Matches on DisplayName rather than Name, case-insensitively under the invariant culture,
        /// and returns the first match. Unlike GetContactFieldDescriptor it never returns null and
        /// throws when no secondary field matches.
        /// </summary>
        public ContactFieldDescriptor GetSecondaryContactFieldDescriptor(string fieldName)
        {
            foreach (ContactFieldDescriptor fd in actfwk.Contacts.GetSecondaryContactFieldDescriptors())
                if (fieldName.Equals(fd.DisplayName, StringComparison.InvariantCultureIgnoreCase)) return fd;
            throw new Exception(string.Format("Contact field '{0}' not found", fieldName));
        }

        /// <summary>
        /// Takes FullName and removes as many trailing characters as LastName has, so it relies on
        /// FullName ending with LastName. For example, FullName "Mary Ann Smith" (14 characters)
        /// and LastName "Smith" (5) give Substring(0, 9) = "Mary Ann ", which is trimmed to "Mary
        /// Ann".
        /// </summary>
        public string Get_GivenNames(Contact c)
        {
            if (string.IsNullOrWhiteSpace(c.FullName))
                return "";
            else if (string.IsNullOrWhiteSpace(c.LastName))
                return c.FullName;
            else if (c.FullName == c.LastName)
                return "";
            else
                return c.FullName.Substring(0, c.FullName.Length - c.LastName.Length).Trim();
        }

        /// <summary>
        /// Removes FirstName's length from the front and LastName's length from the back, so
        /// FullName must start with the first name and end with the last name. For example, "John
        /// Paul Jones" becomes " Paul Jones" and then " Paul ", which trims to "Paul". A name with
        /// no middle part gives an empty string.
        /// </summary>
        public string GetMiddleName(Contact c)
        {
            if (string.IsNullOrEmpty(c.FullName)) return string.Empty;
            string s = c.FullName;
            if (!string.IsNullOrEmpty(c.FirstName)) s = s.Substring(c.FirstName.Length);
            if (!string.IsNullOrEmpty(c.LastName)) s = s.Substring(0, s.Length - c.LastName.Length);
            if (string.IsNullOrEmpty(s)) return string.Empty;
            return s.Trim();
        }

        //------------------------
        // --- returns next available id for contact ---
        public string nextID(string _FieldName, int _Default, int _PaddingCount, char _PaddingCharacter)
        {
            ContactList dl;
            int lastID, newID, parsed;
            bool created, found = false;

            // The ID field is sorted descending, but a text field sorts "9" above "10", so every
            // entry that parses as an int is compared and the largest is taken as the last issued ID.
            dl = (ContactList)actfwk.Contacts.GetContacts(new SortCriteria[] { new SortCriteria(getFieldDescriptor(_FieldName), ListSortDirection.Descending) });
            lastID = _Default;
            if ((dl != null) && (dl.Count > 0))
            {
                foreach (Contact x in dl)
                {
                    // A record whose field cannot be read is skipped by the empty catch, and the
                    // scan continues.
                    try
                    {
                        string s = getField_String(x, _FieldName, null, "");
                        // lastID keeps _Default when no value is numeric.
                        created = int.TryParse(s, out parsed) && (!found || parsed > lastID);
                        if (created) { lastID = parsed; found = true; }
                    }
                    catch { }
                }
            }
            // If the highest value found is below _Default - 1, the result is _Default. With
            // _Default 1000 and a highest value of 12, 13 < 1000, so the result is 1000. When no
            // value is numeric, lastID is still _Default, so the result is _Default + 1.
            if ((lastID + 1) < _Default)
                newID = _Default;
            else
                newID = lastID + 1;
            return newID.ToString().PadLeft(_PaddingCount, _PaddingCharacter);
        }

        //-------------------
        public Contact GetContact(Activity _Activity)
        {
            ContactList acl = actfwk.Activities.ActivityContactsAsContactList(_Activity, SortBy_ContactName);
            if ((acl != null) && (acl.Count > 0))
                return acl[0];
            else
                return null;
        }

        /// <summary>
        /// The link is read only when CompanyID is set. Any exception, including indexing an empty
        /// list, is swallowed and the method returns null.
        /// </summary>
        public Company GetLinkedCompany(Contact c)
        {
            if (c.CompanyID != Guid.Empty)
            {
                CompanyList lcl;

                try
                {
                    lcl = c.GetLinkedCompany();
                    return lcl[0];
                }
                catch { }
            }
            return null;
        }

        //========================

        public ContactList GetContacts(ContactFieldDescriptor searchField, object searchValue, OperatorEnum searchOperation = OperatorEnum.otContains, SortCriteria[] sortCriterias = null, bool includeUsers = true)
        {
            // Builds a single criterion ended with loEnd. sortCriterias is passed on unchanged, so
            // it can be null here.
            return (ContactList)actfwk.Lookups.LookupContactsReplace(new Criteria[] { new Criteria(LogicalOperator.loEnd, 0, 0, this.GetCriteriaColumn(searchField), searchOperation, searchValue) }, true, includeUsers).GetContacts(sortCriterias);
        }

        /// <summary>
        /// Builds one criterion per value, all joined with loOr, so that a contact matching any of
        /// the values is returned. A null array throws on Length, and an empty array returns null
        /// rather than an empty list.
        /// </summary>
        public ContactList GetContacts(ContactFieldDescriptor searchField, object[] searchValues, OperatorEnum searchOperation = OperatorEnum.otContains, SortCriteria[] sortCriterias = null, bool includeUsers = true)
        {
            List<Criteria> al;
            CriteriaColumn cc;
            object[] svs;
            ContactList cl;

            al = new List<Criteria>();
            cc = this.GetCriteriaColumn(searchField);
            svs = searchValues;
            for (int i = 0; i < svs.Length; i++)
                al.Add(new Criteria(LogicalOperator.loOr, 0, 0, cc, searchOperation, svs[i]));
            if (al.Count > 0)
            {
                // The chain must end with loEnd. For the values {"a","b","c"}, the operators
                // become Or, Or, End.
                al[al.Count - 1].LogicalOperator = LogicalOperator.loEnd;
                cl = actfwk.Lookups.LookupContactsReplace(al.ToArray(), true, includeUsers).GetContacts(sortCriterias);
                return cl;
            }
            else
                return null;
        }

        /// <summary>
        /// The value must be a non-blank string, because searchValue as string is null for any
        /// other type and the method then returns null. includeUsers is not passed on, so the
        /// search uses GetContacts' default of true. Only the first match is returned.
        /// </summary>
        public Contact GetContact(ContactFieldDescriptor searchField, object searchValue, OperatorEnum searchOperation = OperatorEnum.otContains, SortCriteria[] sortCriterias = null, bool includeUsers = true)
        {
            ContactList cl = null;

            if ((searchValue != null) && (!string.IsNullOrWhiteSpace(searchValue as string))) cl = this.GetContacts(searchField, searchValue, searchOperation, sortCriterias);
            if ((cl != null) && (cl.Count > 0))
                return cl[0];
            else
                return null;
        }

        public Contact GetContactBy_Id(Guid contactId)
        {
            // The first argument is null, and only the first record of the result is used.
            ContactList r = actfwk.Contacts.GetContactsByID(null, new Guid[] { contactId });

            if ((r != null) && (r.Count > 0)) return r[0];
            return null;
        }

        /// <summary>
        /// new Guid throws FormatException for text that isn't a GUID and ArgumentNullException for
        /// null.
        /// </summary>
        public Contact GetContactBy_Id(string idStr) { return GetContactBy_Id(new Guid(idStr)); }

        //-------------------
        // --- multiple contacts ---
        public ContactList lookupContacts(string fieldName, object fieldValue, OperatorEnum operater = OperatorEnum.otContains, string sortByFieldName = null)
        {
            // If the field name doesn't resolve, the overload receives null and returns null.
            return lookupContacts(GetContactFieldDescriptor(fieldName), fieldValue, operater, sortByFieldName);
        }

        /// <summary>
        /// Always includes users. A sort field given by name sorts ascending by that field alone,
        /// and no sort field means contact name ascending.
        /// </summary>
        public ContactList lookupContacts(ContactFieldDescriptor fd, object fieldValue, OperatorEnum operater = OperatorEnum.otContains, string sortByFieldName = null)
        {
            ContactList r;

            if (fd != null)
            {
                Criteria[] lc = new Criteria[] { new Criteria(LogicalOperator.loEnd, 0, 0,
                            (CriteriaColumn)actfwk.Lookups.GetCriteriaColumn(fd), operater, fieldValue) };

                SortCriteria[] sc = (sortByFieldName == null) ?
                                           this.SortBy_ContactName :
                                           new SortCriteria[] { new SortCriteria(getFieldDescriptor(sortByFieldName), ListSortDirection.Ascending) };

                r = (ContactList)actfwk.Lookups.LookupContactsReplace(lc, true, true).GetContacts(sc);
            }
            else
                r = null;
            return r;
        }

        public ContactList lookupContacts_DateRange(string fieldName, DateTime? fromDate, DateTime? toDate, string sortByFieldName = null)
        {
            ContactList r;

            // Returns null when the field name doesn't resolve or when neither date is given.
            r = this.lookupContacts_DateRange(GetContactFieldDescriptor(fieldName), fromDate, toDate, sortByFieldName);
            return r;
        }

        /// <summary>
        /// The dates are compared as "yyyy-MM-dd" strings, so the time of day is dropped. A from
        /// date alone becomes &gt;=, and a to date alone becomes &lt;=. Equal dates become a single
        /// Contains on that date string. Two different dates become &gt;= combined with AND with
        /// &lt;=, so both ends are included.
        /// </summary>
        public ContactList lookupContacts_DateRange(ContactFieldDescriptor fd, DateTime? fromDate, DateTime? toDate, string sortByFieldName = null)
        {
            Criteria[] lc = null;
            if (fd != null)
            {
                CriteriaColumn cc = actfwk.Lookups.GetCriteriaColumn(fd);
                if (fromDate.HasValue && (!toDate.HasValue))
                    lc = new Criteria[] { new Criteria(LogicalOperator.loEnd, 0, 0, cc, OperatorEnum.otLargerThanOrEqualTo, fromDate.Value.ToString("yyyy-MM-dd")) };
                else if ((!fromDate.HasValue) && (toDate.HasValue))
                    lc = new Criteria[] { new Criteria(LogicalOperator.loEnd, 0, 0, cc, OperatorEnum.otSmallerThanOrEqualTo, toDate.Value.ToString("yyyy-MM-dd")) };
                else if (fromDate.HasValue && toDate.HasValue)
                {
                    // The comparison uses .Date, so two times on the same day take the Contains
                    // branch.
                    if (fromDate.Value.Date == toDate.Value.Date)
                        lc = new Criteria[] { new Criteria(LogicalOperator.loEnd, 0, 0, cc, OperatorEnum.otContains, fromDate.Value.ToString("yyyy-MM-dd")) };
                    else
                        lc = new Criteria[] { new Criteria(LogicalOperator.loAnd, 0, 0, cc, OperatorEnum.otLargerThanOrEqualTo, fromDate.Value.ToString("yyyy-MM-dd")),
                                              new Criteria(LogicalOperator.loEnd, 0, 0, cc, OperatorEnum.otSmallerThanOrEqualTo, toDate.Value.ToString("yyyy-MM-dd")) };
                }
                if (lc != null)
                {
                    SortCriteria[] sc = (sortByFieldName == null) ?
                                               this.SortBy_ContactName :
                                               new SortCriteria[] { new SortCriteria(getFieldDescriptor(sortByFieldName), ListSortDirection.Ascending) };
                    return actfwk.Lookups.LookupContactsReplace(lc, true, true).GetContacts(sc);
                }
            }
            return null;
        }

        /// <summary>
        /// Both fields use Contains, joined with AND, so a contact must match both fragments. The
        /// values are passed as given, null included.
        /// </summary>
        public ContactList lookupContactsBy_CompanyContact(string companyName, string contactName, string sortByFieldName = null)
        {
            ContactFieldDescriptor fcompany, fcontact;
            Criteria[] lc;
            ContactList cList, r;
            SortCriteria[] sc;

            fcompany = fdCompanyName;
            fcontact = fdContactName;

            if ((fcontact == null) || (fcompany == null))
                return null;
            else
            {
                // Company criterion first with loAnd, then the contact criterion with loEnd to
                // close the chain.
                lc = new Criteria[] { new Criteria(LogicalOperator.loAnd, 0, 0,
                            (CriteriaColumn)actfwk.Lookups.GetCriteriaColumn(fcompany),
                            OperatorEnum.otContains, companyName),
                            new Criteria(LogicalOperator.loEnd, 0, 0,
                            (CriteriaColumn)actfwk.Lookups.GetCriteriaColumn(fcontact),
                            OperatorEnum.otContains, contactName) };

                sc = (sortByFieldName == null) ?
                                           this.SortBy_ContactName :
                                           new SortCriteria[] { new SortCriteria(getFieldDescriptor(sortByFieldName), ListSortDirection.Ascending) };

                cList = (ContactList)actfwk.Lookups.LookupContactsReplace(lc, true, true).GetContacts(sc);
            }
            r = cList;
            return r;
        }

        public ContactList lookupContacts_CreatedAfter(DateTime createDate)
        {
            // Only a from date is passed, so this is a >= on the formatted date. Contacts created
            // earlier on the same day as createDate are therefore included. Results are sorted by
            // contact name.
            return this.lookupContacts_DateRange(BaseDataObject.DO_CONTACT_CREATEDATE, createDate, null, BaseDataObject.DO_CONTACT_CONTACTNAME);
        }

        public ContactList lookupContacts_EditedAfter(DateTime editDate)
        {
            // Same as the created-date lookup but on the edit date. It includes every contact
            // edited on or after the day of editDate.
            return this.lookupContacts_DateRange(BaseDataObject.DO_CONTACT_EDITDATE, editDate, null, BaseDataObject.DO_CONTACT_CONTACTNAME);
        }

        /// <summary>
        /// Each sort property builds a new array on every read, so callers can change the result
        /// without affecting later reads.
        /// </summary>
        public SortCriteria[] SortBy_ContactName
        {
            get
            {
                return new SortCriteria[] { new SortCriteria(actfwk.Contacts.GetContactFieldDescriptor(BaseDataObject.DO_CONTACT_CONTACTNAME, true), ListSortDirection.Ascending) };
            }
        }

        /// <summary>
        /// Last name breaks ties between equal first names.
        /// </summary>
        public SortCriteria[] SortBy_FirstNameSurname
        {
            get
            {
                return new SortCriteria[] { new SortCriteria(actfwk.Contacts.GetContactFieldDescriptor(BaseDataObject.DO_CONTACT_FIRSTNAME, true), ListSortDirection.Ascending),
                                                new SortCriteria(actfwk.Contacts.GetContactFieldDescriptor(BaseDataObject.DO_CONTACT_LASTNAME, true), ListSortDirection.Ascending) };
            }
        }

        public SortCriteria[] SortBy_FirstName
        {
            get
            {
                return new SortCriteria[] { new SortCriteria(actfwk.Contacts.GetContactFieldDescriptor(BaseDataObject.DO_CONTACT_FIRSTNAME, true), ListSortDirection.Ascending) };
            }
        }

        public SortCriteria[] SortBy_Company
        {
            get
            {
                return new SortCriteria[] { new SortCriteria(actfwk.Contacts.GetContactFieldDescriptor("CompanyName", true), ListSortDirection.Ascending) };
            }
        }

        public SortCriteria[] SortBy_CreateDate
        {
            get
            {
                // This property and the edit-date sorts resolve their field through the inherited
                // getFieldDescriptor, while the name and company sorts call actfwk.Contacts
                // directly.
                return new SortCriteria[] { new SortCriteria(getFieldDescriptor(BaseDataObject.DO_CONTACT_CREATEDATE), ListSortDirection.Ascending) };
            }
        }

        public SortCriteria[] SortBy_EditDate
        {
            get
            {
                return new SortCriteria[] { new SortCriteria(getFieldDescriptor(BaseDataObject.DO_CONTACT_EDITDATE), ListSortDirection.Ascending) };
            }
        }

        public SortCriteria[] SortBy_EditDate_Descending
        {
            get
            {
                // Newest edits come first.
                return new SortCriteria[] { new SortCriteria(getFieldDescriptor(BaseDataObject.DO_CONTACT_EDITDATE), ListSortDirection.Descending) };
            }
        }

        //--------------------------
        public Contact duplicateContact(Contact _Source)
        {
            Contact newC;
            ContactFieldDescriptor[] fds;
            Act.Framework.Phones.PhoneNumberFieldDescriptor pfd;

            newC = actfwk.Contacts.CreateContact();
            fds = actfwk.Contacts.GetContactFieldDescriptors();
            foreach (ContactFieldDescriptor fd in fds)
            {
                if (!fd.IsReadOnly)
                {
                    if (fd.Name != "FullName")
                    {
                        // Phone fields are copied through the phone-number descriptor and then
                        // again through the general descriptor.
                        if (fd.ACTFieldType == FieldDataType.Phone)
                        {
                            pfd = actfwk.PhoneManager.GetPhoneNumberFieldDescriptor(fd.Name);
                            pfd.SetValue(newC, pfd.GetValue(_Source));
                        }
                        fd.SetValue(newC, fd.GetValue(_Source));
                    }
                    else
                        newC.FullName = _Source.FullName; // --- gotta set this explicitely ---
                }
            }
            // The link is copied only when the source has a company.
            if (!_Source.CompanyID.Equals(Guid.Empty)) newC.SetCompanyLink(actfwk.Contacts.GetLinkedCompany(_Source));
            if (_Source.IsLimitedAccess())
            {
                Guid[] gIDs;
                Accessor[] acs;

                // The accessor list holds only the current user, so the copy's access list does
                // not carry over the source's other accessors.
                gIDs = new Guid[] { actfwk.CurrentUser.ID };
                acs = actfwk.Contacts.GetAccessors(gIDs);
                newC.AccessType = AccessType.atLimitedAccess;
                newC.Update();
                actfwk.Contacts.SetAccessors(newC, acs);
            }
            newC.Update();
            return newC;
        }

        /// <summary>
        /// Fetches the full list of user contacts on every call and returns whether that list
        /// contains the given contact.
        /// </summary>
        public bool IsUserMyRecord(Contact CONTACT)
        {
            ContactList cl = ac.actfwk.Contacts.GetContactsUsers(null);
            return cl.Contains(CONTACT);
        }
    }
}
