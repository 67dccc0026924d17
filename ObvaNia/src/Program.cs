using System;
using System.Windows.Forms;

namespace ObvaNia
{
    static class Program
    {
        /// <summary>
        /// Starts the device manager on the configuration file named by the first argument.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.Run(new DeviceManForm(args[0]));
        }
    }
}
