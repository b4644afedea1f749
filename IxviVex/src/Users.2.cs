/*
 * Looks up Act! users and their contact records on the framework taken from the ActLibrary given
 * at construction. It also answers whether a user holds the administrator or manager role. Methods
 * that take an optional user fall back to the framework's current user when given null. User
 * lookups go first by login name and then, depending on the arguments, by a case-insensitive
 * display-name match over every user the framework lists.
 */
using System;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Security.Cryptography;
using System.Windows;

using Act.Framework;
using Act.Framework.Security;
using Act.Framework.Implements;
using Act.Framework.Contacts;
using Act.Framework.Custom;
using Act.Framework.Users;
using ArrayList = System.Collections.ArrayList;
using Byte = System.Byte;
using OleDbConnection = System.Data.OleDb.OleDbConnection;
using OleDbCommand = System.Data.OleDb.OleDbCommand;
using StreamReader = System.IO.StreamReader;
using DataTable = System.Data.DataTable;
using ConfigurationManager = System.Configuration.ConfigurationManager;
using Convert = System.Convert;
using Guid = System.Guid;
using Encoding = System.Text.Encoding;
using Array = System.Array;
using Contact = Act.Framework.Contacts.Contact;
using Regex = System.Text.RegularExpressions.Regex;
using String = System.String;
using Act.Framework.Roles;
using Act.UI.Core;

namespace IxviVex
{
    public class Users
    {
        /// <summary>
        /// Both fields are set once in the constructor, so each later call uses the framework the
        /// library held at that moment.
        /// </summary>
        private ActLibrary ac;
        private ActFramework actfwk;

        public Users(ActLibrary actLibrary)
        {
            ac = actLibrary;
            actfwk = ac.actfwk;
        }

        /// <summary>
        /// With no user it calls itself once with the framework's current user, so the result is
        /// the contact record linked to that user.
        /// </summary>
        public Contact GetMyRecord(User user = null)
        {
            if (user == null)
            {
                return GetMyRecord(actfwk.CurrentUser);
            }
            return user.Contact;
        }

        public User getUser(Guid userId)
        {
            return actfwk.Users.GetUser(userId);
        }

        /// <summary>
        /// A nonblank login name is looked up directly, and the display name is consulted only when
        /// that finds nothing and checkBothNames is true. A blank login name goes straight to the
        /// display-name lookup. For example, a login that matches no user, with checkBothNames
        /// false, gives null even when the display name would match.
        /// </summary>
        public User getUser(string loginName, string displayName = null, bool checkBothNames = false)
        {
            User user;
            // try GetUser 1st on loginName/ad id
            if (!string.IsNullOrWhiteSpace(loginName))
            {
                user = actfwk.Users.GetUser(loginName);
            }
            else
            {
                user = getUserFromDisplayName(displayName);
                if (user != null)
                {
                    return user;
                }
            }
            // if no User if found on loginName/ad id AND we're trying to check both names
            if (user == null && checkBothNames)
            {
                // try GetUser on display name
                // the user passed in may just be under a different name in their profile
                if (!string.IsNullOrWhiteSpace(displayName))
                {
                    user = getUserFromDisplayName(displayName);
                }
                else
                {
                    user = null;
                }

            }

            return user;
        }

        /// <summary>
        /// returns a user given a display name
        /// </summary>
        /// <param name="displayName"></param>
        /// <returns></returns>
        private User getUserFromDisplayName(string displayName)
        {
            // A blank name gives null without scanning. Otherwise it returns the first user, in
            // the framework's order, whose display name matches ignoring case; users with no
            // display name are skipped.
            if (!string.IsNullOrWhiteSpace(displayName))
            {
                return actfwk.Users.Users.Where(x => x.DisplayName != null && x.DisplayName.Equals(displayName, StringComparison.OrdinalIgnoreCase)).FirstOrDefault();
            }
            return null;
        }



        public bool isAdimistrator(User user = null)
        {
            if (user == null)
            {
                user = actfwk.CurrentUser;
            }


            // Only the administrator role counts here, so a manager gives false
            // (isAdimistratorOrManager accepts both).
            if (user.Role == actfwk.Roles.Role_Administrator)
            {
                return true;
            }

            return false;
        }

        public bool isAdimistratorOrManager(User user = null)
        {

            if (user == null)
            {
                user = actfwk.CurrentUser;
            }

            // Two roles pass, administrator and manager; every other role gives false.
            if (user.Role == actfwk.Roles.Role_Administrator || user.Role == actfwk.Roles.Role_Manager)
            {
                return true;
            }

            return false;

        }
    }
}
