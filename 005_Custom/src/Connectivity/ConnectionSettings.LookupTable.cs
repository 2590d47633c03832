namespace Connectivity
{
    internal sealed partial class ConnectionSettings
    {
        /// <summary>
        /// State table read only by the key-guarded wrappers of CodePageEntry (highest index read: 506).
        /// Its contents are not in the repo and nothing calls those wrappers, so it stays zeroed.
        /// </summary>
        internal static byte[] lookupTable = new byte[507];
    }
}
