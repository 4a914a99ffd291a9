using System;
using FacebookConnector;
using Xunit;

namespace Facebook.Tests
{
    public class LicenceTests
    {
        [Fact]
        public void NoKeyPassesTheLicenceCheck()
        {
            // Without a licence validator every key is refused: a runtime key, and no key at all,
            // end in the licence error that the connection's ValidateLicense passes on.
            int daysLeft = -1;
            ConnectorException withKey = Assert.Throws<ConnectorException>(() => LicenseValidator.ValidateLicenseKey(13, typeof(LicenceTests), "SOME-KEY", ref daysLeft));
            Assert.StartsWith("LicenseException", withKey.GetCode());
            ConnectorException withoutKey = Assert.Throws<ConnectorException>(() => LicenseValidator.ValidateLicenseKey(13, typeof(LicenceTests), null, ref daysLeft));
            Assert.StartsWith("LicenseException", withoutKey.GetCode());
            Assert.False(LicenseValidator.IsTrustedCaller());
        }
    }
}
