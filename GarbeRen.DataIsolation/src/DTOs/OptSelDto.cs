/*
 * One selectable option: code, name, rule, abbreviation, owning group and UI state flags, plus the
 * packages that checked it.
 */
using GarbeRen.DataIsolation.Models;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs;

public class OptSelDto
{
    public string Code { get; set; }
    public string Name { get; set; }
    public string Rule { get; set; }
    public string Abbr { get; set; }
    public bool IsDefault { get; set; }
    public OptGroupDto OptGroup { get; set; }
    public bool IncludeAllOptSets { get; set; }
    public string Number { get; set; }
    public bool IsLinked { get; set; }
    public bool IsSelected { get; set; }
    public bool IsEnabled { get; set; }
    public bool IsVisible { get; set; }
    /// <summary>
    /// Each constructor creates a new empty list and the setter is private, so outside code can add
    /// packages but can't swap the list.
    /// </summary>
    public IList<OptPackageDto> CheckedFromPackages { get; private set; }

    /// <summary>
    /// Every constructor sets IsEnabled and IsVisible to true, while IsSelected starts false.
    /// </summary>
    public OptSelDto(string code)
    {
        Code = code;
        IsEnabled = true;
        IsVisible = true;
        CheckedFromPackages = new List<OptPackageDto>();
    }

    public OptSelDto(string code, string name, string rule, string abbr, bool isDefault, OptGroupDto optGroup)
    {
        Code = code;
        Name = name;
        Rule = rule;
        Abbr = abbr;
        IsDefault = isDefault;
        OptGroup = optGroup;
        IsEnabled = true;
        IsVisible = true;
        CheckedFromPackages = new List<OptPackageDto>();
    }

    /// <summary>
    /// Rule and Abbr become "" rather than null. Number becomes "" only when isRevit is true and
    /// stays null otherwise.
    /// </summary>
    public OptSelDto(string code, string name, bool isRevit)
    {
        Code = code;
        Name = name;
        Rule = "";
        Abbr = "";
        if (isRevit)
        {
            Number = "";
        }
        IsEnabled = true;
        IsVisible = true;
        CheckedFromPackages = new List<OptPackageDto>();
    }
}
