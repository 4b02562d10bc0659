// Stand-in for CookComputing.XmlRpc (XML-RPC.NET), which can't be had here: the attributes on proxy interfaces and reply structs.
using System;

namespace CookComputing.XmlRpc
{
    /// <summary>
    /// Default endpoint of a proxy interface. Not read here: callers always set IXmlRpcProxy.Url.
    /// </summary>
    [AttributeUsage(AttributeTargets.Interface)]
    public class XmlRpcUrlAttribute : Attribute
    {
        public XmlRpcUrlAttribute(string uri) { }
    }

    /// <summary>
    /// Marks an interface method as an XML-RPC call whose wire name is the .NET method name.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class XmlRpcMethodAttribute : Attribute
    {
    }

    public enum MappingAction
    {
        Ignore,
        Error
    }

    /// <summary>
    /// What to do when a reply struct lacks the member for this property; Error when absent.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class XmlRpcMissingMappingAttribute : Attribute
    {
        public XmlRpcMissingMappingAttribute(MappingAction action)
        {
            Action = action;
        }

        public MappingAction Action { get; }
    }
}
