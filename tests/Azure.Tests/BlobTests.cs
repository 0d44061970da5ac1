using System;
using System.Linq;
using System.Text;
using App.Caching.Responses;
using Xunit;

namespace Azure.Tests
{
    // ContainerBlobClient against azurite.
    public class BlobTests
    {
        readonly Sink sink = new Sink();
        readonly ContainerBlobClient blob;
        readonly string container = Emulator.Name("c");

        public BlobTests()
        {
            blob = Emulator.Setup(new ContainerBlobClient(sink, null), Emulator.BlobUrl);
            blob.SetAccountName(container); // this client's SetAccountName names the container
        }

        void CreateContainer() { Emulator.Create(Emulator.BlobUrl, "/" + container, "?restype=container"); }

        void Put(string name, string text)
        {
            blob.WriteBuffer(Encoding.UTF8.GetBytes(text));
            blob.UploadBlob(name);
        }

        [Fact]
        public void ListContainers_reports_each_container()
        {
            CreateContainer();
            blob.SetVersionHeader();
            Assert.Contains(sink.Containers, c => c[0] == container);
        }

        [Fact(Skip = Emulator.ZeroLength)]
        public void CreateContainer_then_DeleteContainer() { blob.SetDataServiceHeaders(); blob.DeleteContainer(); }

        [Fact]
        public void DeleteContainer_removes_it_from_the_list()
        {
            CreateContainer();
            blob.DeleteContainer();
            blob.SetVersionHeader();
            Assert.DoesNotContain(sink.Containers, c => c[0] == container);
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
            Assert.Equal(new[] { "BlockBlob", "10" }, sink.Blobs[0].Skip(1).Take(2));

            blob.AddHeader("note.txt", 0);
            sink.Blobs.Clear();
            blob.ListBlobs();
            Assert.Empty(sink.Blobs);
        }

        [Fact]
        public void Blocks_are_put_listed_and_committed()
        {
            CreateContainer();
            blob.WriteBuffer(Encoding.UTF8.GetBytes("first "));
            blob.ComputeSignature("blocks.txt", "block-1");
            blob.WriteBuffer(Encoding.UTF8.GetBytes("second"));
            blob.ComputeSignature("blocks.txt", "block-2");

            blob.GetBlockList("blocks.txt", 2);
            Assert.Equal(new[] { "block-1", "block-2" }, sink.Blocks.Select(b => b[0]));

            blob.CommitBlockList("blocks.txt"); // commits the listed blocks
            sink.Blocks.Clear();
            blob.GetBlockList("blocks.txt", 0);
            Assert.Equal(new[] { "0", "0" }, sink.Blocks.Select(b => b[1]));
            blob.GetBlob("blocks.txt");
            Assert.Equal("first second", Encoding.UTF8.GetString(blob.ResetState()));
        }

        [Fact]
        public void Metadata_sent_with_a_blob_is_read_back()
        {
            CreateContainer();
            blob.AddMetadata("owner", "azure-tests");
            Put("meta.txt", "m");
            blob.GetBlobMetadata("meta.txt");
            Assert.Contains(new[] { "meta.txt", "owner", "azure-tests" }, sink.Metadata);
        }

        [Fact]
        public void Container_metadata_is_read()
        {
            CreateContainer();
            blob.GetResultCount();
            Assert.Contains(200, sink.Statuses);
        }

        [Fact(Skip = Emulator.ZeroLength)]
        public void SetBlobMetadata_replaces_metadata() { Put("m.txt", "m"); blob.AddMetadata("a", "b"); blob.SetBlobPropertiesOrMetadata("m.txt"); }

        [Fact(Skip = Emulator.ZeroLength)]
        public void LeaseBlob_acquires_a_lease() { Put("l.txt", "l"); blob.AddQueryParameter("l.txt", 0); Assert.NotEqual("", blob.GetLeaseId()); }

        [Fact(Skip = Emulator.ZeroLength)]
        public void CreateSnapshot_names_a_snapshot() { Put("s.txt", "s"); blob.CreateSnapshot("s.txt"); Assert.NotEqual("", blob.GetSnapshot()); }

        [Fact(Skip = Emulator.ZeroLength)]
        public void CopyBlob_copies_the_data() { Put("a.txt", "a"); blob.CopyBlob("a.txt", container, "b.txt"); blob.GetBlob("b.txt"); }

        [Fact]
        public void GetBlob_of_a_missing_blob_fails_with_404()
        {
            CreateContainer();
            StorageException e = Assert.Throws<StorageException>(() => blob.GetBlob("missing.txt"));
            Assert.Equal(404, e.GetCode());
        }

        [Fact]
        public void Operations_need_account_and_key()
        {
            ((SharedKeyRequest)blob).SetAccountName("");
            StorageException e = Assert.Throws<StorageException>(() => blob.ListBlobs());
            Assert.Equal("The account you provided is invalid.", e.GetMessage());
        }

        [Fact]
        public void A_wrong_key_is_refused_by_the_service()
        {
            CreateContainer();
            blob.SetAccessKey(Convert.ToBase64String(new byte[64]));
            StorageException e = Assert.Throws<StorageException>(() => blob.ListBlobs());
            Assert.Equal(403, e.GetCode());
        }
    }
}
