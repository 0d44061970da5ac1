// Plain stand-in for Telerik's RadGrid: NeedDataSource gives it a DataTable, which it renders as a table with
// a check box per row (the selection posted back); DataKeyNames values are kept per row.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public class GridTableView
    {
        public List<Hashtable> DataKeyValues { get; } = new List<Hashtable>();
    }

    public class GridItem : TableRow
    {
        public int ItemIndex { get; internal set; }
        public GridTableView OwnerTableView { get; internal set; }
        public bool Selected { get; set; }
    }

    public class GridEditableItem : GridItem
    {
        public object GetDataKeyValue(string keyName) => OwnerTableView.DataKeyValues[ItemIndex][keyName];
    }

    public class GridDataItem : GridEditableItem { }

    public class GridNeedDataSourceEventArgs : EventArgs { }

    public class GridItemEventArgs : EventArgs
    {
        public GridItemEventArgs(GridItem item) { Item = item; }
        public GridItem Item { get; }
    }

    public class RadGrid : WebControl, IPostBackDataHandler
    {
        private readonly GridTableView view = new GridTableView();
        private DataTable data;
        private string[] posted;

        public RadGrid() : base(HtmlTextWriterTag.Table) { }
        public string DataKeyNames { get; set; } = "";
        public object DataSource { get; set; }
        public GridTableView MasterTableView => view;
        public List<GridDataItem> Items { get; } = new List<GridDataItem>();
        public List<GridDataItem> SelectedItems => Items.Where(i => i.Selected).ToList();
        public event EventHandler<GridNeedDataSourceEventArgs> NeedDataSource;
        public event EventHandler<GridItemEventArgs> ItemDataBound;

        public void Rebind()
        {
            DataSource = null;
            NeedDataSource?.Invoke(this, new GridNeedDataSourceEventArgs());
            Items.Clear();
            view.DataKeyValues.Clear();
            // Any data source other than a DataTable or DataView binds as an empty table here,
            // where Telerik's grid also binds lists and other enumerables.
            data = DataSource as DataTable ?? (DataSource as DataView)?.ToTable() ?? new DataTable();
            var keys = DataKeyNames.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(k => k.Trim()).ToArray();
            foreach (DataRow row in data.Rows)
            {
                var h = new Hashtable();
                foreach (var k in keys) h[k] = data.Columns.Contains(k) ? row[k] : null;
                view.DataKeyValues.Add(h);
                var item = new GridDataItem { ItemIndex = Items.Count, OwnerTableView = view };
                Items.Add(item);
                ItemDataBound?.Invoke(this, new GridItemEventArgs(item));
            }
        }

        // The rows are bound again on every request; a postback selects the rows with the ticked rows' key values.
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Rebind runs on every load here, so NeedDataSource fires on each request and Items is
            // remade, where Telerik's grid keeps its items in view state and asks for data only
            // when it must bind.
            Rebind();
            foreach (var item in Items)
                if ((posted ?? new string[0]).Contains(Key(item))) item.Selected = true;
        }

        // What a row's check box posts: its DataKeyNames values, joined by commas.
        private string Key(GridDataItem item) =>
            string.Join(",", DataKeyNames.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(k => Convert.ToString(view.DataKeyValues[item.ItemIndex][k.Trim()])));

        protected override void OnPreRender(EventArgs e)
        {
            Page.RegisterRequiresPostBack(this);
            base.OnPreRender(e);
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            posted = postCollection.GetValues(UniqueID + "$sel");
            return false;
        }

        public void RaisePostDataChangedEvent() { }

        protected override void RenderContents(HtmlTextWriter w)
        {
            if (data == null) return;
            w.RenderBeginTag(HtmlTextWriterTag.Tr);
            w.RenderBeginTag(HtmlTextWriterTag.Th);
            w.RenderEndTag();
            foreach (DataColumn c in data.Columns)
            {
                w.RenderBeginTag(HtmlTextWriterTag.Th);
                w.WriteEncodedText(c.ColumnName);
                w.RenderEndTag();
            }
            w.RenderEndTag();
            foreach (var item in Items)
            {
                if (item.Font.Bold) w.AddStyleAttribute(HtmlTextWriterStyle.FontWeight, "bold");
                if (item.Selected) w.AddAttribute(HtmlTextWriterAttribute.Class, "selected");
                w.RenderBeginTag(HtmlTextWriterTag.Tr);
                w.RenderBeginTag(HtmlTextWriterTag.Td);
                w.Write("<input type=\"checkbox\" name=\"" + UniqueID + "$sel\" value=\"" + HttpUtility.HtmlAttributeEncode(Key(item)) + "\"" + (item.Selected ? " checked=\"checked\"" : "") + " />");
                w.RenderEndTag();
                foreach (DataColumn c in data.Columns)
                {
                    w.RenderBeginTag(HtmlTextWriterTag.Td);
                    w.WriteEncodedText(Convert.ToString(data.Rows[item.ItemIndex][c]));
                    w.RenderEndTag();
                }
                w.RenderEndTag();
            }
        }
    }
}
