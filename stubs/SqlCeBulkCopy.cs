// Stand-in for the ErikEJ.SqlCe bulk-copy library, which no registry serves, with only the members
// that this repository calls. Each row is written with a parameterized INSERT through the
// System.Data.SqlServerCe stand-in, each value converted to its destination column's type.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlServerCe;
using System.Globalization;
using System.Linq;

namespace ErikEJ.SqlCe
{
    [Flags]
    public enum SqlCeBulkCopyOptions
    {
        KeepNulls = 1,
        UseTransaction = 2
    }

    public class SqlCeBulkCopyColumnMapping
    {
        public SqlCeBulkCopyColumnMapping(int sourceOrdinal, string destinationColumn)
        {
            SourceOrdinal = sourceOrdinal;
            DestinationColumn = destinationColumn;
        }

        public SqlCeBulkCopyColumnMapping(string sourceColumn, string destinationColumn) : this(-1, destinationColumn)
        {
            SourceColumn = sourceColumn;
        }

        public int SourceOrdinal { get; }
        public string SourceColumn { get; }
        public string DestinationColumn { get; }
    }

    public class SqlCeBulkCopyColumnMappingCollection : List<SqlCeBulkCopyColumnMapping>
    {
        public void Add(string sourceColumn, string destinationColumn) => Add(new SqlCeBulkCopyColumnMapping(sourceColumn, destinationColumn));
    }

    public class SqlCeBulkCopy : IDisposable
    {
        private readonly string connectionString;
        private readonly SqlCeBulkCopyOptions options;

        public SqlCeBulkCopy(string connectionString) : this(connectionString, 0)
        {
        }

        public SqlCeBulkCopy(string connectionString, SqlCeBulkCopyOptions options)
        {
            this.connectionString = connectionString;
            this.options = options;
        }

        public string DestinationTableName { get; set; }

        public SqlCeBulkCopyColumnMappingCollection ColumnMappings { get; } = new SqlCeBulkCopyColumnMappingCollection();

        public void WriteToServer(DataTable table) => WriteToServer(table.CreateDataReader());

        // Each row is a list of its values in column order.
        public void WriteToServer(IEnumerable<IEnumerable<object>> rows)
        {
            var table = new DataTable();
            foreach (var values in rows.Select(row => row.ToArray()))
            {
                while (table.Columns.Count < values.Length)
                    table.Columns.Add(null, typeof(object));
                table.Rows.Add(values);
            }
            WriteToServer(table);
        }

        // Without mappings, source column i goes to the table's column i. A row that fails throws;
        // the rows before it stay, unless UseTransaction makes the write all or nothing.
        public void WriteToServer(IDataReader reader)
        {
            using (var connection = new SqlCeConnection(connectionString))
            {
                connection.Open();
                var command = new SqlCeCommand { Connection = connection, CommandText = "SELECT * FROM [" + DestinationTableName + "] WHERE 1 = 0" };
                var names = new List<string>();
                var types = new List<Type>();
                using (var columns = command.Inner.ExecuteReader())
                {
                    for (var i = 0; i < columns.FieldCount; i++)
                    {
                        names.Add(columns.GetName(i));
                        types.Add(columns.GetFieldType(i));
                    }
                }
                var transaction = (options & SqlCeBulkCopyOptions.UseTransaction) != 0 ? connection.Inner.BeginTransaction() : null;
                command.Inner.Transaction = transaction;
                while (reader.Read())
                {
                    var mappings = ColumnMappings.Count > 0 ? ColumnMappings
                        : Enumerable.Range(0, Math.Min(reader.FieldCount, names.Count)).Select(i => new SqlCeBulkCopyColumnMapping(i, names[i]));
                    var targets = new List<string>();
                    command.Parameters.Clear();
                    foreach (var mapping in mappings)
                    {
                        var column = names.FindIndex(name => string.Equals(name, mapping.DestinationColumn, StringComparison.OrdinalIgnoreCase));
                        var value = ToColumnType(reader.GetValue(mapping.SourceOrdinal >= 0 ? mapping.SourceOrdinal : reader.GetOrdinal(mapping.SourceColumn)), types[column]);
                        // Without KeepNulls a null leaves the column out, so that its default applies.
                        if (value == null && (options & SqlCeBulkCopyOptions.KeepNulls) == 0)
                            continue;
                        command.Parameters.AddWithValue("@p" + targets.Count, value);
                        targets.Add("[" + names[column] + "]");
                    }
                    command.CommandText = "INSERT INTO [" + DestinationTableName + "] (" + string.Join(", ", targets) + ") VALUES ("
                        + string.Join(", ", targets.Select((target, i) => "@p" + i)) + ")";
                    command.ExecuteNonQuery();
                }
                transaction?.Commit();
            }
        }

        // CSV text becomes numbers and dates in the invariant culture; empty text for a column
        // that is not text is a null.
        private static object ToColumnType(object value, Type type)
        {
            if (value == null || value == DBNull.Value || (type != typeof(string) && (value as string) == ""))
                return null;
            return Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }

        // Each write opens and closes its own connection, so there is nothing left to close.
        public void Close()
        {
        }

        public void Dispose() => Close();
    }
}
