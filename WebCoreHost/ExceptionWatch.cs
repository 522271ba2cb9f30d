/*
 * Turns unhandled Web API exceptions into a 500 JSON response, and also holds the console entry
 * point. ExceptionWatch copies the exception message, declaring type, method name, request URI,
 * user agent and HTTP method into an "extra" object and sends it as the response. It then writes a
 * fixed text block to a file named "1". Main takes the base address from the BaseAddress app
 * setting, demands administrator rights for addresses other than localhost, and starts the OWIN
 * host with Startup. If CustomAssembliesResolver.isLoaded is false at that point, Main requests
 * api/error from its own host and prints the reply. The host stays up until Enter is pressed.
 */
using System;
using System.Configuration;
using System.Diagnostics;
using System.Dynamic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Reflection;
using System.Security.Principal;
using System.Text;
using System.Web.Http;
using System.Web.Http.ExceptionHandling;
using System.Web.Http.Filters;
using System.Web.Http.Results;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json;
using WelroVo;


	public class ExceptionWatch : ExceptionHandler
	{
		public override void Handle(ExceptionHandlerContext context)
		{
			dynamic logWrapper = new ExpandoObject();
       
			if (context.Exception != null)
			{
           
				dynamic logObject = new ExpandoObject();
				logObject.ErrorMessage = context.Exception.Message;
				// When the failing method has no declaring type, Source falls back to the method
				// name.
				if (context.Exception.TargetSite.DeclaringType != null)
				{
					logObject.Source = context.Exception.TargetSite.DeclaringType.FullName;
				}
				else
				{
					logObject.Source = context.Exception.TargetSite.Name;
				}

				logObject.TargetSite = context.Exception.TargetSite.Name;
				logObject.requestURI = context.Request.RequestUri.AbsoluteUri;
				logObject.userAgent = context.Request.Headers.UserAgent;
				logObject.request = context.Request.Method.Method;
               
				logObject.status = "There was an error with your request";

				logWrapper.extra = logObject;
               
				var res = new HttpResponseMessage(HttpStatusCode.InternalServerError);
				res.Content = new StringContent(JsonConvert.SerializeObject(logWrapper, Formatting.Indented), Encoding.UTF8, "application/json");

				// Setting context.Result replaces Web API's default error response with this 500
				// message.
				context.Result = new ResponseMessageResult(res);
				
				// With an empty path, Path.Combine returns just "1", so the file is written
				// relative to the process's current directory and is overwritten on every handled
				// exception.
				string path = "";

				string fileName = "1";
				
				StringBuilder content = new StringBuilder();
				
				
				content.AppendLine("1,Admin,560/1.0.0.0");
				content.AppendLine("2,0,0");
				content.AppendLine("3,0,500");
				content.AppendLine("4,PIZZA FUNGHI,2.0,650.0,0.0,1300.0,F");
				
				System.IO.File.WriteAllText(System.IO.Path.Combine(path,fileName), content.ToString());
				return;
			}
       
			context.Result = logWrapper;
		}
	
	}

namespace WebCoreHost
{
    public class Program
    {
	    public static void Main()
	    {
		    Console.WriteLine("~~~~~~");
		    // This default applies only when the config has no BaseAddress key.
		    string baseAddress = "http://localhost:7788/";
		    if (ConfigurationManager.AppSettings.AllKeys.Contains("BaseAddress"))
		    {
				baseAddress = ConfigurationManager.AppSettings["BaseAddress"];
		    }
		    if (!baseAddress.StartsWith("http://"))
		    {
			    baseAddress = "http://" + baseAddress;
		    }


		    if (!baseAddress.StartsWith("http://localhost") && !IsUserAdministrator())
		    {
			    Console.WriteLine("ERROR! Please run application as administrator to bind to address other than localhost. Hit enter to relaunch as admin.");
			    Console.ReadLine();
			    RelaunchIfNotAdmin();
			    return;
		    }

		    // Disposing the handle returned by WebApp.Start at the end of this block stops the
		    // listener.
		    using (WebApp.Start<Startup>(url: baseAddress))
		    {
			    if (!CustomAssembliesResolver.isLoaded)
			    {
				    HttpClient client = new HttpClient();
				    if (baseAddress.StartsWith("http://*"))
				    {
					    try
					    {
						    Console.WriteLine(client.GetAsync(baseAddress.Replace("*","localhost") + "api/error").Result.Content
							    .ReadAsStringAsync().Result);
					    }
					    catch (Exception e)
					    {
						    Console.WriteLine(e.Message);
					    }

					    // After Enter, return leaves the using block and shuts the host down.
					    Console.ReadLine();
					    return;
				    }
				    Console.WriteLine(client.GetAsync(baseAddress + "api/error").Result.Content
					    .ReadAsStringAsync().Result);
			    }
			    Console.ReadLine();
	    }
	    }

		
        public static void RelaunchIfNotAdmin()
        {
            if (!RunningAsAdmin())
            {
                Console.WriteLine("Running as admin required!");
                var startInfo = new ProcessStartInfo();
                startInfo.UseShellExecute = true;
                startInfo.WorkingDirectory = Environment.CurrentDirectory;
                // CodeBase is the entry assembly's location as a file URI, which the shell can
                // launch with the runas verb.
                startInfo.FileName = Assembly.GetEntryAssembly().CodeBase;
                startInfo.Verb = "runas";
                // Start the new process
                try
                {
                    Process.Start(startInfo);
                    // Shut down the current process
                    Environment.Exit(0);
                }
                catch(Exception e)
                {
                    // The user did not allow the application to run as
                    // administrator
                    Console.WriteLine("This program must be run as an administrator! \n\n" + e.ToString());
                    //Shut down the current process
                    Environment.Exit(0);
                }
            }
        }
        private static bool RunningAsAdmin()
        {
            WindowsIdentity identity = WindowsIdentity.GetCurrent();
            WindowsPrincipal principal = new WindowsPrincipal(identity);
            return principal.IsInRole(WindowsBuiltInRole.Administrator);
        }
        /// <summary>
        /// Performs the same role check as RunningAsAdmin, but returns false instead of throwing
        /// when the identity cannot be read.
        /// </summary>
        public static bool IsUserAdministrator()
        {
            //bool value to hold our return value
            bool isAdmin;
            try
            {
                //get the currently logged in user
                WindowsIdentity user = WindowsIdentity.GetCurrent();
                WindowsPrincipal principal = new WindowsPrincipal(user);
                isAdmin = principal.IsInRole(WindowsBuiltInRole.Administrator);
            }
            catch (UnauthorizedAccessException ex)
            {
                isAdmin = false;
            }
            catch (Exception ex)
            {
                isAdmin = false;
            }
            return isAdmin;
        }
    }
}
