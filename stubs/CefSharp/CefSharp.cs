// Stand-in for CefSharp and CefSharp.WinForms (the embedded Chromium renderer): only the members
// the ePub reader control calls. No page is rendered: the browser is a plain Control that, once its
// handle exists, raises its initialized, loading, title and main-frame-loaded events; scripts it
// is asked to evaluate are written to standard output as "[page] script" and succeed with the
// result its host has set for that script with SetScriptResult (no result otherwise), as the
// page's own scripts would answer; PostMessage raises JavascriptMessageReceived as the page's own
// messages would.
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows.Forms;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CefSharp
{
    public interface IBrowserProcessHandler { }

    public class CefSettings
    {
        public string CachePath { get; set; }
        public CommandLineArgDictionary CefCommandLineArgs { get; } = new CommandLineArgDictionary();
    }

    public class CommandLineArgDictionary : Dictionary<string, string>
    {
        public void Add(string switchName) => Add(switchName, string.Empty);
    }

    public static class Cef
    {
        public static bool IsInitialized { get; private set; }
        public static string ChromiumVersion => "stand-in";
        public static string CefVersion => "stand-in";
        public static string CefSharpVersion => "stand-in";

        public static void EnableHighDPISupport() { }

        public static bool Initialize(CefSettings settings, bool performDependencyCheck, IBrowserProcessHandler browserProcessHandler)
        {
            if (IsInitialized)
                throw new InvalidOperationException("Cef can only be initialized once per process.");
            return IsInitialized = true;
        }

        public static void Shutdown() => IsInitialized = false;
    }

    public class JavascriptResponse
    {
        public string Message { get; set; }
        public object Result { get; set; }
        public bool Success { get; set; }
    }

    public interface IFrame
    {
        bool IsMain { get; }
        Task<JavascriptResponse> EvaluateScriptAsync(string script);
    }

    public class LoadingStateChangedEventArgs : EventArgs
    {
        public bool IsLoading { get; set; }
    }

    public class FrameLoadEndEventArgs : EventArgs
    {
        public IFrame Frame { get; set; }
    }

    public class ConsoleMessageEventArgs : EventArgs
    {
        public int Line { get; set; }
        public string Source { get; set; }
        public string Message { get; set; }
    }

    public class StatusMessageEventArgs : EventArgs
    {
        public string Value { get; set; }
    }

    public class TitleChangedEventArgs : EventArgs
    {
        public string Title { get; set; }
    }

    public class JavascriptMessageReceivedEventArgs : EventArgs
    {
        public object Message { get; set; }

        /// <summary>The page's message (a JSON text or an object) as T, or default when it does not fit.</summary>
        public T ConvertMessageTo<T>()
        {
            try
            {
                return Message is string text ? JsonConvert.DeserializeObject<T>(text) : JToken.FromObject(Message).ToObject<T>();
            }
            catch (JsonException)
            {
                return default(T);
            }
        }
    }

    public static class WebBrowserExtensions
    {
        public static void ShowDevTools(this WinForms.ChromiumWebBrowser browser) => Console.WriteLine("[devtools] " + browser.Address);
    }
}

namespace CefSharp.WinForms
{
    public class ChromiumWebBrowser : Control
    {
        private sealed class MainFrame : IFrame
        {
            public readonly Dictionary<string, object> ScriptResults = new Dictionary<string, object>();

            public bool IsMain => true;

            public Task<JavascriptResponse> EvaluateScriptAsync(string script)
            {
                Console.WriteLine("[page] " + script);
                ScriptResults.TryGetValue(script, out object result);
                return Task.FromResult(new JavascriptResponse { Success = true, Message = string.Empty, Result = result });
            }
        }

        private readonly MainFrame _mainFrame = new MainFrame();

        public ChromiumWebBrowser(string address)
        {
            Address = address;
            Dock = DockStyle.Fill;
            // The render widget the host looks for among the browser's children.
            Controls.Add(new Control { Name = "Chrome_RenderWidgetHostHWND", Dock = DockStyle.Fill });
        }

        public string Address { get; }
        public bool IsBrowserInitialized { get; private set; }

        public event EventHandler IsBrowserInitializedChanged;
        public event EventHandler<LoadingStateChangedEventArgs> LoadingStateChanged;
        public event EventHandler<FrameLoadEndEventArgs> FrameLoadEnd;
        public event EventHandler<ConsoleMessageEventArgs> ConsoleMessage;
        public event EventHandler<StatusMessageEventArgs> StatusMessage;
        public event EventHandler<TitleChangedEventArgs> TitleChanged;
        public event EventHandler<JavascriptMessageReceivedEventArgs> JavascriptMessageReceived;

        public IFrame GetMainFrame() => _mainFrame;

        /// <summary>The result the page gives for this script, exactly as it is evaluated (e.g. "getAllText();").</summary>
        public void SetScriptResult(string script, object result)
        {
            _mainFrame.ScriptResults[script] = result;
        }

        /// <summary>Raises JavascriptMessageReceived as the page's CefSharp.PostMessage does.</summary>
        public void PostMessage(object message)
        {
            JavascriptMessageReceived?.Invoke(this, new JavascriptMessageReceivedEventArgs { Message = message });
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            BeginInvoke(new Action(() =>
            {
                IsBrowserInitialized = true;
                IsBrowserInitializedChanged?.Invoke(this, EventArgs.Empty);
                LoadingStateChanged?.Invoke(this, new LoadingStateChangedEventArgs { IsLoading = true });
                StatusMessage?.Invoke(this, new StatusMessageEventArgs { Value = Address });
                ConsoleMessage?.Invoke(this, new ConsoleMessageEventArgs { Line = 1, Source = Address, Message = "page loaded" });
                TitleChanged?.Invoke(this, new TitleChangedEventArgs { Title = System.IO.Path.GetFileName(Address) });
                FrameLoadEnd?.Invoke(this, new FrameLoadEndEventArgs { Frame = _mainFrame });
                LoadingStateChanged?.Invoke(this, new LoadingStateChangedEventArgs { IsLoading = false });
            }));
        }
    }
}
