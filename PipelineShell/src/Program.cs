/*
 * Serves a named pipe in an endless loop, one request per connection. A client sends one line made
 * of a command name and a transfer file path. ExecuteCommand reads that file's parameters, checks
 * their count and calls the matching Pipeline method. Main then writes the shared _pipeline's
 * PipelineOutput back as one reply line. The process only returns when its start arguments are
 * wrong.
 */
using RestSharp;
using System;
using System.IO;
using System.IO.Pipes;
using System.Text;
using Newtonsoft.Json;
using PipelineShell;
using ZENRERO.Pipeline.SharedLib;
using Pipeline.Shared.DataTypes.Entities;
using Pipeline.ClientManager.Client;
using PipelineShell.Helpers;

namespace PipelineShell
{
    class Program
    {
        /// <summary>
        /// Replaced on every ExecuteCommand call and read back by Main right afterwards, so its
        /// output always belongs to the request just handled.
        /// </summary>
        private static Pipeline _pipeline;

        /// <summary>
        /// Returned by Main for bad start arguments and by ExecuteCommand for failed checks.
        /// </summary>
        private enum ExitCode : int
        {
            Success     = 0,
            Failure     = 1
        }

        static int Main(string[] args)
        {
            string pipeName = string.Empty;
            // Only the exact form "StartPipelineShell name" starts the server. For example,
            // "StartPipelineShell ShellPipe" listens on ShellPipe, while a single argument or
            // another first word returns 1.
            if (args.Length == 2)
            {
                if (args[0] == "StartPipelineShell")
                {
                    pipeName = args[1];
                }
            }

            if (string.IsNullOrEmpty(pipeName))
                return (int)ExitCode.Failure;

            NamedPipeServerStream nextPipeServer = null;
            while (true)
            {
                // The first pass creates the server; every later pass reuses the instance opened
                // early in the previous pass. The limit of 2 lets that waiting instance exist
                // alongside the connected one.
                using (NamedPipeServerStream pipeServer = nextPipeServer ?? new NamedPipeServerStream(pipeName, PipeDirection.InOut, 2))
                {
                    Console.WriteLine("Waiting for client connection...");

                    // Blocks until a client connects to this instance.
                    pipeServer.WaitForConnection();
                    // The next instance opens before this one closes, so a client that comes in between waits for it instead of being dropped.
                    nextPipeServer = new NamedPipeServerStream(pipeName, PipeDirection.InOut, 2);
                    Console.WriteLine("Client connected.");

                    StreamReader reader = null;
                    StreamWriter writer = null;

                    try
                    {
                        reader = new StreamReader(pipeServer, Encoding.UTF8);
                        // Reads a single newline-terminated request. If the client closes without
                        // sending a line, ReadLine gives null, Trim throws, and the catch below
                        // logs it and sends no reply.
                        var messageFromClient = reader.ReadLine();
                        Console.WriteLine("Received from client: " + messageFromClient);

                        // Splits only at the first space. For example, "GetVersion my data.txt"
                        // gives "GetVersion" and "my data.txt", so a path containing spaces stays
                        // whole.
                        var arguments = messageFromClient.Trim().Split(new[] { ' ' }, 2);

                        // AutoFlush sends the reply as soon as WriteLine runs, before the streams
                        // are disposed.
                        writer = new StreamWriter(pipeServer, Encoding.UTF8) { AutoFlush = true };
                        // The exit code does not decide whether a reply is sent.
                        var exitCode = ExecuteCommand(arguments);

                        // This runs even after a failed check or an unknown command. In that case
                        // it returns whatever the fresh Pipeline holds without any of its methods
                        // having run.
                        var responseOutput = _pipeline.PipelineOutput;

                        writer.WriteLine(responseOutput);
                        Console.WriteLine("Sent response to client.");
                    }
                    catch (Exception ex)
                    {
                        // Errors from reading, the transfer file or a Pipeline method are printed,
                        // and the loop moves on to the next connection with no reply sent.
                        Console.WriteLine("Error: " + ex.Message);
                    }
                    finally
                    {
                        // Disposing either stream also closes pipeServer, which ends this
                        // connection before the next pass starts waiting.
                        writer?.Dispose();
                        reader?.Dispose();
                    }
                }
            }
        }

        /// <summary>
        /// Every case expects exactly a command name and a file path, then a fixed number of
        /// parameters read from that file. The count is 2 for the level comparison, the houses list
        /// and GetVersion, 4 for DeleteComparisonGroup and SetHouseComparisonGroupToPipeline, and 3
        /// for the rest. A name matching no case runs nothing and still returns Success.
        /// </summary>
        private static int ExecuteCommand(string[] arguments)
        {
            // Created before the switch, so even an unknown command or failed check leaves Main a
            // new instance to read output from.
            _pipeline = new Pipeline();
            TransferDataFileHandler dataHandler;
            string[] parameters;

            switch (arguments[0])
            {
                case "GetResourceClientManagerSignature":
                    {
                        // Length is 1 when the request line held no space, so a bare command name
                        // fails here.
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        // The transfer file named by the client supplies the parameters; the
                        // request line itself carries only its path.
                        parameters = dataHandler.Read();
                        // This command takes three parameters, so for example a two-line file
                        // returns Failure without contacting Pipeline.
                        if (parameters.Length != 3) { return (int)ExitCode.Failure; }
                        _pipeline.GetResourceClientManagerSignature(parameters);
                        break;
                    }
                case "GetBIMImportPreview":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        if (parameters.Length != 3) { return (int)ExitCode.Failure; }
                        _pipeline.GetBIMImportPreview(parameters);
                        break;
                    }
                case "GetDeltaAsBuiltMaximumLevelComparison":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        // Unlike the commands above it, this comparison takes only two parameters.
                        if (parameters.Length != 2) { return (int)ExitCode.Failure; }
                        _pipeline.GetDeltaAsBuiltMaximumLevelComparison(parameters);
                        break;
                    }

                case "GetAllActiveJobsFromPipeline":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        if (parameters.Length != 3) { return (int)ExitCode.Failure; }
                        _pipeline.GetAllActiveJobsFromPipeline(parameters);
                        break;
                    }
                case "GetAllHousesFromPipeline":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        // Two parameters here as well.
                        if (parameters.Length != 2) { return (int)ExitCode.Failure; }
                        _pipeline.GetAllHousesFromPipeline(parameters);
                        break;
                    }
                case "GetVersion":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        // GetVersion also needs two parameters from its transfer file.
                        if (parameters.Length != 2) { return (int)ExitCode.Failure; }
                        _pipeline.GetVersion(parameters);
                        break;
                    }

                case "SendProductsToPipeline":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        if (parameters.Length != 3) { return (int)ExitCode.Failure; }
                        // Sending products uses the common count of three.
                        _pipeline.SendProductsToPipeline(parameters);
                        break;
                    }
                case "GetHouseComparisonGroupsFromPipeline":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        if (parameters.Length != 3) { return (int)ExitCode.Failure; }
                        _pipeline.GetHouseComparisonGroupsFromPipeline(parameters);
                        break;
                    }
                case "GetBIMImportFiles":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        if (parameters.Length != 3) { return (int)ExitCode.Failure; }
                        _pipeline.GetBIMImportFiles(parameters);
                        break;
                    }
                case "DeleteComparisonGroup":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        // Deleting a comparison group needs four parameters, one more than most
                        // commands.
                        if (parameters.Length != 4) { return (int)ExitCode.Failure; }
                        _pipeline.DeleteComparisonGroup(parameters);
                        break;
                    }
                case "DeleteBIMImportById":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        if (parameters.Length != 3) { return (int)ExitCode.Failure; }
                        _pipeline.DeleteBIMImportById(parameters);
                        break;
                    }
                case "SetHouseComparisonGroupToPipeline":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        // Setting a comparison group also needs four parameters.
                        if (parameters.Length != 4) { return (int)ExitCode.Failure; }
                        _pipeline.SetHouseComparisonGroupToPipeline(parameters);
                        break;
                    }
                case "InitiateComparisonInPipeline":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        if (parameters.Length != 3) { return (int)ExitCode.Failure; }
                        _pipeline.InitiateComparisonInPipeline(parameters);
                        break;
                    }
                case "GetStructuralHouseOptions":
                    {
                        if (arguments.Length != 2) { return (int)ExitCode.Failure; }
                        dataHandler = new TransferDataFileHandler(new FileInfo(arguments[1]));
                        parameters = dataHandler.Read();
                        if (parameters.Length != 3) { return (int)ExitCode.Failure; }
                        _pipeline.GetStructuralHouseOptions(parameters);
                        break;
                    }
            }

            // Reached after any case that passed both checks and called its Pipeline method, and
            // also when no case matched.
            return (int) ExitCode.Success;
        }
    }
}
