/*
 * One project detail: a name, a text value and a checked flag.
 */
namespace GarbeRen.DataIsolation.DTOs;

public class ProjectDetailsEntryDto
{
    public string Name { get; set; }
    public string Value { get; set; }
    public bool IsChecked { get; set; }
}
