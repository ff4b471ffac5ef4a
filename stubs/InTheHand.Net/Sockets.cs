// Stand-in for the 32feet Bluetooth library's client and device info (namespace InTheHand.Net.Sockets).
// There is no Bluetooth here: the devices "in range" are the simulated instruments named by the
// environment variable CYCLOPS_BT_DEVICES, as "Name=host:port" entries separated by ';'
// (for example "CyclopsSim=127.0.0.1:5005"). Without it nothing is discovered. A connection is a
// TCP connection to the named end point, and GetStream hands out its stream. As with a socket, a
// closed client can't connect again.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace InTheHand.Net.Sockets
{
    public class BluetoothDeviceInfo
    {
        internal BluetoothDeviceInfo(string name, BluetoothAddress address)
        {
            DeviceName = name;
            DeviceAddress = address;
        }

        public string DeviceName { get; private set; }
        public BluetoothAddress DeviceAddress { get; private set; }
    }

    public class BluetoothClient : IDisposable
    {
        public const string DevicesVariable = "CYCLOPS_BT_DEVICES";

        private TcpClient mTcp;
        private string mPin;
        private bool mClosed;

        public BluetoothDeviceInfo[] DiscoverDevices(int maxDevices, bool authenticated, bool remembered, bool unknown, bool discoverableOnly)
        {
            List<BluetoothDeviceInfo> found = new List<BluetoothDeviceInfo>();
            string setting = Environment.GetEnvironmentVariable(DevicesVariable);
            if (string.IsNullOrEmpty(setting))
                return found.ToArray();
            foreach (string entry in setting.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (found.Count >= maxDevices)
                    break;
                int eq = entry.IndexOf('=');
                int colon = entry.LastIndexOf(':');
                IPAddress ip;
                int port;
                if (eq > 0 && colon > eq &&
                    IPAddress.TryParse(entry.Substring(eq + 1, colon - eq - 1), out ip) &&
                    int.TryParse(entry.Substring(colon + 1), out port))
                {
                    found.Add(new BluetoothDeviceInfo(entry.Substring(0, eq).Trim(), new BluetoothAddress(new IPEndPoint(ip, port))));
                }
            }
            return found.ToArray();
        }

        public BluetoothDeviceInfo[] DiscoverDevicesInRange()
        {
            return DiscoverDevices(255, false, false, true, true);
        }

        public void SetPin(string pin)
        {
            mPin = pin;
        }

        public void Connect(BluetoothEndPoint remoteEP)
        {
            if (mClosed)
                throw new ObjectDisposedException(GetType().FullName);
            TcpClient tcp = new TcpClient(remoteEP.Address.EndPoint.AddressFamily);
            tcp.Connect(remoteEP.Address.EndPoint);
            mTcp = tcp;
        }

        public Stream GetStream()
        {
            if (mTcp == null)
                throw new InvalidOperationException("Not connected.");
            return mTcp.GetStream();
        }

        public void Close()
        {
            if (mTcp != null)
                mTcp.Close();
            mTcp = null;
            mClosed = true;
        }

        public void Dispose()
        {
            Close();
        }
    }
}
