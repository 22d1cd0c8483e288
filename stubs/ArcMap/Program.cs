// Stand-in for the desktop GIS host program: its start.
using System;
using System.Windows.Forms;

namespace ArcMapHost
{
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            var host = Host.Open(args.Length > 0 ? args[0] : "clues.map");
            Application.Run(new HostForm(host));
        }
    }
}
