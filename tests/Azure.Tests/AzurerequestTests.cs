/*
 * Tests a RestClient pointed at the table endpoint, with one Sink receiving its events. A signed
 * GET of the table list should give the status line and raise parse events into the sink. An error
 * response, once the code and message paths are configured, should become a StorageException that
 * carries the code and a "code:message" text.
 */
using App.Caching.Responses;
using Xunit;

namespace Azure.Tests
{
    // RestClient (the Azurerequest component's client) against stubs/AzureTableStandIn, which checks Shared Key signatures.
    public class AzurerequestTests
    {
        readonly Sink sink = new Sink();
        readonly RestClient request;

        public AzurerequestTests()
        {
            request = Emulator.Setup(new RestClient(sink, null), Emulator.TableUrl);
        }

        [Fact]
        public void A_signed_GET_returns_the_document_as_events()
        {
            request.Get(Emulator.TableUrl + "/Tables");
            Assert.Equal("HTTP/1.1 200 OK", request.GetResponseStatusLine());
            // The sink adds the qualified name of each start element in order, so Elements[0] is
            // the response document's root.
            Assert.Equal("feed", sink.Elements[0]);
        }

        [Fact]
        public void An_error_document_becomes_code_and_message()
        {
            // Both paths are configured before the Get whose error response they are used to read.
            request.Config("ErrorCodePath=/error/code");
            request.Config("ErrorMessagePath=/error/message");
            StorageException e = Assert.Throws<StorageException>(() => request.Get(Emulator.TableUrl + "/Tables('missing')"));
            Assert.Equal(601, e.GetCode());
            // The message is the error code and the error message from the response document,
            // joined by a colon.
            Assert.Equal("ResourceNotFound:The specified resource does not exist.", e.GetMessage());
        }
    }
}
