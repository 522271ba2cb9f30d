// Stand-in for the Microsoft.Owin.Hosting package and its HttpListener server (not served here):
// WebApp.Start runs a Startup class's Configuration on an app builder, then serves the base address
// with HttpListener, each request going through the registered middleware in order, its response
// buffered and sent when the pipeline is done.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using Owin;

namespace Microsoft.Owin.Hosting
{
    public static class WebApp
    {
        public static IDisposable Start<TStartup>(string url)
        {
            var builder = new AppBuilder();
            object startup = Activator.CreateInstance(typeof(TStartup));
            typeof(TStartup).GetMethod("Configuration", new[] { typeof(IAppBuilder) }).Invoke(startup, new object[] { builder });
            return new ListenerServer(url, builder.Build());
        }
    }

    internal class AppBuilder : IAppBuilder
    {
        private readonly List<KeyValuePair<Type, object[]>> middleware = new List<KeyValuePair<Type, object[]>>();

        public IAppBuilder Use(object middleware, params object[] args)
        {
            this.middleware.Add(new KeyValuePair<Type, object[]>((Type)middleware, args));
            return this;
        }

        /// <summary>Makes each middleware with the one after it; the last hands on to a 404.</summary>
        public OwinMiddleware Build()
        {
            OwinMiddleware next = new NotFound();
            for (int i = middleware.Count - 1; i >= 0; i--)
            {
                var args = new object[] { next }.Concat(middleware[i].Value).ToArray();
                next = (OwinMiddleware)Activator.CreateInstance(middleware[i].Key, args);
            }
            return next;
        }

        private class NotFound : OwinMiddleware
        {
            public NotFound() : base(null)
            {
            }

            public override Task Invoke(IOwinContext context)
            {
                context.Response.StatusCode = 404;
                return Task.FromResult(0);
            }
        }
    }

    internal sealed class ListenerServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly OwinMiddleware app;

        public ListenerServer(string url, OwinMiddleware app)
        {
            this.app = app;
            listener.Prefixes.Add(url.EndsWith("/") ? url : url + "/");
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                Task.Run(() => Handle(context));
            }
        }

        private async Task Handle(HttpListenerContext listenerContext)
        {
            var request = listenerContext.Request;
            var context = new OwinContext();
            context.Request.Method = request.HttpMethod;
            context.Request.Uri = request.Url;
            context.Request.RemoteIpAddress = request.RemoteEndPoint.Address.ToString();
            context.Request.Body = request.InputStream;
            foreach (string key in request.Headers.AllKeys)
            {
                context.Request.Headers[key] = request.Headers.GetValues(key);
            }
            var body = (MemoryStream)context.Response.Body;
            try
            {
                await app.Invoke(context);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e);
                context.Response.StatusCode = 500;
                body.SetLength(0);
            }

            var response = listenerContext.Response;
            try
            {
                response.StatusCode = context.Response.StatusCode;
                foreach (var header in context.Response.Headers)
                {
                    if (header.Key.Equals("Content-Type", StringComparison.OrdinalIgnoreCase))
                        response.ContentType = string.Join(",", header.Value);
                    else if (!header.Key.Equals("Content-Length", StringComparison.OrdinalIgnoreCase)
                             && !header.Key.Equals("Transfer-Encoding", StringComparison.OrdinalIgnoreCase))
                        foreach (var value in header.Value)
                            response.AppendHeader(header.Key, value);
                }
                var bytes = body.ToArray();
                response.ContentLength64 = bytes.Length;
                response.OutputStream.Write(bytes, 0, bytes.Length);
                response.Close();
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e);
                response.Abort();
            }
        }

        public void Dispose()
        {
            listener.Close();
        }
    }
}
