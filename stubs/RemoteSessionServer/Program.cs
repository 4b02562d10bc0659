// Stand-in for the remote-session server, which can't be had here: the command-line start (PORT LICENCE PASSWORD), and without arguments the placeholder client its links download.
using System;
using System.IO;
using System.Threading;

namespace RemoteSessionServer
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                // Downloaded and started by the operator's client as its remote-session client.
                Console.WriteLine("Stand-in remote-session client: the session has started; there is no screen to share here. Press Enter to close.");
                Console.ReadLine();
                return 0;
            }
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
