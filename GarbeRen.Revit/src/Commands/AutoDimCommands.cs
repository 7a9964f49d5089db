/*
 * Every command here follows one pattern: log the event, do its work on the active document, and
 * turn any exception into a logged critical error with a Cancelled result instead of letting it
 * reach Revit. EditAutoDimSettings fills a dialog from project settings and the document's
 * dimension and wall types, then writes the settings back only when the user confirms. The two
 * override commands share OptionCommandTools: the user picks elements, they are grouped by their
 * current option, and ShowOptions passes the result to either the editor or the chooser callback
 * on ExtApp.thisApp. AutoPlaceExtAutoDims hands the whole job to ExtAutoDimPlacementTools.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Interop;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit.Commands;

// The Auto Dimension panel: the settings dialog, exterior opening and interior wall override
// options (picked elements, then the editor or chooser through ExtApp), and the automatic placement
// of exterior auto dimension markers.

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class EditAutoDimSettings : IExternalCommand
{
    /// <summary>
    /// Loads the project's auto dimension settings into the dialog and, on OK, saves them as one
    /// undo step.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Auto Dimension - Settings");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;

            var v = new AutoDimSettings(doc);
            // LineStyles must be filled first, because the next two Find calls pick the matching
            // entries out of this list by id.
            v.LineStyles = new ObservableCollection<Element>(ProjectTools.GetLineStyles(doc));
            v.IntAutoDimReferenceLineStyle = AutoDimensionSettings.FindIntAutoDimReferenceLineStyle(v.LineStyles, AutoDimensionSettings.GetOrCreateIntAutoDimReferenceLineLineStyleId(doc));
            v.IntAutoDimOffsetLineStyle = AutoDimensionSettings.FindIntAutoDimOffsetLineStyle(v.LineStyles, AutoDimensionSettings.GetOrCreateIntAutoDimOffsetLineStyleId(doc));

            // The stored value is read as inches and shown in the document's display unit system,
            // with millimetres passed as the metric display unit; the next two lines do the same
            // for the opening and wall settings.
            v.IntAutoDimHideDims.UserInputTypeString = ConverterUnit.FromInchesToDisplayString(SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.IntAutoDimHideDimensionsSchema(), false), doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            v.ExtOpgAutoDimHideDims.UserInputTypeString = ConverterUnit.FromInchesToDisplayString(SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimHideDimensionsSchema(), false), doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            v.ExtWallAutoDimHideDims.UserInputTypeString = ConverterUnit.FromInchesToDisplayString(SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimHideDimensionsSchema(), false), doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            AutoDimensionSettings.HandleIntAutoDimRelocateWidthFactor(doc, v);
            AutoDimensionSettings.HandleExtOpgAutoDimRelocateFactors(doc, v);
            AutoDimensionSettings.HandleExtWallAutoDimRelocateFactors(doc, v);

            // Sorted by name for the dialog's lists; this must be set before the Set*Type and
            // Update* calls below, which read v.DimensionTypes.
            v.DimensionTypes = new ObservableCollection<DimensionType>(new FilteredElementCollector(doc).OfClass(typeof(DimensionType)).Cast<DimensionType>().OrderBy(d => d.Name));
            // The project's default linear dimension type id is passed to each of the three type
            // setters that follow.
            ElementId defaultDimTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType);
            AutoDimensionSettings.SetAutoDimInteriorType(doc, v, defaultDimTypeId);
            AutoDimensionSettings.SetAutoDimOpeningType(doc, v, defaultDimTypeId);
            AutoDimensionSettings.SetAutoDimWallType(doc, v, defaultDimTypeId);
            AutoDimensionSettings.SetSelectedIntAutoDimWallMode(doc, v);
            v.ProjIntAutoDimWallTypes = new ObservableCollection<WallTypeModel>(SettingTools.GetWallTypes(doc));
            v.AutoDimSpacing = SettingTools.GetProjectAutoDimSpacing(doc);

            // The view groups are read through the dialog's own lspecFile, so the dialog must be
            // constructed with doc before this line.
            v.ExtAutoDimViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetExtAutoDimViewGroups(v.lspecFile, doc));
            v.IntAutoDimViewGroups = new ObservableCollection<ViewGroup>(SettingTools.GetIntAutoDimViewGroups(v.lspecFile, doc));
            // These two updates run last because they need the view groups, wall modes, chosen
            // types and dimension type list all set above.
            AutoDimensionSettings.UpdateExtAutoDimViewTypes(v.ExtAutoDimViewGroups, v.AutoDimInteriorType, v.AutoDimOpeningType, v.AutoDimWallType, v.DimensionTypes);
            AutoDimensionSettings.UpdateIntAutoDimWallTypes(v.IntAutoDimViewGroups, v.IntAutoDimWallModes, v.AutoDimInteriorType, v.DimensionTypes);

            // Setting the owner to Revit's main window keeps the modal dialog tied to Revit.
            new WindowInteropHelper(v) { Owner = uiapp.MainWindowHandle };
            if (v.ShowDialog() == true)
            {
                // If SaveAutoDimensionSettings throws, the group is disposed without Assimilate,
                // so Revit rolls back whatever it had already changed.
                using (var tg = new TransactionGroup(doc, "Auto Dimension Settings"))
                {
                    tg.Start();
                    AutoDimensionSettings.SaveAutoDimensionSettings(doc, v);
                    tg.Assimilate();
                }
            }
            // Clearing the DataContext drops the dialog's bindings to its data after it closes,
            // whether or not it was confirmed.
            v.DataContext = null;
        }
        catch (Exception ex)
        {
            // Cancelled tells Revit the command did not complete after the error is logged.
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(EditAutoDimSettings)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddEditExtOpeningAutoDim : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Auto Dimension - Ext Opening");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;
            // A null or empty selection means nothing was picked, so the command ends as Cancelled
            // without opening any dialog.
            var elems = OptionCommandTools.SelectElements(uiapp.ActiveUIDocument, new SelDoorWindowFilter(), "Select Door(s) or Window(s)");
            if (elems == null || elems.Count < 1) return Result.Cancelled;

            // Each element's exterior opening auto dimension is read with doc captured in the
            // lambda; FindDuplicate on an option decides whether that element joins an existing
            // group.
            var opts = OptionCommandTools.GroupByOption(elems, e => AutoDimTools.GetExtOpeningAutoDim(doc, e), (o, g) => o.FindDuplicate(g));
            // ShowOptions gets the total element count and two callbacks, one that opens the
            // editor for a single option and one that opens the chooser with the option list and
            // count.
            OptionCommandTools.ShowOptions(opts, elems.Count, o => ExtApp.thisApp.ShowEditExtOpeningAutoDimDialog(uiapp, o), (l, n) => ExtApp.thisApp.ShowSelExtOpeningAutoDimDialog(uiapp, l, n));
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddEditExtOpeningAutoDim)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddEditIntAutoDimWallOverride : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Auto Dimension - Int Wall Override");
            var uiapp = commandData.Application;
            var elems = OptionCommandTools.SelectElements(uiapp.ActiveUIDocument, new SelWallFilter(), "Select Wall(s)");
            if (elems == null || elems.Count < 1) return Result.Cancelled;

            // GetIntAutoDimWallOverride is passed directly as a method group because, unlike the
            // opening reader above, it takes only the element.
            var opts = OptionCommandTools.GroupByOption(elems, AutoDimTools.GetIntAutoDimWallOverride, (o, g) => o.FindDuplicate(g));
            OptionCommandTools.ShowOptions(opts, elems.Count, o => ExtApp.thisApp.ShowEditIntAutoDimWallOverrideDialog(uiapp, o), (l, n) => ExtApp.thisApp.ShowSelIntAutoDimWallOverrideDialog(uiapp, l, n));
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddEditIntAutoDimWallOverride)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AutoPlaceExtAutoDims : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Auto Dimension - Auto Place Ext Dims");
            // Only the active UI document is passed; all placement work and any document changes
            // happen inside ExtAutoDimPlacementTools.
            ExtAutoDimPlacementTools.PlaceExtAutoDims(commandData.Application.ActiveUIDocument);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AutoPlaceExtAutoDims)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}
