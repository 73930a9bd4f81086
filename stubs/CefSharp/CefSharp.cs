// Stand-in for CefSharp (the Chromium Embedded Framework wrapper): no Chromium renders here. Settings and
// scheme registrations are kept, resource handlers answer with an empty response, and JavaScript callbacks
// are plain delegates that the host code can register and call.
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace CefSharp
{
    public enum CefState { Default, Enabled, Disabled }

    public class CefCustomScheme
    {
        public string SchemeName { get; set; }
        public string DomainName { get; set; }
        public ISchemeHandlerFactory SchemeHandlerFactory { get; set; }
        public bool IsCorsEnabled { get; set; }
        public bool IsStandard { get; set; }
    }

    public class CefSettings
    {
        public bool IgnoreCertificateErrors { get; set; }
        public string BrowserSubprocessPath { get; set; }
        public string LocalesDirPath { get; set; }
        public string ResourcesDirPath { get; set; }
        public List<CefCustomScheme> CefCustomSchemes { get; } = new List<CefCustomScheme>();

        public void RegisterScheme(CefCustomScheme scheme)
        {
            CefCustomSchemes.Add(scheme);
        }
    }

    public class BrowserSettings
    {
        public CefState WebSecurity { get; set; }
    }

    public static class Cef
    {
        public static CefSettings Settings { get; private set; }
        public static bool IsInitialized { get; private set; }

        public static bool Initialize(CefSettings settings, bool performDependencyCheck, object browserProcessHandler)
        {
            Settings = settings;
            IsInitialized = true;
            return true;
        }

        public static void Shutdown()
        {
            IsInitialized = false;
        }
    }

    public interface IBrowser { }

    public interface IFrame { }

    public interface ICallback : IDisposable
    {
        void Continue();
    }

    public interface IPostDataElement
    {
        byte[] Bytes { get; }
    }

    public interface IPostData
    {
        IList<IPostDataElement> Elements { get; }
    }

    public interface IRequest
    {
        string Method { get; }
        IPostData PostData { get; }
    }

    public interface IResourceHandler { }

    public interface ISchemeHandlerFactory
    {
        IResourceHandler Create(IBrowser browser, IFrame frame, string schemeName, IRequest request);
    }

    public class ResourceHandler : IResourceHandler
    {
        public virtual bool ProcessRequestAsync(IRequest request, ICallback callback)
        {
            callback?.Continue();
            return true;
        }
    }

    public class JavascriptResponse
    {
        public bool Success { get; set; }
        public object Result { get; set; }
    }

    public interface IJavascriptCallback : IDisposable
    {
        Task<JavascriptResponse> ExecuteAsync(params object[] parms);
    }

    public class LoadingStateChangedEventArgs : EventArgs
    {
        public LoadingStateChangedEventArgs(bool isLoading)
        {
            IsLoading = isLoading;
        }

        public bool IsLoading { get; }
    }

    public class ConsoleMessageEventArgs : EventArgs
    {
        public ConsoleMessageEventArgs(string message, int line)
        {
            Message = message;
            Line = line;
        }

        public string Message { get; }
        public int Line { get; }
    }
}
