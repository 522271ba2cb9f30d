/*
 * Hosts Startup in-process on a free port, calls a controller that throws, and checks that the
 * exception reaches both the client and the fatal log. The 500 answer must carry the message under
 * extra.ErrorMessage, and Logs/Fatal.txt beside the test binaries must hold it as ErrorMessage,
 * while the working directory is moved to a throwaway folder for the run and restored afterwards.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json.Linq;
using Xunit;

namespace WebCoreHost.Tests
{
    /// <summary>A controller of the test's own that fails, found by the host among the loaded assemblies.</summary>
    public class FailingController : ApiController
    {
        [HttpGet, Route("api/test/fail")]
        public string Fail()
        {
            throw new InvalidOperationException("controller failed");
        }
    }

    public class ExceptionTests
    {
        [Fact]
        public void ControllerExceptionReachesExceptionLogAndExceptionWatch()
        {
            var fatal = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs", "Fatal.txt");
            // The folder is created first because File.Delete throws DirectoryNotFoundException
            // when the directory is missing, though not when only the file is; deleting the file
            // lets the later parse see only what this run wrote.
            Directory.CreateDirectory(Path.GetDirectoryName(fatal));
            File.Delete(fatal);
            // ExceptionWatch also writes a file into the working directory.
            var workingDirectory = Environment.CurrentDirectory;
            Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
            var url = "http://localhost:" + HostFixture.FreePort() + "/";
            try
            {
                using (WebApp.Start<Startup>(url))
                {
                    var response = new HttpClient().GetAsync(url + "api/test/fail").Result;
                    Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode);
                    var extra = JObject.Parse(response.Content.ReadAsStringAsync().Result)["extra"];
                    Assert.Equal("controller failed", (string)extra["ErrorMessage"]);
                    Assert.Equal("controller failed", (string)JObject.Parse(File.ReadAllText(fatal))["ErrorMessage"]);
                }
            }
            finally
            {
                Directory.Delete(Environment.CurrentDirectory, true);
                Environment.CurrentDirectory = workingDirectory;
            }
        }
    }
}
