using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Static helpers that load auto-dimension settings from the project into an AutoDimSettings
    /// view, keep its selections tied to the current option lists, and write them back.
    /// </summary>
    public class AutoDimensionSettings
    {
        public AutoDimensionSettings()
        {
        }

        /// <summary>
        /// The function `UpdateExtAutoDimViewTypes` updates various dimension types for selected views in
        /// a list of view groups based on the provided dimension types.
        /// </summary>
        /// <param name="extAutoDimViewGroups">`extAutoDimViewGroups` is a collection of `ViewGroup`
        /// objects that contain information about different types of dimensions in a building model.</param>
        /// <param name="autoDimInteriorType">The `autoDimInteriorType` is a `DimensionType` object that
        /// represents the type of dimension to be applied to the interior of a building. It is used in the
        /// `UpdateExtAutoDimViewTypes` method to update the `AutoDimInteriorType` property of the selected
        /// views in the `extAutoDimViewGroups`</param>
        /// <param name="autoDimOpeningType">The parameter "autoDimOpeningType" is of type DimensionType and
        /// represents the dimension type for openings in the auto dimension settings.</param>
        /// <param name="autoDimWallType">The parameter "autoDimWallType" is a variable of type
        /// DimensionType. It represents the type of dimension to be applied to walls in the auto dimension
        /// settings.</param>
        /// <param name="dimensionTypes">`dimensionTypes` is an `IEnumerable` collection of
        /// `DimensionType` objects. It represents a collection of dimension types that can be used for
        /// dimensioning elements in a Revit document.</param>
        public static void UpdateExtAutoDimViewTypes(IEnumerable<ViewGroup> extAutoDimViewGroups, DimensionType autoDimInteriorType, DimensionType autoDimOpeningType, DimensionType autoDimWallType, IEnumerable<DimensionType> dimensionTypes)
        {
            foreach (ViewGroup viewGrp in extAutoDimViewGroups)
            {
                foreach (ViewModel view in viewGrp.Views)
                {
                    // Only checked views are updated; unchecked views keep whatever types they
                    // hold.
                    if (view.IsChecked == true)
                    {
                        // A view with no interior type takes the given default; otherwise the
                        // stored type is swapped for the instance from dimensionTypes with the
                        // same id value, so the selection refers to an object in the current list.
                        // If no id matches, the old object is kept.
                        if (view.AutoDimInteriorType is null)
                            view.AutoDimInteriorType = autoDimInteriorType;
                        else
                        {
                            foreach (DimensionType d in dimensionTypes)
                            {
                                // Ids are compared by value because the stored type and the listed
                                // one can be different objects for the same element.
                                if (d.Id.Value == view.AutoDimInteriorType.Id.Value)
                                {
                                    view.AutoDimInteriorType = d;
                                    break;
                                }
                            }
                        }

                        // Same rule as the interior type: null takes the default, otherwise it is
                        // rebound by id value.
                        if (view.AutoDimOpeningType is null)
                            view.AutoDimOpeningType = autoDimOpeningType;
                        else
                        {
                            foreach (DimensionType d in dimensionTypes)
                            {
                                if (d.Id.Value == view.AutoDimOpeningType.Id.Value)
                                {
                                    view.AutoDimOpeningType = d;
                                    break;
                                }
                            }
                        }

                        // Same rule as the interior type: null takes the default, otherwise it is
                        // rebound by id value.
                        if (view.AutoDimWallType is null)
                            view.AutoDimWallType = autoDimWallType;
                        else
                        {
                            foreach (DimensionType d in dimensionTypes)
                            {
                                if (d.Id.Value == view.AutoDimWallType.Id.Value)
                                {
                                    view.AutoDimWallType = d;
                                    break;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// This function updates the interior auto dimension types for wall views based on the selected
        /// auto dimension mode.
        /// </summary>
        /// <param name="intAutoDimViewGroups">`intAutoDimViewGroups` is an IEnumerable collection of
        /// `ViewGroup` objects. Each `ViewGroup` represents a group of views in the Revit document. The
        /// function `UpdateIntAutoDimWallTypes` iterates over each `ViewGroup` in
        /// `intAutoDimViewGroups` to update the interior auto dimension settings for wall views.</param>
        /// <param name="intAutoDimWallModes">The parameter "intAutoDimWallModes" is an IEnumerable
        /// collection of EnumModel objects. These objects represent different auto dimension modes for
        /// interior walls.</param>
        /// <param name="autoDimInteriorType">The parameter "autoDimInteriorType" is of type
        /// DimensionType. It is used to represent the type of dimension to be applied to the interior walls
        /// in the auto dimension settings.</param>
        /// <param name="autoDimensionTypes">The parameter "autoDimensionTypes" is a collection of
        /// DimensionType objects. Each DimensionType object represents a type of dimension that can be used
        /// for wall views.</param>
        public static void UpdateIntAutoDimWallTypes(IEnumerable<ViewGroup> intAutoDimViewGroups, IEnumerable<EnumModel> intAutoDimWallModes, DimensionType autoDimInteriorType, IEnumerable<DimensionType> autoDimensionTypes)
        {
            foreach (ViewGroup viewGrp in intAutoDimViewGroups)
            {
                foreach (ViewModel view in viewGrp.Views)
                {
                    if (view.IsChecked == true)
                    {
                        if (view.AutoDimInteriorType is null)
                            view.AutoDimInteriorType = autoDimInteriorType;
                        else
                        {
                            foreach (DimensionType d in autoDimensionTypes)
                            {
                                if (d.Id.Value == view.AutoDimInteriorType.Id.Value)
                                {
                                    view.AutoDimInteriorType = d;
                                    break;
                                }
                            }
                        }

                        // A null wall mode is left as null here, unlike the dimension type, which
                        // falls back to the default.
                        if (view.IntAutoDimWallMode is not null)
                        {
                            foreach (EnumModel eModel in intAutoDimWallModes)
                            {
                                // Modes are matched on Value so the view points at the instance in
                                // intAutoDimWallModes.
                                if (eModel.Value == view.IntAutoDimWallMode.Value)
                                {
                                    view.IntAutoDimWallMode = eModel;
                                    break;
                                }
                            }
                        }

                        // A wall type checked at view level or at project level keeps its own
                        // mode, rebound to the listed instance; an unchecked wall type inherits
                        // the view's mode.
                        foreach (WallTypeModel wModel in view.IntAutoDimWallTypes)
                        {
                            if (wModel.IsCheckedViewLevel)
                            {
                                foreach (EnumModel eModel in intAutoDimWallModes)
                                {
                                    // The wall type's mode is read without a null check, so a
                                    // checked wall type must already have a mode.
                                    if (wModel.IntAutoDimWallMode.Value == eModel.Value)
                                    {
                                        wModel.IntAutoDimWallMode = eModel;
                                        break;
                                    }
                                }
                            }
                            else if (wModel.IsCheckedProjectLevel)
                            {
                                foreach (EnumModel eModel in intAutoDimWallModes)
                                {
                                    if (wModel.IntAutoDimWallMode.Value == eModel.Value)
                                    {
                                        wModel.IntAutoDimWallMode = eModel;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                // The view's mode may be null here, in which case the wall type's
                                // mode becomes null too.
                                wModel.IntAutoDimWallMode = view.IntAutoDimWallMode;
                            }
                        }
                    }
                    else
                    {
                        // For an unchecked view every wall type is cleared of both check levels
                        // and its mode, so nothing stale is saved for it.
                        foreach (WallTypeModel wModel in view.IntAutoDimWallTypes)
                        {
                            wModel.IsCheckedProjectLevel = false;
                            wModel.IsCheckedViewLevel = false;
                            wModel.IntAutoDimWallMode = null;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The function `SetAutoDimOpeningType` sets the auto-dimension opening type for a given document
        /// based on the selected element ID or a default value if not found.
        /// </summary>
        /// <param name="doc">The `doc` parameter represents the Revit document on which the auto
        /// dimension settings are being set. It is of type `Document` and is used to access and modify the
        /// document's properties and elements</param>
        /// <param name="v">The parameter "v" is of type "AutoDimSettings".</param>
        /// <param name="defaultDimTypeId">The `defaultDimTypeId` parameter is of type `ElementId` and
        /// represents the default dimension type ID to be used if a selected auto dimension opening type
        /// is not found.</param>
        public static void SetAutoDimOpeningType(Document doc, AutoDimSettings v, ElementId defaultDimTypeId)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(SetAutoDimOpeningType)));

            // A null or invalid saved id falls back to defaultDimTypeId.
            ElementId selAutoDimOpeningTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimOpeningTypeSchema());
            if (selAutoDimOpeningTypeId is null || selAutoDimOpeningTypeId == ElementId.InvalidElementId)
                selAutoDimOpeningTypeId = defaultDimTypeId; // default settings

            IEnumerable<DimensionType> autoDimOpeningType = v.DimensionTypes.Where(elem => elem.Id == selAutoDimOpeningTypeId);

            // If no listed type has the id, the current opening type on v is left unchanged.
            if (autoDimOpeningType.Count() > 0)
                v.AutoDimOpeningType = autoDimOpeningType.ElementAtOrDefault(0);
        }


        /// <summary>
        /// The function `SetAutoDimWallType` sets the auto dimension wall type for a given document and
        /// settings, using either a selected element ID or a default setting.
        /// </summary>
        /// <param name="doc">The `doc` parameter represents the Revit document on which the auto
        /// dimension settings are being set. It is of type `Document` and is used to access and modify the
        /// document's properties and elements</param>
        /// <param name="v">The parameter "v" is of type "AutoDimSettings".</param>
        /// <param name="defaultDimTypeId">The `defaultDimTypeId` parameter is of type `ElementId` and
        /// represents the default dimension type ID to be used if a selected auto dimension wall type is
        /// not found.</param>
        public static void SetAutoDimWallType(Document doc, AutoDimSettings v, ElementId defaultDimTypeId)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(SetAutoDimWallType)));

            ElementId selAutoDimWallTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimWallTypeSchema());
            if (selAutoDimWallTypeId is null || selAutoDimWallTypeId == ElementId.InvalidElementId)
                selAutoDimWallTypeId = defaultDimTypeId; // default settings

            IEnumerable<DimensionType> autoDimWallType = v.DimensionTypes.Where(elem => elem.Id == selAutoDimWallTypeId);

            // If no listed type has the id, the current wall type on v is left unchanged.
            if (autoDimWallType.Count() > 0)
                v.AutoDimWallType = autoDimWallType.ElementAtOrDefault(0);
        }

        /// <summary>
        /// The function sets the auto dimension interior type for a Revit document by retrieving the
        /// saved setting or using a default value.
        /// </summary>
        /// <param name="doc">The `doc` parameter represents the Revit document on which the auto
        /// dimension settings are being set. It is of type `Document` and is used to access and modify the
        /// document's properties and elements</param>
        /// <param name="v">The parameter "v" is of type "AutoDimSettings".</param>
        /// <param name="defaultDimTypeId">The `defaultDimTypeId` parameter is of type `ElementId` and
        /// represents the default dimension type ID to be used if no dimension type is saved in the
        /// document.</param>
        public static void SetAutoDimInteriorType(Document doc, AutoDimSettings v, ElementId defaultDimTypeId)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(SetAutoDimInteriorType)));

            ElementId selAutoDimIntTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimIntTypeSchema());
            if (selAutoDimIntTypeId is null || selAutoDimIntTypeId == ElementId.InvalidElementId)
                selAutoDimIntTypeId = defaultDimTypeId; // default settings

            IEnumerable<DimensionType> autoDimInteriorType = v.DimensionTypes.Where(elem => elem.Id == selAutoDimIntTypeId);

            // If no listed type has the id, the current interior type on v is left unchanged.
            if (autoDimInteriorType.Count() > 0)
                v.AutoDimInteriorType = autoDimInteriorType.ElementAtOrDefault(0);
        }

        /// <summary>
        /// The function sets the selected interior auto dimension wall mode based on the provided
        /// document and settings.
        /// </summary>
        /// <param name="doc">The parameter `doc` represents the Revit document on which the auto
        /// dimension settings are being set. It is of type `Document` and is used to access and modify the
        /// document's properties and elements.</param>
        /// <param name="v">The parameter "v" is of type "AutoDimSettings".</param>
        public static void SetSelectedIntAutoDimWallMode(Document doc, AutoDimSettings v)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(SetSelectedIntAutoDimWallMode)));

            EnumModel? intAutoDimWallMode = IntAutoDimWallModeResolver.GetSelectedIntAutoDimWallMode(doc, v.IntAutoDimWallModes);
            // The current selection on v is kept when no saved mode is resolved.
            if (intAutoDimWallMode is not null)
                v.SelIntAutoDimWallMode = intAutoDimWallMode;
        }

        /// <summary>
        /// The function sets the values for the exterior wall auto dimension relocation factors in the
        /// AutoDimSettings view based on the values stored in the document.
        /// </summary>
        /// <param name="doc">The "doc" parameter is an instance of the Autodesk.Revit.DB.Document class,
        /// which represents the Revit document that is currently open.</param>
        /// <param name="v">The parameter "v" is of type "AutoDimSettings".</param>
        public static void HandleExtWallAutoDimRelocateFactors(Document doc, AutoDimSettings v)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(HandleExtWallAutoDimRelocateFactors)));

            string? strExtWallAutoDimRelocateFactors = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema(), true);
            if (strExtWallAutoDimRelocateFactors is not null)
            {
                // Relocation is marked on as soon as any value is read, even when the parse below
                // fails, so the flag reflects that a setting exists rather than that it parsed.
                v.ExtWallAutoDimRelocateDims = true;
                try
                {
                    // The stored format is "width,height", as written by
                    // SaveAutoDimensionSettings; for example "1.5,2" gives width "1.5" and height
                    // "2".
                    string[] strFactors = strExtWallAutoDimRelocateFactors.Split(',');

                    v.ExtWallAutoDimRelocateWidthFactor = strFactors[0];
                    // Only the first two comma-separated parts are read; a stored value with no
                    // comma throws here, the catch logs it, and the width factor set on the line
                    // above is kept while the height factor stays unchanged.
                    v.ExtWallAutoDimRelocateHeightFactor = strFactors[1].Trim(',').Trim();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>
        /// The function sets the values for the exterior opening auto dimension relocation factors in the
        /// AutoDimSettings view based on the values stored in the document.
        /// </summary>
        /// <param name="doc">The `doc` parameter is an instance of the Autodesk.Revit.DB.Document class,
        /// which represents the Revit document that is currently open. It is used to access and modify the
        /// document's properties and elements.</param>
        /// <param name="v">The parameter "v" is of type "AutoDimSettings".</param>
        public static void HandleExtOpgAutoDimRelocateFactors(Document doc, AutoDimSettings v)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(HandleExtOpgAutoDimRelocateFactors)));

            string? strExtOpgAutoDimRelocateFactors = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema(), true);
            if (strExtOpgAutoDimRelocateFactors is not null)
            {
                // Relocation is marked on as soon as any value is read, even when the parse below
                // fails, so the flag reflects that a setting exists rather than that it parsed.
                v.ExtOpgAutoDimRelocateDims = true;
                try
                {
                    // The stored format is "width,height", as written by
                    // SaveAutoDimensionSettings; for example "0.5,1" gives width "0.5" and height
                    // "1".
                    string[] strFactors = strExtOpgAutoDimRelocateFactors.Split(',');

                    v.ExtOpgAutoDimRelocateWidthFactor = strFactors[0];
                    // Only the first two comma-separated parts are read; a stored value with no
                    // comma throws here, the catch logs it, and the width factor set on the line
                    // above is kept while the height factor stays unchanged.
                    v.ExtOpgAutoDimRelocateHeightFactor = strFactors[1].Trim(',').Trim();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>
        /// The function HandleIntAutoDimRelocateWidthFactor sets the value of IntAutoDimRelocateDims and
        /// IntAutoDimRelocateWidthFactor properties based on a general project setting schema for interior
        /// walls.
        /// </summary>
        /// <param name="doc">The parameter "doc" is an instance of the Autodesk.Revit.DB.Document class,
        /// which represents the Revit document that is currently open. It is used to retrieve the project
        /// setting for the auto-dimensioning of interior walls.</param>
        /// <param name="v">The parameter "v" is of type "AutoDimSettings".</param>
        public static void HandleIntAutoDimRelocateWidthFactor(Document doc, AutoDimSettings v)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(HandleIntAutoDimRelocateWidthFactor)));

            string? strIntAutoDimRelocateWidthFactor = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.IntAutoDimRelocateDimensionsSchema(), true);
            if (strIntAutoDimRelocateWidthFactor is not null)
            {
                // The interior setting holds a single width factor with no height part, so it is
                // used as read without splitting.
                v.IntAutoDimRelocateDims = true;
                v.IntAutoDimRelocateWidthFactor = strIntAutoDimRelocateWidthFactor;
            }
        }

        /// <summary>
        /// The function finds and returns the line style element for the interior auto dimensional offset
        /// line based on its element ID.
        /// </summary>
        /// <param name="lineStyles">A collection of all revit elements from the Document's category which
        /// is of type  Autodesk.Revit.DB.BuiltInCategory.OST_Lines.</param>
        /// <param name="offsetLineStyleId">The offsetLineStyleId parameter represents the ID of the line
        /// style element that you want to find. It is the unique identifier assigned to the line style
        /// element.</param>
        /// <returns>
        /// The method returns an Element object that represents the line style with the specified
        ///   offsetLineStyleId, or null if the line style could not be found.
        /// </returns>
        public static Element? FindIntAutoDimOffsetLineStyle(IEnumerable<Element> lineStyles, ElementId offsetLineStyleId)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(FindIntAutoDimOffsetLineStyle)));

            // A null id returns null at once instead of being dereferenced in the loop.
            if (offsetLineStyleId is null)
                return null;

            foreach (Element line in lineStyles)
            {
                if (line.Id.Value == offsetLineStyleId.Value)
                {
                    return line;
                }
            }
            return null;
        }

        /// <summary>
        /// The function FindIntAutoDimReferenceLineStyle takes in a collection of line styles and a
        /// reference line style id, and returns the matching line style or null if not found.
        /// </summary>
        /// <param name="lineStyles">A collection of all revit elements from the Document's category which
        /// is of type  Autodesk.Revit.DB.BuiltInCategory.OST_Lines.</param>
        /// <param name="referenceLineStyleId">The referenceLineStyleId parameter is the ID of the line
        /// style that you want to find. It is used to compare with the IDs of the elements in the
        /// lineStyles collection</param>
        /// <returns>
        /// The method returns an Element object representing the line that matches the provided reference
        /// line style ID, or null if no match is found.
        /// </returns>
        public static Element? FindIntAutoDimReferenceLineStyle(IEnumerable<Element> lineStyles, ElementId referenceLineStyleId)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(FindIntAutoDimReferenceLineStyle)));

            // A null id returns null at once instead of being dereferenced in the loop.
            if (referenceLineStyleId is null)
                return null;

            foreach (Element line in lineStyles)
            {
                if (line.Id.Value == referenceLineStyleId.Value)
                {
                    return line;
                }
            }
            return null;
        }

        /// <summary>
        /// The function GetOrCreateIntAutoDimOffsetLineStyleId retrieves or creates a line style ID for the
        /// interior auto dimensional offset line.
        /// </summary>
        /// <param name="doc">The document in which the operation is being performed. It is of type
        /// Autodesk.Revit.DB.Document. This represents the Revit project document.</param>
        /// <returns>
        /// The method is returning the ElementId of the interior auto dimensional offset line style.
        /// </returns>
        public static ElementId GetOrCreateIntAutoDimOffsetLineStyleId(Document doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(GetOrCreateIntAutoDimOffsetLineStyleId)));

            // Saved Setting
            ElementId SelIntAutoDimOffsetLineStyleId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.IntAutoDimOffsetLineStyleSchema());

            // Only a null saved id triggers creation; a saved id is returned as is, even if it no
            // longer refers to a line style.
            if (SelIntAutoDimOffsetLineStyleId is null)
            {
                // Default settings
                SelIntAutoDimOffsetLineStyleId = ProjectTools.CreateLineStyle(doc, "Interior Auto Dimension Offset Line", 2, new Color(255, 0, 255), "");
                // Save setting
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.IntAutoDimOffsetLineStyleSchema(), SelIntAutoDimOffsetLineStyleId);
            }

            return SelIntAutoDimOffsetLineStyleId;
        }

        /// <summary>
        /// The function GetOrCreateIntAutoDimReferenceLineLineStyleId retrieves or creates a line style ID
        /// for an interior auto dimension reference line, and saves the setting if it doesn't already
        /// exist.
        /// </summary>
        /// <param name="doc">The document in which the line style will be created or retrieved. It is of
        /// type Autodesk.Revit.DB.Document.</param>
        /// <returns>
        /// The method is returning the ElementId of the intAutoDimReferenceLineStyle.
        /// </returns>
        public static ElementId GetOrCreateIntAutoDimReferenceLineLineStyleId(Document doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(GetOrCreateIntAutoDimReferenceLineLineStyleId)));

            // Saved Setting
            ElementId SelIntAutoDimReferenceLineStyleId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.IntAutoDimReferenceLineStyleSchema());

            // Only a null saved id triggers creation; a saved id is returned as is, even if it no
            // longer refers to a line style.
            if (SelIntAutoDimReferenceLineStyleId is null)
            {
                // Default settings
                SelIntAutoDimReferenceLineStyleId = ProjectTools.CreateLineStyle(doc, "Interior Auto Dimension Line", 2, new Color(255, 0, 255), "Dash dot");
                // Save setting
                SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.IntAutoDimReferenceLineStyleSchema(), SelIntAutoDimReferenceLineStyleId);
            }
            return SelIntAutoDimReferenceLineStyleId;
        }

        /// <summary>
        /// The function SaveAutoDimensionSettings saves the auto dimension settings of a document to the
        /// project settings.
        /// </summary>
        /// <param name="doc">The document object representing the current Revit document.</param>
        /// <param name="v">The parameter "v" is an instance of the AutoDimSettings. It is used to set the
        /// settings for the auto-dimensioning feature in Revit.</param>
        public static void SaveAutoDimensionSettings(Document doc, AutoDimSettings v)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(AutoDimensionSettings), nameof(SaveAutoDimensionSettings)));

            // The id is held as object so that a missing line style is passed on as a null
            // ElementId rather than an invalid id.
            object? lineStyleId = null;
            if (v.IntAutoDimReferenceLineStyle is not null)
                lineStyleId = v.IntAutoDimReferenceLineStyle.Id;
            SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.IntAutoDimReferenceLineStyleSchema(), (ElementId)lineStyleId);

            object? offsetLineStyleId = null;
            if (v.IntAutoDimOffsetLineStyle is not null)
                offsetLineStyleId = v.IntAutoDimOffsetLineStyle.Id;
            SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.IntAutoDimOffsetLineStyleSchema(), (ElementId)offsetLineStyleId);

            // Hide-dimension values are typed in display units and converted to an inch string
            // before saving, with millimeters given as the unit argument to the converter.
            SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.IntAutoDimHideDimensionsSchema(), ConverterUnit.FromDisplayToInchesString(v.IntAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem, UnitTypeId.Millimeters));
            SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimHideDimensionsSchema(), ConverterUnit.FromDisplayToInchesString(v.ExtOpgAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem, UnitTypeId.Millimeters));
            SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimHideDimensionsSchema(), ConverterUnit.FromDisplayToInchesString(v.ExtWallAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem, UnitTypeId.Millimeters));

            // When relocation is off an empty string is saved in place of the factors, which keeps
            // the stored value distinct from one holding a factor.
            if (v.IntAutoDimRelocateDims)
                SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.IntAutoDimRelocateDimensionsSchema(), v.IntAutoDimRelocateWidthFactor);
            else
            {
                SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.IntAutoDimRelocateDimensionsSchema(), "");
            }

            // The two factors are joined with a comma with no spaces, the format
            // HandleExtOpgAutoDimRelocateFactors splits on.
            if (v.ExtOpgAutoDimRelocateDims)
                SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema(), v.ExtOpgAutoDimRelocateWidthFactor + "," + v.ExtOpgAutoDimRelocateHeightFactor);
            else
            {
                SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema(), "");
            }

            // The two factors are joined with a comma with no spaces, the format
            // HandleExtWallAutoDimRelocateFactors splits on.
            if (v.ExtWallAutoDimRelocateDims)
                SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema(), v.ExtWallAutoDimRelocateWidthFactor + "," + v.ExtWallAutoDimRelocateHeightFactor);
            else
            {
                SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema(), "");
            }

            // SelIntAutoDimWallMode is read without a null check, so it must be set before saving.
            SettingTools.SaveIntegerProjectSetting(doc, SchemaProvider.IntAutoDimWallModeSchema(), v.SelIntAutoDimWallMode.Value);
            // The project-level per-wall-type modes are saved apart from the per-view settings
            // saved at the end.
            SettingTools.SaveWallTypeIntAutoDimWallModes(doc, v.ProjIntAutoDimWallTypes.ToList());

            object? autoDimInteriorType = null;
            if (v.AutoDimInteriorType is not null)
                autoDimInteriorType = v.AutoDimInteriorType.Id;
            SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.AutoDimIntTypeSchema(), (ElementId)autoDimInteriorType);

            object? autoDimWalType = null;
            if (v.AutoDimWallType is not null)
                autoDimWalType = v.AutoDimWallType.Id;
            SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.AutoDimWallTypeSchema(), (ElementId)autoDimWalType);

            object? autoDimOpeningType = null;
            if (v.AutoDimOpeningType is not null)
                autoDimOpeningType = v.AutoDimOpeningType.Id;
            SettingTools.SaveElemIdProjectSetting(doc, SchemaProvider.AutoDimOpeningTypeSchema(), (ElementId)autoDimOpeningType);

            SettingTools.SaveProjectAutoDimSpacing(doc, v.AutoDimSpacing);

            // Per-view exterior and interior settings are saved last, after all project-level
            // values.
            SettingTools.SaveViewExtAutoDimSettings(doc, v.ExtAutoDimViewGroups.ToList());
            SettingTools.SaveViewIntAutoDimSettings(doc, v.IntAutoDimViewGroups.ToList());
        }
    }
}
