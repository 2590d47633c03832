/*
 * Lists usblp printer devices under /dev/usb, opens one as a read-write file stream and reads
 * replies through the shared reply reader. OpenDevice starts a background thread that copies every
 * byte read from the device into a concurrent queue; ReadData drains that queue through
 * ComEthernet.ReadReply, using the queue count as the bytes available. WriteData needs a
 * successful OpenDevice first, since it uses the device field directly.
 */
using Custom.GarraTo.Enums;
using Custom.GarraTo.Log;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Threading;

namespace Custom.GarraTo
{
    /// <summary>
    /// USB link to the printer. A USB printer shows up as a usblp character device
    /// (/dev/usb/lp0, ...); its path is the label a caller opens.
    /// </summary>
    sealed class ComUSB
    {
        const String DEVICE_FOLDER = "/dev/usb";

        /// <summary>
        /// One attached printer
        /// </summary>
        internal sealed class UsbPrinter
        {
            readonly String path;

            internal UsbPrinter(String path)
            {
                this.path = path;
            }

            public String Address()
            {
                return path;
            }
        }

        internal List<UsbPrinter> printerList = new List<UsbPrinter>();

        FileStream device;
        /// <summary>
        /// Filled only by the reader thread and emptied only by ReadData; nothing clears it, so
        /// bytes left over from one reply are read first by the next ReadData.
        /// </summary>
        readonly ConcurrentQueue<Byte> received = new ConcurrentQueue<Byte>();

        public Boolean IsOpened
        {
            get { return device != null; }
        }

        internal Int32 CountDevice()
        {
            // Each call replaces the list, so a device unplugged since the last count drops out; a
            // missing folder gives 0.
            printerList = new List<UsbPrinter>();
            if (Directory.Exists(DEVICE_FOLDER))
            {
                foreach (String path in Directory.GetFiles(DEVICE_FOLDER, "lp*"))
                {
                    printerList.Add(new UsbPrinter(path));
                }
            }
            return printerList.Count;
        }

        /// <summary>
        /// Returns 0 when the device opened, 1 otherwise. A reader thread collects what the
        /// printer sends back.
        /// </summary>
        internal Int32 OpenDevice(String label)
        {
            try
            {
                // Kept in a local so the reader thread stays on the stream it started with, even
                // if a later open replaces the device field.
                FileStream opened = new FileStream(label, FileMode.Open, FileAccess.ReadWrite);
                device = opened;
                Thread reader = new Thread(() =>
                {
                    try
                    {
                        Int32 b;
                        // ReadByte returns -1 at end of stream, which ends the loop; an exception,
                        // as after CloseConnection, ends the thread through the empty catch.
                        while ((b = opened.ReadByte()) >= 0)
                        {
                            received.Enqueue((Byte)b);
                        }
                    }
                    catch (Exception)
                    {
                    }
                });
                // A background thread does not keep the process alive when it is blocked in
                // ReadByte.
                reader.IsBackground = true;
                reader.Start();
                return 0;
            }
            catch (Exception e)
            {
                AppLog.LogMessageOnFile(e);
                return 1;
            }
        }

        internal Boolean CloseConnection()
        {
            try
            {
                if (device != null)
                {
                    device.Close();
                }
                device = null;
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
                device.Write(msg, 0, msg.Length);
                device.Flush();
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
            return ComEthernet.ReadReply(command, prot, rxTimeout, () => received.Count, () =>
            {
                Byte b;
                // ReadReply calls this only after the count was nonzero; if the dequeue still
                // fails, b keeps its default of 0.
                received.TryDequeue(out b);
                return b;
            });
        }
    }
}
