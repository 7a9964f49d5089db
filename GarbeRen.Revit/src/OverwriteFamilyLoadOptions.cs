/*
 * Answers Revit's family-load prompts so that a family already in the document is overwritten
 * along with its parameter values.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using QLM;

namespace GarbeRen.Revit
{
    internal class OverwriteFamilyLoadOptions : IFamilyLoadOptions
    {

        public OverwriteFamilyLoadOptions()
        {
        }



        /// <summary>
        /// Returning true regardless of familyInUse lets the load proceed even when instances of
        /// the family are placed.
        /// </summary>
        public bool OnFamilyFound(bool familyInUse, ref bool overwriteParameterValues)
        {
            Logger.LogDebug($"{nameof(OverwriteFamilyLoadOptions)}.{nameof(OnFamilyFound)}");

            // Allow overwriting of the family
            overwriteParameterValues = true;
            return true;
        }

        /// <summary>
        /// For a shared family already present, the project's copy is kept as the source, but its
        /// parameter values are still overwritten.
        /// </summary>
        public bool OnSharedFamilyFound(Family sharedFamily, bool familyInUse, ref FamilySource source, ref bool overwriteParameterValues)
        {
            Logger.LogDebug($"{nameof(OverwriteFamilyLoadOptions)}.{nameof(OnSharedFamilyFound)}");

            // Use the existing family in the document
            source = FamilySource.Project;
            overwriteParameterValues = true;

            return true;
        }
    }
}
