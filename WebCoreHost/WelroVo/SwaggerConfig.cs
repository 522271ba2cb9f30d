/*
 * Registers Swashbuckle on the given Web API configuration, describing a single API version "v3"
 * and enabling the Swagger UI with default settings.
 */
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Description;
using Swashbuckle.Application;

namespace WelroVo
{
    public class SwaggerConfig
    {
        public static void Register(HttpConfiguration config)
        {
            config.EnableSwagger(c =>
            {
                c.SingleApiVersion("v3", "WelroVo SDC Api");
            })
            .EnableSwaggerUi(c =>
            {
            });
        }
    }
}
