/*
 * Named category holding detail entries; the list starts empty.
 */
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs;

public class ProjectDetailsCategoryDto
{
    public string Name { get; set; }
    public List<ProjectDetailsEntryDto> Entries { get; set; } = [];
}
