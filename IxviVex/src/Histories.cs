using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AC = Act.Framework.Contacts;
using AH = Act.Framework.Histories;
using A = Act.Framework;
using AOpp = Act.Framework.Opportunities;
using AG = Act.Framework.Groups;
using AAct = Act.Framework.Activities;
using ACo = Act.Framework.Companies;
using AEn = Act.Framework.ComponentModel;
using Act.Framework;
using Act.Framework.SupplementalFiles;
using Act.Framework.MutableEntities;
using Act.Shared.Collections;

namespace IxviVex
{
    public class Histories
    {

        /// <summary>
        /// Make available the Act! library
        /// </summary>
        public ActLibrary act { get; private set; }
        ActFramework actfwk;

        /// <summary>
        /// Constructor: The important part was done elsewhere.
        /// It is expected that the ActLibrary object is already initialized
        /// (this is normally done in ActLibrary.Histories property getter),
        /// </summary>
        /// <param name="_ActLibrary"></param>
        public Histories(ActLibrary _ActLibrary)
        {
            //Store data in private members
            this.act = _ActLibrary;
            this.actfwk = act.actfwk;
        }

        /// <summary>
        /// Creates one history for the contact through the framework and stores it.
        /// </summary>
        public AH.History Add(A.ActFramework actfwk, AC.Contact contact, Guid activity, AH.HistoryType type, bool completed,
            DateTime date, DateTime time, string regarding, string details, Act.Framework.SupplementalFiles.Attachment linkedItem,
            Guid originatingUserID, Guid regardingUserID)
        {
            AH.History history = actfwk.Histories.CreateHistory(contact, activity, type, completed, date, time, regarding, details,
                linkedItem, originatingUserID, regardingUserID);
            history.Update();
            return history;
        }

        /// <summary>
        /// Create an history with a duration greater than 0.
        /// </summary>
        /// <param name="_HistoryType">The object type of the history to create.</param>
        /// <param name="_StartTime">The start and end time of the history (useful to create an event).</param>
        /// <param name="_DurationMinutes">The duration of the history to create (useful to create a call or elapsed time).</param>
        /// <param name="_Regarding">The title or name of the history (optional).</param>
        /// <param name="_Details">The content of the history (optional).</param>
        /// <param name="_IsPrivate">Set to true so that the created history is marked as private.</param>
        /// <param name="_AttachmentFilename">Attach a file (will replace existing attachment if any).</param>
        /// <param name="_AttachAsShortcut">Tell if the attachment is a shortcut to the original file.</param>
        /// <param name="_Contacts">The list of contacts to relate the history to.</param>
        /// <param name="_Companies">Group or opplist can also be provided.</param>
        /// <param name="_Groups">Group or opplist can also be provided.</param>
        /// <param name="_Opportunities">Group or opplist can also be provided.</param>
        /// <param name="_RecordManagerID">The owner of the created history.</param>
        /// <returns>The history created</returns>
        public AH.History NewHistory(
            AH.HistoryType _HistoryType,
            DateTime? _StartTime = null,
            double _DurationMinutes = 0,
            string _Regarding = "",
            string _Details = "",
            bool _IsPrivate = false,
            string _AttachmentFilename = null,
            bool _AttachAsShortcut = false,
            AC.ContactList _Contacts = null,
            ACo.CompanyList _Companies = null,
            AG.GroupList _Groups = null,
            AOpp.OpportunityList _Opportunities = null,
            Guid? _RecordManagerID = null)
        {
            // The file is checked before anything is created, so a missing file throws before any
            // attachment or history exists.
            if (!String.IsNullOrEmpty(_AttachmentFilename) && !File.Exists(_AttachmentFilename))
                throw new FileNotFoundException(_AttachmentFilename);

            // The start time is taken from the local clock, not UTC.
            if (!_StartTime.HasValue)
                _StartTime = DateTime.Now;

            A.SupplementalFiles.Attachment attachment = null;
            if (!String.IsNullOrEmpty(_AttachmentFilename))
            {
                FileInfo fI = new FileInfo(_AttachmentFilename);
                if (_AttachAsShortcut)
                    attachment = actfwk.SupplementalFileManager.CreateShortcutAttachment(SupplementalFiles.AttachmentMate.History, _AttachmentFilename, fI.Name);
                else
                    attachment = actfwk.SupplementalFileManager.CreateAttachment(SupplementalFiles.AttachmentMate.History, _AttachmentFilename, fI.Name);
            }

            // The end time is start plus duration. For example, a start of 10:00 with
            // _DurationMinutes = 90 gives an end of 11:30. A duration of 0 makes start and end
            // equal, and a negative duration puts the end before the start.
            AH.History history = actfwk.Histories.CreateHistory(
                _Contacts,
                _Groups,
                _Companies,
                _Opportunities,
                Guid.Empty,
                _HistoryType,
                _IsPrivate,
                _StartTime.Value,
                _StartTime.Value.AddMinutes(_DurationMinutes),
                _Regarding,
                _Details,
                attachment,
                actfwk.CurrentUser.ID,
                ((_RecordManagerID.HasValue == true) ? _RecordManagerID.Value : actfwk.CurrentUser.ID)
                );
            // CreateHistory only builds the record, and Update is what saves it. Without this call
            // the history is not stored.
            history.Update();

            return history;
        }

        /// <summary>
        /// Create an history with a start and end time.
        /// Useful to make events.
        /// </summary>
        /// <param name="_HistoryType">The object type of the history to create.</param>
        /// <param name="_StartTime">The start and end time of the history (useful to create an event).</param>
        /// <param name="_EndTime">The end time of the history (useful to create an event).</param>
        /// <param name="_Regarding">The title or name of the history (optional).</param>
        /// <param name="_Details">The content of the history (optional).</param>
        /// <param name="_IsPrivate">Set to true so that the created history is marked as private.</param>
        /// <param name="_AttachmentFilename">Attach a file (will replace existing attachment if any).</param>
        /// <param name="_AttachAsShortcut">Tell if the attachment is a shortcut to the original file.</param>
        /// <param name="_Contacts">The list of contacts to relate the history to.</param>
        /// <param name="_Companies">Group or opplist can also be provided.</param>
        /// <param name="_Groups">Group or opplist can also be provided.</param>
        /// <param name="_Opportunities">Group or opplist can also be provided.</param>
        /// <param name="_RecordManagerID">The owner of the created history.</param>
        /// <returns>The history created</returns>
        public AH.History NewHistory(
            AH.HistoryType _HistoryType,
            DateTime? _StartTime = null,
            DateTime? _EndTime = null,
            string _Regarding = "",
            string _Details = "",
            bool _IsPrivate = false,
            string _AttachmentFilename = null,
            bool _AttachAsShortcut = false,
            AC.ContactList _Contacts = null,
            ACo.CompanyList _Companies = null,
            AG.GroupList _Groups = null,
            AOpp.OpportunityList _Opportunities = null,
            Guid? _RecordManagerID = null)
        {
            if (!String.IsNullOrEmpty(_AttachmentFilename) && !File.Exists(_AttachmentFilename))
                throw new FileNotFoundException(_AttachmentFilename);

            if (!_StartTime.HasValue)
                _StartTime = DateTime.Now;

            // With no end time the history ends at its start, which gives zero duration.
            if (!_EndTime.HasValue)
                _EndTime = _StartTime;

            A.SupplementalFiles.Attachment attachment = null;
            if (!String.IsNullOrEmpty(_AttachmentFilename))
            {
                FileInfo fI = new FileInfo(_AttachmentFilename);
                if (_AttachAsShortcut)
                    attachment = actfwk.SupplementalFileManager.CreateShortcutAttachment(SupplementalFiles.AttachmentMate.History, _AttachmentFilename, fI.Name);
                else
                    attachment = actfwk.SupplementalFileManager.CreateAttachment(SupplementalFiles.AttachmentMate.History, _AttachmentFilename, fI.Name);
            }

            AH.History history = actfwk.Histories.CreateHistory(
                    _Contacts,
                    _Groups,
                    _Companies,
                    _Opportunities,
                    Guid.Empty,
                    _HistoryType,
                    _IsPrivate,
                    _StartTime.Value,
                    _EndTime.Value,
                    _Regarding,
                    _Details,
                    attachment,
                    actfwk.CurrentUser.ID,
                    ((_RecordManagerID.HasValue == true) ? _RecordManagerID.Value : actfwk.CurrentUser.ID)
                    );
            history.Update();

            return history;
        }

        /// <summary>
        /// Create an history, but only if there is no other history for the same contact on the
        /// same day with the same history type.
        /// 
        /// This function can be used to avoid sending a Postcard to the same
        /// contact more than once on the same day.
        /// 
        /// Create an history with a duration greater than 0.
        /// </summary>
        /// <param name="_DailyLimit">1 if you can only send once per day</param>
        /// <param name="_HistoryType">The object type of the history to create.</param>
        /// <param name="_StartTime">The start and end time of the history (useful to create an event).</param>
        /// <param name="_DurationMinutes">The duration of the history to create (useful to create a call or elapsed time).</param>
        /// <param name="_Regarding">The title or name of the history (optional).</param>
        /// <param name="_Details">The content of the history (optional).</param>
        /// <param name="_IsPrivate">Set to true so that the created history is marked as private.</param>
        /// <param name="_AttachmentFilename">Attach a file (will replace existing attachment if any).</param>
        /// <param name="_AttachAsShortcut">Tell if the attachment is a shortcut to the original file.</param>
        /// <param name="_Contact">The contact to relate the history to.</param>
        /// <param name="_RecordManagerID">The owner of the created history.</param>
        /// <returns>The history created, or null if not created due to daily limit</returns>
        public AH.History NewHistory_DailyLimit(
            int _DailyLimit,
            AH.HistoryType _HistoryType,
            DateTime _StartTime,
            double _DurationMinutes = 0,
            string _Regarding = "",
            string _Details = "",
            bool _IsPrivate = false,
            string _AttachmentFilename = null,
            bool _AttachAsShortcut = false,
            AC.Contact _Contact = null,
            Guid? _RecordManagerID = null)
        {
            // Check if there is another existing history (of the same type) on the same contact on the same day.
            AH.HistoryList existingHistories = this.GetContactHistories(_Contact, new List<AH.HistoryType>() { _HistoryType }, _Regarding, _StartTime.Date, _StartTime.Date.AddDays(1));
            // Creation is blocked once the day's matches reach _DailyLimit. The Regarding text also
            // takes part in the match, so the same type with different Regarding text is not a
            // duplicate.
            if (existingHistories != null && existingHistories.Count >= _DailyLimit)
            {
                // Do NOT create a history as there is already one for the current day.
                return null;
            }

            // Now call the original NewHistory function to create the new history.
            return this.NewHistory(_HistoryType, _StartTime, _DurationMinutes, _Regarding, _Details, _IsPrivate, _AttachmentFilename, _AttachAsShortcut, act.actfwk.Contacts.GetContactAsContactList(_Contact), null, null, null, _RecordManagerID);
        }


        /// <summary>
        /// Get the histories related to an activity.
        /// </summary>
        /// <param name="_Activity">Set to non null if looking for an history related to an activity.</param>
        /// <returns>The histories requested</returns>
        public AH.HistoryList GetHistory(AAct.Activity _Activity)
        {
            return actfwk.Histories.GetHistories(_Activity);
        }


        /// <summary>
        /// Get an enumerable list of histories
        /// </summary>
        /// <param name="_Contact">Contact to use</param>
        /// <param name="_Historytypes">Type of histories you want.</param>
        /// <param name="_Regarding">Histories must contain this string in the Regarding field</param>
        /// <param name="_FromDate">And between this start date..</param>
        /// <param name="_ToDate">.. and this end date</param>
        /// <returns>List of the Contact Histories matching your filter.</returns>
        public AH.HistoryList GetContactHistories(AC.Contact _Contact, List<AH.HistoryType> _Historytypes = null, string _Regarding = null, DateTime? _FromDate = null, DateTime? _ToDate = null)
        {
            //Order criteria
            AH.HistorySortCriteria[] order = new AH.HistorySortCriteria[1];
            order[0] = new AH.HistorySortCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.StartDateTime), System.ComponentModel.ListSortDirection.Descending);

            //Filter criteria
            List<IFilterCriteria> filters = new List<IFilterCriteria>();

            List<IFilterCriteria> Ct = new List<IFilterCriteria>();
            // Each type gets its own criterion, and they are joined with OR so a history of any
            // listed type matches. An empty or null list adds no type filter, so every type is
            // returned.
            if (_Historytypes != null && _Historytypes.Count > 0)
            {
                foreach (AH.HistoryType type in _Historytypes)
                    Ct.Add(new InFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.HistoryTypeId), new int[] { type.HistoryTypeId }));
            }
            if (Ct.Count > 0)
                filters.Add(new FilterClause(Ct.ToArray<IFilterCriteria>(), FilterClause.LogicalConnector.Or));

            //Regarding
            if (_Regarding != null)
                filters.Add(new ComparisonFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.Regarding),
                    ComparisonFilterCriteria.Operation.Contains, _Regarding));

            //Date
            if (_FromDate != null && _ToDate != null)
                filters.Add(new DateFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.StartDateTime), _FromDate.Value, _ToDate.Value));

            return actfwk.Histories.GetHistories(order, _Contact, filters.ToArray<IFilterCriteria>());
        }


        /// <summary>
        /// Get an enumerable list of histories
        /// </summary>
        /// <param name="_Company">Company to use</param>
        /// <param name="_Historytypes">Type of histories you want.</param>
        /// <param name="_AggregationsType"></param>
        /// <param name="_Regarding">Histories must contain this string in the Regarding field</param>
        /// <param name="_FromDate">And between this start date..</param>
        /// <param name="_ToDate">.. and this end date</param>
        /// <returns>List of the Company Histories matching your filter.</returns>
        public AH.HistoryList GetCompanyHistories(ACo.Company _Company, AEn.AggregationType _AggregationsType, List<AH.HistoryType> _Historytypes = null, string _Regarding = null, DateTime? _FromDate = null, DateTime? _ToDate = null)
        {
            //Order criteria
            AH.HistorySortCriteria[] order = new AH.HistorySortCriteria[1];
            order[0] = new AH.HistorySortCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.StartDateTime), System.ComponentModel.ListSortDirection.Descending);

            // Unlike the contact and opportunity lookups, this one returns null when no types are
            // given instead of returning all histories. The Regarding and date filters are only
            // applied inside this branch.
            if (_Historytypes != null && _Historytypes.Count > 0)
            {
                //Filter criteria
                List<IFilterCriteria> filters = new List<IFilterCriteria>();

                List<IFilterCriteria> Ct = new List<IFilterCriteria>();

                foreach (AH.HistoryType type in _Historytypes)
                    Ct.Add(new InFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.HistoryTypeId), new int[] { type.HistoryTypeId }));

                if (Ct.Count > 0)
                    filters.Add(new FilterClause(Ct.ToArray<IFilterCriteria>(), FilterClause.LogicalConnector.Or));

                //Regarding
                if (_Regarding != null)
                    filters.Add(new ComparisonFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.Regarding), ComparisonFilterCriteria.Operation.Contains, _Regarding));

                //Date
                if (_FromDate != null && _ToDate != null)
                    filters.Add(new DateFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.StartDateTime), _FromDate.Value, _ToDate.Value));

                return actfwk.Histories.GetHistories(order, _Company, _AggregationsType, filters.ToArray<IFilterCriteria>());
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Get an enumerable list of histories
        /// </summary>
        /// <param name="_Group">Group to use</param>
        /// <param name="_Historytypes">Type of histories you want.</param>
        /// <param name="_AggregationsType"></param>
        /// <param name="_Regarding">Histories must contain this string in the Regarding field</param>
        /// <param name="_FromDate">And between this start date..</param>
        /// <param name="_ToDate">.. and this end date</param>
        /// <returns>List of the Group Histories matching your filter.</returns>
        public AH.HistoryList GetGroupHistories(AG.Group _Group, AEn.AggregationType _AggregationsType, List<AH.HistoryType> _Historytypes = null, string _Regarding = null, DateTime? _FromDate = null, DateTime? _ToDate = null)
        {
            //Order criteria
            AH.HistorySortCriteria[] order = new AH.HistorySortCriteria[1];
            order[0] = new AH.HistorySortCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.StartDateTime), System.ComponentModel.ListSortDirection.Descending);

            // Returns null when no types are given, the same as the company lookup. Callers must
            // check for null.
            if (_Historytypes != null && _Historytypes.Count > 0)
            {
                //Filter criteria
                List<IFilterCriteria> filters = new List<IFilterCriteria>();

                List<IFilterCriteria> Ct = new List<IFilterCriteria>();

                foreach (AH.HistoryType type in _Historytypes)
                    Ct.Add(new InFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.HistoryTypeId), new int[] { type.HistoryTypeId }));

                if (Ct.Count > 0)
                    filters.Add(new FilterClause(Ct.ToArray<IFilterCriteria>(), FilterClause.LogicalConnector.Or));

                //Regarding
                if (_Regarding != null)
                    filters.Add(new ComparisonFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.Regarding), ComparisonFilterCriteria.Operation.Contains, _Regarding));

                //Date
                if (_FromDate != null && _ToDate != null)
                    filters.Add(new DateFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.StartDateTime), _FromDate.Value, _ToDate.Value));

                return actfwk.Histories.GetHistories(order, _Group, _AggregationsType, filters.ToArray<IFilterCriteria>());
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Get an enumerable list of histories
        /// </summary>
        /// <param name="_Opportunity">Opportunity to use</param>
        /// <param name="_Historytypes">Type of histories you want.</param>
        /// <param name="_AggregationsType"></param>
        /// <param name="_Regarding">Histories must contain this string in the Regarding field</param>
        /// <param name="_FromDate">And between this start date..</param>
        /// <param name="_ToDate">.. and this end date</param>
        /// <returns>List of the Opportunity Histories matching your filter.</returns>
        public AH.HistoryList GetOpportunityHistories(AOpp.Opportunity _Opportunity, AEn.AggregationType _AggregationsType, List<AH.HistoryType> _Historytypes = null, string _Regarding = null, DateTime? _FromDate = null, DateTime? _ToDate = null)
        {
            //Order criteria
            AH.HistorySortCriteria[] order = new AH.HistorySortCriteria[1];
            order[0] = new AH.HistorySortCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.StartDateTime), System.ComponentModel.ListSortDirection.Descending);

            //Filter criteria
            List<IFilterCriteria> filters = new List<IFilterCriteria>();

            if (_Historytypes != null && _Historytypes.Count > 0)
            {
                List<IFilterCriteria> Ct = new List<IFilterCriteria>();

                foreach (AH.HistoryType type in _Historytypes)
                    Ct.Add(new InFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.HistoryTypeId), new int[] { type.HistoryTypeId }));

                if (Ct.Count > 0)
                    filters.Add(new FilterClause(Ct.ToArray<IFilterCriteria>(), FilterClause.LogicalConnector.Or));
            }

            //Regarding
            if (_Regarding != null)
                filters.Add(new ComparisonFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.Regarding), ComparisonFilterCriteria.Operation.Contains, _Regarding));

            //Date
            if (_FromDate != null && _ToDate != null)
                filters.Add(new DateFilterCriteria(new AH.HistoryFieldDescriptor(AH.HistoryField.StartDateTime), _FromDate.Value, _ToDate.Value));

            // The aggregation type passed in is not given to this call, so it has no effect on the
            // result.
            return actfwk.Histories.GetHistories(order, _Opportunity, filters.ToArray<IFilterCriteria>());
        }

        /// <summary>
        /// Get a specific history
        /// </summary>
        /// <param name="_HistoryID">The id of the history</param>
        /// <returns></returns>
        /// <remarks>
        /// the method used is private and undocumented by Sage and we use reflection to use it.
        /// </remarks>
        public AH.History getHistory_ByID (Guid _HistoryID)
        {
            // Reflection is used because GetHistoryByID is not part of the public API. The result
            // is null if the call returns something other than a History.
            return Reflection.invokeMethod(act.actfwk.Histories, "GetHistoryByID", new object[] { _HistoryID }) as AH.History;
        }

        #region "History Types"


        /// <summary>
        /// HistoryType for standard library documents
        /// </summary>
        public AH.HistoryType libraryDocumentHistoryType
        {
            get
            {
                return GetHistoryType("Library Document");
            }
        }

        /// <summary>
        /// Check if a given History object is one of the standard history objects
        /// that are created automatically by ODBC and are read only.
        /// </summary>
        /// <remarks>
        /// These sally be ignored to assist with export of histories from one
        /// database to another
        /// </remarks>
        public bool isStandardOpportunityHistory(AH.History history)
        {
            // Any one of the three checks is enough. Type 66 also counts through the status check.
            return isOpportunityStatusChange(history) 
                || isOpportunityStageChangeOrNewOpportunity(history)
                || isOpportunityFieldChange(history);
        }

        /// <summary>
        /// Is this a standard ODBC history that records a change
        /// in the value of a DropDown, Edit or Note field in the Opportunities module.
        /// </summary>
        public bool isOpportunityFieldChange (AH.History _History)
        {
            // Type 3 counts as a field change only when the history is tied to at least one
            // opportunity. The same type on a history with no opportunity returns false.
            return _History.OpportunityList != null
                && _History.OpportunityList.Count > 0
                && _History.HistoryTypeID == 3;
        }

        /// <summary>
        /// Is this a standard ODBC history that records a change
        /// in the stage of an Opportunity
        /// </summary>
        public bool isOpportunityStageChangeOrNewOpportunity (AH.History _History)
        {
            return _History.HistoryTypeID == 61
                || _History.HistoryTypeID == 59;    // New Opportunity (in both flat and denormalized structures)
        }

        /// <summary>
        /// Is this a standard ODBC history that records a change
        /// in the stage of an Opportunity
        /// </summary>
        public bool isOpportunityStageChange (AH.History _History)
        {
            return _History.HistoryTypeID == 61;
        }

        /// <summary>
        /// Is this a standard ODBC history that records a change
        /// in the status of an Opportunity?
        /// </summary>
        public bool isOpportunityStatusChange (AH.History _History)
        {
            return _History.HistoryTypeID == 57
                || _History.HistoryTypeID == 58
                || _History.HistoryTypeID == 60
                || _History.HistoryTypeID == 66;
        }
        public bool isOpportunityStatusChangeOrNewOpportunity(AH.History _History)
        {
            return _History.HistoryTypeID == 57
                || _History.HistoryTypeID == 58
                || _History.HistoryTypeID == 60
                || _History.HistoryTypeID == 59
                || _History.HistoryTypeID == 66;
        }

        /// <summary>
        /// Is this a standard ODBC history that records the creation of an Opportunity?
        /// </summary>
        public bool isNewOpportunity (AH.History _History)
        {
            return _History.HistoryTypeID == 59;
        }

        /// <summary>
        /// Is this a standard ODBC history the records a change in access permissions?
        /// </summary>
        public bool isAccessChanged (AH.History _History)
        {
            return _History.HistoryTypeID == 18;
        }

        /// <summary>
        /// Get a history type by giving its corresponding activity type and result
        /// </summary>
        /// <param name="_HistoryResult">The result of the history to find (for example: Not Interested)</param>
        /// <returns>The history type found, or null if not found</returns>
        public AH.HistoryType GetHistoryType(string _HistoryResult)
        {
            return actfwk.Histories.GetHistoryType(_HistoryResult);
        }

        /// <summary>
        /// Get a history type by giving its corresponding activity type and result
        /// </summary>
        /// <param name="_ActivityType">The activity type of the corresponding history type</param>
        /// <param name="_Result">The result of the history to find (for example: Not Interested)</param>
        /// <returns>The history type found, or null if not found</returns>
        public AH.HistoryType GetHistoryType(AAct.ActivityType _ActivityType, string _Result)
        {
            //Get a list of all possible history types for the activity type
            AH.HistoryType[] types;
            types = actfwk.Histories.GetHistoryTypes(_ActivityType, true);

            //Go through the list searching for one matching the given result
            foreach (AH.HistoryType type in types)
            {
                // The comparison ignores case but depends on culture, because it uses ToLower. A
                // null _Result throws.
                if (type.Name.ToLower() == _Result.ToLower())
                    return type;
            }
            return null;
        }

        /// <summary>
        /// Get the default history type for a given activity type
        /// </summary>
        /// <param name="_StandardType">The standard type to use</param>
        /// <returns>The history type or null if not found</returns>
        public AH.HistoryType GetDefaultHistoryType(A.Activities.StandardActivityType _StandardType)
        {
            return this.GetDefaultHistoryType(actfwk.Activities.GetActivityType(_StandardType));
        }

        /// <summary>
        /// Get the default history type for a given activity type
        /// </summary>
        /// <param name="_ActivityType">The activity type to use</param>
        /// <returns>The history type or null if not found</returns>
        public AH.HistoryType GetDefaultHistoryType(AAct.ActivityType _ActivityType)
        {
            // Returns null when the activity type is null. The overload that takes a standard type
            // relies on this when the lookup finds nothing.
            if (_ActivityType == null) return null;
            AH.HistoryType[] types;
            types = actfwk.Histories.GetHistoryTypes(_ActivityType, true);
            foreach (AH.HistoryType type in types)
            {
                // Returns the first default type found in the order the framework lists them.
                if (type.IsDefault)
                    return type;
            }
            return null;
        }

        /// <summary>
        /// Get the completed/cleared history type for a given activity type
        /// </summary>
        /// <param name="_ActivityType">The activity type to use</param>
        /// <returns>The history type or null if not found</returns>
        public AH.HistoryType GetCompletedHistoryType(AAct.ActivityType _ActivityType)
        {
            if (_ActivityType == null) return null;
            AH.HistoryType[] types;
            types = actfwk.Histories.GetHistoryTypes(_ActivityType, true);
            foreach (AH.HistoryType type in types)
            {
                // Returns the first type found whose clear type is Completed.
                if (type.ClearType == AH.HistoryClearType.Completed)
                    return type;
            }
            return null;
        }

        /// <summary>
        /// Get the non-completed/non-cleared history type for a given activity type
        /// </summary>
        /// <param name="_ActivityType">The activity type to use</param>
        /// <returns>The history type or null if not found</returns>
        public AH.HistoryType GetNotCompletedHistoryType(AAct.ActivityType _ActivityType)
        {
            if (_ActivityType == null) return null;
            AH.HistoryType[] types;
            types = actfwk.Histories.GetHistoryTypes(_ActivityType, true);
            foreach (AH.HistoryType type in types)
            {
                if (type.ClearType == AH.HistoryClearType.NotClear)
                    return type;
            }
            return null;
        }

        #endregion


        #region "Library Documents"

        /// <summary>
        /// Get exiting Library Document history for a contact that matches a 
        /// given filename. Can also specify matching with just end of filename
        /// </summary>
        /// <param name="_Contact">The contact to look for histories against</param>
        /// <param name="_Filename">The name of the file to attach.  Caller is responsible for checking existence of file before calling this method if required.</param>
        /// <param name="contains">Whether matching is based on first chars matching or whether chars can appear anywhere in filename</param>
        /// <returns>History object if found</returns>
        public AH.History GetLibraryDocument (AC.Contact _Contact, string _Filename, bool endsWith = false, bool contains = false, bool startsWith = false)
        {
            // No date or Regarding filter is used, so every Library Document history of the
            // contact is searched, newest first. The first match wins.
            AH.HistoryList _Histories = GetContactHistories(_Contact, new List<AH.HistoryType> { GetHistoryType("Library Document") });
            if (_Histories != null && _Histories.Count > 0)
            {
                string _FileWithOutExtenstion = Path.GetFileNameWithoutExtension(_Filename);
                string _Extension = Path.GetExtension(_Filename);

                foreach (AH.History _History in _Histories)
                {
                    if (_History.HasAttachment && !String.IsNullOrWhiteSpace(_History.AttachmentFileName))
                    {
                        string _filenameWithoutExtenstion = Path.GetFileNameWithoutExtension(_History.AttachmentFileName);
                        string _filenameExtenstion = Path.GetExtension(_History.AttachmentFileName);

                        // A blank extension in the search name matches any attachment extension. A
                        // given extension must match, ignoring case. Only the contains test
                        // ignores case on the base name, while endsWith and startsWith are
                        // case-sensitive.
                        if ((contains) && (_filenameWithoutExtenstion.ToUpper().Contains(_FileWithOutExtenstion.ToUpper()) && (String.IsNullOrWhiteSpace(_Extension) || _filenameExtenstion.Equals(_Extension, StringComparison.OrdinalIgnoreCase))))
                        {
                            return _History;
                        }
                        if ((endsWith) && (_filenameWithoutExtenstion.EndsWith(_FileWithOutExtenstion) && (String.IsNullOrWhiteSpace(_Extension) || _filenameExtenstion.Equals(_Extension, StringComparison.OrdinalIgnoreCase))))
                        {
                            return _History;
                        }
                        if ((startsWith) && (_filenameWithoutExtenstion.StartsWith(_FileWithOutExtenstion) && (String.IsNullOrWhiteSpace(_Extension) || _filenameExtenstion.Equals(_Extension, StringComparison.OrdinalIgnoreCase))))
                        {
                            return _History;
                        }
                        // An exact match, ignoring case, is tried only when no partial-match flag
                        // is set. When several flags are set, they are tried in order: contains,
                        // endsWith, startsWith.
                        if ((!endsWith && !contains && !startsWith) && _filenameWithoutExtenstion.Equals(_FileWithOutExtenstion, StringComparison.OrdinalIgnoreCase) && (String.IsNullOrWhiteSpace(_Extension) || _filenameExtenstion.Equals(_Extension, StringComparison.OrdinalIgnoreCase)))
                        {
                            return _History;
                        }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Get exiting Library Document history for a group that matches a 
        /// given filename. Can also specify matching with just end of filename
        /// </summary>
        /// <param name="_Group">The group to look for histories against</param>
        /// <param name="_Filename">The name of the file to attach.  Caller is responsible for checking existence of file before calling this method if required.</param>
        /// <param name="contains">Whether matching is based on first chars matching or whether chars can appear anywhere in filename</param>
        /// <returns>History object if found</returns>
        public AH.History GetLibraryDocument(AG.Group _Group, string _Filename, bool endsWith = false, bool contains = false)
        {
            AH.HistoryList _Histories = this.GetGroupHistories(_Group,
                AEn.AggregationType.Top_Level,
                new List<AH.HistoryType> { this.GetHistoryType("Library Document") });

            if (_Histories != null && _Histories.Count > 0)
            {
                // Group matching uses the display name against the file name with its path
                // removed, not the stored attachment file name.
                string _FileNameWithoutPath = Path.GetFileName(_Filename);

                foreach (AH.History _History in _Histories)
                {
                    if (_History.HasAttachment && !String.IsNullOrWhiteSpace(_History.AttachmentDisplayName))
                    {
                        if (contains)
                        {
                            //assumption - the full filename (with path) given
                            string _FileWithOutExtenstion = Path.GetFileNameWithoutExtension(_Filename).ToLower();
                            string _Extension = Path.GetExtension(_Filename).ToLower();
                            string _attachmentDisplayName = _History.AttachmentDisplayName.ToLower();

                            // With contains, the display name must hold the base name and end with
                            // the extension, both lowercased. If the name has no extension,
                            // EndsWith("") is always true.
                            if (_attachmentDisplayName.Contains(_FileWithOutExtenstion) && (_attachmentDisplayName.EndsWith(_Extension)))
                                return _History;
                        }
                        if (endsWith && _History.AttachmentDisplayName.EndsWith(_FileNameWithoutPath))
                        {
                            return _History;
                        }
                        // When endsWith is false, an exact, case-sensitive name match is also
                        // tried, whether or not contains is set.
                        if (!endsWith && _History.AttachmentDisplayName == _FileNameWithoutPath)
                        {
                            return _History;
                        }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Get exiting Library Document history for an opportunity that matches a 
        /// given filename.
        /// </summary>
        /// <param name="_Opportunity">The Opportunity to look for histories against</param>
        /// <param name="_Filename">The name of the file to attach.  Caller is responsible for checking existence of file before calling this method if required.</param>
        /// <param name="_AggregationType">Whether to aggregate histories from group, company, and contact</param>
        /// <returns>History object if found</returns>
        public AH.History GetLibraryDocument(AOpp.Opportunity _Opportunity, string _Filename, AEn.AggregationType _AggregationType = AEn.AggregationType.Top_Level)
        {
            AH.HistoryList _Histories = this.GetOpportunityHistories(_Opportunity, _AggregationType,
                new List<AH.HistoryType> { this.GetHistoryType("Library Document") });

            if (_Histories != null && _Histories.Count > 0)
            {
                foreach (AH.History _History in _Histories)
                {
                    // This is an exact, case-sensitive comparison with the whole string passed in,
                    // including any path.
                    if (_History.HasAttachment && _History.AttachmentFileName == _Filename)
                    {
                        return _History;
                    }
                }
            }
            return null;
        }


        /// <summary>
        /// Get the library document histories for a given Contact
        /// </summary>
        /// <param name="_Contact">The Contact for the I want to find the library documents for</param>
        /// <returns>A list of AH.History objects representing Library Documents attached to Contact</returns>
        public AH.HistoryList GetLibraryDocuments(AC.Contact _Contact)
        {
            return GetContactHistories(_Contact, new List<AH.HistoryType> { GetHistoryType("Library Document") });
        }

        /// <summary>
        /// Get the library document histories for a given Company
        /// </summary>
        /// <param name="_Group">The Company I want to find the library documents for</param>
        /// <param name="_AggregationType">Whether to aggregate Histories from group, opportunity, and contact</param>
        /// <returns>A list of AH.History objects representing Library Documents attached to Company</returns>
        public AH.HistoryList GetLibraryDocuments(ACo.Company _Group, AEn.AggregationType _AggregationType = AEn.AggregationType.Top_Level)
        {
            return this.GetCompanyHistories(_Group, _AggregationType, new List<AH.HistoryType> { GetHistoryType("Library Document") });
        }

        /// <summary>
        /// Get the library document histories for a given Group
        /// </summary>
        /// <param name="_Group">The Group I want to find the library documents for</param>
        /// <param name="_AggregationType">Whether to aggregate Histories from group, opportunity, and contact</param>
        /// <returns>A list of AH.History objects representing Library Documents attached to Group</returns>
        public AH.HistoryList GetLibraryDocuments(AG.Group _Group, AEn.AggregationType _AggregationType = AEn.AggregationType.Top_Level)
        {
            return this.GetGroupHistories(_Group, _AggregationType, new List<AH.HistoryType> { GetHistoryType("Library Document") });
        }

        /// <summary>
        /// Get the library document histories for a given Opportunity
        /// </summary>
        /// <param name="_Opportunity">The Opportunity I want to find the library documents for</param>
        /// <param name="_AggregationType">Whether to aggregate Histories from group, company, and contact</param>
        /// <returns>A list of AH.History objects representing Library Documents attached to Opportunity</returns>
        public AH.HistoryList GetLibraryDocuments(AOpp.Opportunity _Opportunity, AEn.AggregationType _AggregationType = AEn.AggregationType.Top_Level)
        {
            return this.GetOpportunityHistories(_Opportunity, _AggregationType, new List<AH.HistoryType> { GetHistoryType("Library Document") });
        }


        /// <summary>
        /// Create an Library Document history and attach a file to it.
        /// </summary>
        /// <param name="_Contact">Used when the histroy is created against a Contact</param>
        /// <param name="_Company">Used when the histroy is created against a Company</param>
        /// <param name="_Group">Used when the histroy is created against a Group</param>
        /// <param name="_Opportunity">Used when the histroy is created against a Opportunity</param>
        /// <param name="_AttachmentFilename">The name of the file to attach.  Check existence of file before calling this method</param>
        /// <param name="_AttachAsShortcut">Attach the file as a shortcut (URL, internal link such as new contact, etc)</param>
        /// <param name="_DeleteFileAfterwards">If the file was stored on the file system (eg user's %temp% folder) set to true to delete</param>
        /// <param name="regarding">The title of the history (optional).</param>
        /// <returns>The Library Document history created.</returns>
        public AH.History NewLibraryDocument(
            AC.Contact _Contact,
            ACo.Company _Company,
            AG.Group _Group,
            AOpp.Opportunity _Opportunity,
            string _AttachmentFilename,
            bool _AttachAsShortcut,
            bool _DeleteFileAfterwards = false,
            string regarding = "")
        {
            // There is no record manager argument, so the current user owns the history. Each
            // entity given adds its own list, and a null entity leaves that list null.
            AH.History _History = this.NewHistory(GetHistoryType("Library Document"),
                DateTime.Now,
                0,
                regarding,
                String.Empty,
                false,
                _AttachmentFilename,
                _AttachAsShortcut,
                _Contact == null ? null : actfwk.Contacts.GetContactAsContactList(_Contact),
                _Company == null ? null : actfwk.Companies.GetCompanyAsCompanyList(_Company),
                _Group == null ? null : actfwk.Groups.GetGroupAsGroupList(_Group),
                _Opportunity == null ? null : actfwk.Opportunities.GetOpportunityAsOpportunityList(_Opportunity)
                );

            // A shortcut attachment still points at the original file, so the file is deleted only
            // when it was copied as an attachment. Errors during the delete are ignored, and the
            // history is returned either way.
            if (_DeleteFileAfterwards == true && _AttachAsShortcut == false)
            {
                try
                {
                    File.Delete(_AttachmentFilename);
                }
                catch { }
            }
            return _History;
        }

        /// <summary>
        /// Create an Library Document history and attach a file to it.
        /// </summary>
        /// <param name="entity">Create the history against the entity associated with this Act! form</param>
        /// <param name="attachmentFilename">The name of the file to attach.  Check existence of file before calling this method</param>
        /// <param name="attachAsShortcut">Override the default and attach the file as a shortcut (URL, internal link such as new contact, etc)</param>
        /// <param name="deleteFileAfterAttaching">If the file was stored on the file system (eg user's %temp% folder) set to true to delete</param>
        public AH.History NewLibraryDocument(
            MutableEntity entity,
            string attachmentFilename,
            bool attachAsShortcut = false,
            bool deleteFileAfterAttaching = false)
        {
            // Returns null without creating anything when no entity is given.
            if (entity != null)
            {
                //Create the new history
                AH.History result = this.NewHistory(GetHistoryType("Library Document"),
                    _StartTime: DateTime.Now,
                    _DurationMinutes: 0,
                    _Regarding: String.Empty,
                    _Details: String.Empty,
                    _IsPrivate: false,
                    _AttachmentFilename: attachmentFilename,
                    _AttachAsShortcut: attachAsShortcut,
                    _Contacts: entity is AC.Contact ? actfwk.Contacts.GetContactAsContactList(entity as AC.Contact) : null,
                    _Companies: entity is ACo.Company ? actfwk.Companies.GetCompanyAsCompanyList(entity as ACo.Company) : null,
                    _Groups: entity is AG.Group ? actfwk.Groups.GetGroupAsGroupList(entity as AG.Group) : null,
                    _Opportunities: entity is AOpp.Opportunity ? actfwk.Opportunities.GetOpportunityAsOpportunityList(entity as AOpp.Opportunity) : null
                    );

                if (deleteFileAfterAttaching == true && attachAsShortcut == false)
                {
                    try
                    {
                        File.Delete(attachmentFilename);
                    }
                    catch { }
                }

                return result;
            }
            else return null;
        }

        /// <summary>
        /// Create an Library Documents history and attach a file to it.
        /// </summary>
        /// <param name="entities">Create the history against the entities associated with this Act! form</param>
        /// <param name="attachmentFilename">The name of the file to attach.  Check existence of file before calling this method</param>
        /// <param name="attachAsShortcut">Override the default and attach the file as a shortcut (URL, internal link such as new contact, etc)</param>
        /// <param name="deleteFileAfterAttaching">If the file was stored on the file system (eg user's %temp% folder) set to true to delete</param>
        public AH.History NewLibraryDocument(
            MutableEntityList entities,
            string attachmentFilename,
            bool attachAsShortcut = false,
            bool deleteFileAfterAttaching = false)
        {
            if (entities != null)
            {
                AH.History result = this.NewHistory(GetHistoryType("Library Document"),
                _StartTime: DateTime.Now,
                _DurationMinutes: 0,
                _Regarding: String.Empty,
                _Details: String.Empty,
                _IsPrivate: false,
                _AttachmentFilename: attachmentFilename,
                _AttachAsShortcut: attachAsShortcut,
                _Contacts: entities is AC.ContactList ? (AC.ContactList)entities : null,
                _Companies: entities is ACo.CompanyList ? (ACo.CompanyList)entities : null,
                _Groups: entities is AG.GroupList ? (AG.GroupList)entities : null,
                _Opportunities: entities is AOpp.OpportunityList ? (AOpp.OpportunityList)entities : null
                );

                if (deleteFileAfterAttaching == true && attachAsShortcut == false)
                {
                    try
                    {
                        File.Delete(attachmentFilename);
                    }
                    catch { }
                }

                return result;
            }
            else return null;
        }


        #endregion

        /// <summary>
        /// Fetch the value of a specific field in a supplied History object
        /// </summary>
        /// <param name="history"></param>
        /// <param name="fieldName"></param>
        /// <returns></returns>
        public string GetField_String(AH.History history, string fieldName)
        {
            string result = String.Empty;

            // Names are matched exactly and are case-sensitive. An unknown name gives an empty
            // string. "Duration" and "Time and Duration String" return the same value. Dates and
            // times use the current culture's short format.
            switch (fieldName)
            {
                case "Activity Type":
                    result = history.HistoryType.ActivityTypeName;
                    break;

                case "Create Date":
                    result = history.CreateDate.ToShortDateString();
                    break;

                case "Details":
                    result = history.Details;
                    break;

                case "Duration":
                    result = history.Duration;
                    break;

                case "Edit Date":
                    result = history.EditDate.ToShortDateString();
                    break;

                case "End Date":
                    result = history.EndTime.ToShortDateString();
                    break;

                case "End Time":
                    result = history.EndTime.ToShortTimeString();
                    break;

                case "Regarding":
                    result = history.Regarding;
                    break;

                case "Record Manager":
                    result = history.ManageUserName;
                    break;

                case "Start Date":
                    result = history.StartTime.ToShortDateString();
                    break;

                case "Start Time":
                    result = history.StartTime.ToShortTimeString();
                    break;

                case "Time and Duration String":
                    result = history.Duration;
                    break;

                case "Type":
                    result = history.HistoryType.Name;
                    break;

            }

            return result;
        }

        /// <summary>
        /// The the "From" and "To" values from the Details of an ODBC-format
        /// Change History record
        /// </summary>
        internal static bool ExtractFieldChangeValues(string text, out string from, out string to)
        {
            // Both outputs are set before any early return, as an out parameter must be, so
            // callers always see null on failure.
            from = to = null;
            if (String.IsNullOrEmpty(text))
                return false;

            // The details are expected to hold two quoted values, as in: changed from "A" to "B".
            // Four quote characters are needed, and fewer makes the method return false with both
            // outputs null.
            int index = text.IndexOf('"');
            if (index == -1)
                return false;
            // Each search starts one character past the previous quote. Starting at the quote
            // itself would find that same quote again.
            int index2 = text.IndexOf('"', index + 1);
            if (index2 == -1)
                return false;
            int index3 = text.IndexOf('"', index2 + 1);
            if (index3 == -1)
                return false;
            int index4 = text.IndexOf('"', index3 + 1);
            if (index4 == -1)
                return false;

            // For the text x"Open"y"Won", index=1 and index2=6, so from = Substring(2, 4) =
            // "Open". Likewise to = "Won".
            from = text.Substring(index + 1, index2-index - 1);
            to = text.Substring(index3 + 1, index4 - index3 - 1);

            // A value of the form "Process/Stage" is cut down to the stage name alone. A value
            // without '/' is kept whole.
            if (!String.IsNullOrWhiteSpace(from))
            {
                string p, s;
                if (SeparateProcessAndStageNames(from, out p, out s))
                    from = s;
            }
            if (!String.IsNullOrWhiteSpace(to))
            {
                string p, s;
                if (SeparateProcessAndStageNames(to, out p, out s))
                    to = s;
            }
            return true;
        }

        /// <summary>
        /// Splits on the first '/' only, so "Sales/Stage/A" gives process "Sales" and stage
        /// "Stage/A". Returns true only when both parts exist. A text with no '/' leaves stageName
        /// null and returns false. A null argument would throw, so callers check for blank text
        /// before calling.
        /// </summary>
        internal static bool SeparateProcessAndStageNames(string processAndStage, out string processName, out string stageName)
        {
            processName = stageName = null;
            string[] split = processAndStage.Split(new char[] { '/' }, 2);
            if (split.Length > 0)
                processName = split[0];
            if (split.Length > 1)
                stageName = split[1];
            return processName != null && stageName != null;
        }


        //Note that sometimes these standard HistoryTypeIds appear to be different.
        //The following worked for PrinoLio running against a standard sample database,
        //but IDs like 66048 worked when the process was invoked from Compare to ACT
        public static int TypeId_OpportunityInactive = 60;
        public static int TypeId_OpportunityOpened = 66;
        public static int TypeId_OpportunityLost = 58;
        public static int TypeId_OpportunityStageUpdate = 61;
        public static int TypeId_OpportunityWon = 57;

    }
}
