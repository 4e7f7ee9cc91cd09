/*
 * Shows a logon form with user name, password and "remember me" fields, and signs the user in when
 * its button is clicked. The constructor builds every child control and hooks the button to
 * CheckPassword, and CreateChildControls later places those same instances into a table.
 * CheckPassword authenticates through a TreeProvider and stores the user's ID in the session. It
 * then issues a forms-authentication cookie, with or without a redirect depending on
 * AllowRedirection and RedirectTo, and raises LogonSuccessful or LogonFailed. Settings live in
 * ViewState, so they survive postbacks.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Configuration;
using System.Web.Security;

using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSControls
{
    /// <summary>
    /// Represents the CMS.CMSControls.LogonForm  custom web control.
    /// Displays simple logon form and verifies the username and password.
    /// </summary>
    [ToolboxData("<{0}:LogonForm runat=server></{0}:LogonForm>")]
    public class LogonForm : WebControl, INamingContainer
    {
        /// <summary>
        /// These instances are created in the constructor and exposed through the public
        /// properties, so a page can restyle or swap them before CreateChildControls adds them to
        /// the control tree.
        /// </summary>
        protected Label mUserNameLabel;
        protected TextBox mUserNameTextBox;
        protected Label mPasswordLabel;
        protected TextBox mPasswordTextBox;
        protected Label mRememberLabel;
        protected CheckBox mRememberCheckBox;
        protected Label mErrorLabel;
        protected Button mSubmitButton;

        /// <summary>
        /// Building the children here rather than in CreateChildControls means the properties never
        /// return null, and captions come from ResMan resource keys, so the text follows the
        /// current resources.
        /// </summary>
        public LogonForm()
            : base()
        {
            // Initialize controls.
            mUserNameLabel = new Label();
            mUserNameLabel.Text = ResMan.GetString("LogonForm.UserName");
            mUserNameLabel.CssClass = "LogonFormUserNameLabel";

            mUserNameTextBox = new TextBox();
            mUserNameTextBox.Width = 150;
            mUserNameTextBox.CssClass = "LogonFormUserNameTextBox";

            mPasswordLabel = new Label();
            mPasswordLabel.Text = ResMan.GetString("LogonForm.Password");
            mPasswordLabel.CssClass = "LogonFormPasswordLabel";

            mPasswordTextBox = new TextBox();
            mPasswordTextBox.TextMode = TextBoxMode.Password;
            mPasswordTextBox.Width = 150;
            mPasswordTextBox.CssClass = "LogonFormPasswordTextBox";

            mRememberLabel = new Label();
            mRememberLabel.Text = ResMan.GetString("LogonForm.RememberMe");
            mRememberLabel.CssClass = "LogonFormRememberPasswordLabel";

            mRememberCheckBox = new CheckBox();
            mRememberCheckBox.CssClass = "LogonFormRememberPasswordCheckBox";

            mErrorLabel = new Label();
            mErrorLabel.CssClass = "LogonFormErrorLabel";
            // With view state off, the failure text set in CheckPassword shows only on the
            // postback that failed and reverts to the non-breaking space afterwards, which keeps
            // the error row from collapsing.
            mErrorLabel.EnableViewState = false;
            mErrorLabel.Text = "&nbsp;";

            mSubmitButton = new Button();
            // A fixed ID gives the button a stable client name within this naming container, so
            // the postback can be routed back to its Click handler.
            mSubmitButton.ID = "btnSubmit";
            // Page validators do not block the logon click.
            mSubmitButton.CausesValidation = false;
            mSubmitButton.Text = ResMan.GetString("LogonForm.LogOnButton");
            mSubmitButton.CssClass = "LogonFormSubmitButton";

            // This sets the failure message from resources before view state tracking begins; a
            // value set later from markup or code overrides it.
            this.LogonFailedText = ResMan.GetString("LogonForm.LogonFailed");

            // Attach handler to click event.
            this.mSubmitButton.Click += new EventHandler(this.CheckPassword);
        }

        /// <summary>
        /// Replacing a control after CreateChildControls has run changes only the field, not the
        /// control already in the tree.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Label UserNameLabel
        {
            get
            {
                return mUserNameLabel;
            }
            set
            {
                mUserNameLabel = value;
            }
        }


        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public TextBox UserNameTextBox
        {
            get
            {
                return mUserNameTextBox;
            }
            set
            {
                mUserNameTextBox = value;
            }
        }


        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Label PasswordLabel
        {
            get
            {
                return mPasswordLabel;
            }
            set
            {
                mPasswordLabel = value;
            }
        }


        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public TextBox PasswordTextBox
        {
            get
            {
                return mPasswordTextBox;
            }
            set
            {
                mPasswordTextBox = value;
            }
        }


        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Label RememberLabel
        {
            get
            {
                return mRememberLabel;
            }
            set
            {
                mRememberLabel = value;
            }
        }


        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public CheckBox RememberCheckBox
        {
            get
            {
                return mRememberCheckBox;
            }
            set
            {
                mRememberCheckBox = value;
            }
        }


        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public Label ErrorLabel
        {
            get
            {
                return mErrorLabel;
            }
            set
            {
                mErrorLabel = value;
            }
        }


        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public Button SubmitButton
        {
            get
            {
                return mSubmitButton;
            }
            set
            {
                mSubmitButton = value;
            }
        }

      
        [Category("Appearance")]
        [Description("Logon failed text.")]
        [DefaultValue("Logon failes.")]
        public string LogonFailedText
        {
            get
            {
                // Convert.ToString turns a missing entry into an empty string, so an unset text
                // yields a blank error label.
                return Convert.ToString(ViewState["LogonFailedText"]); 
            }
            set
            {
                ViewState["LogonFailedText"] = value;
            }
        }


        [Description("Gets or sets whether user has to be redirected after successful logon.")]
        [Category("Behavior")]
        public bool AllowRedirection
        {
            get
            {
                // The first read stores true, so redirection is on unless a page sets it to false.
                if ((ViewState["AllowRedirection"] == null))
                {
                    ViewState["AllowRedirection"] = true;
                }
                return Convert.ToBoolean(ViewState["AllowRedirection"]);
            }
            set
            {
                ViewState["AllowRedirection"] = value;
            }
        }


        [Category("Behavior")]
        [Description("URL the user will be redirected to after successful logon.")]
        public string RedirectTo
        {
            get
            {
                // An empty value makes CheckPassword fall back to
                // FormsAuthentication.RedirectFromLoginPage instead of redirecting here.
                return Convert.ToString(ViewState["RedirectTo"]);
            }
            set
            {
                ViewState["RedirectTo"] = value;
            }
        }


        [DefaultValue("")]
        [Category("Data")]
        [Description("Connection string. If not supplied it's read from the CMSConnectionString configuration key.")]
        public string ConnectionString
        {
            get
            {
                return Convert.ToString(ViewState["ConnectionString"]);
            }
            set
            {
                ViewState["ConnectionString"] = value;
            }
        }


        /// <summary>
        /// The literal fragments and controls must be added in this order, because together they
        /// form one two-column table: label and input on each row, then the error cell spanning
        /// both columns, then the button under the input column.
        /// </summary>
        protected override void CreateChildControls()
        {
            // Compose output.
            Controls.Add(new LiteralControl("<table><tr><td>"));
            Controls.Add(mUserNameLabel);
            Controls.Add(new LiteralControl("</td><td>"));
            Controls.Add(mUserNameTextBox);
            Controls.Add(new LiteralControl("</td></tr><tr><td>"));
            Controls.Add(mPasswordLabel);
            Controls.Add(new LiteralControl("</td><td>"));
            Controls.Add(mPasswordTextBox);
            Controls.Add(new LiteralControl("</td></tr><tr><td>"));
            Controls.Add(mRememberLabel);
            Controls.Add(new LiteralControl("</td><td>"));
            Controls.Add(mRememberCheckBox);
            Controls.Add(new LiteralControl("</td></tr><tr><td colspan=\"2\" align=\"center\">"));
            Controls.Add(mErrorLabel);
            Controls.Add(new LiteralControl("</td></tr><tr><td>&nbsp;</td><td>"));
            Controls.Add(mSubmitButton);
            Controls.Add(new LiteralControl("</td></tr></table>"));
        }


        protected override void Render(HtmlTextWriter output)
        {
            // With no HttpContext, the children are written directly in the same table layout that
            // CreateChildControls produces; otherwise the base class renders the tag from TagKey
            // and the composed child tree.
            if ((this.Context == null))
            {
                output.Write("<table><tr><td>");
                mUserNameLabel.RenderControl(output);
                output.Write("</td><td>");
                mUserNameTextBox.RenderControl(output);
                output.Write("</td></tr><tr><td>");
                mPasswordLabel.RenderControl(output);
                output.Write("</td><td>");
                mPasswordTextBox.RenderControl(output);
                output.Write("</td></tr><tr><td>");
                mRememberLabel.RenderControl(output);
                output.Write("</td><td>");
                mRememberCheckBox.RenderControl(output);
                output.Write("</td></tr><tr><td colspan=\"2\" align=\"center\">");
                mErrorLabel.RenderControl(output);
                output.Write("</td></tr><tr><td>&nbsp;</td><td>");
                mSubmitButton.RenderControl(output);
                output.Write("</td></tr></table>");
            }
            else
            {
                base.Render(output);
            }
        }


        public delegate void LogonSuccessfulEventHandler();
        public delegate void LogonFailedEventHandler();

        private LogonSuccessfulEventHandler LogonSuccessfulEvent;
        private LogonFailedEventHandler LogonFailedEvent;

        public event LogonSuccessfulEventHandler LogonSuccessful
        {
            // Synchronized accessors lock on this instance, so concurrent subscribe and
            // unsubscribe calls cannot lose a handler when combining delegates.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.LogonSuccessfulEvent = (LogonSuccessfulEventHandler)System.Delegate.Combine(this.LogonSuccessfulEvent, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.LogonSuccessfulEvent = (LogonSuccessfulEventHandler)System.Delegate.Remove(this.LogonSuccessfulEvent, value);
            }
        }


        public event LogonFailedEventHandler LogonFailed
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.LogonFailedEvent = (LogonFailedEventHandler)System.Delegate.Combine(this.LogonFailedEvent, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.LogonFailedEvent = (LogonFailedEventHandler)System.Delegate.Remove(this.LogonFailedEvent, value);
            }
        }


        /// <summary>
        /// The user name is trimmed for authentication, lookup and the cookie, while the password
        /// is passed exactly as typed. On success, the session is set before any cookie or
        /// redirect, so it is written even on a redirecting path.
        /// </summary>
        protected void CheckPassword(object sender, System.EventArgs e)
        {
            TreeProvider tree = new TreeProvider();
            // One row of query parameters, with column 0 as the parameter name and column 1 as its
            // value; only those two columns are filled here.
            object[,] parameters = new object[1, 3];

            // Set up connection string.
            if ((ConnectionString + "").Trim() != "")
            {
                // A blank or whitespace-only ConnectionString leaves the provider's own connection
                // string unchanged.
                tree.Connection.ConnectionString = ConnectionString;
            }

            // When log on successful
            if (tree.SecurityProvider.AuthenticateUser(this.mUserNameTextBox.Text.Trim(), this.mPasswordTextBox.Text) == AuthenticationResultEnum.resOK)
            {
                // This parameter feeds the cms.user.selectbyusername query. The UserID comes from
                // the first row of the first returned table.
                parameters[0, 0] = "@UserName";
                parameters[0, 1] = this.mUserNameTextBox.Text.Trim();

                // Update user ID to the current session. This is used when logged to window without redirection.
                HttpContext.Current.Session["CMSUserID"] = tree.Connection.ExecuteQuery("cms.user.selectbyusername", parameters).Tables[0].Rows[0]["UserID"];

                // Start authentication.
                if (AllowRedirection)
                {
                    if ((this.RedirectTo + "").Trim() != "")
                    {
                        // Redirect after successful logon
                        FormsAuthentication.SetAuthCookie(this.mUserNameTextBox.Text.Trim(), this.mRememberCheckBox.Checked);
                        // Response.Redirect with a single argument ends the response, so the
                        // LogonSuccessful event below is not raised on this branch.
                        this.Page.Response.Redirect(this.RedirectTo);
                    }
                    else
                    {
                        // Redirect to alternative URL specified.
                        FormsAuthentication.RedirectFromLoginPage(this.mUserNameTextBox.Text.Trim(), this.mRememberCheckBox.Checked);
                    }
                }
                else
                {
                    // No redirection set. User can decide by using of the event.
                    FormsAuthentication.SetAuthCookie(this.mUserNameTextBox.Text.Trim(), this.mRememberCheckBox.Checked);
                }

                // Execute LogonSuccessful event
                if (LogonSuccessfulEvent != null)
                {
                    // The event is raised only when no ending redirect has happened, meaning
                    // either RedirectFromLoginPage was used or redirection is disabled. Handlers
                    // take no arguments, so they must read state such as the session themselves.
                    LogonSuccessfulEvent();
                }
            }
            // When log on failed
            else
            {
                // Any result other than resOK counts as a failure. Because the label does not keep
                // view state, this message is not carried into later requests.
                ErrorLabel.Text = LogonFailedText;

                // Execute LogonFailed event
                if (LogonFailedEvent != null)
                {
                    LogonFailedEvent();
                }
            }
        }

        #region "Environment automatic control tag settings"

        /// <summary>
        /// The setting is read on every access. An AppSettings value of "div", in any case and with
        /// surrounding spaces ignored, wraps the control in a div; a missing key or any other value
        /// gives a span.
        /// </summary>
        protected override HtmlTextWriterTag TagKey
        {
            get
            {
                #region "Read from configuration - Control Element key"

                // 1) Check Web.config settings - CMSControlElement
                if ((System.Configuration.ConfigurationManager.AppSettings["CMSControlElement"] != null) &&
                    (System.Configuration.ConfigurationManager.AppSettings["CMSControlElement"].ToLower().Trim() == "div"))
                {
                    return HtmlTextWriterTag.Div;
                }

                #endregion

                // Return default Span
                return HtmlTextWriterTag.Span;
            }
        }

        #endregion
    }
}
