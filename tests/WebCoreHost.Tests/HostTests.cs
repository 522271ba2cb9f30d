/*
 * Checks the running host over HTTP through one HostFixture that xUnit shares across all tests of
 * the class, so the host starts once and every test writes into the same log folder. Get throws on
 * any status other than success, as GetStringAsync does. The tests cover the printed startup
 * error, the fixed answers of errorEx and pin, and which requests leave log files.
 */
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using Newtonsoft.Json.Linq;
using Xunit;

namespace WebCoreHost.Tests
{
    public class HostTests : IClassFixture<HostFixture>
    {
        private readonly HostFixture host;
        private readonly HttpClient client = new HttpClient();

        public HostTests(HostFixture host)
        {
            this.host = host;
        }

        private string Get(string path)
        {
            return client.GetStringAsync(host.BaseAddress + path).Result;
        }

        [Fact]
        public void StartsOnItsBaseAddressAndPrintsTheLicenceErrorOfItsApiError()
        {
            var printed = JObject.Parse(host.Printed);
            Assert.Equal("Error with licence.", (string)printed["Message"]);
            Assert.Equal("Licence", (string)printed["ModelState"][0]["property"]);
            Assert.Equal("9880", (string)printed["ModelState"][0]["errors"][0]);
            // The startup line must equal, character for character, what api/error answers when
            // called now.
            Assert.Equal(host.Printed, Get("api/error"));
        }

        [Fact]
        public void ErrorExSaysTheLicenceIsInvalid()
        {
            Assert.Equal("Invalid Licence.", (string)JArray.Parse(Get("api/errorEx"))[0]);
        }

        [Fact]
        public void PinAnswersThePlaceholderCode()
        {
            var response = client.PostAsync(host.BaseAddress + "api/v3/pin", new StringContent("1234", Encoding.UTF8, "application/json")).Result;
            // The posted code 1234 is not echoed: the answer is the JSON string 1300.
            Assert.Equal("\"1300\"", response.Content.ReadAsStringAsync().Result);
        }

        [Fact]
        public void LogsEveryRequestButASuccessfulGet()
        {
            var post = client.PostAsync(host.BaseAddress + "api/v3/pin", new StringContent("\"4321\"", Encoding.UTF8, "application/json")).Result;
            var missing = client.GetAsync(host.BaseAddress + "api/v3/version").Result;
            var found = client.GetAsync(host.BaseAddress + "api/errorEx").Result;

            // Log file names join the fixed AAAA0000 prefix, the RequestId header the host adds to
            // each response, and a suffix for each kind of record.
            var prefix = Path.Combine(host.Folder, "Logs", "AAAA0000-");
            var id = post.Headers.GetValues("RequestId").Single();
            Assert.Equal(host.BaseAddress + "api/v3/pin", (string)JObject.Parse(File.ReadAllText(prefix + id + "_requestInfo.json"))["Url"]);
            Assert.Equal("200", (string)JObject.Parse(File.ReadAllText(prefix + id + "_responseInfo.json"))["StatusCode"]);
            Assert.Equal("\"4321\"", File.ReadAllText(prefix + id + "_request.json"));
            // For the successful POST the request body is kept exactly as sent, but no response
            // body file is written.
            Assert.False(File.Exists(prefix + id + "_response.json"));

            Assert.Equal(HttpStatusCode.NotFound, missing.StatusCode);
            var missingId = missing.Headers.GetValues("RequestId").Single();
            Assert.Contains("No HTTP resource", File.ReadAllText(prefix + missingId + "_response.json"));
            var foundId = found.Headers.GetValues("RequestId").Single();
            // The successful GET leaves no file at all carrying its id.
            Assert.Empty(Directory.GetFiles(Path.Combine(host.Folder, "Logs"), "*" + foundId + "*"));
        }
    }
}
