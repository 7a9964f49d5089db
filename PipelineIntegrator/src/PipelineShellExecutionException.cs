/*
 * Exception holding a message plus an integer exit code; the response service throws it with -1.
 */
using System;

namespace PipelineIntegrator
{
    public class PipelineShellExecutionException : Exception
    {
        public int ExitCode { get; }

        public PipelineShellExecutionException(string message, int exitCode) : base(message)
        {
            ExitCode = exitCode;
        }

    }
}
