/*
 * Decides which core faces of a wall interior auto-dimensions reference. The static helpers read
 * the project-stored mode and repair a view model whose mode is missing. ResolveDimMode starts
 * from the view's mode and lets three sources replace it in turn: the project wall-type table, the
 * view's wall-type list, and a per-wall override for this view. The last source that matches wins.
 * GetWallFaceModels turns the resolved mode into face models, and ApplyWallTypeDimModes points
 * wall-type entries at the shared mode objects.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System.Collections.Generic;
using System.Windows;

namespace GarbeRen.Revit
{
    public class IntAutoDimWallModeResolver : IIntAutoDimWallModeResolver
    {
        public IntAutoDimWallModeResolver()
        {
        }

        /// <summary>
        /// Returns the first available entry whose Value equals the stored integer. A negative
        /// stored value also accepts the BothCores entry. Returns null when nothing matches, for
        /// example a stored value not offered in availableModes.
        /// </summary>
        public static EnumModel GetSelectedIntAutoDimWallMode(Document doc, IEnumerable<EnumModel> availableModes)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(GetSelectedIntAutoDimWallMode)}");
            int currentModeInt = SettingTools.GetIntegerProjectSetting(doc, SchemaProvider.IntAutoDimWallModeSchema());
            foreach (var mode in availableModes)
            {
                if (mode.Value == currentModeInt || (currentModeInt < 0 && mode.Value == (int)IntAutoDimWallMode.BothCores))
                    return mode;
            }
            return null;
        }

        public static void EnsureValidIntAutoDimWallMode(ViewModel vm, IntAutoDimWallMode defaultMode)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(EnsureValidIntAutoDimWallMode)}");
            if (vm == null) return;
            // A null vm is ignored. A missing mode or a negative value is replaced by a new entry
            // built from defaultMode.
            if (vm.IntAutoDimWallMode == null || vm.IntAutoDimWallMode.Value < 0)
                vm.IntAutoDimWallMode = new EnumModel(defaultMode.ToString(), (int)defaultMode);
        }

        // IIntAutoDimWallModeResolver implementations
        public IntAutoDimWallMode ResolveDimMode(WallModel wallm, IEnumerable<WallTypeModel> wallTypeDimModes, ViewModel viewModel)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(ResolveDimMode)}");
            IntAutoDimWallMode dimMode = (IntAutoDimWallMode)viewModel.IntAutoDimWallMode.Value;

            // The order sets precedence: a later step replaces an earlier result, so a per-wall
            // view override beats the view's wall-type list, which in turn beats the project
            // table.
            dimMode = GetDimModeFromProjectWallTypes(wallm, wallTypeDimModes, viewModel, dimMode);
            dimMode = GetDimModeFromViewWallTypes(wallm, viewModel, dimMode);
            dimMode = GetDimModeFromWallOverride(wallm, viewModel, dimMode);

            return dimMode;
        }

        private IntAutoDimWallMode GetDimModeFromProjectWallTypes(WallModel wallm, IEnumerable<WallTypeModel> wallTypeDimModes, ViewModel viewModel, IntAutoDimWallMode currentDimMode)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(GetDimModeFromProjectWallTypes)}");
            foreach (var wtm in wallTypeDimModes)
            {
                // Only the first entry with the same wall-type id is considered. A negative mode
                // or the IgnoreProjIntAutoDimWallTypes flag keeps the incoming mode, and the loop
                // stops there.
                if (wtm.WallType.Id.Value == wallm.wall.WallType.Id.Value)
                {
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
            foreach (var wtm in viewModel.IntAutoDimWallTypes)
            {
                if (wtm.WallType.Id.Value == wallm.wall.WallType.Id.Value)
                {
                    // An entry applies only when it is checked at view level. Its value is cast
                    // without any range check.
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
            IntAutoDimWallOverride owwm = AutoDimTools.GetIntAutoDimWallOverride(wallm.wall);
            // The first override entry that is checked and refers to this view's id decides the
            // mode. Unchecked entries and entries for other views are skipped.
            foreach (ViewModel vwTmp in owwm.Views)
            {
                if (vwTmp.IsChecked != null && vwTmp.IsChecked == true)
                {
                    if (vwTmp.View.Id.Value == viewModel.View.Id.Value && vwTmp.IsChecked == true)
                    {
                        return (IntAutoDimWallMode)vwTmp.IntAutoDimWallMode.Value;
                    }
                }
            }
            return currentDimMode;
        }

        public List<WallFaceModel> GetWallFaceModels(Document doc, WallModel wm, IntAutoDimWallMode dimMode, IList<Reference> IntFaces, IList<Reference> ExtFaces)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(GetWallFaceModels)}");
            List<WallFaceModel> DimWallFaces = new List<WallFaceModel>();
            // BothCores gives two models, interior first and then exterior. A single-core mode
            // gives one, and any other mode gives an empty list. Only the first reference of each
            // face list is used. The paired reference is parsed from the wall's UniqueId plus a
            // fixed suffix.
            if (dimMode == IntAutoDimWallMode.BothCores || dimMode == IntAutoDimWallMode.InteriorCoreOnly)
                DimWallFaces.Add(new WallFaceModel(doc, IntFaces[0], Reference.ParseFromStableRepresentation(doc, wm.wall.UniqueId + ":-9999:3")));
            if (dimMode == IntAutoDimWallMode.BothCores || dimMode == IntAutoDimWallMode.ExteriorCoreOnly)
                DimWallFaces.Add(new WallFaceModel(doc, ExtFaces[0], Reference.ParseFromStableRepresentation(doc, wm.wall.UniqueId + ":-9999:2")));
            return DimWallFaces;
        }

        public void ApplyWallTypeDimModes(IEnumerable<WallTypeModel> wallTypeDimModes, IEnumerable<EnumModel> availableModes, EnumModel selectedMode)
        {
            Logger.LogDebug($"{nameof(IntAutoDimWallModeResolver)}.{nameof(ApplyWallTypeDimModes)}");
            foreach (var wtm in wallTypeDimModes)
            {
                // Checked project-level entries have their mode swapped for the available entry
                // with the same Value, and stay unchanged if none matches. Unchecked entries take
                // selectedMode.
                if (wtm.IsCheckedProjectLevel)
                {
                    foreach (var mode in availableModes)
                    {
                        if (wtm.IntAutoDimWallMode.Value == mode.Value)
                        {
                            wtm.IntAutoDimWallMode = mode;
                            break;
                        }
                    }
                }
                else
                {
                    wtm.IntAutoDimWallMode = selectedMode;
                }
            }
        }
    }
}
