using Custom.GarraTo.Enums;
using Custom.GarraTo.Log;
using Custom.GarraTo.ProtocolCommands;
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Threading;

namespace Custom.GarraTo
{
    /// <summary>
    /// TCP link to the printer. Each Connect makes a new socket, so the object serves many
    /// open/close rounds.
    /// </summary>
    sealed class ComEthernet
    {
        /// <summary>
        /// Milliseconds to wait for a reply when the command has no entry of its own.
        /// </summary>
        const int MINIMUM_TIMEOUT = 8000;

        TcpClient client;
        NetworkStream stream;

        /// <summary>
        /// Credentials of a link that asks for them
        /// </summary>
        internal sealed class EthernetSettings
        {
            public string Token { get; set; }
            public string User { get; set; }
            public string Secret { get; set; }
        }

        public String Adress { get; set; }

        public Int32 Port { get; set; }

        public Boolean Connected
        {
            get { return client != null && client.Connected; }
        }

        internal Boolean Connect()
        {
            try
            {
                // A link still open is dropped first, as the serial port is closed before it reopens.
                if (client != null)
                {
                    client.Close();
                }
                client = new TcpClient();
                client.Connect(Adress, Port);
                stream = client.GetStream();
                return true;
            }
            catch (Exception e)
            {
                AppLog.LogMessageOnFile(e);
                client = null;
                return false;
            }
        }

        internal Boolean CloseConnection()
        {
            try
            {
                if (client != null)
                {
                    client.Close();
                }
                client = null;
                return true;
            }
            catch (Exception e)
            {
                AppLog.LogMessageOnFile(e);
                return false;
            }
        }

        internal Boolean WriteData(Byte[] msg)
        {
            try
            {
                stream.Write(msg, 0, msg.Length);
                return true;
            }
            catch (Exception e)
            {
                AppLog.LogMessageOnFile(e);
                return false;
            }
        }

        internal Byte[] ReadData(String command, ProtocolTypeEnum prot, Int32 rxTimeout)
        {
            return ReadReply(command, prot, rxTimeout, () => client.Available, () => stream.ReadByte());
        }

        /// <summary>
        /// Reads one reply by the same rules as the serial port: wait for a first byte (ACK 6
        /// marks acceptance), then Custom reads up to ETX, CustomDLL reads the command's reply
        /// length (or up to 5 bytes without ACK), and any other protocol, Tcp_Ip included, keeps
        /// only the first byte.
        /// </summary>
        internal static Byte[] ReadReply(String command, ProtocolTypeEnum prot, Int32 rxTimeout, Func<Int32> bytesToRead, Func<Int32> readByte)
        {
            List<Byte> dataBuffer = new List<Byte>();
            ProtocolCommand protocolCommand = ProtocolCommandList.GetPotocolCommand(command);
            Int32 timeout = protocolCommand != null ? protocolCommand.Timeout * 1000 : MINIMUM_TIMEOUT;
            Boolean responseOnTimeout = protocolCommand != null && protocolCommand.ResponseOnTimeout;
            if (rxTimeout > 0)
            {
                timeout = rxTimeout;
            }

            DateTime start = DateTime.Now;
            while (bytesToRead() == 0 && (DateTime.Now - start).TotalMilliseconds < timeout)
            {
                Thread.Sleep(10);
            }
            if (bytesToRead() <= 0)
            {
                throw new TimeoutException(String.Format(" protocl command {0} got Timeout", command));
            }

            Int32 c = readByte();
            dataBuffer.Add(Convert.ToByte(c));
            Boolean isSuccess = c == (Int32)ReadReceivedDataEnum.ACK;

            start = DateTime.Now;
            if (prot == ProtocolTypeEnum.Custom)
            {
                do
                {
                    while (bytesToRead() == 0 && (DateTime.Now - start).TotalMilliseconds < timeout)
                    {
                        Thread.Sleep(10);
                    }
                    if (bytesToRead() == 0)
                    {
                        throw new Exception("End of text not received");
                    }
                    c = readByte();
                    dataBuffer.Add(Convert.ToByte(c));
                } while (c != (Int32)ReadReceivedDataEnum.ETX);
                return dataBuffer.ToArray();
            }

            if (prot != default(ProtocolTypeEnum))
            {
                return dataBuffer.ToArray();
            }

            if (isSuccess && protocolCommand == null)
            {
                return dataBuffer.ToArray();
            }

            Int32 wanted = isSuccess ? protocolCommand.ResponseLength : 5;
            Int32 receivedCount = 0;
            Int32 idleCount = 0;
            while (receivedCount < wanted && (DateTime.Now - start).TotalMilliseconds < timeout)
            {
                if (bytesToRead() != 0)
                {
                    idleCount = 0;
                    dataBuffer.Add(Convert.ToByte(readByte()));
                    receivedCount++;
                }
                else
                {
                    Thread.Sleep(10);
                    if (responseOnTimeout && ++idleCount > 10)
                    {
                        break;
                    }
                }
            }
            if (isSuccess && dataBuffer.Count < wanted + 1 && !responseOnTimeout)
            {
                throw new Exception("Incomplete response received");
            }
            return dataBuffer.ToArray();
        }
    }
}
