/*
 * Property bag for one solve routine: trigger and action codes, optional rule, enabled flag and
 * identifier.
 */
namespace GarbeRen.DataIsolation.DTOs;

public class AcadSolveRoutineDto
{
    public int Trigger { get; set; }
    public int Action { get; set; }
    public string? ActionString { get; set; }
    public bool ExecutePostMirror { get; set; }
    public string? Rule { get; set; }
    public bool IsEnabled { get; set; }
    public string? GUID { get; set; }
}
