/*
 * Loads, reconciles and saves a Revit project's auto-dimension settings. The Update methods walk
 * view groups and, for each checked view, swap its stored dimension types and wall modes for the
 * instances in the supplied lists, matched by id or mode value, and fill empty slots with the
 * given defaults. The Set and Handle methods read project settings through SettingTools and
 * SchemaProvider schemas into an AutoDimSettings object. The GetOrCreate methods return a stored
 * line style id, creating and storing a style when none is stored. SaveAutoDimensionSettings
 * writes the AutoDimSettings object back to the document, so its write formats must match what the
 * Handle methods parse.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.ApplicationServices;
using ZENRERO.Revit.Helpers;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Views;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB.Architecture;
using Newtonsoft.Json;
using GarbeRen.Revit.Schemas;
using Logger = GarbeRen.Logging.Logger;

namespace GarbeRen.Revit;

/// <summary>
/// A class of static methods with no fields, so all state lives in the document and in the
/// AutoDimSettings, ViewGroup and ViewModel objects passed in.
/// </summary>
public class AutoDimensionSettings
{
    /// <summary>
    /// Only views whose IsChecked is true are touched; a null IsChecked counts as unchecked, and
    /// such views keep their types unchanged. Each of the three type slots is handled on its own: a
    /// null slot takes the matching default argument, and a filled slot is replaced by the entry in
    /// dimensionTypes with the same id.
    /// </summary>
    public static void UpdateExtAutoDimViewTypes(IEnumerable<ViewGroup> extAutoDimViewGroups, DimensionType autoDimInteriorType, DimensionType autoDimOpeningType, DimensionType autoDimWallType, IEnumerable<DimensionType> dimensionTypes)
    {
        foreach (ViewGroup extAutoDimViewGroup in extAutoDimViewGroups)
        {
            foreach (ViewModel extAutoDimView in extAutoDimViewGroup.Views)
            {
                if (extAutoDimView.IsChecked ?? false)
                {
                    // An empty interior slot takes the default as passed, even if that default is
                    // null.
                    if (extAutoDimView.AutoDimInteriorType is null) { extAutoDimView.AutoDimInteriorType = autoDimInteriorType; }
                    else
                    {
                        // If no entry in dimensionTypes has a matching id, the loop ends without
                        // assignment and the view keeps its previous DimensionType object.
                        foreach (DimensionType dimensionType in dimensionTypes)
                        {
                            // Ids are compared by numeric Value, not by reference. A slot holding
                            // a type object with id 12345 is rebound to the object in
                            // dimensionTypes whose id is also 12345, so the view and the list end
                            // up sharing one instance.
                            if (dimensionType.Id.Value == extAutoDimView.AutoDimInteriorType.Id.Value)
                            {
                                extAutoDimView.AutoDimInteriorType = dimensionType; break;
                            }
                        }
                    }

                    if (extAutoDimView.AutoDimOpeningType is null){ extAutoDimView.AutoDimOpeningType = autoDimOpeningType; }
                    else
                    {
                        foreach (DimensionType dimensionType in dimensionTypes)
                        {
                            if (dimensionType.Id.Value == extAutoDimView.AutoDimOpeningType.Id.Value)
                            {
                                extAutoDimView.AutoDimOpeningType = dimensionType; break;
                            }
                        }
                    }

                    if (extAutoDimView.AutoDimWallType is null){ extAutoDimView.AutoDimWallType = autoDimWallType; }
                    else
                    {
                        foreach (DimensionType dimensionType in dimensionTypes)
                        {
                            if (dimensionType.Id.Value == extAutoDimView.AutoDimWallType.Id.Value)
                            {
                                extAutoDimView.AutoDimWallType = dimensionType; break;
                            }
                        }
                    }
                }
            }
        }
    }
    /// <summary>
    /// Does for interior views what UpdateExtAutoDimViewTypes does for exterior views, but with
    /// only the interior dimension type. It also rebinds the view's wall mode and each wall type's
    /// mode to the EnumModel instances in intAutoDimWallModes. Unchecked views have their wall-type
    /// overrides cleared instead.
    /// </summary>
    public static void UpdateIntAutoDimWallTypes(IEnumerable<ViewGroup> intAutoDimViewGroups, IEnumerable<EnumModel> intAutoDimWallModes, DimensionType autoDimInteriorType, IEnumerable<DimensionType> autoDimensionTypes)
    {
        foreach (ViewGroup intAutoDimViewGroup in intAutoDimViewGroups)
        {
            foreach (ViewModel intAutoDimView in intAutoDimViewGroup.Views)
            {
                if (intAutoDimView.IsChecked ?? false)
                {
                    // A null interior type takes the default. Otherwise it is swapped for the
                    // autoDimensionTypes entry with the same id value, and an unmatched type is
                    // kept.
                    if (intAutoDimView.AutoDimInteriorType is null) { intAutoDimView.AutoDimInteriorType = autoDimInteriorType; }
                    else
                    {
                        foreach (DimensionType dimensionType in autoDimensionTypes)
                        {
                            if (dimensionType.Id.Value == intAutoDimView.AutoDimInteriorType.Id.Value)
                            {
                                intAutoDimView.AutoDimInteriorType = dimensionType; break;
                            }
                        }
                    }

                    // A null view-level mode stays null here, and that null is then copied into
                    // every wall type below that has neither level flag set.
                    if (intAutoDimView.IntAutoDimWallMode is not null)
                    {
                        foreach (EnumModel mode in intAutoDimWallModes)
                        {
                            // Modes are matched by their Value field. If no entry in
                            // intAutoDimWallModes has that value, the view keeps its existing
                            // EnumModel object.
                            if (mode.Value == intAutoDimView.IntAutoDimWallMode.Value)
                            {
                                intAutoDimView.IntAutoDimWallMode = mode; break;
                            }
                        }
                    }
                    
                        // Each wall type's mode comes from one of two sources: its own override,
                        // or the view's mode when it has no override.
                        foreach (WallTypeModel intAutoDimView_IntAutoDimWallType in intAutoDimView.IntAutoDimWallTypes)
                        {
                            // A view-level check is tested before a project-level one. Both
                            // branches rebind the wall type's own mode by value, so a wall type
                            // with either flag set keeps its chosen mode rather than inheriting
                            // the view's.
                            if (intAutoDimView_IntAutoDimWallType.IsCheckedViewLevel)
                            {
                                foreach (EnumModel mode in intAutoDimWallModes)
                                {
                                    if (intAutoDimView_IntAutoDimWallType.IntAutoDimWallMode.Value == mode.Value)
                                    {
                                        intAutoDimView_IntAutoDimWallType.IntAutoDimWallMode = mode; break;
                                    }
                                }
                            }
                            else if (intAutoDimView_IntAutoDimWallType.IsCheckedProjectLevel)
                            {
                                foreach (EnumModel mode in intAutoDimWallModes)
                                {
                                    if (intAutoDimView_IntAutoDimWallType.IntAutoDimWallMode.Value == mode.Value)
                                    {
                                        intAutoDimView_IntAutoDimWallType.IntAutoDimWallMode = mode; break;
                                    }
                                }
                            }
                            else
                            {
                                // With neither flag set, the wall type takes the view's mode
                                // object by reference. It then follows whatever the view's mode is
                                // after the rebinding above.
                                intAutoDimView_IntAutoDimWallType.IntAutoDimWallMode = intAutoDimView.IntAutoDimWallMode;
                            }
                        }
                }
                else
                {
                    // For an unchecked view, every wall type loses both flags and its mode, so no
                    // override from that view stays on its wall types.
                    foreach (WallTypeModel intAutoDimView_IntAutoDimWallType in intAutoDimView.IntAutoDimWallTypes)
                    {
                        intAutoDimView_IntAutoDimWallType.IsCheckedProjectLevel = false;
                        intAutoDimView_IntAutoDimWallType.IsCheckedViewLevel = false;
                        intAutoDimView_IntAutoDimWallType.IntAutoDimWallMode = null;
                    }
                }
            }
        }
    }

    /// <summary>
    /// The opening dimension type is resolved in three steps: read the stored element id from the
    /// project, fall back to defaultDimTypeId when that id is null or InvalidElementId, then pick
    /// the first entry in v.DimensionTypes with that id. If nothing matches, v.AutoDimOpeningType
    /// is left as it was.
    /// </summary>
    public static void SetAutoDimOpeningType(Document doc, AutoDimSettings v, ElementId defaultDimTypeId)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(SetAutoDimOpeningType)}");

        var elemId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimOpeningTypeSchema());
        if (elemId == null || elemId == ElementId.InvalidElementId) elemId = defaultDimTypeId;
        var autoDim = v.DimensionTypes.Where(elem => elem.Id == elemId);
        if (autoDim.Count() > 0) v.AutoDimOpeningType = autoDim.ElementAtOrDefault(0);
    }
    /// <summary>
    /// Uses the same read, fall-back and lookup steps as SetAutoDimOpeningType, but with the wall
    /// dimension type schema and v.AutoDimWallType.
    /// </summary>
    public static void SetAutoDimWallType(Document doc, AutoDimSettings v, ElementId defaultDimTypeId)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(SetAutoDimWallType)}");

        var elemId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimWallTypeSchema());
        if (elemId == null || elemId == ElementId.InvalidElementId) elemId = defaultDimTypeId;
        var autoDim = v.DimensionTypes.Where(elem => elem.Id == elemId);
        if (autoDim.Count() > 0) v.AutoDimWallType = autoDim.ElementAtOrDefault(0);
    }
    /// <summary>
    /// Uses the same read, fall-back and lookup steps as SetAutoDimOpeningType, but with the
    /// interior dimension type schema and v.AutoDimInteriorType.
    /// </summary>
    public static void SetAutoDimInteriorType(Document doc, AutoDimSettings v, ElementId defaultDimTypeId)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(SetAutoDimInteriorType)}");

        var elemId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimIntTypeSchema());
        if (elemId == null || elemId == ElementId.InvalidElementId) elemId = defaultDimTypeId;
        var autoDim = v.DimensionTypes.Where(elem => elem.Id == elemId);
        if (autoDim.Count() > 0) v.AutoDimInteriorType = autoDim.ElementAtOrDefault(0);
    }

    /// <summary>
    /// IntAutoDimWallModeResolver chooses the mode from v.IntAutoDimWallModes. A null result leaves
    /// v.SelIntAutoDimWallMode unchanged.
    /// </summary>
    public static void SetSelectedIntAutoDimWallMode(Document doc, AutoDimSettings v)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(SetSelectedIntAutoDimWallMode)}");

        var mode = IntAutoDimWallModeResolver.GetSelectedIntAutoDimWallMode(doc, v.IntAutoDimWallModes);
        if (mode is not null) v.SelIntAutoDimWallMode = mode;
    }

    /// <summary>
    /// Any non-null stored value turns relocation on before parsing starts. The value has the form
    /// written by SaveAutoDimensionSettings, width and height joined by a comma.
    /// </summary>
    public static void HandleExtWallAutoDimRelocateFactors(Document doc, AutoDimSettings v)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(HandleExtWallAutoDimRelocateFactors)}");

        // exterior wall auto dim relocate dimension factor
        var setting = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema(), true);
        if (setting is not null)
        {
            v.ExtWallAutoDimRelocateDims = true;
            try
            {
                // For a stored value of "1.5,2", nums[0] is "1.5" and becomes the width factor,
                // and nums[1] is "2" and becomes the height factor once commas and whitespace are
                // trimmed. The width part is not trimmed.
                string[] nums = setting.Split(",");
                v.ExtWallAutoDimRelocateWidthFactor = nums[0];
                v.ExtWallAutoDimRelocateHeightFactor = nums[1].Trim(',').Trim();
            }
            catch (Exception ex)
            {
                // A value with no comma throws on nums[1] and lands here. By then the relocate
                // flag is already true and the width factor already holds the whole string.
                Logger.LogWarning(ex);
            }
        }
    }
    /// <summary>
    /// Parses the exterior opening relocation setting the same way as the exterior wall one, with
    /// the same "width,height" form. A value missing its comma is handled the same way, leaving the
    /// flag on and the width set.
    /// </summary>
    public static void HandleExtOpgAutoDimRelocateFactors(Document doc, AutoDimSettings v)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(HandleExtOpgAutoDimRelocateFactors)}");
        // exterior opening auto dim relocate dimension factor
        var setting = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema(), true);
        if (setting is not null)
        {
            v.ExtOpgAutoDimRelocateDims = true;
            try
            {
                string[] nums = setting.Split(",");
                v.ExtOpgAutoDimRelocateWidthFactor = nums[0];
                v.ExtOpgAutoDimRelocateHeightFactor = nums[1].Trim(',').Trim();
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }
    }
    /// <summary>
    /// The interior relocation setting holds only a width factor, so the stored string is used
    /// whole without splitting. Any non-null value turns relocation on.
    /// </summary>
    public static void HandleIntAutoDimRelocateWidthFactor(Document doc, AutoDimSettings v)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(HandleIntAutoDimRelocateWidthFactor)}");

        // interior auto dim relocate dimension width factor
        var setting = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.IntAutoDimRelocateDimensionsSchema(), true);
        if (setting is not null)
        {
            v.IntAutoDimRelocateDims = true;
            v.IntAutoDimRelocateWidthFactor = setting;
        }
    }

    /// <summary>
    /// Does a linear search of lineStyles by id value and returns the first match. A null id or no
    /// match gives null.
    /// </summary>
    public static Element? FindIntAutoDimOffsetLineStyle(IEnumerable<Element> lineStyles, ElementId offsetLineStyleId)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(FindIntAutoDimOffsetLineStyle)}");

        if (offsetLineStyleId is null) return null;
        foreach (Element lineStyle in lineStyles)
        {
            if (lineStyle.Id.Value == offsetLineStyleId.Value) return lineStyle;
        }
        return null;
    }
    /// <summary>
    /// Searches the same way as FindIntAutoDimOffsetLineStyle, but with the reference line style
    /// id. A null id or no match gives null.
    /// </summary>
    public static Element? FindIntAutoDimReferenceLineStyle(IEnumerable<Element> lineStyles, ElementId referenceLineStyleId)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(FindIntAutoDimReferenceLineStyle)}");

        if (referenceLineStyleId is null) return null;
        foreach (Element lineStyle in lineStyles)
        {
            if (lineStyle.Id.Value == referenceLineStyleId.Value) return lineStyle;
        }
        return null;
    }

    /// <summary>
    /// Only a null stored id triggers creation. The new style gets weight 2, RGB color (255, 0,
    /// 255) and an empty pattern string. Its id is saved straight away, so later calls return the
    /// stored id instead of creating another style.
    /// </summary>
    public static ElementId? GetOrCreateIntAutoDimOffsetLineStyleId(Document doc)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(GetOrCreateIntAutoDimOffsetLineStyleId)}");

        // reference line - int auto dim offset line style
        var intAutoDimOffsetLineStyleId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.IntAutoDimOffsetLineStyleSchema());
        if (intAutoDimOffsetLineStyleId is null)
        {
            intAutoDimOffsetLineStyleId = ProjectTools.CreateLineStyle(doc, "Interior Auto Dimension Offset Line", 2, new Color((byte)255, (byte)0, (byte)255), "");
            SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.IntAutoDimOffsetLineStyleSchema(), intAutoDimOffsetLineStyleId);
        }
        return intAutoDimOffsetLineStyleId;
    }

    /// <summary>
    /// Works like GetOrCreateIntAutoDimOffsetLineStyleId, but for the reference line style: same
    /// weight and color with the "Dash dot" pattern, and its id is stored under the reference line
    /// schema.
    /// </summary>
    public static ElementId? GetOrCreateIntAutoDimReferenceLineLineStyleId(Document doc)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(GetOrCreateIntAutoDimReferenceLineLineStyleId)}");

        // reference line - int auto dim reference line style
        var intAutoDimReferenceLineStyleId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.IntAutoDimReferenceLineStyleSchema());
        if (intAutoDimReferenceLineStyleId is null)
        {
            intAutoDimReferenceLineStyleId = ProjectTools.CreateLineStyle(doc, "Interior Auto Dimension Line", 2, new Color((byte)255, (byte)0, (byte)255), "Dash dot");
            SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.IntAutoDimReferenceLineStyleSchema(), intAutoDimReferenceLineStyleId);
        }
        return intAutoDimReferenceLineStyleId;
    }

    /// <summary>
    /// Writes every section of v to project storage, one setting per schema. Relocation strings use
    /// the "width,height" form read by the Handle methods, and empty selections are saved as null
    /// ids or empty strings rather than skipped.
    /// </summary>
    public static void SaveAutoDimensionSettings(Document doc, AutoDimSettings v)
    {
        Logger.LogDebug($"{nameof(AutoDimensionSettings)}.{nameof(SaveAutoDimensionSettings)}");

        // A cleared line style selection is saved as a null id. This overwrites any previously
        // stored id, instead of leaving it in place.
        ElementId? selIntAutoDimReferenceLineStyleId = null;
        if (v.IntAutoDimReferenceLineStyle != null) selIntAutoDimReferenceLineStyleId = v.IntAutoDimReferenceLineStyle.Id;
        SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.IntAutoDimReferenceLineStyleSchema(), selIntAutoDimReferenceLineStyleId);

        ElementId? selIntAutoDimOffsetLineStyleId = null;
        if (v.IntAutoDimOffsetLineStyle != null) selIntAutoDimOffsetLineStyleId = v.IntAutoDimOffsetLineStyle.Id;
        SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.IntAutoDimOffsetLineStyleSchema(), selIntAutoDimOffsetLineStyleId);

        // The hide-dimension text the user typed is converted from the document's display unit
        // system to an inches string, with millimeters passed as the unit argument. The interior,
        // opening and wall entries are each converted the same way.
        SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.IntAutoDimHideDimensionsSchema(), 
          Helpers.ConverterUnit.FromDisplayToInchesString(v.IntAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters));

        SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimHideDimensionsSchema(),
          Helpers.ConverterUnit.FromDisplayToInchesString(v.ExtOpgAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters));

        SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimHideDimensionsSchema(),
          Helpers.ConverterUnit.FromDisplayToInchesString(v.ExtWallAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters));

        // interior auto dim
        if (v.IntAutoDimRelocateDims)
            SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.IntAutoDimRelocateDimensionsSchema(), v.IntAutoDimRelocateWidthFactor);
        else
        {
            // When relocation is off, an empty string is written in place of the factor, so a
            // stored factor from an earlier save does not remain.
            SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.IntAutoDimRelocateDimensionsSchema(), "");
        }

        // exterior window and door auto dim
        if (v.ExtOpgAutoDimRelocateDims)
            SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema(), $"{v.ExtOpgAutoDimRelocateWidthFactor},{v.ExtOpgAutoDimRelocateHeightFactor}");
        else
        {
            // An enabled opening setting is saved as "width,height", for example "1.5,2". That is
            // the form HandleExtOpgAutoDimRelocateFactors splits on the comma; when disabled, an
            // empty string is written.
            SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema(), "");
        }

        // exterior wall auto dim
        if (v.ExtWallAutoDimRelocateDims)
            SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema(), $"{v.ExtWallAutoDimRelocateWidthFactor},{v.ExtWallAutoDimRelocateHeightFactor}");
        else
        {
            // Exterior wall relocation follows the same rule as openings: "width,height" when
            // enabled, an empty string when disabled.
            SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema(), "");
        }

        //selected project-level override for interior dimension position
        SettingTools.SaveIntegerProjectSetting(doc, SchemaProvider.IntAutoDimWallModeSchema(), v.SelIntAutoDimWallMode.Value);

        //wall types for which interior dimension position has project-level override
        SettingTools.SaveWallTypeIntAutoDimWallModes(doc, EnumerableExtensions.ToList(v.ProjIntAutoDimWallTypes));

        // auto interior dimension type
        ElementId? selAutoDimensionIntTypeId = null;
        // When no interior dimension type is selected, a null id is stored. On the next load,
        // SetAutoDimInteriorType then falls back to its default id.
        if (v.AutoDimInteriorType != null) selAutoDimensionIntTypeId = v.AutoDimInteriorType.Id;
        SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.AutoDimIntTypeSchema(), selAutoDimensionIntTypeId);

        // auto wall dimension type
        ElementId? selAutoDimensionWallTypeId = null;
        // Stores the wall dimension type id, or null when none is selected. SetAutoDimWallType
        // reads this id back.
        if (v.AutoDimWallType != null) selAutoDimensionWallTypeId = v.AutoDimWallType.Id;
        SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.AutoDimWallTypeSchema(), selAutoDimensionWallTypeId);

        // auto opening dimension type
        ElementId? selAutoDimensionOpeningTypeId = null;
        // Stores the opening dimension type id, or null when none is selected.
        // SetAutoDimOpeningType reads this id back.
        if (v.AutoDimOpeningType != null) selAutoDimensionOpeningTypeId = v.AutoDimOpeningType.Id;
        // Spacing and the per-view exterior and interior selections are saved after the type ids,
        // each with its own SettingTools call. The view groups are passed in as lists.
        SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.AutoDimOpeningTypeSchema(), selAutoDimensionOpeningTypeId);

        //auto dimension spacing
        SettingTools.SaveProjectAutoDimSpacing(doc, v.AutoDimSpacing);

        //selected exterior auto dim views
        SettingTools.SaveViewExtAutoDimSettings(doc, EnumerableExtensions.ToList(v.ExtAutoDimViewGroups));

        // selected interior auto dim views
        SettingTools.SaveViewIntAutoDimSettings(doc, EnumerableExtensions.ToList(v.IntAutoDimViewGroups));
    }
}
