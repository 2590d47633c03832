using System;
using System.IO.Ports;
using System.Net.NetworkInformation;

namespace Connectivity
{
    internal sealed partial class ConnectionEventArgs : EventArgs
    {
        ProbeOptions arguments;
        public ConnectionEventArgs(ProbeOptions arguments)
        {
            this.arguments = arguments;
        }

        /// <summary>
        /// Returns null unless selector XOR key equals 80. The format argument is cast to string,
        /// so a non-string T throws InvalidCastException.
        /// </summary>
        internal static string FormatTimestamp<T>(ref DateTime timestamp, T format, int key, char selector) where T : class
        {
            if (((selector ^ key) - 80) != 0)
            {
                return null;
            }
            return timestamp.ToString((string)(object)format);
        }

        /// <summary>
        /// Returns null instead of the message unless key XOR selector equals 57.
        /// </summary>
        internal static string GetErrorMessage<T>(T exception, int key, char selector) where T : Exception
        {
            if (((key ^ selector) - 57) != 0)
            {
                return null;
            }
            return exception.Message;
        }

        /// <summary>
        /// A byte always fits in a short. If the XOR check fails, 15 comes back rather than the
        /// value.
        /// </summary>
        internal static short ToShortValue(byte value, char selector, int key)
        {
            if (((selector ^ key) - 40) != 0)
            {
                return 15;
            }
            return Convert.ToInt16(value);
        }

        /// <summary>
        /// If the XOR check fails, this reports true whatever the port's state.
        /// </summary>
        internal static bool IsPortOpen<T>(T port, char selector, int key) where T : SerialPort
        {
            if (((selector ^ key) - 80) != 0)
            {
                return true;
            }
            return port.IsOpen;
        }

        /// <summary>
        /// (selector XOR key) picks the setting: 85 sets baud rate, 86 data bits, 87 read timeout,
        /// 88 write timeout. Any other result changes nothing.
        /// </summary>
        internal static void ConfigurePort<T>(T port, int value, char selector, short key) where T : SerialPort
        {
            switch ((selector ^ key) - 85)
            {
                case 0:
                    port.BaudRate = value;
                    break;
                case 1:
                    port.DataBits = value;
                    break;
                case 2:
                    port.ReadTimeout = value;
                    break;
                case 3:
                    port.WriteTimeout = value;
                    break;
            }
        }

        /// <summary>
        /// If the XOR check fails, this reports Success even when the ping failed.
        /// </summary>
        internal static IPStatus GetPingStatus<T>(T reply, int key, char selector) where T : PingReply
        {
            if (((key ^ selector) - 57) != 0)
            {
                return IPStatus.Success;
            }
            return reply.Status;
        }
    }
}
