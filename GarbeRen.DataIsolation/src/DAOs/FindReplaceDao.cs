/*
 * Renames one option across the garberen XML file in three separate passes. Each pass loads the
 * document through the XML service, edits it in memory and saves it once at the end. The first
 * pass swaps the option code in option set selection lists and rewrites each affected set's dotted
 * Code and comma-separated Name. The second swaps the code in package selection lists. The third
 * swaps it inside group and selection Rule strings. The passes share only the file path and the
 * services, so each can be run on its own.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// Renames an option code, abbreviation and name across option sets, option packages and rule
    /// strings in the garberen XML file, saving the file after each pass.
    /// </summary>
    public class FindReplaceDao : IFindReplaceDao, IDataAccessObject
    {
        private readonly string garberenXmlPath;
        private readonly IOptRuleDao optRuleDao;
        private readonly IGarbeRenXmlService garbeRenXmlService;

        /// <summary>
        /// Returns one Find/Replace pair for each option set whose Code text changed. Sets whose
        /// Code stays the same are still edited but are not reported.
        /// </summary>
        public IList<FindReplaceDto> FindReplaceOptSet(OptSelDto findOS, OptSelDto replaceOS)
        {
            if (findOS == null)
            {
                throw new ArgumentNullException(nameof(findOS), "findOS cannot be null.");
            }

            if (replaceOS == null)
            {
                throw new ArgumentNullException(nameof(replaceOS), "replaceOS cannot be null.");
            }

            var findReplaceResult = new List<FindReplaceDto>();

            //If no optsets defined return
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptSets", false)) return findReplaceResult;

            var xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            var xoptsets = xdoc.Root.Element("OptSets").Elements().ToList();

            foreach (var opsetTmp in xoptsets)
            {
                // This list only decides whether a set holds a selection equal to the find code.
                // Sets without one are skipped before any of their attributes are touched.
                var xoptSels = opsetTmp.Element("OptSels").Elements().Where(xOptSel => xOptSel.Value == findOS.Code).ToList();

                //Skip
                if (xoptSels.Count < 1) continue;

                // Captured before Code is rebuilt so the result can pair the old and new text.
                var original = opsetTmp.Attribute("Code")?.Value;

                // In a set that has both Code and Name, only the first matching selection reaches
                // the break below. If either attribute is missing, the continue skips the break,
                // so later matching selections in that set are also replaced.
                foreach (var xOptSel in opsetTmp.Element("OptSels").Elements())
                {
                    if (xOptSel.Value != findOS.Code) continue;

                    xOptSel.Value = replaceOS.Code;

                    string strCode = "";
                    var xcode = opsetTmp.Attribute("Code");
                    if (xcode == null) continue;

                    // Only segments equal to the find abbreviation are swapped. With Abbr B
                    // replaced by X, "A.B.C" becomes "A.X.C" while "A.BB.C" stays as it is.
                    foreach (string optSelDir in xcode.Value.Split('.'))
                    {
                        if (strCode.Length > 0)
                        {
                            strCode += ".";
                        }

                        if (optSelDir == findOS.Abbr)
                        {
                            strCode += replaceOS.Abbr;
                        }
                        else
                        {
                            strCode += optSelDir;
                        }
                    }
                    opsetTmp.Attribute("Code").Value = strCode;

                    string strName = "";
                    var xname = opsetTmp.Attribute("Name");
                    if (xname == null) continue;

                    // Parts are compared after trimming and rejoined with a comma and a space. A
                    // Name such as "Red ,Blue" becomes "Red, Blue" even when nothing matches.
                    foreach (string optSelDir in xname.Value.Split(','))
                    {
                        if (strName.Length > 0)
                        {
                            strName += ", ";
                        }

                        if (optSelDir.Trim() == findOS.Name.Trim())
                        {
                            strName += replaceOS.Name;
                        }
                        else
                        {
                            strName += optSelDir.Trim();
                        }
                    }
                    opsetTmp.Attribute("Name").Value = strName;

                    // A change only to Name is not reported.
                    if (original != strCode)
                    {
                        var findReplace = new FindReplaceDto();
                        findReplace.Find = original;
                        findReplace.Replace = strCode;
                        findReplaceResult.Add(findReplace);
                    }

                    break; //break to next OptSet
                }
            }

            // Saved even when no set matched.
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

            return findReplaceResult;
        }

        /// <summary>
        /// Replaces at most one selection per package, the first one equal to the find code.
        /// Package attributes are left unchanged.
        /// </summary>
        public void FindReplaceOptPackage(OptSelDto findOS, OptSelDto replaceOS)
        {
            //If no option packages defined return
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptPackageGroups", false)) return;

            var xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            var xpackageGroups = xdoc.Root.Element("OptPackageGroups").Elements().ToList();

            foreach (var xpackageTmp in xpackageGroups)
            {
                var xpackages = xpackageTmp.Element("OptPackages").Elements().ToList();

                foreach (var xpackage in xpackages)
                {
                    foreach (var xOptSel in xpackage.Element("OptSels").Elements())
                    {
                        if (xOptSel.Value != findOS.Code) continue;

                        xOptSel.Value = replaceOS.Code;

                        break;
                    }
                }
            }

            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
        }

        public void FindReplaceOptSelRules(OptSelDto findOS, OptSelDto replaceOS)
        {
            if (findOS == null)
            {
                throw new ArgumentNullException(nameof(findOS), "FindOS cannot be null.");
            }

            if (replaceOS == null)
            {
                throw new ArgumentNullException(nameof(replaceOS), "ReplaceOS cannot be null.");
            }

            //If no option filters defined return
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptGroups", false)) return;

            // Padding with spaces limits the replace to whole space-separated tokens. With A1
            // replaced by B2, "A1 or A12" becomes " a1 or a12 ", then " b2 or a12 ", and is
            // trimmed to "b2 or a12".
            var find = $" {findOS.Code} ";
            var replace = $" {replaceOS.Code} ";

            var xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            var xoptgroups = xdoc.Root.Element("OptGroups").Elements().ToList();

            foreach (var xoptgroup in xoptgroups)
            {
                var xoptgrouprule = xoptgroup.Attribute("Rule");

                if (xoptgrouprule != null && !string.IsNullOrEmpty(xoptgrouprule.Value))
                {
                    // Lowercasing makes the match ignore case. A rule with no match keeps its
                    // stored casing, because only changed rules are written back.
                    var original = xoptgrouprule.Value.ToLower();
                    var updated = $" {original} ".Replace(find.ToLower(), replace.ToLower()).Trim();
                    if (!original.Equals(updated, StringComparison.OrdinalIgnoreCase))
                    {
                        // A changed rule is parsed against the document being edited and stored in
                        // the form GetRuleString produces, not as the lowered text.
                        var optRule = optRuleDao.GetOptRule(xdoc, updated);
                        xoptgrouprule.Value = optRuleDao.GetRuleString(optRule.Parts);
                    }
                }

                var xoptsels = xoptgroup.Element("OptSels").Elements().ToList();

                foreach (var xoptsel in xoptsels)
                {
                    var xoptselrule = xoptsel.Attribute("Rule");

                    if (xoptselrule != null && !string.IsNullOrEmpty(xoptselrule.Value))
                    {
                        var original = xoptselrule.Value.ToLower();
                        var updated = $" {original} ".Replace(find.ToLower(), replace.ToLower()).Trim();
                        if (!original.Equals(updated, StringComparison.OrdinalIgnoreCase))
                        {
                            var optRule = optRuleDao.GetOptRule(xdoc, updated);
                            xoptselrule.Value = optRuleDao.GetRuleString(optRule.Parts);
                        }
                    }
                }
            }

            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
        }

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        public FindReplaceDao(string garberensXmlPath, IOptRuleDao optRuleDao, IGarbeRenXmlService garbeRenXmlService)
        {
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
            this.optRuleDao = optRuleDao ?? throw new ArgumentNullException(nameof(optRuleDao), "OptRuleDao cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
        }
    }
}
