namespace GarbeRen.Revit.AutoDesk_Platform_Services.Models;

/// <summary>
/// A node below a project in the hubs browser: a folder or an item.
/// </summary>
public interface IHubsBrowserItem
{
    string Id { get; }

    string Name { get; }
}
