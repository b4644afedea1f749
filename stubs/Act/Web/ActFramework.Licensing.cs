// Stand-in for the Act! SDK (Act.Framework.ActFramework): the members the licensing library reads by late binding
// when the host hands it the framework (database names, the data connection).
using System.Data.SqlClient;

namespace Act.Framework
{
    public partial class ActFramework
    {
        /// <summary>The framework answers at once; nothing is pending.</summary>
        public bool IsResponseReady => true;

        public bool IsSqlServerConnection => true;

        public bool UseMasterDatabase => false;

        public string MasterDatabase => CurrentDatabase;

        public string DefaultDatabase => CurrentDatabase;

        public string DatabaseName => CurrentDatabase;

        /// <summary>The database connection; its connection string names the current database on this machine.</summary>
        public DataConnection DataConnection => dataConnection ?? (dataConnection = new DataConnection(CurrentDatabase));

        DataConnection dataConnection;
    }

    public class DataConnection
    {
        readonly SqlConnection connection;

        internal DataConnection(string database)
        {
            connection = new SqlConnection(new SqlConnectionStringBuilder { DataSource = "127.0.0.1", InitialCatalog = database, IntegratedSecurity = true, ConnectTimeout = 1 }.ConnectionString);
        }
    }
}
