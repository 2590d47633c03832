namespace Custom.GarraTo.Enums.Custom.GarraTo.Enums

{

    /// <summary>

    /// Defines comunication type

    /// </summary>

    public enum ComunicationTypeEnum

    {

        /// <summary>

        /// Setting RS232 as comunication type

        /// </summary>

        RS232 = 0,

        /// <summary>

        /// Setting Ethernet as comunication type

        /// </summary>

        Ethernet = 1,

        /// <summary>

        /// Setting USB as comunication type

        /// </summary>

        USB = 2

    }

}
