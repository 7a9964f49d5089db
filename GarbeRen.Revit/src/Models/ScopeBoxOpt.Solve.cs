using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models;

/// <summary>
/// What the solve reads of a scope-box option besides its box and conditions: its name, its plan
/// extents, and the rule code it is keyed on.
/// </summary>
public partial class ScopeBoxOpt
{
    /// <summary>The scope box's name.</summary>
    public string Name => ScopeBox?.Name;

    /// <summary>
    /// The box's extents in plan, as taken from the solve views (bb); null until the views are
    /// assigned.
    /// </summary>
    public BoundingBoxXYZ PlanBoundingBox => bb;

    /// <summary>True when a condition of the option carries a rule.</summary>
    public bool AdvanceOption => RuleCode != null;

    /// <summary>The rule of the option's first condition that has one (null when none has).</summary>
    public string RuleCode
    {
        get
        {
            if (Conditions == null) return null;
            foreach (ScopeBoxOptCond cond in Conditions)
                if (!string.IsNullOrEmpty(cond.Rule)) return cond.Rule;
            return null;
        }
    }
}
