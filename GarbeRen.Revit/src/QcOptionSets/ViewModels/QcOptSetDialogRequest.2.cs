namespace GarbeRen.Revit.QcOptionSets.ViewModels;

using GarbeRen.Common.Models;
using System.Collections.Generic;

/// <summary>
/// Carries the inputs and outcome text for the add or edit dialog; IsEdit tells the two modes
/// apart, and Original and Seed are both kept for that.
/// </summary>
internal class QcOptSetDialogRequest
{
    internal string CommandName { get; set; }
    internal string ErrorVerb { get; set; }
    internal QcOptionSetItem Original { get; set; }
    internal QcOptionSetItem Seed { get; set; }

    // SelectedOptSels are the OptSels that were selected by the user prior to opening the edit or add dialog.
    internal List<OptSel> SelectedOptSels { get; set; }
    internal string ExcludeCode { get; set; }
    internal string FailureMessage { get; set; }
    internal bool IsEdit { get; set; }
}
