namespace Custom.GarraTo
{
    sealed partial class ComSerial
    {
        /// <summary>
        /// State table read only by the key-guarded wrappers of Connectivity.CodePageEntry (highest
        /// index read: 242). Its contents are not in the repo and nothing calls those wrappers,
        /// so it stays zeroed.
        /// </summary>
        internal static char[] CharTable = new char[243];
    }
}
