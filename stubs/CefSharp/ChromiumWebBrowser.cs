// Stand-in for CefSharp.OffScreen.ChromiumWebBrowser: an off-screen browser without a renderer. It keeps the
// objects bound for JavaScript, reports itself initialised on CreateBrowser and loaded after LoadHtml.
using System;
using System.Collections.Generic;

namespace CefSharp.OffScreen
{
    public class ChromiumWebBrowser : IDisposable
    {
        public ChromiumWebBrowser(string address, BrowserSettings browserSettings, object requestContext, bool automaticallyCreateBrowser)
        {
            Address = address;
            BrowserSettings = browserSettings;
            if (automaticallyCreateBrowser)
            {
                CreateBrowser(IntPtr.Zero);
            }
        }

        public string Address { get; private set; }
        public string Html { get; private set; }
        public BrowserSettings BrowserSettings { get; }
        public Dictionary<string, object> JsObjects { get; } = new Dictionary<string, object>();
        public bool IsDisposed { get; private set; }

        public event EventHandler BrowserInitialized;
        public event EventHandler<LoadingStateChangedEventArgs> LoadingStateChanged;
        public event EventHandler<ConsoleMessageEventArgs> ConsoleMessage;

        public void RegisterJsObject(string name, object objectToBind)
        {
            JsObjects[name] = objectToBind;
        }

        public void CreateBrowser(IntPtr windowHandle)
        {
            BrowserInitialized?.Invoke(this, EventArgs.Empty);
        }

        public void LoadHtml(string html, string url)
        {
            Html = html;
            Address = url;
            LoadingStateChanged?.Invoke(this, new LoadingStateChangedEventArgs(true));
            LoadingStateChanged?.Invoke(this, new LoadingStateChangedEventArgs(false));
        }

        public void Dispose()
        {
            IsDisposed = true;
        }
    }
}
