/*
 * Reads a registration document with System.Text.Json into the client's Registration classes and
 * checks nested values. It then writes the object out and checks that a second read and write
 * gives identical text. A theory confirms that a value of the wrong JSON type makes
 * deserialization throw instead of yielding an empty field.
 */
using System;
using System.Linq;
using System.Text.Json;
using Registration.PublicRegistration.Client.NetFramework;
using Xunit;

namespace Registration.Tests
{
    public class RegistrationJsonTests
    {
        /// <summary>
        /// The camelCase names here must match the names the classes map their properties to, and
        /// the expiration dates carry explicit offsets so the round trip can check them.
        /// </summary>
        private const string Json = @"{""id"":""6f1c2d3e-0001-4a5b-8c9d-0123456789ab"",""account"":{""id"":""6f1c2d3e-0002-4a5b-8c9d-0123456789ab"",""name"":""Example Property""},
            ""serialNumbers"":[{""serialNumber"":""SN-000123"",""isTrial"":true,""expirationDate"":""2027-01-31T00:00:00+01:00""}],
            ""unlockSeeds"":[{""serialNumber"":""SN-000123"",""seedValue"":""4711""}],
            ""registeredFeatures"":[{""featureName"":""Web Client""}],
            ""registeredSupportProducts"":[{""supportProductName"":""Standard Support"",""expirationDate"":""2027-12-31T00:00:00+00:00""}],
            ""errors"":{""siteID"":""required""}}";

        // The registration JSON reads into the data classes and writes back the same
        [Fact]
        public void RegistrationJsonRoundTrip()
        {
            var registration = JsonSerializer.Deserialize<Registration.PublicRegistration.Client.NetFramework.Registration>(Json)!;
            Assert.Equal("Example Property", registration.Account!.Name);
            SerialNumberRegistration serialNumber = registration.SerialNumbers!.Single();
            // The +01:00 offset is kept rather than converted to UTC.
            Assert.Equal(new DateTimeOffset(2027, 1, 31, 0, 0, 0, TimeSpan.FromHours(1)), serialNumber.ExpirationDate);
            Assert.True(serialNumber.IsTrial);
            Assert.Equal("4711", registration.UnlockSeeds!.Single().SeedValue);
            Assert.Equal("Web Client", registration.RegisteredFeatures!.Single().FeatureName);
            Assert.Equal("required", registration.Errors!["siteID"]);

            string written = JsonSerializer.Serialize(registration);
            // Writing, reading and writing again must give identical text, so nothing is lost or
            // reformatted on the second pass.
            Assert.Equal(written, JsonSerializer.Serialize(JsonSerializer.Deserialize<Registration.PublicRegistration.Client.NetFramework.Registration>(written)));
            // A property with no value is written as null, not left out, and the date comes back
            // in its original offset form.
            Assert.Contains(@"""registeredSupportProducts"":[{""supportProductID"":null,""supportProductName"":""Standard Support"",""expirationDate"":""2027-12-31T00:00:00+00:00""}]", written);
        }

        // a wrongly typed field is refused, not read as empty
        [Theory]
        [InlineData(@"{""id"":""not a guid""}")]
        [InlineData(@"{""serialNumbers"":[{""serialNumber"":""SN-1"",""isTrial"":""yes""}]}")]
        [InlineData(@"{""registeredSupportProducts"":[{""expirationDate"":""31/12/2027""}]}")]
        public void MistypedRegistrationJsonIsRefused(string json)
        {
            // A non-GUID id, a string where a boolean is due and a date not in ISO form each throw
            // JsonException.
            Assert.Throws<JsonException>(() => JsonSerializer.Deserialize<Registration.PublicRegistration.Client.NetFramework.Registration>(json));
        }
    }
}
