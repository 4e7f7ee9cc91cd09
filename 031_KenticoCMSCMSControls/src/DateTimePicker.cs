/*
 * A date and time input made of a text box and a calendar image, whose click script opens a popup
 * page from the support folder. The script passes the popup the current text, the text box client
 * ID and the empty and time flags in the query string. SelectedDateTime converts between a
 * DateTime and the box's text, with DateTime.MinValue meaning empty. The control takes its enabled
 * state from its parent and passes a disabled state on to the text box before rendering.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Configuration;

namespace Kentico.CMS.CMSControls
{
    /// <summary>
    /// Summary description for DateTimePicker.
    /// </summary>
    [ToolboxData("<{0}:DateTimePicker runat=server></{0}:DateTimePicker>")]
    public class DateTimePicker : WebControl, INamingContainer
    {
        /// <summary>
        /// Created in the constructor so SelectedDateTime can read and write its Text before child
        /// controls exist.
        /// </summary>
        protected TextBox mTxtDateTime;

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public TextBox DateTimeTextBox
        {
            set
            {
                mTxtDateTime = value;
            }
            get
            {
                return mTxtDateTime;
            }
        }

        [System.ComponentModel.Category("Data")]
        [System.ComponentModel.Description("Selected date and time.")]
        public DateTime SelectedDateTime
        {
            set
            {
                DateTime tempValue = DateTime.MinValue;
                // MinValue is the empty marker; the getter returns the same value (tick zero) for
                // blank or unparsable text, so an empty box round-trips.
                if (value == tempValue)
                {
                    this.mTxtDateTime.Text = "";
                    return;
                }
                if (this.EditTime)
                {
                    // The date part follows the current culture's short date pattern, while the
                    // time is always 24-hour with seconds, so 2:07:09 PM is written as 14:07:09.
                    this.mTxtDateTime.Text = value.ToString("d") + " " + value.ToString("HH:mm:ss");
                }
                else
                {
                    this.mTxtDateTime.Text = value.ToString("d");
                }
            }
            get
            {
                DateTime tmpDateTime = DateTime.MinValue;
                if ((this.mTxtDateTime.Text.Trim() + "") == "")
                {
                    tmpDateTime = new DateTime(0);
                }
                else
                {
                    try
                    {
                        // Parse uses the current culture, as the setter's "d" format does; any
                        // parse failure yields tick zero instead of an exception.
                        tmpDateTime = DateTime.Parse(this.mTxtDateTime.Text);
                    }
                    catch (Exception ex)
                    {
                        tmpDateTime = new DateTime(0);
                    }
                }
                return tmpDateTime;
            }
        }

        [System.ComponentModel.Category("Behavior"), System.ComponentModel.Description("Indicates if empty value is allowed.")]
        public bool AllowEmptyValue
        {
            set
            {
                this.ViewState["AllowEmptyValue"] = value;
            }
            get
            {
                // When unset, the default true is stored in ViewState on first read.
                if (this.ViewState["AllowEmptyValue"] == null)
                {
                    this.ViewState["AllowEmptyValue"] = true;
                }
                return Convert.ToBoolean(this.ViewState["AllowEmptyValue"]);
            }
        }

        [System.ComponentModel.Category("Behavior"), System.ComponentModel.Description("Indicates if the user should be able to edit time.")]
        public bool EditTime
        {
            set
            {
                ViewState["EditTime"] = value;
            }
            get
            {
                if (ViewState["EditTime"] == null)
                {
                    ViewState["EditTime"] = true;
                }
                return Convert.ToBoolean(ViewState["EditTime"]);
            }
        }

        [DefaultValue("Calendar"), System.ComponentModel.Description("Path to the folder with supporting files."), System.ComponentModel.Category("Behavior")]
        public string SupportFolder
        {
            set
            {
                ViewState["SupportFolder"] = value;
            }
            get
            {
                // The DefaultValue attribute does not assign a value at runtime, so an unset
                // folder reads back as an empty string and image paths begin with "/calendar.gif".
                return Convert.ToString(this.ViewState["SupportFolder"]);
            }
        }

        public DateTimePicker()
        {
            mTxtDateTime = new TextBox();
            // The constructor runs before ID is assigned, so this gives "_TextBox"; the naming
            // container prefixes the ClientID.
            mTxtDateTime.ID = this.ID + "_TextBox";
            mTxtDateTime.ReadOnly = false;
        }

        protected override void CreateChildControls()
        {
            bool tempBool = true;
            //create textbox and button with the img tags
            this.Controls.Add(mTxtDateTime);

            // The img tag is split over several literals so that the onclick attribute goes in
            // only when enabled; the literal added last closes the tag.
            this.Controls.Add(new LiteralControl("<img align=\"middle\" src=\"" + this.SupportFolder + "/calendar.gif\" "));

            try
            {
                // The cast throws when there is no parent or the parent is not a WebControl, which
                // leaves the default true.
                tempBool = ((WebControl)(this.Parent)).Enabled;
            }
            catch (Exception ex)
            {
                // Ignore in case of 'this' is not contained in any parent
            }
            // This replaces the control's own Enabled setting with the parent's.
            this.Enabled = tempBool;
            if (tempBool)
            {
                // \x26 is the JavaScript escape for an ampersand between query parameters, and the
                // booleans appear as True or False.
                this.Controls.Add(new LiteralControl(" onclick=\"javascript:var openWindow = window.open('" + this.SupportFolder + "/calendar.aspx?seldate='+ " +
                    "document.getElementById('" + mTxtDateTime.ClientID + "').value +'" + @"\x26" + "controlid=" + mTxtDateTime.ClientID + @"\x26" +
                    "allowempty=" + AllowEmptyValue + @"\x26" + "editTime=" + EditTime + "', " + "'window', 'width=270,height=290')" +
                    ";openWindow.focus();" + "\" "));
            }

            this.Controls.Add(new LiteralControl(" style=\"cursor:hand\"></img>"));
        }





        /// <summary>
        /// OnPreRender
        /// </summary>
        /// <param name="e"></param>
        protected override void OnPreRender(EventArgs e)
        {
            // Check the disabled state for edit forms
            if (!this.Enabled)
            {
                // This only disables the box and never re-enables it.
                this.DateTimeTextBox.Enabled = false;
            }
        }


        /// <summary>
        /// Render
        /// </summary>
        /// <param name="output"></param>
        protected override void Render(HtmlTextWriter output)
        {
            // With no HTTP context, as in a designer, only the box and a plain image are written.
            if (Context == null)
            {
                mTxtDateTime.RenderControl(output);
                output.Write("<img src=\"" + this.SupportFolder + "/calendar.gif\"></img>");
            }
            else
            {
                base.Render(output);
            }
        }

        protected override HtmlTextWriterTag TagKey
        {
            get
            {
                // Case and surrounding spaces are ignored; any other value, or a missing setting,
                // gives a span.
                if (ConfigurationManager.AppSettings["CMSControlElement"] != null && ConfigurationManager.AppSettings["CMSControlElement"].ToLower().Trim() == "div")
                {
                    return HtmlTextWriterTag.Div;
                }
                else
                {
                    return HtmlTextWriterTag.Span;
                }
            }
        }
    }
}
