using System.Collections.Generic;

namespace GarbeRen.Revit;

/// <summary>
/// A view's identity, type, scale and parameter values as written next to an exported drawing
/// (ViewFactory builds it, ExportedViewDao writes it). Enum values are kept as integers.
/// </summary>
public class ViewDto
{
    public long ViewId { get; set; }
    public string ViewName { get; set; }
    public int ViewType { get; set; }
    public string ViewScale { get; set; }
    public List<ParameterDto> Parameters { get; set; } = new List<ParameterDto>();
}

/// <summary>
/// One parameter of a ViewDto: all three value fields are filled, StorageType tells which counts.
/// </summary>
public class ParameterDto
{
    public string IdValue { get; set; }
    public string DefinitionName { get; set; }
    public int StorageType { get; set; }
    public double AsDouble { get; set; }
    public int AsInteger { get; set; }
    public string AsString { get; set; }
}
