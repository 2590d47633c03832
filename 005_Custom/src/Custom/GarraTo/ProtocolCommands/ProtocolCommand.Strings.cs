namespace Custom.GarraTo.ProtocolCommands
{
    public partial class ProtocolCommand
    {
        /// <summary>
        /// Hands back the code an encoded literal stands for. The literals stay encoded here:
        /// the result is an inert marker made of the three numbers (never null, at least four
        /// characters, no format braces), which the command table and the lookups accept.
        /// </summary>
        internal static string DecodeString(int a, int b, int c)
        {
            return "~" + a + "." + b + "." + c;
        }

        /// <summary>
        /// Extended frame: STX, message id, separator, command, check, ETX.
        /// </summary>
        internal const string CommandExtended = "{0}{1}{2}{3}{4}{5}";

        internal const string LogCEF_Open = "CEFOpen baudRate={0} dataBits={1} stopBits={2} parity={3} port={4} handshake={5} dtr={6} rts={7}";
        internal const string LogCEF_OpenRes = "CEFOpen result={0}";
        internal const string LogCEF_OpenUnsafe = "CEFOpenUnSafe baudRate={0} dataBits={1} stopBits={2} parity={3} port={4} handshake={5} dtr={6} rts={7}";
        internal const string LogCEF_OpenUnsafeRes = "CEFOpenUnSafe result={0}";
        internal const string LogCEF_OpenEth = "CEFOpenEth address={0} port={1}";
        internal const string LogCEF_OpenEthRes = "CEFOpenEth result={0}";
        internal const string LogCEF_OpenEthUnsafe = "CEFOpenEthUnSafe address={0} port={1}";
        internal const string LogCEF_OpenEthUnsafeRes = "CEFOpenEthUnSafe result={0}";
        internal const string LogCEF_OpenUsb = "CEFOpenUSB label={0}";
        internal const string LogCEF_OpenUsbRes = "CEFOpenUSB result={0}";
        internal const string LogCEF_OpenUsbUnsafe = "CEFOpenUSBUnSafe label={0}";
        internal const string LogCEF_OpenUsbUnsafeRes = "CEFOpenUSBUnSafe result={0}";
        internal const string LogCEF_Close = "CEFClose";
        internal const string LogCEF_CloseRes = "CEFClose result={0}";
        internal const string LogCEF_Write = "CEFWrite command={0}";
        internal const string LogCEF_WriteRes = "CEFWrite result={0}";
        internal const string LogCEF_Read = "CEFRead command={0}";
        internal const string Log_CEF_NullSouthBound = "CEFRead no open port: response={0} result={1}";
        internal const string LogCEF_ReadTimeOutError = "CEFRead timeout";
        internal const string LogCEF_ReadErrorReturn = "CEFRead error: response={0} result={1}";
        internal const string LogCEF_ReadReturn = "CEFRead response={0} result={1}";
        internal const string LogCEF_EncodingSelected = "Encoding selected: {0}";
        internal const string LogCEF_EncodingResult = "Encoding set";
    }
}
