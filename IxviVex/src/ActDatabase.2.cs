/*
 * Wraps an ActFramework instance to report on the open database: its schema version, whether it is
 * a subscriber copy, which users have sessions, and its lock state. The constructor reads the
 * schema version once and stores it. Every other property queries the framework again on each
 * read, so nothing else is cached.
 */
using System;
using System.Text;
using Act.Framework;

namespace IxviVex {
    public class ActDatabase {
        private Assembly myVersion;
        private ActFramework actfwk;

        public Assembly Version {
            private set => myVersion = value;
            get => myVersion;
        }

        /// <summary>
        /// Returns the same value as IsRemoteDB.
        /// </summary>
        public bool isRemoteDatabase {
            get {
                return actfwk.ActDatabase.IsSubscriber;
            }
        }

        public static DateTime actMinDate {
            get => new DateTime(1900, 1, 1);
        }

        /// <summary>
        /// The schema version is read only here, so Version does not follow later changes. The cast
        /// throws if SchemaVersion is not a string.
        /// </summary>
        public ActDatabase(ActFramework actFwk) {
            string tmpVersion;
            actfwk = actFwk;
            tmpVersion = (string)actfwk.ActDatabase.SchemaVersion;
            Version = new Assembly(tmpVersion);
        }

        public bool IsRemoteDB => actfwk.ActDatabase.IsSubscriber;

        public bool CanLockImmediately => actfwk.Database.CanILockImmediately();

        public int NumberOfLoggedInUsers => actfwk.ActDatabase.GetActiveUsersCount();

        /// <summary>
        /// Builds one line per session, each ending in a newline. It returns an empty string when
        /// the framework returns null or no sessions.
        /// </summary>
        public string LoggedInUserNames {
            get {
                StringBuilder sb = new StringBuilder();
                Act.Framework.ActDatabase.SessionUser[] users = GetLoggedInUsers;

                if (users != null) {
                    foreach (Act.Framework.ActDatabase.SessionUser u in users) {
                        sb.AppendLine(u.UserName);
                    }
                }

                return sb.ToString();
            }
        }

        /// <summary>
        /// Skips every session whose UserId matches the current user's ID. A user with several
        /// sessions is not deduplicated, so their name appears once per session.
        /// </summary>
        public string OtherLoggedInUserNames {
            get {
                StringBuilder sb = new StringBuilder();
                Act.Framework.ActDatabase.SessionUser[] users = GetLoggedInUsers;

                if (users != null) {
                    foreach (Act.Framework.ActDatabase.SessionUser u in users) {
                        if (u.UserId == actfwk.CurrentUser.ID) {
                            continue;
                        }

                        sb.AppendLine(u.UserName);
                    }
                }

                return sb.ToString();
            }
        }

        public Act.Framework.ActDatabase.SessionUser[] GetLoggedInUsers => actfwk.ActDatabase.GetSessionUsers();

        public Act.Framework.ActDatabase.DatabaseLockInformation GetDBLockInfo => actfwk.ActDatabase.RetrieveDatabaseLockInfo();

        /// <summary>
        /// Each flag below makes its own lock-info call. Two flags read in a row can therefore
        /// reflect different states if the lock changes in between.
        /// </summary>
        public DatabaseLockType GetDBLockStatus => GetDBLockInfo.LockType;

        public bool isDBLocked => GetDBLockStatus == DatabaseLockType.Locked;

        public bool isDBUnlocked => GetDBLockStatus == DatabaseLockType.Unlocked;

        public bool isDBLockPending => GetDBLockStatus == DatabaseLockType.LockPending;
    }
}
