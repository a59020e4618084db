// Stand-in for System.Web.Mobile: Mono's System.Web.Mobile.dll holds no types. Only the mobile
// controls and members that _QEducationMobile.aspx and its code behind use, built on Mono's
// System.Web controls and rendered as plain HTML. A MobilePage renders only its active form; every
// form stays in the control tree, so the view state of the forms that are not active survives
// postbacks.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;

namespace System.Web.UI.MobileControls {

    public class MobilePage : Page {

        /// <summary>The form that renders; the first form until one is set. Setting another
        /// form raises its Activate event.</summary>
        public Form ActiveForm {
            get {
                string id = (string)ViewState["ActiveForm"];
                if (id != null) {
                    return (Form)FindControl(id);
                }
                foreach (Control control in Controls) {
                    if (control is Form) {
                        return (Form)control;
                    }
                }
                return null;
            }
            // Only the new form's Activate is raised, inside this setter, and the old form gets no
            // notice. ASP.NET's mobile Form also has a Deactivate event.
            set {
                bool changed = value.ID != (string)ViewState["ActiveForm"];
                ViewState["ActiveForm"] = value.ID;
                if (changed) {
                    value.RaiseActivate();
                }
            }
        }
    }

    public class Form : HtmlForm {

        public event EventHandler Activate;

        internal void RaiseActivate() {
            if (Activate != null) {
                Activate(this, EventArgs.Empty);
            }
        }

        protected override void Render(HtmlTextWriter writer) {
            if (((MobilePage)Page).ActiveForm == this) {
                base.Render(writer);
            }
        }
    }

    public class Label : Control {

        public string Text {
            get { return (string)ViewState["Text"] ?? ""; }
            set { ViewState["Text"] = value; }
        }

        protected override void Render(HtmlTextWriter writer) {
            writer.Write("<div id=\"" + ClientID + "\">" + HttpUtility.HtmlEncode(Text) + "</div>");
        }
    }

    public class TextBox : Control, IPostBackDataHandler {

        public string Text {
            get { return (string)ViewState["Text"] ?? ""; }
            set { ViewState["Text"] = value; }
        }

        public bool LoadPostData(string postDataKey, System.Collections.Specialized.NameValueCollection postCollection) {
            Text = postCollection[postDataKey];
            // This always returns false, so a changed value raises nothing, whereas ASP.NET's
            // mobile TextBox reports the change and raises TextChanged. A missing key stores null,
            // which reads back as an empty string.
            return false;
        }

        public void RaisePostDataChangedEvent() {
        }

        protected override void Render(HtmlTextWriter writer) {
            writer.Write("<input type=\"text\" name=\"" + UniqueID + "\" value=\"" + HttpUtility.HtmlAttributeEncode(Text) + "\" /><br />");
        }
    }

    public class Command : Control, IPostBackEventHandler {

        public event EventHandler Click;

        public string Text { get; set; }

        public void RaisePostBackEvent(string eventArgument) {
            if (Click != null) {
                Click(this, EventArgs.Empty);
            }
        }

        protected override void Render(HtmlTextWriter writer) {
            writer.Write("<input type=\"submit\" name=\"" + UniqueID + "\" value=\"" + HttpUtility.HtmlAttributeEncode(Text) + "\" /><br />");
        }
    }

    public class PhoneCall : Control {

        public string Text { get; set; }

        public string PhoneNumber { get; set; }

        protected override void Render(HtmlTextWriter writer) {
            writer.Write("<a href=\"tel:" + HttpUtility.HtmlAttributeEncode(PhoneNumber) + "\">" + HttpUtility.HtmlEncode(Text) + "</a><br />");
        }
    }

    public class MobileListItem : Control {

        public MobileListItem() {
        }

        public MobileListItem(string text, string value) {
            Text = text;
            Value = value;
        }

        public string Text { get; set; }

        public string Value { get; set; }
    }

    public class ListCommandEventArgs : EventArgs {

        private readonly MobileListItem item;

        public ListCommandEventArgs(MobileListItem item) {
            this.item = item;
        }

        public MobileListItem ListItem {
            get { return item; }
        }
    }

    public delegate void ListCommandEventHandler(object sender, ListCommandEventArgs e);

    /// <summary>Takes the Item tags inside a List as its items.</summary>
    public class ListItemsBuilder : ControlBuilder {

        public override Type GetChildControlType(string tagName, IDictionary attribs) {
            return string.Equals(tagName, "Item", StringComparison.OrdinalIgnoreCase) ? typeof(MobileListItem) : null;
        }

        public override bool AllowWhitespaceLiterals() {
            return false;
        }
    }

    /// <summary>Its items render as links; choosing one raises ItemCommand.</summary>
    [ControlBuilder(typeof(ListItemsBuilder))]
    public class List : Control, IPostBackEventHandler {

        private readonly List<MobileListItem> items = new List<MobileListItem>();

        public event ListCommandEventHandler ItemCommand;

        protected override void AddParsedSubObject(object obj) {
            if (obj is MobileListItem) {
                items.Add((MobileListItem)obj);
            }
        }

        public void RaisePostBackEvent(string eventArgument) {
            if (ItemCommand != null) {
                ItemCommand(this, new ListCommandEventArgs(items[int.Parse(eventArgument)]));
            }
        }

        protected override void Render(HtmlTextWriter writer) {
            for (int i = 0; i < items.Count; i++) {
                writer.Write("<a href=\"" + HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackClientHyperlink(this, i.ToString())) + "\">"
                    + HttpUtility.HtmlEncode(items[i].Text) + "</a><br />");
            }
        }
    }

    /// <summary>A drop-down list whose items come from DataBind and live in view state.</summary>
    public class SelectionList : Control, IPostBackDataHandler {

        public object DataSource { get; set; }

        public string DataTextField { get; set; }

        public string DataValueField { get; set; }

        private string[] Texts {
            get { return (string[])ViewState["Texts"] ?? new string[0]; }
        }

        private string[] Values {
            get { return (string[])ViewState["Values"] ?? new string[0]; }
        }

        private int SelectedIndex {
            get { return ViewState["Selected"] == null ? 0 : (int)ViewState["Selected"]; }
            set { ViewState["Selected"] = value; }
        }

        public MobileListItem Selection {
            get { return SelectedIndex < Texts.Length ? new MobileListItem(Texts[SelectedIndex], Values[SelectedIndex]) : null; }
        }

        public override void DataBind() {
            OnDataBinding(EventArgs.Empty);
            List<string> texts = new List<string>();
            List<string> values = new List<string>();
            foreach (object item in (IEnumerable)DataSource) {
                texts.Add(Convert.ToString(DataBinder.Eval(item, DataTextField)));
                values.Add(Convert.ToString(DataBinder.Eval(item, DataValueField)));
            }
            ViewState["Texts"] = texts.ToArray();
            ViewState["Values"] = values.ToArray();
            SelectedIndex = 0;
        }

        public bool LoadPostData(string postDataKey, System.Collections.Specialized.NameValueCollection postCollection) {
            int index = Array.IndexOf(Values, postCollection[postDataKey]);
            if (index >= 0) {
                SelectedIndex = index;
            }
            // This always returns false, so no change event follows, whereas ASP.NET's
            // SelectionList raises SelectedIndexChanged. A posted value that is not among Values
            // leaves the selection as it was.
            return false;
        }

        public void RaisePostDataChangedEvent() {
        }

        protected override void Render(HtmlTextWriter writer) {
            writer.Write("<select name=\"" + UniqueID + "\">");
            for (int i = 0; i < Texts.Length; i++) {
                writer.Write("<option value=\"" + HttpUtility.HtmlAttributeEncode(Values[i]) + "\"" + (i == SelectedIndex ? " selected=\"selected\"" : "") + ">"
                    + HttpUtility.HtmlEncode(Texts[i]) + "</option>");
            }
            writer.Write("</select><br />");
        }
    }

    public class ObjectListField {

        public ObjectListField() {
            Visible = true;
        }

        public string DataField { get; set; }

        public string Title { get; set; }

        public bool Visible { get; set; }
    }

    /// <summary>A table of the bound items: the label field, then each visible field.</summary>
    public class ObjectList : Control {

        private readonly List<ObjectListField> fields = new List<ObjectListField>();
        private readonly List<object> items = new List<object>();

        /// <summary>
        /// This is stored but never read, so no fields are made from the data. ASP.NET's ObjectList
        /// generates one field per property when this is true. Here only Fields added by hand
        /// appear.
        /// </summary>
        public bool AutoGenerateFields { get; set; }

        public List<ObjectListField> Fields {
            get { return fields; }
        }

        public object DataSource { get; set; }

        public string LabelField { get; set; }

        public override void DataBind() {
            OnDataBinding(EventArgs.Empty);
            items.Clear();
            foreach (object item in (IEnumerable)DataSource) {
                items.Add(item);
            }
        }

        protected override void Render(HtmlTextWriter writer) {
            writer.Write("<table id=\"" + ClientID + "\"><tr><th></th>");
            foreach (ObjectListField field in fields) {
                if (field.Visible) {
                    writer.Write("<th>" + HttpUtility.HtmlEncode(field.Title) + "</th>");
                }
            }
            writer.Write("</tr>");
            foreach (object item in items) {
                writer.Write("<tr><td>" + HttpUtility.HtmlEncode(Convert.ToString(DataBinder.Eval(item, LabelField))) + "</td>");
                foreach (ObjectListField field in fields) {
                    if (field.Visible) {
                        writer.Write("<td>" + HttpUtility.HtmlEncode(Convert.ToString(DataBinder.Eval(item, field.DataField))) + "</td>");
                    }
                }
                writer.Write("</tr>");
            }
            writer.Write("</table>");
        }
    }
}
