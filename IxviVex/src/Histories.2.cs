/*
 * Wraps the Act framework's history API so callers can create history records, query them for a
 * contact, company, group or opportunity, and classify or read them. Every operation goes through
 * the framework object taken from the ActLibrary at construction, except getHistory_ByID, which
 * reads it from the library each time. The creation methods all end in NewHistory, which checks
 * and builds the optional attachment, creates the history and calls Update on it. The query
 * methods build the same sort and filter criteria, newest start time first, and the
 * library-document helpers search their results by attachment name. Static parsers at the end pull
 * quoted "from" and "to" values out of history text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Deployment.Internal;
using System.Linq;
using System.Windows.Forms;
using Act.UI;
using System.Net.Http;
using System.Runtime.InteropServices;

using Act.Framework;
using Act.Framework.Activities;
using Act.Framework.Attachments;
using Act.Framework.Contacts;
using Act.Framework.Companies;
using Act.Framework.Groups;
using Act.Framework.Histories;
using Act.Framework.Lookups;
using Act.Framework.MutableEntities;
using Act.Framework.Opportunities;
using Act.UI.Lookups;
using Newtonsoft.Json;

namespace IxviVex
{
    /// <summary>
    /// This class is used to manage Histories.
    /// </summary>
    public class Histories
    {
        /// <summary>
        /// History type IDs compared against HistoryTypeID by the opportunity checks below. They
        /// are public, static and writable, so a change made anywhere alters how every instance
        /// classifies histories.
        /// </summary>
        public static int TypeId_OpportunityInactive = 60;
        public static int TypeId_OpportunityOpened = 66;
        public static int TypeId_OpportunityLost = 58;
        public static int TypeId_OpportunityStageUpdate = 61;
        public static int TypeId_OpportunityWon = 57;
        #region declarations region

        ///get act library object 
        ///
        private ActLibrary actLibrary_Field;
        /// <summary>
        /// Copied from the library once in the constructor and used by almost every method. It is
        /// not refreshed later, so it must be set before any call.
        /// </summary>
        private Act.Framework.ActFramework actfwk;

        /// <summary>
        /// The setter is private, so the library can only be supplied through the constructor.
        /// </summary>
        public ActLibrary act
        {
            get
            {
                return this.actLibrary_Field;
            }
            private set
            {
                this.actLibrary_Field = value;
            }
        }


        #endregion
        /// <summary>
        /// Constructor of the Histories class
        /// </summary>
        /// <param name="_ActLibrary"></param>
        public Histories(ActLibrary _ActLibrary)
        {
            // The library is stored first because the next line reads the framework through this
            // property.
            this.act = _ActLibrary;
            // A null library would throw here, so an instance always holds a framework reference
            // from the start.
            this.actfwk = act.actfwk;

        }

        #region Methods


        /// <summary>
        /// Creates a new history
        /// </summary>
        /// <param name="_HistoryType">The type of the history</param>
        /// <param name="_StartTime">The start time of the history</param>
        /// <param name="_DurationMinutes">The duration (in minutes).  If Zero, this represents an untimed history record.</param>
        /// <param name="_Regarding">The regarding text</param>
        /// <param name="_Details">The details text</param>
        /// <param name="_IsPrivate">A value indicating whether this history is private.  N/A.</param>
        /// <param name="_AttachmentFilename">An optional filename to attach.</param>
        /// <param name="_AttachAsShortcut">If True, the attachment is created as a shortcut in ACT!</param>
        /// <param name="_Contacts">An optional list of Contacts to link this history to</param>
        /// <param name="_Companies">An optional list of Companies to link this history to</param>
        /// <param name="_Groups">An optional list of Groups to link this history to</param>
        /// <param name="_Opportunities">An optional list of Opportunities to link this history to</param>
        /// <param name="_RecordManagerID">An optional ID of the user to issue the history.  Use this when impersonating a user.</param>
        /// <returns></returns>
        public Act.Framework.Histories.History NewHistory(Act.Framework.Histories.HistoryType _HistoryType,
                                                          DateTime? _StartTime = null,
                                                          double _DurationMinutes = 0,
                                                          string _Regarding = "",
                                                          string _Details = "",
                                                          Boolean _IsPrivate = false,
                                                          string _AttachmentFilename = null,
                                                          Boolean _AttachAsShortcut = false,
                                                          Act.Framework.Contacts.ContactList _Contacts = null,
                                                          Act.Framework.Companies.CompanyList _Companies = null,
                                                          Act.Framework.Groups.GroupList _Groups = null,
                                                          Act.Framework.Opportunities.OpportunityList _Opportunities = null,
                                                          Guid? _RecordManagerID = null)



        {

            // Check to see if the attachment exists
            if (!String.IsNullOrEmpty(_AttachmentFilename) && !File.Exists(_AttachmentFilename))
                throw new FileNotFoundException(_AttachmentFilename);


            // If the start time is null, then set it to "Now"
            if (_StartTime == null)
                _StartTime = DateTime.Now;

            // Stays null when no filename is given, and the history is then created without an
            // attachment.
            Act.Framework.SupplementalFiles.Attachment _Attachment = null;


            // The file's existence was already checked above, so a missing file throws before any
            // attachment is built.
            if (!String.IsNullOrEmpty(_AttachmentFilename))
            {
                // Only the file's Name, without its directory, is passed on as the attachment's
                // display name, for example "Report.pdf" from a path ending in docs\Report.pdf.
                System.IO.FileInfo fInfo = new System.IO.FileInfo(_AttachmentFilename);
                // Chooses between a shortcut attachment and a regular attachment. Both are built
                // from the same path and name.
                if (_AttachAsShortcut == true)
                    _Attachment = actfwk.SupplementalFileManager.CreateShortcutAttachment(Act.Framework.SupplementalFiles.AttachmentMate.History, _AttachmentFilename, fInfo.Name, false);
                else
                    _Attachment = actfwk.SupplementalFileManager.CreateAttachment(Act.Framework.SupplementalFiles.AttachmentMate.History, _AttachmentFilename, fInfo.Name, false);
            }

            // The end time is the start plus the duration: a 10:00 start with 30 minutes gives
            // 10:30, and the default of 0 gives an end equal to the start. The current user is
            // passed as creator, and as record manager too unless _RecordManagerID is given.
            Act.Framework.Histories.History newHistory = actfwk.Histories.CreateHistory(_Contacts, _Groups, _Companies, _Opportunities,
                                                                                        System.Guid.Empty,
                                                                                        _HistoryType, _IsPrivate, (DateTime)_StartTime, ((DateTime)_StartTime).AddMinutes(_DurationMinutes), _Regarding, _Details,
                                                                                        _Attachment, actfwk.CurrentUser.ID,
                                                                                        _RecordManagerID != null ? (Guid)_RecordManagerID : actfwk.CurrentUser.ID // Default to the current user's ID
                                                                                        );

            // Update is called here on the new history, so callers get it back without calling
            // Update themselves.
            newHistory.Update();

            // Returns the same object that was created and updated, so callers can read or change
            // it further.
            return newHistory;
        }

        /// <summary>
        /// Works like the duration overload but takes an explicit end time. Because every parameter
        /// after the type is optional in both overloads, a call that passes only the type fits both
        /// and does not compile. Callers pick an overload by passing a duration (double) or an end
        /// time (DateTime?).
        /// </summary>
        public Act.Framework.Histories.History NewHistory(Act.Framework.Histories.HistoryType _HistoryType,
                                                          DateTime? _StartTime = null,
                                                          DateTime? _EndTime = null,
                                                          string _Regarding = "",
                                                          string _Details = "",
                                                          Boolean _IsPrivate = false,
                                                          string _AttachmentFilename = null,
                                                          Boolean _AttachAsShortcut = false,
                                                          Act.Framework.Contacts.ContactList _Contacts = null,
                                                          Act.Framework.Companies.CompanyList _Companies = null,
                                                          Act.Framework.Groups.GroupList _Groups = null,
                                                          Act.Framework.Opportunities.OpportunityList _Opportunities = null,
                                                          Guid? _RecordManagerID = null)



        {

            // Check to see if the attachment exists
            if (!String.IsNullOrEmpty(_AttachmentFilename) && !File.Exists(_AttachmentFilename))
                throw new FileNotFoundException(_AttachmentFilename);


            // If the start time is null, then set it to "Now"
            if (_StartTime == null)
                _StartTime = DateTime.Now;

            // A missing end time falls back to the start time, which gives a history of zero
            // length. This runs after the start has defaulted to now, so passing neither time
            // gives start and end both equal to the current time.
            if (_EndTime == null)
                _EndTime = _StartTime;
            // Null unless a filename is given; the existence check above has already run by this
            // point.
            Act.Framework.SupplementalFiles.Attachment _Attachment = null;


            // The attachment is built the same way as in the duration overload, before the history
            // exists.
            if (!String.IsNullOrEmpty(_AttachmentFilename))
            {
                System.IO.FileInfo fInfo = new System.IO.FileInfo(_AttachmentFilename);
                if (_AttachAsShortcut == true)
                    _Attachment = actfwk.SupplementalFileManager.CreateShortcutAttachment(Act.Framework.SupplementalFiles.AttachmentMate.History, _AttachmentFilename, fInfo.Name, false);
                else
                    _Attachment = actfwk.SupplementalFileManager.CreateAttachment(Act.Framework.SupplementalFiles.AttachmentMate.History, _AttachmentFilename, fInfo.Name, false);
            }

            // The end time is passed as given rather than being computed. No check is made that it
            // falls after the start.
            Act.Framework.Histories.History newHistory = actfwk.Histories.CreateHistory(_Contacts, _Groups, _Companies, _Opportunities,
                                                                                        System.Guid.Empty,
                                                                                        _HistoryType, _IsPrivate, (DateTime)_StartTime, (DateTime)_EndTime, _Regarding, _Details,
                                                                                        _Attachment, actfwk.CurrentUser.ID,
                                                                                        _RecordManagerID != null ? (Guid)_RecordManagerID : actfwk.CurrentUser.ID // Default to the current user's ID
                                                                                        );

            // The history is updated before it is returned, as in the duration overload.
            newHistory.Update();

            return newHistory;
        }

		/// <summary>
		/// Creates a new history with daily limit
		/// </summary>
		/// <param name="_DailyLimit">Daily limit</param>
		/// <param name="_HistoryType">The type of the history</param>
		/// <param name="_StartTime">The start time of the history</param>
		/// <param name="_DurationMinutes">The duration (in minutes).  If Zero, this represents an untimed history record.</param>
		/// <param name="_Regarding">The regarding text</param>
		/// <param name="_Details">The details text</param>
		/// <param name="_IsPrivate">A value indicating whether this history is private.  N/A.</param>
		/// <param name="_AttachmentFilename">An optional filename to attach.</param>
		/// <param name="_AttachAsShortcut">If True, the attachment is created as a shortcut in ACT!</param>
		/// <param name="_Contact">An optional Contact to link this history to</param>
		/// <param name="_RecordManagerID">An optional ID of the user to issue the history.  Use this when impersonating a user.</param>
		/// <returns></returns>
		public Act.Framework.Histories.History NewHistory_DailyLimit(int _DailyLimit,
                                                          Act.Framework.Histories.HistoryType _HistoryType,
                                                          DateTime _StartTime,
                                                          double _DurationMinutes = 0,
                                                          string _Regarding = "",
                                                          string _Details = "",
                                                          Boolean _IsPrivate = false,
                                                          string _AttachmentFilename = null,
                                                          Boolean _AttachAsShortcut = false,
                                                          Act.Framework.Contacts.Contact _Contact = null,
                                                          Guid? _RecordManagerID = null)


		{
			// Counts existing histories for this contact with the same type and the same regarding
			// text whose start falls on the start time's calendar day. For a start at 14:30, the
			// window runs from midnight of that day to midnight of the next. The default regarding
			// is "", not null, so an equality filter on regarding is always applied.
			var hisList = GetContactHistories(_Contact, new List<HistoryType>() { _HistoryType }, _Regarding: _Regarding, _FromDate: _StartTime.Date, _ToDate: _StartTime.Date.AddDays(1));
			// When the number of such entries has reached _DailyLimit, nothing is created and null
			// is returned, so callers must handle a null result.
			if (hisList != null && hisList.Count >= _DailyLimit)
				return null;
			// The single contact is wrapped in a ContactList, and companies, groups and
			// opportunities are left null. With a limit of 0 and a non-null result list, the check
			// above always returns null (0 >= 0), so no history is created.
			return NewHistory(_HistoryType, _StartTime, _DurationMinutes, _Regarding, _Details, _IsPrivate, _AttachmentFilename, _AttachAsShortcut, actfwk.Contacts.GetContactAsContactList(_Contact), null, null, null, _RecordManagerID);
		}

		/// <summary>
		/// Passes straight to the framework's lookup of the histories tied to the given activity.
		/// </summary>
		public Act.Framework.Histories.HistoryList GetHistory(Act.Framework.Activities.Activity _Activity)
        {
            return actfwk.Histories.GetHistories(_Activity);
        }

        /// <summary>
        /// Every filter is optional. A null or empty type list, a null regarding, or a date range
        /// with either end missing simply adds no filter, so a call with only the contact returns
        /// all of that contact's histories.
        /// </summary>
        public Act.Framework.Histories.HistoryList GetContactHistories(Act.Framework.Contacts.Contact _Contact,
                                                                       List<Act.Framework.Histories.HistoryType> _Historytypes = null,
                                                                       string _Regarding = null,
                                                                       DateTime? _FromDate = null, DateTime? _ToDate = null
            )

        {

            // Results are sorted by StartTime descending, so the first item is the most recent.
            // The library-document lookups rely on this when they return the first match.
            var _SortCriteria = new Act.Framework.Histories.HistorySortCriteria[]
            {
                new Act.Framework.Histories.HistorySortCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.StartTime), System.ComponentModel.ListSortDirection.Descending)
            };

            // Collects the filters that apply. An empty array is passed when none apply.
            List<Act.Framework.IFilterCriteria> _FilteringOptions = new List<Act.Framework.IFilterCriteria>();

            // Type filtering applies only when at least one type is given.
            if (_Historytypes != null && _Historytypes.Count > 0)
            {
                // One filter per type, combined with OR below. For example, types with IDs 5 and 7
                // give "type in {5} OR type in {7}".
                List<IFilterCriteria> _TypeFilters = new List<IFilterCriteria>();

                foreach (HistoryType ht in _Historytypes)
                {
                    // Each filter holds a single type ID in its own array, instead of one filter
                    // over all the IDs.
                    int[] _ArrayofForeignIds = { ht.HistoryTypeId };
                    // Filters on the HistoryTypeId field of each history.
                    _TypeFilters.Add(new Act.Framework.InFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.HistoryTypeId), _ArrayofForeignIds));
                }

                // Always true once the loop has run over a non-empty list, so the OR clause is
                // added whenever types were given.
                if (_TypeFilters.Count > 0)
                    _FilteringOptions.Add(new Act.Framework.FilterClause(_TypeFilters.ToArray(), Act.Framework.FilterClause.LogicalConnector.OR));
            }

            // An exact equality comparison on the Regarding field. Passing "" matches only
            // histories with an empty regarding, while passing null skips the filter.
            if (_Regarding != null)
                _FilteringOptions.Add(new Act.Framework.ComparisonFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.Regarding), Act.Framework.ComparisonFilterCriteria.Operation.Equals, _Regarding));

            // Both bounds are required. If only one date is given, no date filter is added and the
            // range is ignored.
            if (_FromDate != null && _ToDate != null)
                _FilteringOptions.Add(new Act.Framework.DateFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.StartTime), (DateTime)_FromDate, (DateTime)_ToDate));


            // Queries the histories for the contact with the chosen sort and filters.
            return actfwk.Histories.GetHistories(_SortCriteria, _Contact, _FilteringOptions.ToArray(), false);

        }


        /// <summary>
        /// Unlike the contact and opportunity versions, every filter here depends on at least one
        /// history type being given. Without types the method returns null and queries nothing. The
        /// aggregation type is passed through to the framework unchanged.
        /// </summary>
        public Act.Framework.Histories.HistoryList GetCompanyHistories(Act.Framework.Companies.Company _Company,
                                                                       Act.Framework.ComponentModel.AggregationType _AggregationsType,
                                                                       List<Act.Framework.Histories.HistoryType> _Historytypes = null,
                                                                       string _Regarding = null,
                                                                       DateTime? _FromDate = null, DateTime? _ToDate = null
                                                                   )
        {

            // Same newest-first sort as the contact query.
            var _SortCriteria = new Act.Framework.Histories.HistorySortCriteria[]
            {
                new Act.Framework.Histories.HistorySortCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.StartTime), System.ComponentModel.ListSortDirection.Descending)
            };

            // Everything that follows, including the regarding and date filters, runs only when at
            // least one type is given.
            if (_Historytypes != null && _Historytypes.Count > 0)
            {
                // Built inside the type branch, so regarding and date filters exist only when
                // types are supplied.
                List<Act.Framework.IFilterCriteria> _FilteringOptions = new List<Act.Framework.IFilterCriteria>();
                // One InFilterCriteria per type, joined with OR.
                List<IFilterCriteria> _TypeFilters = new List<IFilterCriteria>();

                foreach (HistoryType ht in _Historytypes)
                {
                    // A single-ID array per type, as in the contact query.
                    int[] _ArrayofForeignIds = { ht.HistoryTypeId };
                    // Filters on HistoryTypeId.
                    _TypeFilters.Add(new Act.Framework.InFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.HistoryTypeId), _ArrayofForeignIds));
                }

                // Always true here, because the branch requires a non-empty type list.
                if (_TypeFilters.Count > 0)
                    _FilteringOptions.Add(new Act.Framework.FilterClause(_TypeFilters.ToArray(), Act.Framework.FilterClause.LogicalConnector.OR));

                // Exact equality on Regarding. It is skipped only for null.
                if (_Regarding != null)
                    _FilteringOptions.Add(new Act.Framework.ComparisonFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.Regarding), Act.Framework.ComparisonFilterCriteria.Operation.Equals, _Regarding));

                // The date filter needs both bounds. A single bound is ignored.
                if (_FromDate != null && _ToDate != null)
                    _FilteringOptions.Add(new Act.Framework.DateFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.StartTime), (DateTime)_FromDate, (DateTime)_ToDate));


                // The company overload of GetHistories also takes the aggregation type.
                return actfwk.Histories.GetHistories(_SortCriteria, _Company, _AggregationsType, _FilteringOptions.ToArray(), false);
            }
            // Reached when the type list is null or empty. Callers such as GetLibraryDocuments
            // must handle a null list.
            return null;

        }

		/// <summary>
		/// Mirrors GetCompanyHistories for a group: without any history type it returns null, and
		/// the regarding and date filters apply only alongside a type filter.
		/// </summary>
		public Act.Framework.Histories.HistoryList GetGroupHistories(Act.Framework.Groups.Group _Group,
                                                                      Act.Framework.ComponentModel.AggregationType _AggregationsType,
                                                                       List<Act.Framework.Histories.HistoryType> _Historytypes = null,
                                                                       string _Regarding = null,
                                                                       DateTime? _FromDate = null, DateTime? _ToDate = null
                                                                   )
        {

            // Newest-first sort by StartTime.
            var _SortCriteria = new Act.Framework.Histories.HistorySortCriteria[]
            {
                new Act.Framework.Histories.HistorySortCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.StartTime), System.ComponentModel.ListSortDirection.Descending)
            };

            // Gate for all filtering and for the query itself.
            if (_Historytypes != null && _Historytypes.Count > 0)
            {
                // Filters collected only inside the type branch.
                List<Act.Framework.IFilterCriteria> _FilteringOptions = new List<Act.Framework.IFilterCriteria>();
                // Per-type filters to be OR-combined.
                List<IFilterCriteria> _TypeFilters = new List<IFilterCriteria>();

                foreach (HistoryType ht in _Historytypes)
                {
                    // One ID per filter.
                    int[] _ArrayofForeignIds = { ht.HistoryTypeId };
                    // Filters on HistoryTypeId.
                    _TypeFilters.Add(new Act.Framework.InFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.HistoryTypeId), _ArrayofForeignIds));
                }

                // Always true for the non-empty list this branch requires.
                if (_TypeFilters.Count > 0)
                    _FilteringOptions.Add(new Act.Framework.FilterClause(_TypeFilters.ToArray(), Act.Framework.FilterClause.LogicalConnector.OR));

                // Exact equality on Regarding when it is non-null.
                if (_Regarding != null)
                    _FilteringOptions.Add(new Act.Framework.ComparisonFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.Regarding), Act.Framework.ComparisonFilterCriteria.Operation.Equals, _Regarding));

                // Both dates are needed for the range filter.
                if (_FromDate != null && _ToDate != null)
                    _FilteringOptions.Add(new Act.Framework.DateFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.StartTime), (DateTime)_FromDate, (DateTime)_ToDate));


                // Group query with the given aggregation type.
                return actfwk.Histories.GetHistories(_SortCriteria, _Group, _AggregationsType, _FilteringOptions.ToArray(), false);
            }
            // No types means no query and a null result. GetLibraryDocument(Group) checks for
            // this.
            return null;
        }


		/// <summary>
		/// Follows the contact query's pattern: filters are independent of each other, and an empty
		/// set of filters still runs the query. The aggregation type is accepted but not passed to
		/// the framework call below.
		/// </summary>
		public Act.Framework.Histories.HistoryList GetOpportunityHistories(Act.Framework.Opportunities.Opportunity _Opportunity,
                                                                         Act.Framework.ComponentModel.AggregationType _AggregationsType,
                                                                           List<Act.Framework.Histories.HistoryType> _Historytypes = null,
                                                                           string _Regarding = null,
                                                                           DateTime? _FromDate = null, DateTime? _ToDate = null
                                                                  )
		{

			// Newest-first sort, as in the other queries.
			var _SortCriteria = new Act.Framework.Histories.HistorySortCriteria[]
			{
				new Act.Framework.Histories.HistorySortCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.StartTime), System.ComponentModel.ListSortDirection.Descending)
			};

			// Created before the type check, so the regarding and date filters apply even without
			// types.
			List<Act.Framework.IFilterCriteria> _FilteringOptions = new List<Act.Framework.IFilterCriteria>();

			// A null or empty type list adds no type filter.
			if (_Historytypes != null && _Historytypes.Count > 0)
			{
				// Per-type filters, OR-combined below.
				List<IFilterCriteria> _TypeFilters = new List<IFilterCriteria>();

				foreach (HistoryType ht in _Historytypes)
				{
					// One type ID per filter.
					int[] _ArrayofForeignIds = { ht.HistoryTypeId };
					// Filters on HistoryTypeId.
					_TypeFilters.Add(new Act.Framework.InFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.HistoryTypeId), _ArrayofForeignIds));
				}

				// Always true after a non-empty loop.
				if (_TypeFilters.Count > 0)
					_FilteringOptions.Add(new Act.Framework.FilterClause(_TypeFilters.ToArray(), Act.Framework.FilterClause.LogicalConnector.OR));
			}

			// Exact equality on Regarding, skipped for null.
			if (_Regarding != null)
				_FilteringOptions.Add(new Act.Framework.ComparisonFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.Regarding), Act.Framework.ComparisonFilterCriteria.Operation.Equals, _Regarding));

			// Range filter only when both dates are given.
			if (_FromDate != null && _ToDate != null)
				_FilteringOptions.Add(new Act.Framework.DateFilterCriteria(new Act.Framework.Histories.HistoryFieldDescriptor(Act.Framework.Histories.HistoryField.StartTime), (DateTime)_FromDate, (DateTime)_ToDate));


			// Queried without the aggregation type parameter.
			return actfwk.Histories.GetHistories(_SortCriteria, _Opportunity, _FilteringOptions.ToArray(), false);

		}


        /// <summary>
        /// Looks up one history by its ID through the Reflection helper's invokeMethod, calling a
        /// method named "GetHistory" on the framework's history manager. The "as" cast yields null
        /// when the result is not a History.
        /// </summary>
        public Act.Framework.Histories.History getHistory_ByID(Guid _HistoryID)
        {
            return Reflection.invokeMethod(act.actfwk.Histories, "GetHistory", new object[] { _HistoryID }) as Act.Framework.Histories.History;
        }
        #endregion

        #region historyTypes
        /// <summary>
        /// Resolved by name on every access, with no caching, so each read queries the framework
        /// again.
        /// </summary>
        public HistoryType libraryDocumentHistoryType
        {
            get
            {
                return GetHistoryType("Library Document");
            }
        }

        #endregion
        #region HistoryText

        /// <summary>
        /// True when the history matches any of the three opportunity checks below: a status
        /// change, type 59 or a stage update, or a field change.
        /// </summary>
        public bool isStandardOpportunityHistory(History history)
        {
            return isOpportunityStatusChange(history) || isOpportunityStageChangeOrNewOpportunity(history)
                || isOpportunityFieldChange(history);
        }
        /// <summary>
        /// Requires at least one linked opportunity as well as type ID 3. A type-3 history with no
        /// opportunities linked does not count.
        /// </summary>
        public bool isOpportunityFieldChange(History _History)
        {

            return _History.OpportunityList != null
                && _History.OpportunityList.Count > 0
                && _History.HistoryTypeID == 3;
        }
        /// <summary>
        /// Matches type ID 59 or the stage-update ID held in TypeId_OpportunityStageUpdate.
        /// </summary>
        public bool isOpportunityStageChangeOrNewOpportunity(History _History)
        {
            return _History.HistoryTypeID == 59 || _History.HistoryTypeID == Histories.TypeId_OpportunityStageUpdate;

        }
        /// <summary>
        /// Compares against the stage-update ID alone.
        /// </summary>
        public bool isOpportunityStageChange(History _History)
        {
            return _History.HistoryTypeID == Histories.TypeId_OpportunityStageUpdate;
        }
        /// <summary>
        /// True for the won, lost, inactive and opened IDs held in the static fields above.
        /// </summary>
        public bool isOpportunityStatusChange(History _History)
        {
            return _History.HistoryTypeID == Histories.TypeId_OpportunityWon || _History.HistoryTypeID == Histories.TypeId_OpportunityLost || _History.HistoryTypeID == Histories.TypeId_OpportunityInactive || _History.HistoryTypeID == Histories.TypeId_OpportunityOpened;
        }

        /// <summary>
        /// The same four status IDs as isOpportunityStatusChange, plus type ID 59.
        /// </summary>
        public bool isOpportunityStatusChangeOrNewOpportunity(History _History)
        {
            return  _History.HistoryTypeID == Histories.TypeId_OpportunityWon
                || _History.HistoryTypeID == Histories.TypeId_OpportunityLost
                || _History.HistoryTypeID == 59
                || _History.HistoryTypeID == Histories.TypeId_OpportunityInactive || _History.HistoryTypeID == Histories.TypeId_OpportunityOpened;
        }
        /// <summary>
        /// A single comparison with type ID 59.
        /// </summary>
        public bool isNewOpportunity(History _History)
        {
            return _History.HistoryTypeID == 59;

        }

        /// <summary>
        /// Compares the ID with the numeric value of the framework's AccessUpdate standard history
        /// type.
        /// </summary>
        public bool isAccessChanged(History _History)
        {
            return _History.HistoryTypeID == (int)StandardHistoryType.AccessUpdate;
        }

        #region HistoryTypes

        /// <summary>
        /// Returns a specific History type based on the name.
        /// </summary>
        /// <param name="_HistoryResult"></param>
        /// <returns></returns>

        public HistoryType GetHistoryType(string _HistoryResult)
        {
            // Looks up the type by name through the framework and casts the result to HistoryType.
            return (HistoryType)(actfwk.Histories.GetHistoryType(_HistoryResult));
        }

        /// <summary>
        /// Returns a specific history type based on Activity Type and the name of the history type result.  
        /// </summary>
        /// <param name="_ActivityType">The name of the Activity type</param>
        /// <param name="_Result">The Name of the Result</param>
        /// <returns></returns>
        public HistoryType GetHistoryType(ActivityType _ActivityType, string _Result)
        {
            // Scans the types the framework lists for the activity type and returns the first
            // whose name matches ignoring case. A null _Result throws when ToLower is called on
            // it.
            foreach (HistoryType h in actfwk.Histories.GetHistoryTypes(_ActivityType, true, false))
            {
                if (h.Name.ToLower() == _Result.ToLower())
                    return h;
            }
            // Null when no type of that activity has the given name.
            return null;
        }

        /// <summary>
        /// Resolves the standard activity type to an ActivityType and delegates to the overload
        /// below, which handles a null result.
        /// </summary>
        public HistoryType GetDefaultHistoryType(StandardActivityType _StandardType)
        {
            return GetDefaultHistoryType(actfwk.Activities.GetActivityType(_StandardType));
        }

        /// <summary>
        /// Returns the default history type for a given Activity type.
        /// </summary>
        /// <param name="_ActivityType"></param>
        /// <returns></returns>
        public HistoryType GetDefaultHistoryType(ActivityType _ActivityType)
        {
            // Assigned only on the non-null path below.
            HistoryType[] htArray;

            // A null activity type returns null instead of querying the framework.
            if (_ActivityType == null)
                return null;

            else
                htArray = actfwk.Histories.GetHistoryTypes(_ActivityType, true);

            // Returns the first type marked IsDefault, in the order the framework lists them.
            foreach (HistoryType ht in htArray)
            {
                if (ht.IsDefault == true)
                {
                    return ht;
                }
            }

            // Null when none of the activity's history types is marked default.
            return null;
        }

        /// <summary>
        /// Returns the completed history type for the specified Activity Type
        /// </summary>
        /// <param name="_ActivityType"></param>
        /// <returns></returns>
        public HistoryType GetCompletedHistoryType(ActivityType _ActivityType)
        {
            // Filled from the framework only when an activity type is given.
            HistoryType[] htArray;

            // Null input gives a null result.
            if (_ActivityType == null)
                return null;

            else
                htArray = actfwk.Histories.GetHistoryTypes(_ActivityType, true);

            // The first type whose ClearType is ClearActivity is taken as the completed result.
            foreach (HistoryType ht in htArray)
            {
                if (ht.ClearType == HistoryClearType.ClearActivity)
                {
                    return ht;
                }
            }

            // Null when the activity has no clearing history type.
            return null;
        }

        /// <summary>
        /// Returns the rescheduled history type for the specified Activity Type
        /// </summary>
        /// <param name="_ActivityType"></param>
        /// <returns></returns>
        public HistoryType GetNotCompletedHistoryType(ActivityType _ActivityType)
        {
            // Filled from the framework only when an activity type is given.
            HistoryType[] htArray;

            // Null input gives a null result.
            if (_ActivityType == null)
                return null;

            else
                htArray = actfwk.Histories.GetHistoryTypes(_ActivityType, true);

            // The first type whose ClearType is NoClear is taken as the not-completed result.
            foreach (HistoryType ht in htArray)
            {
                if (ht.ClearType == HistoryClearType.NoClear)
                {
                    return ht;
                }
            }

            // Null when no NoClear type exists for the activity.
            return null;
        }
        #endregion

        #region Library helpers

        /// <summary>
        /// Retrieves the first library document matching the criteria given from the given contact.
        /// </summary>
        public History GetLibraryDocument(Contact _Contact, string _Filename, bool endsWith = false, bool contains = false, bool startsWith = false)
        {
            #region Validate inputs
            // A null contact returns null without querying.
            if (_Contact == null)
                return null;
            #endregion

            // Loads the contact's library-document histories, newest first, so the loop below
            // returns the most recent match.
            HistoryList _Histories = GetContactHistories(_Contact, new List<HistoryType>() { GetHistoryType("Library Document") });

            #region Validate histories
            // Also covers a query that returns nothing.
            if (_Histories == null || _Histories.Count == 0)
                return null;
            #endregion

            // Split once outside the loop. For "Report.pdf" this gives the extension ".pdf" and
            // the name "Report".
            var extension = Path.GetExtension(_Filename);
            var filename = Path.GetFileNameWithoutExtension(_Filename);

            // Checks each history in turn. The search options are tried in a fixed order, and the
            // first history that passes any check is returned.
            foreach (Act.Framework.Histories.History _History in _Histories)
            {
                // Histories without an attachment, or with a blank attachment file name, are
                // skipped.
                if (!_History.HasAttachment || string.IsNullOrWhiteSpace(_History.AttachmentFileName))
                    continue;
                // Only the attachment's file name without its extension is compared. Its extension
                // is checked separately.
                var attachmentName = Path.GetFileNameWithoutExtension(_History.AttachmentFileName);
                // The attachment's extension, compared ignoring case against the searched
                // extension.
                var attachmentExtension = Path.GetExtension(_History.AttachmentFileName);

                // Without an extension in the search, any attachment extension matches
                bool extensionMatches = string.IsNullOrWhiteSpace(extension) || attachmentExtension.Equals(extension, StringComparison.OrdinalIgnoreCase);

                // The contains check ignores case, so "report" is found in "Q1 Report Final".
                if (contains && attachmentName.ToUpper().Contains(filename.ToUpper()) && extensionMatches)
                    return _History;
                // The EndsWith comparison is case-sensitive, unlike the contains and full-name
                // checks.
                if (endsWith && attachmentName.EndsWith(filename) && extensionMatches)
                    return _History;
                // The StartsWith comparison is also case-sensitive. Several options can be set
                // together, and any one that matches returns the history.
                if (startsWith && attachmentName.StartsWith(filename) && extensionMatches)
                    return _History;
                // Without any search option the name has to match fully
                if (!endsWith && !contains && !startsWith && attachmentName.Equals(filename, StringComparison.OrdinalIgnoreCase) && extensionMatches)
                    return _History;
            }
            // Null when no library-document attachment matches.
            return null;
        }

		/// <summary>
		/// Retrieves the first library document matching the criteria given from the given group.
		/// </summary>
		public History GetLibraryDocument(Group _Group, string _Filename, bool endsWith = false, bool contains = false)
        {
            #region Validate inputs
            // A null group returns null without querying.
            if (_Group == null)
                return null;
            #endregion

            // Passes a type, so GetGroupHistories actually queries instead of returning null.
            // Contacts are used as the aggregation type.
            HistoryList _Histories = GetGroupHistories(_Group, Act.Framework.ComponentModel.AggregationType.Contact, new List<HistoryType>() { GetHistoryType("Library Document") });

            #region Validate histories
            // Covers both a null result and an empty list.
            if (_Histories == null || _Histories.Count < 1)
                return null;
            #endregion

            // Unlike the contact version, this compares against AttachmentDisplayName rather than
            // AttachmentFileName.
            foreach (Act.Framework.Histories.History _History in _Histories)
            {
                #region Validate the attachment filename
                // Remove any Directories from the string.  In ACT!Today the Library Document
                // is only a filename
                string _File = Path.GetFileName(_Filename);

                // Histories without an attachment or display name are skipped.
                if (_History.HasAttachment && !string.IsNullOrWhiteSpace(_History.AttachmentDisplayName))
                {
                    // The contains mode is tried first. If it does not match, control falls
                    // through to the endsWith or exact-name check below.
                    if (contains)
                    {
                        // With no extension in _Filename this is "", and EndsWith("") is true, so
                        // any extension matches.
                        string extension = Path.GetExtension(_Filename).ToLower();
                        // The searched name without directory or extension, lowercased so the
                        // comparison ignores case.
                        string attachment = Path.GetFileNameWithoutExtension(_File).ToLower();
                        // Lowercased to match the lowercased search values.
                        string attachmentDisplayName = _History.AttachmentDisplayName.ToLower();
                        // For "Report.pdf", a display name "Q1 report.PDF" matches, since both
                        // sides are lowercased.
                        if (attachmentDisplayName.Contains(attachment) && attachmentDisplayName.EndsWith(extension))
                            return _History;
                    }

                    // The endsWith check compares the whole file name, extension included, and is
                    // case-sensitive.
                    if (endsWith)
                    {
                        // A case-sensitive suffix comparison: "Q1 Report.pdf" ends with
                        // "Report.pdf".
                        if (_History.AttachmentDisplayName.EndsWith(_File))
                            return _History;
                    }
                    else
                        if (_History.AttachmentDisplayName == _File)
                        return _History;
                }


                #endregion
            }
            // Null when no attachment matches.
            return null;
        }


        /// <summary>
        /// Retrieves the first library document matching the given filename from the given opportunity.
        /// </summary>
        public History GetLibraryDocument(Opportunity _Opportunity, string _Filename, Act.Framework.ComponentModel.AggregationType _AggregationType = Act.Framework.ComponentModel.AggregationType.Contact)
        {
            #region Validate inputs
            // A null opportunity returns null without querying.
            if (_Opportunity == null)
                return null;
            #endregion

            // The aggregation type is accepted here but is not used by GetOpportunityHistories's
            // query.
            HistoryList _Histories = GetOpportunityHistories(_Opportunity, _AggregationType, new List<HistoryType>() { GetHistoryType("Library Document") });

            #region Validate histories
            // Covers both a null result and an empty list.
            if (_Histories == null || _Histories.Count < 1)
                return null;
            #endregion

            // Newest first, so the most recent exact match wins.
            foreach (Act.Framework.Histories.History _History in _Histories)
            {
                #region Validate the attachment filename
                // A case-sensitive exact match of AttachmentFileName against _Filename as given.
                // Unlike the group version, the directory is not stripped first.
                if (_History.HasAttachment && _History.AttachmentFileName == _Filename)
                    return _History;
                #endregion
            }

            // Null when no attachment file name equals _Filename.
            return null;
        }
        /// <summary>
        /// Returns a list of histories that have the type of "Library Document"
        /// </summary>
        /// <param name="_Contact">The contact to search histories for</param>
        /// <returns></returns>
        public HistoryList GetLibraryDocuments(Contact _Contact)
        {
            // Returns all of the contact's library-document histories, newest first.
            return GetContactHistories(_Contact, new List<HistoryType>() { GetHistoryType("Library Document") });
        }
        /// <summary>
        /// Returns a list of histories that have the type of "Library Document"
        /// </summary>
        /// <param name="_Group">The company to search histories for</param>
        /// <returns></returns>
        public HistoryList GetLibraryDocuments(Company _Group, Act.Framework.ComponentModel.AggregationType _AggregationType = Act.Framework.ComponentModel.AggregationType.Contact)
        {
            // Because a type is supplied, GetCompanyHistories runs its query rather than returning
            // null.
            return GetCompanyHistories(_Group, _AggregationType, new List<HistoryType>() { GetHistoryType("Library Document") });
        }

        /// <summary>
        /// Returns a list of histories that have the type of "Library Document"
        /// </summary>
        /// <param name="_Group">The group to search histories for</param>
        /// <returns></returns>
        public HistoryList GetLibraryDocuments(Group _Group, Act.Framework.ComponentModel.AggregationType _AggregationType = Act.Framework.ComponentModel.AggregationType.Contact)
        {
            // Because a type is supplied, GetGroupHistories runs its query rather than returning
            // null.
            return GetGroupHistories(_Group, _AggregationType, new List<HistoryType>() { GetHistoryType("Library Document") });
        }

        /// <summary>
        /// Returns a list of histories that have the type of "Library Document"
        /// </summary>
        /// <param name="_Opportunity">The opportunity to search histories for</param>
        /// <returns></returns>
        public HistoryList GetLibraryDocuments(Opportunity _Opportunity, Act.Framework.ComponentModel.AggregationType _AggregationType = Act.Framework.ComponentModel.AggregationType.Contact)
        {
            // The aggregation type is passed on but has no effect on the opportunity query.
            return GetOpportunityHistories(_Opportunity, _AggregationType, new List<HistoryType>() { GetHistoryType("Library Document") });
        }

        #endregion

        #region new Library document
        /// <summary>
        /// Creates a new Library document history for the specified entity.  Any of the entity parameters can be blank.
        /// </summary>
        /// <param name="_Contact"></param>
        /// <param name="_Company"></param>
        /// <param name="_Group"></param>
        /// <param name="_Opportunity"></param>
        /// <param name="_AttachmentFilename"></param>
        /// <param name="_AttachAsShortcut"></param>
        /// <param name="_DeleteFileAfterwards"></param>
        /// <returns></returns>
        public History NewLibraryDocument(Contact _Contact, Company _Company, Group _Group, Opportunity _Opportunity, string _AttachmentFilename, Boolean _AttachAsShortcut, Boolean _DeleteFileAfterwards = false, string regarding = "")
        {
            // Each non-null entity is wrapped in a one-item list, and null entities leave that
            // link empty. If all four are null, the history is created without links. A missing
            // file throws FileNotFoundException from NewHistory before any delete is attempted.
            History newHist = NewHistory(GetHistoryType("Library Document"),
                                         (DateTime?)DateTime.Now,
                                         _DurationMinutes: 0,
                                         _Details: string.Empty,
                                         _Regarding: regarding,
                                         _IsPrivate: false,
                                         _AttachmentFilename: _AttachmentFilename,
                                         _AttachAsShortcut: _AttachAsShortcut,
                                         _Contacts: _Contact == null ? null : this.actfwk.Contacts.GetContactAsContactList(_Contact),
                                         _Companies: _Company == null ? null : this.actfwk.Companies.GetCompanyAsCompanyList(_Company),
                                         _Groups: _Group == null ? null : this.actfwk.Groups.GetGroupAsGroupList(_Group),
                                         _Opportunities: _Opportunity == null ? null : this.actfwk.Opportunities.GetOpportunityAsOpportunityList(_Opportunity)
                                        );

            // Deletion runs only after NewHistory has returned, so the attachment has already been
            // created from the file.
            if (_DeleteFileAfterwards)
            {
                // The file is deleted only for a regular attachment. For a shortcut attachment the
                // file is left in place.
                if (!_AttachAsShortcut)
                {
                    // Any failure to delete is swallowed, so the new history is still returned.
                    try
                    {
                        File.Delete(_AttachmentFilename);
                    }
                    catch { }
                }
            }

            // Returned whether or not the delete succeeded.
            return newHist;
        }

        /// <summary>
        /// Links the new history to a single entity, chosen by its runtime type.
        /// </summary>
        public History NewLibraryDocument(MutableEntity entity, string attachmentFilename, bool attachAsShortcut = false, bool deleteFileAfterAttaching = false)
        {
            // A null entity is the only input rejected up front.
            var attachEntity = entity != null;

            if (!attachEntity)
                return null;

            // Only the list matching the entity's runtime type (Contact, Company, Group or
            // Opportunity) is filled. An entity of any other type gives a history with no links at
            // all. The regarding text is always empty here.
            var newHist = NewHistory(GetHistoryType("Library Document"),
                                         (DateTime?)DateTime.Now,
                                         _DurationMinutes: 0,
                                         _Details: string.Empty,
                                         _Regarding: string.Empty,
                                         _IsPrivate: false,
                                         _AttachmentFilename: attachmentFilename,
                                         _AttachAsShortcut: attachAsShortcut,
                                         _Contacts: entity is Contact ? this.actfwk.Contacts.GetContactAsContactList(entity as Contact) : null,
                                         _Companies: entity is Company ? this.actfwk.Companies.GetCompanyAsCompanyList(entity as Company) : null,
                                         _Groups: entity is Group ? this.actfwk.Groups.GetGroupAsGroupList(entity as Group) : null,
                                         _Opportunities: entity is Opportunity ? this.actfwk.Opportunities.GetOpportunityAsOpportunityList(entity as Opportunity) : null
                                        );

            // Deletion happens only after the attachment has been created.
            if (deleteFileAfterAttaching)
            {
                // Shortcut attachments keep their source file.
                if (!attachAsShortcut)
                {
                    // Delete errors are ignored and the history is still returned.
                    try
                    {
                        File.Delete(attachmentFilename);
                    }
                    catch { }
                }
            }

            // Returned regardless of the delete outcome.
            return newHist;
        }
        /// <summary>
        /// Creates a new Library document history for the specified entities.  Returns null if no entities are given.
        /// </summary>
        /// <param name="entities"></param>
        /// <param name="attachmentFilename"></param>
        /// <param name="attachAsShortcut"></param>
        /// <param name="deleteFileAfterAttaching"></param>
        /// <returns></returns>
        public History NewLibraryDocument(MutableEntityList entities, string attachmentFilename, bool attachAsShortcut = false, bool deleteFileAfterAttaching = false)
        {
            // Only a null list is rejected. An empty list still creates a history.
            var attachEntity = entities != null;

            if (!attachEntity)
                return null;

            // The list is passed as-is to the parameter matching its runtime type. A list that is
            // none of the four types leaves every link null.
            var newHist = NewHistory(GetHistoryType("Library Document"),
                                         (DateTime?)DateTime.Now,
                                         _DurationMinutes: 0,
                                         _Details: string.Empty,
                                         _Regarding: string.Empty,
                                         _IsPrivate: false,
                                         _AttachmentFilename: attachmentFilename,
                                         _AttachAsShortcut: attachAsShortcut,
                                         _Contacts: entities is ContactList ? (ContactList)entities : null,
                                         _Companies: entities is CompanyList ? (CompanyList)entities : null,
                                         _Groups: entities is GroupList ? (GroupList)entities : null,
                                         _Opportunities: entities is OpportunityList ? (OpportunityList)entities : null
                                        );

            // The source file is deleted only after the history and its attachment exist.
            if (deleteFileAfterAttaching)
            {
                // Shortcut attachments keep their source file.
                if (!attachAsShortcut)
                {
                    // A failed delete is swallowed.
                    try
                    {
                        File.Delete(attachmentFilename);
                    }
                    catch { }
                }
            }

            // Returned regardless of the delete outcome.
            return newHist;
        }

        /// <summary>
        /// Maps a lowercase field key to a display string. Keys are matched exactly and
        /// case-sensitively, so "Regarding" falls to the default case.
        /// </summary>
        public string GetField_String(History history, string fieldName)
        {
            string _ReturnValue;

            // Each case reads one history property. Dates and times are formatted with the current
            // culture's short formats.
            switch (fieldName)
            {
                case "direction":
                    // Returns the history's Duration text.
                    _ReturnValue = history.Duration;
                    break;
                case "duration":
                    // Same Duration value as the case above.
                    _ReturnValue = history.Duration;
                    break;
                case "details":
                    // Raw details text.
                    _ReturnValue = history.Details;
                    break;
                case "editdate":
                    // Only the date part of the edit stamp is returned.
                    DateTime _b_EditDate = history.EditDate;
                    // Short-date formatting with the current culture.
                    _ReturnValue = _b_EditDate.ToShortDateString();
                    break;
                case "description":
                    // The name of the history type, not of its activity type.
                    _ReturnValue = history.HistoryType.Name;
                    break;
                case "endtime":
                    // _a is declared in this case and reassigned by the cases below, which share
                    // its switch scope.
                    DateTime _a = history.EndTime;
                    // Time part only, in the current culture's short time format.
                    _ReturnValue = _a.ToShortTimeString();
                    break;
                case "enddate":
                    // The date part of the same EndTime.
                    _a = history.EndTime;
                    // Short-date formatting.
                    _ReturnValue = _a.ToShortDateString();
                    break;
                case "startdate":
                    // Start date part.
                    _a = history.StartTime;
                    // Short-date formatting.
                    _ReturnValue = _a.ToShortDateString();
                    break;
                case "userassigned":
                    // The manager's user name.
                    _ReturnValue = history.ManageUserName;
                    break;
                case "regarding":
                    // Regarding text as stored.
                    _ReturnValue = history.Regarding;
                    break;
                case "createtime":
                    // Reads CreateDate.
                    _a = history.CreateDate;
                    // Short-date formatting.
                    _ReturnValue = _a.ToShortDateString();
                    break;
                case "starttime":
                    // Start time part.
                    _a = history.StartTime;
                    // Short-time formatting.
                    _ReturnValue = _a.ToShortTimeString();
                    break;
                case "type":
                    // The activity type name of the history type, unlike the "description" key.
                    _ReturnValue = history.HistoryType.ActivityTypeName;
                    break;
                default:
                    // Unknown keys return an empty string rather than null or an exception.
                    _ReturnValue = string.Empty;
                    break;
            }
            // Every case above assigns a value, so this always holds a result, which is empty for
            // unknown keys.
            return _ReturnValue;
        }

        /// <summary>
        /// Expects the text to hold the "from" and the "to" values, each enclosed in double quotes.
        /// Values in the format Process/Stage are reduced to the stage name.
        /// </summary>
        /// <param name="text">The text from a History</param>
        /// <param name="from">The "from" stage value</param>
        /// <param name="to">The "to" stage value</param>
        /// <returns>TRUE if the extraction succeeded.  FALSE otherwise.</returns>
        internal static bool ExtractFieldChangeValues(string text, out string from, out string to)
        {
            // Both outputs start as null, so every false return leaves them null.
            from = to = null;

            // Null or empty text fails at once.
            if (string.IsNullOrEmpty(text))
                return false;

            // The first double quote opens the "from" value.
            var fromStart = text.IndexOf('"');
            // No quote at all means nothing can be extracted.
            if (fromStart == -1)
                return false;
            // The next quote after the opening one closes the "from" value.
            var fromEnd = text.IndexOf('"', fromStart + 1);
            // Fails when the first quoted value is never closed.
            if (fromEnd == -1)
                return false;
            // The third quote opens the "to" value. Text between the second and third quotes is
            // ignored.
            var toStart = text.IndexOf('"', fromEnd + 1);
            // Fails when only one quoted value exists.
            if (toStart == -1)
                return false;
            // The fourth quote closes the "to" value. Any later quotes are ignored.
            var toEnd = text.IndexOf('"', toStart + 1);
            // Fails when the second quoted value is never closed.
            if (toEnd == -1)
                return false;

            // For 'Stage changed from "Sales/Qualify" to "Sales/Close"', from becomes
            // "Sales/Qualify". Empty quotes give "".
            from = text.Substring(fromStart + 1, fromEnd - fromStart - 1);
            // In the same example, to becomes "Sales/Close".
            to = text.Substring(toStart + 1, toEnd - toStart - 1);

            // Blank values are kept as they are. This guard also keeps
            // SeparateProcessAndStageNames from receiving an empty value.
            if (!string.IsNullOrWhiteSpace(from))
            {
                // The process part is discarded, and only the stage part is used.
                string fromProcessName, fromStageName;
                // "Sales/Qualify" becomes "Qualify". A value without a slash fails to split and is
                // kept whole.
                if (SeparateProcessAndStageNames(from, out fromProcessName, out fromStageName))
                    from = fromStageName;
            }

            // Same reduction for the "to" value.
            if (!string.IsNullOrWhiteSpace(to))
            {
                // The process part is discarded.
                string toProcessName, toStageName;
                // "Sales/Close" becomes "Close".
                if (SeparateProcessAndStageNames(to, out toProcessName, out toStageName))
                    to = toStageName;
            }

            // True once both quoted values were found, whether or not either was reduced to a
            // stage name.
            return true;
        }

        /// <summary>
        /// Splits at the first slash only. "A/B/C" gives the process "A" and the stage "B/C". A
        /// null input throws on Split, which is why ExtractFieldChangeValues checks for blank
        /// values first.
        /// </summary>
        internal static bool SeparateProcessAndStageNames(string processAndStage, out string processName, out string stageName)
        {
            // Both outputs start null, so missing parts stay null.
            processName = stageName = null;

            // A limit of 2 keeps any later slashes inside the stage name.
            var tmp = processAndStage.Split(new[] { '/' }, 2);
            // Split always returns at least one element, so processName is always set.
            if (tmp.Length > 0)
            {
                // The whole input when there is no slash, or the text before the first slash.
                processName = tmp[0];
            }
            // Only present when the input contains a slash.
            if (tmp.Length > 1)
            {
                // The text after the first slash, which may be "" for input like "Sales/".
                stageName = tmp[1];
            }

            // True only when a slash was found. Since processName is always set, this depends only
            // on stageName being non-null.
            return processName != null && stageName != null;
        }

        #endregion
        #endregion
    }
}
