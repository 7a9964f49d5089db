/*
 * Named option package with a display colour, a default flag, its owning group and the selections
 * it includes.
 */
using GarbeRen.DataIsolation.Models;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs;

public class OptPackageDto
{
    public string Name { get; set; }
    public SolidColorBrushModelDto Color { get; set; }
    public bool IsDefault { get; set; }
    public OptPackageGroupDto OptPackageGroup { get; set; }
    public IList<OptSelDto> OptSels { get; set; }

    public OptPackageDto(string nm, string hex, bool def, OptPackageGroupDto opg = null)
    {
        Name = nm;
        IsDefault = def;
        OptPackageGroup = opg;
        OptSels = new List<OptSelDto>();

        // A null or empty hex leaves Color null. Otherwise WPF's BrushConverter parses it, so
        // "#FF0000" gives a red brush; a string it cannot parse makes it throw.
        if (!string.IsNullOrEmpty(hex))
        {
            var color = new System.Windows.Media.BrushConverter().ConvertFrom(hex) as System.Windows.Media.SolidColorBrush;
            Color = new SolidColorBrushModelDto
            {
                SolidColorBrush = color
            };
        }
    }

    /// <summary>
    /// Parameterless form for empty packages; only OptSels is set.
    /// </summary>
    public OptPackageDto()
    {
        OptSels = new List<OptSelDto>();
    }
}
