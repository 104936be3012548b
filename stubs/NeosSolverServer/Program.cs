// Stand-in for the NEOS solver server: runs NeosServer on this machine until Enter is pressed.
// Usage: mono NeosSolverServer.exe [prefix], prefix by default http://127.0.0.1:3332/
using System;

namespace NeosSolverServer
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            string prefix = args.Length > 0 ? args[0] : "http://127.0.0.1:3332/";
            using (var server = new NeosServer(prefix))
            {
                server.Start();
                Console.WriteLine("NEOS stand-in listening on " + prefix);
                Console.ReadLine();
            }
        }
    }
}
