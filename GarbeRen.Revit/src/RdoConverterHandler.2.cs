/*
 * Runs a Revit external event that converts one design option of the active document into an open
 * document whose path contains "_GarbeRen". The caller must set request and TargetOption before
 * the event is raised, because Execute reads both fields. ExecuteConvert stops with a warning if
 * the option, the saved To planes or the destination document is missing. Otherwise it derives the
 * option's set and option indices by name order, plus a display name and code. It then either
 * reports an earlier conversion of that code or runs RdoConverterService and shows its single
 * result row.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit;

public class RdoConverterHandler : IExternalEventHandler
{
    /// <summary>
    /// Only Convert starts any work; any other value makes Execute log and return without touching
    /// the document.
    /// </summary>
    public RdoConverterRequest request;
    /// <summary>
    /// A null value stops the conversion with a warning instead of throwing.
    /// </summary>
    public DesignOption TargetOption;

    public void Execute(UIApplication app)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "RdoConverterHandler", "Execute"));
        Logger.LogInfo(string.Format("{0}.{1}", "RdoConverterHandler", request));
        var doc = app.ActiveUIDocument.Document;
        // Every exception from the conversion is caught here, logged as critical and shown in a
        // message box, and is not rethrown.
        try
        {
            if (request == RdoConverterRequest.Convert)
                ExecuteConvert(app, doc);
        }
        catch (System.Exception ex)
        {
            Logger.HandleAndLogCriticalException(string.Format("{0}.Execute", "RdoConverterHandler"), ex);
            MessageBox.Show($"An unexpected error occurred during RDO conversion:{Environment.NewLine}{ex.Message}", "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Error);
        }
    }

    public string GetName()
    {
        Logger.LogDebug(string.Format("{0}.{1}", "RdoConverterHandler", "GetName"));
        return null;
    }

    private void ExecuteConvert(UIApplication app, Document doc)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "RdoConverterHandler", "ExecuteConvert"));

        if (TargetOption is null)
        {
            MessageBox.Show("No Design Option was specified for conversion.", "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Warning);
            return;
        }

        // Load the To reference planes (these are required and must be set before conversion)
        ReferencePlane toPlane1 = null, toPlane2 = null;
        // Both planes are filled through the ref arguments; a false return aborts before any
        // index, name or destination lookup.
        if (!RdoReferencePlaneManager.LoadToPlanes(doc, ref toPlane1, ref toPlane2))
        {
            MessageBox.Show("The To reference planes have not been set for this project." + Environment.NewLine + "Run the 'Convert RDO to GarbeRen' command interactively once to pick and save the planes.", "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Warning);
            return;
        }

        // Compute position indices in source Set and variant for destination placement.
        var setName = "Unknown Set";
        var setIndex = 0;
        var optionIndex = 0;
        // If the option lacks this parameter or holds an invalid id, setName stays "Unknown Set"
        // and both indices stay 0.
        var pSet = TargetOption.get_Parameter((BuiltInParameter)(-1133603));
        var setEid = pSet != null ? pSet.AsElementId() : ElementId.InvalidElementId;
        if (setEid != null && setEid != ElementId.InvalidElementId)
        {
            var el = doc.GetElement(setEid);
            if (el is not null) setName = el.Name;
            // Sort sets by name
            var allOptions = new FilteredElementCollector(doc)
                                 .OfClass(typeof(DesignOption))
                                 .Cast<DesignOption>()
                                 .ToList();
            // Set ids are gathered from every design option, de-duplicated and ordered by set name
            // ignoring case; for example, sets named "b" and "A" give "A" index 0 and "b" index 1,
            // and a set whose element is missing sorts as an empty name.
            var sortedSetIds = allOptions.Select(o =>
            {
                var p = o.get_Parameter((BuiltInParameter)(-1133603));
                return p != null ? p.AsElementId() : ElementId.InvalidElementId;
            })
            .Where(id => id != ElementId.InvalidElementId)
            .Distinct()
            .OrderBy(id =>
            {
                var el2 = doc.GetElement(id);
                return (el2 is null) ? "" : el2.Name;
            }, StringComparer.OrdinalIgnoreCase)
            .ToList();
            setIndex = sortedSetIds.IndexOf(setEid);
            // A set not found in the list falls back to index 0 rather than -1.
            if (setIndex < 0) setIndex = 0;

            // Sort options within the set by name
            var sortedOpts = allOptions
                .Where(o =>
                {
                    var p = o.get_Parameter((BuiltInParameter)(-1133603));
                    return p != null && p.AsElementId() == setEid;
                })
                .OrderBy(o => o.Name, StringComparer.OrdinalIgnoreCase)
                .ToList();
            // Options of the same set are ordered by name ignoring case; if TargetOption is not
            // found by IndexOf, the index falls back to 0.
            optionIndex = sortedOpts.IndexOf(TargetOption);
            if (optionIndex < 0) optionIndex = 0;
        }

        // Compute the display name and the option code.
        var usedNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var displayName = RdoNamingService.ComputeDisplayName(doc, TargetOption, usedNames);
        // The same code is used both for the already-converted check and as ExpectedCode in the
        // conversion inputs.
        var optionCode = RdoNamingService.GenerateCode(RdoNamingService.SanitizeOptionName(displayName));

        // Find the _GarbeRen destination document
        Document destDoc = null;
        // The first open, non-family document whose path contains "_GarbeRen" in any case is
        // taken; with several matches, document enumeration order decides.
        foreach (Autodesk.Revit.DB.Document d in app.Application.Documents)
        {
            if (d is null || d.IsFamilyDocument) continue;
            if (d.PathName.IndexOf("_GarbeRen", StringComparison.OrdinalIgnoreCase) >= 0)
            { destDoc = d; break; }
        }
        if (destDoc is null)
        {
            MessageBox.Show("No '_GarbeRen' document is open. Please open it and try again.", "GarbeRen — RDO Converter", MessageBoxButton.OK, MessageBoxImage.Warning);
            return;
        }

        // Idempotency check: if a scope box with this code already exists, show a single result row.
        var existingResult = RdoScopeBoxManager.CheckAlreadyConverted(destDoc, optionCode);
        // The pattern matches only a non-null result flagged AlreadyConverted; its names are
        // replaced with the option's own name before it is shown.
        if (existingResult is { AlreadyConverted: true } existing)
        {
            existing.OptionName = TargetOption.Name;
            existing.RevitOptionName = TargetOption.Name;
            var singleDialog = new RDO_Converter.RdoResultDialog([ existing ]);
            singleDialog.ShowDialog();
            return;
        }

        // Build the single-option conversion context
        var context = new RdoConvertContext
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
                ExpectedCode = optionCode
            }
        };

        // The context carries only the indices, not the set name, so setName is copied onto the
        // result afterwards.
        var result = RdoConverterService.ConvertDesignOption(context);
        result.SetName = setName;

        // Show the result dialog using the same single-row convention
        var dialog = new RDO_Converter.RdoResultDialog([ result ]);
        // The dialog is shown modally, so ExecuteConvert returns only after it is closed.
        dialog.ShowDialog();
    }
}
