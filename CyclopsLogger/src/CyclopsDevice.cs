/*
 * Drives a Cyclops measuring device over a Bluetooth or serial link. Outgoing text commands are
 * queued and written one at a time by a send thread, and CRLF-terminated replies are split and
 * parsed by a receive thread. HandleMessage turns each reply into state on the shared mCyclopsData
 * object and raises NewDataEvent for temperature readings. It can also switch into logger-download
 * mode, where lines are cached and later parsed by HandleLoggerDownloadCacheData into
 * mCyclopsStoredData before MemoryDownloadCompleted fires. Flow control rests on
 * IsWaitingResponse: writing any message other than the "*" acknowledgement holds further sends
 * until the receive thread sees a complete line or a timeout passes. A two-second watchdog timer
 * queues information, emissivity and route requests in rotation while the link is idle, and
 * simulation mode makes commands return without sending.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Text;
using System.Threading;
using InTheHand.Net;
using InTheHand.Net.Bluetooth;
using InTheHand.Net.Sockets;
using System.IO;
using InTheHand.Windows.Forms;
using System.Windows.Forms;
using System.Globalization;

namespace CyclopsLogger
{

    /// <summary>
    /// Owns one long-lived send thread, a receive thread per started stream, an optional search
    /// thread and a thread-pool watchdog timer. All of them read and write the same mCyclopsData,
    /// flags and queue, and only the queue is guarded by a lock. Construction starts the send
    /// thread and the timer at once, so they run before any connection exists; Dispose signals the
    /// threads to stop.
    /// </summary>
    public class CyclopsDevice : IDisposable
    {
        #region Delegates
        public delegate void ConfigChangedDelegate();
        /// <summary>
        /// Raised through NewDataEvent from RecordMeasurement, on whichever thread called
        /// HandleMessage: the receive thread for device data, or the caller of SimTriggerPress in
        /// simulation mode.
        /// </summary>
        public delegate void NewTempDataHandler(object sender, CyclopsMeasurement temperature);
        #endregion Delegates
        #region Member Variables
        /// <summary>
        /// Set only by StartSearchThread, which runs SearchThreadFunction on it.
        /// </summary>
        Thread m_WorkerThread;
        Thread m_RxThread;
        Thread m_SendThread;
        /// <summary>
        /// Stop/stopped event pairs: Dispose sets a stop event and then waits on the matching
        /// stopped event, which the thread sets just before it returns.
        /// </summary>
        ManualResetEvent m_EventStopReadThread;
        ManualResetEvent m_EventReadThreadStopped;
        ManualResetEvent m_EventStopSendThread;
        ManualResetEvent m_EventSendThreadStopped;
        /// <summary>
        /// Client used for discovery in DiscoverBTDevices and SearchThreadFunction; it stays null
        /// if creating it in the constructor throws.
        /// </summary>
        BluetoothClient m_BtClient;
        BluetoothDeviceInfo[] m_DevicesDiscovered;
        /// <summary>
        /// Client for the open Bluetooth link, created by ConnectToBTDevice and set back to null by
        /// Disconnect. Whether it is null also picks the RLI argument in ReadCyclopsMemory and
        /// decides whether replies starting with "AT" are only acknowledged.
        /// </summary>
        BluetoothClient m_BTClient;
        /// <summary>
        /// Shared read buffer for the receive thread; each read fills at most its 10000 bytes, and
        /// it is zeroed after every batch that contains a complete line.
        /// </summary>
        byte[] m_rxbuff = new byte[10000];
        private bool m_SimulationMode;
        private SimulatorDlg m_SimWindow;
        /// <summary>
        /// Pending command lines, each already ending in CRLF. Enqueue and Dequeue run under a lock
        /// on the queue itself; the Count checks in the watchdog and the send thread do not take
        /// the lock.
        /// </summary>
        Queue<string> mSendMessageQueue = new Queue<string>();

        /// <summary>
        /// Last model decoded from the first character of a data message; starts as Unknown and is
        /// copied into mCyclopsData.CyclopsType after each parsed data message.
        /// </summary>
        CyclopsTypes _cType = CyclopsTypes.Unknown;
        /// <summary>
        /// True from the moment a message other than "*" is written. It is cleared when the receive
        /// thread sees a complete line (unless a route delete is pending), when a remote-trigger
        /// reply with X arrives, or when the send thread times out. While it is set, the send
        /// thread writes nothing and the watchdog queues nothing.
        /// </summary>
        bool IsWaitingResponse = false;

        System.Threading.Timer WatchdogTimer;
        /// <summary>
        /// Set when an RL or RRT reply announces a non-zero count. While it is set, HandleMessage
        /// only counts down and acknowledges lines, the receive thread caches them, and the send
        /// thread dequeues nothing.
        /// </summary>
        bool m_LoggerMemoryDownloadInProgress = false;
        /// <summary>
        /// Exposes the download flag that both threads read; setting it from outside changes how
        /// the next received lines are treated by HandleMessage and the cache.
        /// </summary>
        public bool DownloadInProgress
        {
            get { return m_LoggerMemoryDownloadInProgress; }
            set { m_LoggerMemoryDownloadInProgress = value; }
        }

        /// <summary>
        /// Raw lines collected by the receive thread during a download, parsed and emptied by
        /// HandleLoggerDownloadCacheData.
        /// </summary>
        List<String> mLoggerMemoryCache = new List<string>();
        /// <summary>
        /// Download results, filled from index 0 with one entry per accepted cached line. It has a
        /// fixed 10000 slots, so lines beyond that are ignored, and slots after the last accepted
        /// line are null after each parse.
        /// </summary>
        public CyclopsMeasurement[] mCyclopsStoredData = new CyclopsMeasurement[10000];
        private int mDownloadCacheIndex = 0;
        /// <summary>
        /// Counts ClassicData, AdvancedData and AdvancedBurst packets since the last ClassicHold;
        /// HandleMessage drops the first two of them.
        /// </summary>
        private int NumClassicDataReadings = 0;

        /// <summary>
        /// Snapshot of the last measurement that passed the NumClassicDataReadings check in
        /// HandleMessage, written before the range check decides whether that measurement is
        /// recorded.
        /// </summary>
        private DateTime PreviousMeasurementDateTime = new DateTime();
        private double PreviousInstantTemp = 0;
        private double PreviousMinimum = 0;
        private double PreviousMean = 0;
        private double PreviousMaximum = 0;
        private float PreviousEmissivity = 0;


        SerialComms mSerialComms;
        /// <summary>
        /// Shared device state written by both threads and by the public methods. Its IsConnected
        /// flag gates the send thread and the watchdog, and the receive thread sets it on the first
        /// bytes it gets.
        /// </summary>
        public CyclopsData mCyclopsData;
        /// <summary>
        /// Stream handed to the last StartReceiveThread call. SendMessageNow writes to it, and
        /// while it is null every send is dropped.
        /// </summary>
        Stream mCommuncationsStream;
        #endregion Member Variables
        #region Events
        public event Action ConnectionChanged;
        /// <summary>
        /// Raised once per recorded reading by RecordMeasurement.
        /// </summary>
        public event NewTempDataHandler NewDataEvent;

        public event ConfigChangedDelegate ConfigChangedEvent;

        /// <summary>
        /// Raised with no arguments at the end of a download, or at once when a download reply
        /// announces zero lines to follow.
        /// </summary>
        public event MemoryDownloadCompletedHandler MemoryDownloadCompleted;
        #endregion Events

        /// <summary>
        /// Position in the watchdog's polling rotation, advanced once per tick.
        /// </summary>
        private int m_WatchdogCycleCount = 0;
        /// <summary>
        /// Makes the first idle, connected tick request the full configuration instead of a single
        /// rotation step.
        /// </summary>
        private bool mIsFirstWatchdogTick = true;
        /// <summary>
        /// Set by RemoteTrigger and by a "DT" reply without X, and cleared by a "DT" reply
        /// containing X; while it is set the watchdog queues nothing.
        /// </summary>
        private bool IsRemoteTriggerInProgress;

        /// <summary>
        /// Each member's value is its letter, because HandleMessage casts the third character of a
        /// data message straight to this enum: a 'K' at that position becomes Kelvin. A character
        /// with no member still casts, giving an unnamed value rather than an error.
        /// </summary>
        public  enum TemperatureUnits
        {
            Celcius =       'C',
            Fahrenheit =    'F',
            Rankine =       'R',
            Kelvin =        'K',
        };
        public  enum ConnectionTypes
        {
            Bluetooth,
            Serial,
            BLE,
        };
        /// <summary>
        /// Letters that open a data message and name the model; HandleMessage casts the first
        /// character to this enum, so 'J' reads as C390. The Meltmaster checks also look at 'D',
        /// which is C055 here.
        /// </summary>
        enum CyclopsCode
        {
            C100 = 'B',
            C055 = 'D',
            C390 = 'J',
            C160 = 'Q',
        }
        /// <summary>
        /// Model names stored in mCyclopsData; Unknown is used when a code letter matches none of
        /// the four models.
        /// </summary>
        public enum CyclopsTypes
        {
            C100,
            C055,
            C390,
            C160,
            Unknown,
            Demo,
        }
        #region Constructors
        public CyclopsDevice(bool IsSimulator = false)
        {
            // mCyclopsData is created first because SetSimulationMode writes to it. Failures while
            // creating the Bluetooth client or the serial helper are swallowed, which leaves those
            // fields null.
            mCyclopsData = new CyclopsData();
            if (IsSimulator) SetSimulationMode();
            try
            {
                m_BtClient = new BluetoothClient();
            }
            catch (Exception)
            {
                //do nothing
            }
            try
            {
                mSerialComms = new SerialComms(this);
            }
            catch (Exception)
            {
                //do nothing
            }
            // The four events must exist before StartSendThread, because the send thread checks
            // the stop event on every pass.
            m_EventStopReadThread = new ManualResetEvent(false);
            m_EventReadThreadStopped = new ManualResetEvent(false);
            m_EventStopSendThread = new ManualResetEvent(false);
            m_EventSendThreadStopped = new ManualResetEvent(false);
           
            // Both the send loop and the watchdog begin here, before any Connect call. Until the
            // device is marked connected, the send thread dequeues nothing and the watchdog queues
            // nothing.
            StartSendThread();
            StartWatchdogTimer();
        }

        private void StartWatchdogTimer()
        {
             // The first tick fires immediately and then every 2000 ms, on thread-pool threads.
             WatchdogTimer = new System.Threading.Timer(WatchdogTimerTick, null, 0, 2000);
        } 

        /// <summary>
        /// This timer is used to periodically request configuration and settings from the device
        /// </summary>
        /// <param name="state"></param>
        private void WatchdogTimerTick(object state)
        {
            // Simulation mode never polls, so the timer queues no commands.
            if (m_SimulationMode) return;

            // If there is any requests on the queue, don't process the watchdog tick, just return
            if (mSendMessageQueue.Count > 0) return;
            lock (mSendMessageQueue)
                foreach (string item in mSendMessageQueue)
                {
                    if (item.Contains("RRT"))
                        return;
                }

            if (mCyclopsData == null) 
                return;
        
            // At most one request is queued per tick, and only when the device is connected, no
            // reply is outstanding and no remote trigger is running. The send thread's
            // IsWaitingResponse gate then spaces the requests apart.
            if ((mCyclopsData.IsConnected) && (!IsWaitingResponse) && (!IsRemoteTriggerInProgress))
            {
                // On first watchdog tick, only retrieve basic configuration
                if (mIsFirstWatchdogTick)
                {
                    // The first qualifying tick queues RIF and, for L-type devices, REW and every
                    // route info request. The return skips the counter increment, so the next
                    // qualifying tick starts at case 0.
                    GetCyclopsConfiguration();
                    mIsFirstWatchdogTick = false;
                    return;
                }
                else
                {
                    // Rotation for an L-type device: 0 RIF, 1 REW, 2 to 5 route info 1 to 4, 6 to
                    // 10 route info 5 to 9. Setting the counter to 0 inside a case is followed by
                    // the increment below, so the next tick runs case 1, not case 0. For a
                    // four-route device the steps after case 5 are therefore 6 (reset), then 1, 2,
                    // 3 and so on.
                    switch (m_WatchdogCycleCount)
                    {
                        case 0:
                            ReadCyclopsInformation();
                            break;
                        case 1:
                            if (mCyclopsData.IsCyclopsLType)
                                ReadCyclopsEmissivityWindow();
                            else
                                m_WatchdogCycleCount = 0;
                            break;
                        case 2:
                            if (mCyclopsData.IsCyclopsLType) 
                                GetCyclopsRouteInfo(1);
                            break;
                        case 3:
                            if (mCyclopsData.IsCyclopsLType)
                                GetCyclopsRouteInfo(2);
                            break;
                        case 4:
                            if (mCyclopsData.IsCyclopsLType)
                                GetCyclopsRouteInfo(3);
                            break;
                        case 5:
                            if (mCyclopsData.IsCyclopsLType)
                                GetCyclopsRouteInfo(4);
                            break;
                        case 6:
                            if (!mCyclopsData.CyclopsSupports9Routes)
                                m_WatchdogCycleCount = 0;
                            else if (mCyclopsData.IsCyclopsLType)
                                GetCyclopsRouteInfo(5);
                            break;
                        case 7:
                            if (mCyclopsData.IsCyclopsLType )
                                GetCyclopsRouteInfo(6);
                            break;
                        case 8:
                            if (mCyclopsData.IsCyclopsLType)
                                GetCyclopsRouteInfo(7);
                            break;
                        case 9:
                            if (mCyclopsData.IsCyclopsLType)
                                GetCyclopsRouteInfo(8);
                            break;
                        case 10:
                            if (mCyclopsData.IsCyclopsLType)
                                GetCyclopsRouteInfo(9);
                            m_WatchdogCycleCount = 0;
                            break;
                        default:
                            m_WatchdogCycleCount = 0;
                            break;
                    }
                }
            }
            // The increment runs on every tick that gets this far, including ticks while
            // disconnected or waiting for a reply. A step whose tick found a reply outstanding is
            // passed over rather than retried, and while disconnected the counter can climb past
            // 10 until the default case resets it.
            m_WatchdogCycleCount++;
        }
        #endregion Constructors


        private void BeginDiscoverDevices()
        {
            // Starts a background scan on a new thread and returns at once; nothing from that scan
            // is stored.
            StartSearchThread();
        }

        public List<string> DiscoverBTDevices()
        {
            List<string> BT_DeviceList = new List<string>();
            // A blocking scan of up to 255 devices. The array is kept so that Connect can find the
            // device whose name the caller picked.
            m_DevicesDiscovered = m_BtClient.DiscoverDevices(255, true, true, true, false);
            foreach (BluetoothDeviceInfo item in m_DevicesDiscovered)
            {
                // Only names containing "Cyclops" are offered. Each gets the prefix "Bluetooth ",
                // so that Connect can tell the link type and rebuild the exact string to compare.
                if (item.DeviceName.Contains("Cyclops"))
                {
                    string deviceName = "Bluetooth " + item.DeviceName;
                    BT_DeviceList.Add(deviceName);
                }
            }
            return BT_DeviceList;
        }

        public String DiscoverSerialDevices()
        {
            // Connect later takes the second space-separated word of the returned text as the
            // port, so "USB COM3" opens COM3. An empty search result gives an empty string rather
            // than a bare prefix.
            string serialPorts = mSerialComms.SearchCommsPorts();
            if (serialPorts.Length > 0)
                return "USB " + serialPorts;
            else
                return "";
        }

        /// <summary>
        /// Connect to a Cyclops device using supplied device name
        /// </summary>
        /// <param name="deviceName">Name of the device, as returned by the discovery methods</param>
        public bool Connect(string deviceName)
        {
            // Bluetooth connects need a prior DiscoverBTDevices call. Serial connects pass the
            // word after the first space to ConnectToSerialDevice.
            bool result = false;
            // For a serial name such as "USB COM3" the port ends up in index 1, so the name must
            // contain a space before the port.
            string[] splitString = deviceName.Split(' ');
            // Set the IsConnected flag to false until we have connected and received a message from 
            //  the device
            mCyclopsData.IsConnected = false;

            // Check to see if it is a Bluetooth device or USB (Serial) device
            if (deviceName.Contains("Bluetooth"))
            {
                // Needs a prior DiscoverBTDevices call to fill m_DevicesDiscovered. A connect
                // failure is swallowed inside ConnectToBTDevice, so true here only means the name
                // matched.
                foreach (BluetoothDeviceInfo bDevice in m_DevicesDiscovered)
                {
                    if ("Bluetooth " + bDevice.DeviceName == deviceName)
                    {
                        ConnectToBTDevice(bDevice);
                        result = true;
                        mCyclopsData.ConnectionType = ConnectionTypes.Bluetooth;
                        break;
                    }
                }
            }
            else
            {
                mSerialComms.ConnectToSerialDevice(splitString[1]);
                result = true;
                mCyclopsData.ConnectionType = ConnectionTypes.Serial;

                // Serial connections are marked connected at once. For Bluetooth, IsConnected
                // turns true only when the receive thread gets its first bytes or a heartbeat
                // arrives.
                mCyclopsData.IsConnected = result;
            }

            // False only when no discovered Bluetooth name matched; the serial branch returns true
            // unless ConnectToSerialDevice throws.
            return result;
        }

        /// <summary>
        /// Call Bluetooth device selector to search the available BT devices and save connection
        /// </summary>
        public void ShowBluetoothSettingsDialog()
        {
            // Shows the modal InTheHand device picker, listing unknown, remembered and
            // authenticated devices; this method does not read back which device was chosen.
            SelectBluetoothDeviceDialog devDialog = new SelectBluetoothDeviceDialog();
            devDialog.ShowUnknown = true;
            devDialog.ShowRemembered = true;
            devDialog.ShowAuthenticated = true;
            devDialog.ShowDialog();
        }

        /// <summary>
        /// Use simulator mode without a device present.
        /// </summary>
        public void SetSimulationMode()
        {
            // Afterwards the watchdog stops polling, every command method sleeps 500 ms and
            // returns without sending, and RemoteTrigger produces a synthetic reading. It must run
            // after mCyclopsData exists.
            m_SimulationMode = true;
            // Set IsCyclopsLType to true
            mCyclopsData.IsCyclopsLType = true;
            // Set type to C100
            mCyclopsData.CyclopsType = CyclopsTypes.C100;
            // Set connection flag
            mCyclopsData.IsConnected = true;
        }

        /// <summary>
        /// Closes the links, signals both threads to stop and waits up to one second for each. It
        /// returns even if they have not finished.
        /// </summary>
        public void Dispose()
        {
            // A read that is blocked on a link closed here ends with an exception. The receive
            // loop catches it and then reaches its stop check.
            if (m_BtClient != null)
                m_BtClient.Dispose();
            if (m_BTClient != null)
                m_BTClient.Dispose();
            if (mSerialComms != null)
                mSerialComms.ClosePort();
            if (WatchdogTimer != null)
                WatchdogTimer.Dispose();

            // Each wait is capped at one second; if a thread has not reached its stop check by
            // then, Dispose returns while that thread is still running.
            m_EventStopSendThread.Set();
            m_EventSendThreadStopped.WaitOne(1000);
            m_EventStopReadThread.Set();
            m_EventReadThreadStopped.WaitOne(1000);
        }

        /// <summary>
        /// The finalizer releases only the discovery client and the timer; it does not signal the
        /// threads.
        /// </summary>
        ~CyclopsDevice()
        {
            if (m_BtClient != null)
            {
                m_BtClient.Dispose();
            }
            if (WatchdogTimer != null)
                WatchdogTimer.Dispose();
        }
        internal void SimTriggerPress()
        {
            // Runs the synthetic reply through HandleMessage on the caller's thread, so
            // NewDataEvent fires synchronously from RemoteTrigger.
            HandleMessage(SimulateDataResponse());
        }
        internal String SimulateDataResponse()
        {
            // Produces a whole number from 500 to 599, formatted with one decimal, e.g. 537 gives
            // "BHCI+537.0". The five characters after '+' pass HandleMessage's len > 4 test, and
            // every value in this range lies inside its 100 to 6000 recording window.
            Random rand = new Random();

            float temperature = (float)rand.Next(500, 600);
            string value = temperature.ToString("f1", CultureInfo.InvariantCulture);
            return "BHCI+" + value;

        }

        #region Private Methods
        /// <summary>
        /// Handle a connect request to a bluetooth device
        /// </summary>
        /// <param name="devInfo"></param>
        private void ConnectToBTDevice(BluetoothDeviceInfo devInfo)
        {
            // Connects to the RFCOMM serial-port service of the chosen device after setting a PIN.
            // The "*" is only queued; the send thread writes it once the receive thread, started
            // next on the client's stream, has marked the device connected. Any failure here is
            // swallowed, and then no receive thread is started.
            BluetoothAddress ba = devInfo.DeviceAddress;            
            Guid serviceClass = BluetoothService.SerialPort;
            BluetoothEndPoint bep = new BluetoothEndPoint(ba, serviceClass);
            try
            {
                if (m_BTClient == null)
                {
                    m_BTClient = new BluetoothClient();
                }
                
                m_BTClient.SetPin("0000");
                m_BTClient.Connect(bep);
                SendMessage("*");
                StartReceiveThread(m_BTClient.GetStream());
            }
            catch (Exception)
            {
            }
        }

        #region Bluetooth Tx/Rx Functions
        /// <summary>
        /// Start the bluetooth receive thread to begin looking for data from the connected device
        /// </summary>
        /// <param name="rxstream">Steam to read from</param>
        private void StartReceiveThread(Stream rxstream)
        {
            // Storing the stream before the thread starts makes the same stream the target of
            // SendMessageNow.
            mCommuncationsStream = rxstream;
            m_RxThread = new Thread(() => ReceiveThreadFunction(rxstream));
            m_RxThread.Name = "Rx Thread";
            m_RxThread.Start();
        }

        /// <summary>
        /// Thread to read data from the device.
        /// </summary>
        /// <param name="peerStream"></param>
        private void ReceiveThreadFunction(Stream peerStream)
        {
            // Loops until the stop event is set: it reads, appends the decoded text to tempBuff,
            // splits off complete lines, and routes each one to HandleMessage and, during a
            // download, to the memory cache. Each pass ends with a stop check and a 10 ms sleep.
            int recvd = 0;
            int rxByts = 0;
            int buffSize = m_rxbuff.Length;
            // With a 5000 ms timeout, a quiet link makes Read throw. The catch turns that into a
            // zero-byte pass, so the loop still reaches its stop check every few seconds.
            if(peerStream.CanTimeout)
                peerStream.ReadTimeout = 5000;
            // Text received so far that has not yet been split into lines.
            string tempBuff = string.Empty;
            // Text after the last CRLF: the start of a line whose rest comes in a later read.
            string nextLine = string.Empty;
            // Lives for the whole thread, so a seconds-post state set in one batch carries over
            // into later reads.
            bool mLoggerIsInSecondsPostMode = false;

            while (true)
            {
                try
                {
                    if (peerStream.CanRead)
                    {
                        // Read some data from the peerstream into the buffer
                        recvd = peerStream.Read(m_rxbuff, 0, buffSize);
                    }
                    else
                    {
                        recvd = 0;
                    }
                }
                catch (Exception)
                {
                    rxByts = 0;
                    recvd = 0;
                }
                finally
                {

                }
                // If we have received data process it
                if (recvd > 0)
                {
                    // Indicate to the device that there is a connection
                    if (!mCyclopsData.IsConnected)
                    {
                        // Any received byte counts as proof of a live link; for Bluetooth, this is
                        // what lets the send thread start dequeuing.
                        mCyclopsData.IsConnected = true;
                    }
                    
                    // Keep track of the number of bytes we have received
                    rxByts = rxByts + recvd;
                    try
                    {
                        // Each read is decoded on its own with Encoding.Default and appended, so a
                        // line that arrives over several reads is joined here.
                        tempBuff += Encoding.Default.GetString(m_rxbuff, 0, recvd);
                    }
                    catch (Exception)
                    {
                        rxByts = 0;
                        recvd = 0;
                    }
                    // If there is a complete message, process it.
                    if (tempBuff.Contains("\r\n"))
                    {
                        // Logs the raw batch to the console, with the CRLF-NUL separators shown as
                        // spaces.
                        Console.WriteLine("Rx Message: " + tempBuff.Replace("\r\n\0", "   "));

                        // Lines end in CRLF, sometimes followed by a NUL. Both forms are split on,
                        // and empty pieces are dropped, so back-to-back terminators yield no empty
                        // messages. Only the complete lines are split; the rest waits in nextLine.
                        nextLine = tempBuff.Substring(tempBuff.LastIndexOf("\r\n") + 2);
                        // Example: tempBuff "AB\r\nCD\r\n\0EF" leaves nextLine "\0EF" and splits
                        // "AB\r\nCD\r\n" into "AB" and "CD". The NUL stays at the front of
                        // nextLine until its line completes.
                        string[] splitMsgs = tempBuff.Substring(0, tempBuff.Length - nextLine.Length).Split(new string[]{"\r\n\0", "\r\n"},StringSplitOptions.RemoveEmptyEntries);

                        for (int j = 0; j < splitMsgs.Length; j++)
                        {
                            // Strips leading NULs left over from the "\r\n\0" form, e.g. "\0EF"
                            // becomes "EF".
                            while (splitMsgs[j].StartsWith("\0", StringComparison.Ordinal))
                            {
                                splitMsgs[j] = splitMsgs[j].Remove(0, 1);
                            }
                        }

                        // Counts the lines this batch added to mLoggerMemoryCache, so that a short
                        // seconds-post line can take exactly those back out.
                        int _logMessagesReceived = 0;

                        for (int i = 0; i < splitMsgs.Length; i++)
                        {
                            // Each line looks one ahead: when the next line starts with "P", the
                            // pair is treated as a seconds-post reading.
                            string item = splitMsgs[i];
                            #region handle secPost messages
                            //if this is on, check to see if next message is a secpost message and if so combine them
 
                            if (splitMsgs.Length > 1 && splitMsgs.Length > i + 1 && splitMsgs[i + 1].Length > 0  && splitMsgs[i + 1].StartsWith("P"))
                            {
                                //if it is a short secPost we need to process it, copy it into one mLogger message.
                                if (splitMsgs[i + 1].Length < 68)
                                {
                                    // A "P" line under 68 characters removes this batch's cached
                                    // lines and starts seconds-post mode. That mode stops
                                    // HandleMessage and caching for the rest of the batch and
                                    // keeps tempBuff from being trimmed.
                                    mLoggerIsInSecondsPostMode = true;
                                    mLoggerMemoryCache.RemoveRange(mLoggerMemoryCache.Count - _logMessagesReceived, _logMessagesReceived);
                                }
                                else 
                                {
                                    // A "P" line of 68 characters or more is joined to the current
                                    // line with the "\r\n\0" separator and consumed through i++.
                                    // HandleMessage then sees both as one message whose second
                                    // line carries the P/A/V statistics.
                                    mLoggerIsInSecondsPostMode = false;
                                    if (i + 1 < splitMsgs.Length)
                                    {
                                        item += "\r\n\0" + splitMsgs[i + 1];
                                        i++;
                                    }
                                }
                            }

                            // Nothing is handled in seconds-post mode; the mode ends only when a
                            // later line is followed by a "P" line of 68 characters or more.
                            if (!mLoggerIsInSecondsPostMode)
                            {
                                // Handle the incoming message
                                HandleMessage(item);
                            }
                            
                            // HandleMessage runs first, so an "RL"/"RRT" reply that starts or ends
                            // a download is not cached, since it starts with R. What gets cached
                            // are the other lines longer than one character that arrive while the
                            // flag is set.
                            if (m_LoggerMemoryDownloadInProgress &&
                                !item.StartsWith("R") &&
                                !item.StartsWith("\0", StringComparison.Ordinal) && 
                                (item.Length > 1 && !mLoggerIsInSecondsPostMode))
                            {
                                _logMessagesReceived++;
                                mLoggerMemoryCache.Add(item);
                            }

                            #endregion handle secPost messages
                        }
                    }
                    // Clear buffer
                    if (tempBuff.Contains("\r\n"))
                    {
                        // The buffer is cleared only after a batch with a complete line; a partial
                        // line keeps adding to tempBuff.
                        Array.Clear(m_rxbuff, 0, m_rxbuff.Length);
                        rxByts = 0;
                        // In seconds-post mode tempBuff is not trimmed, so the same complete lines
                        // are split again together with the next read's data.
                        if (!mLoggerIsInSecondsPostMode)
                        {
                            tempBuff = nextLine;
                        }
                        // A complete line releases the send thread, except while a route delete is
                        // pending. HandleMessage has already run for this batch, so a 'D','R'
                        // reply containing X in it clears the pending flag in time for this check.
                        if (!IsDeleteRouteInProg)
                        {
                            IsWaitingResponse = false;
                        }
                    }
                }
                // Check for signal to terminate thread
                if (m_EventStopReadThread.WaitOne(0, true))
                {
                    // Reached when the non-blocking poll of the stop event succeeds; Dispose waits
                    // on this signal for up to one second.
                    m_EventReadThreadStopped.Set();
                    return;
                }
                Thread.Sleep(10);
            }
        }

        /// <summary>
        /// Handles received messages from the device and passes out processed
        /// data to appropriate event handlers.
        /// </summary>
        /// <param name="resp">Message string to process</param>
        private void HandleMessage(string resp)
        {
            // Parses one trimmed line. It handles download control (RL/RRT), acknowledgements
            // during downloads, model-letter data and settings messages, and 'R' configuration
            // replies. Parse failures in the data path are acknowledged with "*" and dropped.
            CyclopsCode type = CyclopsCode.C055;
            PacketCode pCode = PacketCode.Heartbeat;
            DataCode dCode = DataCode.Instant;
            bool isInfoResponse = false;
            bool isAdvancedData = false;
            double tempVal = 0;
            float emiss = -1;
            DateTime measurementDateTime = new DateTime();

            NumberStyles numStyle = NumberStyles.Number;
            // Numbers are parsed with en-GB rules: '.' is the decimal point and ',' groups
            // thousands under NumberStyles.Number, so "1,234.5" reads as 1234.5 whatever the
            // machine's culture.
            CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture("en-GB");

            // Taken before trimming, so the dispatch and the fixed-position reads below use the
            // raw characters: a reply that begins with '?' or whitespace falls to the default case
            // even though resp itself is cleaned.
            char[] respCharArray = resp.ToCharArray();

            resp = resp.Trim();
            resp = resp.TrimStart('?');
            string trimIndicator = "\0";
            while (resp.StartsWith(trimIndicator, StringComparison.Ordinal))
                resp = resp.Remove(resp.IndexOf(trimIndicator), trimIndicator.Length);

            // Splits on both commas and spaces, so "RL 12" and "RL,12" both give the count in
            // index 1.
            string[] spaceSplit = resp.Split(new char[] { ',', ' ' });

            // Ignore very small less than 2 character messages
            if (resp.Length <= 1) 
                return;

            // RL replies, and anything containing RRT, control logger downloads. During a download
            // such a line ends it: the cache is parsed, then cleared, and the flag drops.
            // Otherwise the second token is the number of lines to follow; a positive count starts
            // a download, while zero or an unparsable count clears the stored results and raises
            // MemoryDownloadCompleted at once.
            if (resp.StartsWith("RL") ||
                resp.Contains("RRT"))
            {
                if (m_LoggerMemoryDownloadInProgress)
                {
                    mCyclopsData.ProgressCount = 0;
                    HandleLoggerDownloadCacheData();
                    mLoggerMemoryCache.Clear();
                    m_LoggerMemoryDownloadInProgress = false;
                }
                else
                {
                    // With no second token, ProgressCount keeps its previous value, and that value
                    // then decides the branch below.
                    if (spaceSplit.Length > 1)
                    {
                        int count = 0;
                        // Make sure conversion to Integer is successful
                        if (int.TryParse(spaceSplit[1], numStyle, cultureInfo, out count))
                        {
                            // Save device counter information
                            mCyclopsData.ProgressCount = count;
                        }
                        else
                        {
                            mCyclopsData.ProgressCount = 0;
                        }
                    }
                    // Example: "RL 12" sets ProgressCount to 12 and starts caching; "RL 0" ends
                    // the exchange immediately with empty results.
                    if (mCyclopsData.ProgressCount > 0)
                    {
                        //we need to load and store these measurements.
                        m_LoggerMemoryDownloadInProgress = true;

                    }
                    else
                    {
                        //this happens only when the device has finished responding to an RRT request.
                        mLoggerMemoryCache.Clear();
                        Array.Clear(mCyclopsStoredData, 0, mCyclopsStoredData.Length);
                        if (MemoryDownloadCompleted != null)
                            MemoryDownloadCompleted();
                    }
                }
                return;
            }

            // Every other line during a download is only counted down and acknowledged; the
            // receive thread caches it for HandleLoggerDownloadCacheData. The queued "*" waits
            // until the send thread, which holds off during downloads, resumes.
            if (m_LoggerMemoryDownloadInProgress)
            {
                if (mCyclopsData.ProgressCount > 0)
                {
                    mCyclopsData.ProgressCount--;
                }
                SendMessage("*");
                return;
            }

            // Without a Bluetooth client, lines starting with "AT" are acknowledged and otherwise
            // ignored.
            if (m_BTClient == null && resp.StartsWith("AT"))
            {
                SendMessage("*");
                return;
            }

            Debug.WriteLine("Handle Message = " + resp);
            // If not a ready message, process the received data
            switch (respCharArray[0])
            {
                // The first character picks the reply family: a model letter (B, D, J, Q) marks a
                // temperature or settings message, and 'R' marks a reply to an R-command.
                case 'B':
                case 'D':
                case 'J':
                case 'Q':
                    {
                        #region Basic Configuration Data
                        bool processMessage = true;

                        if (m_LoggerMemoryDownloadInProgress && mCyclopsData.ProgressCount > 0)
                        {
                            mCyclopsData.ProgressCount--;
                        }

                        #region If meltmaster

                        // 'D' is shared with the Meltmaster. DM is ignored. DT tracks the remote
                        // trigger, where X ends it and releases the send thread. DR ends a pending
                        // route delete when it contains X. Any other D message sets IsMeltmaster
                        // and is parsed as data.
                        if (respCharArray[0] == 'D')
                        {
                            switch (respCharArray[1])
                            {
                                case 'M':
                                    processMessage = false;
                                    break;
                                case 'T':
                                    if (resp.Contains("X"))
                                    {
                                        IsWaitingResponse = false;
                                        IsRemoteTriggerInProgress = false;
                                    }
                                    else
                                    {
                                        IsRemoteTriggerInProgress = true;
                                    }
                                    processMessage = false;
                                    break;
                                case 'R':
                                    if (resp.Contains("X"))
                                    {
                                        IsDeleteRouteInProg = false;
                                    }
                                    processMessage = false;
                                    break;
                                default:
                                    if (!mCyclopsData.IsMeltmaster)
                                    {
                                        mCyclopsData.IsMeltmaster = true;
                                    }
                                    break;
                            }
                        }
                        #endregion If meltmaster

                        if (processMessage)
                        {
                            #region Put Data into CyclopsData Structure
                            // Try to convert the message into structured response format
                            try
                            {
                                // Header layout by position: model, packet code, unit letter, data
                                // code, then a value after '+'. Enum casts accept any character,
                                // so an unknown letter gives an unnamed value rather than an
                                // error. A message shorter than four characters throws here, and
                                // the catch acknowledges and drops it; the units are stored even
                                // if later parsing fails.
                                type = (CyclopsCode)respCharArray[0];
                                pCode = (PacketCode)respCharArray[1];
                                mCyclopsData.CyclopsTemperatureUnits = (TemperatureUnits)respCharArray[2];
                                // -1 when there is no '+'; the measurement branch below needs a
                                // positive position.
                                int pos = resp.IndexOf('+');
                                dCode = (DataCode)respCharArray[3];


                                // Window message: "off" anywhere makes it an info reply. Otherwise
                                // the text after '+' is parsed and stored only if it is longer
                                // than four characters, e.g. "+0.950" yields "0.950" and sets
                                // WindowCompensation to 0.95, while "+0.95" is parsed but
                                // discarded.
                                if (dCode == DataCode.Window)
                                {
                                    if (resp.ToLower().Contains("off"))
                                    {
                                        isInfoResponse = true;
                                    }
                                    else
                                    {
                                        pos++;
                                        int len = resp.Length - pos;
                                        float windowTemp = 0.0f;
                                        // Window temp in data messages has been divided by 1000 so it is valid
                                        if (float.TryParse(resp.Substring(pos, len), numStyle, cultureInfo, out windowTemp))
                                        {
                                            if (len > 4)
                                                mCyclopsData.WindowCompensation = windowTemp;
                                        }

                                        // Classic (non-L) devices also reset their statistics
                                        // after a window message.
                                        if (!mCyclopsData.IsCyclopsLType)
                                            mCyclopsData.ResetStatsOnTriggerRelease = true;
                                    }
                                }
                                // Emissivity replies never reach the measurement path. The stored
                                // value follows the same rule of more than four characters after
                                // '+'.
                                if (dCode == DataCode.Emissivity)
                                {
                                    isInfoResponse = true;
                                    pos++;
                                    int len = resp.Length - pos;
                                    float emissTemp = 0.0f;
                                    // Emissivity temp in data messages has been divided by 100, so it is valid
                                    if (float.TryParse(resp.Substring(pos, len), numStyle, cultureInfo, out emissTemp))
                                    {
                                        if (len > 4)
                                            mCyclopsData.Emissivity = emissTemp;
                                    }
                                }
                                // Measurement path: it needs a '+' with something after it;
                                // otherwise the message is acknowledged and dropped.
                                if (!isInfoResponse && pCode != PacketCode.Heartbeat)
                                {
                                    if (pos > 0)
                                    {
                                        pos++;
                                        int len = resp.Length - pos;
                                        string testRead = resp.Substring(pos, len);
                                        // An underscore anywhere in the value marks an
                                        // out-of-range reading; the flag is cleared again at the
                                        // end of every parsed data message.
                                        if (testRead.Contains("_"))
                                        {
                                            mCyclopsData.IsOutOfRange = true;
                                        }
                                        // More than 20 characters after '+' means an advanced
                                        // reading. Line one holds the instant temperature, and
                                        // line two, joined by the receive thread from a "P" line,
                                        // holds Max after P, Mean after A and Min after V,
                                        // followed by a timestamp and an emissivity at fixed
                                        // offsets from V.
                                        if (len > 20 && !m_LoggerMemoryDownloadInProgress)
                                        {
                                            isAdvancedData = true;
                                            string[] lineSplitArr = new string[] { "\r\n" };
                                            string[] measure = testRead.Split(lineSplitArr, StringSplitOptions.RemoveEmptyEntries);
                                            string temperature = measure[0];
                                            if (double.TryParse(temperature, numStyle, cultureInfo, out tempVal) && len > 4)
                                            {
                                                if (mCyclopsData.IsOutOfRange)
                                                    mCyclopsData.IsOutOfRange = false;
                                            }
                                            else
                                            {
                                                SendMessage("*");
                                                return;
                                            }
                                            int pIndex = measure[1].IndexOf("P");
                                            int aIndex = measure[1].IndexOf("A");
                                            int vIndex = measure[1].IndexOf("V");
                                            if (pIndex != -1 && aIndex != -1 && vIndex != -1)
                                            {
                                                double statValue = 0;
                                                // Statistics without a decimal point are in tenths:
                                                // "12345" becomes 1234.5, while "1234.5" is taken as
                                                // it is. The same rule applies to Mean and Min
                                                // below.
                                                string val = measure[1].Substring(pIndex + 1, aIndex - pIndex - 1);
                                                if (double.TryParse(val, numStyle, cultureInfo, out statValue))
                                                {
                                                    if (val.Contains("."))
                                                        mCyclopsData.Maximum = statValue;
                                                    else
                                                        mCyclopsData.Maximum = statValue / 10;
                                                }
                                                val = measure[1].Substring(aIndex + 1, vIndex - aIndex - 1);
                                                if (double.TryParse(val, numStyle, cultureInfo, out statValue))
                                                {
                                                    if (val.Contains("."))
                                                        mCyclopsData.Mean = statValue;
                                                    else
                                                        mCyclopsData.Mean = statValue / 10;
                                                }
                                                val = measure[1].Substring(vIndex + 1, 6);
                                                if (double.TryParse(val, numStyle, cultureInfo, out statValue))
                                                {
                                                    if (val.Contains("."))
                                                        mCyclopsData.Minimum = statValue;
                                                    else
                                                        mCyclopsData.Minimum = statValue / 10;
                                                }
                                                // The 16 characters from V+7 hold time and date with
                                                // no gap between them, "HH:mm:ssdd/MM/yy". Inserting
                                                // a space 8 characters from the end gives the
                                                // ParseExact format. A bad timestamp leaves
                                                // measurementDateTime at its default, which is later
                                                // replaced by DateTime.Now.
                                                val = measure[1].Substring(vIndex + 7, 16);
                                                val = val.Insert(val.Length - 8, " ");
                                                try
                                                {
                                                    measurementDateTime = DateTime.ParseExact(val, "HH:mm:ss dd/MM/yy", CultureInfo.InvariantCulture);
                                                }
                                                catch (Exception)
                                                {
                                                }
                                                val = measure[1].Substring(vIndex + 23, 4);
                                                float tempEmiss = -1;
                                                if (float.TryParse(val, numStyle, cultureInfo, out tempEmiss))
                                                {
                                                    emiss = tempEmiss;
                                                }
                                                // Remaining fields (window transmission, slot and memory info) are not used for live data
                                                val = measure[1].Substring(vIndex + 27, 5);
                                                // Besides reading, these Substring calls require
                                                // measure[1] to reach V+43 characters. A shorter
                                                // line throws, and the catch acknowledges and drops
                                                // the whole message.
                                                val = measure[1].Substring(vIndex + 32, 1);
                                                val = measure[1].Substring(vIndex + 33, 4);
                                                val = measure[1].Substring(vIndex + 37, 1);
                                                val = measure[1].Substring(vIndex + 38, 5);
                                            }
                                            else
                                            {
                                                SendMessage("*");
                                                return;
                                            }
                                        }
                                        else if (pCode != PacketCode.Heartbeat && dCode != DataCode.Emissivity && dCode != DataCode.Window)
                                        {
                                            // Plain reading: an out-of-range value zeroes the
                                            // statistics. Otherwise the whole text after '+' must
                                            // parse and be over four characters long. Peak, Valley
                                            // and Average replies set just that statistic, zero
                                            // the other two and clear tempVal, so the value
                                            // reaches RecordMeasurement through the statistic
                                            // rather than as an instant temperature.
                                            if (mCyclopsData.IsOutOfRange)
                                            {
                                                mCyclopsData.ResetStatistics();
                                                mCyclopsData.Maximum = 0;
                                                mCyclopsData.Minimum = 0;
                                                mCyclopsData.Mean = 0;
                                                tempVal = 0;
                                            }
                                            else
                                            {
                                                if (double.TryParse(testRead, numStyle, cultureInfo, out tempVal) && len > 4)
                                                {
                                                    if (mCyclopsData.IsOutOfRange)
                                                    {
                                                        mCyclopsData.IsOutOfRange = false;
                                                    }
                                                    switch (dCode)
                                                    {
                                                        case DataCode.Peak:
                                                            mCyclopsData.ResetStatistics();
                                                            mCyclopsData.Maximum = tempVal;
                                                            mCyclopsData.Minimum = 0;
                                                            mCyclopsData.Mean = 0;
                                                            tempVal = 0;
                                                            break;
                                                        case DataCode.Valley:
                                                            mCyclopsData.ResetStatistics();
                                                            mCyclopsData.Minimum = tempVal;
                                                            mCyclopsData.Maximum = 0;
                                                            mCyclopsData.Mean = 0;
                                                            tempVal = 0;
                                                            break;
                                                        case DataCode.Average:
                                                            mCyclopsData.ResetStatistics();
                                                            mCyclopsData.Maximum = 0;
                                                            mCyclopsData.Minimum = 0;
                                                            mCyclopsData.Mean = tempVal;
                                                            tempVal = 0;
                                                            break;
                                                        default:
                                                            break;
                                                    }

                                                }
                                                else
                                                {
                                                    SendMessage("*");
                                                    return;
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        SendMessage("*");
                                        return;
                                    }
                                }
                            }
                            catch
                            {
                                // Any exception from the fixed-position parsing lands here: the
                                // message is acknowledged and dropped, and fields written before
                                // the failure keep their new values.
                                SendMessage("*");
                                return;
                            }
                            #endregion Put Data into CyclopsData Structure

                            // _cType changes only when the model letter differs from the
                            // remembered model, so CyclopsType follows the latest data message.
                            if ((((_cType != CyclopsTypes.C055) && (type == CyclopsCode.C055)) ||
                                ((_cType != CyclopsTypes.C100) && (type == CyclopsCode.C100))) ||
                                ((_cType != CyclopsTypes.C390) && (type == CyclopsCode.C390))||
                                ((_cType != CyclopsTypes.C160) && (type == CyclopsCode.C160)))
                            {
                                // Check if we have received a different device type
                                switch (type)
                                {
                                    case CyclopsCode.C055:
                                        _cType = CyclopsTypes.C055;
                                        break;
                                    case CyclopsCode.C100:
                                        _cType = CyclopsTypes.C100;
                                        break;
                                    case CyclopsCode.C160:
                                        _cType = CyclopsTypes.C160;

                                        break;
                                    case CyclopsCode.C390:
                                        _cType = CyclopsTypes.C390;
                                        break;
                                    default:
                                        _cType = CyclopsTypes.Unknown;
                                        break;
                                }
                            }
                             if (mCyclopsData.CyclopsType !=_cType)
                             {
                                 mCyclopsData.CyclopsType = _cType;
                             }
                            
                            // Heartbeats are acknowledged and also count as proof of connection.
                            if (pCode == PacketCode.Heartbeat)
                            {
                                SendMessage("*");
                                if (!mCyclopsData.IsConnected)
                                {
                                    mCyclopsData.IsConnected = true;
                                }
                            }
                            // A ClassicHold resets NumClassicDataReadings below. A short one,
                            // under 20 characters, also flags the statistics to be reset after
                            // this message.
                            if (pCode == PacketCode.ClassicHold && !isAdvancedData)
                            {
                                // Reset stats if we get a message less than this length
                                if (resp.Length < 20)
                                    mCyclopsData.ResetStatsOnTriggerRelease = true;
                                SendMessage("*");
                            }
                            // Flag for J devices, where we want to reset stats when we hit trigger but we dont
                            //  get a classic hold command on release
                            if (pCode == PacketCode.AdvancedBurst &&
                                dCode == DataCode.Window &&
                                !isAdvancedData)
                            {
                                mCyclopsData.ResetStatsOnTriggerRelease = true;
                                SendMessage("*");
                            }

                            if (pCode == PacketCode.AdvancedPacket &&
                                dCode == DataCode.Window && 
                                !isAdvancedData)
                            {
                                mCyclopsData.ResetStatsOnTriggerRelease = true;
                                SendMessage("*");
                            }
                            // LType reset stuff
                            // Flag for LType devices, where we want to reset stats when we hit trigger but we dont
                            //  get a classic hold command on release
                            if (pCode == PacketCode.RouteData &&
                                dCode == DataCode.Window &&
                                !isAdvancedData)
                            {
                                mCyclopsData.ResetStatsOnTriggerRelease = true;
                                SendMessage("*");
                            }

                            if (pCode == PacketCode.ClassicData || pCode == PacketCode.AdvancedData || pCode == PacketCode.AdvancedBurst)
                            {
                                NumClassicDataReadings++;
                            }

                            // The first two data readings after each ClassicHold (count 1 and 2)
                            // set it to false and are not charted or added to the statistics.
                            var processMeasurement = true;
                            // Example: after a ClassicHold the counter is 0. The next two data
                            // packets make it 1 and 2 and are dropped, and the third, at 3, is
                            // processed.
                            if (NumClassicDataReadings <= 2)
                            {
                                if (pCode == PacketCode.ClassicData || pCode == PacketCode.AdvancedData || pCode == PacketCode.AdvancedBurst)
                                {
                                    processMeasurement = false;
                                }
                            }
                           

                            if (pCode == PacketCode.ClassicHold)
                            {
                                NumClassicDataReadings = 0;
                            }
                            
                            #region get data glue
                            if (pCode != PacketCode.Heartbeat &&
                            dCode != DataCode.Emissivity &&
                               dCode != DataCode.Window && processMeasurement)
                            {
                                double valToAdd=0;

                                // Only instant readings feed the running maximum, mean and
                                // minimum; Peak, Valley and Average replies already set their
                                // statistic during parsing.
                                if (dCode == DataCode.Instant)
                                {
                                    mCyclopsData.CalculateMax(tempVal);
                                    mCyclopsData.CalculateMean(tempVal);
                                    mCyclopsData.CalculateMin(tempVal);
                                }

                                PreviousMeasurementDateTime = measurementDateTime;
                                PreviousInstantTemp = tempVal;
                                PreviousMinimum = mCyclopsData.Minimum;
                                PreviousMean = mCyclopsData.Mean;
                                PreviousMaximum = mCyclopsData.Maximum;
                                PreviousEmissivity = emiss;


                                // The value tested against the range is the statistic that matches
                                // the data code, e.g. a Peak reply is judged by Maximum.
                                if (dCode == DataCode.Peak)
                                {
                                    valToAdd = mCyclopsData.Maximum;
                                }
                                else if (dCode == DataCode.Valley)
                                {
                                    valToAdd = mCyclopsData.Minimum;
                                }
                                else if (dCode == DataCode.Average)
                                {
                                    valToAdd = mCyclopsData.Mean;
                                }
                                else
                                {
                                    valToAdd = tempVal;
                                }

                                // Values must lie strictly between 100 and 6000, so 537.0 is
                                // recorded while 100.0 and 6000.0 are not. An out-of-range reading
                                // is recorded anyway, carrying its zeroed values.
                                if((valToAdd > 100 && valToAdd < 6000) || mCyclopsData.IsOutOfRange)
                                {
                                    if (measurementDateTime == DateTime.MinValue)
                                    {
                                        measurementDateTime = DateTime.Now;
                                    }

                                    if (processMessage ||
                                        isAdvancedData)
                                    {
                                        RecordMeasurement(
                                        measurementDateTime,
                                        tempVal,
                                        mCyclopsData.Minimum,
                                        mCyclopsData.Mean,
                                        mCyclopsData.Maximum,
                                        emiss,
                                        dCode,
                                        pCode);
                                    }
                                }
                            }

                            // The reset comes after recording, so the message that raised the flag
                            // is still charted with the old statistics.
                            if (mCyclopsData.ResetStatsOnTriggerRelease)
                            {
                                mCyclopsData.ResetStatistics();
                                mCyclopsData.ResetStatsOnTriggerRelease = false;
                            }
                            mCyclopsData.IsOutOfRange = false;
                            #endregion get data glue
                        }
                        #endregion Basic Configuration Data
                        break;
                    }
                case 'R':
                    {
                        #region L-Type Responses
                        // The first 'R' reply marks the device as L-type and queues the full
                        // configuration read, including REW and route info.
                        if (!mCyclopsData.IsCyclopsLType)
                        {
                            mCyclopsData.IsCyclopsLType = true;
                            GetCyclopsConfiguration();
                        }
                        switch (respCharArray[1])
                        {
                            // RIF reply, split on spaces and commas: the first letter of token 1
                            // is the model code, token 2 is the software version and token 3 is
                            // the calibration date.
                            case 'I':
                                // Device information: type, software version and calibration date
                                mCyclopsData.IsCyclopsLType = true;
                                if (spaceSplit.Length > 1)
                                {
                                    switch ((CyclopsCode)spaceSplit[1].ToCharArray()[0])
                                    {
                                        case CyclopsCode.C055:
                                            mCyclopsData.CyclopsType = CyclopsTypes.C055;
                                            break;
                                        case CyclopsCode.C100:
                                            mCyclopsData.CyclopsType = CyclopsTypes.C100;
                                            break;
                                        case CyclopsCode.C160:
                                            mCyclopsData.CyclopsType = CyclopsTypes.C160;
                                            break;
                                        case CyclopsCode.C390:
                                            mCyclopsData.CyclopsType = CyclopsTypes.C390;
                                            break;
                                        default:
                                            mCyclopsData.CyclopsType = CyclopsTypes.Unknown;
                                            break;
                                    }
                                }
                                else
                                {
                                    mCyclopsData.CyclopsType = CyclopsTypes.Unknown;
                                }
                                if (spaceSplit.Length > 2)
                                {
                                    mCyclopsData.SoftwareVersion = spaceSplit[2];
                                    // For versions starting with "L", the text after the L, with X
                                    // read as '.', decides route support. "L2X0" gives 2.0 and
                                    // turns nine routes on, while "L1X0" gives 1.0 and leaves the
                                    // flag as it was. A version without the L prefix turns it off.
                                    if (mCyclopsData.SoftwareVersion.StartsWith("L"))
                                    {
                                        float version = 0;
                                        if (float.TryParse(mCyclopsData.SoftwareVersion.Substring(1).Replace('X', '.'), numStyle, cultureInfo, out version) && version > 1)
                                        {
                                            mCyclopsData.CyclopsSupports9Routes = true;
                                        }
                                    }
                                    else
                                    {
                                        mCyclopsData.CyclopsSupports9Routes = false;
                                    }
                                }
                                if (spaceSplit.Length > 3)
                                    mCyclopsData.CalibrationDate = spaceSplit[3];
                                else
                                    mCyclopsData.CalibrationDate = "";
                                break;
                            // REW reply: emissivity comes in hundredths and window compensation in
                            // thousandths, parsed here with the current culture, so "95" becomes
                            // 0.95 and "950" becomes 0.95. A missing third token turns window
                            // compensation off.
                            case 'E':
                                // Emissivity and window compensation settings
                                if (spaceSplit.Length > 1)
                                {
                                    float emissivity = 0;
                                    if (float.TryParse(spaceSplit[1], out emissivity))
                                    {
                                        emissivity /= 100;
                                        if (emissivity != mCyclopsData.Emissivity)
                                            mCyclopsData.Emissivity = emissivity;
                                    }
                                }
                                if (spaceSplit.Length > 2)
                                {
                                    bool windowCompEnabled = spaceSplit[2] == "1";
                                    if (windowCompEnabled != mCyclopsData.IsWindowCompEnabled)
                                        mCyclopsData.IsWindowCompEnabled = windowCompEnabled;
                                }
                                else if (mCyclopsData.IsWindowCompEnabled)
                                {
                                    mCyclopsData.IsWindowCompEnabled = false;
                                }
                                if (spaceSplit.Length > 3)
                                {
                                    float windowComp = 0;
                                    if (float.TryParse(spaceSplit[3], out windowComp))
                                    {
                                        windowComp /= 1000;
                                        if (mCyclopsData.WindowCompensation != windowComp)
                                            mCyclopsData.WindowCompensation = windowComp;
                                    }
                                }
                                break;
                            // RRI reply: it needs 'I' as the third character, no "NONE" and at
                            // least three tokens. The route number is 1-based, so "RRI 3 NAME1"
                            // fills RouteID3, while a number that fails to parse leaves the index
                            // at 0 and fills RouteID1. Names of four characters or fewer are
                            // ignored, and because spaces split tokens, only the first word of a
                            // name is kept.
                            case 'R':
                                // Route information
                                if (respCharArray.Length > 2 &&
                                    respCharArray[2] == 'I' &&
                                    !resp.Contains("NONE") &&
                                    spaceSplit.Length > 2)
                                {
                                    int routeIndex = 0;
                                    if (int.TryParse(spaceSplit[1], out routeIndex))
                                        routeIndex--;
                                    if (spaceSplit[2].Length > 4)
                                    {
                                        string routeName = spaceSplit[2];
                                        routeName = routeName.Replace("\r\n", "");
                                        routeName = routeName.TrimEnd(new char[] { ',', '.', ' ' });
                                        switch (routeIndex)
                                        {
                                            case 0:
                                                mCyclopsData.RouteID1 = routeName;
                                                break;
                                            case 1:
                                                mCyclopsData.RouteID2 = routeName;
                                                break;
                                            case 2:
                                                mCyclopsData.RouteID3 = routeName;
                                                break;
                                            case 3:
                                                mCyclopsData.RouteID4 = routeName;
                                                break;
                                            case 4:
                                                mCyclopsData.RouteID5 = routeName;
                                                break;
                                            case 5:
                                                mCyclopsData.RouteID6 = routeName;
                                                break;
                                            case 6:
                                                mCyclopsData.RouteID7 = routeName;
                                                break;
                                            case 7:
                                                mCyclopsData.RouteID8 = routeName;
                                                break;
                                            case 8:
                                                mCyclopsData.RouteID9 = routeName;
                                                break;
                                            default:
                                                break;
                                        }
                                    }
                                }
                                break;
                            default:
                                break;
                        }
                        #endregion L-Type Responses
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Parses every cached line of at least 80 characters into mCyclopsStoredData by fixed
        /// character positions. Each line has four header letters and a six-character value after
        /// '+', followed by P/A/V-tagged statistics or, when any of those letters is missing, a
        /// fixed tail. The write index advances only for accepted lines, so a rejected line's slot
        /// is nulled and reused by the next line. It ends by emptying the cache and raising
        /// MemoryDownloadCompleted.
        /// </summary>
        private void HandleLoggerDownloadCacheData()
        {
            int index = 0;
            Array.Clear(mCyclopsStoredData, 0, mCyclopsStoredData.Length);
            bool shouldProcess = true;
            NumberStyles numStyle = NumberStyles.Number;
            CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture("en-GB");
            foreach (var item in mLoggerMemoryCache)
            {
                // Stops at 10000 entries; any further cached lines are dropped.
                if (index >= mCyclopsStoredData.Length)
                {
                    break;
                }
                shouldProcess = true;
                // Lines under 80 characters are skipped without using a slot.
                if (item.Length < 80)
                {
                    shouldProcess = false;
                }
                else
                {
                    mCyclopsStoredData[index] = new CyclopsMeasurement();
                    int pos;
                    string val;
                    float tempVal;

                    #region SplitMessage

                    // The first character is the model code, read the same way as in
                    // HandleMessage.
                    switch ((CyclopsCode)item.Substring(0, 1).ToCharArray()[0])
                    {
                        case CyclopsCode.C100:
                            mCyclopsStoredData[index].CyclopsType = CyclopsTypes.C100;
                            break;
                        case CyclopsCode.C055:
                            mCyclopsStoredData[index].CyclopsType = CyclopsTypes.C055;
                            break;
                        case CyclopsCode.C390:
                            mCyclopsStoredData[index].CyclopsType = CyclopsTypes.C390;
                            break;
                        case CyclopsCode.C160:
                            mCyclopsStoredData[index].CyclopsType = CyclopsTypes.C160;
                            break;
                        default:
                            mCyclopsStoredData[index].CyclopsType = CyclopsTypes.Unknown;
                            break;
                    }

                    // Packet letter mapping; any letter not listed is read as ClassicData.
                    switch (item.Substring(1, 1))
                    {
                        case "H":
                            mCyclopsStoredData[index].ByteCode = PacketCode.ClassicHold;
                            break;
                        case "0":
                            mCyclopsStoredData[index].ByteCode = PacketCode.Heartbeat;
                            break;
                        case "C":
                            mCyclopsStoredData[index].ByteCode = PacketCode.ClassicData;
                            break;
                        case "1":
                            mCyclopsStoredData[index].ByteCode = PacketCode.AdvancedData;
                            break;
                        case "2":
                            mCyclopsStoredData[index].ByteCode = PacketCode.AdvancedPacket;
                            break;
                        case "3":
                            mCyclopsStoredData[index].ByteCode = PacketCode.AdvancedBurst;
                            break;
                        case "4":
                        case "5":
                            mCyclopsStoredData[index].ByteCode = PacketCode.RouteData;
                            break;
                        default:
                            mCyclopsStoredData[index].ByteCode = PacketCode.ClassicData;
                            break;
                    }

                    // An unknown unit letter falls back to the live device's current units.
                    switch ((TemperatureUnits)item.Substring(2, 1).ToCharArray()[0])
                    {
                        case TemperatureUnits.Celcius:
                            mCyclopsStoredData[index].TempUnits = TemperatureUnits.Celcius;
                            break;
                        case TemperatureUnits.Rankine:
                            mCyclopsStoredData[index].TempUnits = TemperatureUnits.Rankine;
                            break;
                        case TemperatureUnits.Kelvin:
                            mCyclopsStoredData[index].TempUnits = TemperatureUnits.Kelvin;
                            break;
                        case TemperatureUnits.Fahrenheit:
                            mCyclopsStoredData[index].TempUnits = TemperatureUnits.Fahrenheit;
                            break;
                        default:
                            mCyclopsStoredData[index].TempUnits = mCyclopsData.CyclopsTemperatureUnits;
                            break;
                    }

                    // Unknown data-code letters are stored as Instant.
                    switch ((DataCode)item.Substring(3, 1).ToCharArray()[0])
                    {
                        case DataCode.Emissivity:
                            mCyclopsStoredData[index].DataCode = DataCode.Emissivity;
                            break;
                        case DataCode.Window:
                            mCyclopsStoredData[index].DataCode = DataCode.Window;
                            break;
                        case DataCode.Instant:
                            mCyclopsStoredData[index].DataCode = DataCode.Instant;
                            break;
                        case DataCode.Peak:
                            mCyclopsStoredData[index].DataCode = DataCode.Peak;
                            break;
                        case DataCode.Valley:
                            mCyclopsStoredData[index].DataCode = DataCode.Valley;
                            break;
                        case DataCode.Average:
                            mCyclopsStoredData[index].DataCode = DataCode.Average;
                            break;
                        case DataCode.Statistic:
                            mCyclopsStoredData[index].DataCode = DataCode.Statistic;
                            break;
                        default:
                            mCyclopsStoredData[index].DataCode = DataCode.Instant;
                            break;
                    }

                    // Six characters after '+', such as "1234.5". With no '+', pos is 0 and the
                    // line's first six characters are tried instead; a failed parse stores 0.
                    pos = item.IndexOf("+") + 1;
                    val = pos + 6 <= item.Length ? item.Substring(pos, 6) : string.Empty;
                    if (float.TryParse(val, numStyle, cultureInfo, out tempVal))
                    {
                        mCyclopsStoredData[index].InstantTemp = tempVal;
                    }
                    else
                    {
                        mCyclopsStoredData[index].InstantTemp =0;
                    }
                    // Each position is one past its letter, or 0 when the letter is absent, so the
                    // offsets here are one less than the live parser's: vPos + 6 here equals V + 7
                    // there.
                    int pPos = item.IndexOf("P") + 1;
                    int aPos = item.IndexOf("A") + 1;
                    int vPos = item.IndexOf("V") + 1;

                    // Rejects a P/A/V layout whose letters are out of order, or whose line ends
                    // before vPos + 42, the end of the five-character slot number at vPos + 37.
                    if (pPos > 0 && aPos > 0 && vPos > 0 &&
                        (aPos <= pPos || vPos <= aPos || vPos + 42 > item.Length))
                    {
                        shouldProcess = false;
                        mCyclopsStoredData[index] = null;
                    }
                    else if (pPos > 0 && aPos > 0 && vPos > 0)
                    {
                        // Text between P and A: "P12345A" gives "12345" and a MaxTemp of 1234.5,
                        // since undotted statistics are tenths as in HandleMessage.
                        val = item.Substring(pPos, aPos - pPos - 1);
                        if (float.TryParse(val, numStyle, cultureInfo, out tempVal))
                        {
                            if (val.Contains("."))
                                mCyclopsStoredData[index].MaxTemp = tempVal;
                            else
                                mCyclopsStoredData[index].MaxTemp = tempVal / 10;
                        }
                        val = item.Substring(aPos, vPos - aPos - 1);
                        if (float.TryParse(val, numStyle, cultureInfo, out tempVal))
                        {
                            if (val.Contains("."))
                                mCyclopsStoredData[index].MeanTemp = tempVal;
                            else
                                mCyclopsStoredData[index].MeanTemp = tempVal / 10;
                        }
                        val = item.Substring(vPos, 6);
                        if (float.TryParse(val, numStyle, cultureInfo, out tempVal))
                        {
                            if (val.Contains("."))
                                mCyclopsStoredData[index].MinTemp = tempVal;
                            else
                                mCyclopsStoredData[index].MinTemp = tempVal / 10;
                        }
                        // Time and date are stored back to back; the inserted space makes
                        // "HH:mm:ssdd/MM/yy" match the format. A failed parse leaves the default
                        // time.
                        val = item.Substring(vPos + 6, 16);
                        val = val.Insert(val.Length - 8, " ");
                        try
                        {
                            DateTime measurementDateTime = DateTime.ParseExact(val, "HH:mm:ss dd/MM/yy", CultureInfo.InvariantCulture);
                            mCyclopsStoredData[index].MeasurementDateTime = measurementDateTime;
                        }
                        catch (Exception)
                        {
                        }
                        val = item.Substring(vPos + 22, 4);
                        if (float.TryParse(val, numStyle, cultureInfo, out tempVal))
                        {
                            mCyclopsStoredData[index].Emissivity = tempVal;
                        }
                        // Five-character window transmission, then a single '1' or other character
                        // for whether it is enabled.
                        val = item.Substring(vPos + 26, 5);
                        if (float.TryParse(val, numStyle, cultureInfo, out tempVal))
                        {
                            mCyclopsStoredData[index].WindowTransmission = tempVal;
                        }
                        val = item.Substring(vPos + 31, 1);
                        if (val == "1")
                        {
                            mCyclopsStoredData[index].WindowTransmissionEnabled = true;
                        }
                        else
                        {
                            mCyclopsStoredData[index].WindowTransmissionEnabled = false;
                        }
                        // The four-character slot id, a memory space digit and a five-digit slot
                        // number follow the emissivity and window fields.
                        val = item.Substring(vPos + 32, 4);
                        mCyclopsStoredData[index].SlotID = val;
                        val = item.Substring(vPos + 36, 1);
                        int tempNum = 0;
                        if(int.TryParse(val, numStyle, cultureInfo, out tempNum))
                        {
                            mCyclopsStoredData[index].CyclopsMemorySpace = tempNum;
                        }
                        val = item.Substring(vPos + 37, 5);
                        if (int.TryParse(val, numStyle, cultureInfo, out tempNum))
                        {
                            mCyclopsStoredData[index].CyclopsMemorySlotNumber = tempNum;
                        }
                        
                        // Memory space 0 shifts the slot number by one, e.g. a stored 4 becomes 5.
                        if (mCyclopsStoredData[index].CyclopsMemorySpace == 0)
                        {
                            mCyclopsStoredData[index].CyclopsMemorySlotNumber = mCyclopsStoredData[index].CyclopsMemorySlotNumber +1;
                        }
                    }
                    else
                    {
                        // Fallback when P, A or V is missing: the tail is read as if V had been
                        // found at a fixed place, so vPos 29 puts the slot id at characters 61 to
                        // 64. The 80-character minimum covers the furthest read, which ends at 71.
                        // Apart from the instant value, temperatures and time stay unset on this
                        // path.
                        vPos = 29;

                        val = item.Substring(vPos + 32, 4);
                        // A slot id containing this character pair rejects the entry and frees its
                        // slot.
                        if (val.Contains("ÿÿ"))
                        {
                            shouldProcess = false;
                            mCyclopsStoredData[index] = null;
                        }
                        else
                        {
                            mCyclopsStoredData[index].SlotID = val;
                            val = item.Substring(vPos + 22, 4);
                            if (float.TryParse(val, numStyle, cultureInfo, out tempVal))
                            {
                                mCyclopsStoredData[index].Emissivity = tempVal;
                            }
                            val = item.Substring(vPos + 26, 5);
                            if (float.TryParse(val, numStyle, cultureInfo, out tempVal))
                            {
                                mCyclopsStoredData[index].WindowTransmission = tempVal;
                            }
                            val = item.Substring(vPos + 31, 1);
                            if (val == "1")
                            {
                                mCyclopsStoredData[index].WindowTransmissionEnabled = true;
                            }
                            else
                            {
                                mCyclopsStoredData[index].WindowTransmissionEnabled = false;
                            }
                            val = item.Substring(vPos + 36, 1);
                            int tempNum = 0;
                            if (int.TryParse(val, numStyle, cultureInfo, out tempNum))
                            {
                                mCyclopsStoredData[index].CyclopsMemorySpace = tempNum;
                            }
                            val = item.Substring(vPos + 37, 5);
                            if (int.TryParse(val, numStyle, cultureInfo, out tempNum))
                            {
                                mCyclopsStoredData[index].CyclopsMemorySlotNumber = tempNum;
                            }

                            if (mCyclopsStoredData[index].CyclopsMemorySpace == 0)
                            {
                                mCyclopsStoredData[index].CyclopsMemorySlotNumber = mCyclopsStoredData[index].CyclopsMemorySlotNumber + 1;
                            }
                        }
                    }

                    #endregion SplitMessage
                    if (shouldProcess)
                    {
                        index++;
                    }
                }
            }
            // The cache is reset before listeners run, so MemoryDownloadCompleted handlers see
            // only mCyclopsStoredData.
            mLoggerMemoryCache.Clear();
            mDownloadCacheIndex = 0;

            if (MemoryDownloadCompleted != null)
                MemoryDownloadCompleted();
        }

        /// <summary>
        /// Packs the values into a CyclopsMeasurement and raises NewDataEvent synchronously on the
        /// calling thread, which for device data is the receive thread. A default DateTime is
        /// replaced by the current time, and -1 marks values the caller did not supply.
        /// </summary>
        private void RecordMeasurement(
            DateTime time, 
            double current, 
            double min = -1, 
            double mean = -1, 
            double max = -1, 
            float emiss = -1, 
            DataCode dCode = DataCode.Instant, 
            PacketCode PCode = PacketCode.ClassicData)
        {
            //this is what goes into memory to go to the chart
            CyclopsMeasurement data = new CyclopsMeasurement(); 
            data.InstantTemp = current;
            data.MaxTemp = max;
            data.MeanTemp = mean;
            data.MinTemp = min;
            data.Emissivity = emiss;
            if (time == DateTime.MinValue)
            {
                data.MeasurementDateTime = DateTime.Now;
            }
            else
            {
                data.MeasurementDateTime = time;
            }
            data.DataCode = dCode;
            data.ByteCode = PCode;

            if (NewDataEvent != null)
                NewDataEvent(this, data);
        }

        /// <summary>
        /// Appends CRLF and queues the line for the send thread. An acknowledgement "*" is not
        /// queued again while an identical one is waiting, so a burst of heartbeats yields one "*";
        /// other commands may be queued repeatedly.
        /// </summary>
        private void SendMessage(string str)
        {
            string message = str + "\r\n";
            Debug.WriteLine("Queue Msg: " + str);
            // The send thread is started in the constructor. This check only starts one that has
            // not yet run.
            if (m_SendThread.ThreadState == System.Threading.ThreadState.Unstarted)
            {
                m_SendThread.Start();
            }
            lock (mSendMessageQueue)
            {
                // The de-duplication compares whole lines, so only an exact "*\r\n" already in the
                // queue suppresses a new one.
                if ((str.Contains("*") && mSendMessageQueue.Contains(message)))
                {
                    return;
                }
                mSendMessageQueue.Enqueue(message);
            }
        }
        private void StartSendThread()
        {
            // Called from the constructor, after the stop events exist.
            m_SendThread = new Thread(SendThreadFunction);
            m_SendThread.Name = "Send Thread";
            m_SendThread.Start();
        }

        /// <summary>
        /// Each pass falls into one of three states. Serial and not connected: it writes RIF
        /// straight to the stream every 500 ms, bypassing the queue, until a reply marks the device
        /// connected. Connected and not downloading: it sends one queued message whenever no reply
        /// is outstanding. Otherwise it idles. Every pass ends with the stop check and a 1 ms
        /// sleep.
        /// </summary>
        private void SendThreadFunction()
        {
            string tempSendMessage = "";
            // Timeout counted in waiting passes. Each waiting pass sleeps twice for at least 1 ms,
            // so a missing reply marks the device disconnected after roughly 20 seconds or more.
            int waitLoopTimout = 10 * 1000;
            int count = 0;
            while (true)
            {
                if (!mCyclopsData.IsConnected &&
                    mCyclopsData.ConnectionType == ConnectionTypes.Serial)
                {
                    SendMessageNow("RIF" + "\r\n");
                    Thread.Sleep(500);
                    
                }
                else if (!m_LoggerMemoryDownloadInProgress && mCyclopsData.IsConnected)
            {
                    if (!IsWaitingResponse)
                {
                    count = 0;
                    if (mSendMessageQueue.Count > 0)
                    {
                            lock (mSendMessageQueue)
                                tempSendMessage = mSendMessageQueue.Dequeue();
                            // A dequeued DRE marks a route delete as pending, which keeps the
                            // receive thread from clearing IsWaitingResponse until the device's
                            // 'D','R' reply with X.
                            if (tempSendMessage.Contains("DRE"))
                            {
                                IsDeleteRouteInProg = true;
                            }

                            SendMessageNow(tempSendMessage);
                    }
                }
                    else // Event should trigger this tempSendMessage pump, therefore when we get 
                    // an event from a device, it is ready to send a new tempSendMessage, if we send a
                    // tempSendMessage then it is implied that we can send another, because by sending a
                    // tempSendMessage we will get an EVENT, which will cause us to want to resend another.

                {
                    // After the timeout the link is treated as lost and the gate is reopened;
                    // dequeuing resumes once something marks the device connected again.
                    if (count > waitLoopTimout)
                    {
                        mCyclopsData.IsConnected = false;
                        IsWaitingResponse = false;
                        count = 0;
                    }
                    count++;
                    Thread.Sleep(1);
                }
            }

            if (m_EventStopSendThread.WaitOne(0, true))
            {
                m_EventSendThreadStopped.Set();
                return;
            }
            Thread.Sleep(1);
            }
        }
        private void SendMessageNow(string message)
        {
            // Writes one byte at a time with a 2 ms pause after each, so "RIF\r\n" (5 bytes) takes
            // at least 10 ms. A write failure marks the device disconnected and abandons the rest
            // of the message. With no stream, the message is dropped and the gate reopened so the
            // queue does not stall.
            int iDelayTime = 2; // Value == 2 was set through testing on the target device.
            if (message != null)
            {
                Debug.WriteLine("Send Msg: " + message);
                // Convert the messsage into a series of bytes.
                byte[] msg = Encoding.UTF8.GetBytes(message);

                if (mCommuncationsStream != null)
                {
                    if (!message.Contains("*"))
                    {
                        // Set before the first byte, so the send thread cannot start another
                        // message while this one is still being written.
                        IsWaitingResponse = true; // Cleared to send more messages by the Rx thread
                    }

                    if (iDelayTime > 0) // Send with delay in between bytes
                    {
                        for (int i = 0; i < msg.Length; i++)
                        {
                            try
                            {
                                mCommuncationsStream.Write(msg, i, 1); // send 1 byte
                            }
                            catch (Exception)
                            {
                                mCyclopsData.IsConnected = false;
                                break;
                            }
                            Thread.Sleep(iDelayTime);
                        }
                    }
                    else // Send without delay.
                    {
                        try
                        {
                            mCommuncationsStream.Write(msg, 0, msg.Length);
                        }
                        catch (Exception)
                        {
                            mCyclopsData.IsConnected = false;
                        }
                    }

                    // Sets the delete flag again after writing, matching what the send thread did
                    // when it dequeued the message.
                    if (message.Contains("DRE"))
                    {
                        IsDeleteRouteInProg = true;
                    }
                }
                else IsWaitingResponse = false;

            }
        }
        private void StartSearchThread()
        {
            // Resetting the receive thread's events here also cancels a stop request that has been
            // set but not yet seen.
            m_EventStopReadThread.Reset();
            m_EventReadThreadStopped.Reset();
            m_WorkerThread = new Thread(SearchThreadFunction);
            m_WorkerThread.Name = "Search Thread";
            m_WorkerThread.Start();
        }

        private void SearchThreadFunction()
        {
            // A blocking scan that stops iterating at the first Cyclops name; the result is
            // neither stored nor returned.
            var devicesInRange = m_BtClient.DiscoverDevicesInRange();
            foreach (var item in devicesInRange)
            {
                if (item.DeviceName.Contains("Cyclops"))
                {
                    break;
                }
            }
        }

        /// <summary>
        /// Remote trigger command
        /// </summary>
        public void RemoteTrigger()
        {
            if (m_SimulationMode)
            {
                SimTriggerPress();
                return;
            }
            int cyclopsMemorySlot = 0;
            // The flag pauses the watchdog until a 'D','T' reply containing X clears it; "DTR,0"
            // is queued like any other command.
            IsRemoteTriggerInProgress = true;
            SendMessage("DTR," + cyclopsMemorySlot.ToString());
        }
        /// <summary>
        /// Clear Cyclops memory
        /// </summary>
        public void ClearCyclopsMemory(int cyclopsMemorySlot)
        {
            if (m_SimulationMode)
            {
                Thread.Sleep(500);
                return;
            }
            // 0 erases with DME, and 1 to 9 queue DRE with that route; any other value sends
            // nothing. A DRE holds the send thread until the matching 'D','R' reply with X, or
            // until the send timeout.
            switch (cyclopsMemorySlot)
            {
                case 0:
                    SendMessage("DME");
                    break;
                case 1:
                    SendMessage("DRE,1");
                    break;
                case 2:
                    SendMessage("DRE,2");
                    break;
                case 3:
                    SendMessage("DRE,3");
                    break;
                case 4:
                    SendMessage("DRE,4");
                    break;
                case 5:
                    SendMessage("DRE,5");
                    break;
                case 6:
                    SendMessage("DRE,6");
                    break;
                case 7:
                    SendMessage("DRE,7");
                    break;
                case 8:
                    SendMessage("DRE,8");
                    break;
                case 9:
                    SendMessage("DRE,9");
                    break;
            }

        }

        #region Cyclops Read Commands
        /// <summary>
        /// Read cyclops memory
        /// </summary>
        public void ReadCyclopsMemory()
        {
            if (m_SimulationMode)
            {
                Thread.Sleep(500);
                return;
            }
            // The argument depends only on whether a Bluetooth link object exists. The device's RL
            // reply then starts the download handled in HandleMessage.
            if(m_BTClient!=null)
                SendMessage("RLI,0500");
            else
                SendMessage("RLI,0200");
        }
        /// <summary>
        /// Read cyclops information
        /// </summary>
        public void ReadCyclopsInformation()
        {
            if (m_SimulationMode)
            {
                Thread.Sleep(500);
                return;
            }
            // The reply is handled by the 'R','I' branch of HandleMessage, which sets the model,
            // software version, nine-route support and calibration date.
            SendMessage("RIF");
        }

        /// <summary>
        /// Read Cyclops emissivity and window compensation settings
        /// </summary>
        public void ReadCyclopsEmissivityWindow()
        {
            if (m_SimulationMode)
            {
                Thread.Sleep(500);
                return;
            }
            // The reply is handled by the 'R','E' branch, which stores emissivity, window
            // compensation and its enable flag.
            SendMessage("REW");
        }

        #endregion Cyclops Read Commands

        /// <summary>
        /// Set emissivity and window compensation on the Cyclops.
        /// </summary>
        /// <param name="emissivity">Emissivity to set</param>
        /// <param name="windowComp">Window Compensation to set</param>
        public void SetCyclopsEmissivityWindow(float emissivity, float windowComp, bool windowCompEnable)
        {
            if (m_SimulationMode)
            {
                Thread.Sleep(500);
                return;
            }
            // Example: emissivity 0.95 and windowComp 0.9 with enable true give "095" and "0900",
            // sent as "EEW,095,1,0900". Math.Round rounds exact halves to the even neighbour.
            string sendStr = "EEW,";
            // Round off to ensure correct number of characters for send to device
            string emissStr = Math.Round((emissivity * 100)).ToString();
            if (emissStr.Length < 3)
            {
                emissStr = emissStr.PadLeft(3, '0');
            }
            string windowCompStr = Math.Round(windowComp * 1000).ToString();
            // Pad out if window compensation is < 4 digits
            if (windowCompStr.Length < 4)
            {
                windowCompStr = windowCompStr.PadLeft(4, '0');
            }
            sendStr = sendStr + emissStr + ",";
            if (windowCompEnable)
                sendStr = sendStr + "1,";
            else
                sendStr = sendStr + "0,";

            sendStr = sendStr + windowCompStr;
            SendMessage(sendStr);
        }

        public void SetCyclopsLocationInfo(int route, int memorySlot, string LocationID, float emissivity, bool windowCompEnable, float windowCompensation)
        {
            if (m_SimulationMode)
            {
                Thread.Sleep(500);
                return;
            }
            // Example: route 2, slot 3, id "A1", emissivity 0.95, enabled, compensation 0.9 gives
            // "ERL,2,3,A1,0.95,True,0.9". LocationID is inserted as given, so a comma inside it
            // adds a field.
            string sendStr = "ERL,";
            sendStr = sendStr + route.ToString() + ",";
            sendStr = sendStr + memorySlot.ToString() + ",";
            sendStr = sendStr + LocationID + ",";
            // These values use a decimal point and bool.ToString ("True"/"False"), unlike EEW's
            // integer fields.
            sendStr = sendStr + emissivity.ToString(CultureInfo.InvariantCulture) + ",";
            sendStr = sendStr + windowCompEnable.ToString() + ",";
            sendStr = sendStr + windowCompensation.ToString(CultureInfo.InvariantCulture);
            SendMessage(sendStr);
        }

        public void GetCyclopsRouteData(int routeID)
        {
            if (m_SimulationMode)
            {
                Thread.Sleep(500);
                return;
            }
            // The RRT reply passes through the download logic in HandleMessage, and the watchdog
            // stays quiet while this request is still queued.
            string sendStr = "RRT,";
            sendStr = sendStr + routeID.ToString();
            SendMessage(sendStr);
        }

        public void DeleteCyclopsRouteData(int routeID)
        {
            if (m_SimulationMode)
            {
                Thread.Sleep(500);
                return;
            }
            // A queued DRE sets the delete-pending flag when dequeued and again when written,
            // holding further sends until the device confirms.
            string sendStr = "DRE,";
            sendStr = sendStr + routeID.ToString();
            SendMessage(sendStr);
        }

        public void GetCyclopsRouteInfo(int routeID)
        {
            if (m_SimulationMode)
            {
                Thread.Sleep(500);
                return;
            }

            // The reply is the RRI form that HandleMessage parses into RouteID1 to RouteID9.
            string sendStr = "RRI,";
            sendStr = sendStr + routeID.ToString();
            SendMessage(sendStr);
        }

        public void SetCyclopsRouteInfo(int routeID, string routeInfo)
        {
            if (m_SimulationMode)
            {
                Thread.Sleep(500);
                return;
            }
            // The message is "ERI," followed by routeInfo exactly as passed.
            string sendStr = "ERI,";
            sendStr = sendStr + routeInfo;
            SendMessage(sendStr);
        }

        #endregion Bluetooth Tx/Rx Functions
        #endregion Private Methods

        #region Public Accessors & Mutators
        /// <summary>
        /// Flips only the flag; unlike SetSimulationMode, it does not touch mCyclopsData.
        /// </summary>
        public bool IsSimulationMode
        {
            get { return m_SimulationMode; }
            set { m_SimulationMode = value; }
        }

        
        #endregion Public Accessors & Mutators

        internal void StartReadThread(Stream stream)
        {
            // Starts receiving on a stream supplied from elsewhere in the assembly; that stream
            // also becomes the target of all sends.
            StartReceiveThread(stream);
        }

        internal void Send(string msg)
        {
            // Queues msg through the same path as the command methods, including the "*"
            // de-duplication.
            SendMessage(msg);
        }

        /// <summary>
        /// Queues RIF, then, for L-type devices, REW and route info for routes 1 to 4, or 1 to 9
        /// when nine routes are supported, e.g. 11 requests in all. Each request after the first is
        /// written only once the previous one's reply has arrived.
        /// </summary>
        public void GetCyclopsConfiguration()
        {
            // Send the rif command to read information about the device
            ReadCyclopsInformation();
            // This is for acquiring configuration that is not available on Classic type Cyclops devices

            // Request route configuration
            if (mCyclopsData.IsCyclopsLType)
            {
                ReadCyclopsEmissivityWindow();
                int loopEnd = 4;
                if (mCyclopsData.CyclopsSupports9Routes)
                    loopEnd = 9;
                for (int i = 1; i <= loopEnd; i++)
                {
                    GetCyclopsRouteInfo(i);
                }
            }
        }

        /// <summary>
        /// Set when a DRE message is dequeued or written, and cleared by a 'D','R' reply containing
        /// X. While it is true, complete lines no longer release IsWaitingResponse, so queued
        /// commands wait for that reply or for the send timeout.
        /// </summary>
        public bool IsDeleteRouteInProg { get; set; }

        public void Disconnect()
        {
            // Closes the serial port or the Bluetooth client depending on ConnectionType. Setting
            // m_BTClient to null also changes the RLI argument and the AT handling.
            if (mCyclopsData.ConnectionType == ConnectionTypes.Serial)
            {
                mSerialComms.ClosePort();
            }
            else
            {
                if (m_BTClient != null)
                {
                    m_BTClient.Close();
                    m_BTClient = null;
                }
            }
            mCyclopsData.IsConnected = false;
            // Clears the data object's simulation flag; m_SimulationMode itself keeps its value.
            mCyclopsData.IsSimulationMode = false;
        }

        public void SendRouteLocation(string routeString)
        {
            // Queues the string as given; SendMessage adds the CRLF.
            SendMessage(routeString);
        }

    }
}
