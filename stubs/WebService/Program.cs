// Stand-in for the life-cycle-assessment web service (not the real service): console host.
using System;
using System.Threading;

namespace SeltaDexWebService
{
    static class Program
    {
        // Usage: SeltaDexWebService.exe [port]; stops on Enter, runs on when stdin is not interactive.
        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 18931;
            var server = Server.Start(port);
            Console.WriteLine("SeltaDexWebService stand-in listening on http://127.0.0.1:" + port + "/");
            if (Console.IsInputRedirected || Console.ReadLine() == null) Thread.Sleep(Timeout.Infinite);
            server.Stop();
        }
    }
}
