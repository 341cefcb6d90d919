/*
 * Inserts one generated row into the TestData table of a database file beside the executable,
 * using a bulk copy with explicit column mappings, then waits for a key press.
 */
using ErikEJ.SqlCe;
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;

namespace BulkCopySample
{
    class Program
    {
        static void Main(string[] args)
        {
            bool useTransaction = true;

            var entryAssemblyPath = System.Reflection.Assembly.GetAssembly(typeof(Program)).Location;
            // The database path comes from the assembly's own folder, so TestDatabase.sdf must sit
            // next to the built program.
            var dbDir = Path.GetDirectoryName(entryAssemblyPath);
            string destinationTableName = "TestData";
            string connectionString = string.Format(@"Data Source={0};Persist Security Info=False;", Path.Combine(dbDir, "TestDatabase.sdf"));
            // Zero is the empty flag set; flags are OR-ed in below.
            SqlCeBulkCopyOptions options = 0;
            var r = new Random();
            //Generate local data to insert

            var localData = new List<List<object>>();

            // Each inner list is one row; its positions 0, 1 and 2 feed the column mappings below.
            localData.Add(new List<object>() { "Test Name", DateTime.Now, r.NextDouble() });


            if (useTransaction)
            {
                options = options | SqlCeBulkCopyOptions.UseTransaction;
            }

            // The using block disposes the bulk copy once the write finishes or throws.
            using (SqlCeBulkCopy bc = new SqlCeBulkCopy(connectionString, options))
            {
                bc.DestinationTableName = destinationTableName;

                // Explicitly map columns.
                bc.ColumnMappings.Add(new SqlCeBulkCopyColumnMapping(0, "Name"));
                bc.ColumnMappings.Add(new SqlCeBulkCopyColumnMapping(1, "DateCreated"));
                bc.ColumnMappings.Add(new SqlCeBulkCopyColumnMapping(2, "Value"));

                // Perform the bulk insert.
                bc.WriteToServer(localData);
            }

            // Keeps the console window open.
            Console.WriteLine("Press any key to continue..");
            Console.ReadKey();


        }

    }
}
