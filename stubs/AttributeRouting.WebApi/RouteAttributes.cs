// Stand-in for AttributeRouting.WebApi (namespace AttributeRouting.Web.Http), which no package
// registry here serves. It holds only what the project's API controllers (Lorvavex.APIs) use: the
// [GET("...")], [POST("...")], [PUT("...")] and [DELETE("...")] route attributes on actions.
// They are mapped onto Web API 2's own attribute routing: each attribute is a Web API 2
// IDirectRouteFactory (one route for its template, inline constraints such as {id:int} included,
// answering only its HTTP method) and an IActionHttpMethodProvider (the action accepts that
// method). Web API 2's MapHttpAttributeRoutes finds them; see AttributeRoutingExtensions.cs.
using System;
using System.Collections.ObjectModel;
using System.Net.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Routing;

namespace AttributeRouting.Web.Http
{
    /// <summary>
    /// A route template for one action, bound to one HTTP method.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true, Inherited = true)]
    public abstract class HttpRouteAttribute : Attribute, IDirectRouteFactory, IActionHttpMethodProvider
    {
        private readonly Collection<HttpMethod> httpMethods;

        protected HttpRouteAttribute(string routeUrl, HttpMethod httpMethod)
        {
            if (routeUrl == null) throw new ArgumentNullException("routeUrl");
            RouteUrl = routeUrl;
            httpMethods = new Collection<HttpMethod> { httpMethod };
        }

        /// <summary>
        /// The route template, relative to the prefix given when the routes are mapped.
        /// </summary>
        private string RouteUrl { get; set; }

        public Collection<HttpMethod> HttpMethods
        {
            get { return httpMethods; }
        }

        RouteEntry IDirectRouteFactory.CreateRoute(DirectRouteFactoryContext context)
        {
            // The context puts the controller's prefix before the template. The route answers its
            // own HTTP method only, so [POST("x")] and [PUT("x")] on one action make two routes
            // that never match the same request.
            IDirectRouteBuilder builder = context.CreateBuilder(RouteUrl);
            builder.Constraints["httpMethod"] = new HttpMethodConstraint(httpMethods[0]);
            return builder.Build();
        }
    }

    public sealed class GETAttribute : HttpRouteAttribute
    {
        public GETAttribute(string routeUrl) : base(routeUrl, HttpMethod.Get) { }
    }

    public sealed class POSTAttribute : HttpRouteAttribute
    {
        public POSTAttribute(string routeUrl) : base(routeUrl, HttpMethod.Post) { }
    }

    public sealed class PUTAttribute : HttpRouteAttribute
    {
        public PUTAttribute(string routeUrl) : base(routeUrl, HttpMethod.Put) { }
    }

    public sealed class DELETEAttribute : HttpRouteAttribute
    {
        public DELETEAttribute(string routeUrl) : base(routeUrl, HttpMethod.Delete) { }
    }
}
