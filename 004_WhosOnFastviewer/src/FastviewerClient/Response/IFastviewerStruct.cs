/*
 * Gives every response struct the same status pair, so one extension method can convert the raw
 * code into the StatusCode enum.
 */
namespace WhosOnFastviewer.FastviewerClient.Response
{
    public interface IFastviewerStruct
    {
        int StatusCode { get; set; }
        string StatusMsg { get; set; }
    }

    public static class IFastviewerStructExtension
    {
        public static StatusCode GetStatusCode(this IFastviewerStruct fastviewerStruct)
        {
            // The cast is unchecked: 999 gives InternalError, but a code with no member still
            // casts to an unnamed value.
            return (StatusCode)fastviewerStruct.StatusCode;
        }
    }
}
