// STAND-IN for System.Data.OleDb (Mono's throws NotImplementedException): the members that 002 calls,
// compiled into its project, on the Access engine stand-in (stubs/AccessEngine).
using System.Data;
using AccessEngine;

namespace System.Data.OleDb
{
    public sealed class OleDbConnection
    {
        internal readonly AccessDatabase Database;

        public OleDbConnection(string connectionString)
        {
            Database = new AccessDatabase(connectionString);
        }
    }

    public sealed class OleDbCommand
    {
        public OleDbConnection Connection { get; set; }
        public CommandType CommandType { get; set; }
        public string CommandText { get; set; }
    }

    public sealed class OleDbDataAdapter
    {
        public OleDbCommand SelectCommand { get; set; }

        public int Fill(DataSet dataSet, string srcTable)
        {
            return SelectCommand.Connection.Database.Fill(dataSet, srcTable, SelectCommand.CommandText, null);
        }
    }
}
