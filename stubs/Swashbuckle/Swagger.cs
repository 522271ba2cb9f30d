// Stand-in for classic Swashbuckle (Swashbuckle.Application, not served here): EnableSwagger maps
// swagger/docs/{apiVersion} to a Swagger 2.0 document of the routes that Web API's ApiExplorer
// reports; EnableSwaggerUi maps swagger/ui/{*assetPath} to a plain page that lists them and links
// the document (no Swagger UI scripts).
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;
using System.Web.Http.Description;
using Newtonsoft.Json.Linq;

namespace Swashbuckle.Application
{
    public static class HttpConfigurationExtensions
    {
        public static SwaggerEnabledConfiguration EnableSwagger(this HttpConfiguration httpConfig, Action<SwaggerDocsConfig> configure)
        {
            var docs = new SwaggerDocsConfig();
            configure(docs);
            httpConfig.Routes.MapHttpRoute("swagger_docs", "swagger/docs/{apiVersion}", null, null,
                new SwaggerHandler(request => Answer(Document(request, docs)?.ToString(), "application/json")));
            return new SwaggerEnabledConfiguration(httpConfig, docs);
        }

        /// <summary>Null when the route asks for another version than the one described.</summary>
        internal static JObject Document(HttpRequestMessage request, SwaggerDocsConfig docs)
        {
            object version;
            if (request.GetRouteData().Values.TryGetValue("apiVersion", out version) && (string)version != docs.Version)
                return null;
            var paths = new JObject();
            foreach (ApiDescription api in request.GetConfiguration().Services.GetApiExplorer().ApiDescriptions)
            {
                var path = "/" + api.RelativePath.Split('?')[0];
                var parameters = new JArray();
                foreach (var p in api.ParameterDescriptions)
                {
                    var where = p.Source == ApiParameterSource.FromBody ? "body"
                        : path.Contains("{" + p.Name + "}") ? "path" : "query";
                    // The stub gives only a bare type name, while Swashbuckle also adds a format
                    // such as int32 or date-time and refers complex types to schemas under
                    // definitions.
                    var type = TypeName(p.ParameterDescriptor.ParameterType);
                    var parameter = new JObject { ["name"] = p.Name, ["in"] = where, ["required"] = where == "path" || !p.ParameterDescriptor.IsOptional };
                    if (where == "body")
                        parameter["schema"] = new JObject { ["type"] = type };
                    else
                        parameter["type"] = type;
                    parameters.Add(parameter);
                }
                var controller = api.ActionDescriptor.ControllerDescriptor.ControllerName;
                if (paths[path] == null)
                    paths[path] = new JObject();
                // Every operation here gets the same 200 OK response with no schema, whereas
                // Swashbuckle derives its responses from the action's return type, including a
                // schema for what it returns.
                paths[path][api.HttpMethod.Method.ToLowerInvariant()] = new JObject
                {
                    ["tags"] = new JArray(controller),
                    ["operationId"] = controller + "_" + api.ActionDescriptor.ActionName,
                    ["parameters"] = parameters,
                    ["responses"] = new JObject { ["200"] = new JObject { ["description"] = "OK" } }
                };
            }
            return new JObject
            {
                ["swagger"] = "2.0",
                ["info"] = new JObject { ["version"] = docs.Version, ["title"] = docs.Title },
                ["host"] = request.RequestUri.Authority,
                ["schemes"] = new JArray(request.RequestUri.Scheme),
                ["paths"] = paths
            };
        }

        private static string TypeName(Type type)
        {
            type = Nullable.GetUnderlyingType(type) ?? type;
            switch (Type.GetTypeCode(type))
            {
                case TypeCode.Boolean: return "boolean";
                case TypeCode.Byte: case TypeCode.Int16: case TypeCode.Int32: case TypeCode.Int64: return "integer";
                case TypeCode.Single: case TypeCode.Double: case TypeCode.Decimal: return "number";
                case TypeCode.String: case TypeCode.DateTime: case TypeCode.Char: return "string";
                default: return type.IsArray || typeof(System.Collections.IEnumerable).IsAssignableFrom(type) ? "array" : "object";
            }
        }

        internal static HttpResponseMessage Answer(string content, string mediaType)
        {
            if (content == null)
                return new HttpResponseMessage(HttpStatusCode.NotFound);
            return new HttpResponseMessage { Content = new StringContent(content, Encoding.UTF8, mediaType) };
        }
    }

    public class SwaggerDocsConfig
    {
        internal string Version { get; private set; }
        internal string Title { get; private set; }

        public void SingleApiVersion(string version, string title)
        {
            Version = version;
            Title = title;
        }
    }

    public class SwaggerEnabledConfiguration
    {
        private readonly HttpConfiguration httpConfig;
        private readonly SwaggerDocsConfig docs;

        internal SwaggerEnabledConfiguration(HttpConfiguration httpConfig, SwaggerDocsConfig docs)
        {
            this.httpConfig = httpConfig;
            this.docs = docs;
        }

        public void EnableSwaggerUi(Action<SwaggerUiConfig> configure)
        {
            // SwaggerUiConfig has no members in this stub, so the callback cannot set anything,
            // unlike Swashbuckle's, which offers options that change the served UI.
            configure(new SwaggerUiConfig());
            httpConfig.Routes.MapHttpRoute("swagger_ui", "swagger/ui/{*assetPath}", null, null, new SwaggerHandler(request =>
            {
                var doc = HttpConfigurationExtensions.Document(request, docs);
                var html = new StringBuilder("<html><head><title>" + HttpUtility.HtmlEncode(docs.Title) + "</title></head><body>");
                html.Append("<h1>" + HttpUtility.HtmlEncode(docs.Title) + "</h1><p><a href=\"../docs/" + docs.Version + "\">swagger/docs/" + docs.Version + "</a></p><ul>");
                foreach (var path in ((JObject)doc["paths"]).Properties())
                    foreach (var method in ((JObject)path.Value).Properties())
                        html.Append("<li>" + method.Name.ToUpperInvariant() + " " + HttpUtility.HtmlEncode(path.Name) + "</li>");
                return HttpConfigurationExtensions.Answer(html.Append("</ul></body></html>").ToString(), "text/html");
            }));
        }
    }

    public class SwaggerUiConfig
    {
    }

    internal class SwaggerHandler : HttpMessageHandler
    {
        private readonly Func<HttpRequestMessage, HttpResponseMessage> answer;

        public SwaggerHandler(Func<HttpRequestMessage, HttpResponseMessage> answer)
        {
            this.answer = answer;
        }

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            return Task.FromResult(answer(request));
        }
    }
}
