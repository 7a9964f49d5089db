/*
 * Runs the Dynamo script selected in the Dynomite window's tree through DynamoRevit from Revit's
 * API context. The journal data opens the file at the script's full path without Dynamo's UI,
 * executes it automatically and shuts the model down afterwards. Only the Execute request runs
 * anything, and the window's WaitingForRevit flag is cleared after any request.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Dynamo.Applications;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Views;
using GarbeRen.Logging;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit
{
    public class DynomiteHandler : IExternalEventHandler
    {
        public DynomiteRequest request;
        public Dynomite vDynomite;

        public DynomiteHandler()
        {
        }

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(DynomiteHandler)}.{request}");
            var uidoc = app.ActiveUIDocument;
            var doc = uidoc.Document;

            if (request == DynomiteRequest.Execute)
            {
                try
                {
                    // A null selection throws at the FileInfo access, and a non-FileModel item
                    // throws at the cast; both are caught and logged, and no script runs.
                    var fileModel = (FileModel)vDynomite.tvScripts.SelectedItem;
                    string fullPath = fileModel.FileInfo.FullName;

                    var dynamo = new DynamoRevit();
                    var data = new DynamoRevitCommandData();
                    data.Application = app;

                    // Journal values are strings, so booleans are converted, for example
                    // false.ToString() gives "False".
                    IDictionary<string, string> dataJournal = new Dictionary<string, string>
                    {
                        { "dynShowUI", false.ToString() },
                        { "dynAutomation", true.ToString() },
                        { "dynPath", fullPath },
                        { "dynPathExecute", true.ToString() },
                        { "dynForceManualRun", false.ToString() },
                        { "dynModelShutDown", true.ToString() },
                        { "dynModelNodesInfo", false.ToString() },
                    };

                    data.JournalData = dataJournal;
                    dynamo.ExecuteCommand(data);
                }
                catch (Exception ex)
                {
                    Logger.LogCritical($"Error in {nameof(DynomiteHandler)}.{nameof(Execute)}", ex);
                }
            }
            vDynomite.WaitingForRevit = false;
        }

        public string GetName()
        {
            return null;
        }
    }
}
