// Stand-in for the CookComputing.XmlRpc library (XML-RPC.NET), which no registry here serves.
// Only what the code calls: XmlRpcUrlAttribute, XmlRpcMethodAttribute, IXmlRpcProxy.Url and
// XmlRpcProxyGen.Create<T>(), making real XML-RPC calls over HTTP (string, int, double, bool,
// base64 and array values; a fault reply is thrown as an exception).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Text;
using System.Xml.Linq;

namespace CookComputing.XmlRpc
{
    [AttributeUsage(AttributeTargets.Interface | AttributeTargets.Class)]
    public class XmlRpcUrlAttribute : Attribute
    {
        public XmlRpcUrlAttribute(string uri) { Uri = uri; }
        public string Uri { get; private set; }
    }

    [AttributeUsage(AttributeTargets.Method)]
    public class XmlRpcMethodAttribute : Attribute
    {
        public XmlRpcMethodAttribute(string method) { Method = method; }
        public string Method { get; private set; }
    }

    public interface IXmlRpcProxy
    {
        string Url { get; set; }
    }

    public class XmlRpcFaultException : Exception
    {
        public XmlRpcFaultException(int faultCode, string faultString) : base(faultString) { FaultCode = faultCode; }
        public int FaultCode { get; private set; }
    }

    public static class XmlRpcProxyGen
    {
        /// <summary>Returns a proxy of T that posts each [XmlRpcMethod] call to its Url.</summary>
        public static T Create<T>()
        {
            var url = typeof(T).GetCustomAttributes(typeof(XmlRpcUrlAttribute), true).Cast<XmlRpcUrlAttribute>().FirstOrDefault();
            return (T)new Proxy(typeof(T), url == null ? null : url.Uri).GetTransparentProxy();
        }

        private class Proxy : RealProxy
        {
            private string url;

            public Proxy(Type type, string url) : base(type) { this.url = url; }

            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                var method = (MethodInfo)call.MethodBase;
                try
                {
                    object result = null;
                    if (method.Name == "get_Url") result = url;
                    else if (method.Name == "set_Url") url = (string)call.Args[0];
                    else
                    {
                        var attr = (XmlRpcMethodAttribute)method.GetCustomAttributes(typeof(XmlRpcMethodAttribute), true).FirstOrDefault();
                        result = XmlRpcCall(url, attr == null ? method.Name : attr.Method, call.Args, method.ReturnType);
                    }
                    return new ReturnMessage(result, null, 0, call.LogicalCallContext, call);
                }
                catch (Exception e)
                {
                    return new ReturnMessage(e, call);
                }
            }
        }

        internal static object XmlRpcCall(string url, string methodName, object[] args, Type returnType)
        {
            var request = new XDocument(new XElement("methodCall", new XElement("methodName", methodName),
                new XElement("params", args.Select(a => new XElement("param", ToValue(a))))));
            var web = (HttpWebRequest)WebRequest.Create(url);
            web.Method = "POST";
            web.ContentType = "text/xml";
            var body = Encoding.UTF8.GetBytes(request.ToString(SaveOptions.DisableFormatting));
            using (var s = web.GetRequestStream()) s.Write(body, 0, body.Length);
            XDocument reply;
            using (var response = web.GetResponse())
            using (var s = response.GetResponseStream())
                reply = XDocument.Load(s);
            var fault = reply.Root.Element("fault");
            if (fault != null)
            {
                var f = (Dictionary<string, object>)FromValue(fault.Element("value"));
                throw new XmlRpcFaultException(Convert.ToInt32(f["faultCode"]), Convert.ToString(f["faultString"]));
            }
            var value = FromValue(reply.Root.Element("params").Element("param").Element("value"));
            if (returnType == typeof(void)) return null;
            if (value == null || returnType.IsInstanceOfType(value)) return value;
            // A reply of another type is converted with Convert.ChangeType here, whereas
            // XML-RPC.NET throws an XmlRpcTypeMismatchException.
            return Convert.ChangeType(value, returnType, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Types not tested below, DateTime and structs among them, go out as XML-RPC strings here,
        /// whereas XML-RPC.NET writes them as dateTime.iso8601 and struct values.
        /// </summary>
        internal static XElement ToValue(object o)
        {
            XElement v;
            if (o is int) v = new XElement("int", o);
            else if (o is bool) v = new XElement("boolean", (bool)o ? 1 : 0);
            else if (o is double) v = new XElement("double", ((double)o).ToString("R", CultureInfo.InvariantCulture));
            else if (o is byte[]) v = new XElement("base64", Convert.ToBase64String((byte[])o));
            else if (o is Array) v = new XElement("array", new XElement("data", ((Array)o).Cast<object>().Select(ToValue)));
            else v = new XElement("string", Convert.ToString(o, CultureInfo.InvariantCulture));
            return new XElement("value", v);
        }

        internal static object FromValue(XElement value)
        {
            var v = value.Elements().FirstOrDefault();
            if (v == null) return value.Value;
            switch (v.Name.LocalName)
            {
                case "int":
                case "i4": return int.Parse(v.Value.Trim(), CultureInfo.InvariantCulture);
                case "boolean": return v.Value.Trim() == "1";
                case "double": return double.Parse(v.Value.Trim(), CultureInfo.InvariantCulture);
                case "base64": return Convert.FromBase64String(v.Value.Trim());
                case "array": return v.Element("data").Elements("value").Select(FromValue).ToArray();
                // A struct comes back as a Dictionary<string, object> here, not as an XmlRpcStruct
                // or a mapped struct type as in XML-RPC.NET.
                case "struct": return v.Elements("member").ToDictionary(m => m.Element("name").Value, m => FromValue(m.Element("value")));
                // Any other type, dateTime.iso8601 among them, comes back as its raw text here,
                // whereas XML-RPC.NET parses dateTime.iso8601 into a DateTime.
                default: return v.Value;
            }
        }
    }
}
