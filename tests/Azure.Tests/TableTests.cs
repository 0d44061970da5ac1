using System.Linq;
using App.Caching.Responses;
using Xunit;

namespace Azure.Tests
{
    // AzureTableClient against stubs/AzureTableStandIn (azurite refuses the AtomPub format).
    public class TableTests
    {
        readonly Sink sink = new Sink();
        readonly AzureTableClient table;
        readonly string name = Emulator.Name("t");

        public TableTests()
        {
            table = Emulator.Setup(new AzureTableClient(sink, null), Emulator.TableUrl);
            table.SetTableName(name);
        }

        /// <summary>
        /// Finds the single property with the given name and decodes its data as UTF-8. It throws
        /// if the name is missing or appears more than once.
        /// </summary>
        string Property(string property)
        {
            return table.GetProperties().Cast<EntityProperty>().Where(p => p.GetName() == property).Select(p => System.Text.Encoding.UTF8.GetString(p.GetData())).Single();
        }

        [Fact]
        public void Tables_are_created_listed_and_deleted()
        {
            table.CreateTable();
            table.ListTables();
            // Each reported table is an array that holds the table name at index 0.
            Assert.Contains(sink.Tables, t => t[0] == name);
            TableEntry listed = table.GetTables().Cast<TableEntry>().Single(t => t.GetName() == name);
            ((TableEntry)listed.Clone()).SetName("copy");
            Assert.Equal(name, listed.GetName()); // a clone is edited on its own

            table.DeleteTable();
            sink.Tables.Clear();
            table.ListTables();
            Assert.DoesNotContain(sink.Tables, t => t[0] == name);
        }

        [Fact]
        public void Entities_are_inserted_read_updated_merged_and_deleted()
        {
            table.CreateTable();
            table.AddProperty("Subject", 7, "hello");
            table.AddProperty("Size", 5, "42");
            table.InsertEntity("p1", "r1");

            table.GetEntity("p1", "r1");
            // Each reported entity starts with its partition key and row key.
            Assert.Equal(new[] { "p1", "r1" }, sink.Entities.Single().Take(2));
            Assert.Equal("hello", Property("Subject"));
            ((EntityProperty)table.GetProperties().Cast<EntityProperty>().Single(p => p.GetName() == "Subject").Clone()).SetData(new byte[0]);
            Assert.Equal("hello", Property("Subject")); // a clone is edited on its own

            // The property list is cleared before each write, so the replace sends only Subject
            // and the merge sends only Flag.
            table.GetProperties().Clear();
            table.AddProperty("Subject", 7, "replaced");
            table.ReplaceEntity();
            table.GetProperties().Clear();
            table.AddProperty("Flag", 1, "true");
            table.MergeEntity();
            table.GetEntity("p1", "r1");
            Assert.Equal("replaced", Property("Subject"));
            Assert.Equal("true", Property("Flag"));
            // The replace removed Size, while the merge added Flag and kept the replaced Subject.
            Assert.DoesNotContain(table.GetProperties().Cast<EntityProperty>(), p => p.GetName() == "Size");

            table.DeleteEntity("p1", "r1");
            sink.Entities.Clear();
            table.ListEntities();
            Assert.Empty(sink.Entities);
        }

        [Fact]
        public void Keys_and_values_with_ampersands_and_angle_brackets_are_stored()
        {
            table.CreateTable();
            // The value and the row key hold characters that are special in XML. This checks that
            // they survive the trip through the AtomPub body.
            table.AddProperty("Subject", 7, "Tom & Jerry <tj@example.com>");
            table.InsertEntity("p", "r&1");
            table.ListEntities();
            Assert.Equal("r&1", sink.Entities.Single()[1]);
            // SelectEntity loads the first listed entity into the property list, so Property can
            // read its Subject.
            table.SelectEntity(0);
            Assert.Equal("Tom & Jerry <tj@example.com>", Property("Subject"));
        }

        [Fact]
        public void ListEntities_reports_every_entity()
        {
            table.CreateTable();
            table.InsertEntity("p", "a");
            table.InsertEntity("p", "b");
            table.ListEntities();
            // The listing order is not fixed, so the row keys are sorted before they are compared.
            Assert.Equal(new[] { "a", "b" }, sink.Entities.Select(e => e[1]).OrderBy(r => r));
        }

        [Fact]
        public void Inserting_an_existing_entity_fails_with_409()
        {
            table.CreateTable();
            table.InsertEntity("p", "a");
            StorageException e = Assert.Throws<StorageException>(() => table.InsertEntity("p", "a"));
            // A second insert with the same partition and row key is rejected, and GetCode returns
            // 409.
            Assert.Equal(409, e.GetCode());
        }

        [Fact]
        public void Table_names_are_checked_before_sending()
        {
            table.SetTableName("1abc");
            StorageException e = Assert.Throws<StorageException>(() => table.CreateTable());
            Assert.Equal("A table name may not begin with a numeric character.", e.GetMessage());
            // No status reached the sink, which shows that the name was rejected before any
            // request was made.
            Assert.Empty(sink.Statuses);
        }
    }
}
