/*
 * Option group: sort key, code, name, rule, selection constraints, an optional default choice and
 * its selections, plus prefix, elevation and floors flags used when built as a Revit group.
 */
using GarbeRen.DataIsolation.Models;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs;

public class OptGroupDto
{
    public string Sort { get; set; }
    public string Code { get; set; }
    public string Name { get; set; }
    public string Rule { get; set; }
    public bool MultiSel { get; set; }
    public bool RequireSel { get; set; }
    public bool IsLinked { get; set; }
    public OptSelDto DefaultSel { get; set; }

    public string Prefix { get; set; }
    public bool Elevations { get; set; }
    public bool FloorsFoundations { get; set; }

    /// <summary>
    /// Get-only, so the list object is fixed; callers add selections to it.
    /// </summary>
    public IList<OptSelDto> OptSels { get; } = new List<OptSelDto>();

    public OptGroupDto(string sort, string name, string rule, bool multiSel, bool requireSel)
    {
        Sort = sort;
        Name = name;
        Rule = rule;
        MultiSel = multiSel;
        RequireSel = requireSel;
    }

    /// <summary>
    /// A call with exactly five arguments binds to the constructor above, because C# prefers the
    /// overload that needs no default values. That constructor leaves Code null, while this one
    /// sets it to "". Prefix and the two flags are copied only when isRevit is true.
    /// </summary>
    public OptGroupDto(
        string srt,
        string nm,
        string rl,
        bool ms,
        bool rs,
        OptSelDto def = null,
        bool isRevit = false,
        string pre = "",
        bool elev = false,
        bool flsFnds = false
        )
    {
        Sort = srt;
        Code = "";
        Name = nm;
        Rule = rl;
        MultiSel = ms;
        RequireSel = rs;
        DefaultSel = def;
        if (isRevit)
        {
            Prefix = pre;
            Elevations = elev;
            FloorsFoundations = flsFnds;
        }
    }
}
