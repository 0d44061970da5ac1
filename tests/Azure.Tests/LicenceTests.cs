/*
 * Checks that the public components refuse to work in a build that holds no licence key. Each one
 * throws LicenseException on its first operation, and a runtime key passed to the constructor is
 * refused as well.
 */
using System;
using System.ComponentModel;
using nsoftware.InAzure;
using Xunit;

namespace Azure.Tests
{
    // The public components ask the licence store before any operation; this build holds no key.
    public class LicenceTests
    {
        [Fact]
        public void Public_components_refuse_without_a_key()
        {
            // Reset is the first call made after construction, so the exception comes from the
            // licence check and not from any service.
            Assert.Throws<LicenseException>(() => new Blob().Reset());
            Assert.Throws<LicenseException>(() => new Queue().Reset());
            Assert.Throws<LicenseException>(() => new Table().Reset());
            // The URL is never contacted, because the refusal comes before any request is sent.
            Assert.Throws<LicenseException>(() => new Azurerequest().Get("http://127.0.0.1:10042/Tables"));
        }

        [Fact]
        public void A_runtime_key_given_to_the_constructor_is_refused()
        {
            // The constructor that takes a key throws by itself, so no instance is ever created.
            Assert.Throws<LicenseException>(() => new Blob("ANY-KEY"));
            Assert.Throws<LicenseException>(() => new Table("ANY-KEY"));
        }
    }
}
