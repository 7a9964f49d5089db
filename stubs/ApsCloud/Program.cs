// Stand-in for the cloud sign-in and data-management service (APS) that GarbeRen.Revit's
// AutoDesk_Platform_Services client calls. Start: ApsCloud.exe <port> [token lifetime in seconds].
using System;
using System.Threading;

namespace ApsCloud;

public static class Program
{
    public static int Main(string[] args)
    {
        if (args.Length < 1 || !int.TryParse(args[0], out int port))
        {
            Console.Error.WriteLine("usage: ApsCloud.exe <port> [token lifetime in seconds]");
            return 2;
        }

        int lifetime = args.Length > 1 && int.TryParse(args[1], out int seconds) ? seconds : 3600;

        var server = new ApsCloudServer(port, lifetime);
        server.Start();
        Console.WriteLine($"ApsCloud stand-in listening on {server.BaseUrl}");

        Thread.Sleep(Timeout.Infinite);
        return 0;
    }
}
