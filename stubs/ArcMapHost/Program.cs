// Stand-in for ArcMap: starts the host window with an add-in.
// Usage: ArcMapHost [-sr CODE] Config.esriaddinx [library folder]
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace ArcMapHost
{
    static class Program
    {
        [STAThread]
        static int Main(string[] args)
        {
            int spatialReference = 27700;
            var rest = new List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "-sr" && i + 1 < args.Length) spatialReference = int.Parse(args[++i]);
                else rest.Add(args[i]);
            }
            if (rest.Count == 0)
            {
                Console.Error.WriteLine("Usage: ArcMapHost [-sr CODE] Config.esriaddinx [library folder]");
                return 2;
            }
            Application.EnableVisualStyles();
            Application.Run(new HostForm(rest[0], rest.Count > 1 ? rest[1] : null, spatialReference));
            return 0;
        }
    }
}
