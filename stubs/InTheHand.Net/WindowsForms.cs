// Stand-in for the 32feet Bluetooth library's device picker (namespace InTheHand.Windows.Forms):
// a plain dialog listing what BluetoothClient discovery finds.
using System;
using System.Windows.Forms;
using InTheHand.Net.Sockets;

namespace InTheHand.Windows.Forms
{
    public class SelectBluetoothDeviceDialog : Form
    {
        private ListBox mList = new ListBox();

        public SelectBluetoothDeviceDialog()
        {
            Text = "Select Bluetooth Device";
            mList.Dock = DockStyle.Fill;
            Controls.Add(mList);
        }

        public bool ShowUnknown { get; set; }
        public bool ShowRemembered { get; set; }
        public bool ShowAuthenticated { get; set; }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            using (BluetoothClient client = new BluetoothClient())
            {
                // Only names are listed and no pick is kept, unlike the 32feet dialog's
                // SelectedDevice.
                foreach (BluetoothDeviceInfo device in client.DiscoverDevices(255, ShowAuthenticated, ShowRemembered, ShowUnknown, false))
                    mList.Items.Add(device.DeviceName);
            }
        }
    }
}
