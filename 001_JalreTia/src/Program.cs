using System;
using System.Windows.Forms;

namespace JalreTia
{
    // The host's start: sets up GlobalData (settings, plug-ins, servers), runs the main window, stops the servers on exit.
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            GlobalData.Instance(args);
            Application.Run(new MainForm());
            GlobalData.ServerManager.StopServers();
        }
    }
}
