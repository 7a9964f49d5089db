/*
 * Links a file path and a rule to a list of option groups. Path and rule start as "", and the
 * group list is fixed but can be filled.
 */
using GarbeRen.DataIsolation.Models;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs;

public class OptionLinkDto
{
    public string FilePath { get; set; }
    public string Rule { get; set; }
    public IList<OptGroupDto> OptGroups { get; } = new List<OptGroupDto>();

    public OptionLinkDto()
    {
        FilePath = string.Empty;
        Rule = string.Empty;
    }
}
