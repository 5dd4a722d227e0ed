// Stand-in for Oracle.ManagedDataAccess (ODP.NET managed driver), which is not served for net48.
// Only the members src/BD/ABD_O.vb calls. The Oracle classes hand on to System.Data.SqlClient,
// so ABD_O's queries run against the SQL Server named by the settings (ABD_O takes its connection
// string from appsettings.json, like ABD).
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;

namespace Oracle.ManagedDataAccess.Client
{
    public sealed class OracleConnection
    {
        internal readonly SqlConnection Conexion;

        public OracleConnection() { Conexion = new SqlConnection(); }
        public OracleConnection(string connectionString) { Conexion = new SqlConnection(connectionString); }

        public string ConnectionString
        {
            get { return Conexion.ConnectionString; }
            set { Conexion.ConnectionString = value; }
        }
        public ConnectionState State { get { return Conexion.State; } }
        public void Open() { Conexion.Open(); }
        public void Close() { Conexion.Close(); }
    }

    public sealed class OracleDataAdapter
    {
        private readonly SqlDataAdapter adaptador;

        public OracleDataAdapter(string selectCommandText, OracleConnection selectConnection)
        {
            adaptador = new SqlDataAdapter(selectCommandText, selectConnection.Conexion);
        }
        public int Fill(DataTable dataTable) { return adaptador.Fill(dataTable); }
    }

    public sealed class OracleConnectionStringBuilder : DbConnectionStringBuilder
    {
    }
}

namespace Oracle.ManagedDataAccess.Types
{
    // ABD_O.vb imports this namespace but uses none of its types; one type makes it resolve.
    public struct OracleDecimal
    {
    }
}
