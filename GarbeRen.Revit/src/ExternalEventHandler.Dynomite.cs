/*
 * Runs the Dynamo script selected in the Dynomite window. The selected tree item is cast to
 * FileModel, and its full path goes into journal data that tells DynamoRevit to open and run it
 * with no UI and then shut the model down. Execute then passes this data, together with the
 * current UIApplication, to the command.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Dynamo.Applications;
using GarbeRen.Revit.Views;
using wf = System.Windows.Forms;
using GarbeRen.Common.Models;
using System;
using System.Collections.Generic;

namespace GarbeRen.Revit
{
    public class DynomiteHandler : IExternalEventHandler
    {
        public DynomiteRequest request;
        public Dynomite vDynomite;
        public DynomiteHandler()
        { }

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(DynomiteHandler)}.{request.ToString()}");

            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;

            // Any other request only resets WaitingForRevit.
            if (request == DynomiteRequest.Execute)
            {
                try
                {

                    // If nothing is selected or the item is not a FileModel, the cast throws and
                    // the catch below logs it.
                    FileModel fm = (FileModel)vDynomite.tvScripts.SelectedItem;
                    string absDynamoPath = fm.FileInfo.FullName;

                    DynamoRevit dynRevit = new DynamoRevit();
                    DynamoRevitCommandData dynCommandData = new DynamoRevitCommandData();
                    dynCommandData.Application = app;
                    IDictionary<string, string> keyValuePairs = new Dictionary<string, string>
            {
            { "dynShowUI", false.ToString() },
            { "dynAutomation", true.ToString() },
            { "dynPath", absDynamoPath },
            { "dynPathExecute", true.ToString() },
            { "dynForceManualRun", false.ToString() },
            { "dynModelShutDown", true.ToString() },
            { "dynModelNodesInfo", false.ToString() }
            };

                    dynCommandData.JournalData = keyValuePairs;
                    dynRevit.ExecuteCommand(dynCommandData);
                }

                catch (Exception ex)
                {
                    Logger.LogCritical($"Error in {nameof(DynomiteHandler)}.Execute", ex);
                }
            }

            // Reset outside the try, so the window leaves its waiting state even after a failed
            // run.
            vDynomite.WaitingForRevit = false;
        }

        // Name of this External Events Handler class.
        public string GetName()
        { return null; }
    }

}
