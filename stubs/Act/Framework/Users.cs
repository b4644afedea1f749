// Stand-in for the Act! SDK (Act.Framework.Users, .Roles, .Teams), written from the plug-in's callers.
using System;
using System.Collections.Generic;
using System.Linq;
using Act.Framework.Contacts;
using Act.Framework.Roles;

namespace Act.Framework.Users
{
    public class User
    {
        readonly ActStore store;
        readonly Guid contactId;
        readonly Dictionary<string, object> properties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        internal readonly bool Active;
        internal readonly string Password;

        internal User(ActStore store, Guid id, string logOn, string name, Role role, Guid contactId, bool active, string password)
        {
            this.store = store; ID = id; UserLogOn = logOn; Name = name; Role = role; this.contactId = contactId; Active = active; Password = password;
        }

        public Guid ID { get; }
        public Guid UserId => ID;
        public Guid UID => ID;
        public string UserLogOn { get; }
        public string Name { get; }
        public string DisplayName => Name;
        public Role Role { get; }
        public Contact Contact => (Contact)store.Find(RecordType.Contact, contactId);

        /// <summary>Per-user settings, keyed by name and owner id.</summary>
        public object GetPropertyValue(string name, Guid ownerId)
        {
            lock (properties) return properties.TryGetValue(name + "|" + ownerId, out var v) ? v : null;
        }

        public void SetPropertyValue(string name, Guid ownerId, object value)
        {
            lock (properties) properties[name + "|" + ownerId] = value;
        }

        public override string ToString() => Name;
    }

    public class UserManager : FrameworkManager
    {
        internal UserManager(ActFramework fw) : base(fw) { }
        public IEnumerable<User> Users => Store.Users.ToList();
        public IEnumerable<User> ActiveUsers => Store.Users.Where(u => u.Active).ToList();
        public User GetUser(Guid id) => Store.Users.FirstOrDefault(u => u.ID == id);
        public User GetUser(string userLogOn) => Store.Users.FirstOrDefault(u => string.Equals(u.UserLogOn, userLogOn, StringComparison.OrdinalIgnoreCase));
    }
}

namespace Act.Framework.Roles
{
    public class Role
    {
        internal Role(string name) { Name = name; RoleID = Guid.NewGuid(); }
        public Guid RoleID { get; }
        public string Name { get; }
        public override string ToString() => Name;
    }

    /// <summary>The database's role objects; a user's Role is one of these instances.</summary>
    public class RoleManager : FrameworkManager
    {
        internal RoleManager(ActFramework fw) : base(fw) { }
        public Role Role_Administrator => Store.Roles["Administrator"];
        public Role Role_Manager => Store.Roles["Manager"];
        public Role Role_Standard => Store.Roles["Standard"];
    }
}

namespace Act.Framework.Teams
{
    public class Team
    {
        public string Name { get; set; }
        public Guid ID { get; set; }
        public bool ContainsUser(Users.User user) => false;
    }

    /// <summary>
    /// This stub keeps no teams: Teams and GetUsersTeams always return an empty array, GetTeam
    /// always returns null for any name, and Team.ContainsUser is always false, whereas Act!
    /// returns the teams defined in the open database.
    /// </summary>
    public class TeamManager : FrameworkManager
    {
        internal TeamManager(ActFramework fw) : base(fw) { }
        public Team[] Teams => new Team[0];
        public Team[] GetUsersTeams(Users.User user) => new Team[0];
        public Team GetTeam(string name) => null;
    }
}
