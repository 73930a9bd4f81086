// Stands in for Microsoft.Owin.Hosting's WebApp.Start<TStartup>(url) with the HttpListener self-host:
// the Startup class's Configuration(IAppBuilder) fills the pipeline, a HttpListener on the url hands each
// request to it through HttpMessageInvoker, and disposing the result stops the listener.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http.Controllers;
using Owin;

namespace Microsoft.Owin.Hosting
{
    public static class WebApp
    {
        public static IDisposable Start<TStartup>(string url)
        {
            var app = new AppBuilder();
            var startup = Activator.CreateInstance<TStartup>();
            typeof(TStartup).GetMethod("Configuration", new[] { typeof(IAppBuilder) }).Invoke(startup, new object[] { app });
            var host = new ListenerHost(url, app.Build());
            host.Start();
            return host;
        }

        private class AppBuilder : IAppBuilder
        {
            private readonly List<HttpMessageHandler> _handlers = new List<HttpMessageHandler>();

            public IDictionary<string, object> Properties { get; } = new Dictionary<string, object>();

            public IAppBuilder Use(object middleware, params object[] args)
            {
                _handlers.Add((HttpMessageHandler)middleware);
                return this;
            }

            public HttpMessageHandler Build()
            {
                HttpMessageHandler inner = _handlers.Last();
                for (var i = _handlers.Count - 2; i >= 0; i--)
                {
                    var outer = (DelegatingHandler)_handlers[i];
                    outer.InnerHandler = inner;
                    inner = outer;
                }
                return inner;
            }
        }

        private class ListenerHost : IDisposable
        {
            private readonly HttpListener _listener = new HttpListener();
            private readonly HttpMessageInvoker _invoker;

            public ListenerHost(string url, HttpMessageHandler handler)
            {
                _listener.Prefixes.Add(url);
                _invoker = new HttpMessageInvoker(handler, disposeHandler: true);
            }

            public void Start()
            {
                _listener.Start();
                Task.Run(Listen);
            }

            private async Task Listen()
            {
                while (_listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = await _listener.GetContextAsync(); }
                    catch (Exception) { return; }
                    var _ = Task.Run(() => Handle(context));
                }
            }

            private async Task Handle(HttpListenerContext context)
            {
                try
                {
                    using (var request = ToRequestMessage(context.Request))
                    using (var response = await _invoker.SendAsync(request, CancellationToken.None))
                        await WriteResponse(response, context.Response);
                }
                catch (Exception)
                {
                    context.Response.StatusCode = 500;
                }
                finally
                {
                    context.Response.Close();
                }
            }

            private static HttpRequestMessage ToRequestMessage(HttpListenerRequest source)
            {
                var request = new HttpRequestMessage(new HttpMethod(source.HttpMethod), source.Url);
                if (source.HasEntityBody)
                    request.Content = new StreamContent(source.InputStream);
                foreach (string name in source.Headers)
                {
                    var values = source.Headers.GetValues(name);
                    if (!request.Headers.TryAddWithoutValidation(name, values) && request.Content != null)
                        request.Content.Headers.TryAddWithoutValidation(name, values);
                }
                request.SetRequestContext(new HttpRequestContext { IsLocal = source.IsLocal, VirtualPathRoot = "/" });
                return request;
            }

            private static async Task WriteResponse(HttpResponseMessage source, HttpListenerResponse target)
            {
                target.StatusCode = (int)source.StatusCode;
                foreach (var header in source.Headers)
                    target.Headers.Add(header.Key, string.Join(", ", header.Value));
                if (source.Content == null)
                    return;
                var body = await source.Content.ReadAsByteArrayAsync();
                if (source.Content.Headers.ContentType != null)
                    target.ContentType = source.Content.Headers.ContentType.ToString();
                target.ContentLength64 = body.Length;
                await target.OutputStream.WriteAsync(body, 0, body.Length);
            }

            public void Dispose()
            {
                _listener.Close();
                _invoker.Dispose();
            }
        }
    }
}
