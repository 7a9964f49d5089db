/*
 * Code and name of one chosen option; both start as empty strings, not null.
 */
namespace GarbeRen.DataIsolation.DTOs;

public class MultifamilyOptSelDto
{
    public string Code { get; set; } = string.Empty;
    public string Name { get; set; } = string.Empty;
}
