using System.Collections.ObjectModel;
using System.ComponentModel;
using Autodesk.Forge.Model;

namespace GarbeRen.Revit.AutoDesk_Platform_Services.Models;

/// <summary>
/// A project of a hub. Type is the project's extension type, which tells a BIM 360 project
/// ("projects:autodesk.bim360:Project") from a plain one. Folders holds its top folders once loaded.
/// </summary>
public class APSProject : INotifyPropertyChanged
{
    private ObservableCollection<APSFolder> _folders = new ObservableCollection<APSFolder>();

    public event PropertyChangedEventHandler PropertyChanged;

    public string Id { get; set; }

    public string Name { get; set; }

    public string HubId { get; set; }

    public string Type { get; set; } = "";

    public ObservableCollection<APSFolder> Folders
    {
        get => _folders;
        set
        {
            _folders = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Folders)));
        }
    }

    public APSProject() { }

    /// <summary>
    /// A project known only by the id saved in the project settings.
    /// </summary>
    public APSProject(string id) => Id = id;

    public APSProject(string hubId, Project project)
    {
        HubId = hubId;
        Id = project.Id;
        Name = project.Attributes?.Name;
        Type = project.Attributes?.Extension?.Type ?? "";
    }
}
