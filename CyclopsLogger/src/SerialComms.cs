using System;
using System.Linq;
using System.Text;
using System.Threading;
using System.IO.Ports;
using System.Windows.Forms;

namespace CyclopsLogger
{
    class SerialComms
    {
        #region Construction
        public SerialComms(CyclopsDevice cyclopsSdk)
        {
            mCyclopsSdk = cyclopsSdk;
        }
        #endregion

        #region public functions
        public string SearchCommsPorts()
        {
            string cyclopsport = string.Empty;

            string[] commports = FindAvailableCommPorts();
            // Scans from the last port name back to the first and stops at the first port whose
            // reply passes the probe. Returns an empty string if none does.
            for (int i = commports.Length - 1; i >= 0; i--) {
                // Each probe uses a new port object at 57600 8N1, which FindCyclopsPort closes
                // again after probing.
                cyclopsport = FindCyclopsPort(new SerialPort(commports[i], 57600, Parity.None, 8, StopBits.One));
                if (cyclopsport.Length > 0) {
                    break;
                }
            }
            return cyclopsport;
        }
        #endregion

        #region internal functions
        /// <summary>
        /// Connect to serial device specified
        /// </summary>
        /// <param name="deviceName"></param>
        internal void ConnectToSerialDevice(string deviceName) {
            mPort = ConnectToPort(deviceName);
            // The read thread starts only when the probe succeeded. Otherwise mPort stays null and
            // nothing reads.
            if (mPort != null) {
                continueThread = true;
                mCyclopsSdk.StartReadThread(mPort.BaseStream);
            }
        }
        #endregion

        #region private serial
        /// <summary>
        /// Lists available ports which are potentially Cyclops ports
        /// </summary>
        /// <returns></returns>
        private string[] FindAvailableCommPorts() {
            return SerialPort.GetPortNames();
        }

        /// <summary>
        /// Checks whether a Cyclops device answers on the given port and returns its name, or an empty string
        /// </summary>
        /// <param name="port"></param>
        /// <returns></returns>
        private string FindCyclopsPort(SerialPort port) {
            string portid = string.Empty;
            try {
                if (!port.IsOpen) {
                    port.ReadTimeout = 1000;
                    port.WriteTimeout = 500;
                    port.Open();
                    // Sets the name only when the probe succeeds. Open or read errors are
                    // swallowed, so a busy port just counts as no match.
                    if (port.IsOpen && CheckIfCyclopsonPort(port)) {
                        portid = port.PortName;
                    }
                }
            }
            catch (Exception ex) {
            }
            // Runs on every path so the port is free for the next probe or for ConnectToPort.
            port.Close();
            return portid;
        }

        /// <summary>
        /// Opens the specified port and checks that a Cyclops device answers on it
        /// Returns null after an exception, or when no Cyclops device answers
        /// </summary>
        /// <param name="portID"></param>
        /// <returns></returns>
        private SerialPort ConnectToPort(string portID, int baud = 57600, Parity parity = Parity.None, int databits = 8, StopBits stopbits = StopBits.One)
        {
            SerialPort port = null;
            try
            {
                port = new SerialPort(portID, baud, parity, databits, stopbits);
                if (!port.IsOpen) {
                    port.ReadTimeout = 1000;
                    port.WriteTimeout = 500;
                    port.Open();
                    if (port.IsOpen && CheckIfCyclopsonPort(port)) {
                        return port;
                    }
                    // A port that opened but failed the probe is closed before null is returned.
                    port.Close();
                }
            }
            catch (Exception ex)
            {
                // A port that opened before the probe failed is closed too.
                if (port != null)
                    port.Close();
            }
            return null;
        }

        /// <summary>
        /// Sends "*" and checks the response. A Cyclops device answers starting with "R" or "*", or containing "ATI9"
        /// </summary>
        /// <param name="port"></param>
        /// <returns></returns>
        private bool CheckIfCyclopsonPort(SerialPort port) {
            bool success = false;
            // Clears stale input so only the reply to this probe is checked.
            port.DiscardInBuffer();
            SendMessage("*", port);
            // Waits half a second for the reply to arrive, because ReadExisting returns only what
            // is already buffered and does not block.
            System.Threading.Thread.Sleep(500);
            string resp = port.ReadExisting();
            if (resp.Length > 0)
            {
                // An empty reply always fails. Otherwise any of the three forms counts as a
                // device.
                if (resp.StartsWith("R") || resp.StartsWith("*") || resp.Contains("ATI9"))
                    success = true;
            }
            return success;
        }
        /// <summary>
        /// Reads once from the port passed in
        /// </summary>
        /// <param name="obj"></param>
        private static void Read(object obj)
        {
            SerialPort port = (SerialPort)obj;
            byte[] buffer = new byte[1000];
            // Allows up to five seconds for the device to resync, and a timeout just ends the read
            // quietly.
            port.ReadTimeout = 5000;            //Maximum resyncing time for communicator - average of 500 anyhow
            try
            {
                if (port.IsOpen)
                {
                    int bytesRead = port.Read(buffer, 0, buffer.Length);
                    if (bytesRead != 0)
                    {
                        string data = Encoding.Default.GetString(buffer, 0, bytesRead);
                    }
                }
            }
            catch (TimeoutException) { }
        }

        /// <summary>
        /// Sends hyperterminal type messages through the Cyclops device
        /// </summary>
        /// <param name="msg"></param>
        private void Send(string msg) {
            mCyclopsSdk.Send(msg);
        }

        /// <summary>
        /// The port is selected, or the current port is used. This way the same function can be used to 
        /// change port, and to send messages when the port is open
        /// </summary>
        /// <param name="msg"></param>
        /// <param name="port"></param>
        private void SendMessage(string msg, SerialPort port = null) {
            {
                // A null port falls back to the open link, so mPort must be set before calling
                // without a port.
                if (port == null) {
                    port = mPort;
                }
                // Commands are sent as lines, so the platform newline is appended to every
                // message.
                msg += Environment.NewLine;
                if (port.IsOpen)
                {
                    Byte[] Buffer = Encoding.UTF8.GetBytes(msg);
                    int i = 0;
                    foreach (byte b in Buffer)
                    {
                        // Sends one byte at a time with a pause after each, because the receiver
                        // loses bytes sent too fast. A 10 character command plus CRLF takes about
                        // 1.2 seconds.
                        port.Write(Buffer, i, 1);
                        //Arduino doesnt handle messages sent very quickly - 5 to 10ms is too short
                        Thread.Sleep(100);
                        i++;
                    }
                }
            }
        }
        #endregion

        #region internal functions
        internal void ClosePort() {
            if (mPort != null)
            {
                mPort.Close();
            }
        }
        #endregion 

        SerialPort mPort;
        static bool continueThread;
        private Thread readThread = new Thread(Read);
        private CyclopsDevice mCyclopsSdk;
    }
    
}
