/*
 * Exports Revit design options into an XML settings file, with one OptGroup per option set and one
 * OptSel per option. The main entry loads the file, or first writes a default skeleton when none
 * exists. It groups the options by their option-set parameter and orders the sets by name. It then
 * merges them into the OptGroups element and leaves the other sections untouched. Existing groups
 * and selections are matched ignoring case and left in place, so a rerun only adds what is
 * missing. A caller-owned set of used option names carries across calls, so that exporting several
 * documents in turn gives repeated names a set-name suffix.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Writes Revit Design Options (Design Option Sets) as OptGroups and OptSels into garberen.xml.
    /// 
    /// Mapping:
    ///   Design Option Set  ->  OptGroup  (Name = set name, Code = "")
    ///   Design Option      ->  OptSel    (Code = sanitized name, Name = option name)
    /// 
    /// Edits are done via the XElement API so the existing garberen.xml structure
    /// (SolveRoutines, OptSets, UserSelections, Settings) is preserved.
    /// </summary>
    public class RdoXmlWriterService
    {
        // ===========================================================================
        // PUBLIC SURFACE
        // ===========================================================================

        /// <summary>
        /// Overload: writes GARBEREN XML from a source model (document tab) into a target garberen.xml.
        /// The caller supplies the explicit output path.
        /// Selected Design Options from the source model are mapped to OptGroups/OptSels
        /// in the target garberen.xml.
        /// </summary>
        /// <param name="srcDoc">Document (tab) whose Design Options are being exported.</param>
        /// <param name="masterDoc">The master document.</param>
        /// <param name="selectedOpts">Design Options to write; null = all in srcDoc.</param>
        /// <param name="seenOptNames">HashSet for cross-doc deduplication.</param>
        /// <param name="errorMsg">Error out-parameter.</param>
        /// <param name="lspecfile">Path of the garberen.xml to write.</param>
        public static bool WriteToGarbeRenXml(
            Document srcDoc,
            Document masterDoc,
            IEnumerable<DesignOption> selectedOpts,
            HashSet<string> seenOptNames,
            ref string errorMsg,
            string lspecfile)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(WriteToGarbeRenXml)}");
            // Cleared first so that a successful return leaves errorMsg empty; each failure path
            // below sets its own message.
            errorMsg = string.Empty;

            try
            {
                // An empty path fails before anything is read or created; the message treats this
                // case as an unsaved master document.
                if (string.IsNullOrEmpty(lspecfile))
                {
                    errorMsg = "Could not determine garberen.xml path — master document may not be saved yet.";
                    Logger.LogWarning($"{nameof(RdoXmlWriterService)}: {errorMsg}");
                    return false;
                }

                // A null selection means every DesignOption in srcDoc. A supplied but empty
                // sequence does not fall back to all options and fails just below.
                var options = (selectedOpts != null ? selectedOpts.ToList()
                    : new FilteredElementCollector(srcDoc).OfClass(typeof(DesignOption)).Cast<DesignOption>().ToList());
                if (options.Count == 0)
                {
                    errorMsg = "No Design Options to write.";
                    return false;
                }

                // Options without a valid set id are dropped here, so a non-empty selection can
                // still yield no sets; the loop then adds nothing, yet the file is saved and true
                // is returned.
                var optionSets = GroupBySetId(options);
                // Sets are ordered by display name so that newly created OptGroups receive
                // ascending Sort values in name order; the name is resolved again inside the loop.
                var sortedSets = optionSets.OrderBy(kvp => GetSetName(srcDoc, kvp.Key)).ToList();

                var xdoc = LoadOrCreateXDoc(lspecfile);
                if (xdoc == null)
                {
                    errorMsg = $"Could not load or create garberen.xml at: {lspecfile}";
                    return false;
                }

                // A loaded file may lack OptGroups, even though a freshly created skeleton has it,
                // so the element is added on demand.
                var xOptGroups = xdoc.Root.Element("OptGroups");
                if (xOptGroups == null)
                {
                    xOptGroups = new XElement("OptGroups");
                    xdoc.Root.Add(xOptGroups);
                }

                // New groups continue numbering after the highest existing Sort; the counter
                // advances only when a group is actually created, so matched groups keep their
                // numbers.
                int nextSortIndex = ComputeNextSortIndex(xOptGroups);

                foreach (var kvp in sortedSets)
                {
                    string setName = GetSetName(srcDoc, kvp.Key);
                    // GetSetName falls back to the numeric id, so this only skips sets whose
                    // element reports an empty name.
                    if (string.IsNullOrEmpty(setName)) continue;

                    var setOptions = kvp.Value;
                    // RequireSel is applied only when the group is newly created; an existing
                    // group keeps its value even if a primary option is added to it later.
                    bool requireSel = setOptions.Any(o => IsPrimary(o.Name));

                    // Groups are matched by Name ignoring case, so a set whose name changed
                    // produces a new group rather than updating the old one.
                    var xOptGroup = FindOptGroup(xOptGroups, setName);
                    if (xOptGroup == null)
                    {
                        xOptGroup = CreateOptGroupElement(setName, nextSortIndex.ToString(), requireSel);
                        xOptGroups.Add(xOptGroup);
                        nextSortIndex++;
                    }

                    var xOptSels = xOptGroup.Element("OptSels");
                    if (xOptSels == null)
                    {
                        xOptSels = new XElement("OptSels");
                        xOptGroup.Add(xOptSels);
                    }

                    // Options go in case-insensitive name order, which decides which of two
                    // colliding names takes the unsuffixed code when seenOptNames is shared.
                    foreach (var opt in setOptions.OrderBy(o => o.Name, StringComparer.OrdinalIgnoreCase))
                    {
                        string rawName = opt.Name;
                        string cleanName = RdoNamingService.SanitizeOptionName(rawName);
                        bool isDefault = IsPrimary(rawName);

                        // Cross-document deduplication: suffix duplicates with the set name.
                        string codeName;
                        // Add returns false when the name was already taken, earlier in this call
                        // or in an earlier document sharing the same set. If cleanName X is taken
                        // and the set sanitizes to Y, codeName becomes X_Y. The name is reserved
                        // even if the option is skipped below.
                        if (seenOptNames.Add(cleanName))
                            codeName = cleanName;
                        else
                            codeName = cleanName + "_" + RdoNamingService.SanitizeOptionName(setName);

                        string sanitized = RdoNamingService.GenerateCode(codeName);

                        // An OptSel with the same code, ignoring case, means this option was
                        // exported before, so it is left unchanged rather than updated.
                        if (OptSelExists(xOptSels, sanitized))
                            continue;

                        // Deduplicate by option name: if an OptSel for this option name
                        // already exists in this OptGroup, skip it.
                        if (OptSelExistsByName(xOptSels, cleanName)
                            || OptSelExistsByName(xOptSels, cleanName + "_" + RdoNamingService.SanitizeOptionName(setName)))
                            continue;

                        // Ensure no duplicate code exists within this OptGroup.
                        sanitized = EnsureUniqueCode(xOptSels, sanitized);

                        // Name stores codeName upper-cased, which is what OptSelExistsByName
                        // compares against. The checks above look for both the plain and the
                        // set-suffixed form, so an option exported under either form in an earlier
                        // run is not added twice.
                        var xOptSel = CreateOptSelElement(sanitized, codeName.ToUpperInvariant(), isDefault);
                        xOptSels.Add(xOptSel);
                    }
                }

                // The whole document is written once, after all sets are merged. An exception
                // before this point leaves the file as it was, apart from any skeleton
                // LoadOrCreateXDoc already saved.
                GarbeRenXml.SaveXdoc(xdoc, lspecfile, true);
                Logger.LogInfo($"{nameof(RdoXmlWriterService)}: Wrote {sortedSets.Count} set(s) " +
                    $"from '{srcDoc.Title}' to {lspecfile}");
                return true;
            }
            catch (Exception ex)
            {
                // Any exception, whether from Revit API calls, XML handling or the save, is
                // reported through errorMsg and a false return instead of propagating.
                errorMsg = $"Unexpected error writing garberen.xml: {ex.Message}";
                Logger.HandleAndLogCriticalException($"{nameof(RdoXmlWriterService)}.{nameof(WriteToGarbeRenXml)}", ex);
                return false;
            }
        }

        /// <summary>
        /// Overload: single-doc mode. Delegates to the 6-param overload.
        /// </summary>
        public static bool WriteToGarbeRenXml(Document doc, ref string errorMsg, string lspecfile)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(WriteToGarbeRenXml)}");
            // A fresh case-insensitive set limits name deduplication to this one document.
            var seenOptNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            // The same document serves as both source and master, and the null selection exports
            // every design option in it.
            return WriteToGarbeRenXml(doc, doc, null, seenOptNames, ref errorMsg, lspecfile);
        }

        // ===========================================================================
        // INTERNAL
        // ===========================================================================

        private static Dictionary<ElementId, List<DesignOption>> GroupBySetId(List<DesignOption> options)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(GroupBySetId)}");
            // Keys are the element ids read from each option's OPTION_SET_ID parameter, so options
            // that share a set end up in one list.
            var dict = new Dictionary<ElementId, List<DesignOption>>();
            foreach (var opt in options)
            {
                var param = opt.get_Parameter(BuiltInParameter.OPTION_SET_ID);
                // Options lacking the parameter, or carrying a null or invalid id, belong to no
                // set and are silently dropped.
                if (param == null) continue;
                var setId = param.AsElementId();
                if (setId == null || setId == ElementId.InvalidElementId) continue;
                if (!dict.ContainsKey(setId)) dict[setId] = new List<DesignOption>();
                dict[setId].Add(opt);
            }
            return dict;
        }

        private static string GetSetName(Document doc, ElementId setId)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(GetSetName)}");
            // A missing element or a thrown exception falls back to the id's numeric value as
            // text, e.g. an id of 12345 yields the name "12345".
            try { var s = doc.GetElement(setId); if (s != null) return s.Name; }
            catch (Exception ex) {
                Logger.LogInfo($"{nameof(RdoXmlWriterService)}: GetSetName failed for setId={setId.Value} — {ex.Message}");
            }
            return setId.Value.ToString();
        }

        private static bool IsPrimary(string optionName)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(IsPrimary)}");
            if (string.IsNullOrEmpty(optionName)) return false;
            // A name counts as primary when it contains "[primary]" or "(primary)" anywhere,
            // ignoring case. For example, "Option A (Primary)" matches, but "Primary A" does not.
            return optionName.IndexOf("[primary]", StringComparison.OrdinalIgnoreCase) >= 0
                || optionName.IndexOf("(primary)", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private static string EnsureUniqueCode(XElement xOptSels, string code)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(EnsureUniqueCode)}");
            // Returns code unchanged when no OptSel in this group uses it. Otherwise it tries
            // code_2, code_3 and so on, ignoring case; with ABC and ABC_2 present, the result is
            // ABC_3.
            if (!OptSelExists(xOptSels, code)) return code;
            int n = 2;
            string candidate;
            do { candidate = code + "_" + n; n++; } while (OptSelExists(xOptSels, candidate));
            return candidate;
        }

        // ── XDocument load / create ─────────────────────────────────────

        private static XDocument LoadOrCreateXDoc(string path)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(LoadOrCreateXDoc)}");
            try
            {
                // An existing file is loaded as-is; a parse error lands in the catch and yields
                // null.
                if (File.Exists(path))
                    return XDocument.Load(path);

                // The folder is created when missing so the new skeleton can be saved; a path with
                // no directory part skips this step.
                var dir = Path.GetDirectoryName(path);
                if (!string.IsNullOrEmpty(dir) && !Directory.Exists(dir))
                    Directory.CreateDirectory(dir);

                // Minimal root carrying default flag and distance attributes plus empty
                // SolveRoutines, OptGroups, OptSets and UserSelections sections.
                var xdoc = new XDocument(
                    new XDeclaration("1.0", "utf-8", null),
                    new XElement("GarbeRen",
                        new XAttribute("IsProjectFileSelected", "False"),
                        new XAttribute("IsSheetsFileSelected", "False"),
                        new XAttribute("IsXMLFileSelected", "False"),
                        new XAttribute("IsSelectAllSelected", "False"),
                        new XAttribute("IsBackupSolvedFilesSelected", "False"),
                        new XAttribute("IsSolvedXMLFileSelected", "False"),
                        new XAttribute("IsSolveHistoryXMLFileSelected", "False"),
                        new XAttribute("IsBackupRevitFilesSelected", "False"),
                        new XAttribute("IsPostBackupRevitFilesSelected", "False"),
                        new XAttribute("IsRotatedPlan", "False"),
                        new XAttribute("CenterLabelMaxObjectExtents", "20"),
                        new XAttribute("GroupLabelsMaxObjectDistance", "10"),
                        new XElement("SolveRoutines"),
                        new XElement("OptGroups"),
                        new XElement("OptSets"),
                        new XElement("UserSelections")));
                // Saved immediately, so the file exists on disk even if the later merge fails.
                xdoc.Save(path);
                return xdoc;
            }
            catch (Exception ex)
            {
                // Load, directory or save failures all return null, which the caller turns into an
                // error message.
                Logger.LogWarning($"{nameof(RdoXmlWriterService)}.{nameof(LoadOrCreateXDoc)}: {ex.Message}");
                return null;
            }
        }

        // ── XML helpers ─────────────────────────────────────────────────

        private static XElement FindOptGroup(XElement xOptGroups, string name)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(FindOptGroup)}");
            // Returns the first OptGroup whose Name equals name ignoring case; groups without a
            // Name attribute never match.
            return xOptGroups.Elements("OptGroup").FirstOrDefault(xg =>
            {
                var attr = xg.Attribute("Name");
                return attr != null && string.Equals(attr.Value, name, StringComparison.OrdinalIgnoreCase);
            });
        }

        /// <summary>Check if an OptSel with the given code exists in the given OptSels.</summary>
        private static bool OptSelExists(XElement xOptSels, string code)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(OptSelExists)}");
            // Codes compare ordinally ignoring case, so ABC and abc count as the same code.
            return xOptSels.Elements("OptSel").Any(xs =>
            {
                var attr = xs.Attribute("Code");
                return attr != null && string.Equals(attr.Value, code, StringComparison.OrdinalIgnoreCase);
            });
        }

        /// <summary>
        /// Check whether an OptSel with the given sanitized option name already exists
        /// in the provided OptSels collection.
        /// </summary>
        private static bool OptSelExistsByName(XElement xOptSels, string sanitizedOptName)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(OptSelExistsByName)}");
            // Both sides are upper-cased with the invariant culture and then compared exactly,
            // matching the upper-cased Name the writer stores.
            string upperName = sanitizedOptName.ToUpperInvariant();
            return xOptSels.Elements("OptSel").Any(xs =>
            {
                var attr = xs.Attribute("Name");
                if (attr == null) return false;
                string optSelName = attr.Value.ToUpperInvariant();
                return optSelName == upperName;
            });
        }

        private static int ComputeNextSortIndex(XElement xOptGroups)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(ComputeNextSortIndex)}");
            // Starts at -1 so that an empty or Sort-less OptGroups yields 0. Missing or
            // non-integer Sort values are ignored; for example, Sort values 0, 3 and x give 4.
            int maxSort = -1;
            foreach (var xg in xOptGroups.Elements("OptGroup"))
            {
                var attr = xg.Attribute("Sort");
                if (attr == null) continue;
                if (int.TryParse(attr.Value, out int val) && val > maxSort)
                    maxSort = val;
            }
            return maxSort + 1;
        }

        // ── Element builders ────────────────────────────────────────────

        /// <summary>
        /// OptGroup element:
        ///   &lt;OptGroup Sort Name Code Rule MultiSel RequireSel Prefix Elevations FloorsFoundations&gt;
        ///     &lt;OptSels /&gt;
        /// </summary>
        private static XElement CreateOptGroupElement(string name, string sort, bool requireSel)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(CreateOptGroupElement)}");
            // Code, Rule and Prefix are left empty and the flags default to False, with only
            // RequireSel varying. An empty OptSels child is included so selections can be added
            // directly.
            return new XElement("OptGroup",
                new XAttribute("Sort", sort),
                new XAttribute("Name", name),
                new XAttribute("Code", ""),
                new XAttribute("Rule", ""),
                new XAttribute("MultiSel", "False"),
                new XAttribute("RequireSel", requireSel ? "True" : "False"),
                new XAttribute("Prefix", ""),
                new XAttribute("Elevations", "False"),
                new XAttribute("FloorsFoundations", "False"),
                new XElement("OptSels"));
        }

        /// <summary>
        /// OptSel element:
        ///   Code  = sanitized code
        ///   Name  = display name
        ///   Rule  = empty
        ///   Abbr  = Code
        ///   IncludeAllOptSets = "False"
        ///   IsDefault = "true" or "false"
        ///   Number = empty
        /// </summary>
        private static XElement CreateOptSelElement(string code, string displayName, bool isDefault)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(CreateOptSelElement)}");
            // Abbr repeats the code. IsDefault is written as lower-case true or false, unlike the
            // capitalised flags used elsewhere in the file.
            return new XElement("OptSel",
                new XAttribute("Code", code),
                new XAttribute("Name", displayName),
                new XAttribute("Rule", ""),
                new XAttribute("Abbr", code),
                new XAttribute("IncludeAllOptSets", "False"),
                new XAttribute("IsDefault", isDefault ? "true" : "false"),
                new XAttribute("Number", ""));
        }
    }
}
