// Stand-in for the 32feet Bluetooth library's addresses and end points (namespace InTheHand.Net).
// A simulated device's address is the TCP end point it listens on.
using System;
using System.Net;

namespace InTheHand.Net
{
    public class BluetoothAddress
    {
        internal BluetoothAddress(IPEndPoint endPoint)
        {
            EndPoint = endPoint;
        }

        internal IPEndPoint EndPoint { get; private set; }
    }

    public class BluetoothEndPoint
    {
        public BluetoothEndPoint(BluetoothAddress address, Guid service)
        {
            Address = address;
            Service = service;
        }

        public BluetoothAddress Address { get; private set; }
        public Guid Service { get; private set; }
    }
}
