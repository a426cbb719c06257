// Start of the NetSuite stand-in (see NetSuiteServer.cs): NetSuite.StandIn.exe [seed file] [port]
using System;
using System.IO;

namespace NetSuiteStandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string seed = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.xml");
            int port = args.Length > 1 ? int.Parse(args[1]) : 0;
            using (var server = new NetSuiteServer(seed))
            {
                server.Start(port);
                Console.WriteLine("NetSuite stand-in listening on " + server.BaseUrl + " (web services: " + server.BaseUrl + "/services/NetSuitePort_2023_1). Press Enter to stop.");
                // Enter stops it; started in the background with no input, it runs until it is killed.
                if (Console.ReadLine() == null) System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
            return 0;
        }
    }
}
