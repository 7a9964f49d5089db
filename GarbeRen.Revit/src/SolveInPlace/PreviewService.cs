/*
 * Supports a solve-in-place preview. It locks or unlocks dimensions that reference a given
 * reference plane, and records the ids whose lock was turned off in a process-wide set held by
 * PreviewSessionHub; GetLocked reads that set back and ClearLocked empties it. It also reduces
 * group type names to a base by stripping one trailing space-and-digits suffix, and uses those
 * bases to find groups whose type is a suffixed copy of a detected group type. ExpandElement
 * flattens groups and family instances with sub-components into leaf element ids.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Dao.Common;
using GarbeRen.DataIsolation.Constants;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Dao.ExtensibleStorage.Factories;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Group = Autodesk.Revit.DB.Group;
using Parameter = Autodesk.Revit.DB.Parameter;

namespace GarbeRen.Revit.SolveInPlace
{
    public class PreviewService
    {
        public PreviewService()
        {
        }

        /// <summary>
        /// Forwards to the shared session state, which keeps the id only when locked is false.
        /// </summary>
        public void LockElement(ElementId id, bool locked)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(LockElement)}");

            PreviewSessionHub.State.Add(id, locked);
        }

        /// <summary>
        /// Builds a new list of fresh ElementId objects from the stored values, so later changes to
        /// the state do not alter a list already returned.
        /// </summary>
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
        /// Locks or unlocks dimensions in the Dimensions or Reference Lines category for which
        /// SolveInPlaceService.HasReferencePlane reports the given plane. Because it sets IsLocked
        /// on document elements, it has to run inside an open Revit transaction.
        /// </summary>
        public void SetLockOnDimensionsReferencingRP(Document doc,
                                                     ElementId rpId,
                                                     bool @lock)
        {
            List<Dimension> dims = new FilteredElementCollector(doc)
                .OfClass(typeof(Dimension))
                .WhereElementIsNotElementType()
                .Cast<Dimension>()
                .ToList();

            /* ---- 1. Pre-compute RP stable reference once -------------- */
            string rpRef = null;
            // If rpId does not resolve to a ReferencePlane, or conversion throws, rpRef stays null
            // and the loop still runs, passing null to HasReferencePlane for each dimension.
            if (doc.GetElement(rpId) is ReferencePlane rpElem)
            {
                try
                {
                    Reference refRP = rpElem.GetReference();
                    rpRef = refRP.ConvertToStableRepresentation(doc);
                }
                catch { rpRef = null; }  // bad ref -> skip quickly for all dims
            }

            /* ---- 2. Fast loop ----------------------------------------- */
            foreach (Dimension dim in dims)
            {
                // A dimension with no category yields -1, which matches neither built-in category,
                // so it is skipped.
                long catId = dim.Category?.Id.Value ?? (long)-1;          // cheaper than dim.Category.IsId
                bool isDim = (catId == (long)BuiltInCategory.OST_Dimensions);    // faster than big OR
                bool isRef = (catId == (long)BuiltInCategory.OST_ReferenceLines);

                if ((!isDim && !isRef))
                    continue;

                if (SolveInPlaceService.HasReferencePlane(doc, dim, rpId, rpRef) == false)
                    continue;

                ToggleLock(dim, @lock);
            }
        }


        /// <summary>
        /// On multi-segment dimensions each segment, and otherwise the dimension, is changed and
        /// recorded only when its state differs from lock1.
        /// </summary>
        private void ToggleLock(Dimension d, bool lock1)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ToggleLock)}");

            // A separate instance is enough because LockElement writes to the static
            // PreviewSessionHub.State that all instances share.
            PreviewService service = new PreviewService();

            // Multi-segment dimensions are handled per segment, and the dimension's own IsLocked
            // is left untouched.
            if (d.NumberOfSegments > 0)              // chained / aligned dims
            {
                // Segments are typed dynamic, so IsLocked and Id are resolved at run time on each
                // segment object.
                foreach (dynamic seg in d.Segments)
                {
                    if (seg.IsLocked != lock1)
                    {
                        seg.IsLocked = lock1;
                        service.LockElement(seg.Id, lock1);
                    }
                }
            }
            else                                      // plain linear or obstruction
            {
                if (d.IsLocked != lock1)
                {
                    d.IsLocked = lock1;
                    service.LockElement(d.Id, lock1);
                }
            }
        }

        /// <summary>
        /// Removes one trailing " &lt;digits&gt;" copy suffix, so "Wall Type 2" becomes "Wall Type"
        /// while "Wall Type2" stays as it is. Names whose first word is NOT, AND or OR keep a lone
        /// value, so "NOT 300" is unchanged. They lose only a numeric third or later token, so "NOT
        /// 300 4" becomes "NOT 300". Null or whitespace input is returned unchanged and untrimmed.
        /// </summary>
        public string BaseTypeNameStrict(string name)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(BaseTypeNameStrict)} - Processing type name '{name}'");
            if (string.IsNullOrWhiteSpace(name))
                return name;

            // Trimming first keeps trailing spaces from hiding a digit suffix; every non-blank
            // result is trimmed.
            string trimmedName = name.Trim();

            // Handle operator-based patterns that should NOT be stripped
            if (StartsWithOperator(trimmedName))
            {
                // For operator cases, apply special logic
                return StripForOperatorCase(trimmedName);
            }

            // Standard stripping for non-operator cases
            return StripOneTrailingSpaceDigitsIfAny(trimmedName);
        }

        /// <summary>
        /// Applies special stripping logic for operator-based dimension names
        /// </summary>
        private string StripForOperatorCase(string s)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(StripForOperatorCase)} - Applying operator-aware stripping rules to '{s}'");
            var tokens = s.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);

            // Reached only by a bare operator such as "OR", which is returned as it is.
            if (tokens.Length < 2)
                return s; // Not enough tokens for this pattern

            // Case 1: OP VALUE pattern (e.g., "NOT 300", "AND 450")
            if (tokens.Length == 2)
            {
                // Keep the value as-is: "NOT 300" should NOT become "NOT"
                return s;
            }

            // Case 2: Pattern with trailing suffix (e.g., "NOT 300 SUFFIX", "NOT 300 4")
            // This is for cases where there's an additional token after the numeric value
            if (tokens.Length >= 3)
            {
                // For three or more tokens only the last one decides: "NOT 300 A" is returned
                // whole, and "AND 450 12" becomes "AND 450".
                string lastToken = tokens[tokens.Length - 1];

                // If last token is all digits, it is treated as a suffix and stripped
                if (IsAllDigits(lastToken))
                {
                    // "NOT 300 4" becomes "NOT 300"
                    return StripOneTrailingSpaceDigitsIfAny(s);
                }
            }

            return s;
        }

        /// <summary>
        /// Check if a token is all digits
        /// </summary>
        private bool IsAllDigits(string token)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(IsAllDigits)} - Checking if '{token}' is all digits");
            if (string.IsNullOrEmpty(token))
                return false;

            foreach (char c in token)
            {
                if (!char.IsDigit(c))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Check if the dimension name starts with NOT, AND or OR operator
        /// </summary>
        private bool StartsWithOperator(string s)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(StartsWithOperator)} - Checking if '{s}' starts with an operator");
            // The first word runs up to the first space. With no space the whole string is
            // compared, so "OR" matches but "ORDER 5" does not and takes the standard path.
            int firstSpaceIndex = s.IndexOf(' ');
            string firstWord = firstSpaceIndex >= 0 ? s.Substring(0, firstSpaceIndex) : s;

            return firstWord.Equals("NOT", StringComparison.OrdinalIgnoreCase) ||
                   firstWord.Equals("AND", StringComparison.OrdinalIgnoreCase) ||
                   firstWord.Equals("OR", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Removes one final space-and-digits block together with any spaces before it. A string
        /// that is all digits, has digits not preceded by a space, or ends in a non-digit comes
        /// back unchanged.
        /// </summary>
        private string StripOneTrailingSpaceDigitsIfAny(string s)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(StripOneTrailingSpaceDigitsIfAny)} - Stripping trailing space+digits from operator string '{s}'");

            if (string.IsNullOrEmpty(s))
                return s;

            // Strings of length one return here, so a single digit is never reduced to an empty
            // string.
            int end = s.Length - 1;
            if (end <= 0)
                return s;   // null / one-char sanity guard

            // Walk right → left collecting digits
            int i = end;
            // For "Level 12" the walk stops at index 5, a space, and "Level" is returned; for "12"
            // it runs to -1 and the input is kept.
            while (i >= 0 && char.IsDigit(s[i]))
                i--;

            // Found a digit block AND it is preceded by a space
            if (i < end && i >= 0 && s[i] == ' ')
                return s.Substring(0, i).TrimEnd();

            return s;   // no valid ‘<space><digits>’ at the end
        }

        /// <summary>
        /// Collects the base names of the given groups' type names, compared without regard to case
        /// and skipping null groups, null types and blank names. Suffixed copies are matched
        /// against these.
        /// </summary>
        public HashSet<string> BuildOgBaseNames(IEnumerable<Group> ogGroups)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(BuildOgBaseNames)}");
            HashSet<string> set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (Group g in ogGroups)
            {
                if (g == null)
                    continue;
                GroupType gt = g.GroupType;
                if (gt == null || string.IsNullOrWhiteSpace(gt.Name))
                    continue;

                string b = BaseTypeNameStrict(gt.Name);
                if (!string.IsNullOrWhiteSpace(b))
                    set.Add(b);
            }
            return set;
        }

        /// <summary>
        /// Collects the trimmed type names of every Group the collector yields. OfClass narrows the
        /// collector that is passed in, so the caller's collector keeps that filter afterwards.
        /// </summary>
        public HashSet<string> BuildOgExactNamesFromCollector(FilteredElementCollector ogCollector)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(BuildOgExactNamesFromCollector)}");
            HashSet<string> exact = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (Element elem in ogCollector.OfClass(typeof(Group)))
            {
                Group g = elem as Group;
                if (g == null)
                    continue;
                GroupType gt = g.GroupType;
                if (gt == null || string.IsNullOrWhiteSpace(gt.Name))
                    continue;

                exact.Add(gt.Name.Trim());
            }
            return exact;
        }

        /// <summary>
        /// Returns one group per distinct suffixed type name whose base is in ogBase but whose
        /// exact name is not in ogExact. With both sets holding "Core", the first group of type
        /// "Core 2" is returned. "Core" itself is excluded, and "Core2" is skipped because
        /// stripping leaves it unchanged.
        /// </summary>
        public List<Group> FindSuffixAnomalyGroups(
            HashSet<string> ogExact,
            HashSet<string> ogBase,
            FilteredElementCollector filtCollector)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(FindSuffixAnomalyGroups)}");
            HashSet<string> seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            List<Group> list = new List<Group>();

            foreach (Element elem in filtCollector.OfClass(typeof(Group)))
            {
                Group g = elem as Group;
                if (g == null)
                    continue;
                GroupType gt = g.GroupType;
                if (gt == null || string.IsNullOrWhiteSpace(gt.Name))
                    continue;

                string raw = gt.Name.Trim();
                string b = BaseTypeNameStrict(raw);  // strict

                // Because raw is already trimmed, this ordinal equality holds exactly when
                // BaseTypeNameStrict removed nothing.
                if (!ogExact.Contains(raw) &&
                    !String.Equals(raw, b) &&
                    ogBase.Contains(b))
                {
                    // seen ignores case, so for "Core 2" and "core 2" only the first group met is
                    // returned.
                    if (!seen.Contains(raw))
                    {
                        list.Add(g);
                        seen.Add(raw);
                    }
                }
            }
            return list;
        }


        /// <summary>
        /// Looks for groups that a detection pass missed. After SolveTools.GetAllGroups runs with
        /// both lists, differing counts trigger a search of the model-group collector for suffixed
        /// copies of the detected type names. Equal counts return an empty list.
        /// </summary>
        public List<Group> GetMissedGroups(Document doc, List<Group> groupsToBeDeleted)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(GetMissedGroups)}");
            List<Group> suffixAnomalyGroups = new List<Group>();

            // For each entity the current schema is tried first, and the older schema is read only
            // when that entity is not valid.
            SchemaDto schemaDto = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema();

            FilteredElementCollector ogCollector = new FilteredElementCollector(doc);
            ogCollector.OfCategory(BuiltInCategory.OST_IOSModelGroups);

            FilteredElementCollector topgroupCollector = new FilteredElementCollector(doc);
            topgroupCollector.OfCategory(BuiltInCategory.OST_IOSAttachedDetailGroups);

            FilteredElementCollector filtCollector = new FilteredElementCollector(doc);
            filtCollector.OfCategory(BuiltInCategory.OST_IOSDetailGroups);

            FilteredElementCollector psElementCollector = new FilteredElementCollector(doc);
            psElementCollector.OfCategory(BuiltInCategory.OST_ProjectInformation);

            // The stored entities are read from the first Project Information element;
            // ElementAtOrDefault yields null when the collector finds none.
            Element psElement = psElementCollector.ElementAtOrDefault(0);
            IElementDao psDao = ElementDaoFactory.Create(psElement);

            IEntityDao psEntity = psDao.GetEntity(schemaDto);
            if (!psEntity.IsValid())
            {
                var schemaDtoOld = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old();
                psEntity = psDao.GetEntity(schemaDtoOld);
            }

            // This takes the first element of the same Project Information collector, so
            // modelGroupEntity comes from the same element as psEntity.
            Element modelGroupElement = psElementCollector.ElementAtOrDefault(0);
            IElementDao modelGroupDao = ElementDaoFactory.Create(modelGroupElement);

            IEntityDao modelGroupEntity = modelGroupDao.GetEntity(schemaDto);
            if (!modelGroupEntity.IsValid())
            {
                SchemaDto schemaDtoOld = SchemaProvider.GarbeRenSolveInPlaceGroupsSchema_Old();
                modelGroupEntity = modelGroupDao.GetEntity(schemaDtoOld);
            }

            List<Group> detectedGroupsToBeDeleted = new List<Group>();

            // We are trying to check what groups we missed first
            SolveTools.GetAllGroups(ogCollector, topgroupCollector, filtCollector, psEntity, modelGroupEntity, groupsToBeDeleted, detectedGroupsToBeDeleted, "");
            bool v = groupsToBeDeleted.Count != detectedGroupsToBeDeleted.Count;
            if (v)
            {
                PreviewService previewService = new PreviewService();
                // Exact set of the trimmed detected type names, ignoring case and skipping null
                // groups, null types and blank names, in the same way as BuildOgBaseNames.
                HashSet<string> ogExact = new HashSet<string>(detectedGroupsToBeDeleted.Where(g => g?.GroupType != null && !string.IsNullOrWhiteSpace(g.GroupType.Name)).Select(g => g.GroupType.Name.Trim()), StringComparer.OrdinalIgnoreCase);
                HashSet<string> ogBase = previewService.BuildOgBaseNames(detectedGroupsToBeDeleted);
                // Only the model-group collector is scanned, and FindSuffixAnomalyGroups applies
                // its OfClass filter to it.
                suffixAnomalyGroups = previewService.FindSuffixAnomalyGroups(ogExact, ogBase, ogCollector);
                return suffixAnomalyGroups;
            }
            else
            {
                return suffixAnomalyGroups;
            }
        }


        /// <summary>
        /// Adds to acc the ids of leaf elements reached from el. Groups recurse into their members,
        /// and family instances with sub-components recurse into those. Anything else, including a
        /// family instance without sub-components, is added itself. Because acc is a set, an
        /// element reached twice is stored once.
        /// </summary>
        public void ExpandElement(Document doc,
                          Element el,
                          HashSet<ElementId> acc)
        {
            Logger.LogDebug($"{nameof(PreviewService)}.{nameof(ExpandElement)} - Expanding element {el?.Id} ({el?.GetType().Name})");

            // Also ends recursion at member ids that doc.GetElement cannot resolve.
            if (el == null)
                return;

            if (el is Group g)
            {
                foreach (ElementId id in g.GetMemberIds())
                    ExpandElement(doc, doc.GetElement(id), acc);
                return;
            }

            if (el is FamilyInstance fi)
            {
                ICollection<ElementId> subs = fi.GetSubComponentIds();
                if (subs != null && subs.Count > 0)
                {
                    foreach (ElementId id in subs)
                        ExpandElement(doc, doc.GetElement(id), acc);
                    return;
                }
            }

            // anything else – price-estimator or “naked” FI leftover
            acc.Add(el.Id);
        }
    }



    /// <summary>
    /// Holds the single process-wide PreviewSessionState; the private constructor blocks instances,
    /// so State is reached only through the class.
    /// </summary>
    internal sealed class PreviewSessionHub
    {
        public static readonly PreviewSessionState State = new PreviewSessionState();

        private PreviewSessionHub() { }
    }

    internal class PreviewSessionState
    {
        private readonly HashSet<long> _ids;

        public PreviewSessionState() =>
            _ids = new HashSet<long>();

        public void Add(ElementId elementId, bool locked)
        {
            Logger.LogDebug($"{nameof(PreviewSessionState)}.{nameof(Add)}");

            // Null ids and calls with locked true are ignored, and repeated unlocks of one id
            // store it only once.
            if (elementId == null || locked) return;

            _ids.Add(elementId.Value);
        }

        public void Clear()
        {
            Logger.LogDebug($"{nameof(PreviewSessionState)}.{nameof(Clear)}");
            _ids.Clear();
        }
        public IList<ElementId> ToElementIds()
        {
            Logger.LogDebug($"{nameof(PreviewSessionState)}.{nameof(ToElementIds)}");
            // Creates new ElementId instances on each call, in the set's enumeration order, which
            // is not guaranteed.
            return _ids.Select(i => new ElementId(i)).ToList();
        }
          

        public int Count
        {
            get { return _ids.Count; }
        }
    }
}
