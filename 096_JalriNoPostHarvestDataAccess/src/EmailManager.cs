// The SMTP client factory that DBManagerPostHarvest's mail sending (PlantingPlanLogAndMail) calls: an SmtpClient for the account's
// host and port, signed in with its credentials.
using System.Net;
using System.Net.Mail;

namespace JalriNo.PostHarvest.DataAccess
{
    public static class EmailManager
    {
        public static SmtpClient CreateSMTPClient(NetworkCredential credentials, string host, int port, bool enableSsl)
        {
            return new SmtpClient(host, port) { UseDefaultCredentials = false, Credentials = credentials, EnableSsl = enableSsl, DeliveryMethod = SmtpDeliveryMethod.Network };
        }
    }
}
