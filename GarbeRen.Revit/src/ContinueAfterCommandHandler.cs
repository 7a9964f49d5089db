/*
 * Completes a shared TaskCompletionSource from Revit's API context, setting its result to true
 * when the event runs so that awaiting code resumes. A second run would make SetResult throw on
 * the completed task; that exception is caught and logged.
 */
using System;
using System.Threading.Tasks;
using Autodesk.Revit.UI;
using GarbeRen.Logging;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit;
public class ContinueAfterCommandHandler : IExternalEventHandler
{
    private TaskCompletionSource<bool> _tcs;

    public ContinueAfterCommandHandler(TaskCompletionSource<bool> tcs) => _tcs = tcs;

    public void Execute(UIApplication app)
    {
        Logger.LogInfo(nameof(ContinueAfterCommandHandler));
        try
        {
            _tcs.SetResult(true);
        }
        catch (Exception e)
        {
            Logger.LogCritical($"Error in {nameof(ContinueAfterCommandHandler)}.{nameof(Execute)}", e);
        }
    }
    public string GetName()
    {
        return nameof(ContinueAfterCommandHandler);
    }
}
