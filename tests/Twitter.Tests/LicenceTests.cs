using System.ComponentModel;
using System.Data.CData.Twitter;
using Xunit;

namespace Twitter.Tests
{
    public class LicenceTests
    {
        [Fact]
        public void NoKeyOpensAConnection()
        {
            // Without a licence validator every key is refused: a given runtime key at once, the
            // RTK setting or no key when the connection opens.
            Assert.Throws<LicenseException>(() => new TwitterConnection("OAuth Access Token=a", "SOME-KEY"));
            using (TwitterConnection connection = new TwitterConnection("OAuth Access Token=a;RTK=SOME-KEY"))
            {
                Assert.Throws<LicenseException>(() => connection.Open());
                Assert.Equal(System.Data.ConnectionState.Closed, connection.State);
            }
        }
    }
}
