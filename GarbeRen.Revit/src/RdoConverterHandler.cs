using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Revit.RDO_Converter;

namespace GarbeRen.Revit;

/// <summary>
/// External event handler for converting a Design Option (RDO) into a GarbeRen homesite.
///
/// The "To" reference planes must already have been saved for the project; the target
/// is the open "_GarbeRen" document. Options that were already converted are reported
/// without being converted again.
/// </summary>
public class RdoConverterHandler : IExternalEventHandler
{
    public RdoConverterRequest request = RdoConverterRequest.None;

    /// <summary>The Design Option this handler should convert (set before Raising the event).</summary>
    public DesignOption TargetOption;

    public void Execute(UIApplication app)
    {
        Logger.LogDebug($"{nameof(RdoConverterHandler)}.{nameof(Execute)}");
        Logger.LogInfo($"RdoConverterHandler.{request}");
        var doc = app.ActiveUIDocument.Document;
        try
        {
            // Any other request value makes Execute do nothing.
            if (request == RdoConverterRequest.Convert)
                ExecuteConvert(app, doc);
        }
        catch (Exception ex)
        {
            // Failures are logged and shown to the user instead of escaping from the external
            // event.
            Logger.HandleAndLogCriticalException($"{nameof(RdoConverterHandler)}.{nameof(Execute)}", ex);
            MessageBox.Show(
                $"An unexpected error occurred during RDO conversion:{Environment.NewLine}{ex.Message}",
                "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Error);
        }
    }

    public string GetName()
    {
        Logger.LogDebug($"{nameof(RdoConverterHandler)}.{nameof(GetName)}");
        return null;
    }

    private void ExecuteConvert(UIApplication app, Document doc)
    {
        Logger.LogDebug($"{nameof(RdoConverterHandler)}.{nameof(ExecuteConvert)}");

        if (TargetOption is null)
        {
            MessageBox.Show("No Design Option was specified for conversion.",
                "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Warning);
            return;
        }

        // The To planes must already be configured; if they are missing, tell the user.
        ReferencePlane toPlane1 = null;
        ReferencePlane toPlane2 = null;
        if (!RdoReferencePlaneManager.LoadToPlanes(doc, ref toPlane1, ref toPlane2))
        {
            MessageBox.Show(
                $"The To reference planes have not been set for this project.{Environment.NewLine}" +
                "Run the 'Convert RDO to GarbeRen' command interactively once to pick and save the planes.",
                "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Warning);
            return;
        }

        // This name is kept when the option has no set id or the set element is missing. In that
        // case both indexes stay 0.
        string setName = "Unknown Set";

        int setIndex = 0;
        int optionIndex = 0;

        // Read the RDO set this option belongs to.
        Parameter setIdParam = TargetOption.get_Parameter(BuiltInParameter.DESIGN_OPTION_SET_PARAM);
        ElementId setId = setIdParam?.AsElementId() ?? ElementId.InvalidElementId;
        if (setId != null && setId != ElementId.InvalidElementId)
        {
            Element setElem = doc.GetElement(setId);
            if (setElem != null)
                setName = setElem.Name;

            var allOptions = new FilteredElementCollector(doc)
                .OfClass(typeof(DesignOption))
                .Cast<DesignOption>()
                .ToList();

            // Index of this option's RDO set within the distinct set ids sorted by name.
            // Falls back to 0 if not found.
            var allSets = allOptions
                .Select(o => o.get_Parameter(BuiltInParameter.DESIGN_OPTION_SET_PARAM)?.AsElementId()
                             ?? ElementId.InvalidElementId)
                .Where(id => id != ElementId.InvalidElementId)
                .Distinct()
                .OrderBy(id => doc.GetElement(id)?.Name ?? "", StringComparer.OrdinalIgnoreCase)
                .ToList();
            // Set ids are sorted by the set's name, ignoring case, and a set with no element sorts
            // as "". For example, sets named "B", "a" and "C" sort as a, B, C, so an option in "B"
            // gets setIndex 1.
            setIndex = allSets.IndexOf(setId);
            // The fallback makes a missing set look the same as the first set.
            if (setIndex < 0) setIndex = 0;

            // The option's 0-based index among the RDO set's options, sorted by name.
            // Falls back to 0 if not found.
            var optionsInSet = allOptions
                .Where(o =>
                {
                    Parameter p = o.get_Parameter(BuiltInParameter.DESIGN_OPTION_SET_PARAM);
                    return p != null && p.AsElementId() == setId;
                })
                .OrderBy(o => o.Name, StringComparer.OrdinalIgnoreCase)
                .ToList();
            optionIndex = optionsInSet.IndexOf(TargetOption);
            // The fallback makes an option that is not found look the same as the first option in
            // its set.
            if (optionIndex < 0) optionIndex = 0;
        }

        // A new, empty set is created on every call, and nothing is added to it before the display
        // name is computed.
        var taken = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        string displayName = RdoNamingService.ComputeDisplayName(doc, TargetOption, taken);
        // This code is used both for the already-converted check and as ExpectedCode in the
        // conversion. Both must come from the same display name so that the check and the
        // conversion agree.
        string expectedCode = RdoNamingService.GenerateCode(RdoNamingService.SanitizeOptionName(displayName));

        // Pre-flight: find the target GarbeRen document and check if this RDO was already
        // converted (matched by its GarbeRen code). Skip straight to the results dialog if so.
        Document destDoc = null;
        foreach (Document d in app.Application.Documents)
        {
            if (d is null || d.IsFamilyDocument) continue;
            // The first open non-family document whose path contains "_GarbeRen", in any case,
            // becomes the target; if several match, the order of Application.Documents decides. A
            // document that has never been saved has an empty path, so it never matches.
            if (d.PathName.IndexOf("_GarbeRen", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                destDoc = d;
                break;
            }
        }

        if (destDoc is null)
        {
            MessageBox.Show(
                "No '_GarbeRen' document is open. Please open it and try again.",
                "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Warning);
            return;
        }

        RdoConvertResult duplicateResult = RdoScopeBoxManager.CheckAlreadyConverted(destDoc, expectedCode);
        // A null result is handled the same as "not yet converted".
        if (duplicateResult != null && duplicateResult.AlreadyConverted)
        {
            // Only the option names are filled in on this path. SetName is left as
            // CheckAlreadyConverted returned it.
            duplicateResult.OptionName  = TargetOption.Name;
            duplicateResult.RevitOptionName = TargetOption.Name;
            var dialog = new RdoResultDialog(new List<RdoConvertResult> { duplicateResult });
            dialog.ShowDialog();
            return;
        }

        var ctx = new RdoConvertContext
        {
            Inputs = new ConversionInputs
            {
                Doc = doc,
                DestDoc = destDoc,
                TargetOption = TargetOption,
                ToPlane1 = toPlane1,
                ToPlane2 = toPlane2,
                DisplayName = displayName,
                SetIndex = setIndex,
                OptionIndex = optionIndex,
                DeleteOriginals = true,
                ExpectedCode = expectedCode,
            },
        };

        RdoConvertResult result = RdoConverterService.ConvertDesignOption(ctx);

        result.SetName = setName;
        var convertDialog = new RdoResultDialog(new List<RdoConvertResult> { result });
        convertDialog.ShowDialog();
    }
}
