/*
 * Handles AutoDim marker annotations in a Revit view. It finds the marker instances and checks
 * whether the loaded family exposes a "Show" parameter, offering to reload the family file if it
 * does not. It also deletes dimensions that reference markers and turns marker symbols into
 * AutoDimModel records. A second group resolves a nested unique id for a reference index: it walks
 * an instance's view-specific geometry, reads each curve or point reference's stable
 * representation, and keeps the text between INST_REF_INDEX and the trailing refIndex. Results are
 * cached in _nestedUidCache under an instance-id-and-index key, and two switch helpers map an
 * Orientation to the per-side hide-overall settings.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Services;
using Microsoft.VisualBasic.CompilerServices;
using System.IO;
using System.Reflection;

namespace GarbeRen.Revit;

public static partial class AutoDimTools
{
    public static List<FamilyInstance> GetExtAutoDimInstances(Document doc, Autodesk.Revit.DB.View view)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetExtAutoDimInstances)}");

        // The collector is limited to elements visible in the given view, and OfClass has already
        // narrowed it to FamilyInstance before the cast; markers are then matched by exact family
        // name.
        return new FilteredElementCollector(doc, view.Id).
            OfCategory(BuiltInCategory.OST_GenericAnnotation).
            OfClass(typeof(FamilyInstance)).
            Select(fi => (FamilyInstance)fi).
            Where(fi => fi.Symbol.Family.Name == "AutoDim(GarbeRen)").
            Select(fi => fi).
            ToList();
    }

    // Returns false if the user declined the upgrade or the family could not be loaded
    // (the caller should abort the command).
    public static bool EnsureAutoDimFamilyCurrentOrPrompt(Document doc, Autodesk.Revit.DB.View view)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(EnsureAutoDimFamilyCurrentOrPrompt)}");

        // Only the first marker found is inspected, because every instance of the family shares
        // the same loaded definition.
        var existingMarker = new FilteredElementCollector(doc, view.Id).
            OfCategory(BuiltInCategory.OST_GenericAnnotation).
            OfClass(typeof(FamilyInstance)).
            Cast<FamilyInstance>().
            FirstOrDefault(fi => fi.Symbol != null && fi.Symbol.Family.Name == "AutoDim(GarbeRen)");

        if (existingMarker == null)
        {
            // No markers in this view yet - nothing to upgrade.
            return true;
        }

        // The presence of the "Show" parameter is the only test for a current family; no version
        // value is read.
        if (existingMarker.LookupParameter("Show") != null)
        {
            return true;
        }

        TaskDialogResult result = TaskDialog.Show("AutoDim Family Out Of Date",
            "This view uses an older AutoDim(GarbeRen) family that does not support turning exterior dimensions on and off.\r\n\r\n" +
            "Load the latest AutoDim family now? Existing markers will be upgraded to the new version.",
            TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No);

        // Anything but Yes, including closing the dialog, counts as declining.
        if (result != TaskDialogResult.Yes)
        {
            Logger.LogInfo($"{nameof(AutoDimTools)}.{nameof(EnsureAutoDimFamilyCurrentOrPrompt)}: user declined family upgrade; command abandoned");
            return false;
        }

        try
        {
            // Resolves to a Resources folder beside the parent of the assembly's directory, e.g.
            // an assembly in X\bin gives X\Resources\AutoDim(GarbeRen).rfa.
            string resourceFolder = Path.Combine(new FileInfo(Assembly.GetExecutingAssembly().Location).Directory.Parent.FullName, "Resources");
            string loadPath = Path.Combine(resourceFolder, "AutoDim(GarbeRen).rfa");

            if (!File.Exists(loadPath))
            {
                TaskDialog.Show("AutoDim Family", $"Unable to locate '{"AutoDim(GarbeRen).rfa"}'.");
                return false;
            }

            // LoadFamily changes the document, so it must run inside a started transaction; the
            // load options object decides how an existing family of the same name is handled.
            using (Transaction loadTransaction = new Transaction(doc, "Load latest AutoDim family"))
            {
                loadTransaction.Start();

                Family loadedFamily = null;
                doc.LoadFamily(loadPath, new OverwriteFamilyLoadOptions(), out loadedFamily);

                loadTransaction.Commit();
            }

            Logger.LogInfo($"{nameof(AutoDimTools)}.{nameof(EnsureAutoDimFamilyCurrentOrPrompt)}: upgraded AutoDim family from '{loadPath}'");
            return true;
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"Failed to load the latest AutoDim family from '{"AutoDim(GarbeRen).rfa"}': {ex.Message}");
            TaskDialog.Show("AutoDim Family", "Failed to load the latest AutoDim family. See the log for details.");
            return false;
        }
    }

    /// <summary>
    /// Deletes and sets parameters, so the caller must already have a transaction open; returns how
    /// many dimensions were deleted, and the instances list is used only for resetting "Show".
    /// </summary>
    public static int RemoveExtAutoDimsFromView(Document doc, Autodesk.Revit.DB.View view, List<FamilyInstance> instances)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(RemoveExtAutoDimsFromView)}");

        // Remove the dimensions in this view that reference an AutoDim marker.
        var filteredElementCollector1 = new FilteredElementCollector(doc, view.Id);
        filteredElementCollector1.OfClass(typeof(Dimension));

        List<ElementId> existingExteriorDimensions = new List<ElementId>();
        // A dimension is marked for deletion when any one of its references points at an AutoDim
        // marker.
        foreach (Element item in filteredElementCollector1)
        {
            Dimension dimension = (Dimension)item;
            // Whatever throws while reading one dimension only skips that dimension; the scan goes
            // on.
            try
            {
                ReferenceArray references = dimension.References;

                if (references == null || references.Size == 0)
                {
                    continue;
                }

                // The Size check above guarantees at least one reference, so Size - 1 cannot go
                // negative here.
                for (int i = 0, loopTo = checked(references.Size - 1); i <= loopTo; i++)
                {
                    Element element = doc.GetElement(references[i].ElementId);

                    if (element is FamilyInstance symbol)
                    {
                        // With textCompare false this is a binary comparison, so the family name
                        // must match exactly, case included.
                        if (Operators.CompareString(symbol.Symbol.Family.Name, "AutoDim(GarbeRen)", false) == 0)
                        {
                            existingExteriorDimensions.Add(dimension.Id);
                            // Stopping at the first match keeps each dimension id in the list
                            // once.
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
            }
        }

        // Delete is called only when at least one dimension matched.
        if (existingExteriorDimensions.Count > 0)
        {
            doc.Delete(existingExteriorDimensions);
        }

        // Reset the "Show" parameter on any AutoDim instances that expose it to "show".
        foreach (FamilyInstance fi in instances)
        {
            Parameter param = fi.LookupParameter("Show");

            if (param != null)
            {
                // A value of 1 turns the marker's exterior dimensions on again.
                param.Set(1);
            }
        }

        return existingExteriorDimensions.Count;
    }

    /// <summary>
    /// Every symbol in the chunk is added to DelIds, but a model is added only when the type has
    /// both Opening and Wall with at least one set, and the instance has all four side parameters
    /// with at least one set. E.g. Opening=0, Wall=1, Front=1 and the others 0 gives a model with
    /// walls and front true; Opening=0, Wall=0 adds only the id.
    /// </summary>
    public static void AddAutoDimAnnotationSymbol(List<ElementId> DelIds, List<AutoDimModel> AutoDims, List<AnnotationSymbol> chunk)
    {
        foreach (var autoDim in chunk)
        {
            DelIds.Add(autoDim.Id);

            Parameter tempParam1 = autoDim.AnnotationSymbolType.LookupParameter("Opening");
            Parameter tempParam2 = autoDim.AnnotationSymbolType.LookupParameter("Wall");

            int Openings = 0;
            int Walls = 0;

            // Any positive integer value counts as on.
            if (tempParam1 != null)
                if (tempParam1.AsInteger() > 0)
                    Openings = 1;

            if (tempParam2 != null)
                if (tempParam2.AsInteger() > 0)
                    Walls = 1;

            if (tempParam1 != null && tempParam2 != null)
            {
                if ((tempParam1.AsInteger() + tempParam2.AsInteger()) > 0)
                {
                    // From here tempParam1 and tempParam2 hold the instance's Front and Back
                    // parameters; the type flags were already captured in Openings and Walls.
                    tempParam1 = autoDim.LookupParameter("Front");
                    tempParam2 = autoDim.LookupParameter("Back");
                    Parameter param3 = autoDim.LookupParameter("Left");
                    Parameter param4 = autoDim.LookupParameter("Right");

                    if (tempParam1 != null && tempParam2 != null && param3 != null && param4 != null)
                    {
                        if ((tempParam1.AsInteger() + tempParam2.AsInteger() + param3.AsInteger() + param4.AsInteger()) > 0)
                        {
                            // The cast requires a point-based location; any other location type
                            // throws.
                            LocationPoint location = (LocationPoint)autoDim.Location;

                            XYZ point = location.Point;
                            AutoDims.Add(new AutoDimModel(Openings == 1, Walls == 1, tempParam1.AsInteger() != 0, tempParam2.AsInteger() != 0, param3.AsInteger() != 0, param4.AsInteger() != 0, point, autoDim.UniqueId));
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Checks the cache first, then searches the geometry, and falls back to the symbol's UniqueId;
    /// both found values are cached, but a null result is not, so a missing element is searched
    /// again on the next call.
    /// </summary>
    private static string GetAnnotationCenterRefNestedUid(Document doc, string instanceUniqueId, string refIndex, Autodesk.Revit.DB.View view)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetAnnotationCenterRefNestedUid)}");

        string cacheKey = BuildNestedUidCacheKey(instanceUniqueId, refIndex);
        string cachedUid = null;
        bool hasCachedValue = _nestedUidCache.TryGetValue(cacheKey, out cachedUid);

        if (hasCachedValue)
        {
            return cachedUid;
        }

        // The string overload of GetElement looks the element up by UniqueId.
        FamilyInstance fiElem = doc.GetElement(instanceUniqueId) as FamilyInstance;

        if (fiElem == null)
        {
            return null;
        }

        string refIndexUid = FindNestedUidInGeometry(doc, fiElem, refIndex, view);

        if (refIndexUid != null)
        {
            return CacheNestedUid(cacheKey, refIndexUid);
        }

        if (fiElem.Symbol != null)
        {
            return CacheNestedUid(cacheKey, fiElem.Symbol.UniqueId);
        }

        return null;
    }

    private static string BuildNestedUidCacheKey(string instanceUniqueId, string refIndex)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(BuildNestedUidCacheKey)}: instanceUniqueId={instanceUniqueId}, refIndex={refIndex}");

        // E.g. instance "abc" with refIndex "2" gives the key "abc|2".
        return instanceUniqueId + "|" + refIndex;
    }

    private static string CacheNestedUid(string cacheKey, string value)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(CacheNestedUid)}: cacheKey={cacheKey}, value={value}");

        // Overwrites any earlier value for the same key.
        _nestedUidCache[cacheKey] = value;
        return value;
    }

    private static Options BuildReferenceGeometryOptions(Autodesk.Revit.DB.View view)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(BuildReferenceGeometryOptions)}");

        // ComputeReferences makes curves and points carry references, IncludeNonVisibleObjects
        // brings in invisible reference geometry, and View makes the geometry view-specific.
        return new Options
        {
            ComputeReferences = true,
            IncludeNonVisibleObjects = true,
            View = view
        };
    }

    private static string FindNestedUidInGeometry(Document doc, FamilyInstance fiElem, string refIndex, Autodesk.Revit.DB.View view)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(FindNestedUidInGeometry)}: instanceUniqueId={fiElem.UniqueId}, refIndex={refIndex}");

        var fiGeometryElement = fiElem.get_Geometry(BuildReferenceGeometryOptions(view));

        if (fiGeometryElement == null)
        {
            return null;
        }

        // Only GeometryInstance objects are searched, and the first nested match wins.
        foreach (var fiGeoObj in fiGeometryElement)
        {
            var geomInst = fiGeoObj as GeometryInstance;
            var symGeom = geomInst?.GetInstanceGeometry();

            if (symGeom == null)
            {
                continue;
            }

            string nestedStable = FindNestedUidInSymbolGeometry(doc, symGeom, refIndex);

            if (nestedStable != null)
            {
                return nestedStable;
            }
        }

        return null;
    }

    private static string FindNestedUidInSymbolGeometry(Document doc, GeometryElement symGeom, string refIndex)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(FindNestedUidInSymbolGeometry)}");

        foreach (var symObj in symGeom)
        {
            var r = GetGeometryReference(symObj);

            if (r == null)
            {
                continue;
            }

            // The stable representation is the text that ExtractNestedUid parses.
            string symRef = r.ConvertToStableRepresentation(doc);
            string nestedStable = ExtractNestedUid(symRef, refIndex);

            if (nestedStable != null)
            {
                return nestedStable;
            }
        }

        return null;
    }

    private static Reference GetGeometryReference(GeometryObject obj)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetGeometryReference)}: obj={obj?.GetType().Name}");

        // Only curves and points yield references here; any other geometry is skipped by the
        // caller.
        if (obj is Curve curve)
        {
            return curve.Reference;
        }

        if (obj is Point pt)
        {
            return pt.Reference;
        }

        return null;
    }

    /// <summary>
    /// Returns the text between the end of the first INST_REF_INDEX and the last occurrence of
    /// refIndex, which must also end the string. E.g. "A" + INST_REF_INDEX + "N" + refIndex gives
    /// "N".
    /// </summary>
    private static string ExtractNestedUid(string stableRep, string refIndex)
    {
        Logger.LogInfo($"{nameof(AutoDimTools)}.{nameof(ExtractNestedUid)}: stableRep={stableRep}, refIndex={refIndex}");

        if (!stableRep.Contains(INST_REF_INDEX))
        {
            return null;
        }

        if (!stableRep.EndsWith(refIndex))
        {
            return null;
        }

        int nestedStart = checked(stableRep.IndexOf(INST_REF_INDEX) + INST_REF_INDEX.Length);
        // Despite its name, this holds the start position of the last refIndex, not a length.
        int refIndexLength = stableRep.LastIndexOf(refIndex);

        // Rejects an empty or inverted span, e.g. when refIndex starts right where the marker
        // ends.
        if (refIndexLength <= nestedStart)
        {
            return null;
        }

        return stableRep.Substring(nestedStart, refIndexLength - nestedStart);
    }

    public static bool GetHideOverall(ViewModel vm, Orientation orientation)
    {
        switch (orientation)
        {
            case Orientation.Front:
                return vm.AutoDimSpacing.HideFrontOverall;
            case Orientation.Back:
                return vm.AutoDimSpacing.HideBackOverall;
            case Orientation.Left:
                return vm.AutoDimSpacing.HideLeftOverall;
            case Orientation.Right:
                return vm.AutoDimSpacing.HideRightOverall;
            default:
                // Unrecognised orientations count as not hidden.
                return false;
        }
    }

    public static string GetHideOverallRule(ViewModel vm, Orientation orientation)
    {
        switch (orientation)
        {
            case Orientation.Front:
                return vm.AutoDimSpacing.HideFrontOverallRule;
            case Orientation.Back:
                return vm.AutoDimSpacing.HideBackOverallRule;
            case Orientation.Left:
                return vm.AutoDimSpacing.HideLeftOverallRule;
            case Orientation.Right:
                return vm.AutoDimSpacing.HideRightOverallRule;
            default:
                // Unrecognised orientations get an empty rule.
                return "";
        }
    }
}
