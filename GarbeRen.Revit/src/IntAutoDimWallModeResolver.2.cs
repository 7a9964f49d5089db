using Autodesk.Revit.DB;
using GarbeRen;
using GarbeRen.Revit.Models;
using System.Collections.Generic;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Resolves interior auto-dimensioning wall modes based on project settings and wall-type defaults.
    /// </summary>
    public class IntAutoDimWallModeResolver : IIntAutoDimWallModeResolver
    {
        /// <summary>
        /// Gets the currently selected interior auto-dim-wall mode for the document.
        /// </summary>
        /// <param name="doc">The Revit document.</param>
        /// <param name="availableModes">The available modes to choose from.</param>
        /// <returns>The matching enum model, or null if not found.</returns>
        public static EnumModel GetSelectedIntAutoDimWallMode(Document doc, IEnumerable<EnumModel> availableModes)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(GetSelectedIntAutoDimWallMode)}");

            // A negative stored setting is treated as unset and falls back to the mode whose value
            // is 1.
            int intAutoDimWallMode = SettingTools.GetIntegerProjectSetting(doc, SchemaProvider.IntAutoDimWallModeSchema());

            foreach (EnumModel mode in availableModes)
            {
                // The first available mode that matches is returned, so list order decides between
                // duplicates.
                if (mode.Value == intAutoDimWallMode || (intAutoDimWallMode < 0 && mode.Value == 1))
                    return mode;
            }

            // Null is returned when no available mode matches the stored value.
            return null;
        }

        /// <summary>
        /// Ensures the view model has a valid interior auto-dim-wall mode set.
        /// </summary>
        /// <param name="vm">The view model to validate.</param>
        /// <param name="defaultMode">The default mode to use if none is set.</param>
        public static void EnsureValidIntAutoDimWallMode(ViewModel vm, IntAutoDimWallMode defaultMode)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(EnsureValidIntAutoDimWallMode)}");

            if (vm is null) return;

            // A missing or negative mode is replaced by the default so later casts to
            // IntAutoDimWallMode get a valid value.
            if (vm.IntAutoDimWallMode is null || vm.IntAutoDimWallMode.Value < 0)
                vm.IntAutoDimWallMode = new EnumModel(defaultMode.ToString(), (int)defaultMode);
        }

        #region IIntAutoDimWallModeResolver Implementation

        /// <summary>
        /// Resolves the interior dimension mode for a wall using three-level priority.
        /// </summary>
        /// <param name="wallm">The wall model.</param>
        /// <param name="wallTypeDimModes">The project-level wall-type dimension modes.</param>
        /// <param name="viewModel">The view model being processed.</param>
        /// <returns>The resolved IntAutoDimWallMode.</returns>
        public IntAutoDimWallMode ResolveDimMode(WallModel wallm, IEnumerable<WallTypeModel> wallTypeDimModes, ViewModel viewModel)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(ResolveDimMode)}");

            // The view's mode is the base; each later level overrides it only when it applies, so
            // the per-wall override wins over both wall-type levels.
            IntAutoDimWallMode dimMode = (IntAutoDimWallMode)viewModel.IntAutoDimWallMode.Value;

            // Level 1: project-level wall type override
            dimMode = GetDimModeFromProjectWallTypes(wallm, wallTypeDimModes, viewModel, dimMode);

            // Level 2: view-level wall type override
            dimMode = GetDimModeFromViewWallTypes(wallm, viewModel, dimMode);

            // Level 3: per-wall override
            dimMode = GetDimModeFromWallOverride(wallm, viewModel, dimMode);

            return dimMode;
        }

        private IntAutoDimWallMode GetDimModeFromProjectWallTypes(WallModel wallm, IEnumerable<WallTypeModel> wallTypeDimModes, ViewModel viewModel, IntAutoDimWallMode currentDimMode)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(GetDimModeFromProjectWallTypes)}");

            foreach (WallTypeModel wtm in wallTypeDimModes)
            {
                // Only the first entry with the same wall type id is considered; later duplicates
                // are ignored.
                if (wtm.WallType.Id.Value == wallm.wall.WallType.Id.Value)
                {
                    // A negative mode or a view set to ignore project wall types leaves the
                    // current mode unchanged.
                    if (wtm.IntAutoDimWallMode.Value >= 0 && !viewModel.IgnoreProjIntAutoDimWallTypes)
                        return (IntAutoDimWallMode)wtm.IntAutoDimWallMode.Value;
                    break;
                }
            }

            return currentDimMode;
        }

        private IntAutoDimWallMode GetDimModeFromViewWallTypes(WallModel wallm, ViewModel viewModel, IntAutoDimWallMode currentDimMode)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(GetDimModeFromViewWallTypes)}");

            foreach (WallTypeModel wtm in viewModel.IntAutoDimWallTypes)
            {
                if (wtm.WallType.Id.Value == wallm.wall.WallType.Id.Value)
                {
                    // An entry of the view's list that is not checked leaves the current mode
                    // unchanged.
                    if (wtm.IsCheckedViewLevel)
                        return (IntAutoDimWallMode)wtm.IntAutoDimWallMode.Value;
                    break;
                }
            }

            return currentDimMode;
        }

        private IntAutoDimWallMode GetDimModeFromWallOverride(WallModel wallm, ViewModel viewModel, IntAutoDimWallMode currentDimMode)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(GetDimModeFromWallOverride)}");

            IntAutoDimWallOverride wallOverride = AutoDimTools.GetIntAutoDimWallOverride(wallm.wall);
            foreach (ViewModel vmTmp in wallOverride.Views)
            {
                bool? isChecked = vmTmp.IsChecked;
                // A wall override applies only to this view, and only when its check state is set
                // and true; an unset state never overrides.
                if ((!isChecked.HasValue || isChecked.GetValueOrDefault()) && vmTmp.View.Id.Value == viewModel.View.Id.Value)
                {
                    if (isChecked.HasValue)
                        return (IntAutoDimWallMode)vmTmp.IntAutoDimWallMode.Value;
                }
            }

            return currentDimMode;
        }

        /// <summary>
        /// Gets the wall face models to dimension for the given mode.
        /// </summary>
        /// <param name="doc">The document.</param>
        /// <param name="wm">The wall model.</param>
        /// <param name="dimMode">The resolved dimension mode.</param>
        /// <param name="IntFaces">The interior faces reference list.</param>
        /// <param name="ExtFaces">The exterior faces reference list.</param>
        /// <returns>A list of wall face models in order.</returns>
        public List<WallFaceModel> GetWallFaceModels(Document doc, WallModel wm, IntAutoDimWallMode dimMode, IList<Reference> IntFaces, IList<Reference> ExtFaces)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(GetWallFaceModels)}");

            List<WallFaceModel> result = [];

            // Each chosen core face pairs the first reference from the face list with a stable
            // reference parsed from the wall's unique id; the interior face is added before the
            // exterior one.
            if (dimMode == IntAutoDimWallMode.BothCores || dimMode == IntAutoDimWallMode.InteriorCoreOnly)
                result.Add(new WallFaceModel(doc, IntFaces[0], Reference.ParseFromStableRepresentation(doc, $"{wm.wall.UniqueId}:-9999:3")));
            // Modes other than the three handled here return an empty list.
            if (dimMode == IntAutoDimWallMode.BothCores || dimMode == IntAutoDimWallMode.ExteriorCoreOnly)
                result.Add(new WallFaceModel(doc, ExtFaces[0], Reference.ParseFromStableRepresentation(doc, $"{wm.wall.UniqueId}:-9999:2")));

            return result;
        }

        /// <summary>
        /// Applies wall-type dim modes: checked types get their matching available mode, others the selected mode.
        /// </summary>
        /// <param name="wallTypeDimModes">The collection to update.</param>
        /// <param name="availableModes">The available modes to match from.</param>
        /// <param name="selectedMode">The mode assigned to wall types not checked at project level.</param>
    public void ApplyWallTypeDimModes(IEnumerable<WallTypeModel> wallTypeDimModes, IEnumerable<EnumModel> availableModes, EnumModel selectedMode)
    {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(ApplyWallTypeDimModes)}");

            foreach (WallTypeModel wtm in wallTypeDimModes)
            {
                // A checked type keeps its own value but is rebound to the matching available mode
                // instance; when none matches it keeps its current model.
                if (wtm.IsCheckedProjectLevel)
                {
                    foreach (EnumModel modelEnum in availableModes)
                    {
                        if (wtm.IntAutoDimWallMode.Value == modelEnum.Value)
                        {
                            wtm.IntAutoDimWallMode = modelEnum;
                            break;
                        }
                    }
                }
                else
                {
                    // Unchecked types all receive the same selected mode instance.
                    wtm.IntAutoDimWallMode = selectedMode;
                }
            }
        }

        #endregion
    }
}
