using System;
using System.Linq;
using System.Text;
using App.Caching.Responses;
using Xunit;

namespace Azure.Tests
{
    public class BlobTests
    {
        readonly Sink sink = new Sink();
        readonly ContainerBlobClient blob;
        readonly string container = Emulator.Name("c");

        public BlobTests()
        {
            blob = Emulator.Setup(new ContainerBlobClient(sink, null), Emulator.BlobUrl);
            blob.SetAccountName(container); // the client's SetAccountName names the container
        }

        void CreateContainer() { Emulator.Create(Emulator.BlobUrl, "/" + container, "?restype=container"); }

        void Put(string name, string text)
        {
            blob.WriteBuffer(Encoding.UTF8.GetBytes(text));
            blob.UploadBlob(name);
        }

        [Fact(Skip = Emulator.ZeroLength)]
        public void CreateContainer_then_ListContainers_shows_it()
        {
            blob.SetDataServiceHeaders();
            blob.SetVersionHeader();
            Assert.Contains(sink.Containers, c => c[0] == container);
        }

        [Fact]
        public void ListContainers_reports_each_container()
        {
            CreateContainer();
            blob.SetVersionHeader();
            Assert.Contains(sink.Containers, c => c[0] == container);
        }

        [Fact]
        public void Put_get_list_and_delete_a_blob()
        {
            CreateContainer();
            Put("note.txt", "hello blob");
            blob.GetBlob("note.txt");
            Assert.Equal("hello blob", Encoding.UTF8.GetString(blob.ResetState()));

            blob.ListBlobs();
            Assert.Equal(new[] { "note.txt" }, sink.Blobs.Select(b => b[0]));

            blob.AddHeader("note.txt", 0);
            sink.Blobs.Clear();
            blob.ListBlobs();
            Assert.Empty(sink.Blobs);
        }
    }
}
