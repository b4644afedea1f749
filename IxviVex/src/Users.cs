using System;
using System.Linq;

namespace IxviVex
{
    /// <summary>
    /// Wraps the framework's user lookups and role checks for the add-in.
    /// </summary>
    public class Users
    {
        ActLibrary ac;
        Act.Framework.ActFramework actfwk;

        public Users(ActLibrary actLibrary)
        {
            ac = actLibrary;
            actfwk = ac.actfwk;
        }
        /// <summary>
        /// Returns the Act Contact record for the specified user, defaulting to the current user
        /// </summary>
        /// <param name="user"></param>
        /// <returns></returns>
        public Act.Framework.Contacts.Contact GetMyRecord(Act.Framework.Users.User user = null)
        {
            if (user == null)
                return GetMyRecord(actfwk.CurrentUser);
            else
                return user.Contact;
        }

        /// <summary>
        /// Helper to get an Act User object by the user's ID
        /// </summary>
        /// <param name="userId">The User's ID</param>
        /// <returns>Returns the full Act User Object for the specified user. May be null if not found</returns>
        public Act.Framework.Users.User getUser(Guid userId)
        {
            return actfwk.Users.GetUser(userId);
        }

        /// <summary>
        /// Tries the login name first. The display name is used when the login name is blank, or
        /// when the login lookup fails and checkBothNames is true; otherwise the result is null.
        /// </summary>
        public Act.Framework.Users.User getUser(string loginName, string displayName = null, bool checkBothNames = false)
        {
            if (!string.IsNullOrWhiteSpace(loginName))
            {
                // try and get the user by the load in name
                var user = actfwk.Users.GetUser(loginName);
                if (user != null)
                    return user;

                // if it was not found, get by the display name
                if (user == null && checkBothNames)
                    return getUserFromDisplayName(displayName);
            }
            else if (!string.IsNullOrWhiteSpace(displayName))
                return getUserFromDisplayName(displayName);

            return null;
        }

        /// <summary>
        /// Compares display names case-insensitively, skips users with no display name, and returns
        /// the first match.
        /// </summary>
        private Act.Framework.Users.User getUserFromDisplayName(string displayName)
        {
            if (!string.IsNullOrWhiteSpace(displayName))
                return actfwk.Users.Users.FirstOrDefault(x => x.DisplayName != null && x.DisplayName.Equals(displayName, StringComparison.OrdinalIgnoreCase));
            else
                return null;
        }

        /// <summary>
        /// Only active users are considered. A user matches when their role is in the given array;
        /// a null array throws.
        /// </summary>
        public Act.Framework.Users.User[] GetUsers(Act.Framework.Roles.Role[] roles)
        {
            var rolesList = roles.ToList();
            return actfwk.Users.ActiveUsers.Where(x => rolesList.Contains(x.Role)).ToArray();
        }

        /// <summary>
        /// Role checks compare against the framework's role objects by equality; a null user means
        /// the current user.
        /// </summary>
        public bool isAdimistrator(Act.Framework.Users.User user = null)
        {
            user = user ?? actfwk.CurrentUser;
            return user.Role == actfwk.Roles.Role_Administrator;
        }
        public bool isAdimistratorOrManager(Act.Framework.Users.User user = null)
        {
            user = user ?? actfwk.CurrentUser;
            return (user.Role == actfwk.Roles.Role_Administrator || user.Role == actfwk.Roles.Role_Manager);
        }
    }
}
