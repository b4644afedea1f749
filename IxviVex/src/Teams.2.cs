/*
 * Looks up teams by name and checks whether a user belongs to one, using the framework taken from
 * the ActLibrary passed to the constructor. The name-based membership check resolves the team
 * first and then calls the Team overload, so an unknown name gives false rather than a null
 * dereference.
 */
using Act.Framework;
using Act.Framework.Contacts;
using Act.Framework.Roles;
using Act.Framework.Teams;
using Act.Framework.Users;
using Act.UI.Core;
using DevComponents.DotNetBar;

namespace IxviVex
{
    public class Teams
    {
        private ActLibrary ac;
        private ActFramework actfwk;

        public Teams(ActLibrary actLibrary)
        {
            ac = actLibrary;
            actfwk = ac.actfwk;

        }

        /// <summary>
        /// Scans every team with an ordinal, case-sensitive comparison and returns the first match,
        /// or null when none matches.
        /// </summary>
        public Team getTeam(string teamName)
        {
            Team[] teams = actfwk.Teams.Teams;
            Team returnTeam = null;

            foreach (Team team in teams)
            {
                if (team.Name == teamName)
                {
                    returnTeam = team;
                    break;
                }
            }

            return returnTeam;
        }

        /// <summary>
        /// A null or omitted user means the framework's current user.
        /// </summary>
        public Team[] GetMyTeams(User user = null)
        {
            if (user == null)
            {
                user = actfwk.CurrentUser;
            }

            return actfwk.Teams.GetUsersTeams(user);
        }

        public bool isUserInTeam(User _User, string _TeamName)
        {
            Team team = getTeam(_TeamName);

            return isUserInTeam(_User, team);

        }

        /// <summary>
        /// A null team, such as getTeam returns for an unknown name, gives false without calling
        /// ContainsUser.
        /// </summary>
        public bool isUserInTeam(User user, Team team)
        {
            bool bProcess;

            if (team == null)
            {
                bProcess = false;
            }
            else
            {
                bProcess = team.ContainsUser(user);
            }
            return bProcess;

        }
    }
}
