using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using OptionRule = GarbeRen.Common.OptionRule;

namespace GarbeRen.Revit;

/// <summary>
/// Solve methods for object options.
/// </summary>
public sealed partial class SolveTools
    {
        /// <summary>
        /// Object options: an element whose object option rule does not hold for the selections is
        /// removed from the solved model; the others stay as they are.
        /// </summary>
        /// <param name="doc">The document.</param>
        /// <param name="OptSels">The option selection List.</param>
        /// <param name="oos">The object options collected before the solve.</param>
        public static void SolveObjectOptions(Document doc, List<OptSel> OptSels, List<ObjectOpt> oos)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveObjectOptions)}");

            foreach (var oo in oos)
            {
                try
                {
                    // Elements already removed by an earlier step (a false scope box) are skipped.
                    if (oo.Elem == null || !oo.Elem.IsValidObject) continue;

                    if (!OptionRule.SolveRule(OptSels, oo.Rule))
                        doc.Delete(oo.Elem.Id);
                }
                catch (Exception ex)
                {
                    // The error is logged and the next object option is still solved.
                    ProjectData.SetProjectError(ex);
                    Logger.LogError("SolveObjectOptions", ex);
                    ProjectData.ClearProjectError();
                }
            }
        }
    }
