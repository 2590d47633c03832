/*
 * Drives a printer over one of three channels (serial, Ethernet or USB) and refuses to open one
 * channel while another reports itself open. The safe open methods first open the channel through
 * their unsafe variants, then send a ping command and read its reply, and close the channel again
 * if any step fails. CEFWrite frames a command with STX, a two-digit message id from a shared
 * counter, a separator, a checksum and ETX, and encodes the frame through the code page chosen at
 * the last open. CEFRead takes the reply bytes from whichever channel is open and turns the
 * control bytes into configurable characters. Every public operation returns an integer code where
 * 0 means success.
 */
namespace Custom.GarraTo
{
    #region using

    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.IO.Ports;
    using System.Text;
    using System.Net.Sockets;
    using Custom.GarraTo.Log;
    using System.Reflection;
    using Connectivity;

    #endregion using

    public class GarraTo
    {
        #region ComPorts

        /// <summary>
        /// Inicializa as portas de comunicação
        /// </summary>
        private void CEFInitComPorts()
        {
            // Only missing objects are created, so the repeated calls from the constructor and
            // from every open method keep the existing channel objects and whatever state they
            // hold.
            if (comSerial == null)
                comSerial = new ComSerial();

            if (comEthernet == null)
                comEthernet = new ComEthernet();

            // comUsb is set by its field initializer, and those run before the constructor body,
            // so only its UsbDevice can be missing here.
            if (comUsb.UsbDevice == null)
                comUsb.UsbDevice = new ComUSB();
        }
        #endregion ComPorts

        #region Constructor

        /// <summary>
        /// Construtor da classe, inicializa variáveis locais
        /// </summary>
        public GarraTo()
        {
            // Creating the channel objects here lets the SerialPortIsOpened, EthernetPortIsOpened
            // and USBPortIsOpened getters read them without a null check.
            CEFInitComPorts();

            // A zero character tells CEFRead to drop that control byte. With all four set to zero
            // by default, replies carry no framing characters until a caller assigns them.
            CharACK = (Char)0x00;
            CharNACK = (Char)0x00;
            CharSTX = (Char)0x00;
            CharETX = (Char)0x00;
            // The encoder only picks up this value inside EncodingInitialize, which runs at each
            // open. A change made after opening therefore takes effect only on the next open.
            EncodingType = Custom.GarraTo.PrinterCodePages.EncodingTypeEnum.Standard;
        }

        #endregion

        #region CEFControl

        /// <summary>
        /// Stays null until CEFInitComPorts runs. The constructor calls it first, so the getters
        /// below can use it.
        /// </summary>
        ComSerial comSerial;

        /// <summary>
        /// Indicate if the print serial port is opened
        /// </summary>
        public Boolean SerialPortIsOpened { get { return comSerial.IsOpened; } }
        /// <summary>
        /// Indicate if the print ethernet port is opened
        /// </summary>
        public Boolean EthernetPortIsOpened { get { return comEthernet.Connected; } }
        /// <summary>
        /// Indicate if the print USB port is opened
        /// </summary>
        public Boolean USBPortIsOpened { get { return comUsb.UsbDevice.IsOpened; } }

        /// <summary>
        /// Get/Set the character placed in the response for a received ACK
        /// </summary>
        public Char CharACK
        {
            // ACK and NACK are stored on the USB device holder, while STX and ETX are plain
            // auto-properties. CEFRead reads all four only through these properties, so it works
            // the same whatever the channel.
            get { return comUsb.AckChar; }
            set { comUsb.AckChar = value; }
        }

        /// <summary>
        /// Get/Set the character placed in the response for a received NACK
        /// </summary>
        public Char CharNACK
        {
            get { return comUsb.NackChar; }
            set { comUsb.NackChar = value; }
        }

        /// <summary>
        /// Get/Set the character placed in the response for a received STX
        /// </summary>
        public Char CharSTX { get; set; }

        /// <summary>
        /// Get/Set the character placed in the response for a received ETX
        /// </summary>
        public Char CharETX { get; set; }

        //Message Counter
        int _messageId;
        /// <summary>
        /// Puts the shared counter back to zero. NextMessageId calls it when the counter reaches
        /// 99.
        /// </summary>
        private void CEFMessageIdReset()
        {
            _messageId = 0;
        }

        /// <summary>
        /// Hands out ids from a counter shared by all channels. Tracing from 0: calls return 0, 1,
        /// 2 up to 97. With the counter at 98 it steps to 99, returns 99 and resets to 0, so the
        /// next call returns 0. The ids stay within two digits, which keeps the padded id in the
        /// frame at exactly two characters.
        /// </summary>
        internal Int32 NextMessageId()
        {
            Int32 i;
            
            // Guard for a counter already at or above 99. It resets to zero and returns 0 without
            // advancing.
            if (_messageId >= 99)
            {
                _messageId = 0;
                return _messageId;
            }

            i = _messageId;
            _messageId++;

            if (_messageId == 99)
            {
                i = _messageId;
                CEFMessageIdReset();
            }
            return i;
        }

        /// <summary>
        /// Get/Set the current protocol selected for the commands
        /// Use only Standart or Extended protocol
        /// </summary>
        public Enums.ProtocolTypeEnum CurrentProtocol { get; set; }

        /// <summary>
        /// Get/Set to printer Encoding
        /// </summary>
        public Custom.GarraTo.PrinterCodePages.EncodingTypeEnum EncodingType { get; set; }

        /// <summary>
        /// Builds the extended frame. The checksum adds the code of the separator character (0x30),
        /// the code of each padded id character and the value CodePageEncoder.EncodeChar gives for
        /// each command character, then keeps the sum modulo 100. Example: id 7 becomes "07" (48 +
        /// 48), the separator adds 55 more, and a command whose encoded values sum to 1000 gives
        /// 1151. 1151 % 100 = 51, written as "51".
        /// </summary>
        private byte[] CEFCreateCommandExtended(string messageId, string command)
        {
            Int32 crc = 0;
            const Char ETX = (Char)0x03;
            const Char STX = (Char)0x02;
            const Char SEPARATOR = (Char)0x30;

            // A one-digit id such as "7" becomes "07", so both the checksum and the frame always
            // see two characters.
            messageId = messageId.PadLeft(2, '0');

            crc += SEPARATOR;

            foreach (Char id in messageId)
                crc += id;

            foreach (Char c in command)
                crc += CodePageEncoder.EncodeChar(c);

            // Keeps the checksum at two decimal digits. The PadLeft below turns a result such as 5
            // into "05".
            crc = crc % 100;

            // Arguments go to the CommandExtended format in the order STX, id, separator, command,
            // checksum, ETX. The whole formatted frame, control characters included, is encoded
            // through the currently selected code page.
            return CodePageEncoder.EncodeString(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.CommandExtended, STX, messageId, SEPARATOR, command, crc.ToString().PadLeft(2, '0'), ETX));
        }

        /// <summary>
        /// Get/Set the log level
        /// </summary>
        public Custom.GarraTo.Enums.LogLevelEnum LogLevel
        {
            // Reads and writes the level stored on AppLog rather than on this instance, so setting
            // it affects all logging that goes through AppLog.
            get { return AppLog.LogLevel; }
            set { AppLog.LogLevel = value; }
        }


        #endregion

        #region CEFEthernetControl

        #region Properties
        ComEthernet comEthernet;
        #endregion Properties

        #region Methods

        /// <summary>
        /// This method returns the dll version
        /// </summary>
        /// <returns>Returns the assembly version</returns>
        public String CEFGetVersion()
        {
            // Reads the file version resource of the assembly file that holds this code, not the
            // version of the calling application.
            return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
        }
        /// <summary>
        /// This method opens the serial port and checks the communication
        /// </summary>
        /// <param name="baudRate">BaudRate of the communication</param>
        /// <param name="dataBits">Number of bits of data</param>
        /// <param name="stopBits">Number of stopbits</param>
        /// <param name="parity">Parity type</param>
        /// <param name="portName">Device port used</param>
        /// <param name="handshake">Handshake type</param>
        /// <param name="dtr">Data terminal ready</param>
        /// <param name="rts">Request to send</param>
        /// <returns>Returns a execution code</returns>
        public int CEFOpen(Int32 baudRate, Int32 dataBits, StopBits stopBits, Parity parity, String portName, Handshake handshake, Boolean dtr, Boolean rts)
        {
            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_Open, baudRate, dataBits, stopBits, parity, portName, handshake, dtr, rts));

            // The ping command id, as text, is the probe. Its reply text is discarded and only the
            // returned code matters.
            String commandCode = CEFCommand.Ping.Id.ToString();
            String commandResponse = string.Empty;

            // The unsafe open also selects the code page, so the ping below is already encoded
            // with the chosen EncodingType.
            Int32 chkPortRes = CEFOpenUnSafe(baudRate, dataBits, stopBits, parity, portName, handshake, dtr, rts);

            if (chkPortRes == 0)
            {
                // The write is attempted only on a successful open, and the read only on a
                // successful write. The first non-zero code is the one returned.
                chkPortRes = CEFWrite(commandCode);

                if (chkPortRes == 0)
                {
                    chkPortRes = CEFRead(commandCode, out commandResponse);
                }
            }

            // Closes only when the serial port is actually open. A failure caused by another
            // channel being open therefore leaves that other channel untouched. Because CEFClose
            // checks serial first, it closes the port just opened.
            if (chkPortRes != 0 && SerialPortIsOpened)
                CEFClose();

            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_OpenRes, chkPortRes));

            return chkPortRes;
        }

        /// <summary>
        /// This method start unsafe port process
        /// </summary>
        /// <param name="baudRate">BaudRate of the communication</param>
        /// <param name="dataBits">Number of bits of data</param>
        /// <param name="stopBits">Number of stopbits</param>
        /// <param name="parity">Parity type</param>
        /// <param name="portName">Device port used</param>
        /// <param name="handshake">Handshake type</param>
        /// <param name="dtr">Data terminal ready</param>
        /// <param name="rts">Request to send</param>
        /// <returns>Returns a execution code</returns>
        public int CEFOpenUnSafe(Int32 baudRate, Int32 dataBits, StopBits stopBits, Parity parity, String portName, Handshake handshake, Boolean dtr, Boolean rts)
        {
            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_OpenUnsafe, baudRate, dataBits, stopBits, parity, portName, handshake, dtr, rts));

            Int32 result;

            // Selects the code page before anything is written, so every frame on this connection
            // uses the current EncodingType.
            EncodingInitialize();

            result = (Int32)Enums.ErrorListEnum.OPERATION_NOT_OK;
            CEFInitComPorts();

            // Ethernet is checked before USB. When OpenPort returns false, the result stays
            // OPERATION_NOT_OK.
            if (!EthernetPortIsOpened)
            {
                if (USBPortIsOpened)
                {
                    result = (Int32)Enums.ErrorListEnum.USB_PORT_ALREADY_OPENED;
                }
                else if (comSerial.OpenPort(baudRate, dataBits, stopBits, parity, portName, handshake, dtr, rts))
                {
                    result = 0;
                }
            }
            else
            {
                result = (Int32)Enums.ErrorListEnum.ETH_PORT_ALREADY_OPENED;
            }

            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_OpenUnsafeRes, result));

            return result;
        }

        /// <summary>
        /// Open a ethernet connection channel
        /// </summary>
        /// <param name="ipAdress">Ip Adress</param>
        /// <param name="port">Port number</param>
        /// <returns>Returns a execution code</returns>
        public int CEFOpenEth(String ipAdress, Int32 port)
        {
            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_OpenEth, ipAdress, port));

            String commandCode = CEFCommand.Ping.Id.ToString();
            String commandResponse = string.Empty;

            // Same probe sequence as CEFOpen: open, ping write, then read. A failure anywhere
            // after the connection came up closes it again.
            Int32 chkPortRes = CEFOpenEthUnSafe(ipAdress, port);

            if (chkPortRes == 0)
            {
                chkPortRes = CEFWrite(commandCode);

                if (chkPortRes == 0)
                {
                    chkPortRes = CEFRead(commandCode, out commandResponse);
                }
            }

            // The close is gated on the Ethernet state. CEFClose tries serial first, but the
            // unsafe open refuses while serial is open, so here it reaches the Ethernet branch.
            if (chkPortRes != 0 && EthernetPortIsOpened)
                CEFClose();

            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_OpenEthRes, chkPortRes));

            return chkPortRes;
        }

        /// <summary>
        /// Unsafe method (don't verify the comunication) to start a ethernet connection channel
        /// </summary>
        /// <param name="ipAdress">Ip Adress</param>
        /// <param name="port">Port number</param>
        /// <returns>Returns a execution code</returns>
        public int CEFOpenEthUnSafe(String ipAdress, Int32 port)
        {
            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_OpenEthUnsafe, ipAdress, port));
            Int32 result;

            EncodingInitialize();

            result = (Int32)Enums.ErrorListEnum.OPERATION_NOT_OK;
            CEFInitComPorts();

            // The address and port are stored on the Ethernet object before the checks below. They
            // are kept even when the open is then refused.
            comEthernet.Adress = ipAdress;
            comEthernet.Port = port;

            // Serial is checked first, then USB. Connect is attempted only when neither is open,
            // and a false return leaves OPERATION_NOT_OK.
            if (!SerialPortIsOpened)
            {
                if (!USBPortIsOpened)
                {
                    if (comEthernet.Connect())
                    {
                        result = 0;
                    }
                }
                else
                {
                    result = (Int32)Enums.ErrorListEnum.USB_PORT_ALREADY_OPENED;
                }
            }
            else
            {
                result = (Int32)Enums.ErrorListEnum.SERIAL_PORT_ALREADY_OPENED;
            }

            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_OpenEthUnsafeRes, result));

            return result;
        }

        #endregion Methods

        #endregion CEFEthernetControl

        #region CEFUSBControl

        #region Properties
        /// <summary>
        /// Holds the USB device together with the ACK and NACK characters used by CEFRead. Only its
        /// UsbDevice is created later, by CEFInitComPorts.
        /// </summary>
        global::Connectivity.CodePageEntry.DeviceHolder comUsb = new global::Connectivity.CodePageEntry.DeviceHolder();

        /// <summary>
        /// Get the label list of USB printers
        /// </summary>
        public List<string> USBPrinterList
        {
            get
            {
                // A fresh list is built on every read of the property, and an empty list comes
                // back when there is no device object or no printer list.
                List<string> usbList = new List<string>();

                if (comUsb.UsbDevice != null)
                {
                    // CountDevice is called before printerList is read, so the list reflects the
                    // devices present at the time of the read.
                    comUsb.UsbDevice.CountDevice();

                    if (comUsb.UsbDevice.printerList != null)
                    {
                        for (Int32 i = 0; i < comUsb.UsbDevice.printerList.Count; i++)
                        {
                            // Each entry contributes the string returned by its Address method.
                            usbList.Add(comUsb.UsbDevice.printerList[i].Address());
                        }
                    }
                }
                return usbList;
            }
        }

        #endregion Properties

        #region Methods

        /// <summary>
        /// Open a USB connection channel
        /// </summary>
        /// <param name="deviceLabel">Printer label</param>
        /// <returns>Returns a execution code</returns>
        public int CEFOpenUSB(String deviceLabel)
        {
            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_OpenUsb, deviceLabel));

            String commandCode = CEFCommand.Ping.Id.ToString();
            String commandResponse = string.Empty;

            // Same probe sequence as the other safe opens, using the USB unsafe open.
            Int32 chkPortRes = CEFOpenUSBUnSafe(deviceLabel);

            if (chkPortRes == 0)
            {
                chkPortRes = CEFWrite(commandCode);

                if (chkPortRes == 0)
                {
                    chkPortRes = CEFRead(commandCode, out commandResponse);
                }
            }

            if (chkPortRes != 0 && USBPortIsOpened)
                CEFClose();

            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_OpenUsbRes, chkPortRes));

            return chkPortRes;
        }

        /// <summary>
        /// Unsafe method (don't verify the comunication) to start a USB connection channel
        /// </summary>
        /// <param name="deviceLabel">Printer label</param>
        /// <returns>Returns a execution code</returns>
        public int CEFOpenUSBUnSafe(String deviceLabel)
        {
            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_OpenUsbUnsafe, deviceLabel));
            Int32 result;

            EncodingInitialize();

            result = (Int32)Enums.ErrorListEnum.OPERATION_NOT_OK;
            CEFInitComPorts();

            // Serial is checked before Ethernet. OpenDevice must return 0 for success; any other
            // value leaves OPERATION_NOT_OK.
            if (SerialPortIsOpened)
            {
                result = (Int32)Enums.ErrorListEnum.SERIAL_PORT_ALREADY_OPENED;
            }
            else if (EthernetPortIsOpened)
            {
                result = (Int32)Enums.ErrorListEnum.ETH_PORT_ALREADY_OPENED;
            }
            else if (comUsb.UsbDevice.OpenDevice(deviceLabel) == 0)
            {
                result = 0;
            }

            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_OpenUsbUnsafeRes, result));

            return result;
        }

        #endregion Methods

        #endregion CEFUSBControl

        #region CEFWrite

        /// <summary>
        /// Execute the close port process
        /// </summary>
        /// <returns>Returns a execution code</returns>
        public int CEFClose()
        {
            AppLog.LogMessageOnFile(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_Close);

            // Stays OPERATION_NOT_OK when no channel is open or when the chosen close call fails.
            Int32 result = (Int32)Enums.ErrorListEnum.OPERATION_NOT_OK;

            // Only the first open channel in the order serial, Ethernet, USB is closed. A failed
            // serial close does not go on to try the others.
            if (SerialPortIsOpened)
            {
                if (comSerial.ClosePort())
                {
                    result = 0;
                }
            }
            else if (EthernetPortIsOpened && comEthernet.CloseConnection())
            {
                result = 0;
            }
            else if (USBPortIsOpened && comUsb.UsbDevice.CloseConnection())
            {
                result = 0;
            }

            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_CloseRes, result));

            return result;
        }

        /// <summary>
        /// Write a command to printer
        /// </summary>
        /// <param name="command">Desired command</param>
        /// <returns>Returns a execution code</returns>
        public int CEFWrite(String command)
        {
            AppLog.LogMessageOnFile(String.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_Write, command));

            Int32 writeResult = (Int32)Enums.ErrorListEnum.OPERATION_NOT_OK;
            Boolean result = false;
            // The id is taken before the port check, so the counter advances even when no port is
            // open and nothing is sent.
            Int32 messageId = NextMessageId();
            // The decimal id text is padded and checksummed inside CEFCreateCommandExtended, and
            // the resulting bytes are sent unchanged by the chosen channel.
            Byte[] sendData = CEFCreateCommandExtended(messageId.ToString(), command);

            // The channel is chosen in the same serial, Ethernet, USB order as CEFClose and
            // CEFRead.
            if (SerialPortIsOpened)
            {
                result = comSerial.WriteData(sendData);
            }
            else if (EthernetPortIsOpened)
            {
                result = comEthernet.WriteData(sendData);
            }
            else if (USBPortIsOpened)
            {
                result = comUsb.UsbDevice.WriteData(sendData);
            }
            else
            {
                writeResult = (Int32)Enums.ErrorListEnum.PORT_NOT_OPENED;
            }

            // result stays false when no port is open, so PORT_NOT_OPENED survives. A channel that
            // returns false gives OPERATION_NOT_OK.
            if (result)
            {
                writeResult = 0;
            }

            AppLog.LogMessageOnFile(String.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_WriteRes, writeResult));

            return writeResult;
        }

        #endregion CEFWrite

        #region CEFRead

        /// <summary>
        /// Read the port printer
        /// </summary>
        /// <param name="command">The string command</param>
        /// <param name="commandResponse">The southed string</param>
        /// <returns>Returns a execution code</returns>
        public int CEFRead(String command, out String commandResponse)
        {
            // Passes -1 as rxTimeout; how that value is handled is up to the channel ReadData
            // methods.
            return CEFRead(command, out commandResponse, -1);
        }

        /// <summary>
        /// Read the port printer 
        /// </summary>
        /// <param name="command">The string command</param>
        /// <param name="commandResponse">The southed string</param>
        /// <param name="rxTimeout">Receive timeout</param>
        /// <returns>Returns a execution code</returns>
        public int CEFRead(String command, out String commandResponse, Int32 rxTimeout)
        {
            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_Read, command));

            // commandResponse is set to empty before anything else, so every early return hands
            // back an empty string rather than leaving the out value unset.
            StringBuilder fullResponseString = new StringBuilder();
            commandResponse = string.Empty;
            byte[] readData = null;
            int readResult = (Int32)Enums.ErrorListEnum.OPERATION_NOT_OK;

            try
            {
                if (SerialPortIsOpened)
                {
                    // The command text and CurrentProtocol are passed through to the channel's
                    // ReadData along with the timeout.
                    readData = comSerial.ReadData(command, this.CurrentProtocol, rxTimeout);
                }
                else if (EthernetPortIsOpened)
                {
                    readData = comEthernet.ReadData(command, this.CurrentProtocol, rxTimeout);
                }
                else if (USBPortIsOpened)
                {
                    readData = comUsb.UsbDevice.ReadData(command, this.CurrentProtocol, rxTimeout);
                }
                else
                {
                    // No channel is open. The read returns PORT_NOT_OPENED at once, without
                    // touching any device.
                    readData = null;
                    commandResponse = string.Empty;
                    readResult = (Int32)Enums.ErrorListEnum.PORT_NOT_OPENED;
                    // Log file
                    AppLog.LogMessageOnFile(String.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.Log_CEF_NullSouthBound, commandResponse, readResult));

                    return readResult;
                }
            }
            catch (TimeoutException toutEx)
            {
                // A TimeoutException from the channel becomes the TIMEOUT code with an empty
                // response instead of propagating.
                readData = null;
                commandResponse = string.Empty;
                readResult = (Int32)Enums.ErrorListEnum.TIMEOUT;

                AppLog.LogMessageOnFile(toutEx);

                AppLog.LogMessageOnFile(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_ReadTimeOutError);

                return readResult;
            }
            catch (Exception cefReadEx)
            {
                // Any other exception from the channel is logged and reported as OPERATION_NOT_OK
                // with an empty response.
                readData = null;
                commandResponse = string.Empty;
                readResult = (Int32)Enums.ErrorListEnum.OPERATION_NOT_OK;

                AppLog.LogMessageOnFile(cefReadEx);

                AppLog.LogMessageOnFile(String.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_ReadErrorReturn, commandResponse, readResult));

                return readResult;
            }

            // Null or empty data skips the loop, and the method still returns 0 with an empty
            // response.
            if (readData != null && readData.Length != 0)
            {
                for (Int32 i = 0; i < readData.Length; i++)
                {
                    // STX, ETX, ACK and NAK bytes are replaced by their configured characters, or
                    // dropped when that character is zero. ENQ is always dropped. Every other byte
                    // is kept as data.
                    switch (readData[i])
                    {
                        case (Byte)Custom.GarraTo.Enums.ReadReceivedDataEnum.STX:
                            if (CharSTX != 0)
                                fullResponseString.Append(CharSTX);
                            break;

                        case (Byte)Custom.GarraTo.Enums.ReadReceivedDataEnum.ETX:
                            if (CharETX != 0)
                                fullResponseString.Append(CharETX);
                            break;

                        case (Byte)Custom.GarraTo.Enums.ReadReceivedDataEnum.ACK:
                            if (CharACK != 0)
                                fullResponseString.Append(CharACK);
                            break;

                        case (Byte)Custom.GarraTo.Enums.ReadReceivedDataEnum.ENQ:
                            break;

                        case (Byte)Custom.GarraTo.Enums.ReadReceivedDataEnum.NAK:
                            if (CharNACK != 0)
                                fullResponseString.Append(CharNACK);
                            break;

                        default:
                            // Convert.ToChar maps each byte to the character with the same numeric
                            // value. Reply bytes above 0x7F are therefore not decoded through the
                            // selected code page.
                            fullResponseString.Append(Convert.ToChar(readData[i]));
                            break;
                    }
                }
            }

            // Only the path where the channel read returned without throwing reaches this point,
            // and it always reports success.
            commandResponse = fullResponseString.ToString();
            readResult = 0;

            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_ReadReturn, commandResponse, readResult));

            return readResult;
        }

        #endregion CEFRead

        /// <summary>
        /// Each open method calls this before touching a port. CEFCreateCommandExtended then uses
        /// the selected code page when it builds every frame.
        /// </summary>
        private void EncodingInitialize()
        {
            AppLog.LogMessageOnFile(string.Format(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_EncodingSelected, this.EncodingType.ToString()));

            CodePageEncoder.SelectCodePage(this.EncodingType);

            AppLog.LogMessageOnFile(Custom.GarraTo.ProtocolCommands.ProtocolCommand.LogCEF_EncodingResult);
        }

        /// <summary>
        /// Holds a device name and an open flag, with no behaviour of its own.
        /// </summary>
        internal sealed class PortInfo
        {
            internal string DeviceName;
            internal bool IsOpen;

            internal PortInfo()
            {
            }
        }
    }
}
