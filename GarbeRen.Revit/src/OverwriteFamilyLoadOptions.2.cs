/*
 * Revit family-load callback options that always reload over an existing family.
 */
using Autodesk.Revit.DB;
namespace GarbeRen.Revit;
internal class OverwriteFamilyLoadOptions : IFamilyLoadOptions
{
    public OverwriteFamilyLoadOptions()
    {
    }

    public bool OnFamilyFound(bool familyInUse, out bool overwriteParameterValues)
    {
        Logger.LogDebug($"{"OverwriteFamilyLoadOptions"}.{"OnFamilyFound"}", null);
        // Returning true loads the family anyway, even when it is in use, and replaces existing
        // parameter values.
        overwriteParameterValues = true;
        return true;
    }

    public bool OnSharedFamilyFound(Family sharedFamily, bool familyInUse, out FamilySource source,
        out bool overwriteParameterValues)
    {
        Logger.LogDebug($"{"OverwriteFamilyLoadOptions"}.{"OnSharedFamilyFound"}", null);
        // Nested shared families keep the version already in the project.
        source = FamilySource.Project;
        overwriteParameterValues = true;
        return true;
    }
}
