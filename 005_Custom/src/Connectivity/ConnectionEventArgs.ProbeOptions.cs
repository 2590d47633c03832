namespace Connectivity
{
    internal sealed partial class ConnectionEventArgs
    {
        /// <summary>
        /// Options of the link probe that raised the event. Closing a port passes the default
        /// value.
        /// </summary>
        internal struct ProbeOptions
        {
        }
    }
}
