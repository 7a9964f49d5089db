using System.Collections.ObjectModel;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

/// <summary>
/// A view read back from an exported-view XML file (ExportedViewDao.GetExportedView), from which
/// ExportedView takes its values.
/// </summary>
public class ExportedViewDto
{
    public long ViewId { get; set; }
    public string ViewName { get; set; }
    public Autodesk.Revit.DB.ViewType ViewType { get; set; }
    public string ViewScale { get; set; }
    public ObservableCollection<ExportedViewParameter> Parameters { get; set; } = new ObservableCollection<ExportedViewParameter>();
}
