/*
 * Group of option packages with a sort key, selection rules, a colour and a default package.
 */
using GarbeRen.DataIsolation.Models;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs;

public class OptPackageGroupDto
{
    public string Sort { get; set; }
    public string Name { get; set; }
    public bool MultiSel { get; set; }
    public SolidColorBrushModelDto Color { get; set; }
    public bool RequireSel { get; set; }
    /// <summary>
    /// Starts as a blank package, not null, so reading its members never hits null.
    /// </summary>
    public OptPackageDto DefaultPackage { get; set; } = new OptPackageDto();
    public IList<OptPackageDto> OptPackages { get; set; } = [];
}
