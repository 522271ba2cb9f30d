/*
 * Runs the logging middleware in-process under Startup or FailingStartup, each on a port found
 * free, and checks two edge cases: that reading a request body for the log leaves its bytes intact
 * for the controller, and that an exception thrown by the next middleware gives the client a 500
 * and is logged together with its inner exception's message. Each request's log files are found by
 * its RequestId header and deleted after reading.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web.Http;
using Microsoft.Owin;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json.Linq;
using Owin;
using Xunit;

namespace WebCoreHost.Tests
{
    /// <summary>A controller of the test's own that answers the bytes of the body it was handed, as base64.</summary>
    public class EchoController : ApiController
    {
        [HttpPost, Route("api/test/echo")]
        public async Task<string> Echo()
        {
            return Convert.ToBase64String(await Request.Content.ReadAsByteArrayAsync());
        }
    }

    /// <summary>The logging middleware in front of one that fails with an error wrapping another, never thrown.</summary>
    public class FailingStartup
    {
        public void Configuration(IAppBuilder appBuilder)
        {
            appBuilder.Use(typeof(HttpLoggingMiddleware));
            appBuilder.Use(typeof(FailingMiddleware));
        }
    }

    public class FailingMiddleware : OwinMiddleware
    {
        public FailingMiddleware(OwinMiddleware next) : base(next)
        {
        }

        public override Task Invoke(IOwinContext context)
        {
            // Invoke throws before returning any task, and the outer exception carries an inner
            // one whose message the test expects in the log as well.
            throw new InvalidOperationException("next failed", new TimeoutException("not answered"));
        }
    }

    public class LoggingTests
    {
        private static readonly string Logs = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs");

        /// <summary>The log files of the request that got this response, read and then removed.</summary>
        private static string TakeLogs(HttpResponseMessage response)
        {
            // The pattern matches every log kind of one request whatever prefix it was written
            // with, since the id follows the dash and precedes the underscore.
            var files = Directory.GetFiles(Logs, "*-" + response.Headers.GetValues("RequestId").Single() + "_*");
            var text = string.Concat(files.Select(File.ReadAllText));
            foreach (var file in files)
                File.Delete(file);
            return text;
        }

        [Fact]
        public void ABodyThatIsNotUtf8ReachesTheControllerAsItCame()
        {
            // Directory.GetFiles in TakeLogs throws DirectoryNotFoundException if this folder does
            // not exist.
            Directory.CreateDirectory(Logs);
            var url = "http://localhost:" + HostFixture.FreePort() + "/";
            // 0x80 and 0xFF cannot begin a UTF-8 sequence, so a body decoded as UTF-8 and encoded
            // again would no longer match these bytes.
            var bytes = new byte[] { 0x80, 0xFF, 0x41, 0x00 };
            using (WebApp.Start<Startup>(url))
            {
                var response = new HttpClient().PostAsync(url + "api/test/echo", new ByteArrayContent(bytes)).Result;
                // The logs are read only to delete them; the assertion is on the echoed body.
                TakeLogs(response);
                Assert.Equal(Convert.ToBase64String(bytes), (string)JToken.Parse(response.Content.ReadAsStringAsync().Result));
            }
        }

        [Fact]
        public void AFailureAfterTheLoggingIsLoggedWithItsCause()
        {
            Directory.CreateDirectory(Logs);
            var url = "http://localhost:" + HostFixture.FreePort() + "/";
            using (WebApp.Start<FailingStartup>(url))
            {
                var response = new HttpClient().GetAsync(url + "api/test/any").Result;
                Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode);
                var logged = TakeLogs(response);
                Assert.Contains("next failed", logged);
                Assert.Contains("not answered", logged);
            }
        }
    }
}
