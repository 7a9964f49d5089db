using System.Collections.Generic;
using System.Collections.ObjectModel;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using OptionRule = GarbeRen.Common.OptionRule;

namespace GarbeRen.Revit;

/// <summary>
/// Solve methods for linked-file options.
/// </summary>
public sealed partial class SolveTools
    {
        /// <summary>
        /// Solve linked file options.
        /// </summary>
        /// <param name="doc">The document.</param>
        /// <param name="OptSels">The option selection List.</param>
        /// <param name="lspecfile">The GarbeRen file.</param>
        /// <param name="RevitLinks">The revit links of the GarbeRen file.</param>
        /// <param name="glfo">The linked file options.</param>
        /// <param name="IsPreviewSolve">True, if preview solve function is active.</param>
        /// <param name="ost">The opt set.</param>
        /// <param name="isMirror">True, if all families have to be mirrored.</param>
        public static void SolveLinkedFileOptions(Document doc, List<OptSel> OptSels, string lspecfile, ObservableCollection<RevitLinkModel> RevitLinks, List<LinkedFileOpt> glfo, bool IsPreviewSolve, OptSet ost = null, bool isMirror = false, UIApplication uiApp = null)
        {
            // Every condition whose rule holds is processed, so one option can be applied more
            // than once.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveLinkedFileOptions)}");

            foreach (var lfo in glfo)
            {
                foreach (var lfoCond in lfo.Conditions)
                {
                    string projdir = GarbeRenDefaults.GetSolvedProjectDir(doc, ost, isMirror).ToString();

                    // Check if Rule True. If not skip the condition
                    if (!OptionRule.SolveRule(OptSels, lfoCond.Rule)) continue;

                    // Pinned elements and nested components are never changed; `continue` moves on
                    // to the next condition of the same option.
                    if (lfo.Elem.Pinned || ProjectTools.GetSuperComponent(lfo.Elem) != null) continue;

                    // Processing starts from the option's own element only.
                    List<ElementId> ListAffectedElementId = new();
                    ListAffectedElementId.Add(lfo.Elem.Id);

                    LinkedFileOptionService.ProcessLinkedFileOption(doc, lfo, lfoCond, RevitLinks, ListAffectedElementId, projdir, IsPreviewSolve, uiApp);
                }
            }
        }
    }
