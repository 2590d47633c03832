namespace Custom.GarraTo.Enums

{

    /// <summary>

    /// Defines protocol type

    /// </summary>

    public enum ProtocolTypeEnum

    {

        /// <summary>

        /// Setting the DLL protocol as protocol type

        /// </summary>

        CustomDLL = 0,

        /// <summary>

        /// Setting the native protocol as protocol type

        /// </summary>

        Custom = 1,

        /// <summary>
        /// Setting the printer's TCP/IP link as protocol type: each reply is its first byte
        /// </summary>
        Tcp_Ip = 2



    }

}
