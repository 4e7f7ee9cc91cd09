using System;
using System.Configuration;
using System.Text;

using System.Web;
using System.Web.Mail;
using Microsoft.VisualBasic;

namespace Kentico.CMS.Mailer
{
	/// <summary>
	/// MailTemplateSender contains functions to send e-mail messages as templates. 
	/// </summary>
	public class MailTemplateSender
	{
		/// <summary>
		/// Sends the page.htm template from the folder as an HTML e-mail, attaching all other files in the folder.
		/// </summary>
		/// <param name="folderPath">The folder that contains the page.htm file</param>
		/// <param name="sendFrom">The e-mail address which will be displayed as sender.</param>
		/// <param name="sendTo">The recipient's e-mail address.</param>
		/// <param name="sendBcc">E-mail addresses to which blind carbon copy will be sent.</param>
		/// <param name="sendSubject">The e-mail subject line.</param>
		/// <param name="replacements">The keys and their values which will be replaced in page.htm file.</param>
		public static void SendPage(string folderPath, string sendFrom, string sendTo, string sendBcc, string sendSubject, string[,] replacements)
		{
			// Finds all files in the folder
			string[] attachmentsNames = System.IO.Directory.GetFiles(folderPath);

			// Replaces the folder path with blank string in attachments
			int i = 0;
			for (i = attachmentsNames.GetLowerBound(0); i <= attachmentsNames.GetUpperBound(0) ; i++)
			{
				// GetFiles returns full paths; stripping the folder prefix leaves bare names so
				// the overload below can rejoin them with the folder. A path not starting with
				// exactly folderPath plus the directory separator stays unchanged.
				attachmentsNames[i] = Strings.Replace(attachmentsNames[i], folderPath + System.IO.Path.DirectorySeparatorChar, "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
			}

			// Sends the e-mail message
			SendPage(folderPath, sendFrom, sendTo, sendBcc, sendSubject, replacements, attachmentsNames);
		}

		/// <summary>
		/// Sends the page.htm template from the folder as an HTML e-mail with the given attachments.
		/// </summary>
		/// <param name="folderPath">The folder that contains the page.htm file</param>
		/// <param name="sendFrom">The e-mail address which will be displayed as sender.</param>
		/// <param name="sendTo">The recipient's e-mail address.</param>
		/// <param name="sendBcc">E-mail addresses to which blind carbon copy will be sent.</param>
		/// <param name="sendSubject">The e-mail subject line.</param>
		/// <param name="replacements">The keys and their values which will be replaced in page.htm file.</param>
		/// <param name="attachments">The names of the attachments</param>
		public static void SendPage(string folderPath, string sendFrom, string sendTo, string sendBcc, string sendSubject, string[,] replacements, string[] attachments)
		{
			// Recipients information
			MailMessage m = new MailMessage();

			// Page body (HTML content)
			string htmlBody = null;

			// Opens the file stream
			System.IO.FileStream fs = new System.IO.FileStream(folderPath + "\\page.htm", System.IO.FileMode.Open, System.IO.FileAccess.Read);

			// Read the file
			System.IO.StreamReader sr = new System.IO.StreamReader(fs);

			// Sets the e-mail body
			htmlBody = sr.ReadToEnd().ToString();

			// Close the reader
			sr.Close();

			int f = 0;

			// Addes file attachments
			if (attachments != null)
			{
				for (f = attachments.GetLowerBound(0); f <= attachments.GetUpperBound(0); f++)
				{
					// Skips the template itself, matched case-insensitively, and empty names. A
					// null entry throws here, since ToLower runs before the empty check.
					if ((attachments[f].ToLower() != "page.htm") & (attachments[f] + "" != ""))
					{
						m.Attachments.Add(new MailAttachment(folderPath + "\\" + attachments[f]));
					}
				}
			}

			// Goes through the array that contains the replacements
			if (replacements != null)
			{
				for (f = replacements.GetLowerBound(0); f <= replacements.GetUpperBound(0); f++)
				{
					// Each key is wrapped as {%key%}, and matching is case-sensitive with all
					// occurrences replaced. Pairs apply in array order, so a value containing a
					// later placeholder is itself substituted, e.g. {%a%}→"{%b%}" then {%b%}→"x"
					// gives "x".
					htmlBody = Strings.Replace(htmlBody, "{%" + replacements[f, 0] + "%}", replacements[f, 1], 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
				}
			}

			// Sets the mail message body
			m.BodyFormat = MailFormat.Html;

			// Specifies an e-mail text value
			m.Body = htmlBody;

			// Sets destination and sender address
			m.To = sendTo;
			m.From = sendFrom;

			// Set the message encoding
			if ((ConfigurationManager.AppSettings["CMSEmailEncoding"] != null) && (ConfigurationManager.AppSettings["CMSEmailEncoding"].Trim() + "" != ""))
			{
				// An unknown encoding name throws here, before anything is sent. The Content-type
				// header repeats the configured name so the charset label matches the body bytes.
				m.BodyEncoding = System.Text.Encoding.GetEncoding(ConfigurationManager.AppSettings["CMSEmailEncoding"]);
				m.Headers.Add("Content-type", "text/html; charset=\"" + ConfigurationManager.AppSettings["CMSEmailEncoding"] + "\"");
			}
			else
			{
				// Without a configured encoding the body is UTF-8 and no explicit Content-type
				// header is added.
				m.BodyEncoding = System.Text.Encoding.UTF8;
			}

			// Sets BCC list
			m.Bcc = sendBcc;

			// Sets message Subject
			m.Subject = sendSubject;

			// Sets the SMTP server name
			if (ConfigurationManager.AppSettings["CMSSMTPServer"] + "" == "")
			{
				// An empty or absent CMSSMTPServer setting falls back to a server on this machine.
				// SmtpServer is static, so this setting is shared by every send in the process.
				SmtpMail.SmtpServer = "localhost";
			}
			else
			{
				SmtpMail.SmtpServer = ConfigurationManager.AppSettings["CMSSMTPServer"];
			}

			// Specifies authorization through username and password
			if ((ConfigurationManager.AppSettings["CMSSMTPServerUser"] != null) && (ConfigurationManager.AppSettings["CMSSMTPServerUser"].Trim() != ""))
			{
				// These CDO fields send through a network SMTP server (2) with basic
				// authentication (1). They are set only when a user name is configured; a missing
				// password setting still enables authentication.
				m.Fields["http://schemas.microsoft.com/cdo/configuration/sendusing"] = 2;
				m.Fields["http://schemas.microsoft.com/cdo/configuration/smtpauthenticate"] = 1;
				m.Fields["http://schemas.microsoft.com/cdo/configuration/sendusername"] = ConfigurationManager.AppSettings["CMSSMTPServerUser"];
				m.Fields["http://schemas.microsoft.com/cdo/configuration/sendpassword"] = ConfigurationManager.AppSettings["CMSSMTPServerPassword"];
			}


			// Sends the e-mail
			SmtpMail.Send(m);
		}
	}
}
