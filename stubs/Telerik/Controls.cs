// Plain stand-in for the Telerik.Web.UI controls the web pages use (Telerik is not served here): only the
// members and events the code-behind uses. They render plain HTML: grids as tables of their data, text boxes
// and buttons as inputs, menus, panel bars and trees as lists of postback links, panes and pages as divs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    // Controls the pages only declare: containers render a div around their content, the rest nothing.
    public class RadScriptManager : Control { }
    public class RadStyleSheetManager : Control { }
    public class RadFormDecorator : Control { }
    public class RadWindowManager : Control { }
    /// <summary>
    /// Skin is stored and never read here, so no skin reaches the page's controls, where Telerik's
    /// skin manager applies the named skin to them.
    /// </summary>
    public class RadSkinManager : Control { public string Skin { get; set; } = ""; }
    public class RadCodeBlock : Panel { }
    public class RadAjaxPanel : Panel { }
    public class RadSplitter : Panel { }
    public class RadSplitBar : Panel { }
    public class RadMultiPage : Panel { }
    public class RadPageView : Panel { }
    public class RadTabStrip : WebControl { public RadTabStrip() : base(HtmlTextWriterTag.Ul) { } }

    public class RadTextBox : TextBox { }
    public class RadButton : Button { }

    // A pane: a div; with ContentUrl it shows that page in an iframe; collapsed it is hidden.
    public class RadPane : Panel
    {
        public bool Collapsed { get => (bool?)ViewState["Collapsed"] ?? false; set => ViewState["Collapsed"] = value; }
        public string ContentUrl { get => (string)ViewState["ContentUrl"] ?? ""; set => ViewState["ContentUrl"] = value; }
        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            if (Collapsed) writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none");
            base.AddAttributesToRender(writer);
        }
        protected override void RenderContents(HtmlTextWriter writer)
        {
            if (ContentUrl.Length > 0)
            {
                writer.AddAttribute(HtmlTextWriterAttribute.Src, ContentUrl);
                writer.RenderBeginTag(HtmlTextWriterTag.Iframe);
                writer.RenderEndTag();
            }
            base.RenderContents(writer);
        }
    }

    // Menu: items from the markup (<Items><telerik:RadMenuItem Text=".." Value=".."/></Items>), each a postback link;
    // the Text and Font.Bold the page sets are kept in view state.
    public class RadMenuItem
    {
        private readonly Style style = new Style();
        public string Text { get; set; } = "";
        public string Value { get; set; } = "";
        public bool Selected { get; set; }
        public FontInfo Font => style.Font;
    }

    public class RadMenuEventArgs : EventArgs
    {
        public RadMenuEventArgs(RadMenuItem item) { Item = item; }
        public RadMenuItem Item { get; }
    }

    [ParseChildren(true)]
    public class RadMenu : WebControl, IPostBackEventHandler
    {
        public RadMenu() : base(HtmlTextWriterTag.Ul) { }
        [PersistenceMode(PersistenceMode.InnerProperty)]
        public List<RadMenuItem> Items { get; } = new List<RadMenuItem>();
        public event EventHandler<RadMenuEventArgs> ItemClick;
        public void RaisePostBackEvent(string eventArgument)
        {
            var item = Items.FirstOrDefault(i => i.Value == eventArgument);
            if (item != null) ItemClick?.Invoke(this, new RadMenuEventArgs(item));
        }
        protected override object SaveViewState() => new Pair(base.SaveViewState(), Items.Select(i => (i.Font.Bold ? "1" : "0") + i.Text).ToArray());
        protected override void LoadViewState(object state)
        {
            var p = (Pair)state;
            base.LoadViewState(p.First);
            var saved = (string[])p.Second;
            for (int n = 0; n < saved.Length; n++) { Items[n].Font.Bold = saved[n][0] == '1'; Items[n].Text = saved[n].Substring(1); }
        }
        protected override void RenderContents(HtmlTextWriter writer)
        {
            foreach (var i in Items)
            {
                writer.RenderBeginTag(HtmlTextWriterTag.Li);
                if (i.Font.Bold) writer.AddStyleAttribute(HtmlTextWriterStyle.FontWeight, "bold");
                writer.AddAttribute(HtmlTextWriterAttribute.Href, Page.ClientScript.GetPostBackClientHyperlink(this, i.Value));
                writer.RenderBeginTag(HtmlTextWriterTag.A);
                writer.WriteEncodedText(i.Text);
                writer.RenderEndTag();
                writer.RenderEndTag();
            }
        }
    }

    // Panel bar and tree: items built in code, kept in view state, rendered as nested lists of postback links.
    public class RadPanelItem
    {
        public string Text { get; set; } = "";
        public string Value { get; set; } = "";
        public List<RadPanelItem> Items { get; } = new List<RadPanelItem>();
    }

    public class RadPanelBarEventArgs : EventArgs
    {
        public RadPanelBarEventArgs(RadPanelItem item) { Item = item; }
        public RadPanelItem Item { get; }
    }

    public class RadPanelBar : WebControl, IPostBackEventHandler
    {
        public RadPanelBar() : base(HtmlTextWriterTag.Ul) { }
        public List<RadPanelItem> Items { get; } = new List<RadPanelItem>();
        public event EventHandler<RadPanelBarEventArgs> ItemClick;

        private IEnumerable<RadPanelItem> All(IEnumerable<RadPanelItem> items) => items.SelectMany(i => new[] { i }.Concat(All(i.Items)));
        public void RaisePostBackEvent(string eventArgument)
        {
            var item = All(Items).FirstOrDefault(i => i.Value == eventArgument);
            if (item != null) ItemClick?.Invoke(this, new RadPanelBarEventArgs(item));
        }
        protected override object SaveViewState() => new Pair(base.SaveViewState(), Tree.Save(Items, i => i.Text, i => i.Value, i => i.Items));
        protected override void LoadViewState(object state)
        {
            var p = (Pair)state;
            base.LoadViewState(p.First);
            Items.Clear();
            Tree.Load((string[])p.Second, (t, v) => new RadPanelItem { Text = t, Value = v }, Items, i => i.Items);
        }
        protected override void RenderContents(HtmlTextWriter writer) =>
            Tree.Render(writer, this, Items, i => i.Text, i => i.Value, i => i.Items, i => false);
    }

    public class RadTreeNode
    {
        public RadTreeNode() { }
        public RadTreeNode(string text) { Text = text; }
        public string Text { get; set; } = "";
        public string Value { get; set; } = "";
        /// <summary>
        /// Expanded is never read here: Tree.Render always writes every level of child nodes open,
        /// where Telerik's tree view shows the children of a node that is not expanded as
        /// collapsed.
        /// </summary>
        public bool Expanded { get; set; }
        public bool Selected { get; set; }
        public List<RadTreeNode> Nodes { get; } = new List<RadTreeNode>();
    }

    public class RadTreeNodeEventArgs : EventArgs
    {
        public RadTreeNodeEventArgs(RadTreeNode node) { Node = node; }
        public RadTreeNode Node { get; }
    }

    public class RadTreeView : WebControl, IPostBackEventHandler
    {
        public RadTreeView() : base(HtmlTextWriterTag.Ul) { }
        public List<RadTreeNode> Nodes { get; } = new List<RadTreeNode>();
        public event EventHandler<RadTreeNodeEventArgs> NodeClick;

        private IEnumerable<RadTreeNode> All(IEnumerable<RadTreeNode> nodes) => nodes.SelectMany(n => new[] { n }.Concat(All(n.Nodes)));
        public IList<RadTreeNode> GetAllNodes() => All(Nodes).ToList();
        public void RaisePostBackEvent(string eventArgument)
        {
            var node = All(Nodes).FirstOrDefault(n => n.Value == eventArgument);
            if (node != null) NodeClick?.Invoke(this, new RadTreeNodeEventArgs(node));
        }
        /// <summary>
        /// Tree.Save keeps only each node's depth, Text and Value, so Selected and Expanded set in
        /// code are lost on the next postback, where Telerik's tree view keeps that node state
        /// across postbacks.
        /// </summary>
        protected override object SaveViewState() => new Pair(base.SaveViewState(), Tree.Save(Nodes, n => n.Text, n => n.Value, n => n.Nodes));
        protected override void LoadViewState(object state)
        {
            var p = (Pair)state;
            base.LoadViewState(p.First);
            Nodes.Clear();
            Tree.Load((string[])p.Second, (t, v) => new RadTreeNode(t) { Value = v }, Nodes, n => n.Nodes);
        }
        protected override void RenderContents(HtmlTextWriter writer) =>
            Tree.Render(writer, this, Nodes, n => n.Text, n => n.Value, n => n.Nodes, n => n.Selected);
    }

    internal static class Tree
    {
        // Flattens a tree to "depth|text|value" lines for the view state.
        public static string[] Save<T>(List<T> items, Func<T, string> text, Func<T, string> value, Func<T, List<T>> children)
        {
            var lines = new List<string>();
            void Walk(List<T> list, int depth) { foreach (var i in list) { lines.Add(depth + "|" + text(i) + "|" + value(i)); Walk(children(i), depth + 1); } }
            Walk(items, 0);
            return lines.ToArray();
        }
        public static void Load<T>(string[] lines, Func<string, string, T> make, List<T> root, Func<T, List<T>> children)
        {
            var stack = new List<List<T>> { root };
            foreach (var line in lines ?? new string[0])
            {
                var p = line.Split(new[] { '|' }, 3);
                int depth = int.Parse(p[0]);
                var item = make(p[1], p[2]);
                stack[depth].Add(item);
                if (stack.Count > depth + 1) stack.RemoveRange(depth + 1, stack.Count - depth - 1);
                stack.Add(children(item));
            }
        }
        public static void Render<T>(HtmlTextWriter w, Control owner, List<T> items, Func<T, string> text, Func<T, string> value, Func<T, List<T>> children, Func<T, bool> selected)
        {
            foreach (var i in items)
            {
                w.RenderBeginTag(HtmlTextWriterTag.Li);
                if (selected(i)) w.AddAttribute(HtmlTextWriterAttribute.Class, "selected");
                w.AddAttribute(HtmlTextWriterAttribute.Href, owner.Page.ClientScript.GetPostBackClientHyperlink(owner, value(i)));
                w.RenderBeginTag(HtmlTextWriterTag.A);
                w.WriteEncodedText(text(i));
                w.RenderEndTag();
                if (children(i).Count > 0)
                {
                    w.RenderBeginTag(HtmlTextWriterTag.Ul);
                    Render(w, owner, children(i), text, value, children, selected);
                    w.RenderEndTag();
                }
                w.RenderEndTag();
            }
        }
    }
}
