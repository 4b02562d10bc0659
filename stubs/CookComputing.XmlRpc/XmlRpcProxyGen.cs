// Stand-in for CookComputing.XmlRpc (XML-RPC.NET), which can't be had here: the proxy maker, calling over HTTP POST.
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Security;
using System.Text;
using System.Xml;

namespace CookComputing.XmlRpc
{
    public static class XmlRpcProxyGen
    {
        /// <summary>
        /// Makes an object implementing interface T; its [XmlRpcMethod] methods become XML-RPC calls.
        /// </summary>
        public static T Create<T>()
        {
            // Unlike XML-RPC.NET, which emits a proxy class at run time, this stub hands back a
            // remoting transparent proxy whose calls all land in XmlRpcClientProxy.Invoke.
            return (T)new XmlRpcClientProxy(typeof(T)).GetTransparentProxy();
        }
    }

    /// <summary>
    /// Receives the calls made on a proxy from XmlRpcProxyGen (RealProxy needs no code generation).
    /// </summary>
    class XmlRpcClientProxy : RealProxy
    {
        const string DateFormat = "yyyyMMdd'T'HH':'mm':'ss";
        string _url;
        // The real library's default of 100 seconds.
        int _timeout = 100000;

        public XmlRpcClientProxy(Type type) : base(type) { }

        public override IMessage Invoke(IMessage msg)
        {
            var call = (IMethodCallMessage)msg;
            try
            {
                object result = null;
                switch (call.MethodName)
                {
                    case "get_Url": result = _url; break;
                    case "set_Url": _url = (string)call.Args[0]; break;
                    case "get_Timeout": result = _timeout; break;
                    case "set_Timeout": _timeout = (int)call.Args[0]; break;
                    default: result = Call((MethodInfo)call.MethodBase, call.Args); break;
                }
                return new ReturnMessage(result, null, 0, call.LogicalCallContext, call);
            }
            catch (Exception ex)
            {
                // The caller sees the exception itself (WebException, FormatException, ...).
                return new ReturnMessage(ex, call);
            }
        }

        object Call(MethodInfo method, object[] args)
        {
            if (!Attribute.IsDefined(method, typeof(XmlRpcMethodAttribute)))
                throw new NotSupportedException(method.Name + " is not an XML-RPC method.");
            var body = new StringBuilder("<?xml version=\"1.0\"?><methodCall><methodName>" + method.Name + "</methodName><params>");
            foreach (object arg in args)
                body.Append("<param><value>").Append(Format(arg)).Append("</value></param>");
            byte[] data = Encoding.UTF8.GetBytes(body.Append("</params></methodCall>").ToString());

            var request = (HttpWebRequest)WebRequest.Create(_url);
            request.Method = "POST";
            request.ContentType = "text/xml";
            request.Timeout = _timeout;
            request.ContentLength = data.Length;
            using (Stream stream = request.GetRequestStream())
                stream.Write(data, 0, data.Length);
            var reply = new XmlDocument();
            using (WebResponse response = request.GetResponse())
            using (Stream stream = response.GetResponseStream())
                reply.Load(stream);

            XmlNode fault = reply.SelectSingleNode("/methodResponse/fault/value/struct");
            // A fault raises InvalidOperationException with the code and string folded into its
            // message, where XML-RPC.NET throws XmlRpcFaultException exposing FaultCode and
            // FaultString.
            if (fault != null)
                throw new InvalidOperationException("XML-RPC fault " + fault.SelectSingleNode("member[name='faultCode']/value")?.InnerText.Trim()
                    + ": " + fault.SelectSingleNode("member[name='faultString']/value")?.InnerText);
            XmlNode value = reply.SelectSingleNode("/methodResponse/params/param/value");
            if (value == null)
                throw new FormatException("The XML-RPC reply holds neither a value nor a fault.");
            return Parse(value, method.ReturnType);
        }

        static string Format(object arg)
        {
            if (arg is string s) return "<string>" + SecurityElement.Escape(s) + "</string>";
            if (arg is int i) return "<i4>" + i.ToString(CultureInfo.InvariantCulture) + "</i4>";
            if (arg is bool b) return "<boolean>" + (b ? "1" : "0") + "</boolean>";
            if (arg is DateTime d) return "<dateTime.iso8601>" + d.ToString(DateFormat, CultureInfo.InvariantCulture) + "</dateTime.iso8601>";
            // Null is refused as in the real library.
            throw new NotSupportedException("Cannot send an XML-RPC parameter of type " + (arg?.GetType().Name ?? "null") + ".");
        }

        /// <summary>
        /// Reads a reply value as the given type; the XML-RPC type tag must fit it, and a value
        /// without a tag is a string.
        /// </summary>
        static object Parse(XmlNode value, Type type)
        {
            XmlNode typed = value.SelectSingleNode("*");
            string tag = typed?.Name ?? "string";
            string text = (typed ?? value).InnerText;
            if (type == typeof(string) && tag == "string") return text;
            if (type == typeof(int) && (tag == "i4" || tag == "int")) return int.Parse(text, CultureInfo.InvariantCulture);
            if (type == typeof(bool) && tag == "boolean") return text.Trim() == "1";
            if (type == typeof(DateTime) && tag == "dateTime.iso8601") return DateTime.ParseExact(text.Trim(), DateFormat, CultureInfo.InvariantCulture);
            if (type.IsArray && tag == "array")
            {
                XmlNodeList items = typed.SelectNodes("data/value");
                Array array = Array.CreateInstance(type.GetElementType(), items.Count);
                for (int i = 0; i < items.Count; i++)
                    array.SetValue(Parse(items[i], type.GetElementType()), i);
                return array;
            }
            // Only value types map from a struct, and only through their properties, while
            // XML-RPC.NET also fills classes and public fields.
            if (type.IsValueType && Type.GetTypeCode(type) == TypeCode.Object && tag == "struct")
            {
                // Set on the boxed instance, so a struct's property setters change the copy returned.
                object result = Activator.CreateInstance(type);
                foreach (PropertyInfo property in type.GetProperties())
                {
                    XmlNode member = typed.SelectSingleNode("member[name='" + property.Name + "']/value");
                    if (member != null)
                        property.SetValue(result, Parse(member, property.PropertyType));
                    else if (((XmlRpcMissingMappingAttribute)Attribute.GetCustomAttribute(property, typeof(XmlRpcMissingMappingAttribute)))?.Action != MappingAction.Ignore)
                        throw new FormatException("Struct value with missing non-optional member " + property.Name + ".");
                }
                return result;
            }
            // Any other pairing, including the double and base64 values the library reads, ends
            // here in FormatException, where XML-RPC.NET throws XmlRpcTypeMismatchException for a
            // real mismatch.
            throw new FormatException("Cannot read XML-RPC " + tag + " as " + type.Name + ".");
        }
    }
}
