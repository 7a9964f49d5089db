using System.Collections.ObjectModel;
using System.ComponentModel;
using Autodesk.Forge.Model;

namespace GarbeRen.Revit.AutoDesk_Platform_Services.Models;

/// <summary>
/// A folder of a project. It carries the hub and project ids so that its contents can be asked for
/// without looking them up again. SubFoldersAndItems holds the folders and items below it once
/// loaded.
/// </summary>
public class APSFolder : IHubsBrowserItem, INotifyPropertyChanged
{
    private ObservableCollection<IHubsBrowserItem> _subFoldersAndItems = new ObservableCollection<IHubsBrowserItem>();

    public event PropertyChangedEventHandler PropertyChanged;

    public string Id { get; set; }

    public string Name { get; set; }

    public string HubId { get; set; }

    public string ProjectId { get; set; }

    public ObservableCollection<IHubsBrowserItem> SubFoldersAndItems
    {
        get => _subFoldersAndItems;
        set
        {
            _subFoldersAndItems = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(SubFoldersAndItems)));
        }
    }

    public APSFolder() { }

    /// <summary>
    /// A folder known only by the id saved in the project settings.
    /// </summary>
    public APSFolder(string id) => Id = id;

    /// <summary>
    /// The name shown to users is the display name; the plain name is the fallback.
    /// </summary>
    public APSFolder(string hubId, string projectId, Folder folder)
    {
        HubId = hubId;
        ProjectId = projectId;
        Id = folder.Id;
        Name = folder.Attributes?.DisplayName ?? folder.Attributes?.Name;
    }
}
