/*
 * Tests ContainerBlobClient through two clients that share one Sink, account, key and container
 * name. blob talks to azurite through the local proxy, and via goes through the checked port,
 * which the tests use for requests with an empty body. xUnit builds a new class instance for each
 * test, so each test gets a fresh container name and empty sink lists. Results are read back
 * through blob, either from the rows the sink records or from the client's getters, so a write
 * through via is seen as azurite stored it.
 */
using System;
using System.Linq;
using System.Text;
using App.Caching.Responses;
using Xunit;

namespace Azure.Tests
{
    // ContainerBlobClient against azurite; requests with an empty body go through the stand-in's checked port (via).
    public class BlobTests
    {
        readonly Sink sink = new Sink();
        readonly ContainerBlobClient blob, via;
        /// <summary>
        /// Emulator.Name adds time ticks and a counter, so the tests do not share a container even
        /// on a reused emulator.
        /// </summary>
        readonly string container = Emulator.Name("c");

        public BlobTests()
        {
            blob = Emulator.Setup(new ContainerBlobClient(sink, null), Emulator.BlobUrl);
            blob.SetContainerName(container);
            // Same account, key and container as blob, only a different base URL.
            via = Emulator.Setup(new ContainerBlobClient(sink, null), Emulator.CheckedBlobUrl);
            via.SetContainerName(container);
        }

        /// <summary>
        /// Creates the container with Emulator.Create's own signed request, so tests about other
        /// operations do not depend on the client's CreateContainer.
        /// </summary>
        void CreateContainer() { Emulator.Create(Emulator.BlobUrl, "/" + container, "?restype=container"); }

        void Put(string name, string text)
        {
            // The upload sends whatever data was set last, so the data has to be set before
            // UploadBlob.
            blob.SetBlobData(Encoding.UTF8.GetBytes(text));
            blob.UploadBlob(name);
        }

        [Fact]
        public void ListContainers_reports_each_container()
        {
            CreateContainer();
            blob.ListContainers();
            Assert.Contains(sink.Containers, c => c[0] == container);
            string[] listed = sink.Containers.Single(c => c[0] == container); // name, ETag, URL, last modified, as the client passes them
            Assert.Equal(listed[1], new nsoftware.InAzure.AzureContainer(listed[0], listed[1], listed[2], listed[3]).ETag);
            // Clone is checked by renaming the copy and reading the original's name again.
            ContainerInfo info = blob.GetContainerList().Cast<ContainerInfo>().Single(c => c.GetContainerName() == container);
            ((ContainerInfo)info.Clone()).SetContainerName("copy");
            Assert.Equal(container, info.GetContainerName()); // a clone is edited on its own
        }

        [Fact]
        public void CreateContainer_makes_it()
        {
            // Creation has an empty body, so it goes through via; the listing through blob then
            // shows it reached azurite.
            via.CreateContainer();
            blob.ListContainers();
            Assert.Contains(sink.Containers, c => c[0] == container);
        }

        [Fact]
        public void SetContainerMetadata_stores_it()
        {
            CreateContainer();
            // The metadata pair is added before SetContainerMetadata, which sends it.
            via.AddMetadata("owner", "tests");
            via.SetContainerMetadata();
            blob.GetContainerMetadata();
            // Container and blob metadata arrive through the three-argument FireMetadata, as rows
            // of object name, name and value.
            Assert.Contains(new[] { container, "owner", "tests" }, sink.Metadata);
        }

        [Fact]
        public void SetContainerACL_sets_public_access()
        {
            CreateContainer();
            // The access level is set on via before SetContainerAcl sends it, then read back
            // through blob.
            via.SetPublicAccessLevel(1);
            via.SetContainerAcl();
            blob.GetContainerAcl();
            Assert.Equal(1, blob.GetPublicAccessLevel()); // the public access level read back: blob
        }

        [Fact]
        public void DeleteContainer_removes_it_from_the_list()
        {
            CreateContainer();
            blob.DeleteContainer();
            blob.ListContainers();
            Assert.DoesNotContain(sink.Containers, c => c[0] == container);
        }

        [Fact]
        public void Put_get_list_and_delete_a_blob()
        {
            CreateContainer();
            Put("note.txt", "hello blob");
            blob.GetBlob("note.txt");
            Assert.Equal("hello blob", Encoding.UTF8.GetString(blob.GetBlobData()));

            blob.ListBlobs();
            // Each recorded blob row is name, type, length and snapshot, so Skip(1).Take(2) gives
            // type and length: "hello blob" is 10 bytes in UTF-8, giving "10".
            Assert.Equal(new[] { "note.txt" }, sink.Blobs.Select(b => b[0]));
            Assert.Equal(new[] { "BlockBlob", "10" }, sink.Blobs[0].Skip(1).Take(2));
            ((StorageObjectInfo)((StorageObjectInfo)blob.GetBlobList()[0]).Duplicate()).SetName("copy");
            Assert.Equal("note.txt", ((StorageObjectInfo)blob.GetBlobList()[0]).GetName()); // a copy is edited on its own

            blob.DeleteBlob("note.txt", 0);
            // Rows from the earlier ListBlobs would stay in the list, so it is cleared before the
            // listing that must come back empty.
            sink.Blobs.Clear();
            blob.ListBlobs();
            Assert.Empty(sink.Blobs);
        }

        [Fact]
        public void Blocks_are_put_listed_and_committed()
        {
            CreateContainer();
            blob.SetBlobData(Encoding.UTF8.GetBytes("first "));
            // Both blocks are staged under the same blob name, each with the data set just before
            // it.
            blob.CreateBlock("blocks.txt", "block-1");
            blob.SetBlobData(Encoding.UTF8.GetBytes("second"));
            blob.CreateBlock("blocks.txt", "block-2");

            blob.GetBlockList("blocks.txt", 2);
            // Block rows are block ID, size and type, in the order the listing reports them.
            Assert.Equal(new[] { "block-1", "block-2" }, sink.Blocks.Select(b => b[0]));
            ((BlockInfo)((BlockInfo)blob.GetBlocks()[0]).Clone()).SetName("copy");
            Assert.Equal("block-1", ((BlockInfo)blob.GetBlocks()[0]).GetName()); // a clone is edited on its own

            blob.CommitBlockList("blocks.txt"); // commits the listed blocks
            // Cleared so that only rows from the listing after the commit are checked.
            sink.Blocks.Clear();
            blob.GetBlockList("blocks.txt", 0);
            Assert.Equal(new[] { "0", "0" }, sink.Blocks.Select(b => b[1]));
            blob.GetBlob("blocks.txt");
            // The committed blob is the blocks joined in listed order: "first " + "second" gives
            // "first second".
            Assert.Equal("first second", Encoding.UTF8.GetString(blob.GetBlobData()));
        }

        [Fact]
        public void Metadata_sent_with_a_blob_is_read_back()
        {
            CreateContainer();
            // Added before Put, so the upload carries the metadata with the blob.
            blob.AddMetadata("owner", "azure-tests");
            Put("meta.txt", "m");
            blob.GetBlobMetadata("meta.txt");
            Assert.Contains(new[] { "meta.txt", "owner", "azure-tests" }, sink.Metadata);
        }

        [Fact]
        public void Container_metadata_is_read()
        {
            CreateContainer();
            blob.GetContainerMetadata();
            // Only checks that the metadata request was answered with status 200.
            Assert.Contains(200, sink.Statuses);
        }

        [Fact]
        public void SetBlobMetadata_replaces_metadata()
        {
            CreateContainer();
            Put("m.txt", "m");
            via.AddMetadata("a", "b");
            // The metadata update has an empty body and goes through via; the read through blob
            // shows what azurite stored.
            via.SetBlobPropertiesOrMetadata("m.txt");
            blob.GetBlobMetadata("m.txt");
            Assert.Contains(new[] { "m.txt", "a", "b" }, sink.Metadata);
        }

        // API 2009-09-19 leases last 60 s and name no duration; azurite (2012-02-12 rule) takes the acquire but keeps a lease without expiry.
        [Fact]
        public void LeaseBlob_acquires_a_lease() { CreateContainer(); Put("l.txt", "l"); via.LeaseBlob("l.txt", 0); Assert.NotEqual("", via.GetLeaseId()); blob.GetBlob("l.txt"); Assert.Equal("l", Encoding.UTF8.GetString(blob.GetBlobData())); }

        [Fact]
        public void CreateSnapshot_names_a_snapshot()
        {
            CreateContainer();
            Put("s.txt", "s");
            // The snapshot is taken before the overwrite, so once blob reads with that snapshot
            // set, GetBlob returns the old "s" rather than "changed".
            via.CreateSnapshot("s.txt");
            Put("s.txt", "changed");
            blob.SetSnapshot(via.GetSnapshot());
            blob.GetBlob("s.txt");
            Assert.Equal("s", Encoding.UTF8.GetString(blob.GetBlobData()));
        }

        [Fact]
        public void CopyBlob_copies_the_data() { CreateContainer(); Put("a.txt", "a"); via.CopyBlob("a.txt", container, "b.txt"); blob.GetBlob("b.txt"); Assert.Equal("a", Encoding.UTF8.GetString(blob.GetBlobData())); }

        [Fact]
        public void GetBlob_of_a_missing_blob_fails_with_the_services_error()
        {
            CreateContainer();
            StorageException e = Assert.Throws<StorageException>(() => blob.GetBlob("missing.txt"));
            Assert.Equal(601, e.GetCode());
            // StartsWith, because the service's message may carry more text after this sentence.
            Assert.StartsWith("BlobNotFound:The specified blob does not exist.", e.GetMessage());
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
            // The wrong key is still valid base64, so the client signs and sends the request, and
            // the refusal comes from the service.
            blob.SetAccessKey(Convert.ToBase64String(new byte[64]));
            StorageException e = Assert.Throws<StorageException>(() => blob.ListBlobs());
            Assert.StartsWith("AuthorizationFailure:", e.GetMessage());
        }

        [Fact]
        public void The_stand_in_refuses_a_wrong_signature()
        {
            via.SetAccessKey(Convert.ToBase64String(new byte[64]));
            // The checked port tests the signature itself and answers with 403.
            StorageException e = Assert.Throws<StorageException>(() => via.CreateContainer());
            Assert.Equal(403, e.GetCode());
            // Listing through blob shows azurite never got the create, so the container does not
            // exist.
            blob.ListContainers();
            Assert.DoesNotContain(sink.Containers, c => c[0] == container); // not handed on to azurite
        }
    }
}
