/*
 * A plain data holder whose Serialize call renders every property, the header dictionary as a JSON
 * object, into one JSON string with Json.NET's default settings.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace WelroVo.Models
{
    /// <summary>
    /// What HttpLoggingMiddleware records of a request, written as {uid}-{timestamp}_requestInfo.json.
    /// </summary>
    public class HttpRequestLog
    {
        public string Url { get; set; }
        public string UserHostAddress { get; set; }
        public string HttpMethod { get; set; }
        public Dictionary<string, string> Headers { get; set; }
        public string UserAgent { get; set; }

        public string Serialize()
        {
            return JsonConvert.SerializeObject(this);
        }
    }
}
