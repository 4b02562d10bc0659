// Stand-in for CookComputing.XmlRpc (XML-RPC.NET), which can't be had here: the settings every proxy has.
namespace CookComputing.XmlRpc
{
    public interface IXmlRpcProxy
    {
        string Url { get; set; }

        /// <summary>
        /// Request timeout in milliseconds.
        /// </summary>
        int Timeout { get; set; }
    }
}
