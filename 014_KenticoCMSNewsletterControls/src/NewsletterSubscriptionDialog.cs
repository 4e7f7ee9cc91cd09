/*
 * Renders an email subscription form as a two-column HTML table and, on submit, subscribes the
 * entered address to a newsletter document found in the content tree. CreateChildControls builds
 * the labels, text boxes and button, and Render places them explicitly, adding the optional full,
 * first and last name rows when the Display flags are set. The button's click handler validates
 * the input through IsEmail and IsValid, builds the node alias path from configuration, the
 * culture cookie or session and NewsletterNodePath, then calls NewsletterManager.Subscribe and
 * writes the outcome into the info or error label. Every click then raises Submit. Settings live
 * in ViewState, and each child-control accessor calls EnsureChildControls first so the fields
 * exist before page code touches them.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text.RegularExpressions;
using System.Configuration;
using System.Text;
using System.ComponentModel;

using Kentico.ResourceManager;
using Kentico.CMS.TreeEngine;


namespace Kentico.CMS.NewsletterControls
{
    /// <summary>
    /// Newsletter subscription dialog control.
    /// </summary>
    [DefaultProperty("NewsletterNodePath")]
    [ToolboxData("<{0}:NewsletterSubscriptionDialog runat=server></{0}:NewsletterSubscriptionDialog>")]
    [DefaultEvent("Submit")]
    public class NewsletterSubscriptionDialog : WebControl, INamingContainer
    {
        #region "Child controls"

        /// <summary>
        /// Email label.
        /// </summary>
        private Label mEmailLabel = null;

        /// <summary>
        /// First name label.
        /// </summary>
        private Label mFirstNameLabel = null;

        /// <summary>
        /// Last name label.
        /// </summary>
        private Label mLastNameLabel = null;

        /// <summary>
        /// Full name label.
        /// </summary>
        private Label mFullNameLabel = null;

        /// <summary>
        /// Email text box.
        /// </summary>
        private TextBox mEmailTextBox = null;

        /// <summary>
        /// First name text box.
        /// </summary>
        private TextBox mFirstNameTextBox = null;

        /// <summary>
        /// Last name text box.
        /// </summary>
        private TextBox mLastNameTextBox = null;

        /// <summary>
        /// Full name text box.
        /// </summary>
        private TextBox mFullNameTextBox = null;

        /// <summary>
        /// Error label.
        /// </summary>
        private Label mErrorLabel = null;

        /// <summary>
        /// Info label.
        /// </summary>
        private Label mInfoLabel = null;

        /// <summary>
        /// Subscribe button.
        /// </summary>
        private Button mSubmitButton = null;

        #endregion


        #region "Variables"

        /// <summary>
        /// Tree provider.
        /// </summary>
        private TreeProvider mTreeProvider = null;

        #endregion


        #region "Events"

        /// <summary>
        /// Fires when the window is expanded or collapsed.
        /// </summary>
        public event ResizeEventHandler Resize;

        /// <summary>
        /// Fires when the submit button is clicked.
        /// </summary>
        public event EventHandler Submit;

        #endregion


        #region "Event handling"

        /// <summary>
        /// Raises the Resize event.
        /// </summary>
        /// <param name="e">Event argument.</param>
        protected virtual void OnResize(ResizeEventArgs e)
        {
            // Invokes the subscribers only when at least one handler is attached; with no
            // handlers, raising the event does nothing.
            if (Resize != null)
            {
                Resize(this, e);
            }
        }


        /// <summary>
        /// Raises the Submit event.
        /// </summary>
        /// <param name="e">Event argument.</param>
        protected virtual void OnSubmit(EventArgs e)
        {
            // Called at the end of the button handler, after validation and any subscription
            // attempt, so Submit handlers can read the text already placed in ErrorLabel and
            // InfoLabel.
            if (Submit != null)
            {
                Submit(this, e);
            }
        }

        #endregion


        #region "Methods"

        /// <summary>
        /// For internal use only.
        /// </summary>
        protected override void CreateChildControls()
        {
            // Clearing first means that building the children again rebuilds the collection from
            // scratch instead of appending a second set of the same controls.
            this.Controls.Clear();

            // Create subcontrols
            mEmailLabel = new Label();
            // The labels have view state turned off, so each request takes their text fresh from
            // the resource strings in the preferred culture instead of reusing text saved from the
            // previous page.
            mEmailLabel.CssClass = "CMSNewsletterSubscriptionText";
            mEmailLabel.EnableViewState = false;
            mEmailLabel.Text = ResMan.GetString("NewsletterSubscription.Email");

            mFirstNameLabel = new Label();
            mFirstNameLabel.CssClass = "CMSNewsletterSubscriptionText";
            mFirstNameLabel.EnableViewState = false;
            mFirstNameLabel.Text = ResMan.GetString("NewsletterSubscription.FirstName");

            mLastNameLabel = new Label();
            mLastNameLabel.CssClass = "CMSNewsletterSubscriptionText";
            mLastNameLabel.EnableViewState = false;
            mLastNameLabel.Text = ResMan.GetString("NewsletterSubscription.LastName");

            mFullNameLabel = new Label();
            mFullNameLabel.CssClass = "CMSNewsletterSubscriptionText";
            mFullNameLabel.EnableViewState = false;
            mFullNameLabel.Text = ResMan.GetString("NewsletterSubscription.FullName");

            mEmailTextBox = new TextBox();
            mEmailTextBox.CssClass = "CMSNewsletterSubscriptionTextBox";
            // MaxLength is written into the rendered input as a browser-side limit: 400 characters
            // for email, 200 for each name part and 450 for the full name.
            mEmailTextBox.MaxLength = 400;

            mFirstNameTextBox = new TextBox();
            mFirstNameTextBox.CssClass = "CMSNewsletterSubscriptionTextBox";
            mFirstNameTextBox.MaxLength = 200;

            mLastNameTextBox = new TextBox();
            mLastNameTextBox.CssClass = "CMSNewsletterSubscriptionTextBox";
            mLastNameTextBox.MaxLength = 200;

            mFullNameTextBox = new TextBox();
            mFullNameTextBox.CssClass = "CMSNewsletterSubscriptionTextBox";
            mFullNameTextBox.MaxLength = 450;

            // With view state off, an error message appears only in the response to the postback
            // that set it; the next request starts with an empty label, so the message row is not
            // rendered.
            mErrorLabel = new Label();
            mErrorLabel.CssClass = "CMSNewsletterSubscriptionError";
            mErrorLabel.EnableViewState = false;

            mInfoLabel = new Label();
            mInfoLabel.CssClass = "CMSNewsletterSubscriptionInfo";
            mInfoLabel.EnableViewState = false;

            mSubmitButton = new Button();
            mSubmitButton.CssClass = "CMSNewsletterSubscriptionButton";
            mSubmitButton.Text = ResMan.GetString("NewsletterSubscription.Submit");
            // The handler is attached only to the button created here, so a button assigned later
            // through SubmitButton does not trigger this handler.
            mSubmitButton.Click += new EventHandler(mSubmitButton_Click);

            // Add controls to child controls
            this.Controls.Add(mEmailLabel);
            this.Controls.Add(mFirstNameLabel);
            this.Controls.Add(mLastNameLabel);
            this.Controls.Add(mFullNameLabel);

            // The order of Add calls fixes the generated child IDs that posted values are matched
            // against, so it must stay the same on every request; the visual layout comes from
            // Render, not from this order.
            this.Controls.Add(mEmailTextBox);
            this.Controls.Add(mFirstNameTextBox);
            this.Controls.Add(mLastNameTextBox);
            this.Controls.Add(mFullNameTextBox);

            this.Controls.Add(mErrorLabel);
            this.Controls.Add(mInfoLabel);

            this.Controls.Add(mSubmitButton);
        }


        /// <summary>
        /// OnPreRender override.
        /// </summary>
        /// <param name="e">EventArgs.</param>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
        }


        /// <summary>
        /// Render control.
        /// </summary>
        /// <param name="output">Output HTML writer</param>
        protected override void Render(HtmlTextWriter output)
        {
            // Without an HTTP context (for example, when rendering at design time) the normal
            // lifecycle has not built the children, so they are created here and the fields used
            // below are not null.
            if (Context == null)
            {
                EnsureChildControls();
            }

            // The table holds rows in this order: email, then the optional name rows, then the
            // button, then the message row if there is one.
            output.Write("<table border=\"0\" cellpadding=\"3\" cellspacing=\"0\" class=\"CMSNewsletterSubscriptionTable\">");

            RenderBasicPart(output);

            RenderExpandedPart(output);

            output.Write("<tr>");
            // An empty 70-pixel first cell moves the button under the input column instead of
            // under the labels.
            output.Write("<td width=\"70\"></td>");
            output.Write("<td>");
            this.mSubmitButton.RenderControl(output);
            output.Write("</td>");
            output.Write("</tr>");

            // Error or info message
            if (((this.mErrorLabel.Text + "") != "") || ((this.mInfoLabel.Text + "") != ""))
            {
                // This row is written only when a label has text; appending "" turns a null Text
                // into an empty string. For example, after a successful subscription the info
                // label has text and the error label is empty, so the row is written.
                output.Write("<tr>");
                output.Write("<td colspan=\"2\">");
                // Both labels share one cell, and their CSS classes set the error and info
                // messages apart.
                this.mErrorLabel.RenderControl(output);
                this.mInfoLabel.RenderControl(output);
                output.Write("</td>");
                output.Write("</tr>");
            }
            output.Write("</table>");
        }


        /// <summary>
        /// Renders control's basic part (email inputs only).
        /// </summary>
        /// <param name="output">Output HTML writer</param>
        private void RenderBasicPart(HtmlTextWriter output)
        {
            // The email row is always rendered, because the email field is the one input that
            // validation always checks.
            output.Write("<tr>");
            output.Write("<td>");
            mEmailLabel.RenderControl(output);
            output.Write("</td>");
            output.Write("<td>");
            mEmailTextBox.RenderControl(output);
            output.Write("</td>");
            output.Write("</tr>");
        }


        /// <summary>
        /// Renders control's expanded part (name inputs).
        /// </summary>
        /// <param name="output">Output HTML writer</param>
        private void RenderExpandedPart(HtmlTextWriter output)
        {
            // Each flag works on its own, so any mix of the three name rows can appear, always in
            // the order full name, first name, last name.
            if (DisplayFullName)
            {
                output.Write("<tr>");
                output.Write("<td>");
                mFullNameLabel.RenderControl(output);
                output.Write("</td>");
                output.Write("<td>");
                mFullNameTextBox.RenderControl(output);
                output.Write("</td>");
                output.Write("</tr>");
            }
            if (DisplayFirstName)
            {
                output.Write("<tr>");
                output.Write("<td>");
                mFirstNameLabel.RenderControl(output);
                output.Write("</td>");
                output.Write("<td>");
                mFirstNameTextBox.RenderControl(output);
                output.Write("</td>");
                output.Write("</tr>");
            }
            if (DisplayLastName)
            {
                output.Write("<tr>");
                output.Write("<td>");
                mLastNameLabel.RenderControl(output);
                output.Write("</td>");
                output.Write("<td>");
                mLastNameTextBox.RenderControl(output);
                output.Write("</td>");
                output.Write("</tr>");
            }
        }


        /// <summary>
        /// Subscribe button handler.
        /// </summary>
        /// <param name="sender">Object that rised the event</param>
        /// <param name="e">Event arguments</param>
        private void mSubmitButton_Click(object sender, EventArgs e)
        {
            // IsValid fills the error label. When it returns false, no subscription is attempted,
            // but Submit is still raised below.
            if (IsValid())
            {
                // Failed collects every failure path: an empty NewsletterNodePath, a missing node
                // or a node of the wrong class, and an exception thrown by Subscribe.
                bool Failed = false;
                // The default value is read only when Failed stays false, which means Subscribe
                // returned normally and set Result.
                Kentico.CMS.Newsletter.SubscriptionResultEnum Result = Kentico.CMS.Newsletter.SubscriptionResultEnum.SubscriptionSuccessful;

                // Appending "" makes a null path count as empty, so neither null nor "" reaches
                // the node lookup.
                if ((NewsletterNodePath + "") != "")
                {
                    // Add base aliaspath
                    string AliasPath = NewsletterNodePath;

                    #region "Base alias path section"

                    // The configured base path is prepended as it stands, with no separator added.
                    // Base "/Site" and node path "/News/Weekly" give "/Site/News/Weekly".
                    if ((ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] != null) &&
                                        (ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "" != ""))
                    {
                        AliasPath = ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + AliasPath;
                    }

                    #endregion


                    // Use multilanguage support
                    if ((ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] != null) &&
                        (ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] == "true"))
                    {
                        // The setting is compared to "true" case-sensitively and without trimming,
                        // unlike Functions.UseMultilingualSupport, so "True" does not add the
                        // culture prefix here.
                        HttpCookie Cookie = HttpContext.Current.Request.Cookies["CMSPreferredCulture"];

                        // Add preferred culture
                        if (Cookie != null)
                        {
                            // The cookie value becomes the first path segment. Cookie "en-US" and
                            // path "/Site/News" give "/en-US/Site/News".
                            AliasPath = "/" + Cookie.Value + AliasPath;
                        }
                        else
                        {
                            // Without a cookie, GetPreferredCulture returns the session culture;
                            // if the session has none, it stores the configured default culture
                            // there first.
                            AliasPath = "/" + CMS.NewsletterControls.Functions.GetPreferredCulture() + AliasPath;
                        }
                    }

                    #region "Newsletter items"

                    // Get newsletter node
                    Kentico.CMS.TreeEngine.TreeNode Node = TreeProvider.SelectSingleNode(AliasPath, NewsletterNodePathType);
                    // Only a node whose class name equals CMS.Newsletter, ignoring case, is
                    // accepted. A missing node or a node of any other class marks the attempt as
                    // failed.
                    if ((Node != null) && (string.Compare(Node.ClassName, "CMS.Newsletter", true) == 0))
                    {
                        // Alias path of the document
                        string DocumentPath = Convert.ToString(Node.GetValue("AliasPath"));

                        // The subscription uses the node's stored AliasPath value, read just
                        // above, rather than the culture- and base-prefixed path used to find the
                        // node.
                        CMS.Newsletter.NewsletterManager Manager = new CMS.Newsletter.NewsletterManager(TreeProvider);

                        // Create subscription
                        try
                        {
                            // All four text box values are passed even when a name row is hidden.
                            // The last argument is the site root built from the request host and
                            // application path, always with the http scheme and without a port,
                            // because Url.Host excludes it.
                            Result = Manager.Subscribe(DocumentPath, mEmailTextBox.Text, mFirstNameTextBox.Text, mLastNameTextBox.Text, mFullNameTextBox.Text, "http://" + HttpContext.Current.Request.Url.Host + HttpContext.Current.Request.ApplicationPath);
                        }
                        catch
                        {
                            // Any exception from Subscribe is caught and reduced to the generic
                            // failure message; the exception itself is not kept.
                            Failed = true;
                        }
                    }
                    else
                    {
                        Failed = true;
                    }

                    #endregion
                }
                else
                {
                    Failed = true;
                }

                if (!Failed)
                {
                    // Only these two results set a message. Any other result sets none, yet the
                    // input fields are still cleared.
                    switch (Result)
                    {
                        // Subscription created
                        case CMS.Newsletter.SubscriptionResultEnum.SubscriptionSuccessful:
                            mInfoLabel.Text = ResMan.GetString("NewsletterSubscription.SubscriptionCreated");
                            break;

                        // Subscription exists
                        case CMS.Newsletter.SubscriptionResultEnum.UserAlreadySubscribed:
                            mInfoLabel.Text = ResMan.GetString("NewsletterSubscription.SubscriptionExists");
                            break;
                    }

                    // Clear input fields
                    ClearInputFields();
                }
                // Something went wrong
                else
                {
                    // Failures are reported through the info label rather than the error label,
                    // and the fields are left filled so the user can submit again.
                    mInfoLabel.Text = ResMan.GetString("NewsletterSubscription.SubscriptionFailed");
                }
            }

            // Submit is raised on every click of this button, whether validation passed, the
            // subscription succeeded or it failed.
            OnSubmit(EventArgs.Empty);
        }


        /// <summary>
        /// Clears input fields.
        /// </summary>
        private void ClearInputFields()
        {
            // Makes sure the child collection has been built before it is walked, so the text
            // boxes are there to clear.
            EnsureChildControls();

            // Every TextBox in the collection is cleared, including name boxes whose rows are
            // hidden.
            foreach (Control cntrl in Controls)
            {
                if (cntrl is TextBox)
                {
                    ((TextBox)cntrl).Text = "";
                }
            }
        }


        /// <summary>
        /// Check email.
        /// </summary>
        /// <param name="value">Email</param>
        private static bool IsEmail(string value)
        {
            // Appending "" makes null count as empty, so null and "" both return false without
            // running the pattern.
            if ((value + "") != "")
            {
                // Compile the matching regular expression
                return Regex.IsMatch(value, @"^[a-zA-Z0-9]([_\.\-]?[a-zA-Z0-9]+)*@[a-zA-Z0-9]([\.\-]?[a-zA-Z0-9]+)*\.[a-zA-Z]{2,6}$");
            }
            // A blank email is therefore always invalid, which means IsValid always reports an
            // error for it.
            return false;
        }


        /// <summary>
        /// For internal use only.
        /// </summary>
        /// <returns>Returns true if input is valid</returns>
        private bool IsValid()
        {
            // Error starts as null. Concatenating onto null adds nothing, so the first message
            // gets no prefix, and each message ends with its own "<br>" separator.
            string Error = null;
            bool Valid = true;


            // Basic part
            if (!IsEmail(mEmailTextBox.Text))
            {
                // The email is checked against a pattern that wants letters or digits at both ends
                // of each part, single ".", "_" or "-" separators, and a final dot plus 2 to 6
                // letters. So "a.b" passes as the part before "@" and "a..b" does not.
                Error += ResMan.GetString("NewsletterSubscription.ErrorInvalidEmail") + "<br>";
                Valid = false;
            }

            // Expanded part
            if (DisplayFullName && ((mFullNameTextBox.Text == null) || (mFullNameTextBox.Text.Trim().Length == 0)))
            {
                // Name fields are checked only when their row is shown. Trim makes a value of only
                // spaces count as empty. An invalid email plus an empty shown first name gives two
                // messages, each followed by "<br>".
                Error += ResMan.GetString("NewsletterSubscription.ErrorEmptyFullName") + "<br>";
                Valid = false;
            }
            if (DisplayFirstName && ((mFirstNameTextBox.Text == null) || (mFirstNameTextBox.Text.Trim().Length == 0)))
            {
                Error += ResMan.GetString("NewsletterSubscription.ErrorEmptyFirstName") + "<br>";
                Valid = false;
            }
            if (DisplayLastName && ((mLastNameTextBox.Text == null) || (mLastNameTextBox.Text.Trim().Length == 0)))
            {
                Error += ResMan.GetString("NewsletterSubscription.ErrorEmptyLastName") + "<br>";
                Valid = false;
            }

            // Error label update
            mErrorLabel.Text = Error;

            // The error label has already been overwritten, with null when every check passed, so
            // a valid submit also clears any earlier error text on this control.
            return Valid;
        }
        #endregion


        #region "Properties"

        /// <summary>
        /// Indicates if first name input should be displayed.
        /// </summary>
        [Category("Behavior")]
        [Description("Indicates if first name input should be displayed.")]
        [DefaultValue(false)]
        public bool DisplayFirstName
        {
            get
            {
                // A missing entry means the property was never set and counts as false; a stored
                // value goes through Convert.ToBoolean.
                if (ViewState["DisplayFirstName"] == null)
                {
                    return false;
                }
                else
                {
                    return Convert.ToBoolean(ViewState["DisplayFirstName"]);
                }
            }
            set
            {
                // Kept in ViewState, so a value set in code while view state is being tracked
                // carries over to later postbacks.
                ViewState["DisplayFirstName"] = value;
            }
        }


        /// <summary>
        /// Indicates if last name input should be displayed.
        /// </summary>
        [Category("Behavior")]
        [Description("Indicates if last name input should be displayed.")]
        [DefaultValue(false)]
        public bool DisplayLastName
        {
            get
            {
                // Same rules as DisplayFirstName: unset means false, and the flag controls both
                // the row and its empty-value check.
                if (ViewState["DisplayLastName"] == null)
                {
                    return false;
                }
                else
                {
                    return Convert.ToBoolean(ViewState["DisplayLastName"]);
                }
            }
            set
            {
                ViewState["DisplayLastName"] = value;
            }
        }


        /// <summary>
        /// Indicates if full name input should be displayed.
        /// </summary>
        [Category("Behavior")]
        [Description("Indicates if full name input should be displayed.")]
        [DefaultValue(false)]
        public bool DisplayFullName
        {
            get
            {
                // Same rules again. When true, the full name row is rendered first among the name
                // rows and must not be empty on submit.
                if (ViewState["DisplayFullName"] == null)
                {
                    return false;
                }
                else
                {
                    return Convert.ToBoolean(ViewState["DisplayFullName"]);
                }
            }
            set
            {
                ViewState["DisplayFullName"] = value;
            }
        }        


        /// <summary>
        /// Path to the node that contains subscribed newsletter.
        /// </summary>
        [Category("Behavior")]
        [Description("Path to the node that contains subscribed newsletter.")]
        [DefaultValue("")]
        public string NewsletterNodePath
        {
            get
            {
                // Reading stores "" when nothing is set, so the getter itself writes to ViewState,
                // and the button handler treats the empty value as a failure.
                if (ViewState["NewsletterNodePath"] == null)
                {
                    ViewState["NewsletterNodePath"] = "";
                }
                return Convert.ToString(ViewState["NewsletterNodePath"]);
            }
            set
            {
                ViewState["NewsletterNodePath"] = value;
            }
        }


        /// <summary>
        /// Newsletter node path type.
        /// </summary>
        [Category("Behavior")]
        [Description("Type of the NewsletterNodePath.")]
        [DefaultValue(TreePathTypeEnum.Page)]
        public TreePathTypeEnum NewsletterNodePathType
        {
            get
            {
                // Reading stores Page as the default type when nothing is set; the direct cast
                // below works because this property's setter only stores enum values.
                if (ViewState["NewsletterNodePathType"] == null)
                {
                    ViewState["NewsletterNodePathType"] = TreePathTypeEnum.Page;
                }
                return (TreePathTypeEnum)ViewState["NewsletterNodePathType"];
            }
            set
            {
                ViewState["NewsletterNodePathType"] = value;
            }
        }


        /// <summary>
        /// Tree provider
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public TreeProvider TreeProvider
        {
            get
            {
                // Created on first use and then reused, so the node lookup and the
                // NewsletterManager in the button handler share one provider instance.
                if (mTreeProvider == null)
                {
                    mTreeProvider = new TreeProvider();
                }
                return mTreeProvider;
            }
            set
            {
                // Lets page code supply its own provider before submit. Setting null makes the
                // next read create a new default one.
                mTreeProvider = value;
            }
        }


        /// <summary>
        /// Email label control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Label EmailLabel
        {
            get
            {
                // Building the children first lets page code reach the label before the lifecycle
                // would have created it, without getting null.
                EnsureChildControls();
                return mEmailLabel;
            }
            set
            {
                // Null is rejected, because Render and the button handler use these fields without
                // null checks.
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                // The children are built before the field is replaced, so a later
                // CreateChildControls cannot overwrite the assigned control.
                EnsureChildControls();
                // Only the field changes: Render draws the new label, while the Controls
                // collection still holds the one created in CreateChildControls.
                mEmailLabel = value;
            }
        }


        /// <summary>
        /// First name label control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Label FirstNameLabel
        {
            get
            {
                EnsureChildControls();
                return mFirstNameLabel;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                EnsureChildControls();
                mFirstNameLabel = value;
            }
        }


        /// <summary>
        /// Last name label control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Label LastNameLabel
        {
            get
            {
                EnsureChildControls();
                return mLastNameLabel;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                EnsureChildControls();
                mLastNameLabel = value;
            }
        }


        /// <summary>
        /// Full name label control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Label FullNameLabel
        {
            get
            {
                EnsureChildControls();
                return mFullNameLabel;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                EnsureChildControls();
                mFullNameLabel = value;
            }
        }


        /// <summary>
        /// Email input control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public TextBox EmailTextBox
        {
            get
            {
                EnsureChildControls();
                return mEmailTextBox;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                EnsureChildControls();
                // The replacement box is the one IsEmail checks and whose text goes to Subscribe
                // as the address.
                mEmailTextBox = value;
            }
        }


        /// <summary>
        /// First name input control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public TextBox FirstNameTextBox
        {
            get
            {
                EnsureChildControls();
                return mFirstNameTextBox;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                EnsureChildControls();
                // The replacement box is the one checked for emptiness when DisplayFirstName is
                // true and whose text goes to Subscribe.
                mFirstNameTextBox = value;
            }
        }


        /// <summary>
        /// Last name input control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public TextBox LastNameTextBox
        {
            get
            {
                EnsureChildControls();
                return mLastNameTextBox;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                EnsureChildControls();
                // The replacement box is the one checked for emptiness when DisplayLastName is
                // true and whose text goes to Subscribe.
                mLastNameTextBox = value;
            }
        }


        /// <summary>
        /// Full name input control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public TextBox FullNameTextBox
        {
            get
            {
                EnsureChildControls();
                return mFullNameTextBox;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                EnsureChildControls();
                // The replacement box is the one checked for emptiness when DisplayFullName is
                // true and whose text goes to Subscribe.
                mFullNameTextBox = value;
            }
        }


        /// <summary>
        /// Error label control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Label ErrorLabel
        {
            get
            {
                EnsureChildControls();
                return mErrorLabel;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                EnsureChildControls();
                // IsValid writes its joined messages into whichever label this field holds, and
                // Render shows it in the message row.
                mErrorLabel = value;
            }
        }


        /// <summary>
        /// Info label control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Label InfoLabel
        {
            get
            {
                EnsureChildControls();
                return mInfoLabel;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                EnsureChildControls();
                // The button handler writes the created, exists and failed messages into whichever
                // label this field holds.
                mInfoLabel = value;
            }
        }


        /// <summary>
        /// Submit button control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Button SubmitButton
        {
            get
            {
                EnsureChildControls();
                return mSubmitButton;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                EnsureChildControls();
                // The replacement button is rendered, but this class attaches its click handler
                // only to the button built in CreateChildControls.
                mSubmitButton = value;
            }
        }

        #endregion
    }
}
