/*
 * Handles a plain HTTP request by reading the whole body as text and splitting it into pairs on
 * '&' and '='. It then passes the ServiceRequest value to the inherited entry point named by
 * WebMethod. Whatever that entry point returns is written back as UTF-8 plain text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Encoding = System.Text.Encoding;
using System.Web;

using GalviNor.Core.Configuration;
using GalviNor.Core.Data;
using GalviNor.Core.Exceptions;
using GalviNor.Core.Services.Configuration;
using GalviNor.Core.Text;
using GalviNor.Core.Runtime;

namespace GalviNor.Core.Services
{
    public class HttpServiceCommandHandler : ServiceCommand, IHttpServiceCommand, IHttpHandler
    {
        public void ProcessRequest(HttpContext context)
        {
            string response = "";

            string messageText = new StreamReader(context.Request.GetBufferlessInputStream()).ReadToEnd();

            // The dictionary indexer throws KeyNotFoundException if the body lacks WebMethod or
            // ServiceRequest.
            Dictionary<string, string> request = messageText.ToDictionary('&', '=');
            string method = request["WebMethod"];
            string serviceRequest = request["ServiceRequest"];

            Encoding encoding = Encoding.UTF8;

            // A WebMethod that matches none of the three names leaves the response empty, and an
            // empty body is still written.
            if (method == "ExecuteCommand")
            {                
                byte[] requestBytes = encoding.GetBytes(serviceRequest);
                byte[] result = ExecuteCommand(requestBytes);
                response = encoding.GetString(result);
            }
            else if (method == "ExecuteCommandStream")
            {                
                Stream requestStream = new MemoryStream(encoding.GetBytes(serviceRequest));
                response = ExecuteCommandStream(requestStream);
            }
            else if (method == "ExecuteCommandText")
            {                
                response = ExecuteCommandText(serviceRequest);                
            }

            context.Response.ContentType = "text/plain; charset=utf-8";
            context.Response.ContentEncoding = Encoding.UTF8;
            context.Response.Write(response);
        }

        /// <summary>
        /// Returning false means an instance is not kept for later requests, so each request gets a
        /// fresh one, and with it the base constructor's configuration load.
        /// </summary>
        public bool IsReusable
        {
            get { return false; }
        }
    }
}
