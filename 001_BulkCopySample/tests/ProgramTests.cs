/*
 * Runs the built BulkCopySample program as a child process under mono and checks through its own
 * database connection that exactly one matching row was added to TestData. The highest Id and a
 * start time are stored as parameters before the run, and the same command is reused for both
 * counts afterwards, so both queries compare against those values.
 */
using System;
using System.Data.SqlServerCe;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace BulkCopySample.Tests
{
    public class ProgramTests
    {
        [Fact]
        public void RunAddsTheGeneratedRowToTestData()
        {
            var connection = new SqlCeConnection("Data Source=TestDatabase.sdf");
            connection.Open();
            var command = new SqlCeCommand { Connection = connection, CommandText = "SELECT COALESCE(MAX(Id), 0) FROM TestData" };
            // COALESCE makes an empty table give 0, so any row the program adds has an Id above
            // @last.
            command.Parameters.AddWithValue("@last", command.ExecuteScalar());
            command.Parameters.AddWithValue("@started", DateTime.Now.AddSeconds(-1));

            var start = new ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BulkCopySample.exe"))
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true
            };
            using (var run = Process.Start(start))
            {
                // The program waits at its prompt, so one character and closed input let it go on.
                // The 20-second wait makes the test fail instead of hang.
                Assert.Equal("Press any key to continue..", run.StandardOutput.ReadLine());
                run.StandardInput.Write(' ');
                run.StandardInput.Close();
                Assert.True(run.WaitForExit(20000));
            }

            command.CommandText = "SELECT COUNT(*) FROM TestData WHERE Id > @last";
            // COUNT(*) comes back as a long through the command, which is why the expected value
            // is 1L.
            Assert.Equal(1L, command.ExecuteScalar());
            // This count also checks the row's contents: the fixed name, a creation time between
            // one second before the run and now, and a value in [0, 1).
            command.CommandText = "SELECT COUNT(*) FROM TestData WHERE Id > @last AND Name = 'Test Name'"
                + " AND DateCreated BETWEEN @started AND NOW() AND Value >= 0 AND Value < 1";
            Assert.Equal(1L, command.ExecuteScalar());
            connection.Close();
        }
    }
}
