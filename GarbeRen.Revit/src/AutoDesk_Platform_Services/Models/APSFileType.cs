namespace GarbeRen.Revit.AutoDesk_Platform_Services.Models;

/// <summary>
/// The kinds of item the hubs browser can filter on. All shows every item.
/// </summary>
public enum APSFileType
{
    All,
    Revit_CloudModel,
    Other
}
