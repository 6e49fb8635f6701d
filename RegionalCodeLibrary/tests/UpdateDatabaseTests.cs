using System;
using System.Data;
using RegionalCodeLibrary.Database;
using Xunit;

namespace RegionalCodeLibrary.Tests
{
    // Needs the SQL Server stand-in that stubs/setup starts. UpdateCompleted is raised once for each
    // record that the server has taken.
    public class UpdateDatabaseTests
    {
        private readonly DataTable gTable = new DataTable();
        private readonly UpdateDatabase gDatabase = new UpdateDatabase();
        private int gRecords;

        public UpdateDatabaseTests()
        {
            gTable.Columns.Add("Code");
            gTable.Columns.Add("Name");
            gDatabase.UpdateCompleted += (sender, msg) => gRecords++;
        }

        [Fact]
        public void ImportWithoutOpenConnectionFailsAndSendsNothing()
        {
            gTable.Rows.Add("110000", "北京市");

            Assert.Throws<InvalidOperationException>(() => gDatabase.Import(gTable, "20101031"));
            Assert.Equal(0, gRecords);
        }

        [Fact]
        public void ImportOfAnEmptyTableSendsNothing()
        {
            gDatabase.OpenConnection();
            gDatabase.Import(gTable, "20101031");
            gDatabase.Dispose();

            Assert.Equal(0, gRecords);
        }
    }
}
