namespace Custom.GarraTo.Enums
{
    /// <summary>
    /// Control bytes that can arrive in a printer reply
    /// </summary>
    public enum ReadReceivedDataEnum : byte
    {
        STX = 0x02,
        ETX = 0x03,
        ENQ = 0x05,
        ACK = 0x06,
        NAK = 0x15
    }
}
