// The stand-in engine's DOM over HtmlAgilityPack: what Mono's HtmlDocument, HtmlElement and
// HtmlElementCollection call, with plain form semantics ("value" on INPUT, TEXTAREA and SELECT,
// "selected" on OPTION) and form submission by navigation.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using HtmlAgilityPack;
using Mono.WebBrowser.DOM;

namespace Mono.WebKit
{
    abstract class Node : INode
    {
        protected Document doc;
        internal readonly HtmlNode node;
        protected Node(Document doc, HtmlNode node) { this.doc = doc; this.node = node; }

        // Mono's HtmlElement.InvokeMember goes through Owner.InvokeScript: the document remembers
        // which element asked.
        public IDocument Owner { get { doc.Caller = this as Element; return doc; } }
        public INode Parent => node.ParentNode == null ? null : doc.Wrap(node.ParentNode);
        public NodeType Type => node.NodeType == HtmlNodeType.Document ? NodeType.Document : NodeType.Element;
        public string LocalName => node.Name;
        public INodeList ChildNodes => throw new NotSupportedException();
        public INode FirstChild => throw new NotSupportedException();
        public INode LastChild => throw new NotSupportedException();
        public INode Next => throw new NotSupportedException();
        public INode Previous => throw new NotSupportedException();
        public IAttributeCollection Attributes => throw new NotSupportedException();
        public IntPtr AccessibleObject => throw new NotSupportedException();
        public string Value { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public INode AppendChild(INode child) => throw new NotSupportedException();
        public INode InsertBefore(INode newChild, INode refChild) => throw new NotSupportedException();
        public INode RemoveChild(INode child) => throw new NotSupportedException();
        public INode ReplaceChild(INode newChild, INode oldChild) => throw new NotSupportedException();
        /// <summary>
        /// Handlers passed here are accepted and then dropped, so they never run; a real engine
        /// calls them when the event fires.
        /// </summary>
        public void AttachEventHandler(string eventName, Delegate handler) { }
        public void AttachEventHandler(string eventName, EventHandler handler) { }
        public void DetachEventHandler(string eventName, Delegate handler) { }
        public void DetachEventHandler(string eventName, EventHandler handler) { }
        public void FireEvent(string eventName) => throw new NotSupportedException();

        // No page events are raised here: there is no pointer or keyboard in this engine.
        public event NodeEventHandler Click, DoubleClick, KeyDown, KeyPress, KeyUp, MouseDown, MouseEnter,
            MouseLeave, MouseMove, MouseOver, MouseUp, OnBlur, OnFocus;
    }

    class Element : Node, IElement
    {
        public Element(Document doc, HtmlNode node) : base(doc, node) { }

        string Tag => node.Name.ToLowerInvariant();
        public string TagName => node.Name.ToUpperInvariant();

        public string GetAttribute(string name)
        {
            name = name.ToLowerInvariant();
            if (name == "value" && Tag == "textarea") return WebUtility.HtmlDecode(node.InnerHtml);
            if (name == "value" && Tag == "select")
            {
                // For a multiple select with nothing selected this still falls back to the first
                // option, where a browser gives an empty value, and only the first selected option
                // counts.
                var option = node.Descendants("option").FirstOrDefault(o => o.Attributes["selected"] != null)
                             ?? node.Descendants("option").FirstOrDefault();
                return option == null ? "" : new Element(doc, option).GetAttribute("value");
            }
            // Only leading and trailing space is trimmed; a browser also collapses inner runs of
            // whitespace in an option's text.
            if (name == "value" && Tag == "option" && node.Attributes["value"] == null) return WebUtility.HtmlDecode(node.InnerText).Trim();
            var attribute = node.Attributes[name];
            return attribute == null ? "" : WebUtility.HtmlDecode(attribute.Value);
        }

        public void SetAttribute(string name, string value)
        {
            name = name.ToLowerInvariant();
            if (name == "value" && Tag == "textarea") { node.InnerHtml = WebUtility.HtmlEncode(value); return; }
            if (name == "value" && Tag == "select")
            {
                var option = node.Descendants("option").FirstOrDefault(o => new Element(doc, o).GetAttribute("value") == value);
                if (option != null) new Element(doc, option).SetAttribute("selected", "selected");
                return;
            }
            if (name == "selected" && Tag == "option")
            {
                var select = node.Ancestors("select").FirstOrDefault();
                if (select != null && select.Attributes["multiple"] == null)
                    foreach (var other in select.Descendants("option")) other.Attributes.Remove("selected");
            }
            node.SetAttributeValue(name, value);
        }

        public bool HasAttribute(string name) => node.Attributes[name.ToLowerInvariant()] != null;

        public string InnerText
        {
            // INPUT and TEXTAREA report their value as text here, while a browser's innerText for
            // such controls is empty.
            get => Tag == "input" || Tag == "textarea" ? GetAttribute("value") : WebUtility.HtmlDecode(node.InnerText);
            set { if (Tag == "input" || Tag == "textarea") SetAttribute("value", value); else node.InnerHtml = WebUtility.HtmlEncode(value); }
        }
        public string InnerHTML { get => node.InnerHtml; set => node.InnerHtml = value; }
        public string OuterHTML { get => node.OuterHtml; set => throw new NotSupportedException(); }
        public string OuterText { get => InnerText; set => throw new NotSupportedException(); }

        public IElementCollection All => doc.Collection(node.Descendants().Where(n => n.NodeType == HtmlNodeType.Element));
        public IElementCollection Children => doc.Collection(node.ChildNodes.Where(n => n.NodeType == HtmlNodeType.Element));
        public IElementCollection GetElementsByTagName(string id) => doc.Collection(node.Descendants(id.ToLowerInvariant()));

        public IElement AppendChild(IElement child) => throw new NotSupportedException();
        public void Blur() => throw new NotSupportedException();
        public void Focus() => throw new NotSupportedException();
        public void ScrollIntoView(bool alignWithTop) => throw new NotSupportedException();
        public int ClientHeight => throw new NotSupportedException();
        public int ClientWidth => throw new NotSupportedException();
        public System.IO.Stream ContentStream => throw new NotSupportedException();
        public bool Disabled { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public int OffsetHeight => throw new NotSupportedException();
        public int OffsetLeft => throw new NotSupportedException();
        public IElement OffsetParent => throw new NotSupportedException();
        public int OffsetTop => throw new NotSupportedException();
        public int OffsetWidth => throw new NotSupportedException();
        public int ScrollHeight => throw new NotSupportedException();
        public int ScrollLeft { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public int ScrollTop { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public int ScrollWidth => throw new NotSupportedException();
        public string Style { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public int TabIndex { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
    }

    class Document : Node, IDocument
    {
        readonly WebBrowser browser;
        readonly Dictionary<HtmlNode, Element> elements = new Dictionary<HtmlNode, Element>();
        internal Element Caller;

        static Document() { HtmlNode.ElementsFlags.Remove("form"); }

        public Document(WebBrowser browser, string url, string html) : base(null, Parse(html))
        {
            this.browser = browser;
            doc = this;
            Url = url;
        }

        static HtmlNode Parse(string html)
        {
            var page = new HtmlAgilityPack.HtmlDocument { OptionOutputOriginalCase = true };
            page.LoadHtml(html);
            return page.DocumentNode;
        }

        internal INode Wrap(HtmlNode n) => n.NodeType == HtmlNodeType.Document ? (INode)this : Element(n);

        internal Element Element(HtmlNode n)
        {
            if (!elements.TryGetValue(n, out var element)) elements[n] = element = new Element(this, n);
            return element;
        }

        internal IElementCollection Collection(IEnumerable<HtmlNode> nodes) => new ElementCollection(nodes.Select(Element).ToList());

        public string Url { get; }
        public string Title { get => WebUtility.HtmlDecode(node.SelectSingleNode("//title")?.InnerText ?? ""); set => throw new NotSupportedException(); }
        public IElement DocumentElement => Element(node.SelectSingleNode("/html") ?? node.ChildNodes.FirstOrDefault(n => n.NodeType == HtmlNodeType.Element) ?? node);
        public IElement Body => Element(node.SelectSingleNode("//body") ?? node.SelectSingleNode("/html") ?? node);
        public IElementCollection Forms => Collection(node.Descendants("form"));
        public IElement GetElementById(string id) => (IElement)DocumentElement.All.Cast<Element>().FirstOrDefault(e => e.GetAttribute("id") == id);
        public IElementCollection GetElementsByTagName(string id) => Collection(node.Descendants(id.ToLowerInvariant()));

        // There is no JavaScript here: only the form's submit and a submit control's click act.
        public string InvokeScript(string script)
        {
            string method = script.Replace("eval ('", "").Replace("()');", "").Trim().ToLowerInvariant();
            var element = Caller;
            Caller = null;
            if (element == null) return null;
            var tag = element.TagName;
            var type = element.GetAttribute("type").ToLowerInvariant();
            if (method == "submit" && tag == "FORM") Submit(element.node, null);
            else if (method == "click" && (tag == "BUTTON" && type != "button" || tag == "INPUT" && (type == "submit" || type == "image")))
            {
                var form = element.node.Ancestors("form").FirstOrDefault();
                if (form != null) Submit(form, element.node);
            }
            return null;
        }

        // GET carries the fields as the query string; POST goes to the action alone.
        void Submit(HtmlNode form, HtmlNode clicked)
        {
            string action = form.GetAttributeValue("action", "");
            // GetLeftPart drops the action's own query and fragment for every method; a browser
            // keeps the action's query on a POST.
            string target = new Uri(new Uri(Url), action == "" ? Url : action).GetLeftPart(UriPartial.Path);
            if (form.GetAttributeValue("method", "get").ToLowerInvariant() != "post")
            {
                var fields = new List<string>();
                foreach (var field in form.Descendants().Where(n => n.Name == "input" || n.Name == "select" || n.Name == "textarea"))
                {
                    string name = field.GetAttributeValue("name", "");
                    string type = field.GetAttributeValue("type", "").ToLowerInvariant();
                    // Disabled controls are not skipped, unlike a browser, which leaves them out
                    // of the submitted fields.
                    if (name == "" || (type == "submit" || type == "image" || type == "button") && field != clicked) continue;
                    if ((type == "checkbox" || type == "radio") && field.Attributes["checked"] == null) continue;
                    // A checkbox or radio without a value attribute sends an empty value, where a
                    // browser sends "on"; a clicked image control sends name=value rather than the
                    // click coordinates.
                    fields.Add(Uri.EscapeDataString(name) + "=" + Uri.EscapeDataString(Element(field).GetAttribute("value")));
                }
                target += "?" + string.Join("&", fields);
            }
            browser.Go(target);
        }

        public IAttribute CreateAttribute(string name) => throw new NotSupportedException();
        public IElement CreateElement(string tagName) => throw new NotSupportedException();
        public IElement GetElement(int x, int y) => throw new NotSupportedException();
        public void Write(string text) => throw new NotSupportedException();
        public IElement Active => throw new NotSupportedException();
        public string ActiveLinkColor { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public IElementCollection Anchors => throw new NotSupportedException();
        public IElementCollection Applets => throw new NotSupportedException();
        public string BackColor { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public string Background { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        /// <summary>
        /// Always "utf-8", whatever the page declares; a real engine reports the document's actual
        /// encoding.
        /// </summary>
        public string Charset { get => "utf-8"; set => throw new NotSupportedException(); }
        public string Cookie { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public IDocumentType DocType => throw new NotSupportedException();
        public string Domain => new Uri(Url).Host;
        public string ForeColor { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public IElementCollection Images => throw new NotSupportedException();
        public IDOMImplementation Implementation => throw new NotSupportedException();
        public string LinkColor { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public IElementCollection Links => throw new NotSupportedException();
        public IStylesheetList Stylesheets => throw new NotSupportedException();
        public string VisitedLinkColor { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public IWindow Window => throw new NotSupportedException();
        public event EventHandler LoadStopped;
    }

    class ElementCollection : IElementCollection
    {
        readonly List<Element> items;
        public ElementCollection(List<Element> items) { this.items = items; }

        public IElement this[int index] { get => items[index]; set => throw new NotSupportedException(); }
        INode INodeList.this[int index] { get => items[index]; set => throw new NotSupportedException(); }
        object IList.this[int index] { get => items[index]; set => throw new NotSupportedException(); }
        public int Count => items.Count;
        public IEnumerator GetEnumerator() => items.GetEnumerator();
        public bool Contains(object value) => items.Contains(value as Element);
        public int IndexOf(object value) => items.IndexOf(value as Element);
        public void CopyTo(Array array, int index) => ((ICollection)items).CopyTo(array, index);
        public bool IsReadOnly => true;
        public bool IsFixedSize => true;
        public bool IsSynchronized => false;
        public object SyncRoot => this;
        public int Add(object value) => throw new NotSupportedException();
        public void Clear() => throw new NotSupportedException();
        public void Insert(int index, object value) => throw new NotSupportedException();
        public void Remove(object value) => throw new NotSupportedException();
        public void RemoveAt(int index) => throw new NotSupportedException();
    }
}
