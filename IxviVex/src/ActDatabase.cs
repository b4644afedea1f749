/*
 * Wraps an ActFramework instance to report facts about its open database: whether it is a
 * subscriber copy, its lock state, and who is logged in. The framework passed to the constructor
 * is kept and shared by every member. Apart from Version and actMinDate, each property queries the
 * framework anew on every read, so nothing is cached and repeated reads can differ. The lock
 * checks build on one another: each of isDBLocked, isDBUnlocked and isDBLockPending goes through
 * GetDBLockStatus and then GetDBLockInfo.
 */
using System;
using System.Text;
using Act.Framework;

namespace IxviVex
{
    public class ActDatabase
    {
        ActFramework actfwk;
        public Assembly Version { get; private set; }

        public bool isRemoteDatabase
        {
            get { return actfwk.ActDatabase.IsSubscriber; }
        }

        /// <summary>
        /// Fixed date of 1 January 1900, independent of any database instance.
        /// </summary>
        public static DateTime actMinDate
        {
            get { return new DateTime(1900, 01, 01); }
        }

        public ActDatabase(ActFramework actFwk)
        {
            actfwk = actFwk;
            // The schema version is read only here, so Version reflects the database as it was
            // when this object was created.
            var schemaV = actfwk.ActDatabase.SchemaVersion;
            Version = new Assembly(schemaV);
        }

        public bool IsRemoteDB {
            get { return actfwk.ActDatabase.IsSubscriber; }
        }

        public bool CanLockImmediately {
            get { return actfwk.Database.CanILockImmediately(); }
        }

        public int NumberOfLoggedInUsers {
            get {
                return actfwk.ActDatabase.GetActiveUsersCount();
            }
        }

        public string LoggedInUserNames {
            get {
                StringBuilder sb = new StringBuilder();
                // Names come one per line with a trailing newline. When GetSessionUsers returns
                // null or no users, the result is an empty string.
                var users = GetLoggedInUsers;
                if(users != null)
                {
                    foreach(var user in users)
                    {
                        sb.AppendLine(user.UserName);
                    }
                }
                return sb.ToString();
            }
        }
        public string OtherLoggedInUserNames {
            get {
                StringBuilder sb = new StringBuilder();
                var users = GetLoggedInUsers;
                if (users != null)
                {
                    foreach (var user in users)
                    {
                        // Users are matched by ID, not name, so only sessions of the current
                        // user's ID are left out.
                        if(user.UserId != actfwk.CurrentUser.ID)
                            sb.AppendLine(user.UserName);
                    }
                }
                return sb.ToString();
            }
        }

        public Act.Framework.ActDatabase.SessionUser[] GetLoggedInUsers {
            get {
                return actfwk.ActDatabase.GetSessionUsers();   
            }
        }
        public Act.Framework.ActDatabase.DatabaseLockInformation GetDBLockInfo {
            get {
                return actfwk.ActDatabase.RetrieveDatabaseLockInfo();
            }
        }
        public DatabaseLockType GetDBLockStatus {
            get {
                // Each read fetches fresh lock information, so checking two of the isDB properties
                // in a row may see two different states.
                return GetDBLockInfo.LockType;
            }
        }
        public bool isDBLocked
        {
            get { return GetDBLockStatus == DatabaseLockType.Locked; }
        }

        public bool isDBUnlocked
        {
            get { return GetDBLockStatus == DatabaseLockType.Unlocked; }
        }

        public bool isDBLockPending
        {
            get { return GetDBLockStatus == DatabaseLockType.LockPending; }
        }
    }
}
