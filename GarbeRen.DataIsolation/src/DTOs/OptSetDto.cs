/*
 * Named set of option selections, marked for materials by default.
 */
using GarbeRen.DataIsolation.Models;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs;

public class OptSetDto
{
    public string Code { get; set; }
    public string Name { get; set; }
    public bool ForMaterials { get; set; }
    public string Description { get; set; }
    public IList<OptSelDto> OptSels { get; } = new List<OptSelDto>();

    public OptSetDto()
    {
        ForMaterials = true;
    }

    /// <summary>
    /// Chains to the parameterless constructor, so ForMaterials is true here as well.
    /// </summary>
    public OptSetDto(string code, string name) : this()
    {
        Code = code;
        Name = name;
    }
}
