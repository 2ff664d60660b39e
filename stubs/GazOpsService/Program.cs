// Stand-in (stubs/): the command line of the GazOps gazetteer service and login stand-ins.
//   mono GazOpsService.exe <port>   serves both on 127.0.0.1:<port> until the process is ended
//   mono GazOpsService.exe deploy   puts the local gazetteer driver where 008 looks for drivers
using System;
using System.Linq;
using System.Threading;

namespace GazOpsStubs
{
    static class Program
    {
        static int Main(string[] args)
        {
            int port;
            if (args.Length == 1 && args[0] == "deploy")
            {
                Console.WriteLine("Local gazetteer driver deployed to " + LocalGazetteerPublisher.Deploy());
                return 0;
            }
            if (args.Length != 1 || !int.TryParse(args[0], out port))
            {
                Console.Error.WriteLine("usage: GazOpsService.exe <port> | deploy");
                return 2;
            }
            GazopsServiceStub service = GazopsServiceStub.Start(port);
            Console.WriteLine("GazOps service stand-in: " + service.Url);
            Console.WriteLine("Login stand-in: " + service.LoginUrl);
            Console.WriteLine("Gazetteers: " + GazopsServiceStub.AddressGazetteer + ", " + GazopsServiceStub.StreetGazetteer + " (not subscribed)");
            Console.WriteLine("Users: " + string.Join(", ", GazopsServiceStub.Users.Select(u => u.Key + "/" + u.Value)));
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
