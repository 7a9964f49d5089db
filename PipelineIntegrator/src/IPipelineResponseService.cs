/*
 * Contract for starting and closing a shell and sending it string requests.
 */
namespace PipelineIntegrator
{
    public interface IPipelineResponseService
    {
        void StartPipelineShell();
        void ClosePipelineShell();
        string GetResponse(string inputArgs);
    }
}
