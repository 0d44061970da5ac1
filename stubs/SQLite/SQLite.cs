// Replacement for System.Data.SQLite (its NuGet package cannot run here): the members the web application
// calls, each handing on to Mono.Data.Sqlite (mono-complete), which uses Debian's libsqlite3.
using System.Data;
using System.Data.Common;
using Mono.Data.Sqlite;

namespace System.Data.SQLite
{
    /// <summary>
    /// Unlike System.Data.SQLite, whose classes derive from DbConnection, DbCommand and
    /// DbDataAdapter, these only wrap Mono.Data.Sqlite objects and expose the members shown, so
    /// they cannot be passed where ADO.NET base types are expected.
    /// </summary>
    public class SQLiteConnection : IDisposable
    {
        internal readonly SqliteConnection Inner;
        public SQLiteConnection(string connectionString) { Inner = new SqliteConnection(connectionString); }
        public void Open() => Inner.Open();
        public void Close() => Inner.Close();
        public void Dispose() => Inner.Dispose();
    }

    public class SQLiteParameterCollection
    {
        private readonly SqliteParameterCollection inner;
        internal SQLiteParameterCollection(SqliteParameterCollection p) { inner = p; }
        public DbParameter AddWithValue(string name, object value) => inner.AddWithValue(name, value);
        public DbParameter Add(string name, DbType type, int size) => inner.Add(name, type, size);
        public DbParameter this[int index] => inner[index];
    }

    public class SQLiteCommand : IDisposable
    {
        internal readonly SqliteCommand Inner;
        private SQLiteConnection connection;
        public SQLiteCommand() : this(new SqliteCommand()) { }
        public SQLiteCommand(string sql, SQLiteConnection conn) : this(new SqliteCommand(sql, conn.Inner)) { connection = conn; }
        internal SQLiteCommand(SqliteCommand inner) { Inner = inner; Parameters = new SQLiteParameterCollection(inner.Parameters); }
        public SQLiteParameterCollection Parameters { get; }
        public SQLiteConnection Connection
        {
            get => connection;
            set { connection = value; Inner.Connection = value?.Inner; }
        }
        public string CommandText { get => Inner.CommandText; set => Inner.CommandText = value; }
        public int ExecuteNonQuery() => Inner.ExecuteNonQuery();
        public object ExecuteScalar() => Inner.ExecuteScalar();
        public void Dispose() => Inner.Dispose();
    }

    public class SQLiteDataAdapter : IDisposable
    {
        private readonly SqliteDataAdapter inner;
        public SQLiteDataAdapter(string sql, SQLiteConnection conn)
        {
            inner = new SqliteDataAdapter(sql, conn.Inner);
            SelectCommand = new SQLiteCommand(inner.SelectCommand);
        }
        public SQLiteCommand SelectCommand { get; }
        public int Fill(DataTable table) => inner.Fill(table);
        public void Dispose() => inner.Dispose();
    }
}
