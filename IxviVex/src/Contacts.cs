/*
 * Wraps the Act framework's contact API for contact records. It covers field-descriptor lookups by
 * name, splitting a contact's name, generating the next numeric ID, running lookups, building sort
 * orders, copying a contact and rebuilding contact lists from IDs. Every lookup follows the same
 * path: build a Criteria array whose last entry carries LogicalOperator.End, pass it to
 * LookupContactsReplace, then call GetContacts with sort criteria. When no sort field name is
 * given, the lookups fall back to SortBy_ContactName. Descriptor and field reads go through
 * getFieldDescriptor, getField_String and GetCriteriaColumn, which are called here but not defined
 * here.
 */
using Act.Framework.Companies;
using Act.Framework.Sql.Queries;
using Act.Shared;
using Act.Shared.Collections;
using Act.Shared.Extensions;
using Act.Shared.Licensing;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace IxviVex
{
    /// <summary>
    /// Contact-specific entity helper; all queries go through the actfwk framework object used
    /// throughout the class.
    /// </summary>
    public class Contacts : MutableEntities
    {
        /// <summary>
        /// Fixes the record type to Contact, so the base class's field lookups are made against
        /// contact fields.
        /// </summary>
        public Contacts(ActLibrary actLibrary) : base(actLibrary, Act.Framework.RecordType.Contact)
        {
        }

        public static string MenuURN = "act-ui://com.act/application/menu/contact/";

        /// <summary>
        /// Casts getFieldDescriptor's result through object to the contact descriptor type. Any
        /// exception, including a failed cast, is rethrown when throwException is true; otherwise
        /// null is returned.
        /// </summary>
        public Act.Framework.Contacts.ContactFieldDescriptor GetContactFieldDescriptor(string fieldName, bool throwException = true)
        {
            try { return (Act.Framework.Contacts.ContactFieldDescriptor)(object)getFieldDescriptor(fieldName); }
            catch (Exception ex)
            {
                if (throwException) throw ex;
                else return null;
            }
        }
        /// <summary>
        /// Uses the default throwException of true, so an unknown field name throws here rather
        /// than giving null; the same holds for fdCompanyName and fdEmail.
        /// </summary>
        public Act.Framework.Contacts.ContactFieldDescriptor fdContactName
        {
            get { return GetContactFieldDescriptor("TBL_CONTACT.FULLNAME"); }
        }
        public Act.Framework.Contacts.ContactFieldDescriptor fdCompanyName
        {
            get { return GetContactFieldDescriptor("TBL_CONTACT.COMPANYNAME"); }
        }
        public Act.Framework.Contacts.ContactFieldDescriptor fdEmail
        {
            get { return GetContactFieldDescriptor("TBL_CONTACT.BUSINESS_EMAIL"); }
        }

        /// <summary>
        /// Matches on DisplayName, not on the internal table-qualified name, ignoring case under
        /// the invariant culture. The first match wins, and an Exception naming the field is thrown
        /// when nothing matches.
        /// </summary>
        public Act.Framework.Contacts.ContactFieldDescriptor GetSecondaryContactFieldDescriptor(string fieldName)
        {
            Act.Framework.Contacts.ContactFieldDescriptor[] acfds = actfwk.Contacts.GetSecondaryContactFieldDescriptors();

            foreach (Act.Framework.Contacts.ContactFieldDescriptor acfd in acfds)
                if (fieldName.Equals(acfd.DisplayName, StringComparison.InvariantCultureIgnoreCase)) return acfd;

            throw (new Exception(String.Format("Invalid Field Name: {0}", fieldName)));
        }

        /// <summary>
        /// Removes the last name by length, not by matching text, so it assumes FullName ends with
        /// LastName. Example: FullName "Mary Ann Smith" (14 chars) and LastName "Smith" (5) give
        /// Substring(0, 9), which is "Mary Ann ", trimmed to "Mary Ann".
        /// </summary>
        public string Get_GivenNames(Act.Framework.Contacts.Contact c)
        {
            //fullname might not follow same pattern i.e. FName MName LName
            //remove LN from FN if LN exists
            if (String.IsNullOrWhiteSpace(c.FullName)) return "";
            else if (String.IsNullOrWhiteSpace(c.LastName)) return c.FullName;
            else if (c.FullName == c.LastName) return "";
            else return c.FullName.Substring(0, c.FullName.Length - c.LastName.Length).Trim();
        }
        /// <summary>
        /// Cuts the first name's length off the front and the last name's length off the end of
        /// FullName, then trims. Example: "Mary Ann Smith" minus "Mary" gives " Ann Smith"; minus
        /// "Smith" from the end gives " Ann ", which becomes "Ann". An empty FullName, or nothing
        /// left after the cuts, yields an empty string.
        /// </summary>
        public string GetMiddleName(Act.Framework.Contacts.Contact c)
        {
            if (!String.IsNullOrEmpty(c.FullName))
            {
                string s = c.FullName;
                if (!String.IsNullOrEmpty(c.FirstName)) s = s.Substring(c.FirstName.Length);
                if (!String.IsNullOrEmpty(c.LastName)) s = s.Substring(0, s.Length - c.LastName.Length);

                if (!String.IsNullOrEmpty(s)) return s.Trim();
            }

            return string.Empty;
        }

        /// <summary>
        /// Reads the field from every contact to find the highest integer value, then returns that
        /// value plus one, left-padded. _Default acts as a floor. Padding only adds characters; a
        /// number already longer than _PaddingCount is returned unshortened.
        /// </summary>
        public string nextID(string _FieldName, int _Default, int _PaddingCount, char _PaddingCharacter)
        {
            // The descending sort alone is not relied on for the maximum, because the field may
            // hold text; the loop below compares every value.
            Act.Framework.Contacts.ContactList _List = actfwk.Contacts.GetContacts(new SortCriteria[] { new SortCriteria(getFieldDescriptor(_FieldName), System.ComponentModel.ListSortDirection.Descending) });
            int _ID = _Default;
            bool found = false;

            if (_List != null && _List.Count > 0)
            {
                foreach (Act.Framework.Contacts.Contact c in _List)
                {
                    try
                    {
                        // A failure reading one contact is swallowed by the empty catch, so that
                        // contact is skipped and the scan goes on.
                        string _IDStr = getField_String(c, _FieldName, null, "");
                        // Every value that parses is compared, as a text field sorts "9" above
                        // "10"; the largest is kept, and _ID stays _Default when none parses.
                        int parsed;
                        if (int.TryParse(_IDStr, out parsed) && (!found || parsed > _ID))
                        {
                            _ID = parsed;
                            found = true;
                        }
                    }
                    catch { }
                }
            }



            // Example with values "7", "10" and "x", _Default 1, padding 5 with '0': _ID ends at
            // 10 and the result is "00011". With _Default 1000 and a maximum of 5, 6 < 1000 gives
            // "1000". When nothing parses, _ID is 1000 and the result is "1001".
            if (_ID + 1 < _Default) return _Default.ToString().PadLeft(_PaddingCount, _PaddingCharacter);
            else return (_ID + 1).ToString().PadLeft(_PaddingCount, _PaddingCharacter);
        }

        /// <summary>
        /// Takes the first of the activity's contacts in full-name order, or null when the activity
        /// has none.
        /// </summary>
        public Act.Framework.Contacts.Contact GetContact(Act.Framework.Activities.Activity _Activity)
        {
            Act.Framework.Contacts.ContactList contacts = actfwk.Activities.ActivityContactsAsContactList(_Activity, SortBy_ContactName);
            if (contacts != null && contacts.Count > 0) return contacts[0];
            else return null;
        }

        /// <summary>
        /// A contact without a company link returns null without a query. Any exception from
        /// reading the first linked company, such as an empty result, also gives null.
        /// </summary>
        public Act.Framework.Companies.Company GetLinkedCompany(Act.Framework.Contacts.Contact c)
        {
            if (c.CompanyID != Guid.Empty)
            {
                try { return (c.GetLinkedCompany())[0]; }
                catch { }
            }
            return null;
        }

        /// <summary>
        /// Runs a single-criterion lookup, so the criterion carries End directly. PartialMatch is
        /// the default operator, and sortCriterias is passed through even when null.
        /// </summary>
        public Act.Framework.Contacts.ContactList GetContacts(Act.Framework.Contacts.ContactFieldDescriptor searchField, object searchValue, Act.Framework.Lookups.OperatorEnum searchOperation = Act.Framework.Lookups.OperatorEnum.PartialMatch, SortCriteria[] sortCriterias = null, bool includeUsers = true)
        {
            return actfwk.Lookups.LookupContactsReplace(new Act.Framework.Lookups.Criteria[] {
                    new Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.End, 0, 0, GetCriteriaColumn(searchField), searchOperation, searchValue) }
                , true, includeUsers)
                .GetContacts(sortCriterias);
        }

        /// <summary>
        /// Builds an OR chain with one criterion per value on the same column.
        /// </summary>
        public Act.Framework.Contacts.ContactList GetContacts(Act.Framework.Contacts.ContactFieldDescriptor searchField, object[] searchValues, Act.Framework.Lookups.OperatorEnum searchOperation = Act.Framework.Lookups.OperatorEnum.PartialMatch, SortCriteria[] sortCriterias = null, bool includeUsers = true)
        {
            var criterion = new List<Act.Framework.Lookups.Criteria>();
            Act.Framework.Lookups.CriteriaColumn tempCriteriaColumn = GetCriteriaColumn(searchField);

            foreach (object searchValue in searchValues)
            {
                criterion.Add(new Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.Or, 0, 0, tempCriteriaColumn, searchOperation, searchValue));
            }

            if (criterion.Count > 0)
            {
                // Only the last criterion is switched to End to close the chain. Example: values
                // {"a", "b", "c"} produce Or, Or, End. An empty searchValues array skips the query
                // and returns null.
                criterion[criterion.Count - 1].LogicalOperator = Act.Framework.Lookups.LogicalOperator.End;
                return actfwk.Lookups.LookupContactsReplace(criterion.ToArray(), true, includeUsers)
                                        .GetContacts(sortCriterias);
            }
            return null;
        }

        /// <summary>
        /// The as-string test also yields null for any non-string value, so only non-blank strings
        /// reach the lookup. The first match in sort order is returned, or null when there is none.
        /// </summary>
        public Act.Framework.Contacts.Contact GetContact(Act.Framework.Contacts.ContactFieldDescriptor searchField, object searchValue, Act.Framework.Lookups.OperatorEnum searchOperation = Act.Framework.Lookups.OperatorEnum.PartialMatch, SortCriteria[] sortCriterias = null, bool includeUsers = true)
        {
            if (searchValue == null || String.IsNullOrWhiteSpace(searchValue as string)) return null;
            else
            {
                Act.Framework.Contacts.ContactList contacts = GetContacts(searchField, searchValue, searchOperation, sortCriterias, true);
                if (contacts != null && contacts.Count > 0) return contacts[0];
            }

            return null;
        }

        /// <summary>
        /// Fetches by a one-element ID array and returns the single hit, or null when the ID is not
        /// found.
        /// </summary>
        public Act.Framework.Contacts.Contact GetContactBy_Id(Guid contactId)
        {
            Act.Framework.Contacts.ContactList contacts = actfwk.Contacts.GetContactsByID(null, new Guid[] { contactId });
            if (contacts != null && contacts.Count > 0) return contacts[0];

            return null;
        }
        /// <summary>
        /// new Guid throws FormatException when the string is not a valid GUID, before any query is
        /// made.
        /// </summary>
        public Act.Framework.Contacts.Contact GetContactBy_Id(string idStr) => GetContactBy_Id(new Guid(idStr));
        /// <summary>
        /// Resolves the name with throwException true, so an unknown field name throws instead of
        /// falling into the null-descriptor branch of the overload below.
        /// </summary>
        public Act.Framework.Contacts.ContactList lookupContacts(string fieldName, object fieldValue, Act.Framework.Lookups.OperatorEnum operater = Act.Framework.Lookups.OperatorEnum.PartialMatch
                                                                , string sortByFieldName = null)
            => lookupContacts(GetContactFieldDescriptor(fieldName, true), fieldValue, operater, sortByFieldName);

        /// <summary>
        /// Returns null only for a null descriptor. Results are sorted ascending by sortByFieldName
        /// when one is given, and otherwise by full name.
        /// </summary>
        public Act.Framework.Contacts.ContactList lookupContacts(Act.Framework.Contacts.ContactFieldDescriptor fd, object fieldValue, Act.Framework.Lookups.OperatorEnum operater = Act.Framework.Lookups.OperatorEnum.PartialMatch
                                                                , string sortByFieldName = null)
        {
            if (fd != null)
            {
                Act.Framework.Lookups.Criteria[] criteria = new[] {
                        new Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.End, 0, 0, actfwk.Lookups.GetCriteriaColumn(fd), operater, fieldValue) };

                SortCriteria[] sortBy = sortByFieldName != null ? new SortCriteria[] { new SortCriteria(getFieldDescriptor(sortByFieldName), System.ComponentModel.ListSortDirection.Ascending) } : SortBy_ContactName;

                return actfwk.Lookups.LookupContactsReplace(criteria, true, true).GetContacts(sortBy);
            }
            return null;
        }

        public Act.Framework.Contacts.ContactList lookupContacts_DateRange(string fieldName, DateTime? fromDate, DateTime? toDate, string sortByFieldName = null)
            => lookupContacts_DateRange(GetContactFieldDescriptor(fieldName, true), fromDate, toDate, sortByFieldName);
        /// <summary>
        /// The shape of the criteria depends on which bounds are present: from only, to only, both,
        /// or both equal.
        /// </summary>
        public Act.Framework.Contacts.ContactList lookupContacts_DateRange(Act.Framework.Contacts.ContactFieldDescriptor fd, DateTime? fromDate, DateTime? toDate, string sortByFieldName = null)
        {
            if (fd != null)
            {
                Act.Framework.Lookups.CriteriaColumn cc = actfwk.Lookups.GetCriteriaColumn(fd);
                Act.Framework.Lookups.Criteria[] criteria = null;

                // A single criterion ends with End. Dates are
                // passed as text in day/month/year with a 12-hour clock and AM/PM, e.g. 5 March
                // 2024 14:30 becomes "05/03/2024 02:30PM".
                if (fromDate.HasValue && !toDate.HasValue) criteria = new[] { new Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.End, 0, 0, cc, Act.Framework.Lookups.OperatorEnum.GreaterThanEquals, fromDate.Value.ToString("dd/MM/yyyy hh:mmtt")) };
                else if (!fromDate.HasValue && toDate.HasValue) criteria = new[] { new Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.End, 0, 0, cc, Act.Framework.Lookups.OperatorEnum.LessThanEquals, toDate.Value.ToString("dd/MM/yyyy hh:mmtt")) };
                else if (fromDate.HasValue && toDate.HasValue)
                {
                    // When both dates are the same date and time, a single partial match on the
                    // from-date string is used in place of the two-bound range.
                    if (fromDate.Value == toDate.Value) criteria = new[] { new Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.End, 0, 0, cc, Act.Framework.Lookups.OperatorEnum.PartialMatch, fromDate.Value.ToString("dd/MM/yyyy hh:mmtt")) };
                    else criteria = new[] { new Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.And, 0, 0, cc, Act.Framework.Lookups.OperatorEnum.GreaterThanEquals, fromDate.Value.ToString("dd/MM/yyyy hh:mmtt"))
                                                    , new Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.End, 0, 0, cc, Act.Framework.Lookups.OperatorEnum.LessThanEquals, toDate.Value.ToString("dd/MM/yyyy hh:mmtt")) };
                }

                // When neither date is given, criteria stays null and the method returns null
                // without querying.
                if (criteria != null)
                {
                    SortCriteria[] sortBy = sortByFieldName != null ? new SortCriteria[] { new SortCriteria(getFieldDescriptor(sortByFieldName), System.ComponentModel.ListSortDirection.Ascending) } : SortBy_ContactName;

                    return actfwk.Lookups.LookupContactsReplace(criteria, true, true).GetContacts(sortBy);
                }
            }
            return null;
        }

        /// <summary>
        /// Requires both a partial match on company name and a partial match on contact name,
        /// combined with And and closed by End.
        /// </summary>
        public Act.Framework.Contacts.ContactList lookupContactsBy_CompanyContact(string companyName, string contactName, string sortByFieldName = null)
        {
            Act.Framework.Contacts.ContactFieldDescriptor cfdContact = fdContactName;
            Act.Framework.Contacts.ContactFieldDescriptor cfdComp = fdCompanyName;

            if (cfdContact != null && cfdComp != null)
            {
                var criteria = new Act.Framework.Lookups.Criteria[]{
                        new Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.And, 0, 0, actfwk.Lookups.GetCriteriaColumn(cfdComp), Act.Framework.Lookups.OperatorEnum.PartialMatch, companyName)
                        , new Act.Framework.Lookups.Criteria(Act.Framework.Lookups.LogicalOperator.End, 0, 0, actfwk.Lookups.GetCriteriaColumn(cfdContact), Act.Framework.Lookups.OperatorEnum.PartialMatch, contactName) };

                SortCriteria[] sortBy = sortByFieldName != null ? new SortCriteria[] { new SortCriteria(getFieldDescriptor(sortByFieldName), System.ComponentModel.ListSortDirection.Ascending) } : SortBy_ContactName;

                Act.Framework.Contacts.ContactList contacts = actfwk.Lookups.LookupContactsReplace(criteria, true, true).GetContacts(sortBy);
                int i = contacts.Count;

                return contacts;
            }

            return null;
        }

        /// <summary>
        /// From-date only, so this becomes a single GreaterThanEquals criterion, sorted ascending
        /// by the same create-date field.
        /// </summary>
        public Act.Framework.Contacts.ContactList lookupContacts_CreatedAfter(DateTime createDate) => lookupContacts_DateRange("CREATE DATE", createDate, null, "CREATE DATE");
        /// <summary>
        /// Same pattern as the line above, using the edit-date field for both the filter and the
        /// sort.
        /// </summary>
        public Act.Framework.Contacts.ContactList lookupContacts_EditedAfter(DateTime editDate) => lookupContacts_DateRange("Edit Date", editDate, null, "Edit Date");

        /// <summary>
        /// Each get builds a new array, so callers receive their own copy of the sort definition.
        /// </summary>
        public SortCriteria[] SortBy_ContactName
        {
            get { return new SortCriteria[] { new SortCriteria(actfwk.Contacts.GetContactFieldDescriptor("TBL_CONTACT.FULLNAME"), System.ComponentModel.ListSortDirection.Ascending) }; }
        }

        /// <summary>
        /// Sorts by first name, then by last name for ties.
        /// </summary>
        public SortCriteria[] SortBy_FirstNameSurname
        {
            get
            {
                return new SortCriteria[] {
                    new SortCriteria(actfwk.Contacts.GetContactFieldDescriptor("TBL_CONTACT.FIRSTNAME"), System.ComponentModel.ListSortDirection.Ascending),
                    new SortCriteria(actfwk.Contacts.GetContactFieldDescriptor("TBL_CONTACT.LASTNAME"), System.ComponentModel.ListSortDirection.Ascending) };
            }
        }

        public SortCriteria[] SortBy_FirstName
        {
            get
            {
                return new SortCriteria[] {
                    new SortCriteria(actfwk.Contacts.GetContactFieldDescriptor("TBL_CONTACT.FIRSTNAME"), System.ComponentModel.ListSortDirection.Ascending) };
            }
        }

        public SortCriteria[] SortBy_Company
        {
            get { return new SortCriteria[] { new SortCriteria(actfwk.Contacts.GetContactFieldDescriptor("TBL_CONTACT.COMPANYNAME"), System.ComponentModel.ListSortDirection.Ascending) }; }
        }

        //Defining common sort fields (these DateRange criteria columns where not working previously like the GetcontactField)
        public SortCriteria[] SortBy_CreateDate
        {
            // Resolves the field through getFieldDescriptor with the display-style name, unlike
            // the sort properties above, which use actfwk with table-qualified names.
            get { return new SortCriteria[] { new SortCriteria(getFieldDescriptor("Create Date"), System.ComponentModel.ListSortDirection.Ascending) }; }
        }
        public SortCriteria[] SortBy_EditDate
        {
            get { return new SortCriteria[] { new SortCriteria(getFieldDescriptor("Edit Date"), System.ComponentModel.ListSortDirection.Ascending) }; }
        }
        public SortCriteria[] SortBy_EditDate_Descending
        {
            get { return new SortCriteria[] { new SortCriteria(getFieldDescriptor("Edit Date"), System.ComponentModel.ListSortDirection.Descending) }; }
        }

        /// <summary>
        /// Creates a new contact and copies every writable field from _Source. It carries over the
        /// company link and, for limited-access sources, the current user's accessors. Nothing is
        /// saved until Update is called.
        /// </summary>
        public Act.Framework.Contacts.Contact duplicateContact(Act.Framework.Contacts.Contact _Source)
        {
            Act.Framework.Contacts.Contact _Contact = actfwk.Contacts.CreateContact();
            Act.Framework.Contacts.ContactFieldDescriptor[] cfds = actfwk.Contacts.GetContactFieldDescriptors();

            foreach (Act.Framework.Contacts.ContactFieldDescriptor cfd in cfds)
            {
                //Lets try not to muddle up contacts and companies
                if (cfd.IsReadOnly == false)
                {
                    // Full name is set through the FullName property rather than through the
                    // descriptor's SetValue.
                    if (cfd.Name == "TBL_CONTACT.FULLNAME")
                    {
                        _Contact.FullName = _Source.FullName;
                    }
                    else
                    {
                        //For enhanced phones
                        if (cfd.ACTFieldType == Act.Framework.Database.FieldDataType.Phone)
                        {
                            //set the values in Any UI controls if there are any (Careful - these settings affect the currently selected contact which is binded to controls)
                            Act.Framework.Phones.PhoneNumberFieldDescriptor pfd = actfwk.PhoneManager.GetPhoneNumberFieldDescriptor(cfd.Name);
                            // A phone field is copied through its phone descriptor first, and is
                            // then also copied by the general SetValue below.
                            pfd.SetValue(_Contact, pfd.GetValue(_Source));
                        }

                        cfd.SetValue(_Contact, cfd.GetValue(_Source));
                    }

                }
            }

            // set the company (don't need to add to collection because .net contacts collection, holds the company id too, not just the object)
            if (_Source.CompanyID != Guid.Empty)
            {
                // Links the copy to the same company as the source, but only when the source has a
                // non-empty CompanyID.
                _Contact.SetCompanyLink(actfwk.Contacts.GetLinkedCompany(_Source));
            }

            // For a limited-access source, the current user's accessors are read first, access is
            // opened to Everyone and saved, and then the accessors are applied. The final Update
            // saves the copied fields in every case.
            if (_Source.IsLimitedAccess())
            {
                // Accessors are read for the current user's ID before the access type is changed.
                Act.Framework.MutableEntities.Accessor[] accessors = actfwk.Contacts.GetAccessors(new Guid[] { actfwk.CurrentUser.ID });
                _Contact.AccessType = Act.Framework.MutableEntities.AccessType.Everyone;
                // The copy is saved once before SetAccessors is applied to it.
                _Contact.Update();
                actfwk.Contacts.SetAccessors(_Contact, accessors);
            }
            // This save runs for every copy; for limited-access sources it is the second save.
            _Contact.Update();
            return _Contact;
        }

        /// <summary>
        /// True when the contact is one of the contacts returned by GetContactsUsers(null), tested
        /// with the list's Contains.
        /// </summary>
        public bool IsUserMyRecord(Act.Framework.Contacts.Contact CONTACT)
        {
            return ac.actfwk.Contacts.GetContactsUsers(null).Contains(CONTACT);
        }

        /// <summary>
        /// Collects the IDs of every contact except removeContactId and loads a fresh list from
        /// them. When nothing remains, for example when a one-contact list loses its only member,
        /// it returns null.
        /// </summary>
        public Act.Framework.Contacts.ContactList RemoveFromList(Act.Framework.Contacts.ContactList list, Guid removeContactId)
        {
            List<Guid> guidList = new List<Guid>();
            foreach (Act.Framework.Contacts.Contact c in list)
            {
                if (c.ID != removeContactId) guidList.Add(c.ID);
            }
            if (guidList.Count > 0) return actfwk.Contacts.GetContactsByID(null, guidList.ToArray());
            else return null;
        }

        /// <summary>
        /// Merges addContactId into the IDs from list, skipping it if already present, and loads a
        /// fresh list. A null or empty list yields a list holding just the added contact.
        /// </summary>
        public Act.Framework.Contacts.ContactList AddToList(Act.Framework.Contacts.ContactList list, Guid addContactId)
        {
            List<Guid> guidList = new List<Guid>();
            if (list != null && list.Count > 0)
            {
                foreach (Act.Framework.Contacts.Contact c in list)
                {
                    guidList.Add(c.ID);
                }
            }


            // The Contains check keeps the ID set free of duplicates, so adding an existing member
            // returns the same set of contacts.
            if (!guidList.Contains(addContactId)) guidList.Add(addContactId);
            if (guidList.Count > 0) return actfwk.Contacts.GetContactsByID(null, guidList.ToArray());
            else return null;
        }
    }
}
