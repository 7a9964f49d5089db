// Stand-in for the Pipeline Connect add-in's delta-comparison export naming, which the Revit add-in (013,
// PCONTools.GetFullNameOfExportXrayFile) reaches by reflection: PCON.Revit.DeltaComparison.ComparisonExportServices
// and PCON.Revit.External_Event_Handlers.DeltaComparisonHandler.
using System.IO;
using Autodesk.Revit.DB;

namespace PCON.Revit.DeltaComparison
{
    public class ComparisonExportServices
    {
        /// <summary>
        /// The option set's code, its name, or both joined by "-", as the naming options ask; the code
        /// when neither is asked for.
        /// </summary>
        public string GetFileNameBasedOnFileNamingOption(string code, string name, bool useCode, bool useName)
        {
            if (useCode && useName) return code + "-" + name;
            return useName ? name : code;
        }

        public string GetFullNameOfComparisonExportFile(string path, string fullFileName, string fileName) => Path.Combine(path, fullFileName);
    }
}

namespace PCON.Revit.External_Event_Handlers
{
    /// <summary>
    /// The add-in's export naming options; this stand-in has no options dialog, so files are named by
    /// option set code only.
    /// </summary>
    public static class DeltaComparisonHandler
    {
        public static bool GetOptionSetCodeIsChecked(Document doc) => true;

        public static bool GetOptionSetNameIsChecked(Document doc) => false;
    }
}
