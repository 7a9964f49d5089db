/*
 * Holds a single type identifier as a plain string.
 */
namespace GarbeRen.DataIsolation.DTOs;

public class ForgeTypeIdDto
{
    public string TypeId { get; set; }
}
