/*
 * Drives QueueClient through the full life of a queue against the emulator: create, list, delete,
 * messages, metadata and clear. Results are read back from the Sink, which collects what the
 * client reports, and from the client's own lists. Each test uses its own queue name. Two clients
 * share one sink and one name, so one client can write a queue and the other can read it. Tests
 * that read the sink more than once clear the lists in between, because the sink keeps adding
 * entries across calls.
 */
using System.Linq;
using App.Caching.Responses;
using Xunit;

namespace Azure.Tests
{
    // QueueClient against azurite; requests with an empty body go through the stand-in's checked port (via).
    public class QueueTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so every test starts with an empty sink and
        /// its own queue name.
        /// </summary>
        readonly Sink sink = new Sink();
        readonly QueueClient queue, via;
        readonly string name = Emulator.Name("q");

        public QueueTests()
        {
            // Emulator.Setup returns the client it is given, so the call can both configure a
            // client and assign it.
            queue = Emulator.Setup(new QueueClient(sink, null), Emulator.QueueUrl);
            queue.SetQueueName(name);
            via = Emulator.Setup(new QueueClient(sink, null), Emulator.CheckedQueueUrl);
            via.SetQueueName(name);
        }

        /// <summary>
        /// Creates the queue directly through the emulator helper instead of through the client, so
        /// tests that are not about CreateQueue do not depend on it.
        /// </summary>
        void CreateQueue() { Emulator.Create(Emulator.QueueUrl, "/" + name, ""); }

        [Fact]
        public void CreateQueue_then_ListQueues_shows_it()
        {
            via.CreateQueue();
            queue.ListQueues();
            // Each reported queue is a string array that holds the queue name at index 0.
            Assert.Contains(sink.Queues, q => q[0] == name);
        }

        [Fact]
        public void ListQueues_and_DeleteQueue()
        {
            CreateQueue();
            queue.ListQueues();
            Assert.Contains(sink.Queues, q => q[0] == name);
            // Single fails if the listing holds the name zero times or more than once.
            NameValueEntry listed = queue.GetQueues().Cast<NameValueEntry>().Single(q => q.GetName() == name);
            ((NameValueEntry)listed.Clone()).SetName("copy");
            Assert.Equal(name, listed.GetName()); // a clone is edited on its own
            queue.DeleteQueue();
            // Clearing the sink first makes the later absence check look only at the listing taken
            // after the delete.
            sink.Queues.Clear();
            queue.ListQueues();
            Assert.DoesNotContain(sink.Queues, q => q[0] == name);
        }

        [Fact]
        public void Messages_are_put_got_deleted_and_peeked()
        {
            CreateQueue();
            queue.PutMessage("hello queue");
            queue.ListMessages();
            // Each reported message is an array. Indexes 0 and 1 are the two values DeleteMessage
            // needs, and index 2 is the message text.
            string[] message = sink.Messages.Single();
            Assert.Equal("hello queue", message[2]);
            ((QueueMessage)((QueueMessage)queue.GetMessages()[0]).Clone()).SetMessageText("copy");
            Assert.Equal("hello queue", ((QueueMessage)queue.GetMessages()[0]).GetMessageText()); // a clone is edited on its own
            // The second value has to be filled in, because DeleteMessage is about to be called
            // with it.
            Assert.NotEqual("", message[1]);
            queue.DeleteMessage(message[0], message[1]);

            queue.PutMessage("second");
            // The sink still holds the message listed earlier, so it is cleared before the peek.
            sink.Messages.Clear();
            queue.PeekMessages();
            // The peek sees only "second", which shows that the first message really was deleted.
            Assert.Equal("second", sink.Messages.Single()[2]);
        }

        [Fact]
        public void Queue_metadata_is_read()
        {
            // The fourth argument sets the queue's metadata at creation; the assertion below
            // expects the pair owner = tests.
            Emulator.Create(Emulator.QueueUrl, "/" + name, "", "tests");
            queue.PutMessage("one");
            queue.PutMessage("two");
            queue.GetQueueMetadata();
            // Metadata reaches the sink as two-element arrays of name and value.
            Assert.Contains(new[] { "owner", "tests" }, sink.Metadata);
            ((KeyValueItem)((KeyValueItem)queue.GetMetadata()[0]).Clone()).SetValue("copy"); // a clone is edited on its own
            Assert.Contains(queue.GetMetadata().Cast<KeyValueItem>(), m => m.GetName() == "owner" && m.GetValue() == "tests");
            // The count equals the two messages put just above.
            Assert.Equal(2, queue.GetApproximateMessageCount());
        }

        [Fact]
        public void SetQueueMetadata_stores_metadata()
        {
            CreateQueue();
            // The metadata is added to the via client, because that is the client that sends it.
            // It is then read back through the other client under the same queue name.
            via.AddMetadata("a", "b");
            via.SetQueueMetadata();
            queue.GetQueueMetadata();
            Assert.Contains(new[] { "a", "b" }, sink.Metadata);
        }

        [Fact]
        public void ClearMessages_empties_the_queue()
        {
            CreateQueue();
            queue.PutMessage("one");
            // ClearMessages is followed by a peek. The fresh sink should then hold no messages at
            // all.
            queue.ClearMessages();
            queue.PeekMessages();
            Assert.Empty(sink.Messages);
        }
    }
}
