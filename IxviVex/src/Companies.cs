/*
 * Queries, creates and reshapes company records through the base class's helpers. Companies can be
 * looked up by ID, by a linked contact, by a field value, by a set of values or by a date range.
 * Lookup results are sorted ascending by company name unless a sort field name is passed, in which
 * case that field is sorted ascending. Several methods return null rather than an empty list when
 * nothing matches or the input is empty, so callers must check for null. List edits build a new
 * list by fetching the remaining IDs again.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Act.Framework;
using Act.Framework.Lookups;
using Act.Framework.Companies;
using Act.Shared.Collections;

using System.ComponentModel;

namespace IxviVex {
    public class Companies : MutableEntities {
        public static string MenuURN = "act-ui://com.act/application/menu/companies/";

        public Companies(ActLibrary actLibrary) : base(actLibrary, RecordType.Company) { }

        /// <summary>
        /// Casts the base class's descriptor to the company type. A descriptor of another type
        /// throws InvalidCastException here, while null passes through as null.
        /// </summary>
        public Act.Framework.Companies.CompanyFieldDescriptor getCompanyFieldDescriptor(string fieldName) => (CompanyFieldDescriptor)getFieldDescriptor(fieldName);

        /// <summary>
        /// The descriptor is looked up again on every access. SortBy_CompanyName and the name
        /// lookup depend on it.
        /// </summary>
        public Act.Framework.Companies.CompanyFieldDescriptor fdCompanyName {
            get { return (CompanyFieldDescriptor)getFieldDescriptor("TBL_COMPANY.NAME"); }
        }

        /// <summary>
        /// Sorts descending on fieldName and takes the largest value that parses as an integer, as a
        /// text field sorts "9" above "10". The result is that value plus one, left-padded. For example, 41 with padding 5 and '0'
        /// gives "00042".
        /// </summary>
        public string nextID(string fieldName, Int32 defaultValue, int paddingCount, Char paddingCharacter) {
            // Every returned company is read. A record whose value fails to read is skipped by the
            // empty catch.
            CompanyList companies = actfwk.Companies.GetCompanies(
                new SortCriteria[] { new SortCriteria(ac.Companies.getCompanyFieldDescriptor(fieldName), ListSortDirection.Descending) }
            );

            // counter starts at defaultValue, but found stays false, so the first parsed value
            // replaces it even when it is smaller. With defaultValue 100 and only "7" stored, the
            // result is "8" before padding. With no numeric values at all, the result is
            // defaultValue + 1.
            Int32 counter = defaultValue;
            bool found = false;
            if ((companies != null) && (companies.Count > 0)) {
                foreach (Company comp in companies) {
                    try {
                        string s = ac.Companies.getField_String(comp, fieldName, null, "");
                        Int32 parsed;
                        if (Int32.TryParse(s, out parsed) && (!found || parsed > counter)) {
                            counter = parsed;
                            found = true;
                        }
                    }
                    catch { }
                }
            }

            Int32 nextCount = (counter + 1);
            // PadLeft never trims, so a number longer than paddingCount is returned whole;
            // paddingCount 3 with 1234 gives "1234".
            return nextCount.ToString().PadLeft(paddingCount, paddingCharacter);
        }

        /// <summary>
        /// The string overload parses the ID before the try, so a malformed string throws
        /// FormatException instead of returning null.
        /// </summary>
        public Company getCompanyBy_Id(string idStr) { return getCompanyBy_Id(new Guid(idStr)); }
        public Company getCompanyBy_Id(Guid id) {
            try {
                // Any exception from the fetch or from reading the first entry is caught, and the
                // method returns null.
                var companies = actfwk.Companies.GetCompaniesByID(null, new Guid[] { id });
                return (Company)companies[0];
            }
            catch { }
            return null;
        }

        public Company getCompany(Act.Framework.Contacts.Contact actContact) {
            // A contact with no company link yields null without running a query.
            if ((actContact == null) || (actContact.CompanyID == Guid.Empty)) return null;
            return getCompanyBy_Id(actContact.CompanyID);
        }

        public Company getCompany(string companyName) {
            var fd = (CompanyFieldDescriptor)getCompanyFieldDescriptor("Company");
            // Matches exactly on the company name field and takes the first hit of a result
            // fetched with no sort order. When names are duplicated, this code does not fix which
            // company comes back.
            var companies = actfwk.Lookups.LookupCompaniesReplace(companyName, OperatorEnum.Equal, fdCompanyName).GetCompanies(null);
            if ((companies != null) && (companies.Count > 0))
                return companies[0];
            return null;
        }

        public Company getCompany(CompanyFieldDescriptor fd, string fieldValue) {
            var companies = actfwk.Lookups.LookupCompaniesReplace(fieldValue, OperatorEnum.Equal, fd).GetCompanies(null);
            if ((companies != null) && (companies.Count > 0))
                return companies[0];
            return null;
        }

        public Company getLinkedCompany(Act.Framework.Contacts.Contact c) {
            Company comp = null;
            if (c.CompanyID != Guid.Empty) {
                CompanyList companies = actfwk.Companies.GetCompaniesByID(
                    SortBy_CompanyName,
                    new Guid[] { c.CompanyID }
                );

                // Returns the first of the name-sorted results. It returns the null held in comp
                // when there is no link or no match.
                if ((companies != null) && (companies.Count > 0))
                    return companies[0];
            }

            return comp;
        }

        public Act.Framework.Contacts.ContactList getLinkedContacts(CompanyList companies) {
            if ((companies == null) || (companies.Count == 0)) return null;

            // Contact IDs are gathered across all companies and kept unique, so a contact that
            // appears under two companies appears once in the result.
            List<Guid> list = new List<Guid>();
            foreach (Company company in companies) {
                Act.Framework.Contacts.ContactList contacts = company.GetContacts(null);
                if ((contacts != null) && (contacts.Count > 0)) {
                    foreach (Act.Framework.Contacts.Contact contact in contacts) {
                        if (!list.Contains(contact.ID))
                            list.Add(contact.ID);
                    }
                }
            }

            // null also comes back when the companies exist but none of them has contacts.
            if (list.Count > 0)
                return actfwk.Contacts.GetContactsByID(null, list.ToArray());

            return null;
        }

        public CompanyList lookupCompanies(string fieldName, object fieldValue, OperatorEnum operater = OperatorEnum.Equal, string sortByFieldName = null) => lookupCompanies(getCompanyFieldDescriptor(fieldName), fieldValue, operater, sortByFieldName);

        public CompanyList lookupCompanies(CompanyFieldDescriptor fd, object fieldValue, OperatorEnum operater = OperatorEnum.Equal, string sortByFieldName = null) {
            // With no sort field name, results are ordered ascending by company name. A named sort
            // field is always sorted ascending too.
            var sortOrder = (sortByFieldName != null) ? new SortCriteria[] { new SortCriteria(getFieldDescriptor(sortByFieldName), ListSortDirection.Ascending) } : SortBy_CompanyName;
            var companies = actfwk.Lookups.LookupCompaniesReplace(fieldValue, operater, fd).GetCompanies(sortOrder);
            return companies;
        }

        public CompanyList getCompanies(string fieldName, string[] fieldValues, OperatorEnum operater = OperatorEnum.Equal, string sortByFieldName = null) {
            return getCompanies(getCompanyFieldDescriptor(fieldName), fieldValues, operater, sortByFieldName);
        }

        public CompanyList getCompanies(CompanyFieldDescriptor fd, string[] fieldValues, OperatorEnum operater = OperatorEnum.Equal, string sortByFieldName = null) {
            if (fd != null) {
                CriteriaColumn criteriaColumn = actfwk.Lookups.GetCriteriaColumn(fd);
                if (criteriaColumn != null) {
                    var criterias = new List<Criteria>();
                    foreach (string value in fieldValues) {
                        // Each value becomes one criterion joined to the next with Or, so
                        // ["A","B"] means field = A Or field = B.
                        Criteria criteria = new Criteria(LogicalOperator.Or, 0, 0, criteriaColumn, operater, value);
                        criterias.Add(criteria);
                    }

                    // An empty fieldValues array leaves no criteria, and the method returns null.
                    if (criterias.Count > 0) {
                        var sortOrder = (sortByFieldName != null) ? new SortCriteria[] { new SortCriteria(getFieldDescriptor(sortByFieldName), ListSortDirection.Ascending) } : SortBy_CompanyName;
                        // The last criterion has nothing after it, so its operator is reset to Nop
                        // to end the chain. For ["A","B"] that gives A Or, B Nop.
                        criterias[criterias.Count - 1].LogicalOperator = LogicalOperator.Nop;
                        var companies = actfwk.Lookups.LookupCompaniesReplace(criterias.ToArray()).GetCompanies(sortOrder);
                        return companies;
                    }
                }
            }
            // null is also returned when fd is null or no criteria column is found for it.
            return null;
        }

        public CompanyList lookupCompanies_DateRange(string fieldName, DateTime? fromDate, DateTime? toDate, string sortByFieldName = null) => lookupCompanies_DateRange(getCompanyFieldDescriptor(fieldName), fromDate, toDate, sortByFieldName);

        /// <summary>
        /// With only fromDate the test is &gt;= fromDate, and with only toDate it is &lt;= toDate.
        /// With both, the bounds form an inclusive range joined by And. With neither, no criteria
        /// are built and the method returns null.
        /// </summary>
        public CompanyList lookupCompanies_DateRange(CompanyFieldDescriptor fd, DateTime? fromDate, DateTime? toDate, string sortByFieldName = null) {
            if (fd != null) {
                CriteriaColumn criteriaColumn = actfwk.Lookups.GetCriteriaColumn(fd);
                Criteria[] criteria = null;

                // Dates are written day/month/year with a 12-hour clock and an AM/PM marker, so
                // 14:30 becomes "02:30PM". The / and : separators and the marker follow the
                // current culture.
                if ((fromDate != null) && (toDate == null)) 
                    criteria = new Criteria[] { new Criteria(LogicalOperator.Nop, 0, 0, criteriaColumn, OperatorEnum.GreaterThanOrEqual, fromDate.Value.ToString("dd/MM/yyyy hh:mmtt")) };
                
                else if ((fromDate == null) && (toDate != null))
                    criteria = new Criteria[] { new Criteria(LogicalOperator.Nop, 0, 0, criteriaColumn, OperatorEnum.LessThanOrEqual, toDate.Value.ToString("dd/MM/yyyy hh:mmtt")) };
                
                else if ((fromDate != null) && (toDate != null)) {
                    // When both bounds are the same moment, a single Equal test on
                    // fromDate is used instead of a range.
                    if (fromDate.Value == toDate.Value)
                        criteria = new Criteria[] { new Criteria(LogicalOperator.Nop, 0, 0, criteriaColumn, OperatorEnum.Equal, fromDate.Value.ToString("dd/MM/yyyy hh:mmtt")) };
                    else
                        criteria = new Criteria[] {
                            new Criteria(LogicalOperator.And, 0, 0, criteriaColumn, OperatorEnum.GreaterThanOrEqual, fromDate.Value.ToString("dd/MM/yyyy hh:mmtt")),
                            new Criteria(LogicalOperator.Nop, 0, 0, criteriaColumn, OperatorEnum.LessThanOrEqual, toDate.Value.ToString("dd/MM/yyyy hh:mmtt"))
                    };
                }

                if (criteria != null) {
                    var sortOrder = (sortByFieldName != null) ? new SortCriteria[] { new SortCriteria(getFieldDescriptor(sortByFieldName), ListSortDirection.Ascending) } : SortBy_CompanyName;
                    var companies = actfwk.Lookups.LookupCompaniesReplace(criteria).GetCompanies(sortOrder);
                    return companies;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns companies edited at or after editDate, oldest edit first, because the sort field
        /// is also "Edit Date" in ascending order.
        /// </summary>
        public Act.Framework.Companies.CompanyList getCompanies_EditedAfter(DateTime editDate) => lookupCompanies_DateRange("Edit Date", editDate, null, "Edit Date");

        public Company new_Company(string _CompanyName) {
            // Update is called once, after the name is set. Other fields keep whatever
            // CreateCompany gave them.
            var comp = actfwk.Companies.CreateCompany();
            comp.Name = _CompanyName;
            comp.Update();
            return comp;
        }

        /// <summary>
        /// A new array is built on every access, so a caller may change the one it gets without
        /// affecting later sorts.
        /// </summary>
        public SortCriteria[] SortBy_CompanyName {
            get {
                var fd = (CompanyFieldDescriptor)fdCompanyName;
                var sortOrder = new SortCriteria[] { new SortCriteria(fd, ListSortDirection.Ascending) };
                return sortOrder;
            }
        }

        public SortCriteria[] SortBy_CreateDate {
            get {
                var sortOrder = new SortCriteria[] { new SortCriteria(getFieldDescriptor("Create Date"), ListSortDirection.Ascending) };
                return sortOrder;
            }
        }

        /// <summary>
        /// Builds a new list of every entry except those with removeCompanyId, fetched again by ID
        /// with no sort order. Removing the only entry returns null rather than an empty list.
        /// </summary>
        public CompanyList RemoveFromList(CompanyList list, Guid removeCompanyId) {
            List<Guid> guidlist = new List<Guid>();
            foreach (Company item in list) {
                if (item.ID != removeCompanyId)
                    guidlist.Add(item.ID);
            }

            if (guidlist.Count > 0)
                return actfwk.Companies.GetCompaniesByID(null, guidlist.ToArray());
            else
                return null;
        }

        /// <summary>
        /// A null or empty list starts from nothing, and the new ID is added only if absent. Adding
        /// an ID that is already present just fetches the same companies again.
        /// </summary>
        public CompanyList AddToList(CompanyList list, Guid addCompanyId) {
            List<Guid> guidlist = new List<Guid>();
            if ((list != null) && (list.Count > 0)) {
                foreach (Company item in list) {
                    guidlist.Add(item.ID);
                }
            }

            if (!guidlist.Contains(addCompanyId))
                guidlist.Add(addCompanyId);

            if (guidlist.Count > 0)
                return actfwk.Companies.GetCompaniesByID(null, guidlist.ToArray());
            else
                return null;
        }
    }
}
