// Stand-in for the remote-session server, which can't be had here: the command-line start (PORT LICENCE PASSWORD).
using System;
using System.IO;
using System.Threading;

namespace RemoteSessionServer
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 3 || !int.TryParse(args[0], out int port))
            {
                Console.Error.WriteLine("Usage: mono RemoteSessionServer.exe PORT LICENCE_NUMBER LICENCE_PASSWORD");
                return 2;
            }
            // The client version is seeded from the data file beside the program.
            string version = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "client-version.txt")).Trim();
            var server = new RemoteSessionListener(port, args[1], args[2], version);
            server.Start();
            Console.WriteLine("Remote-session stand-in at " + server.Address + "/xmlrpcsecure; stop it with Ctrl+C.");
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
