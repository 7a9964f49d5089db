namespace GarbeRen.Revit;

using Autodesk.Revit.DB;

// This class is used to handle the duplicate type names when reloading the families into the project.
// The handler instructs the API to use the destination types
// (i.e. the types already in the project document) and not to use the source types (i.e. the types in the family being loaded).
// https://help.autodesk.com/view/RVT/2024/ENU/?guid=A_handling_the_loading_of_families_h
internal class RdoUseDestinationTypesHandler : IDuplicateTypeNamesHandler
{
    public DuplicateTypeAction OnDuplicateTypeNamesFound(DuplicateTypeNamesHandlerArgs args)
    {
        Logger.LogDebug($"{nameof(RdoUseDestinationTypesHandler)}.{nameof(OnDuplicateTypeNamesFound)}");
        // Always keeps the project's existing types, so reloading a family never overwrites a type
        // that shares a name.
        return DuplicateTypeAction.UseDestinationTypes;
    }
}
