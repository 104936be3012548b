/*
 * Pulls a session id out of the referring URL when it uses the cookieless form of ASP.NET URLs,
 * where a letter and parenthesised value are embedded in the path. Null is returned when there is
 * no context, no referrer, or no match.
 */
using System.Text.RegularExpressions;
using System.Web;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.ServiceModel.Channels;
using System.ServiceModel.Activation;

using GalviNor.Core.Exceptions;
using GalviNor.Core.Runtime;
using GalviNor.Core.Text;

using GalviNor.Core.Services.Configuration;


namespace GalviNor.Core.Services
{
    public static class Web
    {
        public static string GetUrlSessionID(HttpContext context)
        {
            string sessionID = null;
            string url = "";

            if (context != null && context.Request.UrlReferrer != null)
            {
                url = context.Request.UrlReferrer.ToString();

                // Matches "(", one non-space character, "(", the value, then "))". For example,
                // "/app/(S(abc123))/page.aspx" yields "abc123". Any single letter is accepted, and
                // only the first match is used.
                Regex regex = new Regex(@"\(\S\(([^\)]+)[\)]{2}");

                if (regex.IsMatch(url))
                    sessionID = regex.Match(url).Groups[1].Value;
                else
                    sessionID = null;

            }            

            return sessionID;
        }
    }
}
