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

        Custom = 1



    }

}
