/*
 * Adds a Revit document's Design Options to a garberen.xml file as OptGroup and OptSel elements,
 * and saves the file with a backup. The main WriteToGarbeRenXml gathers the options and groups
 * them by parent Option Set. It then loads or scaffolds the XML and finds or creates one OptGroup
 * per set name, then appends one OptSel per option that has no matching Code or Name. The caller's
 * seenOptNames set is updated as options are processed, so an option name already used, in this
 * call or an earlier one sharing the set, gets the set name appended. Helper lookups all match
 * attributes case-insensitively.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common;

namespace GarbeRen.Revit {
    /// <summary>
    /// Writes a Revit project's Design Option structure into the shared
    /// garberen.xml Option Tree XML.
    ///
    /// This service operates at the project level — it reads the Design Options
    /// from the source document and adds the matching OptGroups and OptSels to garberen.xml.
    /// </summary>
    public class RdoXmlWriterService {

        /// <summary>
        /// Write project Design Options to garberen.xml at the project-level path.
        /// </summary>
        public static bool WriteToGarbeRenXml(Document srcDoc, Document masterDoc, IEnumerable<DesignOption> selectedOpts, HashSet<string> seenOptNames, ref string errorMsg, string lspecfile)
        {

            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(WriteToGarbeRenXml)}");
            errorMsg = string.Empty;

            try {
                // An empty path returns before anything is read or created, so no scaffold file is
                // written in that case.
                if (string.IsNullOrEmpty(lspecfile)) {
                    errorMsg = "Could not determine garberen.xml path — master document may not be saved yet.";
                    Logger.LogWarning($"{nameof(RdoXmlWriterService)}: {errorMsg}");
                    return false;
                }

                // A null selection means every DesignOption in srcDoc is collected; a non-null but
                // empty selection is not widened and fails at the count check below.
                var allOptions = selectedOpts == null
                    ? new FilteredElementCollector(srcDoc).OfClass(typeof(DesignOption)).Cast<DesignOption>().ToList()
                    : selectedOpts.ToList();

                if (allOptions.Count == 0) {
                    errorMsg = "No Design Options to write.";
                    return false;
                }

                // Group options by parent Option Set, sorted alphabetically
                var setGroups = GroupBySetId(allOptions);
                // Groups are ordered by set name, so new OptGroups get Sort values in alphabetical
                // order; GetSetName is called again inside the loop for the same key.
                var sortedGroups = setGroups.OrderBy(kvp => GetSetName(srcDoc, kvp.Key)).ToList();

                // Load or create the project garberen.xml
                XDocument xdoc = LoadOrCreateXDoc(lspecfile);
                // Null here means the load, directory creation or initial save threw inside
                // LoadOrCreateXDoc.
                if (xdoc == null) {
                    errorMsg = $"Could not load or create garberen.xml at: {lspecfile}";
                    return false;
                }

                XElement xOptGroups = xdoc.Root.Element("OptGroups");
                if (xOptGroups == null) {
                    xOptGroups = new XElement("OptGroups");
                    xdoc.Root.Add(xOptGroups);
                }

                // Sort numbering continues after the highest existing numeric Sort, and the
                // counter only advances when a group is actually created, so reused groups never
                // consume a number.
                int nextOptSetsSort = ComputeNextSortIndex(xOptGroups);

                foreach (var kvp in sortedGroups) {
                    string setName = GetSetName(srcDoc, kvp.Key);
                    // Only an empty element name skips the set, because GetSetName falls back to
                    // the numeric id when no element is found.
                    if (string.IsNullOrEmpty(setName)) continue;

                    var optsInSet = kvp.Value;
                    // RequireSel is only used when a new OptGroup is created; an existing group
                    // keeps whatever RequireSel it already has.
                    bool requireSel = optsInSet.Any(o => IsPrimary(o.Name));

                    // Find or create the OptGroup (backing Option Set)
                    XElement xOptGroup = FindOptGroup(xOptGroups, setName);
                    // Matching is by set name ignoring case, so two sets whose names differ only
                    // in case share one OptGroup.
                    if (xOptGroup == null) {
                        xOptGroup = CreateOptGroupElement(setName, nextOptSetsSort.ToString(), requireSel);
                        xOptGroups.Add(xOptGroup);
                        nextOptSetsSort++;
                    }

                    // New groups already carry an empty OptSels from CreateOptGroupElement; this
                    // branch covers groups loaded from a file without one.
                    XElement xOptSels = xOptGroup.Element("OptSels");
                    if (xOptSels == null) {
                        xOptSels = new XElement("OptSels");
                        xOptGroup.Add(xOptSels);
                    }

                    // Write each Design Option as an <OptSel>
                    foreach (var opt in optsInSet.OrderBy(o => o.Name, StringComparer.OrdinalIgnoreCase)) {
                        string optName = opt.Name;
                        string sanitized = RdoNamingService.SanitizeOptionName(optName);
                        bool isPrimary = IsPrimary(optName);

                        // The name is registered before the skip checks below, so a skipped option
                        // still claims its name. Example: if sanitized "A" is seen first in set
                        // S1, then in set S2 whose sanitized name is "S2", the second becomes
                        // "A_S2".
                        string baseName = seenOptNames.Add(sanitized) ? sanitized : $"{sanitized}_{RdoNamingService.SanitizeOptionName(setName)}";
                        string code = RdoNamingService.GenerateCode(baseName);

                        // Skip if Code already exists.
                        if (OptSelExists(xOptSels, code)) continue;

                        // Skip if an OptSel with this option name already exists.
                        if (OptSelExistsByName(xOptSels, sanitized) || OptSelExistsByName(xOptSels, $"{sanitized}_{RdoNamingService.SanitizeOptionName(setName)}")) continue;


                        code = EnsureUniqueCode(xOptSels, code);

                        // Name is stored upper-cased, while Code comes from GenerateCode on the
                        // same baseName.
                        var xOptSel = CreateOptSelElement(code, baseName.ToUpperInvariant(), isPrimary);
                        xOptSels.Add(xOptSel);
                    }
                }

                // Save with backup
                GarbeRenXml.SaveXdoc(xdoc, lspecfile, createBackup: true);
                // The count includes sets skipped for an empty name, so it reports sets
                // considered, not sets written.
                Logger.LogInfo($"{nameof(RdoXmlWriterService)}: Wrote {sortedGroups.Count} set(s) " +
                    $"from '{srcDoc.Title}' to {lspecfile}");
                return true;

            } catch (Exception ex) {
                // Any exception lands here, including ones from SaveXdoc; errorMsg then carries
                // only the exception message.
                errorMsg = $"Unexpected error writing garberen.xml: {ex.Message}";
                Logger.HandleAndLogCriticalException($"{nameof(RdoXmlWriterService)}.{nameof(WriteToGarbeRenXml)}", ex);
                return false;
            }
        }

        /// <summary>
        /// Overload: auto-detect design options from document.
        /// </summary>
        public static bool WriteToGarbeRenXml(Document doc, ref string errorMsg, string lspecfile)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(WriteToGarbeRenXml)}");
            // A fresh set per call means set-name suffixes only separate duplicates within this
            // one document's options.
            var seenOptNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            return WriteToGarbeRenXml(doc, doc, null, seenOptNames, ref errorMsg, lspecfile);
        }

        /// <summary>
        /// Group a list of DesignOptions by their parent Option Set ElementId.
        /// </summary>
        static Dictionary<ElementId, List<DesignOption>> GroupBySetId(List<DesignOption> options)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(GroupBySetId)}");
            var result = new Dictionary<ElementId, List<DesignOption>>();
            foreach (var opt in options) {
                // Options without an Option Set parameter or with an invalid id are dropped and
                // never reach the XML.
                var setParam = opt.get_Parameter(BuiltInParameter.OPTION_SET_ID_PARAM);
                if (setParam == null) continue;
                var setId = setParam.AsElementId();
                if (setId == null || setId == ElementId.InvalidElementId) continue;
                if (!result.ContainsKey(setId)) result[setId] = new List<DesignOption>();
                result[setId].Add(opt);
            }
            return result;
        }

        /// <summary>
        /// Get the Option Set group name from the document.
        /// </summary>
        static string GetSetName(Document doc, ElementId setId)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(GetSetName)}");
            try {
                // If the id resolves to no element, or the lookup throws, the numeric id text
                // becomes the set name used for both sorting and the OptGroup Name.
                var el = doc.GetElement(setId);
                if (el != null) return el.Name;
            } catch (Exception ex) {
                Logger.LogInfo($"RdoXmlWriterService: GetSetName failed for setId={setId.Value} — {ex.Message}");
            }
            return setId.Value.ToString();
        }

        /// <summary>
        /// Detect primary/base option by [primary] or (primary) marker.
        /// </summary>
        static bool IsPrimary(string optionName)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(IsPrimary)}");
            if (string.IsNullOrEmpty(optionName)) return false;
            // The marker may appear anywhere in the name in any case, so "Roof (Primary)" and
            // "x[PRIMARY]y" both count.
            return optionName.IndexOf("[primary]", StringComparison.OrdinalIgnoreCase) >= 0
                || optionName.IndexOf("(primary)", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Ensure Code is unique within an OptSels element.
        /// </summary>
        static string EnsureUniqueCode(XElement xOptSels, string code)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(EnsureUniqueCode)}");
            // Suffixes start at 2 and count up until free: if "C" and "C_2" exist, "C_3" is
            // returned. Comparison ignores case through OptSelExists.
            if (!OptSelExists(xOptSels, code)) return code;
            int suffix = 2;
            string candidate;
            do {
                candidate = code + "_" + suffix.ToString();
                suffix++;
            } while (OptSelExists(xOptSels, candidate));
            return candidate;
        }

        /// <summary>
        /// Load an existing garberen.xml or create a minimal scaffold.
        /// Path is provided by the caller — no static path used.
        /// </summary>
        static XDocument LoadOrCreateXDoc(string path)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(LoadOrCreateXDoc)}");
            try {
                // An existing file is parsed as-is; malformed XML throws and makes the method
                // return null.
                if (File.Exists(path)) return XDocument.Load(path);

                // Ensure the directory exists before saving
                string dir = Path.GetDirectoryName(path);
                // GetDirectoryName can return empty for a bare file name, in which case no
                // directory is created.
                if (!string.IsNullOrEmpty(dir) && !Directory.Exists(dir)) {
                    Directory.CreateDirectory(dir);
                }

                // The scaffold gives the root the flag attributes set to False, three default
                // Settings and empty sections, including the OptGroups element the writer fills.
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
                        new XElement("Settings",
                            new XElement("Setting",
                                new XAttribute("Name", "IsRotatedPlan"),
                                new XAttribute("Value", "False")),
                            new XElement("Setting",
                                new XAttribute("Name", "CenterLabelMaxObjectExtents"),
                                new XAttribute("Value", "20")),
                            new XElement("Setting",
                                new XAttribute("Name", "GroupLabelsMaxObjectDistance"),
                                new XAttribute("Value", "10"))
                        ),
                        new XElement("SolveRoutines"),
                        new XElement("OptGroups"),
                        new XElement("OptSets"),
                        new XElement("UserSelections")
                    )
                );
                // The scaffold is saved right away, so the file exists even if a later step in the
                // caller fails before the final save.
                xdoc.Save(path);
                return xdoc;
            } catch (Exception ex) {
                Logger.LogWarning($"{nameof(RdoXmlWriterService)}.{nameof(LoadOrCreateXDoc)}: {ex.Message}");
                return null;
            }
        }

        /// <summary>
        /// Find an <OptGroup> by Name attribute.
        /// </summary>
        static XElement FindOptGroup(XElement xOptGroups, string name)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(FindOptGroup)}");
            // Returns the first OptGroup whose Name matches ignoring case; groups without a Name
            // attribute never match.
            return xOptGroups.Elements("OptGroup")
                .FirstOrDefault(xg => {
                    var a = xg.Attribute("Name");
                    return a != null && string.Equals(a.Value, name, StringComparison.OrdinalIgnoreCase);
                });
        }

        /// <summary>
        /// Check if an OptSel with the given Code already exists.
        /// </summary>
        static bool OptSelExists(XElement xOptSels, string code)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(OptSelExists)}");
            // Only OptSel children carrying a Code attribute are compared, ignoring case.
            return xOptSels.Elements("OptSel").Any(xs => {
                var a = xs.Attribute("Code");
                return a != null && string.Equals(a.Value, code, StringComparison.OrdinalIgnoreCase);
            });
        }

        /// <summary>
        /// Compute next Sort value based on existing OptGroups.
        /// </summary>
        static int ComputeNextSortIndex(XElement xOptGroups)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(ComputeNextSortIndex)}");
            // Starting at -1 makes an empty OptGroups, or one with no numeric Sort values, yield
            // 0. Example: Sort values "0", "3" and "x" give 4.
            int maxSort = -1;
            foreach (var xg in xOptGroups.Elements("OptGroup")) {
                var sortAttr = xg.Attribute("Sort");
                if (sortAttr == null) continue;
                if (int.TryParse(sortAttr.Value, out int val) && val > maxSort) maxSort = val;
            }
            return maxSort + 1;
        }

        /// <summary>
        /// Create a new <OptGroup> element matching RDO's schema.
        /// </summary>
        static XElement CreateOptGroupElement(string name, string sort, bool requireSel)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(CreateOptGroupElement)}");
            // Sort arrives as text, and Code, Rule and Prefix are written empty. The empty OptSels
            // child lets the caller's OptSels lookup succeed straight away.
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
                new XElement("OptSels")
            );
        }

        /// <summary>
        /// Create a new <OptSel> element using GarbeRen XML schema.
        /// Code is the semantic identifier and Abbr mirrors it; Name holds the display name.
        /// </summary>
        static XElement CreateOptSelElement(string code, string displayName, bool isDefault)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(CreateOptSelElement)}");
            // Abbr is set to the same value as Code, and IsDefault is written as lowercase "true"
            // or "false".
            return new XElement("OptSel",
                new XAttribute("Code", code),
                new XAttribute("Name", displayName),
                new XAttribute("Rule", ""),
                new XAttribute("Abbr", code),
                new XAttribute("IncludeAllOptSets", "False"),
                new XAttribute("IsDefault", isDefault ? "true" : "false"),
                new XAttribute("Number", "")
            );
        }

        /// <summary>
        /// Check if an OptSel with the given sanitized name already exists.
        /// </summary>
        static bool OptSelExistsByName(XElement xOptSels, string sanitizedOptName)
        {
            Logger.LogDebug($"{nameof(RdoXmlWriterService)}.{nameof(OptSelExistsByName)}");
            return xOptSels.Elements("OptSel").Any(xs => {
                var a = xs.Attribute("Name");
                if (a == null) return false;
                // Both sides are upper-cased before an ignore-case comparison, and OptSels without
                // a Name attribute never match.
                string name = a.Value.ToUpperInvariant();
                // Match exact
                return string.Equals(name, sanitizedOptName.ToUpperInvariant(), StringComparison.OrdinalIgnoreCase);
            });
        }
    }
}
