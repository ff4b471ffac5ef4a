// Stand-in for the instrument: a simulated thermometer that answers the wire protocol as the
// parser in CyclopsLogger/src/CyclopsDevice.cs reads it.
//
//   mono CyclopsSimulator.exe [--tcp PORT] [--pty PATH] [--name NAME]
//
// --tcp: listens on 127.0.0.1:PORT (0 picks a free port) for the Bluetooth stand-in; each
//        connection is greeted with a heartbeat line. Prints "tcp <port>" on stdout once listening.
// --pty: serves the serial link on the given pseudo-terminal (the far end of a socat pty pair
//        whose near end the program opens as /dev/ttyUSBn); the serial link speaks only when asked.
// Both links reach the same instrument. The program ends when stdin closes.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace CyclopsSimulator
{
    class Reading
    {
        public int Space;         // 0 = logger memory, 1-9 = route
        public int Slot;
        public double Value, Max, Mean, Min;
        public DateTime Time;
        public int Emissivity;    // hundredths
        public bool WindowEnabled;
        public int Window;        // thousandths
        public string Location;   // 4 characters
    }

    class Instrument
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        readonly object mLock = new object();
        int mEmissivity = 95;
        bool mWindowEnabled = true;
        int mWindow = 850;
        readonly string[] mRouteIds = new string[10];
        readonly List<Reading> mStored = new List<Reading>();
        readonly Dictionary<int, List<string>> mLocations = new Dictionary<int, List<string>>();
        int mTriggerCount;

        public Instrument()
        {
            mRouteIds[1] = "BOILER0001";
            mRouteIds[2] = "KILN0002";
            mRouteIds[3] = "FURNACE0003";
            DateTime t = new DateTime(2024, 3, 21, 14, 5, 30);
            Store(0, 523.4, t);
            Store(0, 541.7, t.AddMinutes(1));
            Store(0, 1210.5, t.AddMinutes(2));
            Store(1, 812.0, t.AddHours(1));
            Store(1, 806.6, t.AddHours(1).AddMinutes(3));
            Store(2, 356.2, t.AddHours(2));
        }

        Reading Store(int space, double value, DateTime time)
        {
            Reading r = new Reading
            {
                Space = space,
                Slot = mStored.Count(x => x.Space == space),
                Value = value,
                Max = value + 6.5,
                Mean = value + 1.5,
                Min = value - 4.0,
                Time = time,
                Emissivity = mEmissivity,
                WindowEnabled = mWindowEnabled,
                Window = mWindow,
                Location = "L" + (mStored.Count(x => x.Space == space) + 1).ToString("000"),
            };
            mStored.Add(r);
            return r;
        }

        /// <summary>
        /// The heartbeat: type B (C100), packet 0, units C, data I.
        /// </summary>
        public string Heartbeat { get { return "B0CI"; } }

        /// <summary>
        /// Answers one command with the lines to send back (without line ends).
        /// </summary>
        public List<string> Answer(string command)
        {
            lock (mLock)
            {
                string[] f = command.Split(',');
                List<string> lines = new List<string>();
                int n;
                switch (f[0])
                {
                    case "*":
                        lines.Add("*");
                        break;
                    case "RIF":
                        // family, software version, calibration date
                        lines.Add("RIF,B,L1X2,140224");
                        break;
                    case "REW":
                        lines.Add(string.Format(Inv, "REW,{0:000},{1},{2:0000}", mEmissivity, mWindowEnabled ? 1 : 0, mWindow));
                        break;
                    case "RRI":
                        n = Arg(f, 1);
                        lines.Add(string.Format(Inv, "RRI,{0},{1}", n, (n >= 1 && n <= 9 && mRouteIds[n] != null) ? mRouteIds[n] : "NONE"));
                        break;
                    case "RLI":
                        Download("RLI", 0, lines);
                        break;
                    case "RRT":
                        Download("RRT", Arg(f, 1), lines);
                        break;
                    case "DTR":
                        // A reading that the program charts at once and adds to its running
                        // statistics (packet code 4); it is also stored in the given memory space.
                        mTriggerCount++;
                        double value = 500 + (mTriggerCount * 173 % 1000) / 10.0;
                        Store(Math.Max(0, Arg(f, 1)), value, DateTime.Now);
                        lines.Add("B4CI+" + value.ToString("0000.0", Inv));
                        lines.Add("DTR,X");
                        break;
                    case "DME":
                        mStored.RemoveAll(r => r.Space == 0);
                        lines.Add("DME,X");
                        break;
                    case "DRE":
                        n = Arg(f, 1);
                        mStored.RemoveAll(r => r.Space == n);
                        lines.Add("DRE," + n + ",X");
                        break;
                    case "EEW":
                        // EEW,<emissivity in hundredths>,<window enabled 0/1>,<window in thousandths>
                        if (f.Length > 3)
                        {
                            mEmissivity = Arg(f, 1);
                            mWindowEnabled = f[2] == "1";
                            mWindow = Arg(f, 3);
                        }
                        lines.Add("EEW,OK");
                        break;
                    case "ERI":
                        // ERI,<route>,<route id>
                        n = Arg(f, 1);
                        if (n >= 1 && n <= 9 && f.Length > 2)
                            mRouteIds[n] = f[2];
                        lines.Add("ERI,OK");
                        break;
                    case "ERL":
                        // ERL,<route>,<index>,<location id>,<emissivity>,<window enabled>,<window>
                        n = Arg(f, 1);
                        if (!mLocations.ContainsKey(n))
                            mLocations[n] = new List<string>();
                        mLocations[n].Add(command);
                        lines.Add("ERL,OK");
                        break;
                    default:
                        lines.Add("?");
                        break;
                }
                return lines;
            }
        }

        static int Arg(string[] f, int i)
        {
            int v;
            return f.Length > i && int.TryParse(f[i], NumberStyles.Integer, Inv, out v) ? v : -1;
        }

        /// <summary>
        /// A download: a header with the count, then each stored reading as two lines (the
        /// instant value, then its P/A/V line with time, settings and slot), then a closing
        /// header. An empty memory gives the header with count 0 alone.
        /// </summary>
        void Download(string header, int space, List<string> lines)
        {
            List<Reading> readings = mStored.Where(r => r.Space == space).ToList();
            lines.Add(string.Format(Inv, "{0},{1:0000}", header, readings.Count));
            if (readings.Count == 0)
                return;
            foreach (Reading r in readings)
            {
                lines.Add("B4CI+" + r.Value.ToString("0000.0", Inv));
                string p = "P" + r.Max.ToString("0000.0", Inv) +
                           "A" + r.Mean.ToString("0000.0", Inv) +
                           "V" + r.Min.ToString("0000.0", Inv) +
                           r.Time.ToString("HH:mm:ssdd/MM/yy", Inv) +
                           (r.Emissivity / 100.0).ToString("0.00", Inv) +
                           (r.Window / 1000.0).ToString("0.000", Inv) +
                           (r.WindowEnabled ? "1" : "0") +
                           r.Location +
                           r.Space.ToString(Inv) +
                           r.Slot.ToString("00000", Inv);
                // A record line shorter than 68 characters would be taken for a seconds-post line.
                lines.Add(p.PadRight(68, '0'));
            }
            lines.Add(header + ",0000");
        }
    }

    static class Program
    {
        static readonly Instrument Device = new Instrument();

        static int Main(string[] args)
        {
            int tcpPort = -1;
            string pty = null;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--tcp") tcpPort = int.Parse(args[i + 1], CultureInfo.InvariantCulture);
                else if (args[i] == "--pty") pty = args[i + 1];
            }
            if (tcpPort < 0 && pty == null)
            {
                Console.Error.WriteLine("usage: CyclopsSimulator.exe [--tcp PORT] [--pty PATH]");
                return 2;
            }
            if (pty != null)
            {
                FileStream serial = new FileStream(pty, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
                Start(() => Serve(serial, false));
            }
            if (tcpPort >= 0)
            {
                TcpListener listener = new TcpListener(IPAddress.Loopback, tcpPort);
                listener.Start();
                Console.WriteLine("tcp " + ((IPEndPoint)listener.LocalEndpoint).Port);
                Start(() =>
                {
                    while (true)
                    {
                        TcpClient client = listener.AcceptTcpClient();
                        client.NoDelay = true;
                        Start(() => Serve(client.GetStream(), true));
                    }
                });
            }
            Console.Out.Flush();
            // Runs until whoever started it closes stdin (or kills it).
            while (Console.In.Read() >= 0) { }
            return 0;
        }

        static void Start(ThreadStart work)
        {
            Thread t = new Thread(() =>
            {
                try { work(); }
                catch (Exception) { }
            });
            t.IsBackground = true;
            t.Start();
        }

        /// <summary>
        /// Reads commands ending in CR, LF or both and answers each about 30 ms later, each answer
        /// in one write.
        /// </summary>
        static void Serve(Stream link, bool speakFirst)
        {
            if (speakFirst)
                Send(link, new List<string> { Device.Heartbeat });
            StringBuilder line = new StringBuilder();
            byte[] buffer = new byte[256];
            while (true)
            {
                int count = link.Read(buffer, 0, buffer.Length);
                if (count <= 0)
                    return;
                for (int i = 0; i < count; i++)
                {
                    char c = (char)buffer[i];
                    if (c != '\r' && c != '\n')
                    {
                        line.Append(c);
                        continue;
                    }
                    string command = line.ToString().Trim();
                    line.Clear();
                    if (command.Length == 0)
                        continue;
                    Thread.Sleep(30);
                    Send(link, Device.Answer(command));
                }
            }
        }

        static void Send(Stream link, List<string> lines)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(string.Concat(lines.Select(l => l + "\r\n")));
            lock (link)
            {
                link.Write(bytes, 0, bytes.Length);
                link.Flush();
            }
        }
    }
}
