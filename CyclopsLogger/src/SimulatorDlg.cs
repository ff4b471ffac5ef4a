using System.Windows.Forms;

namespace CyclopsLogger
{
    /// <summary>
    /// Window for the simulation mode. Only CyclopsDevice.m_SimWindow names it and nothing opens it.
    /// </summary>
    public class SimulatorDlg : Form
    {
    }
}
