// Stand-in for the 32feet Bluetooth library's service classes (namespace InTheHand.Net.Bluetooth).
using System;

namespace InTheHand.Net.Bluetooth
{
    public static class BluetoothService
    {
        /// <summary>The serial port profile's service class.</summary>
        public static readonly Guid SerialPort = new Guid("00001101-0000-1000-8000-00805F9B34FB");
    }
}
