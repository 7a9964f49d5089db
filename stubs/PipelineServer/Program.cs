// Stand-in for the Pipeline server's host: starts the in-memory PipelineServer on the address given.
using System;
using System.Threading;

namespace PipelineServer
{
    internal static class Program
    {
        /// <summary>
        /// PipelineServer.exe &lt;address&gt; &lt;dataFile&gt;, e.g. http://127.0.0.1:8085/ pipeline-data.json
        /// </summary>
        private static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("Usage: PipelineServer.exe <address, e.g. http://127.0.0.1:8085/> <data file, e.g. pipeline-data.json>");
                return 1;
            }
            var server = new PipelineServer(args[0], PipelineData.Load(args[1]));
            server.Start();
            Console.WriteLine("Pipeline server stand-in listening on " + args[0]);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
