using System;
using System.Data;
using System.Configuration;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;


namespace Kentico.CMS.Newsletter
{
	/// <summary>
	/// Manages newsletter subscriptions and distribution of newsletter issues.
	/// </summary>
	public class NewsletterManager
	{
		#region "Static Objects"

		private static object issuesKey = new object();
		private static object emailsKey = new object();

		#endregion "Static Objects"


		#region "Properties"

		/// <summary>
		/// TreeProvider object used by the manager.
		/// </summary>
		public Kentico.CMS.TreeEngine.TreeProvider TreeProvider
		{
			get
			{
				if (this.mTreeProvider == null)
				{
                    this.mTreeProvider = new Kentico.CMS.TreeEngine.TreeProvider();
				}
				return this.mTreeProvider;
			}
			set
			{
				this.mTreeProvider = value;
			}
		}

        #endregion "Properties"


        #region "Fields"

        /// <summary>
		/// Tree provider
		/// </summary>
		protected Kentico.CMS.TreeEngine.TreeProvider mTreeProvider = null;

        #endregion "Fields"


        #region "Constructors"

        /// <summary>
        /// Constructor.
        /// </summary>
        public NewsletterManager()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="tree">Associated TreeProvider object</param>
        public NewsletterManager(Kentico.CMS.TreeEngine.TreeProvider tree)
        {
            this.mTreeProvider = tree;
        }

        #endregion "Constructors"


        #region "Methods"
        /// <summary>
        /// Subscribes a new subscriber to the newsletter or modifies the details of an exisiting subscriber in the newsletter
        /// and adds/modifies an entry for the subscriber in the CMS_Subscriber table.
        /// Sends a confirmation email to the subscriber.
        /// </summary>
        /// <param name="newsletterAliasPath">The alias path of the newsletter the subscriber is subscribing to</param>
        /// <param name="subscriberEmail">The new email of the subscriber</param>
        /// <param name="subscriberFirstName">The first name of the subscriber</param>
        /// <param name="subscriberLastName">The last name of the subscriber</param>
        /// <param name="subscriberFullName">The full name of the subscriber</param>
        /// <param name="rootWebURL">The URL for the website root</param>
        /// <returns>A SubscriptionResultEnum value specifying the result of the subscription process</returns>
        public SubscriptionResultEnum Subscribe(string newsletterAliasPath, string subscriberEmail, string subscriberFirstName, string subscriberLastName, string subscriberFullName, string rootWebURL)
        {
            if (Kentico.LicenseProvider.LicenseManager.GetProductCode() == "CX")
            {
                throw new Exception("The Express edition does not support Newsletter module!");
            }

            if (subscriberEmail == null)
            {
                throw new ArgumentNullException("subscriberEmail");
            }

            DataClass subscriber;
            int subscriberId = 0;

            // Get the newsletter
            Kentico.CMS.TreeEngine.TreeNode newsletter = this.TreeProvider.SelectSingleNode(newsletterAliasPath, Kentico.CMS.TreeEngine.TreePathTypeEnum.Single);
            if (newsletter == null)
            {
                throw new ArgumentException("Newsletter with given alias path doesn't exist.", "newsletterAliasPath");
            }

            int newsletterId = Convert.ToInt32(newsletter.GetValue("NewsletterID"));
            string newsletterName = Convert.ToString(newsletter.GetValue("NewsletterName"));
            string confirmationText = Convert.ToString(newsletter.GetValue("NewsletterConfirmationText"));
            string unsubscriptionText = Convert.ToString(newsletter.GetValue("NewsletterUnsubscriptionText"));

            // Look for subscriber by the specified subscriber email.
            subscriber = this.GetSubscriber(subscriberEmail);

            // Subscriber with specified email already exists in the database
            if (subscriber != null)
            {
                subscriberId = Convert.ToInt32(subscriber.GetValue("SubscriberID"));

                subscriber.SetValue("SubscriberEmail", subscriberEmail);
                subscriber.SetValue("SubscriberFirstName", subscriberFirstName);
                subscriber.SetValue("SubscriberLastName", subscriberLastName);
                subscriber.SetValue("SubscriberFullName", subscriberFullName);

                this.TreeProvider.Connection.DataConnection.Open();
                this.TreeProvider.Connection.DataConnection.BeginTransaction();

                try
                {
                    subscriber.Update();
                    if (this.IsSubscribed(newsletterId, subscriberId))
                    {
                        this.TreeProvider.Connection.DataConnection.CommitTransaction();
                        return SubscriptionResultEnum.UserAlreadySubscribed;
                    }

                    this.CreateSubscription(newsletterId, subscriberId);
                    this.TreeProvider.Connection.DataConnection.CommitTransaction();
                }
                catch
                {
                    this.TreeProvider.Connection.DataConnection.RollbackTransaction();
                    throw;
                }
                finally
                {
                    this.TreeProvider.Connection.DataConnection.Close();
                }
            }
            // The subscriber doesn't exist in the database yet
            else
            {
                // Insert the new subscriber to the database
                subscriber = new DataClass("CMS.Subscriber", this.TreeProvider.Connection);

                subscriber.SetValue("SubscriberEmail", subscriberEmail);
                subscriber.SetValue("SubscriberFirstName", subscriberFirstName);
                subscriber.SetValue("SubscriberLastName", subscriberLastName);
                subscriber.SetValue("SubscriberFullName", subscriberFullName);

                this.TreeProvider.Connection.DataConnection.Open();
                this.TreeProvider.Connection.DataConnection.BeginTransaction();

                try
                {
                    subscriber.Insert();
                    subscriberId = Convert.ToInt32(subscriber.GetValue("SubscriberID"));
                    this.CreateSubscription(newsletterId, Convert.ToInt32(subscriber.GetValue("SubscriberID")));
                    this.TreeProvider.Connection.DataConnection.CommitTransaction();
                }
                catch
                {
                    this.TreeProvider.Connection.DataConnection.RollbackTransaction();
                    throw;
                }
                finally
                {
                    this.TreeProvider.Connection.DataConnection.Close();
                }
            }

            // Send the confirmation email
            if (!rootWebURL.EndsWith("/"))
            {
                rootWebURL += "/";
            }
            string unsubscribeURL = rootWebURL + "NewsletterUnsubscribe.aspx?";
            unsubscribeURL += "Email=" + subscriberEmail;
            unsubscribeURL += "&SubscriberID=" + subscriberId;
            unsubscribeURL += "&NewsletterID=" + newsletterId;

            string mailFrom = ConfigurationManager.AppSettings["CMSSendNewslettersFrom"];
            string mailTo = subscriberEmail;
            string mailSubject = newsletterName;
            string mailMessage = confirmationText + "<br><br>\r\n";

            // Unsubscription link
            if (unsubscriptionText + "" != "")
            {
                mailMessage += "<a href=\"" + unsubscribeURL + "\" target=\"_blank\">" + unsubscriptionText + "</a>\r\n";
            }

            mailMessage = Functions.MakeLinksAbsolute(mailMessage);

            if (ConfigurationManager.AppSettings["CMSNewsletterSendEmails"] == null || ConfigurationManager.AppSettings["CMSNewsletterSendEmails"].ToLower() != "false")
            {
                SendMessage(mailFrom, mailTo, mailSubject, mailMessage);
            }

            return SubscriptionResultEnum.SubscriptionSuccessful;
        }

        /// <summary>
        /// Unsubscribes a subscriber from the specified newsletter.
        /// If no newsletter issue ID is specified, the function removes the row for the subscriber in the NewsletterSubscribers table.
        /// If the ID is specified, the subscriber's unsubscription counter is incremented.
        /// </summary>
        /// <param name="newsletterAliasPath">The alias path of the newsletter the subscriber is subscribing from</param>
        /// <param name="subscriberEmail">The email of the subscriber</param>
        public void Unsubscribe(string newsletterAliasPath, string subscriberEmail)
        {
            this.Unsubscribe(newsletterAliasPath, subscriberEmail, -1);
        }

        /// <summary>
        /// Unsubscribes a subscriber from the specified newsletter.
        /// If no newsletter issue ID is specified, the function removes the row for the subscriber in the NewsletterSubscribers table.
        /// Otherwise a new number of unsubscriptions is saved to the appropriate newsletter issue.
        /// </summary>
        /// <param name="newsletterAliasPath">The alias path of the newsletter the subscriber is subscribing from</param>
        /// <param name="subscriberEmail">The email of the subscriber</param>
        /// <param name="newsletterIssueId">ID of newsletter issue that was sent with the action link</param>
        public void Unsubscribe(string newsletterAliasPath, string subscriberEmail, int newsletterIssueId)
        {
            if (subscriberEmail == null)
            {
                throw new ArgumentNullException("subscriberEmail");
            }

            // Get the newsletter
            Kentico.CMS.TreeEngine.TreeNode newsletter = this.TreeProvider.SelectSingleNode(newsletterAliasPath, Kentico.CMS.TreeEngine.TreePathTypeEnum.Single);
            if (newsletter == null)
            {
                throw new ArgumentException("Newsletter with given alias path doesn't exist.", "newsletterAliasPath");
            }

            DataClass newsletterIssue = null;

            // Newsletter issue
            if (newsletterIssueId > 0)
            {
                newsletterIssue = new DataClass("CMS.NewsletterIssue", newsletterIssueId, this.TreeProvider.Connection);
                if (newsletterIssue == null)
                {
                    throw new ArgumentException("Newsletter issue with this ID doesn't exist.", "newsletterIssueId");
                }
            }

            // Get the subscriber
            DataClass subscriber = this.GetSubscriber(subscriberEmail);

            if (subscriber != null)
            {
                this.TreeProvider.Connection.DataConnection.Open();
                this.TreeProvider.Connection.DataConnection.BeginTransaction();

                try
                {
                    // Deletes the subscription
                    this.DeleteSubscription(Convert.ToInt32(newsletter.GetValue("NewsletterID")), Convert.ToInt32(subscriber.GetValue("SubscriberID")));

                    // Increment unsubscription count
                    if (newsletterIssue != null)
                    {
                        int newUnsubscountCount = Convert.ToInt32(newsletterIssue.GetValue("NewsletterUnsubscriptions"));
                        newUnsubscountCount++;
                        newsletterIssue.SetValue("NewsletterUnsubscriptions", newUnsubscountCount);
                        newsletterIssue.Update();
                    }

                    this.TreeProvider.Connection.DataConnection.CommitTransaction();
                }
                catch
                {
                    this.TreeProvider.Connection.DataConnection.RollbackTransaction();
                    throw;
                }
                finally
                {
                    this.TreeProvider.Connection.DataConnection.Close();
                }
            }
        }

        /// <summary>
        /// Gets a subscriber with the specified email from the CMS_Subscriber table.
        /// </summary>
        /// <param name="subscriberEmail">The email of a subscriber to be retrieved from the database</param>
        /// <returns>Subscriber's details in a DataClass object</returns>
        public DataClass GetSubscriber(string subscriberEmail)
        {
            // Find subscriber
            object[,] parameters = new object[1, 3];
            DataSet ds = null;

            parameters[0, 0] = "@SubscriberEmail";
            parameters[0, 1] = subscriberEmail;

            ds = this.TreeProvider.Connection.ExecuteQuery("cms.subscriber.selectbyemail", parameters);

            if (ds.Tables[0].Rows.Count > 0)
            {
                return new DataClass("CMS.Subscriber", ds.Tables[0].Rows[0]);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Adds a new subscriber to the CMS_Subscriber table. The function doesn't subscribe the new subscriber to any newsletter.
        /// </summary>
        /// <param name="subscriberEmail">The email of the subscriber</param>
        /// <param name="subscriberFirstName">The first name of the subscriber</param>
        /// <param name="subscriberLastName">The last name of the subscriber</param>
        /// <param name="subscriberFullName">The full name of the subscriber</param>
        public void CreateSubscriber(string subscriberEmail, string subscriberFirstName, string subscriberLastName, string subscriberFullName)
        {
            if (subscriberEmail == null)
            {
                throw new ArgumentNullException("subscriberEmail");
            }

            DataClass subscriber = new DataClass("CMS.Subscriber", this.TreeProvider.Connection);

            subscriber.SetValue("SubscriberEmail", subscriberEmail);
            subscriber.SetValue("SubscriberFirstName", subscriberFirstName);
            subscriber.SetValue("SubscriberLastName", subscriberLastName);
            subscriber.SetValue("SubscriberFullName", subscriberFullName);

            subscriber.Insert();
        }

        /// <summary>
        /// Subscribes a subscriber to the specified newsletter.
        /// </summary>
        /// <param name="newsletterId">The ID of an existing newsletter in the CMS_Newsletter table</param>
        /// <param name="subscriberId">The ID of an existing subscriber in the CMS_Subscriber table</param>
        public void CreateSubscription(int newsletterId, int subscriberId)
        {
            object[,] parameters = new object[2, 3];

            parameters[0, 0] = "@SubscriberID";
            parameters[0, 1] = subscriberId;
            parameters[1, 0] = "@NewsletterID";
            parameters[1, 1] = newsletterId;

            this.TreeProvider.Connection.ExecuteQuery("cms.subscriber.addsubscription", parameters);
        }

        /// <summary>
        /// Unsubscribes a subscriber from the specified newsletter.
        /// </summary>
        /// <param name="newsletterId">The ID of an existing newsletter in the CMS_Newsletter table</param>
        /// <param name="subscriberId">The ID of an existing subscriber in the CMS_Subscriber table</param>
        public void DeleteSubscription(int newsletterId, int subscriberId)
        {
            object[,] parameters = new object[2, 3];

            parameters[0, 0] = "@SubscriberID";
            parameters[0, 1] = subscriberId;
            parameters[1, 0] = "@NewsletterID";
            parameters[1, 1] = newsletterId;

            this.TreeProvider.Connection.ExecuteQuery("cms.subscriber.removesubscription", parameters);
        }

        /// <summary>
        /// Gets a DataSet of subscribers of the newsletter.
        /// </summary>
        /// <param name="newsletterAliasPath">Newsletter alias path</param>
        /// <returns>A DataSet of subscribers of the newsletter</returns>
        public DataSet GetSubscribers(string newsletterAliasPath)
        {
            Kentico.CMS.TreeEngine.TreeNode newsletter = this.TreeProvider.SelectSingleNode(newsletterAliasPath, Kentico.CMS.TreeEngine.TreePathTypeEnum.Single);
            if (newsletter == null)
            {
                throw new ArgumentException("Newsletter with given alias path doesn't exist.", "newsletterAliasPath");
            }

            object[,] parameters = new object[1, 3];
            DataSet ds = null;

            parameters[0, 0] = "@NewsletterID";
            parameters[0, 1] = newsletter.GetValue("NewsletterID");

            ds = this.TreeProvider.Connection.ExecuteQuery("cms.subscriber.selectallbynewsletter", parameters);
            return ds;
        }

        /// <summary>
        /// Checks whether subscriber with given ID is subscribed to newsletter with given ID.
        /// </summary>
        /// <param name="newsletterId">The newsletter of an exisiting row in the CMS_Subscriber table</param>
        /// <param name="subscriberId">The ID of a existing row in the CMS_Subscriber table</param>
        /// <returns>True, if subscriber is subscribed, otherwise false</returns>
        private bool IsSubscribed(int newsletterId, int subscriberId)
        {
            // Find subscriber
            object[,] parameters = new object[2, 3];
            DataSet ds = null;

            parameters[0, 0] = "@SubscriberID";
            parameters[0, 1] = subscriberId;
            parameters[1, 0] = "@NewsletterID";
            parameters[1, 1] = newsletterId;

            ds = this.TreeProvider.Connection.ExecuteQuery("cms.subscriber.checksubscription", parameters);

            try
            {
                if (Convert.ToInt32((ds.Tables[0].Rows[0])[0]) > 0)
                {
                    return true;
                }

                return false;
            }
            catch (Exception ex)
            {
                throw new Exception("Unknown or invalid result was returned from the database query.", ex);
            }
        }

        /// <summary>
        /// Sends all email newsletter issue, which have scheduled publish date in past.
        /// </summary>
        /// <param name="webApplicationRootUrl">Web site root URL</param>
        public void SendAllScheduledIssues(string webApplicationRootUrl)
        {
            // Sending is disabled
            if ((ConfigurationManager.AppSettings["CMSNewsletterSendEmails"] != null) && (ConfigurationManager.AppSettings["CMSNewsletterSendEmails"].ToLower() == "false"))
            {
                return;
            }

            bool lockTaken = false;

            try
            {
                // Locks object to avoid synchronization problems (only one thread should handle this)
                System.Threading.Monitor.Enter(issuesKey);
                lockTaken = true;

                // Send all ready emails
                DataSet ds = this.TreeProvider.SelectNodes("/%", Kentico.CMS.TreeEngine.TreePathTypeEnum.Single, "CMS.NewsletterIssue", "", "", -1, true);

                TreeNode issue;

                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    issue = new Kentico.CMS.TreeEngine.TreeNode(dr, "CMS.NewsletterIssue", this.TreeProvider);

                    // Test release date
                    object releaseDate = Convert.ToDateTime(issue.GetValue("NewsletterReleaseDate"));
                    if ((releaseDate == null) || (Convert.ToDateTime(releaseDate) < DateTime.Now))
                    {
                        // Issue not scheduled
                        if ((issue.GetValue("NewsletterTimeReleased") == null) || (issue.GetValue("NewsletterSentEmails") == null))
                        {
                            // Schedule all issue emails
                            this.ScheduleIssueEmails(issue);
                        }
                    }
                }
            }
            catch (Exception)
            {
            }

            // Release the lock
            if (lockTaken)
            {
                System.Threading.Monitor.Exit(issuesKey);
            }

            // Send all scheduled emails
            try
            {
                this.SendAllScheduledEmails(webApplicationRootUrl);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Sends a newsletter issue to all appropriate recipients from the CMS_Subscriber table.
        /// </summary>
        /// <param name="newsletterIssue">The newsletter issue to be sent</param>
        /// <param name="webApplicationRootUrl">Web site root URL (for unsubscription link)</param>
        public string SendNewsletterIssue(TreeNode newsletterIssue, string webApplicationRootUrl)
        {
            // Get the newsletter
            Kentico.CMS.TreeEngine.TreeNode newsletter = this.TreeProvider.SelectSingleNode(newsletterIssue.GetParentPath(Kentico.CMS.TreeEngine.TreePathTypeEnum.Single), Kentico.CMS.TreeEngine.TreePathTypeEnum.Single);
            if (newsletter == null)
            {
                throw new ArgumentException("Newsletter with given alias path doesn't exist.", newsletterIssue.GetParentPath(Kentico.CMS.TreeEngine.TreePathTypeEnum.Single));
            }

            // Get all subscribers
            DataSet subscribersDs = this.GetSubscribers(newsletterIssue.GetParentPath(Kentico.CMS.TreeEngine.TreePathTypeEnum.Single));
           
            int emailsSent = 0;

            foreach (DataRow row in subscribersDs.Tables[0].Rows)
            {
                string mailFrom = ConfigurationManager.AppSettings["CMSSendNewslettersFrom"];
                string mailTo = Convert.ToString(row["SubscriberEmail"]);
                string mailSubject = Convert.ToString(newsletterIssue.GetValue("NewsletterSubject"));
                string mailMessage = Convert.ToString(newsletterIssue.GetValue("NewsletterBody")) + "<br><br>";

                // Unsubscription URL
                if (!webApplicationRootUrl.EndsWith("/"))
                {
                    webApplicationRootUrl += "/";
                }

                string unsubscribeURL = webApplicationRootUrl + "NewsletterUnsubscribe.aspx?";
                unsubscribeURL += "Email=" + Convert.ToString(row["SubscriberEmail"]);
                unsubscribeURL += "&SubscriberID=" + Convert.ToString(row["SubscriberID"]);
                unsubscribeURL += "&NewsletterID=" + Convert.ToString(newsletter.GetValue("NewsletterID"));
                unsubscribeURL += "&NewsletterIssueID=" + Convert.ToString(newsletterIssue.GetValue("NewsletterIssueID"));

                // Unsubscription link
                if (Convert.ToString(newsletter.GetValue("NewsletterUnsubscriptionText")) + "" != "")
                {
                    mailMessage += "<a href=\"" + unsubscribeURL + "\" target=\"_blank\">" + Convert.ToString(newsletter.GetValue("NewsletterUnsubscriptionText")) + "</a>\r\n";
                }

                // Make relative links absolte
                mailMessage = Functions.MakeLinksAbsolute(mailMessage);

                // Send email
                try
                {
                    SendMessage(mailFrom, mailTo, mailSubject, mailMessage);
                    emailsSent++;
                }
                catch (Exception)
                {
                }
            }
            
            // Update the issue statistics
            Kentico.CMS.TreeEngine.TreeNode issue = this.TreeProvider.SelectSingleNode(Convert.ToInt32(newsletterIssue.GetValue("NodeID")));
            int sentEmails = Convert.ToInt32(issue.GetValue("NewsletterSentEmails"));
            issue.SetValue("NewsletterSentEmails", (sentEmails + emailsSent));
            issue.Update();
            emailsSent = 0;

            return null;
        }

        /// <summary>
        /// Sends a newsletter issue to given email address
        /// </summary>
        public void SendNewsletterIssue(string issueAliasPath, string subscriberEmail)
        {
            if ((ConfigurationManager.AppSettings["CMSNewsletterSendEmails"] != null) && (ConfigurationManager.AppSettings["CMSNewsletterSendEmails"].ToLower() == "false"))
            {
                return;
            }

            if (subscriberEmail == null)
            {
                throw new ArgumentNullException("subscriberEmail");
            }

            TreeNode issue = this.TreeProvider.SelectSingleNode(issueAliasPath, Kentico.CMS.TreeEngine.TreePathTypeEnum.Single);
            if (issue == null)
            {
                throw new ArgumentException("Newsletter issue with given alias path doesn't exist.", "issueAliasPath");
            }
            string mailFrom = ConfigurationManager.AppSettings["CMSSendNewslettersFrom"];
            string mailTo = subscriberEmail;
            string mailSubject = Convert.ToString(issue.GetValue("NewsletterSubject"));
             string mailMessage = Convert.ToString(issue.GetValue("NewsletterBody"));

            // Make relative links absolte
            mailMessage = Functions.MakeLinksAbsolute(mailMessage);

            // Send email
            SendMessage(mailFrom, mailTo, mailSubject, mailMessage);

            // Update the issue statistics
            int sentEmails = Convert.ToInt32(issue.GetValue("NewsletterSentEmails"));

            issue.SetValue("NewsletterSentEmails", (sentEmails + 1));
            issue.Update();
        }

        /// <summary>
        /// Helper method that sends an e-mail through System.Web.Mail.SmtpMail class.
        /// Should you'd like to use another method to send an e-mail, this would be the one to modify.
        /// </summary>
        /// <param name="fromEmail">Email sender</param>
        /// <param name="toEmail">Email recipient</param>
        /// <param name="subject">Email subject</param>
        /// <param name="messageText">Email body</param>
        private static void SendMessage(string fromEmail, string toEmail, string subject, string messageText)
        {
            System.Web.Mail.MailMessage mail = new System.Web.Mail.MailMessage();

            mail.From = fromEmail;
            mail.To = toEmail;
            mail.Subject = subject;
            mail.BodyFormat = System.Web.Mail.MailFormat.Html;
            mail.Body = messageText;

            System.Web.Mail.SmtpMail.SmtpServer = ConfigurationManager.AppSettings["CMSSMTPServer"];

            // Set parameters for SMTP server authentification. [OPTIONAL] 
            if ((ConfigurationManager.AppSettings["CMSSMTPServerUser"] != null) && (ConfigurationManager.AppSettings["CMSSMTPServerUser"].Trim() != ""))
            {
                // Set CDOSYS schema URLs        
                mail.Fields["http://schemas.microsoft.com/cdo/configuration/sendusing"] = 2; // Send the message using a network (SMTP) over the TCP/IP network.
                mail.Fields["http://schemas.microsoft.com/cdo/configuration/smtpauthenticate"] = 1; // Use basic clear-text authentification.

                // Settings of user name and password
                mail.Fields["http://schemas.microsoft.com/cdo/configuration/sendusername"] = ConfigurationManager.AppSettings["CMSSMTPServerUser"];
                mail.Fields["http://schemas.microsoft.com/cdo/configuration/sendpassword"] = ConfigurationManager.AppSettings["CMSSMTPServerPassword"];
            }

            System.Web.Mail.SmtpMail.Send(mail);
        }

        /// <summary>
        /// Schedules all newsletter issue e-mails to be sent.
        /// </summary>
        /// <param name="newsletterIssue">The newsletter issue to be scheduled</param>
        /// <returns>Number of scheduled e-mails</returns>
        public int ScheduleIssueEmails(TreeNode newsletterIssue)
        {
            if (newsletterIssue == null)
            {
                return 0;
            }

            // Test release date
            object releaseDate = Convert.ToDateTime(newsletterIssue.GetValue("NewsletterReleaseDate"));
            if ((releaseDate == null) || (Convert.ToDateTime(releaseDate) < DateTime.Now))
            {
                // Issue not scheduled
                if ((newsletterIssue.GetValue("NewsletterTimeReleased") == null) || (newsletterIssue.GetValue("NewsletterSentEmails") == null))
                {
                    // Get the newsletter
                    Kentico.CMS.TreeEngine.TreeNode newsletter = this.TreeProvider.SelectSingleNode(newsletterIssue.GetParentPath(Kentico.CMS.TreeEngine.TreePathTypeEnum.Single), Kentico.CMS.TreeEngine.TreePathTypeEnum.Single);
                    if (newsletter == null)
                    {
                        throw new ArgumentException("Newsletter with given alias path doesn't exist.", newsletterIssue.GetParentPath(Kentico.CMS.TreeEngine.TreePathTypeEnum.Single));
                    }

                    // Get all subscribers
                    DataSet subscribersDs = this.GetSubscribers(newsletterIssue.GetParentPath(Kentico.CMS.TreeEngine.TreePathTypeEnum.Single));

                    int emailsSent = 0;

                    foreach (DataRow row in subscribersDs.Tables[0].Rows)
                    {
                        try
                        {
                            DataClass email = new DataClass("CMS.NewsletterEmail");

                            email.SetValue("SubscriberID", row["SubscriberID"]);
                            email.SetValue("IssueNodeID", newsletterIssue.GetValue("NodeID"));
                            email.SetValue("NewsletterIssueID", newsletterIssue.GetValue("NewsletterIssueID"));
                            email.SetValue("NewsletterReleaseDate", newsletterIssue.GetValue("NewsletterReleaseDate"));
                            email.Insert();

                            emailsSent++;
                        }
                        catch
                        {
                        }
                    }

                    // Update the issue statistics
                    int sentEmails = Convert.ToInt32(newsletterIssue.GetValue("NewsletterSentEmails"));

                    newsletterIssue.SetValue("NewsletterSentEmails", (sentEmails + emailsSent));
                    newsletterIssue.SetValue("NewsletterTimeReleased", DateTime.Now);
                    newsletterIssue.Update();
                    
                    return emailsSent;
                }
            }

            return 0;
        }

        /// <summary>
        /// Sends all scheduled emails.
        /// </summary>
        /// <param name="webApplicationRootUrl">Web site root URL</param>
        public int SendAllScheduledEmails(string webApplicationRootUrl)
        {
            // Sending is disabled
            if ((ConfigurationManager.AppSettings["CMSNewsletterSendEmails"] != null) && (ConfigurationManager.AppSettings["CMSNewsletterSendEmails"].ToLower() == "false"))
            {
                return 0;
            }

            bool lockTaken = false;
            int emailsSent = 0;

            try
            {
                // Locks object to avoid synchronization problems (only one thread should handle this)
                System.Threading.Monitor.Enter(emailsKey);
                lockTaken = true;

                // Get all emails to be send
                DataSet ds = this.TreeProvider.Connection.ExecuteQuery("CMS.NewsletterEmail.SelectEmailsToBeSend", null);

                if ((ds == null) || (ds.Tables.Count == 0))
                {
                    System.Threading.Monitor.Exit(emailsKey);
                    return 0;
                }

                // Send all ready emails
                foreach (DataRow dr in ds.Tables[0].Rows)
                {
                    string newsletterResult = SendNewsletterEmail(dr, webApplicationRootUrl);

                    // Success
                    if (newsletterResult + "" == "")
                    {
                        emailsSent++;
                    }
                }
            }
            catch (Exception)
            {
            }

            // Release the lock
            if (lockTaken)
            {
                System.Threading.Monitor.Exit(emailsKey);
            }

            return emailsSent;
        }

        /// <summary>
        /// Sends the emil to recipient.
        /// </summary>
        /// <param name="emailData">Email data</param>
        /// <param name="webApplicationRootUrl">Web server root URL</param>
        public string SendNewsletterEmail(DataRow emailData, string webApplicationRootUrl)
        {
            // Get the details
            TreeNode issue = this.TreeProvider.SelectSingleNode(Convert.ToInt32(emailData["IssueNodeID"]));

            // Get the newsletter
            Kentico.CMS.TreeEngine.TreeNode newsletter = this.TreeProvider.SelectSingleNode(issue.GetParentPath(Kentico.CMS.TreeEngine.TreePathTypeEnum.Single), Kentico.CMS.TreeEngine.TreePathTypeEnum.Single);
            if (newsletter == null)
            {
                throw new ArgumentException("Newsletter with given alias path doesn't exist.", issue.GetParentPath(Kentico.CMS.TreeEngine.TreePathTypeEnum.Single));
            }

            DataClass subscriber = new DataClass("CMS.Subscriber", (int)emailData["SubscriberID"], this.TreeProvider.Connection);

            string mailFrom = ConfigurationManager.AppSettings["CMSSendNewslettersFrom"];
            string mailTo = Convert.ToString(subscriber.GetValue("SubscriberEmail"));
            string mailSubject = Convert.ToString(issue.GetValue("NewsletterSubject"));
            string mailMessage = Convert.ToString(issue.GetValue("NewsletterBody")) + "<br><br>";

            // Unsubscription URL
            if (!webApplicationRootUrl.EndsWith("/"))
            {
                webApplicationRootUrl += "/";
            }

            string unsubscribeURL = webApplicationRootUrl + "NewsletterUnsubscribe.aspx?";
            unsubscribeURL += "Email=" + Convert.ToString(subscriber.GetValue("SubscriberEmail"));
            unsubscribeURL += "&SubscriberID=" + Convert.ToString(subscriber.GetValue("SubscriberID"));
            unsubscribeURL += "&NewsletterID=" + Convert.ToString(newsletter.GetValue("NewsletterID"));
            unsubscribeURL += "&NewsletterIssueID=" + Convert.ToString(issue.GetValue("NewsletterIssueID"));

            // Unsubscription link
            mailMessage += "<a href=\"" + unsubscribeURL + "\" target=\"_blank\">" + Convert.ToString(newsletter.GetValue("NewsletterUnsubscriptionText")) + "</a>\r\n";

            string result = null;

            // Make relative links absolte
            mailMessage = Functions.MakeLinksAbsolute(mailMessage);

            // Send the email
            try
            {
                SendMessage(mailFrom, mailTo, mailSubject, mailMessage);

                object[,] parameters = new object[1, 3];
                parameters[0, 0] = "@ID";
                parameters[0, 1] = emailData["NewsletterEmailID"];
                this.TreeProvider.Connection.ExecuteQuery("CMS.NewsletterEmail.Delete", parameters);
            }
            catch (Exception ex)
            {
                result = "Failed to send the newsletter to " + Convert.ToString(subscriber.GetValue("SubscriberEmail")) + " (" + ex.Message + ")";
            }

            if (result + "" != "")
            {
                issue.SetValue("NewsletterLastResult", result);
                issue.Update();

                try
                {
                    DataClass email = new DataClass("CMS.NewsletterEmail", emailData["NewsletterEmailID"], this.TreeProvider.Connection);

                    email.SetValue("NewsletterTimeReleased", DateTime.Now);
                    email.SetValue("NewsletterLastResult", result);
                    email.Update();

                    return result;
                }
                catch
                {
                   return null;
                }
            }

            return null;
        }
        #endregion
    }
}
