/*
 * Wraps a SerialPort for a request/response device link. Connection settings are kept in fields,
 * and OpenPort pushes them onto the port; WriteData then sends a command and ReadData collects the
 * reply. WriteData and ReadData each reopen a closed port from the stored settings, so those
 * settings must be set, or passed to the parameterised OpenPort, before the first transfer.
 * ReadData looks up the command in ProtocolCommandList to choose its wait time and expected reply
 * length, and it frames the reply by protocol type. ClosePort notifies subscribers through
 * PortStatusChangedEvent, whose handler list is guarded by a dedicated lock.
 */
using Connectivity;
using Custom.GarraTo.Enums;
using Custom.GarraTo.Log;
using Custom.GarraTo.ProtocolCommands;
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Threading;

namespace Custom.GarraTo
{
    sealed partial class ComSerial
    {
        /// <summary>
        /// Default wait in milliseconds for reply bytes in ReadData, used when neither the command
        /// lookup nor the caller supplies a timeout.
        /// </summary>
        const int MINIMUM_TIMEOUT = 8000;
        /// <summary>
        /// Applied to the port by OpenPort. A write that stays blocked longer than WRITE_TIMEOUT
        /// ends in a TimeoutException, which WriteData logs and turns into false.
        /// </summary>
        const int READ_TIMEOUT = 500;
        const int WRITE_TIMEOUT = 500;

        /// <summary>
        /// Guards only the delegate field behind PortStatusChangedEvent, so adding, removing and
        /// raising all see a consistent handler list.
        /// </summary>
        readonly object portStatusChangedEventLock = new object();

        SerialPort comPort;
        List<String> portNames;

        public ComSerial()
        {
            comPort = new SerialPort();
            // Port names are captured once here. OpenPort refuses any name not in this snapshot,
            // so a port that appears after construction cannot be opened by this instance.
            portNames = new List<String>(SerialPort.GetPortNames());
        }

        public Boolean IsOpened
        {
            get
            {
                if (comPort != null)
                {
                    return comPort.IsOpen;
                }
                return false;
            }
        }

        /// <summary>
        /// Stored settings default to 19200 baud, 7 data bits, odd parity, one stop bit, DTR off
        /// and RTS on. The setters only change the fields; the values reach the hardware at the
        /// next OpenPort call.
        /// </summary>
        int _baudRate = 19200;
        public Int32 BaudRate
        {
            get
            {
                return _baudRate;
            }
            set
            {
                _baudRate = value;
            }
        }

        Parity _parity = Parity.Odd;
        public Parity Parity
        {
            get
            {
                return _parity;
            }
            set
            {
                _parity = value;
            }
        }

        StopBits _stopBits = StopBits.One;
        public StopBits StopBits
        {
            get
            {
                return _stopBits;
            }
            set
            {
                _stopBits = value;
            }
        }

        int _dataBits = 7;
        public Int32 DataBits
        {
            get
            {
                return _dataBits;
            }
            set
            {
                _dataBits = value;
            }
        }

        /// <summary>
        /// An empty name makes OpenPort return false without trying to open the port.
        /// </summary>
        String _portName = String.Empty;
        public String PortName
        {
            get
            {
                return _portName;
            }
            set
            {
                _portName = value;
            }
        }

        Handshake _handshake;
        public Handshake HandshakeProp
        {
            get
            {
                return _handshake;
            }
            set
            {
                _handshake = value;
            }
        }

        Boolean _dtr = false;
        /// <summary>
        /// Установка состояния порта DTR
        /// </summary>
        public Boolean Dtr
        {
            get
            {
                return _dtr;
            }
            set
            {
                _dtr = value;
            }
        }

        Boolean _rts = true;
        /// <summary>
        /// Установка состояния порта RTS
        /// </summary>
        public Boolean Rts
        {
            get { return _rts; }
            set { _rts = value; }
        }

        public event MessageHandler PortStatusChangedEvent
        {
            add
            {
                lock (portStatusChangedEventLock)
                {
                    // Delegate.Combine and Delegate.Remove build new delegate instances, so
                    // reassigning the field under the lock keeps concurrent subscriptions from
                    // overwriting each other.
                    portStatusChangedEvent = (MessageHandler)Delegate.Combine(portStatusChangedEvent, value);
                }
            }
            remove
            {
                lock (portStatusChangedEventLock)
                {
                    portStatusChangedEvent = (MessageHandler)Delegate.Remove(portStatusChangedEvent, value);
                }
            }
        }

        MessageHandler portStatusChangedEvent;

        protected void OnPortStatusChangedEvent(ConnectionEventArgs e)
        {
            MessageHandler ev;

            lock (portStatusChangedEventLock)
            {
                // The handler list is copied under the lock and invoked outside it. A handler that
                // subscribes or unsubscribes therefore never waits on this lock, and a racing
                // unsubscribe cannot null the field between the check and the call.
                ev = portStatusChangedEvent;
            }

            if (ev != null)
            {
                ev(this, e);
            }
        }

        /// <summary>
        /// Replaces every stored setting with the arguments and then opens through the
        /// parameterless overload. These values are also the ones later automatic reopens in
        /// WriteData and ReadData use.
        /// </summary>
        internal Boolean OpenPort(Int32 baudRate, Int32 dataBits, StopBits stopBits, Parity parity, String portName, Handshake handshake, Boolean dtr, Boolean rts)
        {
            if (comPort.IsOpen)
            {
                comPort.Close();
            }
            _baudRate = baudRate;
            _dataBits = dataBits;
            _stopBits = stopBits;
            _parity = parity;
            _portName = portName;
            _handshake = handshake;
            _dtr = dtr;
            _rts = rts;

            return OpenPort();
        }

        /// <summary>
        /// Returns true only when the stored name is non-empty, appears in the list taken at
        /// construction, and Open succeeds. An already open port is closed first so the new
        /// settings apply. Any exception is logged and yields false.
        /// </summary>
        internal Boolean OpenPort()
        {
            Boolean result = false;
            try
            {
                if (comPort.IsOpen)
                {
                    comPort.Close();
                }
                comPort.BaudRate = _baudRate;
                comPort.DataBits = _dataBits;
                comPort.StopBits = _stopBits;
                comPort.Parity = _parity;
                comPort.PortName = _portName;
                comPort.Handshake = _handshake;
                comPort.DtrEnable = _dtr;
                comPort.RtsEnable = _rts;
                comPort.ReadTimeout = READ_TIMEOUT;
                comPort.WriteTimeout = WRITE_TIMEOUT;
                // A missing or unknown name is not treated as an error: the method returns false
                // and logs nothing.
                if (!String.IsNullOrEmpty(comPort.PortName))
                {
                    if (portNames.Contains(comPort.PortName))
                    {
                        comPort.Open();
                        result = true;
                    }
                }

            }
            catch (InvalidOperationException e)
            {
                AppLog.LogMessageOnFile(e);

            }
            catch (ArgumentOutOfRangeException e)
            {
                AppLog.LogMessageOnFile(e);

            }
            catch (ArgumentException e)
            {
                AppLog.LogMessageOnFile(e);

            }
            catch (System.IO.IOException e)
            {
                AppLog.LogMessageOnFile(e);

            }
            catch (UnauthorizedAccessException e)
            {
                AppLog.LogMessageOnFile(e);

            }
            catch (Exception e)
            {
                AppLog.LogMessageOnFile(e);

            }
            return result;
        }

        /// <summary>
        /// Returns true whether or not the port was open, then raises the event with default probe
        /// options. If Close throws, the error is logged, false is returned and no event is raised.
        /// If a handler throws, it is logged too, but the result stays true.
        /// </summary>
        internal Boolean ClosePort()
        {
            Boolean result = false;
            try
            {
                if (comPort.IsOpen)
                {
                    comPort.Close();
                }
                result = true;
                OnPortStatusChangedEvent(new ConnectionEventArgs(default(ConnectionEventArgs.ProbeOptions)));
            }
            catch (Exception e)
            {
                AppLog.LogMessageOnFile(e);
            }
            return result;
        }

        internal Boolean WriteData(String msg)
        {
            // CodePageEncoder turns the text into bytes before sending.
            return WriteData(CodePageEncoder.EncodeString(msg));
        }

        /// <summary>
        /// Reopens a closed port without checking the result. If that fails, the port calls throw
        /// on the closed port, and the method logs the error and returns false.
        /// </summary>
        internal Boolean WriteData(Byte[] msg)
        {
            Boolean retVal = false;
            if (!comPort.IsOpen)
            {
                OpenPort();
            }
            // Any output still queued from an earlier write is discarded first, so only this
            // message goes out.
            try
            {

                //process message
                comPort.DiscardOutBuffer();
                comPort.Write(msg, 0, msg.Length);

                retVal = true;
            }
            catch (InvalidOperationException e)
            {
                AppLog.LogMessageOnFile(e);

            }
            catch (ArgumentNullException e)
            {
                AppLog.LogMessageOnFile(e);
            }
            catch (TimeoutException e)
            {
                AppLog.LogMessageOnFile(e);

            }
            catch (Exception e)
            {
                AppLog.LogMessageOnFile(e);
            }
            return retVal;
        }

        internal Byte[] ReadData(String command, ProtocolTypeEnum prot)
        {
            // Passing -1 means no caller override, so the timeout comes from the command lookup or
            // from MINIMUM_TIMEOUT.
            return ReadData(command, prot, -1);
        }

        /// <summary>
        /// Waits for and returns the raw reply to a command already sent. The first byte is always
        /// included, and what follows depends on prot. Throws TimeoutException when no byte arrives
        /// at all.
        /// </summary>
        internal Byte[] ReadData(String command, ProtocolTypeEnum prot, Int32 rxTimeout)
        {
            AppLog.LogMessageOnFile(
                String.Format("{0} ; {1} ; {2}", command, prot, rxTimeout)
                );
            if (!comPort.IsOpen)
            {
                OpenPort();
            }
            Boolean isSuccess = false;
            Int32 timeout = MINIMUM_TIMEOUT;

            List<Byte> dataBuffer = new List<Byte>();
            ProtocolCommand protocolCommand = ProtocolCommandList.GetPotocolCommand(command);
            Boolean responseOnTimeout = false;

            if (protocolCommand != null)
            {
                // Command timeouts are in seconds, so a Timeout of 3 becomes 3000 ms. A Timeout of
                // 0 gives no wait unless rxTimeout is positive.
                timeout = protocolCommand.Timeout * 1000;
                AppLog.LogMessageOnFile(
                    String.Format("protocol coommand timeout is {0} sec ({1} msec)", protocolCommand.Timeout, timeout)
                    );
                responseOnTimeout = protocolCommand.ResponseOnTimeout;
            }

            // A positive caller value overrides both the looked-up timeout and the default. For
            // example, rxTimeout 1500 replaces 3000.
            if (rxTimeout > 0)
            {
                timeout = rxTimeout;
            }
            AppLog.LogMessageOnFile(
                String.Format("protocol coommand timeout2 is {0} millisec", timeout)
                );

            DateTime start = DateTime.Now;
            // Polls every 10 ms until the first byte arrives or the timeout elapses.
            while (comPort.BytesToRead == 0 && (DateTime.Now - start).TotalMilliseconds < timeout)
            {
                Thread.Sleep(10);
            }
            if (comPort.BytesToRead <= 0)
            {
                throw new TimeoutException(String.Format(" protocl command {0} got Timeout", command));
            }

            // Exactly one byte is read before branching. For the default protocol, an ACK here
            // decides which reading path follows.
            Int32 c = comPort.ReadByte();
            dataBuffer.Add(Convert.ToByte(c));
            if (c == (Int32)ReadReceivedDataEnum.ACK)
            {
                isSuccess = true;
            }

            // The clock restarts, so the rest of the reply gets the full timeout again. That
            // timeout is counted from this point as one deadline, not per byte.
            start = DateTime.Now;
            // Custom frames are read until an ETX byte arrives. If the shared deadline passes
            // first, an exception is thrown. The returned bytes include the first byte and the
            // ETX.
            if (prot == ProtocolTypeEnum.Custom)
            {
                Boolean isEndOfText = false;
                while (!isEndOfText)
                {
                    while (comPort.BytesToRead == 0 && (DateTime.Now - start).TotalMilliseconds < timeout)
                    {
                        Thread.Sleep(10);
                    }
                    if (comPort.BytesToRead == 0)
                    {
                        throw new Exception("End of text not received");
                    }
                    c = comPort.ReadByte();
                    dataBuffer.Add(Convert.ToByte(c));
                    if (c == (Int32)ReadReceivedDataEnum.ETX)
                    {
                        isEndOfText = true;
                    }
                }
                return dataBuffer.ToArray();
            }

            // Any other non-default protocol gets only the single first byte back.
            if (prot != default(ProtocolTypeEnum))
            {
                return dataBuffer.ToArray();
            }

            // receivedCount counts bytes after the first one. idleCount counts consecutive empty
            // polls and resets on each received byte.
            Int32 receivedCount = 0;
            Int32 idleCount = 0;
            if (isSuccess)
            {
                // After an ACK, up to ResponseLength bytes are read for a known command. An
                // unknown command returns just the ACK byte.
                if (protocolCommand != null)
                {
                    while (receivedCount < protocolCommand.ResponseLength
                        && (DateTime.Now - start).TotalMilliseconds < timeout)
                    {
                        if (comPort.BytesToRead != 0)
                        {
                            idleCount = 0;
                            c = comPort.ReadByte();
                            receivedCount++;
                            dataBuffer.Add(Convert.ToByte(c));
                        }
                        else if (responseOnTimeout)
                        {
                            // With ResponseOnTimeout set, 11 empty polls in a row end the read
                            // early instead of waiting out the deadline. That is at least 110 ms
                            // of silence.
                            idleCount++;
                            Thread.Sleep(10);
                            if (idleCount > 10)
                            {
                                break;
                            }
                        }
                        else
                        {
                            Thread.Sleep(10);
                        }
                    }
                    // The +1 counts the first byte already in the buffer, so ResponseLength 4
                    // needs 5 bytes. Commands with ResponseOnTimeout accept a shorter reply.
                    if (dataBuffer.Count < protocolCommand.ResponseLength + 1 && !protocolCommand.ResponseOnTimeout)
                    {
                        throw new Exception("Incomplete response received");
                    }
                }
            }
            else
            {
                // Without an ACK, up to 5 more bytes are gathered within the timeout and returned
                // as they are. responseOnTimeout is false for an unknown command, so only the
                // deadline stops an incomplete read.
                while (receivedCount < 5
                    && (DateTime.Now - start).TotalMilliseconds < timeout)
                {
                    if (comPort.BytesToRead != 0)
                    {
                        idleCount = 0;
                        c = comPort.ReadByte();
                        receivedCount++;
                        dataBuffer.Add(Convert.ToByte(c));
                    }
                    else if (responseOnTimeout)
                    {
                        idleCount++;
                        Thread.Sleep(10);
                        if (idleCount > 10)
                        {
                            break;
                        }
                    }
                    else
                    {
                        Thread.Sleep(10);
                    }
                }
            }

            // The default-protocol result still starts with the first byte received.
            return dataBuffer.ToArray();
        }
    }
}
