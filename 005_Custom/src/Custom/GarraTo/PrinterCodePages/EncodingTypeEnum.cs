namespace Custom.GarraTo.PrinterCodePages

{

    /// <summary>

    /// Represents Encoding Type

    /// </summary>

    public enum EncodingTypeEnum

    {

        /// <summary>

        /// Standard

        /// </summary>

        Standard = 1,



        /// <summary>

        /// EstEurope

        /// </summary>

        EstEurope = 2,



        /// <summary>

        /// Codepage 866: Cyrillic

        /// </summary>

        CP866 = 866,



        /// <summary>

        /// Codepage 1250: ANSI Central Europe

        /// </summary>

        CP1250 = 1250,



        /// <summary>

        /// Codepage 1252: Windows Latin 1 (ANSI)

        /// </summary>

        CP1252 = 1252,



        /// <summary>

        /// Codepage 1253: Windows Greek

        /// </summary>

        CP1253 = 1253,



        /// <summary>

        /// Codepage 9999: DOS Latinalfa

        /// </summary>

        CP9999 = 9999,

        /// <summary>
        /// Interpoint 82 over TCP/IP: Latin 5 (ISO 8859-9)
        /// </summary>
        InterPoint_82_TCPIP__LATIN_5_Multilingual = 82



    }

}
