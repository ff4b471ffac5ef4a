/*
 * Integration tests that drive CyclopsDevice against two kinds of peer. SimulatedInstrument runs
 * the simulator as a separate process and, for serial, a socat pty pair. ScriptedInstrument is an
 * in-process TCP listener that the test feeds line by line. Each peer publishes itself in the
 * process-wide CYCLOPS_BT_DEVICES variable, which each constructor overwrites and each Dispose
 * clears, so a peer must exist before discovery runs. DeviceUnderTest turns the device's
 * NewDataEvent and MemoryDownloadCompleted into blocking queues, so tests can wait for
 * asynchronous replies with a time limit. A scripted peer must be accepted after Connect and sent
 * a "B0CI" line before the device reports IsConnected.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace CyclopsLogger.Tests
{
    /// <summary>
    /// The device layer against the simulated instrument (stubs/CyclopsSimulator), over serial
    /// (socat pty pair; needs stubs/CyclopsSimulator/bin/libptyshim.so in LD_PRELOAD) and over the
    /// Bluetooth stand-in (TCP), called as SearchDevicesPage, DataPageLandscape and MyViewModel
    /// call it.
    /// </summary>
    public class DeviceTests
    {
        /// <summary>
        /// The wait limit in milliseconds for WaitFor, NextReading, WaitDownload and the
        /// simulator's first output line.
        /// </summary>
        const int Timeout = 15000;

        [Fact]
        public void Serial_DiscoverAndConnect_ReadsConfiguration()
        {
            // Fails at once with a message when the pty shim is not preloaded, rather than running
            // discovery without it.
            Assert.True((Environment.GetEnvironmentVariable("LD_PRELOAD") ?? "").Contains("libptyshim"),
                "serial needs LD_PRELOAD=<repo>/stubs/CyclopsSimulator/bin/libptyshim.so (see stubs/CyclopsSimulator/start.sh)");
            using (SimulatedInstrument sim = new SimulatedInstrument(serial: true))
            using (DeviceUnderTest dut = new DeviceUnderTest())
            {
                // Serial discovery returns one name: "USB " followed by the port path, here the
                // /dev/ttyUSBn link made by StartPtyPair.
                string found = dut.Device.DiscoverSerialDevices();
                Assert.Equal("USB " + sim.SerialPortName, found);
                Assert.True(dut.Device.Connect(found));
                dut.Device.GetCyclopsConfiguration();
                AssertConfigurationRead(dut.Device);
                Assert.Equal(CyclopsDevice.ConnectionTypes.Serial, dut.Device.mCyclopsData.ConnectionType);
            }
        }

        [Fact]
        public void Bluetooth_DiscoverAndConnect_ReadsConfiguration()
        {
            using (SimulatedInstrument sim = new SimulatedInstrument())
            using (ScriptedInstrument other = new ScriptedInstrument(SimulatedInstrument.Name + " B"))
            using (DeviceUnderTest dut = new DeviceUnderTest())
            {
                // Set after both constructors, because each one overwrites the variable with only
                // its own entry. Entries are joined with ';'.
                Environment.SetEnvironmentVariable("CYCLOPS_BT_DEVICES", sim.Setting + ";" + other.Setting);
                List<string> found = dut.Device.DiscoverBTDevices();
                Assert.Equal(new[] { "Bluetooth " + SimulatedInstrument.Name, "Bluetooth " + SimulatedInstrument.Name + " B" }, found);
                Assert.True(dut.Device.Connect(found[0]));
                dut.Device.GetCyclopsConfiguration();
                AssertConfigurationRead(dut.Device);
                Assert.Equal(CyclopsDevice.ConnectionTypes.Bluetooth, dut.Device.mCyclopsData.ConnectionType);
                Assert.True(dut.Device.mCyclopsData.IsConnected);
                // A pending, unaccepted connection on the other listener would mean Connect
                // matched on the name prefix.
                Assert.False(other.HasCaller, "connected to the other instrument whose name starts alike");

                // After a disconnect the same instrument connects again.
                dut.Device.Disconnect();
                Assert.True(dut.Device.Connect(found[0]));
                // After a reconnect, IsConnected can turn true after Connect returns, so it is
                // polled.
                Assert.True(WaitFor(() => dut.Device.mCyclopsData.IsConnected), "no reconnect");
            }
        }

        [Fact]
        public void RemoteTrigger_RaisesReadingWithRunningStatistics()
        {
            using (SimulatedInstrument sim = new SimulatedInstrument())
            using (DeviceUnderTest dut = DeviceUnderTest.ConnectBluetooth())
            {
                // The reading arrives asynchronously through NewDataEvent, so NextReading blocks
                // until the queue has it.
                dut.Device.RemoteTrigger();
                CyclopsMeasurement first = dut.NextReading();
                dut.Device.RemoteTrigger();
                CyclopsMeasurement second = dut.NextReading();

                Assert.InRange(first.InstantTemp, 500, 600);
                Assert.InRange(second.InstantTemp, 500, 600);
                Assert.NotEqual(first.InstantTemp, second.InstantTemp);
                // The first reading sets all three statistics; the second extends them.
                Assert.Equal(first.InstantTemp, first.MaxTemp, 3);
                Assert.Equal(first.InstantTemp, first.MinTemp, 3);
                Assert.Equal(first.InstantTemp, first.MeanTemp, 3);
                // The second reading carries statistics over both. For example, readings of 520
                // and 540 give max 540, min 520 and mean 530.
                Assert.Equal(Math.Max(first.InstantTemp, second.InstantTemp), second.MaxTemp, 3);
                Assert.Equal(Math.Min(first.InstantTemp, second.InstantTemp), second.MinTemp, 3);
                Assert.Equal((first.InstantTemp + second.InstantTemp) / 2, second.MeanTemp, 3);
                Assert.Equal(DataCode.Instant, second.DataCode);
            }
        }

        [Fact]
        public void ReadMemoryAndRouteData_FillStoredData()
        {
            using (SimulatedInstrument sim = new SimulatedInstrument())
            using (DeviceUnderTest dut = DeviceUnderTest.ConnectBluetooth())
            {
                // Download sends the request and blocks until MemoryDownloadCompleted queues a
                // snapshot of the stored data, with null slots removed.
                CyclopsMeasurement[] memory = dut.Download(() => dut.Device.ReadCyclopsMemory());
                // Rounded to one decimal place, since the values were stored in lower precision
                // and compare inexactly as doubles.
                Assert.Equal(new[] { 523.4, 541.7, 1210.5 }, memory.Select(m => Math.Round(m.InstantTemp, 1)));
                CyclopsMeasurement m0 = memory[0];
                Assert.Equal(529.9, m0.MaxTemp, 3);
                Assert.Equal(524.9, m0.MeanTemp, 3);
                Assert.Equal(519.4, m0.MinTemp, 3);
                Assert.Equal(new DateTime(2024, 3, 21, 14, 5, 30), m0.MeasurementDateTime);
                Assert.Equal(0.95f, m0.Emissivity, 3);
                Assert.Equal(0.85f, m0.WindowTransmission, 3);
                Assert.True(m0.WindowTransmissionEnabled);
                Assert.Equal("L001", m0.SlotID);
                // Memory space 0 holds readings taken outside a route; route n's records come back
                // with memory space n, as the route check below shows for route 1.
                Assert.Equal(0, m0.CyclopsMemorySpace);
                Assert.Equal(1, m0.CyclopsMemorySlotNumber);
                Assert.Equal(CyclopsDevice.CyclopsTypes.C100, m0.CyclopsType);

                CyclopsMeasurement[] route = dut.Download(() => dut.Device.GetCyclopsRouteData(1));
                Assert.Equal(new[] { 812.0, 806.6 }, route.Select(m => Math.Round(m.InstantTemp, 1)));
                Assert.All(route, m => Assert.Equal(1, m.CyclopsMemorySpace));
                Assert.Equal(new[] { "L001", "L002" }, route.Select(m => m.SlotID));
            }
        }

        [Fact]
        public void ClearMemoryAndDeleteRoute_EraseOnInstrument()
        {
            using (SimulatedInstrument sim = new SimulatedInstrument())
            using (DeviceUnderTest dut = DeviceUnderTest.ConnectBluetooth())
            {
                // Clearing memory space 0 must leave route 1's two records in place.
                dut.Device.ClearCyclopsMemory(0);
                Assert.Empty(dut.Download(() => dut.Device.ReadCyclopsMemory()));
                Assert.Equal(2, dut.Download(() => dut.Device.GetCyclopsRouteData(1)).Length);

                // Deleting route 1 must leave route 2's single record in place.
                dut.Device.DeleteCyclopsRouteData(1);
                Assert.Empty(dut.Download(() => dut.Device.GetCyclopsRouteData(1)));
                Assert.Single(dut.Download(() => dut.Device.GetCyclopsRouteData(2)));
            }
        }

        [Fact]
        public void SetEmissivityWindow_ChangesInstrumentSetting()
        {
            using (SimulatedInstrument sim = new SimulatedInstrument())
            using (DeviceUnderTest dut = DeviceUnderTest.ConnectBluetooth())
            {
                CyclopsData data = dut.Device.mCyclopsData;
                // The write is followed by a read, and the reply updates mCyclopsData on another
                // thread, so the result is polled rather than checked at once.
                dut.Device.SetCyclopsEmissivityWindow(0.87f, 0.912f, false);
                dut.Device.ReadCyclopsEmissivityWindow();
                // Compared within 1e-4 because the setting is a float read back from text.
                Assert.True(WaitFor(() => Math.Abs(data.Emissivity - 0.87f) < 1e-4 && !data.IsWindowCompEnabled),
                    "emissivity/window not read back: " + data.Emissivity + " " + data.IsWindowCompEnabled);
                Assert.Equal(0.912f, data.WindowCompensation, 4);
            }
        }

        [Fact]
        public void SendRoute_StoresTheRouteOnTheInstrument()
        {
            using (SimulatedInstrument sim = new SimulatedInstrument())
            using (DeviceUnderTest dut = DeviceUnderTest.ConnectBluetooth())
            {
                // The commands RouteMgrPlusPage sends for a route with one site in slot 4.
                dut.Device.SendRouteLocation("DRE,4");
                dut.Device.SendRouteLocation("ERI,4,TANK0004");
                dut.Device.SendRouteLocation("ERL,4,00,L001,095,1,0900");
                // Reading route 4 back is the only proof that the three commands above were
                // stored; RouteID4 is filled from the reply.
                dut.Device.GetCyclopsRouteInfo(4);
                Assert.True(WaitFor(() => dut.Device.mCyclopsData.RouteID4 == "TANK0004"),
                    "route 4 not read back: '" + dut.Device.mCyclopsData.RouteID4 + "'");
            }
        }

        [Fact]
        public void SimulationMode_RemoteTriggerGivesReadingWithoutInstrument()
        {
            // In simulator mode no transport is opened, yet IsConnected is true at once and
            // readings still come through NewDataEvent.
            using (DeviceUnderTest dut = new DeviceUnderTest(simulator: true))
            {
                Assert.True(dut.Device.mCyclopsData.IsConnected);
                dut.Device.RemoteTrigger();
                CyclopsMeasurement reading = dut.NextReading();
                Assert.InRange(reading.InstantTemp, 500, 599);
                Assert.Equal(reading.InstantTemp, reading.MaxTemp);
                Assert.Equal(CyclopsDevice.CyclopsTypes.C100, dut.Device.mCyclopsData.CyclopsType);

                // On a PC that writes decimal commas too.
                InDecimalCommaCulture(() => dut.Device.RemoteTrigger());
                Assert.InRange(dut.NextReading().InstantTemp, 500, 599);
            }
        }

        [Fact]
        public void Parser_OutOfRangeLowValueAndEmptyDownload()
        {
            // The peer's constructor sets CYCLOPS_BT_DEVICES to its single entry, so Single()
            // fails if discovery finds none or more.
            using (ScriptedInstrument peer = new ScriptedInstrument())
            using (DeviceUnderTest dut = new DeviceUnderTest())
            {
                List<string> changes = new List<string>();
                // Records every change together with the IsOutOfRange value at that moment, so a
                // flag raised and then cleared is still seen. The list is locked because events
                // and asserts may run on different threads.
                dut.Device.mCyclopsData.PropertyChanged += (s, e) => { lock (changes) changes.Add(e.PropertyName + "=" + dut.Device.mCyclopsData.IsOutOfRange); };
                Assert.True(dut.Device.Connect(dut.Device.DiscoverBTDevices().Single()));
                // Accept comes after Connect because it waits for a pending connection, for up to
                // Timeout.
                peer.Accept();
                // In these scripted tests, IsConnected turns true only after this line arrives.
                peer.Send("B0CI");
                Assert.True(WaitFor(() => dut.Device.mCyclopsData.IsConnected), "heartbeat did not connect");

                // A line that arrives in three reads is put together whole.
                peer.SendRaw("B4CI");
                peer.SendRaw("+05");
                peer.Send("17.3");
                Assert.Equal(517.3, dut.NextReading().InstantTemp, 3);
                // So is the start of a line read together with the line before it.
                peer.SendRaw("B4CI+0518.1\r\nB4CI+05");
                peer.Send("19.2");
                Assert.Equal(518.1, dut.NextReading().InstantTemp, 3);
                Assert.Equal(519.2, dut.NextReading().InstantTemp, 3);

                // "_" in the value: out of range, recorded with zeroed statistics.
                peer.Send("B4CI+______");
                CyclopsMeasurement outOfRange = dut.NextReading();
                // The out-of-range reading still raises NewDataEvent, with all four values at
                // zero.
                Assert.Equal(new[] { 0.0, 0.0, 0.0, 0.0 }, new[] { outOfRange.InstantTemp, outOfRange.MaxTemp, outOfRange.MeanTemp, outOfRange.MinTemp });
                lock (changes) Assert.Contains("IsOutOfRange=True", changes);
                // Only the recorded changes show the flag was set; by now it reads false again.
                Assert.False(dut.Device.mCyclopsData.IsOutOfRange);

                // Below 100: dropped, so the next event is the following reading.
                peer.Send("B4CI+0050.0");
                peer.Send("B4CI+0600.0");
                Assert.Equal(600.0, dut.NextReading().InstantTemp, 3);

                // A download of one record, then a header with count 0: completion with nothing stored.
                peer.Send("RLI,0001", "B4CI+0523.4", "P0529.9A0524.9V0519.414:05:3021/03/240.950.8501L00100000".PadRight(68, '0'), "RLI,0000");
                Assert.Single(dut.WaitDownload());
                // A header with count 0 on its own completes a download with nothing stored and
                // leaves ProgressCount at 0.
                peer.Send("RLI,0000");
                Assert.Empty(dut.WaitDownload());
                Assert.Equal(0, dut.Device.mCyclopsData.ProgressCount);
            }
        }

        [Fact]
        public void PromptReply_DoesNotStallCommandQueue()
        {
            using (ScriptedInstrument peer = new ScriptedInstrument())
            using (DeviceUnderTest dut = new DeviceUnderTest())
            {
                // This instrument answers as soon as it has a command's name, while the program is
                // still writing the rest of the line.
                peer.Replies["RIF"] = "RIF,B,L1X2,140224";
                peer.Replies["RRI"] = "RRI,1,PROMPT0001";
                peer.Replies["REW"] = "REW,087,0,0912";
                peer.Replies["ERL"] = "ERL,OK";
                Assert.True(dut.Device.Connect(dut.Device.DiscoverBTDevices().Single()));
                peer.Accept();
                peer.Send("B0CI");
                Assert.True(WaitFor(() => dut.Device.mCyclopsData.IsConnected), "heartbeat did not connect");

                // The peer answers "ERL,OK" in the middle of this line. The 0.87 below comes only
                // from the REW reply, so it appears only if the next command was still sent after
                // the early reply.
                dut.Device.SendRouteLocation("ERL,1,00,L001,095,1,0850");
                dut.Device.ReadCyclopsEmissivityWindow();
                // A shorter limit of 5000 ms than Timeout.
                Assert.True(WaitFor(() => Math.Abs(dut.Device.mCyclopsData.Emissivity - 0.87f) < 1e-4, 5000),
                    "the command after a prompt reply was not sent");
            }
        }

        [Fact]
        public void SetLocationInfo_SendsDecimalPointsWhateverTheCulture()
        {
            using (ScriptedInstrument peer = new ScriptedInstrument())
            using (DeviceUnderTest dut = new DeviceUnderTest())
            {
                Assert.True(dut.Device.Connect(dut.Device.DiscoverBTDevices().Single()));
                peer.Accept();
                peer.Send("B0CI");
                Assert.True(WaitFor(() => dut.Device.mCyclopsData.IsConnected), "heartbeat did not connect");

                // de-DE would write 0,95. Commands holds whole lines, so the check needs the exact
                // text with decimal points.
                InDecimalCommaCulture(() => dut.Device.SetCyclopsLocationInfo(2, 3, "L007", 0.95f, true, 0.85f));
                Assert.True(WaitFor(() => peer.Commands.Contains("ERL,2,3,L007,0.95,True,0.85")),
                    "sent: " + string.Join(" | ", peer.Commands));
            }
        }

        /// <summary>
        /// Asserts the configuration the simulator reports. Route 3 and emissivity are polled as
        /// the sign that the replies have been processed; the other values are then checked at
        /// once, so they must already be set.
        /// </summary>
        static void AssertConfigurationRead(CyclopsDevice device)
        {
            CyclopsData data = device.mCyclopsData;
            Assert.True(WaitFor(() => data.RouteID3 == "FURNACE0003" && data.Emissivity > 0),
                "configuration not read: route 3 '" + data.RouteID3 + "', emissivity " + data.Emissivity);
            Assert.True(data.IsCyclopsLType);
            Assert.Equal(CyclopsDevice.CyclopsTypes.C100, data.CyclopsType);
            Assert.Equal("L1X2", data.SoftwareVersion);
            Assert.Equal("140224", data.CalibrationDate);
            Assert.True(data.CyclopsSupports9Routes);
            Assert.Equal(0.95f, data.Emissivity, 4);
            Assert.True(data.IsWindowCompEnabled);
            Assert.Equal(0.85f, data.WindowCompensation, 4);
            Assert.Equal("BOILER0001", data.RouteID1);
            Assert.Equal("KILN0002", data.RouteID2);
        }

        /// <summary>Runs the action on this thread with a culture that writes decimal commas.</summary>
        static void InDecimalCommaCulture(Action action)
        {
            // Saved so the finally block can restore the thread's culture even if the action
            // throws.
            CultureInfo culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                action();
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        /// <summary>
        /// Polls every 20 ms. It returns true at once when the condition already holds, and false
        /// once timeout milliseconds have passed; it never throws, so callers wrap it in
        /// Assert.True with a message.
        /// </summary>
        static bool WaitFor(Func<bool> condition, int timeout = Timeout)
        {
            Stopwatch sw = Stopwatch.StartNew();
            while (!condition())
            {
                if (sw.ElapsedMilliseconds > timeout)
                    return false;
                Thread.Sleep(20);
            }
            return true;
        }

        /// <summary>
        /// A CyclopsDevice with its events collected; disconnects and disposes it at the end.
        /// </summary>
        sealed class DeviceUnderTest : IDisposable
        {
            public readonly CyclopsDevice Device;
            /// <summary>
            /// Readings are added from the device's event handlers and taken by the tests in
            /// arrival order.
            /// </summary>
            readonly BlockingCollection<CyclopsMeasurement> mReadings = new BlockingCollection<CyclopsMeasurement>();
            /// <summary>
            /// One array is queued per MemoryDownloadCompleted.
            /// </summary>
            readonly BlockingCollection<CyclopsMeasurement[]> mDownloads = new BlockingCollection<CyclopsMeasurement[]>();

            public DeviceUnderTest(bool simulator = false)
            {
                Device = new CyclopsDevice(simulator);
                Device.NewDataEvent += (s, m) => mReadings.Add(m);
                // The snapshot is taken when the event fires. The stored-data array can hold null
                // entries, and these are dropped.
                Device.MemoryDownloadCompleted += () => mDownloads.Add(Device.mCyclopsStoredData.Where(m => m != null).ToArray());
            }

            /// <summary>Discovers and connects the simulated instrument over Bluetooth and waits for its configuration.</summary>
            public static DeviceUnderTest ConnectBluetooth()
            {
                // If any step fails, the device is disposed before the exception goes on, because
                // a using statement never receives an object from a factory that throws.
                DeviceUnderTest dut = new DeviceUnderTest();
                try
                {
                    Assert.True(dut.Device.Connect(dut.Device.DiscoverBTDevices().Single()));
                    dut.Device.GetCyclopsConfiguration();
                    CyclopsData data = dut.Device.mCyclopsData;
                    // Waits for any non-empty route 3 name rather than a particular one.
                    Assert.True(WaitFor(() => data.RouteID3 != "" && data.Emissivity > 0), "configuration not read");
                    return dut;
                }
                catch
                {
                    dut.Dispose();
                    throw;
                }
            }

            public CyclopsMeasurement NextReading()
            {
                CyclopsMeasurement m;
                // TryTake waits up to Timeout, so a missing event fails the assertion instead of
                // blocking the test.
                Assert.True(mReadings.TryTake(out m, Timeout), "no NewDataEvent");
                return m;
            }

            public CyclopsMeasurement[] WaitDownload()
            {
                CyclopsMeasurement[] stored;
                Assert.True(mDownloads.TryTake(out stored, Timeout), "no MemoryDownloadCompleted");
                return stored;
            }

            public CyclopsMeasurement[] Download(Action request)
            {
                request();
                return WaitDownload();
            }

            public void Dispose()
            {
                // Disconnect runs before Dispose.
                Device.Disconnect();
                Device.Dispose();
            }
        }

        /// <summary>
        /// A test peer behind the Bluetooth stand-in that sends the lines the test gives it.
        /// </summary>
        sealed class ScriptedInstrument : IDisposable
        {
            public const string Name = "CyclopsScript";
            /// <summary>
            /// Port 0 lets the system choose a free port, which is read back from LocalEndpoint.
            /// </summary>
            readonly TcpListener mListener = new TcpListener(IPAddress.Loopback, 0);
            TcpClient mClient;

            public ScriptedInstrument(string name = Name)
            {
                mListener.Start();
                Setting = name + "=127.0.0.1:" + ((IPEndPoint)mListener.LocalEndpoint).Port;
                // Overwrites the variable with only this entry; a test that needs several peers
                // sets the joined list itself.
                Environment.SetEnvironmentVariable("CYCLOPS_BT_DEVICES", Setting);
            }

            /// <summary>This instrument's entry in CYCLOPS_BT_DEVICES.</summary>
            public readonly string Setting;

            /// <summary>Whether the program has connected and not yet been accepted.</summary>
            public bool HasCaller { get { return mListener.Pending(); } }

            /// <summary>The command lines received.</summary>
            public readonly ConcurrentQueue<string> Commands = new ConcurrentQueue<string>();

            public void Accept()
            {
                // Pending is checked once before WaitFor polls it, for up to Timeout.
                Assert.True(mListener.Pending() || WaitFor(mListener.Pending), "no connection");
                mClient = mListener.AcceptTcpClient();
                // A background thread, so a read blocked on the socket does not keep the process
                // alive.
                new Thread(ReadCommands) { IsBackground = true }.Start();
            }

            /// <summary>Replies sent the moment a command's first three characters arrive.</summary>
            public readonly Dictionary<string, string> Replies = new Dictionary<string, string>();

            /// <summary>
            /// Each byte is taken as one character. CR or LF ends a command, and empty commands are
            /// skipped, so CR LF yields one. A reply is matched only when exactly three characters
            /// are buffered, which means it goes out in the middle of the line.
            /// </summary>
            void ReadCommands()
            {
                StringBuilder command = new StringBuilder();
                byte[] buffer = new byte[256];
                try
                {
                    int count;
                    while ((count = mClient.GetStream().Read(buffer, 0, buffer.Length)) > 0)
                    {
                        for (int i = 0; i < count; i++)
                        {
                            char c = (char)buffer[i];
                            if (c == '\r' || c == '\n')
                            {
                                if (command.Length > 0)
                                    Commands.Enqueue(command.ToString());
                                command.Clear();
                                continue;
                            }
                            command.Append(c);
                            string reply;
                            if (command.Length == 3 && Replies.TryGetValue(command.ToString(), out reply))
                                Write(reply + "\r\n");
                        }
                    }
                }
                catch (Exception) { }
            }

            void Write(string text)
            {
                byte[] bytes = Encoding.ASCII.GetBytes(text);
                // Locked because replies from the reader thread and Send from the test thread can
                // write at the same time, and their bytes must not mix.
                lock (this)
                    mClient.GetStream().Write(bytes, 0, bytes.Length);
            }

            /// <summary>Sends text as it is and gives the program time to read it on its own.</summary>
            public void SendRaw(string text)
            {
                Write(text);
                // A 100 ms pause after every write, including the one made by Send.
                Thread.Sleep(100);
            }

            public void Send(params string[] lines)
            {
                // Every line gets CR LF, and all lines go out in a single write.
                SendRaw(string.Concat(lines.Select(l => l + "\r\n")));
            }

            public void Dispose()
            {
                // Clears the variable so a later test does not discover this closed listener.
                Environment.SetEnvironmentVariable("CYCLOPS_BT_DEVICES", null);
                if (mClient != null)
                    mClient.Close();
                mListener.Stop();
            }
        }

        /// <summary>
        /// Starts stubs/CyclopsSimulator (copied beside the tests) on a TCP port named to the
        /// Bluetooth stand-in by CYCLOPS_BT_DEVICES, and with serial on a socat pty pair whose
        /// program end is linked as /dev/ttyUSBn.
        /// </summary>
        sealed class SimulatedInstrument : IDisposable
        {
            public const string Name = "CyclopsSim";
            public string SerialPortName { get; private set; }
            /// <summary>This instrument's entry in CYCLOPS_BT_DEVICES.</summary>
            public readonly string Setting;
            readonly Process mSim;
            Process mSocat;
            string mSimEnd;

            public SimulatedInstrument(bool serial = false)
            {
                // "--tcp 0" asks the simulator for a free port, which it must report as the first
                // line of its output, "tcp <port>".
                string args = "--tcp 0";
                try
                {
                    if (serial)
                        args += " --pty " + StartPtyPair();
                    // The simulator is expected beside the test assembly and is run under mono.
                    string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CyclopsSimulator.exe");
                    mSim = Start("mono", "\"" + exe + "\" " + args);
                    // The first line is read asynchronously and waited on with Timeout, so a
                    // simulator that hangs or prints something else fails the constructor.
                    Task<string> first = mSim.StandardOutput.ReadLineAsync();
                    if (!first.Wait(Timeout) || first.Result == null || !first.Result.StartsWith("tcp "))
                        throw new InvalidOperationException("simulator did not start");
                    // Substring(4) removes "tcp " and leaves the port.
                    Setting = Name + "=127.0.0.1:" + first.Result.Substring(4);
                    Environment.SetEnvironmentVariable("CYCLOPS_BT_DEVICES", Setting);
                }
                catch
                {
                    // Dispose stops any process already started and removes the pty links; it
                    // skips whatever is still null.
                    Dispose();
                    throw;
                }
            }

            string StartPtyPair()
            {
                // Starts at /dev/ttyUSB40 and skips any name already in use as a file, directory
                // or link, so an existing device is never replaced. For example, if 40 and 41
                // exist, the port is /dev/ttyUSB42.
                int n = 40;
                while (File.Exists("/dev/ttyUSB" + n) || Directory.Exists("/dev/ttyUSB" + n) || IsLink("/dev/ttyUSB" + n))
                    n++;
                SerialPortName = "/dev/ttyUSB" + n;
                // The simulator's end lies in the temp folder, named with n and this process's id.
                string simEnd = mSimEnd = Path.Combine(Path.GetTempPath(), "cyclops-sim-pty" + n + "-" + Process.GetCurrentProcess().Id);
                // socat makes two linked raw ptys with echo off, one under each link name.
                mSocat = Start("socat", "PTY,link=" + SerialPortName + ",raw,echo=0 PTY,link=" + simEnd + ",raw,echo=0");
                // Waits up to 5000 ms for both links to appear before the simulator is given its
                // end.
                Assert.True(WaitFor(() => File.Exists(SerialPortName) && File.Exists(simEnd), 5000), "socat pty pair not up");
                return simEnd;
            }

            static bool IsLink(string path)
            {
                // A symbolic link shows the ReparsePoint attribute; any exception, such as one for
                // a missing path, counts as not a link.
                try { return (File.GetAttributes(path) & FileAttributes.ReparsePoint) != 0; }
                catch (Exception) { return false; }
            }

            static Process Start(string file, string args)
            {
                // Stdin is redirected so Dispose can close it first, and stdout so the constructor
                // can read the port line.
                ProcessStartInfo psi = new ProcessStartInfo(file, args)
                {
                    UseShellExecute = false,
                    RedirectStandardInput = true,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                };
                return Process.Start(psi);
            }

            public void Dispose()
            {
                Environment.SetEnvironmentVariable("CYCLOPS_BT_DEVICES", null);
                // Each process gets 500 ms after stdin is closed, then is killed and given 2000 ms
                // to exit. Errors are ignored, so one process failing to stop does not keep the
                // other running.
                foreach (Process p in new[] { mSim, mSocat })
                {
                    if (p == null)
                        continue;
                    try
                    {
                        p.StandardInput.Close();
                        if (!p.WaitForExit(500))
                            p.Kill();
                        p.WaitForExit(2000);
                    }
                    catch (Exception) { }
                }
                // Only links are deleted, so a regular file at either path is left alone.
                foreach (string link in new[] { SerialPortName, mSimEnd })
                {
                    if (link != null && IsLink(link))
                        File.Delete(link);
                }
            }
        }
    }
}
