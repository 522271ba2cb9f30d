using Newtonsoft.Json;

namespace WelroVo.Models
{
    /// <summary>
    /// What HttpLoggingMiddleware records of a response, written as {uid}-{timestamp}_responseInfo.json.
    /// </summary>
    public class HttpResponseLog
    {
        public string Headers { get; set; }
        public string ProcessingTime { get; set; }
        public string StatusCode { get; set; }

        public string Serialize()
        {
            return JsonConvert.SerializeObject(this);
        }
    }
}
