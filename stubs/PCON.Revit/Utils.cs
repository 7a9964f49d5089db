// Stand-in for PCON.Revit.API.Utils of the Pipeline Connect add-in: the path of the add-in's local quantity
// (Xray) database, and the Pipeline house a project is linked to.
using Autodesk.Revit.DB;

namespace PCON.Revit.API
{
    public static class Utils
    {
        private static string databasePath = "";

        public static string getDatabasePath() => databasePath;

        public static void setDatabasePath(string path) => databasePath = path ?? "";

        /// <summary>
        /// The linked house's code, or "" when the project is not linked to a Pipeline asset.
        /// </summary>
        public static string getHouseCodeFromProject(Document doc) =>
            MySchemas.GetPipelineAsset(doc)?.Get<string>("PipelineAssetCode") ?? "";

        public static string getHouseNameFromProject(Document doc) =>
            MySchemas.GetPipelineAsset(doc)?.Get<string>("PipelineAssetName") ?? "";
    }
}
