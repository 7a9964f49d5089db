/*
 * Supports lock previews and group checks for the solve-in-place workflow in a Revit document.
 * Dimension and constraint locks tied to a reference plane are switched, and the element ids
 * touched by those switches go into one static PreviewSessionHub state. Every PreviewService
 * instance shares that state until ClearLocked empties it. Group type names are reduced to base
 * names by dropping one trailing numeric suffix, and GetMissedGroups uses those base names to find
 * model groups that look like numbered copies of groups already found.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;

#nullable disable
namespace GarbeRen.Revit.SolveInPlace
{
    public class PreviewService
    {
        public PreviewService()
        {
        }

        /// <summary>
        /// Every instance writes to the same static hub, so ids recorded here are returned by
        /// GetLocked on any instance until ClearLocked runs. An id passed with locked true is not
        /// stored; see PreviewSessionState.Add.
        /// </summary>
        public void LockElement(ElementId id, bool locked)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(LockElement)}");
            PreviewSessionHub.State.Add(id, locked);
        }

        public IList<ElementId> GetLocked()
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(GetLocked)}");
            return PreviewSessionHub.State.ToElementIds();
        }

        public void ClearLocked()
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(ClearLocked)}");
            PreviewSessionHub.State.Clear();
        }

        /// <summary>
        /// Scans every non-type Dimension in the document and keeps those in the Dimensions or
        /// Constraints category that SolveInPlaceService.HasReferencePlane links to the plane. Each
        /// kept dimension is set to the requested lock state. Setting IsLocked changes the
        /// document, so the caller needs an open Revit transaction.
        /// </summary>
        public void SetLockOnDimensionsReferencingRP(Document doc, ElementId rpId, bool @lock)
        {
            var allDims = new FilteredElementCollector(doc).OfClass(typeof(Dimension)).WhereElementIsNotElementType().Cast<Dimension>().ToList();
            // The plane's reference as a stable string is passed along as a second way to match.
            // It stays null when rpId is not a ReferencePlane or when the conversion throws.
            string rpStableKey = null;
            {
                Element rpEl = doc.GetElement(rpId);
                if (rpEl is ReferencePlane rpRef)
                {
                    try { rpStableKey = rpRef.GetReference().ConvertToStableRepresentation(doc); }
                    catch (Exception) { rpStableKey = null; }
                }
            }
            foreach (var d in allDims)
            {
                // An element with no category gets -1, which matches neither built-in category, so
                // it is skipped.
                var catId = d.Category != null ? d.Category.Id.Value : -1;
                bool isDimension = catId == (long)BuiltInCategory.OST_Dimensions;
                bool isConstraint = catId == (long)BuiltInCategory.OST_Constraints;
                if (!isDimension && !isConstraint) continue;
                var references = SolveInPlaceService.HasReferencePlane(doc, d, rpId, rpStableKey);
                if (!Convert.ToBoolean(references)) continue;
                ToggleLock(d, @lock);
            }
        }

        /// <summary>
        /// A dimension with segments is locked one segment at a time, and its own flag is left
        /// alone; otherwise its single IsLocked flag is used. Only items whose lock differs from
        /// the requested state are changed and recorded, so a repeat call with the same state
        /// records nothing.
        /// </summary>
        private void ToggleLock(Dimension d, bool @lock)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ToggleLock)}");
            PreviewService ps = new PreviewService();
            if (d.NumberOfSegments > 0L)
            {
                // Segments are typed as dynamic, so IsLocked and Id are bound at run time rather
                // than checked by the compiler.
                foreach (dynamic segment in d.Segments)
                {
                    // Only segments whose lock differs from the requested state are changed.
                    if ((bool)segment.IsLocked != @lock)
                    {
                        segment.IsLocked = @lock;
                        ps.LockElement(segment.Id, @lock);
                    }
                }
            }
            else if (d.IsLocked != @lock)
            {
                d.IsLocked = @lock;
                ps.LockElement(d.Id, @lock);
            }
        }

        /// <summary>
        /// Returns the trimmed name minus one trailing space-and-digits token, where the rules
        /// below allow it; blank input comes back unchanged. For example, "Bath 2" gives "Bath",
        /// "Bath2" stays as it is, "Bath 2 3" gives "Bath 2", "NOT Bath" stays, and "NOT Bath 3"
        /// gives "NOT Bath".
        /// </summary>
        public string BaseTypeNameStrict(string name)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(BaseTypeNameStrict)} - Processing type name '{name}'");
            if (string.IsNullOrWhiteSpace(name)) return name;
            string n = name.Trim();
            if (StartsWithOperator(n))
                return StripForOperatorCase(n);
            else
                return StripOneTrailingSpaceDigitsIfAny(n);
        }

        private string StripForOperatorCase(string s)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(StripForOperatorCase)} - Applying operator-aware stripping rules to '{s}'");
            // s starts with NOT/AND/OR
            string[] parts = s.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length < 2) return s;

            // Requirement #4: if only two tokens, leave it alone
            if (parts.Length == 2) return s;

            // Requirement #2 (3+ tokens): strip a trailing all-digit token, otherwise leave it alone
            string last = parts[parts.Length - 1];
            // Only the last token is checked: "OR Bath 12" loses "12", while "OR Bath 12a" is kept
            // whole.
            if (IsAllDigits(last)) return StripOneTrailingSpaceDigitsIfAny(s);

            return s;
        }

        private bool IsAllDigits(string token)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(IsAllDigits)} - Checking if '{token}' is all digits");
            if (string.IsNullOrEmpty(token)) return false;
            foreach (char c in token) if (!char.IsDigit(c)) return false;
            return true;
        }

        private bool StartsWithOperator(string s)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(StartsWithOperator)} - Checking if '{s}' starts with an operator");
            // The first token is everything before the first space, compared ignoring case, so
            // "not x" counts as an operator but "NOTE x" does not.
            int idx = s.IndexOf(' ');
            string first = idx >= 0 ? s.Substring(0, idx) : s;

            return first.Equals("NOT", StringComparison.OrdinalIgnoreCase)
                  || first.Equals("AND", StringComparison.OrdinalIgnoreCase)
                  || first.Equals("OR", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Walks back from the end over digits. A strip needs at least one digit (i &lt; end) with
        /// a space just before it. For "Bath  12", i stops on the space at index 5; Substring gives
        /// "Bath " and TrimEnd gives "Bath". An all-digit string such as "12" drives i to -1 and is
        /// kept, as is any one-character string.
        /// </summary>
        private string StripOneTrailingSpaceDigitsIfAny(string s)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(StripOneTrailingSpaceDigitsIfAny)} - Stripping trailing space+digits from operator string '{s}'");
            if (string.IsNullOrEmpty(s)) return s;
            int end = s.Length - 1;
            if (end <= 0) return s;
            int i = end;
            while (i >= 0 && char.IsDigit(s[i])) i--;
            if (i < end && i >= 0 && s[i] == ' ')
                return s.Substring(0, i).TrimEnd();
            return s;
        }

        /// <summary>
        /// Builds a case-insensitive set of base type names. Null groups, missing types and blank
        /// names are skipped, so the set can be empty.
        /// </summary>
        public HashSet<string> BuildOgBaseNames(IEnumerable<Group> ogGroups)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(BuildOgBaseNames)}");
            var baseSet = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var g in ogGroups)
            {
                if (g == null) continue;
                var gt = g.GroupType;
                if (gt == null || string.IsNullOrWhiteSpace(gt.Name)) continue;
                string baseName = BaseTypeNameStrict(gt.Name);
                if (!string.IsNullOrWhiteSpace(baseName))
                    baseSet.Add(baseName);
            }
            return baseSet;
        }

        /// <summary>
        /// Collects each distinct trimmed group type name, ignoring case. OfClass narrows the
        /// caller's collector itself, because Revit collector filters apply to the collector they
        /// are called on.
        /// </summary>
        public HashSet<string> BuildOgExactNamesFromCollector(FilteredElementCollector ogCollector)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(BuildOgExactNamesFromCollector)}");
            var exact = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var e in ogCollector.OfClass(typeof(Group)))
            {
                if (!(e is Group g)) continue;
                var gt = g.GroupType;
                if (gt == null || string.IsNullOrWhiteSpace(gt.Name)) continue;
                exact.Add(gt.Name.Trim());
            }
            return exact;
        }

        /// <summary>
        /// Returns one group per distinct type name (ignoring case) that meets three conditions:
        /// the name is not an exact original name, BaseTypeNameStrict strips a suffix from it, and
        /// its base name is among the original base names. With originals {"Bath"}, a group of type
        /// "Bath 2" is returned, but "Kitchen 2" is not. The first group met for a name wins.
        /// </summary>
        public List<Group> FindSuffixAnomalyGroups(HashSet<string> ogExact, HashSet<string> ogBase, FilteredElementCollector filtCollector)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(FindSuffixAnomalyGroups)}");
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var result = new List<Group>();
            foreach (var e in filtCollector.OfClass(typeof(Group)))
            {
                if (!(e is Group g)) continue;
                var gt = g.GroupType;
                if (gt == null || string.IsNullOrWhiteSpace(gt.Name)) continue;
                string name = gt.Name.Trim();
                string baseName = BaseTypeNameStrict(name);
                bool isSuffixAnomaly = !ogExact.Contains(name) && !string.Equals(name, baseName, StringComparison.Ordinal) && ogBase.Contains(baseName);
                if (!isSuffixAnomaly) continue;
                if (seen.Contains(name)) continue;
                result.Add(g);
                seen.Add(name);
            }
            return result;
        }

        /// <summary>
        /// Find missed groups whose type names carry a numeric suffix but didn't match exactly
        /// </summary>
        public List<Group> GetMissedGroups(Document doc, List<Group> groupsToBeDeleted)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(GetMissedGroups)}");
            List<Group> missedList = new List<Group>();
            SchemaDto schema = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();
            FilteredElementCollector filtCollectorModelGroups = new FilteredElementCollector(doc);
            filtCollectorModelGroups.OfCategory(BuiltInCategory.OST_IOSModelGroups);

            FilteredElementCollector filtCollectorAttachedDetailGroups = new FilteredElementCollector(doc);
            filtCollectorAttachedDetailGroups.OfCategory(BuiltInCategory.OST_IOSAttachedDetailGroups);

            FilteredElementCollector filtCollectorDetailGroups = new FilteredElementCollector(doc);
            filtCollectorDetailGroups.OfCategory(BuiltInCategory.OST_IOSDetailGroups);

            FilteredElementCollector filtCollectorProjectInfo = new FilteredElementCollector(doc);
            filtCollectorProjectInfo.OfCategory(BuiltInCategory.OST_ProjectInformation);
            Element doorExample = filtCollectorProjectInfo.ElementAtOrDefault(0);

            IElementDao factory = ElementDaoFactory.Create(doorExample);
            IEntityDao testEntity = factory.GetEntity(schema);

            // The entity is read through the current schema first; if it is not valid, the older
            // schema is used instead.
            if (!testEntity.IsValid())
            {
                SchemaDto oldSchema = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old();
                testEntity = factory.GetEntity(oldSchema);
            }

            Element windowExample = filtCollectorProjectInfo.ElementAtOrDefault(0);
            IElementDao winFactory = ElementDaoFactory.Create(windowExample);
            IEntityDao winTestEntity = winFactory.GetEntity(schema);

            if (!winTestEntity.IsValid())
            {
                SchemaDto oldSchema = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old();
                winTestEntity = winFactory.GetEntity(oldSchema);
            }

            List<Group> groups = new List<Group>();

            // GetAllGroups receives both entities and both lists. When groupsToBeDeleted and
            // groups then hold different counts, the suffix search runs; when the counts match, an
            // empty list is returned.
            SolveTools.GetAllGroups(filtCollectorModelGroups, filtCollectorAttachedDetailGroups, filtCollectorDetailGroups, testEntity, winTestEntity, groupsToBeDeleted, groups, "");
            if (groupsToBeDeleted.Count != groups.Count)
            {
                PreviewService ps = new PreviewService();
                HashSet<string> ogExact = new HashSet<string>(groups.Where(g => g?.GroupType != null && !string.IsNullOrWhiteSpace(g.GroupType.Name)).Select(g => g.GroupType.Name.Trim()), StringComparer.OrdinalIgnoreCase);
                HashSet<string> ogBase = ps.BuildOgBaseNames(groups);
                // Exact names come from the found groups and candidates from model groups only;
                // detail group collectors are not searched here.
                missedList = ps.FindSuffixAnomalyGroups(ogExact, ogBase, filtCollectorModelGroups);
                return missedList;
            }
            else
            {
                return missedList;
            }
        }

        /// <summary>
        /// Adds leaf element ids to acc, depth first. A group adds its members, including nested
        /// groups, and any other element adds its own id. An id that resolves to no element comes
        /// back null from GetElement and is dropped by the null check, and because acc is a set,
        /// repeated ids are kept once.
        /// </summary>
        public void ExpandElement(Document doc, Element el, HashSet<ElementId> acc)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(ExpandElement)} - Expanding element {el?.Id} ({el?.GetType().Name})");
            if (el == null) return;
            if (el is Group grp)
            {
                foreach (ElementId memberId in grp.GetMemberIds())
                    ExpandElement(doc, doc.GetElement(memberId), acc);
            }
            else
            {
                if (el is FamilyInstance fi)
                {
                    ICollection<ElementId> subIds = fi.GetSubComponentIds();
                    if (subIds != null && subIds.Count > 0)
                    {
                        // Recurse into sub-components instead of adding the instance itself
                        foreach (ElementId subId in subIds)
                            ExpandElement(doc, doc.GetElement(subId), acc);
                        return;
                    }
                }
                acc.Add(el.Id);
            }
        }
    }

    /// <summary>
    /// Holds the single PreviewSessionState for the process. The private constructor stops
    /// instances from being created, so State is reached only through the static field.
    /// </summary>
    internal sealed class PreviewSessionHub
    {
        public static readonly PreviewSessionState State = new PreviewSessionState();

        private PreviewSessionHub() { }
    }

    internal class PreviewSessionState
    {
        private readonly HashSet<long> _ids;
        public PreviewSessionState() => _ids = new HashSet<long>();
        public void Add(ElementId elementId, bool locked)
        {
            Logger.LogDebug($"{nameof(PreviewSessionState)}.Add");
            // Null ids and calls with locked true are ignored, so the set holds only ids recorded
            // while unlocking. Ids are kept as long values, so recording the same element twice
            // stores it once, and ToElementIds builds new ElementId objects from them.
            if (elementId == null || locked) return;

            _ids.Add(elementId.Value);
        }

        public void Clear()
        {
            Logger.LogDebug($"{nameof(PreviewSessionState)}.Clear");
            _ids.Clear();
        }

        public IList<ElementId> ToElementIds()
        {
            Logger.LogDebug($"{nameof(PreviewSessionState)}.ToElementIds");
            return _ids.Select(i => new ElementId(i)).ToList();
        }

        public int Count => _ids.Count;
    }
}
