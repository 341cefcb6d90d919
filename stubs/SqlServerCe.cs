// Stand-in for System.Data.SqlServerCe (SQL Server Compact, a Windows-only engine), with only the
// members that this repository calls. It hands on to MySql.Data against the MariaDB server that
// start-db.sh starts: "Data Source=<folder>\<name>.sdf;..." means the database <name> on the server
// and login of the SQLCE_SERVER setting; any other connection string goes to MySql.Data as it is.
using System.Text.RegularExpressions;
using MySql.Data.MySqlClient;

namespace System.Data.SqlServerCe
{
    public class SqlCeConnection : IDisposable
    {
        internal readonly MySqlConnection Inner = new MySqlConnection();

        public SqlCeConnection()
        {
        }

        public SqlCeConnection(string connectionString) => ConnectionString = connectionString;

        public string ConnectionString { get; set; }

        public ConnectionState State => Inner.State;

        public void Open()
        {
            var sdf = Regex.Match(ConnectionString, @"Data Source=(?:[^;]*[\\/])?([^\\/;]+)\.sdf", RegexOptions.IgnoreCase);
            var server = Environment.GetEnvironmentVariable("SQLCE_SERVER") ?? "Server=127.0.0.1;User Id=sqlce;Password=sqlce";
            Inner.ConnectionString = sdf.Success ? server + ";Database=" + sdf.Groups[1].Value : ConnectionString;
            Inner.Open();
            // MSSQL mode lets the given SQL keep its [bracketed] names; the server's strict mode stays.
            new MySqlCommand("SET SESSION sql_mode = CONCAT(@@sql_mode, ',MSSQL')", Inner).ExecuteNonQuery();
        }

        public void Close() => Inner.Close();

        public void Dispose() => Inner.Dispose();
    }

    public class SqlCeCommand
    {
        internal readonly MySqlCommand Inner = new MySqlCommand();
        private SqlCeConnection connection;

        public SqlCeConnection Connection
        {
            get { return connection; }
            set { connection = value; Inner.Connection = value.Inner; }
        }

        public string CommandText
        {
            get { return Inner.CommandText; }
            set { Inner.CommandText = value; }
        }

        public MySqlParameterCollection Parameters => Inner.Parameters;

        public int ExecuteNonQuery() => Inner.ExecuteNonQuery();

        public object ExecuteScalar() => Inner.ExecuteScalar();
    }
}
