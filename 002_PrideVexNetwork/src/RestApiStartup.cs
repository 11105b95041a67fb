/*
 * Builds the Web API configuration that RestApi's OWIN host uses at startup.
 */
using System.Linq;
using System.Net.Http.Headers;
using System.Web.Http;
using Owin;

namespace PrideVex.Network
{
    public class RestApiStartup
    {
        public void Configuration(IAppBuilder appBuilder)
        {
            //http://stackoverflow.com/questions/9847564/how-do-i-get-asp-net-webapi-to-return-json-instead-of-xml-using-chrome
            HttpConfiguration httpConfig = new HttpConfiguration();
            // A path such as api/orders/list/42 maps to controller orders, action list and request
            // 42. Action and request may be omitted.
            httpConfig.Routes.MapHttpRoute("API Default", "api/{controller}/{action}/{request}",
            new
            {
                request = RouteParameter.Optional,
                action = RouteParameter.Optional
            });

            // Removing application/xml from the XML formatter means requests that ask for XML, as
            // browsers do, get JSON instead.
            MediaTypeHeaderValue value = httpConfig.Formatters.XmlFormatter.SupportedMediaTypes.FirstOrDefault(t => t.MediaType == "application/xml");
            httpConfig.Formatters.XmlFormatter.SupportedMediaTypes.Remove(value);

            appBuilder.UseWebApi(httpConfig);
        }
    }
} 
