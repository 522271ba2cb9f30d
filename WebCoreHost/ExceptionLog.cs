/*
 * Records unhandled Web API exceptions by building a dynamic record of the exception and request
 * and appending it as JSON to Logs\Fatal.txt under the application's base directory. If an
 * assembly named WelroVo with type JALTAVEL.DatabaseReader is already loaded, it also writes two
 * database rows through that type. Any exception raised while writing the file or the database
 * rows is caught and discarded.
 */
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Web.Http.ExceptionHandling;
using Newtonsoft.Json;

public class ExceptionLog : ExceptionLogger
{
    public override void Log(ExceptionLoggerContext context)
    {
        // An ExpandoObject takes properties by assignment, and Json.NET serializes them as one
        // JSON object.
        dynamic fatal = new System.Dynamic.ExpandoObject();
        if (context.Request.Headers.UserAgent == null)
        {
            context.Request.Headers.UserAgent.Add(new System.Net.Http.Headers.ProductInfoHeaderValue("Unknown", "1.0"));
        }
        fatal.ErrorMessage = context.Exception.Message;
        if (context.Exception.TargetSite.DeclaringType != null)
            fatal.Source = context.Exception.TargetSite.DeclaringType.FullName;
        else
            fatal.Source = context.Exception.TargetSite.Name;

        fatal.TargetSite = context.Exception.TargetSite.Name;
        fatal.requestURI = context.Request.RequestUri.AbsoluteUri;
        fatal.userAgent = context.Request.Headers.UserAgent;
        fatal.request = context.Request.Headers;
        fatal.status = "There was an error with your request.";
        try
        {
            // Entries are appended back to back with no separator between them.
            File.AppendAllText(AppDomain.CurrentDomain.BaseDirectory + "\\Logs\\Fatal.txt", JsonConvert.SerializeObject(fatal));

            // Only assemblies already loaded in the AppDomain are searched; none are loaded here.
            var welroVoAssembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == "WelroVo");
            if (welroVoAssembly != null && welroVoAssembly.GetType("JALTAVEL.DatabaseReader") != null)
            {
                // Calls through this dynamic object bind at run time, so a missing method throws,
                // and the catch below swallows that.
                dynamic dbReader = welroVoAssembly.CreateInstance("JALTAVEL.DatabaseReader");
                string uid = ConfigurationManager.AppSettings["UID"];
                // A missing timeStamp header makes GetValues throw, which skips both inserts.
                string timeStamp = context.Request.Headers.GetValues("timeStamp").First();

                dbReader.InsertHttpStatus(
                uid,
                timeStamp,
                context.Exception.TargetSite.Name,
                500,
                context.Exception.Message,
                DateTime.Now);

                // This fallback is used when the request carries no User-Agent products.
                string userAgent = "Default/1.0";

                if (context.Request.Headers.UserAgent.Count > 0)
                {
                    userAgent = context.Request.Headers.UserAgent.First().Product.ToString();
                }
                // Empty strings stand in for the inner details when there is no inner exception.
                string innerMessage = context.Exception.InnerException != null ? context.Exception.InnerException.Message : "";
                string innerStackTrace = context.Exception.InnerException != null ? context.Exception.InnerException.StackTrace : "";
                dbReader.InsertHttpStatusDetails( timeStamp,
                                             userAgent,
                                             context.Exception.Message.ToString(),
                                             context.Exception.StackTrace.ToString(),
                                             context.Exception.TargetSite.Name,
                                             innerMessage.ToString(),
                                             innerStackTrace.ToString(),
                                             context.Request.Content.Headers.ContentLength);

            }
        }
        catch (Exception)
        {

        }


    }
}
