using System;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {
        /// <summary>
        /// The scope-box condition of the model whose rule is the given code (compared without
        /// case); null when no scope box option carries it.
        /// </summary>
        public static ScopeBoxOptCond GetScopeBox(Document doc, string ruleCode)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetScopeBox)}");
            if (string.IsNullOrEmpty(ruleCode)) return null;
            return GetScopeBoxOptions(doc)
                .SelectMany(opt => opt.Conditions)
                .FirstOrDefault(cond => string.Equals(cond.Rule, ruleCode, StringComparison.OrdinalIgnoreCase));
        }
    }
}
