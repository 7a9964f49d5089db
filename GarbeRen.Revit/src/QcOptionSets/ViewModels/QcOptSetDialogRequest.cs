/*
 * Holds the inputs for a QC option set dialog as settable properties with no behavior of their
 * own, so nothing here validates or defaults any value.
 */
using GarbeRen.Common.Models;
using System.Collections.Generic;

namespace GarbeRen.Revit.QcOptionSets.ViewModels
{
  internal class QcOptSetDialogRequest
  {
    internal string CommandName { get; set; }
    internal string ErrorVerb { get; set; }
    internal QcOptionSetItem Original { get; set; }
    internal QcOptionSetItem Seed { get; set; }
    internal List<OptSel> SelectedOptSels { get; set; }
    internal string ExcludeCode { get; set; }
    internal string FailureMessage { get; set; }
    internal bool IsEdit { get; set; }
  }
}
