using System;
using System.Diagnostics;
using ZENRERO.Pipeline.SharedLib;
using System.IO;
using System.IO.Pipes;
using System.Text;

namespace PipelineIntegrator
{
    /// <summary>
    /// Process state, pipe id and start info are static, so every instance shares one helper
    /// process and one pipe name.
    /// </summary>
    public class PipelineResponseService : IPipelineResponseService
    {
        static string? _pipelineShellPath;
        static ProcessStartInfo? _processStartInfo;
        static string? _namedPipeId;
        static Process? _process;
        public const string _serverName = ".";

        //initialize the process start info and named pipe id
        static void Initialize()
        {
            var assemblyLocation = System.Reflection.Assembly.GetExecutingAssembly().Location;
            var assemblyDirectory = Path.GetDirectoryName(assemblyLocation);
            var resourcesPath = Path.Combine(assemblyDirectory, "Resources");
            _pipelineShellPath = Path.Combine(resourcesPath, "PipelineShell.exe");
            _processStartInfo = new ProcessStartInfo()
            {
                FileName = _pipelineShellPath,
                CreateNoWindow = true,
            };

            //set the new named pipe id for the connection
            _namedPipeId = Guid.NewGuid().ToString();

            // The helper receives the pipe id as its argument, so client and server agree on the
            // name without further exchange.
            _processStartInfo.Arguments = " StartPipelineShell " + _namedPipeId;
        }

        public void StartPipelineShell()
        {
            //if there is an existing pipeline shell process, return
            if (_process != null && !_process.HasExited) return;

            //set the process start info and named pipe id
            Initialize();

            // Initialize runs before every start, so a restarted helper gets a fresh pipe id and
            // stale clients cannot reach it.
            _process = Process.Start(_processStartInfo);
        }

        public void ClosePipelineShell()
        {
            if (_process != null)
            {
                // Kills the helper but keeps the reference; the next GetResponse sees HasExited
                // (once the kill has taken effect, hence the wait) and starts a new one.
                _process.Kill();
                _process.WaitForExit();
            }
        }

        public string GetResponse(string inputArgs)
        {
            // The helper is started lazily, so callers need not call StartPipelineShell first.
            if (_process == null || _process.HasExited) StartPipelineShell();

            using (NamedPipeClientStream pipeClient = new NamedPipeClientStream(_serverName, _namedPipeId, PipeDirection.InOut))
            {
                // Connect polls in short steps until the helper has created the pipe server, and
                // gives up once the helper process has exited.
                while (true)
                {
                    try { pipeClient.Connect(100); break; }
                    catch (TimeoutException) when (_process != null && !_process.HasExited) { }
                    catch (TimeoutException)
                    {
                        throw new PipelineShellExecutionException("Error getting response from PipelineShell.exe", -1);
                    }
                }

                StreamReader? pipeReader = null;
                StreamWriter? pipeWriter = null;

                try
                {
                    pipeWriter = new StreamWriter(pipeClient, Encoding.UTF8) { AutoFlush = true };
                    // One request is one line; AutoFlush sends it before the reply is awaited.
                    pipeWriter.WriteLine(inputArgs);

                    pipeReader = new StreamReader(pipeClient, Encoding.UTF8);
                    string response = pipeReader.ReadLine();

                    // The helper replies with a path to a transfer file, not the data; a blank
                    // reply or a missing file counts as failure.
                    if (String.IsNullOrEmpty(response) || !File.Exists(response))
                    {
                        //error: pipeline shell was not successful. raise error;
                        throw new PipelineShellExecutionException("Error getting response from PipelineShell.exe", -1);
                    }

                    var dataTransferFileHandler = new TransferDataFileHandler(new FileInfo(response));
                    return dataTransferFileHandler.ReadFirstItem();
                }
                catch (Exception)
                {
                    // Any failure, including the one thrown just above, surfaces as this exception
                    // with exit code -1.
                    throw new PipelineShellExecutionException("Error getting response from PipelineShell.exe", -1);
                }
                finally
                {
                    //multiple dispose attempts is safe
                    pipeWriter?.Dispose();
                    pipeReader?.Dispose();
                }
            }

        }
    }
}
