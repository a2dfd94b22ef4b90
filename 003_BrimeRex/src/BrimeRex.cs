/*
 * Wraps one System.IO.Ports.SerialPort so callers can configure, open, read, write and close a
 * single serial connection, with the I/O methods turning exceptions into return values instead of
 * throwing. Open or ReOpenWithCurrentSettings opens the port and then builds a BinaryReader and
 * BinaryWriter over its BaseStream. ReadBytes and WriteByte go through those wrappers, while Read,
 * ReadByte, Write and WriteBytes use the SerialPort directly. Close shuts the wrappers before the
 * port and then nulls them. Data-received notifications from the port are re-raised through this
 * class's DataReceived event, with this object as sender.
 */
using System;
using System.Text;
using System.Threading;
using System.IO.Ports;
using System.IO;

namespace BrimeRex
{
    public class BrimeRex
    {
        private SerialPort WorkingSerialPort;
        /// <summary>
        /// Rebuilt on every successful open; null before the first open and after a successful
        /// Close, so ReadBytes then returns null from its catch.
        /// </summary>
        private BinaryReader ClientBinaryReader;
        private BinaryWriter ClientBinaryWriter;

        /// <summary>
        /// Subscribes to the port's event once, here; port settings stay at SerialPort defaults
        /// until Open.
        /// </summary>
        public BrimeRex()
        {
            this.WorkingSerialPort = new SerialPort();
            WorkingSerialPort.DataReceived += new SerialDataReceivedEventHandler(DataReceivedHandler);

        }

        /// <summary>
        /// Before any open, both wrappers are null, so Close's first two calls throw and are
        /// swallowed by their own catches.
        /// </summary>
        ~BrimeRex()
        {
            this.Close();
        }

        public event SerialDataReceivedEventHandler DataReceived;
        private void DataReceivedHandler(object sender, SerialDataReceivedEventArgs e)
        {
            // Copying to a local keeps a handler removed between the null check and the call from
            // causing a null invocation.
            SerialDataReceivedEventHandler handler = this.DataReceived;
            if (handler != null)
            {
                handler(this, e);
            }
        }
        public int CurrentBaud()
        {
            return this.WorkingSerialPort.BaudRate;
        }

        /// <summary>
        /// Any open port is closed first because SerialPort rejects a PortName change while open.
        /// The property setters sit outside the try, so an invalid value such as BaudRate 0 throws
        /// to the caller rather than returning false.
        /// </summary>
        public bool Open(String SerialPortName, int BaudRate, int DataBits, Parity Parity, StopBits StopBits)
        {
            if (this.WorkingSerialPort.IsOpen)
            {
                this.WorkingSerialPort.Close();
            }

            this.WorkingSerialPort.PortName = SerialPortName;
            this.WorkingSerialPort.BaudRate = BaudRate;
            this.WorkingSerialPort.DataBits = DataBits;
            this.WorkingSerialPort.Parity = Parity;
            this.WorkingSerialPort.StopBits = StopBits;
            this.WorkingSerialPort.DtrEnable = true;
            this.WorkingSerialPort.RtsEnable = true;
            this.WorkingSerialPort.Handshake = Handshake.None;
            this.WorkingSerialPort.DiscardNull = false;
            // Encoding affects only Read and Write(string); the byte methods bypass it.
            this.WorkingSerialPort.Encoding = System.Text.Encoding.UTF8;
            this.WorkingSerialPort.ReadBufferSize = 10000;
            this.WorkingSerialPort.WriteBufferSize = 10000;

            try
            {
                this.WorkingSerialPort.Open();
                this.ClientBinaryReader = new BinaryReader(WorkingSerialPort.BaseStream);
                this.ClientBinaryWriter = new BinaryWriter(WorkingSerialPort.BaseStream);
            }
            catch (Exception)
            {
                return false;
            }
            return this.WorkingSerialPort.IsOpen;
        }

        /// <summary>
        /// Reopens with whatever settings the last Open applied. For example, passing 500 sleeps
        /// 500 ms between close and open; the default 0 only yields the thread.
        /// </summary>
        public bool ReOpenWithCurrentSettings(int mSecDelayBetweenCloseAndOpen = 0)
        {
            if (this.WorkingSerialPort.IsOpen)
            {
                this.WorkingSerialPort.Close();
            }
            Thread.Sleep(mSecDelayBetweenCloseAndOpen);

            try
            {
                this.WorkingSerialPort.Open();
                this.ClientBinaryReader = new BinaryReader(WorkingSerialPort.BaseStream);
                this.ClientBinaryWriter = new BinaryWriter(WorkingSerialPort.BaseStream);
            }
            catch (Exception)
            {
                return false;
            }
            return this.WorkingSerialPort.IsOpen;
        }

        /// <summary>
        /// Each wrapper close has its own try so a null or failed wrapper still lets the port
        /// close. Returns false only if closing the port throws, in which case the wrapper fields
        /// keep their values.
        /// </summary>
        public bool Close()
        {
            try
            {
                this.ClientBinaryReader.Close();
            }
            catch (Exception)
            {
            }

            try
            {
                this.ClientBinaryWriter.Close();
            }
            catch (Exception)
            {
            }

            try
            {
                if (this.WorkingSerialPort.IsOpen)
                {
                    this.WorkingSerialPort.Close();
                }
                // Spins until the port reports closed before the wrappers are cleared.
                while (this.WorkingSerialPort.IsOpen)
                {
                    ;
                }
            }
            catch (Exception)
            {
                return false;
            }
            this.ClientBinaryReader = null;
            this.ClientBinaryWriter = null;
            return true;
        }

        public bool DataAvailable()
        {
            try
            {
                // Any exception, for example from a closed port, reads as no data.
                return this.WorkingSerialPort.BytesToRead > 0;
            }
            catch (Exception)
            {
                return false;
            }
        }


        public void Flush()
        {
            try
            {
                this.WorkingSerialPort.DiscardInBuffer();
            }
            catch (Exception)
            {
            }
        }

        public bool IsOpen()
        {
            try
            {
                return this.WorkingSerialPort.IsOpen;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public String Read()
        {
            try
            {
                // Returns only what is already buffered, decoded as UTF-8; an empty result can
                // mean either no data or an error.
                return WorkingSerialPort.ReadExisting();
            }
            catch (Exception)
            {
                return String.Empty;
            }
        }

        public byte[] ReadBytes()
        {
            try
            {
                // Reads exactly the count buffered at call time, so 0 buffered gives an empty
                // array, while null signals failure.
                return this.ClientBinaryReader.ReadBytes(this.WorkingSerialPort.BytesToRead);
            }
            catch (Exception)
            {
                return null;
            }
        }

        public int ReadByte()
        {
            try
            {
                // Returns the byte as 0 to 255, or -1 when the read throws.
                return this.WorkingSerialPort.ReadByte();
            }
            catch (Exception)
            {
                return -1;
            }
        }

        public bool Write(string OutgoingMessage)
        {
            try
            {
                if (this.WorkingSerialPort.IsOpen)
                {
                    this.WorkingSerialPort.Write(OutgoingMessage);
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        public bool WriteByte(byte OutgoingByte)
        {
            try
            {
                if (this.WorkingSerialPort.IsOpen)
                {
                    this.ClientBinaryWriter.Write(OutgoingByte);
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// A null array throws inside the try and so yields false.
        /// </summary>
        public bool WriteBytes(byte[] OutgoingBytes)
        {
            try
            {
                if (this.WorkingSerialPort.IsOpen)
                {
                    this.WorkingSerialPort.Write(OutgoingBytes, 0, OutgoingBytes.Length);
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
