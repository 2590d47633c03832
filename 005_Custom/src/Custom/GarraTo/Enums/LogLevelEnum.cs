namespace Custom.GarraTo.Enums

{

    /// <summary>

    /// Represents the minimum level of logging

    /// At None no information is logged;

    /// At Medium essential information is logged;

    /// </summary>

    public enum LogLevelEnum

    {

        /// <summary>

        /// No logs information are displayed

        /// </summary>

        None = 0,



        /// <summary>

        /// Essential logs information are displayed

        /// </summary>

        Medium

    }

}
