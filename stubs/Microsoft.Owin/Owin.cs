// Stand-in for the Microsoft.Owin package (not served here): a middleware's base class and the
// request and response it sees, with only the members WebCoreHost and its host use.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace Microsoft.Owin
{
    public abstract class OwinMiddleware
    {
        protected OwinMiddleware(OwinMiddleware next)
        {
            Next = next;
        }

        protected OwinMiddleware Next { get; set; }

        public abstract Task Invoke(IOwinContext context);
    }

    public interface IOwinContext
    {
        OwinRequest Request { get; }
        OwinResponse Response { get; }
    }

    public class OwinContext : IOwinContext
    {
        public OwinRequest Request { get; } = new OwinRequest();
        public OwinResponse Response { get; } = new OwinResponse();
    }

    public class OwinRequest
    {
        public string Method { get; set; }
        public Uri Uri { get; set; }
        public string RemoteIpAddress { get; set; }
        public IHeaderDictionary Headers { get; } = new HeaderDictionary();
        public Stream Body { get; set; } = Stream.Null;
    }

    public class OwinResponse
    {
        public int StatusCode { get; set; } = 200;
        public IHeaderDictionary Headers { get; } = new HeaderDictionary();
        public Stream Body { get; set; } = new MemoryStream();
    }

    /// <summary>Header names, case-insensitive, each with its values.</summary>
    public interface IHeaderDictionary : IDictionary<string, string[]>
    {
        /// <summary>The values joined with commas, or null when the header is absent.</summary>
        string Get(string key);
    }

    public class HeaderDictionary : Dictionary<string, string[]>, IHeaderDictionary
    {
        public HeaderDictionary() : base(StringComparer.OrdinalIgnoreCase)
        {
        }

        public string Get(string key)
        {
            string[] values;
            return TryGetValue(key, out values) ? string.Join(",", values) : null;
        }
    }
}
