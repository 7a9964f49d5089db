// Stand-in for Dynamo for Revit (DynamoRevitDS.dll): DynamoRevit, the external command that starts Dynamo inside
// Revit, its command data, and the model it runs graphs in. Dynamo itself is not rebuilt: the model records
// the graph it was asked to open and each run it was asked for, and evaluates nothing.
using System.Collections.Generic;
using Autodesk.Revit.UI;
using Dynamo.Models;

namespace Dynamo.Applications
{
    public class DynamoRevitCommandData
    {
        public UIApplication Application { get; set; }
        public IDictionary<string, string> JournalData { get; set; } = new Dictionary<string, string>();
    }

    public class DynamoRevit
    {
        /// <summary>
        /// The model of the Dynamo session started by the last ExecuteCommand; null before the first.
        /// </summary>
        public static DynamoModel RevitDynamoModel { get; private set; }

        /// <summary>
        /// Starts a session; a dynPath journal entry opens that graph, and dynPathExecute "True" with
        /// dynForceManualRun not "True" runs it at once.
        /// </summary>
        public Result ExecuteCommand(DynamoRevitCommandData commandData)
        {
            RevitDynamoModel = new DynamoModel();
            var journal = commandData?.JournalData ?? new Dictionary<string, string>();
            if (journal.TryGetValue("dynPath", out var path) && !string.IsNullOrEmpty(path))
            {
                journal.TryGetValue("dynForceManualRun", out var manual);
                RevitDynamoModel.OpenFileFromPath(path, manual == true.ToString());
                if (journal.TryGetValue("dynPathExecute", out var execute) && execute == true.ToString() && manual != true.ToString())
                    RevitDynamoModel.ForceRun();
            }
            return Result.Succeeded;
        }
    }
}

namespace Dynamo.Models
{
    /// <summary>
    /// The Dynamo model (in Dynamo it comes from DynamoCore): the open graph and the runs asked of it.
    /// </summary>
    public class DynamoModel
    {
        public string CurrentWorkspacePath { get; private set; }
        public bool ForceManualExecutionMode { get; private set; }
        public int RunCount { get; private set; }

        public void OpenFileFromPath(string filePath, bool forceManualExecutionMode = false)
        {
            CurrentWorkspacePath = filePath;
            ForceManualExecutionMode = forceManualExecutionMode;
        }

        public void ForceRun() => RunCount++;
    }
}
