using Xunit;

namespace MeltaNix.RenveRio.Tests
{
    public class LicenseTests
    {
        [Theory]
        [InlineData("")]
        [InlineData("short")]
        [InlineData("ABCDEFGH123")]
        [InlineData("ABCDEFGH12XY")]
        public void AnInvalidKeyIsRefusedAndEveryUploadWithIt(string key)
        {
            License.SerialKey = key;
            Assert.Null(License.LicenseType);
            Assert.Equal(-1, License.DaysRemaining);
            RenveRioException e = Assert.Throws<RenveRioLicenseException>(() => new RenveRioModule().IsValidLicense(new Upload("licence-" + key), null));
            Assert.Contains("RenveRio is not registered", e.Message);
        }
    }
}
