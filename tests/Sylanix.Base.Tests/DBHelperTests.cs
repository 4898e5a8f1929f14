/*
 * Maps rows of an in-memory SQLite table into objects with DBHelper. Respondent is mapped through
 * DBField attributes and Panelist through a Mapper of "Property=Column" pairs. OpenDatabase
 * creates and fills the table on a connection that each test then owns and disposes, and Select
 * builds a command for the rows from a given id up. The expectations show four rules: values are
 * converted to each property's type, a NULL column leaves the property's initial value, a query
 * with no row gives null, and reads close their readers so the same command can run again.
 */
using System.Collections.Generic;
using System.Data;
using Mono.Data.Sqlite;
using Sylanix.Base;
using Xunit;

public class DBHelperTests
{
    /// <summary>
    /// Each DBField names the column a property reads; here every column name differs from its
    /// property name.
    /// </summary>
    public class Respondent
    {
        [DBField("RespondentId")] public int Id { get; set; }
        [DBField("FullName")] public string Name { get; set; }
        [DBField("Score")] public decimal Score { get; set; }
        /// <summary>
        /// The second row's Email is NULL, and the test expects this initial value to remain.
        /// </summary>
        [DBField("Email")] public string Email { get; set; } = "not given";
    }

    /// <summary>
    /// Panelist has no attributes, so it can be mapped only through a Mapper.
    /// </summary>
    public class Panelist
    {
        public long Number { get; set; }
        public string Label { get; set; }
        public float Rating { get; set; }
        public string Contact { get; set; } = "not given";
    }

    // An in-memory SQLite database (Mono.Data.Sqlite): INTEGER comes back as long, REAL as double.
    private static SqliteConnection OpenDatabase()
    {
        // An in-memory database lasts only as long as its connection, so the connection is
        // returned open and the table exists only on it.
        var connection = new SqliteConnection("Data Source=:memory:");
        connection.Open();
        using (var create = new SqliteCommand(
            "CREATE TABLE Respondent (RespondentId INTEGER, FullName TEXT, Score REAL, Email TEXT)", connection))
            create.ExecuteNonQuery();
        foreach (object[] row in new[] { new object[] { 1, "Ann Lee", 7.25, "ann@example.org" },
                                         new object[] { 2, "Bo Chan", 4.5, null } })
        {
            using (var insert = new SqliteCommand(
                "INSERT INTO Respondent VALUES (@id, @name, @score, @email)", connection))
            {
                insert.Parameters.AddWithValue("@id", row[0]);
                insert.Parameters.AddWithValue("@name", row[1]);
                insert.Parameters.AddWithValue("@score", row[2]);
                insert.Parameters.AddWithValue("@email", row[3]);
                insert.ExecuteNonQuery();
            }
        }
        return connection;
    }

    /// <summary>
    /// Ids 1 and 2 exist: fromId 1 gives both rows in id order, 2 gives only the second row and 3
    /// gives none.
    /// </summary>
    private static IDbCommand Select(SqliteConnection connection, long fromId)
    {
        var command = new SqliteCommand(
            "SELECT * FROM Respondent WHERE RespondentId >= @id ORDER BY RespondentId", connection);
        command.Parameters.AddWithValue("@id", fromId);
        return command;
    }

    [Fact]
    public void MapsRowsByDBFieldAttributes()
    {
        using (var connection = OpenDatabase())
        {
            List<Respondent> all = DBHelper.ReadCollection<Respondent>(Select(connection, 1));
            Assert.Equal(2, all.Count);
            // SQLite's long and double come back converted to the property types int and decimal,
            // hence 1 and 7.25m.
            Assert.Equal(new object[] { 1, "Ann Lee", 7.25m, "ann@example.org" },
                new object[] { all[0].Id, all[0].Name, all[0].Score, all[0].Email });
            Assert.Equal(new object[] { 2, "Bo Chan", 4.5m, "not given" },
                new object[] { all[1].Id, all[1].Name, all[1].Score, all[1].Email });

            Respondent second = DBHelper.ReadObject<Respondent>(Select(connection, 2));
            Assert.Equal("Bo Chan", second.Name);
            // A query that finds no row gives null, not an empty object.
            Assert.Null(DBHelper.ReadObject<Respondent>(Select(connection, 3)));
        }
    }

    [Fact]
    public void MapsRowsByMapper()
    {
        var mapper = new Mapper();
        // Add takes several "Property=Column" pairs at once, and a later Add adds to the same
        // mapper.
        mapper.Add("Number=RespondentId", "Label=FullName", "Rating=Score");
        mapper.Add("Contact=Email");
        using (var connection = OpenDatabase())
        {
            List<Panelist> all = DBHelper.ReadCollection<Panelist>(Select(connection, 1), mapper);
            // Number is long, so 1L and 2L stay as read; Rating is float, and 7.25 and 4.5 are
            // exact in float, so comparing with 7.25f and 4.5f is exact.
            Assert.Equal(new object[] { 1L, "Ann Lee", 7.25f, "ann@example.org", 2L, "Bo Chan", 4.5f, "not given" },
                new object[] { all[0].Number, all[0].Label, all[0].Rating, all[0].Contact,
                               all[1].Number, all[1].Label, all[1].Rating, all[1].Contact });

            Panelist second = DBHelper.ReadObject<Panelist>(Select(connection, 2), mapper);
            Assert.Equal(2L, second.Number);
            Assert.Null(DBHelper.ReadObject<Panelist>(Select(connection, 3), mapper));
        }
    }

    [Fact]
    public void ReadsCloseTheirReadersAndFillTheGivenObject()
    {
        var mapper = new Mapper();
        mapper.Add("Label=FullName");
        using (var connection = OpenDatabase())
        {
            // One command run again by each read: a reader left open makes the next run throw.
            IDbCommand command = Select(connection, 2);
            // The second row's Email is NULL, so filling this object must leave "kept" in place.
            var existing = new Respondent { Email = "kept" };
            // Two passes make every read follow another read on the same command, so each read has
            // to have closed its reader.
            for (int run = 0; run < 2; run++)
            {
                Assert.Equal("Bo Chan", DBHelper.ReadObject<Respondent>(command).Name);
                Assert.Equal("Bo Chan", DBHelper.ReadObject<Panelist>(command, mapper).Label);
                Assert.Single(DBHelper.ReadCollection<Respondent>(command));
                Assert.Single(DBHelper.ReadCollection<Panelist>(command, mapper));
                // ReadObject given an instance fills and returns that same instance, not a new
                // one.
                Assert.Same(existing, DBHelper.ReadObject(command, existing));
            }
            Assert.Equal(new object[] { 2, "Bo Chan", 4.5m, "kept" },
                new object[] { existing.Id, existing.Name, existing.Score, existing.Email });
            // With no row it gives null, even though an object was passed in.
            Assert.Null(DBHelper.ReadObject(Select(connection, 3), new Respondent()));
        }
    }
}
