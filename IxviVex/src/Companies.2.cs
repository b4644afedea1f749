using System;
using System.Collections.Generic;
using System.Windows;
using System.ComponentModel;
using Act.Shared.Collections;
using Act.Framework;
using Act.Framework.Lookups;
using Act.Framework.Companies;
using Act.Framework.Contacts;
using Act.Framework.MutableEntities;

namespace IxviVex
{
	public class Companies : MutableEntities
	{
		#region setup code -----

		//CONSTRUCTOR
		public Companies(ActLibrary actLibrary) : base(actLibrary, RecordType.Companies) { }

		// METHOD(S) ----------
        public CompanyFieldDescriptor getCompanyFieldDescriptor( String fieldName ) {
            // The cast throws if the descriptor found for fieldName is not a
            // CompanyFieldDescriptor.
            return (CompanyFieldDescriptor)getFieldDescriptor( fieldName );
        }
		
		// PROPERTIES ---------
		// Properties for FieldDescriptors
		public CompanyFieldDescriptor fdCompanyName { get { return (CompanyFieldDescriptor)getFieldDescriptor( CompanyFieldNames.CompanyName ); } }

		// Properties for sorting 
		public SortCriteria[] SortBy_CompanyName 
        { 
            get { 
                CompanyFieldDescriptor fd = fdCompanyName;
                return new SortCriteria[]{ new SortCriteria( fd, System.ComponentModel.ListSortDirection.Ascending ) };
            }
        }
		public SortCriteria[] SortBy_CreateDate 
        { 
            get { 
                // Sorts by the shared create-date field instead of a company-specific descriptor,
                // so the descriptor is typed as PropertyDescriptor.
                PropertyDescriptor fd = getFieldDescriptor( MutableEntityFields.CreateDate );
                return new SortCriteria[]{ new SortCriteria( fd, System.ComponentModel.ListSortDirection.Ascending ) };
            }
        }

        public static String MenuURN = "#!/companies";

		#endregion -----------

        #region AnnoyingImplementations -----

        // NOTE: This code is put in here for this class as it provides a single global method of
        // examining each incoming company and the next required ID that there is for them. It makes
        // sure that there is only ever one place this is done:
        public string nextID ( string fieldName , int defaultValue, int paddingCount, char paddingCharacter )
        {
            CompanyList companies = null;
            int value;
            bool found = false;
            // Get a sorted list of all the companies...
            companies = actfwk.Companies.GetCompanies ( new SortCriteria[] { new SortCriteria ( ac.Companies.getCompanyFieldDescriptor ( fieldName ) , System.ComponentModel.ListSortDirection.Descending ) } );
            // If we found some looking for the highest used value of the field in question...
            value = defaultValue;
            if ( companies != null && companies.Count > 0 )
            {
                // The list is sorted descending on the field, but the sort is on the field's
                // stored value rather than its number, so for text fields "9" sorts above "10".
                // Every entry whose value parses as an integer is therefore compared and the
                // largest is taken as the highest. Entries that do not parse, or that throw while
                // being read, are skipped.
                foreach ( Company c in companies )
                {
                    try
                    {
                        string s = ac.Companies.getField_String ( c , fieldName );
                        int parsed;
                        bool worked = int.TryParse ( s , out parsed );
                        if ( worked == true && ( found == false || parsed > value ) )
                        {
                            value = parsed;
                            found = true;
                        }
                    }
                    catch { }
                }
            }
            // Next one is one more...
            value++;
            // Return it as a string with something applied to pad it out...
            return ( (value.ToString ()).PadLeft ( paddingCount , paddingCharacter ) );
        }

        #endregion

        #region Reimplement Functions for Companies ----

        public Company getCompanyBy_Id ( String idStr )
        {
            // A string that is not a valid Guid throws here, outside the try block of the Guid
            // overload, so it reaches the caller.
            return getCompanyBy_Id ( new Guid ( idStr ) );
        }
        public Company getCompanyBy_Id ( Guid id )
        {
            // Any failure, including a lookup that finds no company and so fails on the index, is
            // turned into a null return.
            try
            {
                CompanyList clst = actfwk.Companies.GetCompaniesByID ( null, new Guid[] { id } );
                return clst[0];
            }
            catch
            {
                return null;
            }
        }

		/// <summary>
		/// Then Companies Contact belongs to.
		/// </summary>
		/// <param name="actContact"></param>
		/// <returns></returns>
		public Company getCompany(Contact actContact)
		{
            Company actCompany;

			// A null contact or one with an empty CompanyID gives null without any lookup.
			if (actContact != null && actContact.CompanyID != System.Guid.Empty)
			{
				actCompany = getCompanyBy_Id(actContact.CompanyID);
            }
			else {
				actCompany = null;
            }
			return actCompany;
		}

        public Company getCompany ( String companyName )
        {
            CompanyList companies = null;
            Company fdCompany = null;

            {
                // Only the first match is returned, so when several companies share the name the
                // one picked depends on the lookup's order, which is not sorted.
                companies = actfwk.Lookups.LookupCompaniesReplace ( companyName , OperatorEnum.EqualTo , fdCompanyName ).GetCompanies ( null );
            }
            if ( companies != null && companies.Count > 0 )
            {
                fdCompany = companies[0];
            }
            return fdCompany;
        }

        public Company getCompany ( CompanyFieldDescriptor fd , String fieldValue )
        {
            CompanyList companies = null;
            Company fdCompany = null;

            // Like the name lookup, returns only the first company whose field equals fieldValue,
            // or null when none match.
            companies = actfwk.Lookups.LookupCompaniesReplace ( fieldValue , OperatorEnum.EqualTo , fd ).GetCompanies ( null );
            if ( companies != null && companies.Count > 0 )
            {
                fdCompany = companies[0];
            }
            return fdCompany;
        }

		/// <summary>
		/// Find the organisation a contact works for!
		/// </summary>
		/// <param name="c"></param>
		/// <returns></returns>
		public Company getLinkedCompany( Contact c)
		{
			Company actCompany;
			// Always get rid of old results
			actCompany = null;
			
			// Unlike getCompany(Contact), a null contact throws here.
			if (c.CompanyID != Guid.Empty)
			{
				CompanyList companies = this.actfwk.Companies.GetCompaniesByID( this.SortBy_CompanyName, new Guid[] { c.CompanyID } );
				if (companies != null && companies.Count > 0)
				{
					// always only linked to a single company
                    actCompany = companies[ 0 ];
				}
			}
			return actCompany;
		}

		/// <summary>
		/// Return a ContactList of all the contacts.
		/// that are linked to the companyies contained in the CompanyList.
		/// 
		/// Please dispose of both CompanyList and ContactList after use.
		/// </summary>
		/// <param name="companies"></param>
		/// <returns></returns>
		public ContactList getLinkedContacts(CompanyList companies)
		{
			List<Guid> ids;			// Unique Contacts
			ContactList contacts;		// Linked Contacts
			// Always get rid of old results
			contacts = null;
			
			if (companies != null && companies.Count > 0)
			{
				// Ids are gathered first so each contact linked to more than one of the companies
				// is fetched only once. The Contains check walks the list, so cost grows with the
				// square of the contact count.
				ids = new List<Guid>();
                // Builda  list of contactID values that are linked to all the companies...
                foreach ( Company c in companies ) {
                    ContactList cs = c.GetContacts ( null );
                    if ( cs != null && cs.Count > 0 ) {
                        foreach ( Contact ctc in cs ) {
                            if ( ids.Contains ( ctc.ID ) == false ) {
                                ids.Add ( ctc.ID );
                            }
                        }
                    }
                }
				// Returns null, not an empty list, when the companies have no contacts or no
				// companies were given.
				if (ids.Count > 0)
				{
					contacts = this.actfwk.Contacts.GetContactsByID( null , ids.ToArray() );
				}
			}
			return contacts;
		}

        /// <summary>
        /// General purpose lookup function for Companies
        /// This function is the oldest in the system and will be used as a model to manage all other lookups
        /// 
        /// REASON: To allow multiple criteria to be used for a single lookup in the future. But initially to 
        ///         simplify code.
        /// </summary>
        /// <param name="fieldName"></param>
        /// <param name="fieldValue"></param>
        /// <param name="operater"></param>
        /// <returns></returns>
        public CompanyList lookupCompanies ( String fieldName , String fieldValue , OperatorEnum operater = OperatorEnum.EqualTo , String sortByFieldName = null )
        {
            return lookupCompanies ( getCompanyFieldDescriptor ( fieldName ) , fieldValue , operater , sortByFieldName );
        }

        /// <summary>
        /// General purpose lookup function for Companies
        /// This function is the oldest in the system and will be used as a model to manage all other lookups
        /// 
        /// REASON: To allow multiple criteria to be used for a single lookup in the future. But initially to 
        ///         simplify code.
        /// </summary>
        /// <param name="fd"></param>
        /// <param name="fieldValue"></param>
        /// <param name="operater"></param>
        /// <returns></returns>
        public CompanyList lookupCompanies ( CompanyFieldDescriptor fd , String fieldValue , OperatorEnum operater = OperatorEnum.EqualTo , String sortByFieldName = null )
        {
            // With no sort field named, results are sorted by company name ascending; otherwise by
            // the named field ascending.
            SortCriteria[] sc = (sortByFieldName == null) ? SortBy_CompanyName : new SortCriteria[] { new SortCriteria ( getFieldDescriptor ( sortByFieldName ) , System.ComponentModel.ListSortDirection.Ascending ) };
            return actfwk.Lookups.LookupCompaniesReplace ( fieldValue , operater , fd ).GetCompanies ( sc );
        }

        /// <summary>
        /// General purpose API function to select companies using a set of values for any mutable field.
        /// It successively reuses the LookupCompanies function with a fixed OR logical operator to create sets.
        /// </summary>
        /// <param name="fieldName"></param>
        /// <param name="fieldValue"></param>
        /// <param name="operater"></param>
        /// <returns></returns>
        public CompanyList getCompanies ( String fieldName , String[] fieldValues , OperatorEnum operater = OperatorEnum.EqualTo , String sortByFieldName = null )
        {
            return getCompanies ( getCompanyFieldDescriptor ( fieldName ) , fieldValues , operater , sortByFieldName );
        }

        /// <summary>
        /// General purpose API function to select companies using a set of values  for any mutable field.
        /// It successively reuses the LookupCompanies function with a fixed OR logical operator to create sets.
        /// </summary>
        /// <param name="fd"></param>
        /// <param name="fieldValue"></param>
        /// <param name="operater"></param>
        /// <returns></returns>
        public CompanyList getCompanies ( CompanyFieldDescriptor fd , String[] fieldValues , OperatorEnum operater = OperatorEnum.EqualTo , String sortByFieldName = null )
        {
            bool doRDO = false;
            CriteriaColumn column;
            List<Criteria> criteria = null;
            String[] values = fieldValues;
            int i;
            String s;

            doRDO = (fd != null);
            if ( doRDO )
            {
                column = actfwk.Lookups.GetCriteriaColumn ( fd );
                if ( column != null )
                {
                    criteria = new List<Criteria> ();
                    // Each value becomes its own criterion against the same column. A null
                    // fieldValues array throws here, and an empty array leaves the list empty so
                    // the method returns null.
                    for ( i = 0 ; i < values.Length ; i++ )
                    {
                        s = values[ i ];
                        criteria.Add ( new Criteria ( LogicalOperator.Or , 0 , 0 , column , operater , s ) );
                    }
                }
            }
            //
            // Found no criteria to work with return a nil list
            if ( criteria == null || criteria.Count <= 0 )
            {
                // Callers get null, not an empty list, when fd is null, its criteria column cannot
                // be found, or no values were given.
                return null;
            }
            else
            {
                CompanyList lst;
                SortCriteria[] sc;
                sc = (sortByFieldName == null) ? SortBy_CompanyName : new SortCriteria[] { new SortCriteria ( getFieldDescriptor ( sortByFieldName ) , System.ComponentModel.ListSortDirection.Ascending ) };
                // Mark the last criterion in the list as the end of the lookup....
                criteria[ criteria.Count - 1 ].LogicalOperator = LogicalOperator.End;
                //
                // Do the lookup & return teh list...
                lst = actfwk.Lookups.LookupCompaniesReplace ( criteria.ToArray () ).GetCompanies ( sc );
                return lst;
            }
        }


        /// <summary>
        /// Date range look-up functions which are not mutable entity field specific and are not overridden...
        /// </summary>
        public CompanyList lookupCompanies_DateRange(String fieldName, DateTime? fromDate, DateTime? toDate, String sortByFieldName = null)
        {
            return lookupCompanies_DateRange ( getCompanyFieldDescriptor ( fieldName ) , fromDate , toDate , sortByFieldName );
        }
        public CompanyList lookupCompanies_DateRange(CompanyFieldDescriptor fd, DateTime? fromDate, DateTime? toDate, String sortByFieldName = null)
        {
			CompanyList companies;
			companies = null;
			
			if (fd != null)
			{
				CriteriaColumn column;
				column = this.actfwk.Lookups.GetCriteriaColumn ( fd );
				Criteria[] criteria;
				criteria = null;
				// Only a lower bound given: a single GreaterEqual criterion on the date.
				if (fromDate != null && toDate == null)
				{
					criteria = new Criteria[1];
					// Dates are passed as strings from DateTime.ToString(), which follows the
					// current culture.
					criteria[0] = new Criteria( LogicalOperator.End, 0, 0, column, OperatorEnum.GreaterEqual, ((DateTime)fromDate).ToString() );
				}
				else if (fromDate == null && toDate != null)
				{
					criteria = new Criteria[1];
					criteria[0] = new Criteria( LogicalOperator.End, 0, 0, column, OperatorEnum.LessEqual, ((DateTime)toDate).ToString() );
				}
				else if (fromDate != null && toDate != null)
				{
					// Special case - no difference between the two dates so collapse down to one date lookup....
					if (((DateTime)fromDate) == ((DateTime)toDate))
					{
						criteria = new Criteria[1];
						criteria[0] = new Criteria( LogicalOperator.End, 0, 0, column, OperatorEnum.EqualTo, ((DateTime)fromDate).ToString() );
					}
					else
					{
						// Both bounds are inclusive and joined with And, so a company dated on
						// either boundary is included.
						criteria = new Criteria[2];
						criteria[0] = new Criteria( LogicalOperator.And, 0, 0, column, OperatorEnum.GreaterEqual, ((DateTime)fromDate).ToString() );
						criteria[1] = new Criteria( LogicalOperator.End, 0, 0, column, OperatorEnum.LessEqual, ((DateTime)toDate).ToString() );
					}
				}
				// With both dates null no criteria are built and the method returns null without
				// running a lookup.
				if (criteria != null)
				{
			    	SortCriteria[] sc = (sortByFieldName == null) ? SortBy_CompanyName : new SortCriteria[] { new SortCriteria ( getFieldDescriptor ( sortByFieldName ) , System.ComponentModel.ListSortDirection.Ascending ) };
					companies = this.actfwk.Lookups.LookupCompaniesReplace( criteria ).GetCompanies( sc );
				}
			}
			return companies;
        }

        public CompanyList getCompanies_EditedAfter ( DateTime editDate )
        {
            // Returns companies whose edit date is on or after editDate, sorted by edit date
            // ascending rather than by name.
            return lookupCompanies_DateRange ( getCompanyFieldDescriptor ( MutableEntityFieldNames.EditDate ) , editDate , null , MutableEntityFieldNames.EditDate );
        }

		#endregion -----------

		#region Public Methods - Create and Manage Companies -----

        /// <summary>
        /// General API function to create a new company of a custom or defined name.
        /// </summary>
        /// <param name="cn"></param>
        /// <returns></returns>
        public Company new_Company ( String _CompanyName )
        {
            Company c;

            // The cast assumes actfwk.Companies is a CompanyManager and throws if it is not.
            c = ((CompanyManager)actfwk.Companies).CreateCompany();
            c.Name = _CompanyName;
            // Update saves the new company, so a record is written even when the name is null or
            // empty.
            c.Update ();

            return c;
        }

		#endregion -----------
	}
}
