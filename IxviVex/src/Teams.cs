/*
 * Looks up teams and team membership through the Act framework held by the ActLibrary; teams are
 * matched by exact, case-sensitive name, and a membership check returns false when the named team
 * is not found.
 */
namespace IxviVex
{
    public class Teams
    {
        ActLibrary ac;
        Act.Framework.ActFramework actfwk;

        public Teams(ActLibrary actLibrary)
        {
            ac = actLibrary;
            actfwk = ac.actfwk;
        }

        public Act.Framework.Teams.Team getTeam(string teamName)
        {
            var teams = actfwk.Teams.Teams;
            // Linear scan, where the first team whose name matches exactly wins, and null is
            // returned when none does.
            foreach (var team in teams)
            {
                if (team.Name == teamName)
                    return team;
            }
            return null;
        }

        public Act.Framework.Teams.Team[] GetMyTeams(Act.Framework.Users.User user = null)
        {
            // A null user means the framework's current user.
            if (user == null) user = ac.actfwk.CurrentUser;
            return actfwk.Teams.GetUsersTeams(user);
        }

        public bool isUserInTeam(Act.Framework.Users.User _User, string _TeamName)
        {
            var team = getTeam(_TeamName);
            return isUserInTeam(_User, team);
        }

        public bool isUserInTeam(Act.Framework.Users.User user, Act.Framework.Teams.Team team)
        {
            if (team == null)
                return false;
            return team.ContainsUser(user);
        }
    }
}
