// Stand-in for the namespace Microsoft.Web.WebView2.WinForms of the NuGet package Microsoft.Web.WebView2
// (whose browser needs Windows' native WebView2Loader.dll): a plain page viewer. It shows the loaded page's
// text, links, text boxes, check boxes, lists and buttons; a link or a submit button loads the next page.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using HtmlAgilityPack;
using Microsoft.Web.WebView2.Core;
using HtmlDocument = HtmlAgilityPack.HtmlDocument;

namespace Microsoft.Web.WebView2.WinForms
{
    /// <summary>
    /// Pages are drawn as plain WinForms labels, links, fields and buttons, and their styles,
    /// images and scripts are neither applied nor run, unlike the Chromium-based browser of
    /// WebView2.
    /// </summary>
    public class WebView2 : Control, ISupportInitialize
    {
        private static readonly HashSet<string> Blocks = new HashSet<string> {
            "p", "div", "br", "h1", "h2", "h3", "h4", "h5", "h6", "tr", "li", "ul", "ol", "form", "table",
            "hr", "pre", "fieldset", "legend", "dl", "dt", "dd", "section", "header", "footer", "blockquote" };
        private static readonly HashSet<string> Bold = new HashSet<string> { "h1", "h2", "h3", "h4", "b", "strong", "th" };
        private static readonly HashSet<string> Skipped = new HashSet<string> { "script", "style", "head", "title", "noscript" };

        private readonly FlowLayoutPanel view = new FlowLayoutPanel { Dock = DockStyle.Fill, AutoScroll = true, WrapContents = true, BackColor = Color.White };
        private readonly Dictionary<HtmlNode, Control> fields = new Dictionary<HtmlNode, Control>();
        private Control last;
        private bool bold;
        private double zoom = 1.0;

        public WebView2()
        {
            Controls.Add(view);
        }

        public event EventHandler<CoreWebView2NavigationCompletedEventArgs> NavigationCompleted;

        public CoreWebView2 CoreWebView2 { get; private set; }
        /// <summary>
        /// This value has no effect in this stub, while in WebView2 it decides whether files
        /// dragged onto the control are opened.
        /// </summary>
        public bool AllowExternalDrop { get; set; } = true;
        public CoreWebView2CreationProperties CreationProperties { get; set; }

        public Color DefaultBackgroundColor
        {
            get { return view.BackColor; }
            set { view.BackColor = value; }
        }

        public double ZoomFactor
        {
            get { return zoom; }
            // Only the font of controls made afterwards is scaled, whereas WebView2 zooms the
            // whole rendered page at once.
            set { zoom = value; view.Font = new Font(Font.FontFamily, (float)(Font.Size * value)); }
        }

        // Setting it loads the page (GET), making the CoreWebView2 first when needed.
        public Uri Source
        {
            set
            {
                // The page loads at once on the calling thread, whereas WebView2 sets up its
                // browser asynchronously and navigates once that is done.
                EnsureCoreWebView2Async();
                CoreWebView2.Load("GET", value, null, null);
            }
        }

        public Task EnsureCoreWebView2Async(CoreWebView2Environment environment = null)
        {
            // The CoreWebView2 is made synchronously and the returned task is already complete;
            // CreationProperties is ignored, though WebView2 uses it to build the environment when
            // none is passed.
            if (CoreWebView2 == null)
                CoreWebView2 = new CoreWebView2(this, environment ?? CoreWebView2Environment.CreateAsync().Result);
            else if (environment != null && environment != CoreWebView2.Environment)
                throw new ArgumentException("The WebView2 control already has another CoreWebView2Environment.", nameof(environment));
            return Task.FromResult(0);
        }

        public void BeginInit() { }
        public void EndInit() { }

        // Raised after the page is shown; posted to the UI thread's message loop when there is one, as
        // the browser raises it later than the call that started the navigation.
        internal void RaiseNavigationCompleted(CoreWebView2NavigationCompletedEventArgs e)
        {
            SynchronizationContext context = SynchronizationContext.Current;
            if (context != null) context.Post(_ => NavigationCompleted?.Invoke(this, e), null);
            else NavigationCompleted?.Invoke(this, e);
        }

        // The current value of an input, select or textarea of the page shown.
        internal string ValueOf(HtmlNode element)
        {
            Control control;
            fields.TryGetValue(element, out control);
            if (control is TextBox) return control.Text;
            if (control is ComboBox) return ((control as ComboBox).SelectedItem as Option)?.Value ?? "";
            if (element.Name == "textarea") return HtmlEntity.DeEntitize(element.InnerText);
            if (element.Name == "select")
            {
                HtmlNode option = element.Descendants("option").FirstOrDefault(o => o.Attributes["selected"] != null)
                                  ?? element.Descendants("option").FirstOrDefault();
                return option == null ? "" : OptionValue(option);
            }
            if (element.Name == "option") return OptionValue(element);
            string type = element.GetAttributeValue("type", "").ToLowerInvariant();
            return HtmlEntity.DeEntitize(element.GetAttributeValue("value", type == "checkbox" || type == "radio" ? "on" : ""));
        }

        internal void Render(HtmlDocument document)
        {
            view.SuspendLayout();
            Control[] old = view.Controls.Cast<Control>().ToArray();
            view.Controls.Clear();
            foreach (Control c in old) c.Dispose();
            fields.Clear();
            last = null;
            bold = false;
            Walk(document.DocumentNode.SelectSingleNode("//body") ?? document.DocumentNode);
            view.ResumeLayout();
        }

        private void Walk(HtmlNode node)
        {
            foreach (HtmlNode n in node.ChildNodes)
            {
                if (n.NodeType == HtmlNodeType.Text) { AddText(n.InnerText); continue; }
                if (n.NodeType != HtmlNodeType.Element || Skipped.Contains(n.Name)) continue;
                switch (n.Name)
                {
                    case "a":
                        var link = new LinkLabel { AutoSize = true, Text = Plain(n.InnerText), UseMnemonic = false };
                        string href = n.GetAttributeValue("href", "");
                        link.LinkClicked += (s, e) => Follow(href);
                        Add(link);
                        break;
                    case "input":
                        AddInput(n);
                        break;
                    case "button":
                        string kind = n.GetAttributeValue("type", "submit").ToLowerInvariant();
                        var button = new Button { AutoSize = true, Text = Plain(n.InnerText), UseMnemonic = false };
                        if (kind == "submit") button.Click += (s, e) => Submit(n);
                        Add(button);
                        break;
                    case "select":
                        var list = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 160 };
                        foreach (HtmlNode o in n.Descendants("option"))
                        {
                            list.Items.Add(new Option(OptionValue(o), Plain(o.InnerText)));
                            if (o.Attributes["selected"] != null) list.SelectedIndex = list.Items.Count - 1;
                        }
                        if (list.SelectedIndex < 0 && list.Items.Count > 0) list.SelectedIndex = 0;
                        Field(n, list);
                        break;
                    case "textarea":
                        Field(n, new TextBox { Multiline = true, Width = 400, Height = 80, Text = HtmlEntity.DeEntitize(n.InnerText) });
                        break;
                    case "img":
                        AddText(n.GetAttributeValue("alt", ""));
                        break;
                    default:
                        bool block = Blocks.Contains(n.Name), wasBold = bold;
                        if (block) Break();
                        bold |= Bold.Contains(n.Name);
                        Walk(n);
                        bold = wasBold;
                        if (block) Break();
                        break;
                }
            }
        }

        private void AddInput(HtmlNode n)
        {
            string type = n.GetAttributeValue("type", "text").ToLowerInvariant();
            string value = HtmlEntity.DeEntitize(n.GetAttributeValue("value", ""));
            switch (type)
            {
                case "hidden":
                    return;
                case "submit":
                case "button":
                case "reset":
                    var button = new Button { AutoSize = true, Text = value.Length > 0 ? value : "Submit", UseMnemonic = false };
                    // Only submit buttons get a handler, so a reset button does nothing, whereas a
                    // browser puts the form's fields back to their initial values.
                    if (type == "submit") button.Click += (s, e) => Submit(n);
                    Field(n, button);
                    return;
                case "checkbox":
                case "radio":
                    // All radio buttons are added to the one FlowLayoutPanel, so WinForms treats
                    // every radio button on the page as a single group whatever their name
                    // attributes, while a browser groups them by name within a form.
                    ButtonBase check = type == "checkbox" ? (ButtonBase)new CheckBox { Checked = n.Attributes["checked"] != null }
                                                          : new RadioButton { Checked = n.Attributes["checked"] != null };
                    check.AutoSize = true;
                    Field(n, check);
                    return;
                default:
                    Field(n, new TextBox { Width = 250, Text = value, UseSystemPasswordChar = type == "password" });
                    return;
            }
        }

        private void Field(HtmlNode n, Control control)
        {
            control.Name = n.GetAttributeValue("id", n.GetAttributeValue("name", ""));
            fields[n] = control;
            Add(control);
        }

        private void AddText(string text)
        {
            text = Plain(text);
            if (text.Length == 0) return;
            var label = new Label { AutoSize = true, Text = text, UseMnemonic = false, MaximumSize = new Size(Math.Max(200, view.ClientSize.Width - 40), 0) };
            if (bold) label.Font = new Font(view.Font, FontStyle.Bold);
            Add(label);
        }

        private void Add(Control control)
        {
            control.Margin = new Padding(3, 5, 3, 3);
            view.Controls.Add(control);
            last = control;
        }

        private void Break()
        {
            if (last != null) view.SetFlowBreak(last, true);
        }

        private void Follow(string href)
        {
            // Fragment links are ignored rather than scrolling to the target, and javascript:
            // links are ignored rather than running their script as a browser would.
            if (href.Length == 0 || href.StartsWith("#") || href.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase)) return;
            CoreWebView2.Load("GET", new Uri(new Uri(CoreWebView2.Source), HtmlEntity.DeEntitize(href)), null, null);
        }

        // Sends the form of the button pressed as a browser does (application/x-www-form-urlencoded).
        private void Submit(HtmlNode submitter)
        {
            HtmlNode form = submitter.Ancestors("form").FirstOrDefault();
            var pairs = new List<string>();
            foreach (HtmlNode el in (form ?? submitter.OwnerDocument.DocumentNode).Descendants())
            {
                string name = el.GetAttributeValue("name", "");
                if (name.Length == 0 || el.Attributes["disabled"] != null) continue;
                string type = el.Name == "input" ? el.GetAttributeValue("type", "text").ToLowerInvariant()
                            : el.Name == "button" ? el.GetAttributeValue("type", "submit").ToLowerInvariant() : el.Name;
                if (el.Name != "input" && el.Name != "select" && el.Name != "textarea" && el.Name != "button") continue;
                if (type == "submit" || type == "button" || type == "reset")
                {
                    if (el != submitter) continue;
                }
                else if (type == "checkbox" || type == "radio")
                {
                    Control c;
                    bool on = fields.TryGetValue(el, out c) ? ((c as CheckBox)?.Checked ?? (c as RadioButton).Checked) : el.Attributes["checked"] != null;
                    if (!on) continue;
                }
                pairs.Add(Uri.EscapeDataString(name) + "=" + Uri.EscapeDataString(ValueOf(el)));
            }
            string data = string.Join("&", pairs);
            Uri action = new Uri(new Uri(CoreWebView2.Source), HtmlEntity.DeEntitize(form?.GetAttributeValue("action", "") ?? ""));
            // The form's enctype and the submitter's formaction and formmethod attributes are not
            // consulted, so a multipart form is still sent url-encoded to the form's own action.
            if ((form?.GetAttributeValue("method", "get") ?? "get").Equals("post", StringComparison.OrdinalIgnoreCase))
                CoreWebView2.Load("POST", action, Encoding.UTF8.GetBytes(data), "Content-Type: application/x-www-form-urlencoded");
            else
                CoreWebView2.Load("GET", new UriBuilder(action) { Query = data }.Uri, null, null);
        }

        private static string OptionValue(HtmlNode option)
        {
            return HtmlEntity.DeEntitize(option.GetAttributeValue("value", Plain(option.InnerText)));
        }

        private static string Plain(string html)
        {
            return Regex.Replace(HtmlEntity.DeEntitize(html ?? ""), @"\s+", " ").Trim();
        }

        private sealed class Option
        {
            public readonly string Value, Text;
            public Option(string value, string text) { Value = value; Text = text; }
            public override string ToString() { return Text; }
        }
    }
}
