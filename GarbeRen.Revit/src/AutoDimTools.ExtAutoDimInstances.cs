/*
 * Finds the AutoDim(GarbeRen) generic annotation markers in a view, checks that their family
 * exposes the "Show" parameter, and offers to reload the family from the add-in's Resources folder
 * when it does not. It deletes dimensions that reference those markers and sets each marker's
 * "Show" back to the default. It turns annotation symbols into AutoDimModel rules, queuing every
 * processed symbol's id for deletion. It also resolves a nested reference UID by walking an
 * instance's geometry, storing results in the shared _nestedUidCache so later calls with the same
 * instance and index skip the geometry walk.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Logging;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Point = Autodesk.Revit.DB.Point;

namespace GarbeRen.Revit
{
    public sealed partial class AutoDimTools
    {
        public static List<FamilyInstance> GetExtAutoDimInstances(Document doc, View view)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetExtAutoDimInstances)}");
            // The view-scoped collector returns only elements visible in the given view. Matching
            // on family name is an exact, case-sensitive string comparison, and an empty list
            // comes back when the view has no markers.
            return new FilteredElementCollector(doc, view.Id)
                .OfCategory(BuiltInCategory.OST_GenericAnnotation)
                .OfClass(typeof(FamilyInstance))
                .Select(fi => (FamilyInstance)fi)
                .Where(fi => fi.Symbol.Family.Name == "AutoDim(GarbeRen)")
                .Select(fi => fi)
                .ToList();
        }

        /// <summary>
        /// Checks whether the placed AutoDim(GarbeRen) family supports the newer
        /// visibility system. Older families are missing the "Show" instance
        /// parameter.
        ///
        /// Returns true when the family is current (or when no instances exist
        /// in the view yet, in which case there is nothing to upgrade against).
        /// Returns false when the user declines, or the new family could not be
        /// loaded — callers should abort the command in that case.
        /// </summary>
        public static bool EnsureAutoDimFamilyCurrentOrPrompt(Document doc, View view)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(EnsureAutoDimFamilyCurrentOrPrompt)}");

            const string FAMILY_NAME = "AutoDim(GarbeRen)";

            // Only the first marker is inspected: instance parameters are defined by the family,
            // so any one instance shows whether the loaded family has "Show".
            var instance = new FilteredElementCollector(doc, view.Id)
                .OfCategory(BuiltInCategory.OST_GenericAnnotation)
                .OfClass(typeof(FamilyInstance))
                .Cast<FamilyInstance>()
                .FirstOrDefault(fi => fi.Symbol != null && fi.Symbol.Family.Name == FAMILY_NAME);

            // No markers in this view → nothing to upgrade.
            if (instance == null) return true;

            // Family is current if it exposes the "Show" parameter.
            // Older families don't have it.
            if (instance.LookupParameter("Show") != null) return true;

            // Any answer other than Yes, including closing the dialog, is treated as a decline.
            var result = TaskDialog.Show(
                "AutoDim Family Out Of Date",
                $"This view uses an older AutoDim(GarbeRen) family that does not " +
                "support turning exterior dimensions on and off.\r\n\r\n" +
                $"Load the latest AutoDim family now? Existing markers will be " +
                $"upgraded to the new version.",
                TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No);

            if (result != TaskDialogResult.Yes)
            {
                Logger.LogInfo($"{nameof(AutoDimTools)}.{nameof(EnsureAutoDimFamilyCurrentOrPrompt)}: user declined family upgrade; command abandoned");
                return false;
            }

            try
            {
                // The add-in root is the parent of the folder holding the assembly. For example,
                // an assembly in X\bin gives the path X\Resources\AutoDim(GarbeRen).rfa.
                string addInDir = new FileInfo(Assembly.GetExecutingAssembly().Location).Directory.Parent.FullName;
                string familyFileName = "AutoDim(GarbeRen).rfa";
                string familyPath = Path.Combine(addInDir, "Resources", familyFileName);

                if (!File.Exists(familyPath))
                {
                    TaskDialog.Show("AutoDim Family", $"Unable to locate '{familyFileName}'.");
                    return false;
                }

                // Loading a family changes the document, so it must run inside its own started and
                // committed transaction. The options object decides how the clash with the already
                // loaded family of the same name is handled.
                using (Transaction trans = new Transaction(doc, "Load latest AutoDim family"))
                {
                    trans.Start();
                    Family? loadedFamily;
                    doc.LoadFamily(familyPath, new OverwriteFamilyLoadOptions(), out loadedFamily);
                    trans.Commit();
                }

                Logger.LogInfo($"{nameof(AutoDimTools)}.{nameof(EnsureAutoDimFamilyCurrentOrPrompt)}: upgraded AutoDim family from '{familyPath}'");
                return true;
            }
            catch (Exception ex)
            {
                // Only the file name is logged because the full path variable is scoped to the try
                // block.
                Logger.LogWarning($"Failed to load the latest AutoDim family from '{"AutoDim(GarbeRen).rfa"}': {ex.Message}");
                TaskDialog.Show("AutoDim Family", "Failed to load the latest AutoDim family. See the log for details.");
                return false;
            }
        }

        /// <summary>
        /// Deletes every dimension in the view whose references point at an
        /// AutoDim(GarbeRen) family instance, then resets the "Show" parameter
        /// of the given instances to 1. Returns the number of deleted dimensions.
        /// </summary>
        public static int RemoveExtAutoDimsFromView(Document doc, View view, List<FamilyInstance> instances)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(RemoveExtAutoDimsFromView)}");
            // Every dimension in the view is scanned, whatever its type or what it measures.
            var collector = new FilteredElementCollector(doc, view.Id);
            collector.OfClass(typeof(Dimension));
            var dimIds = new List<ElementId>();
            foreach (Dimension dim in collector)
            {
                // A failure reading one dimension's references is swallowed so the remaining
                // dimensions are still checked.
                try
                {
                    var refs = dim.References;
                    // Dimensions with no references cannot point at a marker, so they are skipped.
                    if (refs == null || refs.Size == 0) continue;
                    for (int i = 0; i < refs.Size; i++)
                    {
                        // A dimension is queued as soon as any one of its references resolves to a
                        // marker instance. The break keeps the same id from being added more than
                        // once.
                        var referenced = doc.GetElement(refs[i].ElementId);
                        if (referenced is FamilyInstance fi && fi.Symbol.Family.Name == "AutoDim(GarbeRen)")
                        {
                            dimIds.Add(dim.Id);
                            break;
                        }
                    }
                }
                catch (Exception)
                {
                    // Skip dimensions whose references cannot be read and keep going.
                }
            }
            // All matches are deleted in one call, and the caller must already have an open
            // transaction. With no matches, Delete is not called and zero is returned.
            if (dimIds.Count > 0) doc.Delete(dimIds);

            // Reset all instance Show params to 1.
            foreach (var fi in instances)
            {
                // Markers from an older family have no "Show" parameter; the null-conditional call
                // skips them instead of failing.
                var showParam = fi.LookupParameter("Show");
                showParam?.Set(GarbeRenDefaults.AutoDimShown);
            }

            return dimIds.Count;
        }

        /// <summary>
        /// Every symbol in the chunk is added to DelIds whether or not it yields a model. The
        /// type-level "Opening" and "Wall" flags and the instance-level "Front", "Back", "Left" and
        /// "Right" flags decide whether a model is made. With Opening=1, Wall=0, Front=0, Back=1,
        /// Left=0 and Right=0, a model is made with showOnOpening true, showOnWall false and only
        /// Back on. With Opening=0 and Wall=0, no model is made, but the id is still queued.
        /// </summary>
        public static void AddAutoDimAnnotationSymbol(List<ElementId> DelIds, List<AutoDimModel> AutoDims, List<AnnotationSymbol> chunk)
        {
            foreach (AnnotationSymbol doorAs in chunk)
            {
                DelIds.Add(doorAs.Id);

                var openingParam = doorAs.AnnotationSymbolType.LookupParameter("Opening");
                var wallParam = doorAs.AnnotationSymbolType.LookupParameter("Wall");
                var showOnOpening = false;
                var showOnWall = false;
                if (openingParam != null && openingParam.AsInteger() > 0)
                    showOnOpening = true;
                if (wallParam != null && wallParam.AsInteger() > 0)
                    showOnWall = true;

                // Both type parameters must exist. A type that has only "Opening" gets no model
                // even when that flag is 1.
                if (openingParam != null && wallParam != null && openingParam.AsInteger() + wallParam.AsInteger() > 0)
                {
                    var frontRuleParam = doorAs.LookupParameter("Front");
                    var backRuleParam = doorAs.LookupParameter("Back");
                    var leftRuleParam = doorAs.LookupParameter("Left");
                    var rightRuleParam = doorAs.LookupParameter("Right");
                    // All four side parameters must exist and at least one must be set; otherwise
                    // the symbol is skipped.
                    if (frontRuleParam != null &&
                        backRuleParam != null &&
                        leftRuleParam != null &&
                        rightRuleParam != null &&
                        frontRuleParam.AsInteger() +
                        backRuleParam.AsInteger() +
                        leftRuleParam.AsInteger() +
                        rightRuleParam.AsInteger() > 0)
                    {
                        // The marker's insertion point from its point-based location is stored in
                        // the model together with its UniqueId, which ties the rule back to the
                        // marker.
                        var lp = (LocationPoint)((FamilyInstance)doorAs).Location;
                        var p = lp.Point;
                        AutoDims.Add(
                            new AutoDimModel(
                                showOnOpening,
                                showOnWall,
                                frontRuleParam.AsInteger() == 0 ? false : true,
                                backRuleParam.AsInteger() == 0 ? false : true,
                                leftRuleParam.AsInteger() == 0 ? false : true,
                                rightRuleParam.AsInteger() == 0 ? false : true,
                                p, doorAs.UniqueId
                                ));
                    }
                }
            }
        }

        /// <summary>
        /// Computes the stable sub-reference of a reference point nested inside an
        /// instance's geometry, caching the result per instance and reference index.
        ///
        /// Returns null when the instance is not a family instance, or when no
        /// nested reference matches and the instance has no symbol.
        /// </summary>
        private static string GetAnnotationCenterRefNestedUid(Document doc, string instanceUniqueId, string refIndex, View view)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetAnnotationCenterRefNestedUid)}");
            var cacheKey = BuildNestedUidCacheKey(instanceUniqueId, refIndex);
            string cached = null;
            // A cache hit returns at once, even if the cached value is the symbol fallback. Null
            // results are never cached, so a lookup that fails walks the geometry again on every
            // call.
            if (_nestedUidCache.TryGetValue(cacheKey, out cached)) return cached;

            var fiElem = doc.GetElement(instanceUniqueId) as FamilyInstance;
            if (fiElem == null) return null;

            // Nested geometry is preferred; the symbol UniqueId is used only when no nested
            // reference matches.
            string nestedUid = FindNestedUidInGeometry(doc, fiElem, refIndex, view);
            if (nestedUid != null) return CacheNestedUid(cacheKey, nestedUid);

            // No nested geometry found — fall back to the symbol UID.
            if (fiElem.Symbol != null)
                return CacheNestedUid(cacheKey, fiElem.Symbol.UniqueId);
            return null;
        }

        private static string BuildNestedUidCacheKey(string instanceUniqueId, string refIndex)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(BuildNestedUidCacheKey)}: instanceUniqueId={instanceUniqueId}, refIndex={refIndex}");
            // Joins the two parts with a pipe, so "abc-123" and "5" give the key "abc-123|5".
            return instanceUniqueId + "|" + refIndex;
        }

        private static string CacheNestedUid(string cacheKey, string value)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(CacheNestedUid)}: cacheKey={cacheKey}, value={value}");
            // Overwrites any existing entry. Returning the value lets callers cache and return in
            // one statement.
            _nestedUidCache[cacheKey] = value;
            return value;
        }

        private static Options BuildReferenceGeometryOptions(View view)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(BuildReferenceGeometryOptions)}");
            // ComputeReferences makes curves and points carry Reference objects that can be turned
            // into stable strings. IncludeNonVisibleObjects keeps hidden reference geometry, and
            // the view option returns the geometry as drawn in that view.
            return new Options
            {
                ComputeReferences     = true,
                IncludeNonVisibleObjects = true,
                View                  = view
            };
        }

        private static string FindNestedUidInGeometry(Document doc, FamilyInstance fiElem, string refIndex, View view)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(FindNestedUidInGeometry)}: instanceUniqueId={fiElem.UniqueId}, refIndex={refIndex}");
            GeometryElement instGeom = fiElem.get_Geometry(BuildReferenceGeometryOptions(view));
            if (instGeom == null) return null;

            // Only GeometryInstance items, the nested family symbols, are searched; other
            // top-level geometry is ignored. The first nested symbol that yields a match ends the
            // search.
            foreach (var obj in instGeom)
            {
                var gi = obj as GeometryInstance;
                if (gi == null) continue;
                // Instance geometry is used so the references belong to this placement of the
                // nested symbol.
                var symGeom = gi.GetInstanceGeometry();
                if (symGeom == null) continue;

                string nestedUid = FindNestedUidInSymbolGeometry(doc, symGeom, refIndex);
                if (nestedUid != null) return nestedUid;
            }
            return null;
        }

        private static string FindNestedUidInSymbolGeometry(Document doc, GeometryElement symGeom, string refIndex)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(FindNestedUidInSymbolGeometry)}");
            // Objects are checked in order and the first match is returned.
            foreach (var obj in symGeom)
            {
                var subRef = GetGeometryReference(obj);
                if (subRef == null) continue;

                string nestedUid = ExtractNestedUid(subRef.ConvertToStableRepresentation(doc), refIndex);
                if (nestedUid != null) return nestedUid;
            }
            return null;
        }

        private static Reference GetGeometryReference(GeometryObject obj)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetGeometryReference)}: obj={obj?.GetType().Name}");
            // Only curves and points are searched; every other kind of geometry object returns
            // null and is skipped.
            if (obj is Curve curve) return curve.Reference;
            if (obj is Point pt) return pt.Reference;
            return null;
        }

        private static string ExtractNestedUid(string stableRep, string refIndex)
        {
            Logger.LogInfo($"{nameof(AutoDimTools)}.{nameof(ExtractNestedUid)}: stableRep={stableRep}, refIndex={refIndex}");
            // The stable string must contain the INST_REF_INDEX marker and end with refIndex. The
            // UID is the text between the first marker and the final refIndex. For example, "X" +
            // INST_REF_INDEX + "B7" with refIndex "7" gives "B".
            if (!stableRep.Contains(INST_REF_INDEX))  return null;
            if (!stableRep.EndsWith(refIndex))         return null;

            int uidStart = stableRep.IndexOf(INST_REF_INDEX) + INST_REF_INDEX.Length;
            int uidEnd   = stableRep.LastIndexOf(refIndex);
            // Returns null instead of an empty string when nothing lies between the marker and the
            // trailing index, or when they overlap.
            if (uidEnd <= uidStart) return null;

            return stableRep.Substring(uidStart, uidEnd - uidStart);
        }

        public static bool GetHideOverall(Models.ViewModel vm, Orientation orientation)
        {
            // Maps each of the four sides to its own hide-overall flag; any other orientation
            // value means not hidden.
            switch (orientation)
            {
                case Orientation.Front: return vm.AutoDimSpacing.HideFrontOverall;
                case Orientation.Back: return vm.AutoDimSpacing.HideBackOverall;
                case Orientation.Left: return vm.AutoDimSpacing.HideLeftOverall;
                case Orientation.Right: return vm.AutoDimSpacing.HideRightOverall;
                default: return false;
            }
        }

        public static string GetHideOverallRule(Models.ViewModel vm, Orientation orientation)
        {
            // Same mapping as GetHideOverall but for the rule text; any other orientation returns
            // an empty string.
            switch (orientation)
            {
                case Orientation.Front: return vm.AutoDimSpacing.HideFrontOverallRule;
                case Orientation.Back: return vm.AutoDimSpacing.HideBackOverallRule;
                case Orientation.Left: return vm.AutoDimSpacing.HideLeftOverallRule;
                case Orientation.Right: return vm.AutoDimSpacing.HideRightOverallRule;
                default: return "";
            }
        }
    }
}
