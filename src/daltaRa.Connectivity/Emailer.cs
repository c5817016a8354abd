using System;
using System.Configuration;
using System.Net;
using System.Net.Configuration;
using System.Net.Mail;
using System.Diagnostics;

namespace daltaRa.Connectivity
{
    public class Emailer {

        public static bool IsValidEmail(string email) {
            try {
                var addr = new System.Net.Mail.MailAddress(email);
                // MailAddress accepts forms like a display name with angle brackets; requiring the
                // parsed address to equal the input rejects anything but a bare address.
                return addr.Address == email;
            }
            catch {
                // Null, empty or malformed input throws from the constructor and counts as
                // invalid.
                return false;
            }
        }

        /// <summary>
        /// Opens the default email client with a new message addressed to EmailAddress.
        /// </summary>
        /// <param name="EmailAddress">The email address to send the message.</param>
        /// <returns>True if successful.</returns>
        public static bool OpenEmail(string EmailAddress, string Subject = "", string Body="") {
            bool IsSuccess = true;
            
            string url = EmailAddress;
            if(!url.StartsWith("mailto:"))
                url = "mailto:" + url;

            // Subject and body are appended as given, not URL-encoded, so spaces, ampersands or
            // question marks in them reach the mail client unescaped.
            if (Subject != "")
                url = url + "?subject=" + Subject;

            // The body starts the query with "?" only when no subject was added, otherwise it
            // joins with "&".
            if (Body != "")
                url += ((Subject == "") ? "?" : "&") + "body=" + Body;
           
            try
            {
                // A mailto URL is handed to the shell, which opens whichever client is registered
                // for it.
                Process.Start(url);
            }
            catch
            {
                IsSuccess = false;
            }
            return IsSuccess;
        }

        public static bool SendTestEmail(string address="") 
        {
            return SendEmail("daltaRa Test Email", "This is a test email from the daltaRa System.", address);
        }

        /// <summary>
        /// Sends the message through the mail server the program's configuration names
        /// (system.net/mailSettings/smtp: host, port, sender and any account).
        /// </summary>
        /// <param name="address">The recipient; empty sends to the configured sender.</param>
        /// <param name="password">The sender's password, when the server wants one.</param>
        /// <returns>True if the server took the message.</returns>
        public static bool SendEmail(string Subject, string msg, string address = "", string password = "")
        {
            try
            {
                var settings = (SmtpSection)ConfigurationManager.GetSection("system.net/mailSettings/smtp");
                using (var client = new SmtpClient())
                using (var mail = new MailMessage(settings.From, address == "" ? settings.From : address, Subject, msg))
                {
                    if (password != "")
                        client.Credentials = new NetworkCredential(settings.From, password);
                    client.Send(mail);
                }
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
