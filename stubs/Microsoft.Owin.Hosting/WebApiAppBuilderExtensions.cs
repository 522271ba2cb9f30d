// Stand-in for UseWebApi of Microsoft.AspNet.WebApi.Owin (not served here, as it needs Owin): the
// last middleware, which hands each request to System.Web.Http's HttpServer with the configuration
// and writes its answer back to the OWIN response.
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using Microsoft.Owin;

namespace Owin
{
    public static class WebApiAppBuilderExtensions
    {
        public static IAppBuilder UseWebApi(this IAppBuilder builder, HttpConfiguration configuration)
        {
            return builder.Use(typeof(HttpServerAdapter), new HttpServer(configuration));
        }
    }

    internal class HttpServerAdapter : OwinMiddleware
    {
        private readonly HttpMessageInvoker invoker;

        public HttpServerAdapter(OwinMiddleware next, HttpServer server) : base(next)
        {
            invoker = new HttpMessageInvoker(server, false);
        }

        public override async Task Invoke(IOwinContext context)
        {
            var request = new HttpRequestMessage(new HttpMethod(context.Request.Method), context.Request.Uri);
            request.Content = new StreamContent(context.Request.Body);
            foreach (var header in context.Request.Headers)
            {
                if (!request.Headers.TryAddWithoutValidation(header.Key, header.Value))
                    request.Content.Headers.TryAddWithoutValidation(header.Key, header.Value);
            }
            using (HttpResponseMessage response = await invoker.SendAsync(request, CancellationToken.None))
            {
                context.Response.StatusCode = (int)response.StatusCode;
                var headers = response.Headers.AsEnumerable();
                if (response.Content != null)
                    headers = headers.Concat(response.Content.Headers);
                foreach (var header in headers)
                    context.Response.Headers[header.Key] = header.Value.ToArray();
                if (response.Content != null)
                    await response.Content.CopyToAsync(context.Response.Body);
            }
        }
    }
}
