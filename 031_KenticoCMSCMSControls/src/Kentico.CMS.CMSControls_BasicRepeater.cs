/*
 * Defines a Repeater that binds itself during Load and, at render time, can write a placeholder
 * text or nothing when its data source has no rows. Before rendering, it scans each item's
 * user-control template for data-bound literal text containing "%%control:" tokens and swaps every
 * such literal for a sequence of literal pieces and user controls loaded from .ascx files. Binding
 * in OnLoad creates the Items that LoadDynamicControls later walks in Render. Three settings, held
 * in ViewState, steer binding and the zero-row output.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Configuration;

namespace Kentico.CMS.CMSControls
{
    [DefaultProperty("Text"), ToolboxData("<{0}:BasicRepeater runat=server></{0}:BasicRepeater>")]
    public class BasicRepeater : System.Web.UI.WebControls.Repeater
    {

        /// <summary>
        /// Set once LoadDynamicControls runs, so the token replacement happens at most once per
        /// instance even if Render is called again.
        /// </summary>
        bool ControlsLoaded = false;

        public BasicRepeater()
        {

            // Settings below still live in the ViewState dictionary for the current request, but
            // with view state off they are not carried across postbacks, so markup or code must
            // set them each request.
            this.EnableViewState = false;


        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);


                        // Binding here fills Items before Render, which LoadDynamicControls
                        // depends on.
                        if (this.DataBindByDefault)
            {
                this.DataBind();

            }
        }

        protected override void Render(HtmlTextWriter writer)
        {
            // When hiding is on, an empty DataTable or DataView renders nothing at all, while an
            // empty DataSet writes ZeroRowsText; other source types fall through to a normal
            // render.
            if ((this.HideControlForZeroRows))
            {
                if (DataSource is DataTable)
                {
                    if (((DataTable)DataSource).Rows.Count == 0) return;

                }
                else if (DataSource is DataView)
                {
                    // The count comes from the view's underlying table, not from the rows the view
                    // currently exposes.
                    if (((DataView)DataSource).Table.Rows.Count == 0) return;

                }
                else if (DataSource is DataSet)
                {
                    // Only the first table of the DataSet is checked.
                    if (((DataSet)DataSource).Tables[0].Rows.Count == 0)
                    {
                        writer.Write(ZeroRowsText);
                        return;
                    }
                }

            }
            else if (ZeroRowsText + "" != "")
            {
                if (DataSource is DataTable)
                {
                    if (((DataTable)DataSource).Rows.Count == 0)
                    {
                        writer.Write(ZeroRowsText);
                        return;
                    }
                }
                else if (DataSource is DataView)
                {
                    if (((DataView)DataSource).Table.Rows.Count == 0)
                    {
                        writer.Write(ZeroRowsText);
                        return;
                    }
                }
                else if (DataSource is DataSet)
                {
                    if (((DataSet)DataSource).Tables[0].Rows.Count == 0)
                    {
                        writer.Write(ZeroRowsText);
                        return;
                    }
                }
            }


                        // Replaces the "%%control:" literals before the base class renders the
                        // items.
                        if (!ControlsLoaded) this.LoadDynamicControls();

                        base.Render(writer);
        }

        /// <summary>
        /// Example: the text "Hi %%control:News?5%% bye" splits into "Hi ", "control:News?5" and "
        /// bye"; the result is a literal "Hi ", a News.ascx control given parameter "5" with ID
        /// CMSUSERCONTROL_1, then a literal " bye".
        /// </summary>
        protected void LoadDynamicControls()
        {
            ControlsLoaded = true;

            foreach (RepeaterItem RepItem in Items)
            {
                // Only items whose first child is a user control are scanned; the token search
                // covers that user control's direct children.
                if (RepItem.Controls[0] is UserControl)
                {
                    UserControl UC = (UserControl)RepItem.Controls[0];

                    for (int j = 0; j < UC.Controls.Count; j++)
                    {
                        Control ChildUC = UC.Controls[j];
                        if (ChildUC is DataBoundLiteralControl)
                        {
                            string DBValue = ((DataBoundLiteralControl)ChildUC).Text;
                            // InStr is 1-based and returns 0 when absent; the Binary method makes
                            // the match case-sensitive.
                            if (Microsoft.VisualBasic.Strings.InStr(DBValue, "%%control:", Microsoft.VisualBasic.CompareMethod.Binary) > 0)
                            {
                                UC.Controls.RemoveAt(j);
                                // After removal, j points just before the freed slot, so each
                                // insertion below pre-increments j and the new pieces land in the
                                // original position and order.
                                j--;
                                string[] DataParts = null;
                                int i = 0;
                                string CtrlName = null;
                                string CtrlPar = "";
                                UserControl C = null;
                                bool DoNotAddSplitter = false;

                                // A count of -1 splits on every "%%", so the parts alternate
                                // between plain text and control references.
                                DataParts = Microsoft.VisualBasic.Strings.Split(DBValue, "%%", -1, Microsoft.VisualBasic.CompareMethod.Binary);
                                i = DataParts.GetLowerBound(0);
                                do
                                {
                                    // Split always yields at least one part, so this guard only
                                    // matters if the do-loop were entered past the end.
                                    bool argDoNotAddControl = i > DataParts.GetUpperBound(0);
                                    if (argDoNotAddControl)
                                    {
                                        break;
                                    }
                                    if (DataParts[i].StartsWith("control:"))
                                    {
                                        // Strips every "control:" occurrence in the part, leaving
                                        // the control name and any "?" parameter.
                                        CtrlName = Microsoft.VisualBasic.Strings.Replace(DataParts[i] + "", "control:", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
                                        if (Microsoft.VisualBasic.Strings.InStr(CtrlName, "?", Microsoft.VisualBasic.CompareMethod.Binary) > 0)
                                        {
                                            // Everything after the first "?" becomes the
                                            // parameter, e.g. "News?5" gives name "News" and
                                            // parameter "5".
                                            CtrlPar = CtrlName.Substring(CtrlName.IndexOf("?") + 1);
                                            CtrlName = CtrlName.Substring(0, CtrlName.IndexOf("?"));
                                        }

                                        try
                                        {
                                            string CMSASCXControlsFolder = ConfigurationManager.AppSettings["CMSASCXControlsFolder"];
                                            // A missing setting is null, which the concatenation
                                            // turns into "", so the application root is used.
                                            if (CMSASCXControlsFolder + "" == "") CMSASCXControlsFolder = "~/";
                                            if (!CMSASCXControlsFolder.EndsWith("/")) CMSASCXControlsFolder += "/";

                                            C = (UserControl)this.Page.LoadControl(CMSASCXControlsFolder + CtrlName + ".ascx");
                                            // The ID uses the part index, so controls from one
                                            // literal get distinct IDs.
                                            C.ID = "CMSUSERCONTROL_" + Convert.ToString(i);

                                            if (CtrlPar + "" != "")
                                            {
                                                // Any exception from the cast or assignment is
                                                // ignored and the control is still inserted without
                                                // its parameter.
                                                try
                                                {
                                                    ((InlineUserControl)C).Parameter = CtrlPar;
                                                }
                                                catch (Exception)
                                                { }
                                            }
                                            j++;
                                            UC.Controls.AddAt(j, C);

                                        }
                                        catch (HttpException ex)
                                        {
                                            // A load failure of this type inserts an error message
                                            // in the control's place, so rendering continues.
                                            j++;
                                            UC.Controls.AddAt(j, new LiteralControl("Error when loading control: " + ex.Message));
                                        }

                                        // A control consumes the "%%" on both sides, so the next
                                        // text part gets no "%%" put back.
                                        DoNotAddSplitter = true;

                                    }
                                    else
                                    {
                                        // Text parts after another text part had a "%%" between
                                        // them in the source that was not a control marker, so it
                                        // is restored; the first part has nothing before it.
                                        if (DoNotAddSplitter == false && i != 0)
                                        {
                                            j++;
                                            UC.Controls.AddAt(j, new LiteralControl("%%"));
                                        }

                                        j++;
                                        UC.Controls.AddAt(j, new LiteralControl(DataParts[i]));

                                        DoNotAddSplitter = false;
                                    }

                                    i++;
                                } while (i <= DataParts.GetUpperBound(0));

                            }
                        }
                    }



                }
            }
        }

        /// <summary>
        /// Indicates whether data binding should be performed by default.
        /// </summary>		
        [Category("Behavior"), Description("Indicates whether data binding should be performed by default."), DefaultValue(true)]
        public virtual bool DataBindByDefault
        {
            get
            {
                // An unset entry converts to "", so binding defaults to on.
                if (Convert.ToString(this.ViewState["DataBindByDefault"]) + "" == "") return true;
                return Convert.ToBoolean(this.ViewState["DataBindByDefault"]);
            }
            set
            {
                this.ViewState["DataBindByDefault"] = value;
            }
        }

        /// <summary>
        /// Hides the control when no data loaded. Default value is False.
        /// </summary>		
        [Category("Behavior"), Description("Hides the control when no data loaded. Default value is False."), DefaultValue(true)]
        public virtual bool HideControlForZeroRows
        {
            get
            {
                // An unset entry converts to "", so hiding defaults to off.
                if (Convert.ToString(this.ViewState["HideControlForZeroRows"]) + "" == "") return false;
                return Convert.ToBoolean(this.ViewState["HideControlForZeroRows"]);
            }
            set
            {
                this.ViewState["HideControlForZeroRows"] = value;
            }
        }

        [Category("Behavior"), Description("Text to be shown when control hidden by HideControlForZeroRows."), DefaultValue("")]
        public virtual string ZeroRowsText
        {
            get
            {
                // Appending "" returns "" instead of null when nothing is set.
                return (this.ViewState["ZeroRowsText"] + "");
            }
            set
            {
                this.ViewState["ZeroRowsText"] = value;
            }
        }
    }

}
