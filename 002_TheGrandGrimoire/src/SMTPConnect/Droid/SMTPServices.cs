using ErrorReport.Droid;
using System;
using System.Net;
using System.Net.Mail;
using TheGrandGrimoire.SMTPConnect;

[assembly: Xamarin.Forms.Dependency(typeof(SMTPConnect.Droid.SMTPServices))]
namespace SMTPConnect.Droid
{
    /// <summary>
    /// Sends plain-text e-mail; each call builds its own message and client.
    /// </summary>
    public class SMTPServices : clsISmtp
    {
        private ErrorReport.Droid.ErrorReportService mersError = new ErrorReportService();

        /// <summary>
        /// This will send a text message only email via SMTP through SMTP.
        /// </summary>
        /// <param name="sTo"></param>
        /// <param name="sFrom"></param>
        /// <param name="sSubject"></param>
        /// <param name="sBody"></param>
        [Obsolete]
        public void SendMail(string sTo, string sFrom, string sSubject, string sBody)
        {
            string sError = string.Empty;

            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            /// 
            /// This sends a text messasge only email via 
            /// smtp with error handling.
            /// 
            /// * * * * * * * * * * * * * * * * * * * * * * * * * 
            
            try
            {
                /// * * * * * * * * * * * * * * * * * * * * * * * *
                /// 
                /// Prepare to send the email.
                /// 
                /// * * * * * * * * * * * * * * * * * * * * * * * *
                using MailMessage mailMessage = new MailMessage();
                // Send below is synchronous and blocks the calling thread until the server answers
                // or fails.
                using SmtpClient smtpClient = new SmtpClient("smtpout.secureserver.net");
                // MailAddress throws FormatException on a malformed address; that lands in the
                // catch below, is reported and is passed on to the caller.
                mailMessage.From = new MailAddress(sFrom);
                // To.Add also accepts several addresses separated by commas.
                mailMessage.To.Add(sTo);
                mailMessage.Subject = sSubject;
                mailMessage.Body = sBody;
                smtpClient.Port = 25;
                // The mail account is a setting of the device, not part of the app.
                smtpClient.Credentials = new NetworkCredential(Environment.GetEnvironmentVariable("SMTP_USERNAME"), Environment.GetEnvironmentVariable("SMTP_PASSWORD"));
                // With EnableSsl on port 25, SmtpClient upgrades the connection with STARTTLS
                // rather than opening TLS directly.
                smtpClient.EnableSsl = true;

                /// * * * * * * * * * * * * * * * * * * * * * * * * * 
                /// 
                /// Send the email.
                /// 
                /// * * * * * * * * * * * * * * * * * * * * * * * * * 

                smtpClient.Send(mailMessage);
            }
            catch (Exception ex)
            {
                sError = "Error: " + ex.HResult.ToString() + "\n";
                sError += "Description: " + ex.Message + "\n";
                sError += "Source: " + ex.Source + "\n";
                sError += "Module: SMTPServices.cs\n";
                sError += "Routine: SendMail";
                mersError.UploadError(sError);
                throw;
            }
        }
    }
}
