namespace WebProjectCS
{
    using System;
    using System.Data;
    using System.Web.UI.WebControls;

    using Kentico.CMS.TreeEngine;
    using Kentico.CMS.Newsletter;

    /// <summary>
    /// The page that the newsletter mails link to: unsubscribes the e-mail from the newsletter of
    /// the link (and counts it for the issue when the link has one).
    /// </summary>
    public partial class NewsletterUnsubscribe : System.Web.UI.Page
    {
        protected Label lblResult;

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // The newsletter's alias path from its ID
            TreeProvider tree = WebProjectCS.Functions.GetTreeProvider();
            DataView newsletters = tree.SelectNodes("/%", TreePathTypeEnum.AliasPath, "cms.newsletter").Tables[0].DefaultView;
            try
            {
                newsletters.RowFilter = "NewsletterID = " + Convert.ToInt32(Request.QueryString["NewsletterID"]);
                if (newsletters.Count == 0)
                {
                    throw new ArgumentException("Newsletter with given ID doesn't exist.");
                }
                new NewsletterManager(tree).Unsubscribe(Convert.ToString(newsletters[0]["AliasPath"]), Request.QueryString["Email"], Convert.ToInt32(Request.QueryString["NewsletterIssueID"] ?? "-1"));
                lblResult.Text = "The e-mail address " + Server.HtmlEncode(Request.QueryString["Email"]) + " has been unsubscribed from the newsletter " + Server.HtmlEncode(Convert.ToString(newsletters[0]["NodeName"])) + ".";
            }
            catch (Exception ex)
            {
                lblResult.Text = "The unsubscription failed: " + Server.HtmlEncode(ex.Message);
            }
        }
    }
}
