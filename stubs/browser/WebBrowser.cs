// Stand-in for a browser engine, which Debian's Mono lacks: Windows Forms' WebBrowser loads it
// as the assembly mono-webkit when MONO_BROWSER_ENGINE=webkit. It fetches pages with WebClient,
// finds elements by id in the page's HTML, and shows the page's text and links in a LinkLabel;
// it renders nothing else. It is C#, the one part that is not Visual Basic, because Visual
// Basic cannot implement IWebBrowser: its CreateNewWindow event's delegate returns a value (BC31084).
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Mono.WebBrowser;
using Mono.WebBrowser.DOM;

#pragma warning disable 67
namespace Mono.WebKit
{
    /// <summary>
    /// Load takes the host control from the window handle and builds an empty view. Go posts Open
    /// to that control's message loop. Open resolves the address against the current Url and
    /// downloads it into Html, or stores the exception's message there on failure. It then raises
    /// the started, committed and finished events in that order and rebuilds the view. Element
    /// reads and rewrites the same Html field, so setting its InnerHTML redraws through Show.
    /// </summary>
    public class WebBrowser : IWebBrowser, INavigation
    {
        internal string Html = "", Url;
        Control control;
        LinkLabel view;

        public bool Load(IntPtr handle, int width, int height)
        {
            control = Control.FromHandle(handle);
            Show();
            return true;
        }

        public INavigation Navigation => this;
        public IDocument Document => Url == null ? null : new Element(this, null);

        // Loads the page after the current call returns, as a browser does.
        public void Go(string url) => control.BeginInvoke((Action)(() => Open(url)));

        void Open(string url)
        {
            url = Url == null ? url : new Uri(new Uri(Url), url).AbsoluteUri;
            LoadStarted?.Invoke(this, new LoadStartedEventArgs(url, ""));
            try { Html = new WebClient().DownloadString(url); } catch (System.Exception e) { Html = e.Message; }
            Url = url;
            LoadCommited?.Invoke(this, new LoadCommitedEventArgs(url));
            Show();
            LoadFinished?.Invoke(this, new LoadFinishedEventArgs(url));
        }

        // The page's text without tags, each <a href> a link (an image-only link shows its href).
        // A new LinkLabel each time: Mono's keeps the index of its focused link when the links change.
        internal void Show()
        {
            var text = new StringBuilder();
            var links = new List<LinkLabel.Link>();
            string html = Regex.Replace(Html.Replace("\0", ""), "<br[^>]*>|</(div|h\\d|p)>", "\n", RegexOptions.IgnoreCase);
            foreach (Match part in Regex.Matches(html, "<a [^>]*href=['\"]([^'\"]*)['\"][^>]*>(.*?)</a>|<[^>]*>|[^<]+", RegexOptions.IgnoreCase | RegexOptions.Singleline))
            {
                if (!part.Value.StartsWith("<")) text.Append(part.Value);
                if (!part.Groups[1].Success) continue;
                string label = Regex.Replace(part.Groups[2].Value, "<[^>]*>", "");
                if (label == "") label = part.Groups[1].Value;
                links.Add(new LinkLabel.Link(text.Length, label.Length, part.Groups[1].Value));
                text.Append(label);
            }
            var next = new LinkLabel { Dock = DockStyle.Fill, Text = text.ToString() };
            next.Links.Clear();
            links.ForEach(link => next.Links.Add(link));
            next.LinkClicked += (sender, e) => Go((string)e.Link.LinkData);
            control.Controls.Add(next);
            view?.Dispose();
            view = next;
        }

        public void Go(string url, LoadFlags flags) => Go(url);
        public void Activate() { }
        public void Deactivate() { }
        /// <summary>
        /// Scripts are never run and the Render overloads ignore what they are given, unlike a
        /// browser engine; only pages fetched through Go are shown.
        /// </summary>
        public void ExecuteScript(string script) { }
        public void FocusIn(FocusOption focus) { }
        public void FocusOut() { }
        public void Render(byte[] data) { }
        public void Render(string html) { }
        public void Render(string html, string uri, string contentType) { }
        public void Resize(int width, int height) { }
        public void Shutdown() { }
        public bool Initialized => true;
        public bool Offline { get; set; }
        public IWindow Window => null;
        public event AlertEventHandler Alert;
        public event ContextMenuEventHandler ContextMenuShown;
        public event CreateNewWindowEventHandler CreateNewWindow;
        public event EventHandler Focus;
        public event NodeEventHandler KeyDown, KeyPress, KeyUp, MouseClick, MouseDoubleClick, MouseDown, MouseEnter, MouseLeave, MouseMove, MouseUp;
        public event LoadCommitedEventHandler LoadCommited;
        public event LoadFinishedEventHandler LoadFinished;
        public event LoadStartedEventHandler LoadStarted;
        public event NavigationRequestedEventHandler NavigationRequested;
        public event ProgressChangedEventHandler ProgressChanged;
        public event SecurityChangedEventHandler SecurityChanged;
        public event StatusChangedEventHandler StatusChanged;
        /// <summary>
        /// No history is kept: Back and Forward always return false, and going by index or to the
        /// home page does nothing, where an engine would move between visited pages.
        /// </summary>
        public bool Back() => false;
        public bool Forward() => false;
        public void Go(int index) { }
        public void Go(int index, bool relative) { }
        public void Home() { }
        public void Reload() => Reload(ReloadOption.None);

        // Mono's Windows Forms reloads through Refresh whenever the form is enabled again, as after a
        // message box, and marks the page not ready; the page stays as it is, so it is ready again.
        public void Reload(ReloadOption option)
        {
            if (Url != null) typeof(WebBrowserBase).GetField("documentReady", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(control, true);
        }

        public void Stop() { }
        public bool CanGoBack => false;
        public bool CanGoForward => false;
        public int HistoryCount => 0;
    }

    // The page (id null) or the tag with an id in it.
    public class Element : IDocument, IElement
    {
        readonly WebBrowser page;
        readonly string id;

        public Element(WebBrowser page, string id) { this.page = page; this.id = id; }

        // Where the element's content starts in the page's HTML, or -1 when no tag has the id.
        int Find(out int length)
        {
            Match open = Regex.Match(page.Html, "<(\\w+)[^>]*\\sid=['\"]" + Regex.Escape(id) + "['\"][^>]*>");
            int start = open.Index + open.Length, depth = 1;
            length = page.Html.Length - start;
            foreach (Match tag in new Regex("<(/?)" + open.Groups[1].Value + "\\b", RegexOptions.IgnoreCase).Matches(page.Html, start))
                if ((depth += tag.Groups[1].Value == "" ? 1 : -1) == 0) { length = tag.Index - start; break; }
            return open.Success ? start : -1;
        }

        public IElement GetElementById(string id)
        {
            var element = new Element(page, id);
            return element.Find(out _) < 0 ? null : element;
        }

        public string InnerHTML
        {
            get => page.Html.Substring(Find(out int length), length);
            set
            {
                int start = Find(out int length);
                page.Html = page.Html.Remove(start, length).Insert(start, value);
                page.Show();
            }
        }

        public string Url => page.Url;
        /// <summary>
        /// Only GetElementById and InnerHTML work. Every other DOM member returns null, zero or
        /// false, or has an empty body, so a caller finds no nodes, attributes, collections or
        /// events here.
        /// </summary>
        public IAttribute CreateAttribute(string name) => null;
        public IElement CreateElement(string tagName) => null;
        public IElement GetElement(int x, int y) => null;
        public IElementCollection GetElementsByTagName(string id) => null;
        public string InvokeScript(string script) => null;
        public void Write(string text) { }
        public IElement Active => null;
        public string ActiveLinkColor { get; set; }
        public IElementCollection Anchors => null;
        public IElementCollection Applets => null;
        public string BackColor { get; set; }
        public string Background { get; set; }
        public IElement Body => null;
        public string Charset { get; set; }
        public string Cookie { get; set; }
        public IDocumentType DocType => null;
        public IElement DocumentElement => null;
        public string Domain => null;
        public string ForeColor { get; set; }
        public IElementCollection Forms => null;
        public IElementCollection Images => null;
        public IDOMImplementation Implementation => null;
        public string LinkColor { get; set; }
        public IElementCollection Links => null;
        public IStylesheetList Stylesheets => null;
        public string Title { get; set; }
        public string VisitedLinkColor { get; set; }
        public IWindow Window => null;
        public event EventHandler LoadStopped;
        public IElement AppendChild(IElement child) => null;
        public void Blur() { }
        public void Focus() { }
        public string GetAttribute(string name) => null;
        public bool HasAttribute(string name) => false;
        public void ScrollIntoView(bool alignWithTop) { }
        public void SetAttribute(string name, string value) { }
        public IElementCollection All => null;
        public IElementCollection Children => null;
        public int ClientHeight => 0;
        public int ClientWidth => 0;
        public Stream ContentStream => null;
        public bool Disabled { get; set; }
        public string InnerText { get; set; }
        public int OffsetHeight => 0;
        public int OffsetLeft => 0;
        public IElement OffsetParent => null;
        public int OffsetTop => 0;
        public int OffsetWidth => 0;
        public string OuterHTML { get; set; }
        public string OuterText { get; set; }
        public int ScrollHeight => 0;
        public int ScrollLeft { get; set; }
        public int ScrollTop { get; set; }
        public int ScrollWidth => 0;
        public string Style { get; set; }
        public int TabIndex { get; set; }
        public string TagName => null;
        public INode AppendChild(INode child) => null;
        public void AttachEventHandler(string eventName, Delegate handler) { }
        public void AttachEventHandler(string eventName, EventHandler handler) { }
        public void DetachEventHandler(string eventName, Delegate handler) { }
        public void DetachEventHandler(string eventName, EventHandler handler) { }
        public void FireEvent(string eventName) { }
        public INode InsertBefore(INode newChild, INode refChild) => null;
        public INode RemoveChild(INode child) => null;
        public INode ReplaceChild(INode newChild, INode oldChild) => null;
        public IntPtr AccessibleObject => IntPtr.Zero;
        public IAttributeCollection Attributes => null;
        public INodeList ChildNodes => null;
        public INode FirstChild => null;
        public INode LastChild => null;
        public string LocalName => null;
        public INode Next => null;
        public IDocument Owner => null;
        public INode Parent => null;
        public INode Previous => null;
        public NodeType Type => NodeType.Element;
        public string Value { get; set; }
        public event NodeEventHandler Click, DoubleClick, KeyDown, KeyPress, KeyUp, MouseDown, MouseEnter, MouseLeave, MouseMove, MouseOver, MouseUp, OnBlur, OnFocus;
    }
}
