// Stand-in browser engine for Mono's WinForms WebBrowser (MONO_BROWSER_ENGINE=webkit loads the
// assembly mono-webkit and creates Mono.WebKit.WebBrowser). It parses pages with HtmlAgilityPack,
// serves http(s) from the folder MONO_WEBKIT_SITES names (FOLDER/HOST/PATH), and knows plain form
// semantics and submission. No JavaScript, no drawing. Members that no WinForms path used by the
// add-ins reaches throw NotSupportedException.
using System;
using System.IO;
using System.Net;
using System.Threading;
using System.Windows.Forms;
using Mono.WebBrowser;
using Mono.WebBrowser.DOM;

namespace Mono.WebKit
{
    public class WebBrowser : IWebBrowser
    {
        IntPtr handle;
        Document document;
        int loads;
        readonly Navigation navigation;

        public WebBrowser() { navigation = new Navigation(this); }

        public bool Load(IntPtr handle, int width, int height) { this.handle = handle; return true; }
        public void Shutdown() { }
        public void Resize(int width, int height) { }
        public void FocusIn(FocusOption focus) { }
        public void FocusOut() { }
        public void Activate() { }
        public void Deactivate() { }

        public bool Initialized => true;
        public IDocument Document => document;
        public INavigation Navigation => navigation;
        public IWindow Window => throw new NotSupportedException();
        public bool Offline { get => false; set => throw new NotSupportedException(); }
        public void ExecuteScript(string script) => throw new NotSupportedException();
        public void Render(byte[] data) => throw new NotSupportedException();
        public void Render(string html) => throw new NotSupportedException();
        public void Render(string html, string uri, string contentType) => throw new NotSupportedException();

        // Starts the load (Navigating, with the old page still current), fetches off the UI thread, then
        // swaps the document in and raises Navigated and DocumentCompleted; Navigate returns first.
        internal void Go(string url)
        {
            int load = Interlocked.Increment(ref loads);
            Raise(() => LoadStarted?.Invoke(this, new LoadStartedEventArgs(url, "")));
            ThreadPool.QueueUserWorkItem(_ => {
                string html;
                try { html = Fetch(url); }
                catch (System.Exception ex) { html = "<html><head><title>Error</title></head><body>error: " + WebUtility.HtmlEncode(ex.Message) + "</body></html>"; }
                Raise(() => {
                    if (load != loads) return;  // a later navigation took its place
                    document = new Document(this, url, html);
                    LoadCommited?.Invoke(this, new LoadCommitedEventArgs(url));
                });
                Raise(() => { if (load == loads) LoadFinished?.Invoke(this, new LoadFinishedEventArgs(url)); });
            });
        }

        // On the browser's own thread, after the caller has returned; each event apart, as an engine's
        // notifications come, so a handler that throws does not stop the next one.
        void Raise(Action action)
        {
            var control = Control.FromHandle(handle);
            if (control == null || control.IsDisposed) return;  // the browser was closed meanwhile
            try { control.BeginInvoke(action); } catch (InvalidOperationException) { }
        }

        static string Fetch(string url)
        {
            var uri = new Uri(url);
            if (uri.IsFile) return File.ReadAllText(uri.LocalPath);
            string sites = Environment.GetEnvironmentVariable("MONO_WEBKIT_SITES");
            if (string.IsNullOrEmpty(sites)) using (var client = new WebClient()) return client.DownloadString(uri);
            string path = Path.Combine(sites, uri.Host) + Uri.UnescapeDataString(uri.AbsolutePath);
            if (Directory.Exists(path)) path = Path.Combine(path, "index.html");
            return File.ReadAllText(path);
        }

        public event AlertEventHandler Alert;
        public event ContextMenuEventHandler ContextMenuShown;
        public event CreateNewWindowEventHandler CreateNewWindow;
        public event EventHandler Focus;
        public event NodeEventHandler KeyDown, KeyPress, KeyUp;
        public event LoadCommitedEventHandler LoadCommited;
        public event LoadFinishedEventHandler LoadFinished;
        public event LoadStartedEventHandler LoadStarted;
        public event NodeEventHandler MouseClick, MouseDoubleClick, MouseDown, MouseEnter, MouseLeave, MouseMove, MouseUp;
        public event NavigationRequestedEventHandler NavigationRequested;
        public event ProgressChangedEventHandler ProgressChanged;
        public event SecurityChangedEventHandler SecurityChanged;
        public event StatusChangedEventHandler StatusChanged;
    }

    class Navigation : INavigation
    {
        readonly WebBrowser browser;
        public Navigation(WebBrowser browser) { this.browser = browser; }

        public void Go(string url) => browser.Go(url);
        public void Go(string url, LoadFlags flags) => browser.Go(url);
        public void Go(int index) => throw new NotSupportedException();
        public void Go(int index, bool relative) => throw new NotSupportedException();
        public bool Back() => throw new NotSupportedException();
        public bool Forward() => throw new NotSupportedException();
        public void Home() => throw new NotSupportedException();
        // WinForms calls this when the browser is enabled or disabled: the page stays.
        public void Reload() { }
        public void Reload(ReloadOption option) { }
        public void Stop() { }
        public bool CanGoBack => false;
        public bool CanGoForward => false;
        public int HistoryCount => throw new NotSupportedException();
    }
}
