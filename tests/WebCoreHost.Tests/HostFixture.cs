/*
 * Runs the real host executable as a separate mono process for a test class. The constructor
 * copies the build's assemblies and executable into a fresh temporary folder, points the config's
 * BaseAddress at a port just found free, starts the process and blocks until the host prints a
 * line beginning with {. Dispose sends Enter through the redirected input, waits for the exit and
 * deletes the folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

namespace WebCoreHost.Tests
{
    /// <summary>
    /// WebCoreHost.exe as a user starts it (mono, MONO_IOMAP=all), from a copy of its build with
    /// BaseAddress set to a free port on localhost in its config.
    /// </summary>
    public sealed class HostFixture : IDisposable
    {
        public string Folder { get; } = Path.Combine(Path.GetTempPath(), "WebCoreHost-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Property initializers run before the constructor body, so Folder and BaseAddress are
        /// already set when it copies files and rewrites the config.
        /// </summary>
        public string BaseAddress { get; } = "http://localhost:" + FreePort() + "/";
        /// <summary>What the host printed after starting: the answer of its own api/error.</summary>
        public string Printed { get; }
        private readonly Process process;

        public HostFixture()
        {
            var build = AppDomain.CurrentDomain.BaseDirectory;
            Directory.CreateDirectory(Path.Combine(Folder, "Logs"));
            foreach (var file in Directory.GetFiles(build, "*.dll"))
                File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)));
            File.Copy(Path.Combine(build, "WebCoreHost.exe"), Path.Combine(Folder, "WebCoreHost.exe"));
            var config = File.ReadAllText(Path.Combine(build, "WebCoreHost.exe.config"));
            // Only an attribute pair written exactly as key then value is matched; if none is, the
            // config is copied unchanged and the host keeps its own address.
            config = Regex.Replace(config, "key=\"BaseAddress\" value=\"[^\"]*\"", "key=\"BaseAddress\" value=\"" + BaseAddress + "\"");
            File.WriteAllText(Path.Combine(Folder, "WebCoreHost.exe.config"), config);

            var start = new ProcessStartInfo("mono", "WebCoreHost.exe")
            {
                WorkingDirectory = Folder,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            process = Process.Start(start);
            var reading = Task.Run(() =>
            {
                string line;
                // Lines before the JSON are skipped; if the output ends first, ReadLine gives null
                // and Printed becomes null.
                while ((line = process.StandardOutput.ReadLine()) != null && !line.StartsWith("{"))
                {
                }
                return line;
            });
            if (!reading.Wait(TimeSpan.FromSeconds(60)))
                throw new TimeoutException("WebCoreHost printed nothing");
            Printed = reading.Result;
        }

        internal static int FreePort()
        {
            // Binding to port 0 makes the system pick an unused port, which is read back and
            // released for the caller to bind.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        public void Dispose()
        {
            // Enter ends the host.
            process.StandardInput.WriteLine();
            if (!process.WaitForExit(10000))
                process.Kill();
            Directory.Delete(Folder, true);
        }
    }
}
