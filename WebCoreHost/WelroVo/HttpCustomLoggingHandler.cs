/*
 * Buffers each HTTP request and response so both can be logged to files and still reach their
 * destinations. HttpLoggingMiddleware reads the UID and Debugging app settings, stamps the request
 * with a ticks-based timeStamp header and the response with a matching RequestId header. It runs
 * the rest of the pipeline against an in-memory response body, writes JSON files under the base
 * directory's Logs folder, and then copies the buffered response to the real stream.
 * IHeaderDictionaryExtensions flattens headers into a string dictionary for the request log.
 */
using Microsoft.Owin;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using WelroVo;
using WelroVo.Models;
using Newtonsoft.Json;
using Owin;
using Microsoft.Owin.Hosting;

namespace WelroVo
{
    public static class IHeaderDictionaryExtensions
    {
        /// <summary>
        /// Duplicate keys cannot occur because the header keys are unique, and headers.Get joins
        /// multi-value headers into one string.
        /// </summary>
        public static Dictionary<string, string> ToDictionary(this IHeaderDictionary headers)
        {
            Dictionary<string, string> dict = new Dictionary<string, string>();
            foreach (var key in headers.Keys)
            {
                dict.Add(key, headers.Get(key));
            }
            return dict;
        }
    }
}

public class HttpLoggingMiddleware : OwinMiddleware
{
    public HttpLoggingMiddleware(OwinMiddleware next) : base(next)
    {

    }


    public async override Task Invoke(IOwinContext context)
    {
        Stopwatch sw = new Stopwatch();
        sw.Start();
        // The tick count ties the headers and file names together, e.g. UID "A7" and ticks "123"
        // give Logs\A7-123_request.json.
        string timestamp = DateTime.Now.Ticks.ToString();
        string uid = ConfigurationManager.AppSettings["UID"];
        // Boolean.Parse throws unless Debugging is present and reads "true" or "false" in any
        // case, and this check runs before the UID check.
        bool debugging = Boolean.Parse(ConfigurationManager.AppSettings["Debugging"]);
        if (uid == null)
        {
            throw new Exception("App not configured");
        }

        context.Request.Headers.Add("timeStamp", new string[] {timestamp});

        HttpRequestLog logRequest = new HttpRequestLog();
        logRequest.Url = context.Request.Uri.ToString();
        logRequest.UserHostAddress = context.Request.RemoteIpAddress;
        logRequest.HttpMethod = context.Request.Method;
        logRequest.Headers = context.Request.Headers.ToDictionary();
        logRequest.UserAgent = context.Request.Headers.Get("User-Agent");
        MemoryStream requestStream = new MemoryStream();
        context.Request.Body.CopyTo(requestStream);
        // The bytes go downstream as they came; the text is for the log.
        string body = new StreamReader(new MemoryStream(requestStream.ToArray())).ReadToEnd();
        context.Request.Body = requestStream;
        if (context.Request.Body.CanSeek)
        {
            // CopyTo left the buffer at its end, so rewinding lets downstream code read the body
            // from the start.
            context.Request.Body.Position = 0;
        }

        // The original response stream is kept so the buffered output can be copied to the client
        // at the end; until then nothing reaches the client.
        var stream = context.Response.Body;
        var responseBuffer = new MemoryStream();
        context.Response.Body = responseBuffer;

        try
        {
            // Any failure while adding the header is ignored so the request still proceeds.
            context.Response.Headers.Add("RequestId", new string[] {timestamp});
        }
        catch (Exception e)
        {
        }

        try
        {
            await Next.Invoke(context);
        }
        catch (Exception e)
        {
            StringBuilder excM = new StringBuilder();

            excM.AppendLine(e.Message);
            excM.AppendLine(e.StackTrace);
            excM.AppendLine(Convert.ToString(e.TargetSite));
            if (e.InnerException != null)
            {
                excM.AppendLine(e.InnerException.Message.ToString());
                excM.AppendLine(e.InnerException.StackTrace);
            }

            try
            {
                File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "\\Logs\\" + uid + "-" + timestamp + "_exception.json", excM.ToString());
            }
            catch (Exception)
            {
            }
            // A downstream exception is written to _exception.json and turned into a 500 instead
            // of being rethrown.
            context.Response.StatusCode = 500;
        }

        responseBuffer.Seek(0, SeekOrigin.Begin);
        string responseBody = "";
        // The response text is read only when it might be logged, but it is written only for
        // non-200 statuses.
        if (debugging || context.Response.StatusCode != 200)
        {
            responseBody = new StreamReader(responseBuffer).ReadToEnd();
        }

        HttpResponseLog logResponse = new HttpResponseLog()
        {
            Headers = JsonConvert.SerializeObject(context.Response.Headers),
            ProcessingTime = sw.Elapsed.ToString(),
            StatusCode = context.Response.StatusCode.ToString()
        };

        try
        {
            // A GET that returns 200 writes no files; any other method or status writes the
            // request info, the response info and the raw request body.
            if (context.Request.Method != "GET" || context.Response.StatusCode != 200)
            {
                File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "\\Logs\\" + uid + "-" + timestamp + "_requestInfo.json", logRequest.Serialize());
                File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "\\Logs\\" + uid + "-" + timestamp + "_responseInfo.json", logResponse.Serialize());
                File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "\\Logs\\" + uid + "-" + timestamp + "_request.json", body);
            }
        }
        catch (Exception e)
        {
        }

        try
        {
            if (context.Response.StatusCode != 200)
            {
                File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "\\Logs\\" + uid + "-" + timestamp + "_response.json", responseBody);
            }
        }
        catch (Exception e)
        {
        }

        // Reading the body moved the position, so the buffer is rewound again before it is copied
        // out.
        responseBuffer.Seek(0, SeekOrigin.Begin);
        await responseBuffer.CopyToAsync(stream);
    }
}
