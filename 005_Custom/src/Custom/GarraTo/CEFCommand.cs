namespace Custom.GarraTo
{
    using System;

    /// <summary>
    /// Commands the library sends on its own. Ping checks a link right after it opens.
    /// </summary>
    public sealed class CEFCommand
    {
        /// <summary>
        /// Status request sent by the checked opens. The printer answers it with ACK.
        /// </summary>
        public static readonly CEFCommand Ping = new CEFCommand(1001);

        private CEFCommand(Int32 id)
        {
            Id = id;
        }

        /// <summary>
        /// Four-digit command code, sent as the command text
        /// </summary>
        public Int32 Id { get; private set; }
    }
}
