using System.Collections.ObjectModel;
using System.ComponentModel;
using Autodesk.Forge.Model;

namespace GarbeRen.Revit.AutoDesk_Platform_Services.Models;

/// <summary>
/// A hub (an account) in the hubs browser. Projects is filled when the hub is opened.
/// </summary>
public class APSHub : INotifyPropertyChanged
{
    private ObservableCollection<APSProject> _projects = new ObservableCollection<APSProject>();

    public event PropertyChangedEventHandler PropertyChanged;

    public string Id { get; set; }

    public string Name { get; set; }

    public ObservableCollection<APSProject> Projects
    {
        get => _projects;
        set
        {
            _projects = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Projects)));
        }
    }

    public APSHub() { }

    /// <summary>
    /// A hub known only by the id saved in the project settings.
    /// </summary>
    public APSHub(string id) => Id = id;

    public APSHub(Hub hub)
    {
        Id = hub.Id;
        Name = hub.Attributes?.Name;
    }
}
