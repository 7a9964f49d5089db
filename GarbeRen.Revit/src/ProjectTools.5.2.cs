/*
 * Applies a case-insensitive find-and-replace to the rule text stored in transform, scope box,
 * global parameter, exterior auto-dimension, workset, linked-file and solve-routine settings, and
 * adds a before/after line to a shared report for each change. Every method takes the same path:
 * load the items from the document or spec file, pad each rule with one space on each side,
 * lowercase it, replace the lowercased find text with the lowercased replacement, trim, and count
 * the rule as changed only when it differs from the lowercased original. Changed text is rebuilt
 * through OptRule with the spec file path before it is stored back. Saving happens only when
 * something changed: per item for most kinds, and once per batch for worksets and auto-dimension
 * settings. Each method first writes a blank line and a section heading, so the report follows the
 * order in which the caller invokes them.
 */
#pragma warning disable CS0162
#pragma warning disable CS0219
#pragma warning disable CS0414
#pragma warning disable CS0436
#pragma warning disable CS0108
#pragma warning disable CS1587
#pragma warning disable CS8981
#pragma warning disable CA1416
#pragma warning disable IDE1006
#pragma warning disable IDE0044
#pragma warning disable IDE0060

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;




namespace GarbeRen.Revit
{
    public static partial class ProjectTools
    {
        /// <summary>
        /// Rewrites the rules on each transform option's conditions and saves an option only if at
        /// least one of its conditions changed, so untouched options are never written back to the
        /// document.
        /// </summary>
        private static void FindAndReplaceTransformOpts(Autodesk.Revit.DB.Document doc, ref List<string> ReportMessages, string lspecfile, GarbeRen.Common.Views.FindAndReplace v)
        {
            GarbeRen.Revit.Logger.LogDebug(string.Concat(nameof(ProjectTools), ".", nameof(FindAndReplaceTransformOpts)), null);
            

            // The blank line separates this section from whatever the caller or an earlier method
            // already added to the report.
            ReportMessages.Add("");
            ReportMessages.Add("Transform Options:");

            // Both filters are null, so every transform option the helper returns is processed.
            foreach (var opt in OptionTools.GetTransformOptions(doc, null, null))
            {
                // Reset for each option, so the save below covers only options whose own
                // conditions changed.
                var changed = false;
                foreach (var cond in opt.Conditions)
                {
                    var str = cond.Rule;
                    // Padding lets a search text with a leading or trailing space match at the
                    // very start or end of the rule. Example: rule "Wall AND Door", find "door",
                    // replace "window" gives " wall and door " → " wall and window " → "wall and
                    // window". An empty find text makes string.Replace throw an ArgumentException.
                    var newstr = string.Concat(" ", cond.Rule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newstr = newstr.Trim();

                    // Both sides are lowercased, so a find and replace that differ only in letter
                    // case never count as a change.
                    if (cond.Rule.ToLower() != newstr.ToLower())
                    {
                        changed = true;
                        // The stored rule is the string that OptRule produces from the edited
                        // lowercase text, not the edited text itself, so the report's New value
                        // can differ from newstr.
                        cond.Rule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                        // Old is the rule exactly as it was stored, before lowercasing.
                        ReportMessages.Add(string.Concat(opt.Elem.Id.ToString(), " : Old = ", str, "    New = ", cond.Rule));
                    }
                }

                // Saving once after the loop writes all changed conditions of this option
                // together.
                if (changed == true)
                {
                    var line = "";
                    // The save helper can hand back a message through line, and the message is
                    // reported only when it is not empty.
                    OptionTools.SaveTransformOption(doc, opt, ref line);
                    if (string.IsNullOrEmpty(line) == false)
                    {
                        ReportMessages.Add(line);
                        ReportMessages.Add("");
                    }
                }
            }
        }

        /// <summary>
        /// Same rule rewrite as the transform options, applied to scope box options, with each
        /// changed option saved on its own.
        /// </summary>
        private static void FindAndReplaceScopeBoxOpts(Autodesk.Revit.DB.Document doc, ref List<string> ReportMessages, string lspecfile, GarbeRen.Common.Views.FindAndReplace v)
        {
            GarbeRen.Revit.Logger.LogDebug(string.Concat(nameof(ProjectTools), ".", nameof(FindAndReplaceScopeBoxOpts)), null);


            ReportMessages.Add("");
            ReportMessages.Add("Scope Box Options:");

            // The null arguments and the two false flags are passed to the helper as is. Every
            // option it returns is scanned.
            foreach (var opt in OptionTools.GetScopeBoxOptions(doc, null, null, null, false, false))
            {
                var scopebox = opt.ScopeBox;
                var changed = false;
                foreach (var cond in opt.Conditions)
                {
                    var str = cond.Rule;
                    var newstr = string.Concat(" ", cond.Rule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newstr = newstr.Trim();

                    if (cond.Rule.ToLower() != newstr.ToLower())
                    {
                        changed = true;
                        cond.Rule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                        // The report uses the scope box element's id, because these options
                        // identify their element through ScopeBox rather than Elem.
                        ReportMessages.Add(string.Concat(opt.ScopeBox.Id.ToString(), " : Old = ", str, "    New = ", cond.Rule));
                    }
                }

                if (changed == true)
                {
                    var line = "";
                    // The message returned through line is added only when it is not empty,
                    // followed by a blank separator.
                    OptionTools.SaveScopeBoxOption(doc, opt, ref line);
                    if (string.IsNullOrEmpty(line) == false)
                    {
                        ReportMessages.Add(line);
                        ReportMessages.Add("");
                    }
                }
            }
        }

        /// <summary>
        /// Rewrites global parameter option rules. A failed save is caught and reported for that
        /// option only, and the loop continues with the remaining options.
        /// </summary>
        private static void FindAndReplaceGlobalParameterOpts(Autodesk.Revit.DB.Document doc, ref List<string> ReportMessages, string lspecfile, GarbeRen.Common.Views.FindAndReplace v)
        {
            GarbeRen.Revit.Logger.LogDebug(string.Concat(nameof(ProjectTools), ".", nameof(FindAndReplaceGlobalParameterOpts)), null);


            ReportMessages.Add("");
            ReportMessages.Add("Global Parameter Options:");

            // This helper takes only the document, so there is no filtering and every option it
            // returns is checked.
            foreach (var opt in OptionTools.GetGlobalParameterOptions(doc))
            {
                var changed = false;
                foreach (var cond in opt.Conditions)
                {
                    var str = cond.Rule;
                    var newstr = string.Concat(" ", cond.Rule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newstr = newstr.Trim();

                    if (cond.Rule.ToLower() != newstr.ToLower())
                    {
                        changed = true;
                        cond.Rule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                        ReportMessages.Add(string.Concat(opt.Elem.Id.ToString(), " : Old = ", str, "    New = ", cond.Rule));
                    }
                }

                if (changed == true)
                {
                    // This save returns no message. Its failures surface only as exceptions, which
                    // the catch below turns into report lines.
                    try
                    {
                        OptionTools.SaveGlobalParameterOption(doc, opt);
                    }
                    catch (Exception ex)
                    {
                        // Sets the exception in the Visual Basic runtime's error state, and the
                        // matching Clear call below resets it once the error has been reported and
                        // logged.
                        ProjectData.SetProjectError(ex);
                        var ex2 = ex;
                        // The error text goes into the same report as the rule changes, so the
                        // user sees which save failed in the sequence of changes.
                        ReportMessages.Add(string.Concat("**ERROR**: ", ex2.Message));
                        ReportMessages.Add("");
                        GarbeRen.Revit.Logger.LogError("FindAndReplaceGlobalParameterOpts", ex2);
                        ProjectData.ClearProjectError();
                    }
                }
            }
        }

        /// <summary>
        /// Handles two levels of exterior auto-dimension settings. The project-wide spacing is
        /// edited first, then the per-view settings. Each level is saved once, and only if one of
        /// its rules changed.
        /// </summary>
        private static void FindAndReplaceExtAutoDimSettings(Autodesk.Revit.DB.Document doc, ref List<string> ReportMessages, string lspecfile, GarbeRen.Common.Views.FindAndReplace v)
        {
            GarbeRen.Revit.Logger.LogDebug(string.Concat(nameof(ProjectTools), ".", nameof(FindAndReplaceExtAutoDimSettings)), null);


            ReportMessages.Add("");
            ReportMessages.Add("Exterior Auto Dimension Settings:");

            // Project Level
            var extadspacing = SettingTools.GetProjectAutoDimSpacing(doc);
            // One flag covers all four project-level rules, so the project spacing is saved at
            // most once.
            var changedad = false;

            // A rule is rewritten only when its hide flag is on and the rule text is non-empty. A
            // rule stored while its flag is off is left unchanged even if it contains the find
            // text.
            if (extadspacing.HideFrontOverall)
                if (!string.IsNullOrEmpty(extadspacing.HideFrontOverallRule))
                {
                    var str = extadspacing.HideFrontOverallRule;
                    // Same padding, lowercasing and replace as the option methods. The front,
                    // back, left and right rules below repeat this block with only the property
                    // changed.
                    var newstr = string.Concat(" ", extadspacing.HideFrontOverallRule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newstr = newstr.Trim();

                    if (extadspacing.HideFrontOverallRule.ToLower() != newstr.ToLower())
                    {
                        changedad = true;
                        extadspacing.HideFrontOverallRule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                        // Project-level lines start with "Project:" so they can be told apart from
                        // the per-view lines, which start with the view name.
                        ReportMessages.Add(string.Concat("Project: Hide Front Overall : Old = ", str, "    New = ", extadspacing.HideFrontOverallRule));
                    }
                }

            if (extadspacing.HideBackOverall)
                if (!string.IsNullOrEmpty(extadspacing.HideBackOverallRule))
                {
                    var str = extadspacing.HideBackOverallRule;
                    var newstr = string.Concat(" ", extadspacing.HideBackOverallRule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newstr = newstr.Trim();

                    if (extadspacing.HideBackOverallRule.ToLower() != newstr.ToLower())
                    {
                        changedad = true;
                        extadspacing.HideBackOverallRule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                        ReportMessages.Add(string.Concat("Project: Hide Back Overall : Old = ", str, "    New = ", extadspacing.HideBackOverallRule));
                    }
                }

            if (extadspacing.HideLeftOverall)
                if (!string.IsNullOrEmpty(extadspacing.HideLeftOverallRule))
                {
                    var str = extadspacing.HideLeftOverallRule;
                    var newstr = string.Concat(" ", extadspacing.HideLeftOverallRule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newstr = newstr.Trim();

                    if (extadspacing.HideLeftOverallRule.ToLower() != newstr.ToLower())
                    {
                        changedad = true;
                        extadspacing.HideLeftOverallRule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                        ReportMessages.Add(string.Concat("Project: Hide Left Overall : Old = ", str, "    New = ", extadspacing.HideLeftOverallRule));
                    }
                }

            if (extadspacing.HideRightOverall)
                if (!string.IsNullOrEmpty(extadspacing.HideRightOverallRule))
                {
                    var str = extadspacing.HideRightOverallRule;
                    var newstr = string.Concat(" ", extadspacing.HideRightOverallRule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newstr = newstr.Trim();

                    if (extadspacing.HideRightOverallRule.ToLower() != newstr.ToLower())
                    {
                        changedad = true;
                        extadspacing.HideRightOverallRule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                        ReportMessages.Add(string.Concat("Project: Hide Right Overall : Old = ", str, "    New = ", extadspacing.HideRightOverallRule));
                    }
                }

            // The whole spacing object is saved, so all four rules are written together even if
            // only one changed.
            if (changedad)
                SettingTools.SaveProjectAutoDimSpacing(doc, extadspacing);

            // View Level

            var changedvad = false;
            // The view groups are read from both the spec file and the document. Changes are made
            // on these objects in memory and written back together at the end.
            var viewgroups = SettingTools.GetExtAutoDimViewGroups(lspecfile, doc);

            // Walks every view in every group. A view can be edited only through its group's Views
            // collection.
            foreach (var viewgroup in viewgroups)
            {
                foreach (var viewtab in viewgroup.Views)
                {
                    // A null IsChecked counts as unchecked, so only views that are explicitly
                    // checked have their rules edited.
                    if (viewtab.IsChecked.GetValueOrDefault())
                    {
                        // Each of the four per-view blocks follows the project-level rule: flag on
                        // and rule non-empty, or skip.
                        if (viewtab.AutoDimSpacing.HideFrontOverall)
                            if (!string.IsNullOrEmpty(viewtab.AutoDimSpacing.HideFrontOverallRule))
                            {
                                var str = viewtab.AutoDimSpacing.HideFrontOverallRule;
                                var newstr = string.Concat(" ", viewtab.AutoDimSpacing.HideFrontOverallRule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                                newstr = newstr.Trim();

                                if (viewtab.AutoDimSpacing.HideFrontOverallRule.ToLower() != newstr.ToLower())
                                {
                                    changedvad = true;
                                    viewtab.AutoDimSpacing.HideFrontOverallRule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                                    // Per-view report lines use the view's name rather than an
                                    // element id.
                                    ReportMessages.Add(string.Concat(viewtab.View.Name, ": Hide Front Overall : Old = ", str, "    New = ", viewtab.AutoDimSpacing.HideFrontOverallRule));
                                }
                            }
                        if (viewtab.AutoDimSpacing.HideBackOverall)
                            if (!string.IsNullOrEmpty(viewtab.AutoDimSpacing.HideBackOverallRule))
                            {
                                var str = viewtab.AutoDimSpacing.HideBackOverallRule;
                                var newstr = string.Concat(" ", viewtab.AutoDimSpacing.HideBackOverallRule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                                newstr = newstr.Trim();

                                if (viewtab.AutoDimSpacing.HideBackOverallRule.ToLower() != newstr.ToLower())
                                {
                                    changedvad = true;
                                    viewtab.AutoDimSpacing.HideBackOverallRule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                                    ReportMessages.Add(string.Concat(viewtab.View.Name, ": Hide Back Overall : Old = ", str, "    New = ", viewtab.AutoDimSpacing.HideBackOverallRule));
                                }
                            }
                        if (viewtab.AutoDimSpacing.HideLeftOverall)
                            if (!string.IsNullOrEmpty(viewtab.AutoDimSpacing.HideLeftOverallRule))
                            {
                                var str = viewtab.AutoDimSpacing.HideLeftOverallRule;
                                var newstr = string.Concat(" ", viewtab.AutoDimSpacing.HideLeftOverallRule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                                newstr = newstr.Trim();

                                if (viewtab.AutoDimSpacing.HideLeftOverallRule.ToLower() != newstr.ToLower())
                                {
                                    changedvad = true;
                                    viewtab.AutoDimSpacing.HideLeftOverallRule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                                    ReportMessages.Add(string.Concat(viewtab.View.Name, ": Hide Left Overall : Old = ", str, "    New = ", viewtab.AutoDimSpacing.HideLeftOverallRule));
                                }
                            }
                        if (viewtab.AutoDimSpacing.HideRightOverall)
                            if (!string.IsNullOrEmpty(viewtab.AutoDimSpacing.HideRightOverallRule))
                            {
                                var str = viewtab.AutoDimSpacing.HideRightOverallRule;
                                var newstr = string.Concat(" ", viewtab.AutoDimSpacing.HideRightOverallRule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                                newstr = newstr.Trim();

                                if (viewtab.AutoDimSpacing.HideRightOverallRule.ToLower() != newstr.ToLower())
                                {
                                    changedvad = true;
                                    viewtab.AutoDimSpacing.HideRightOverallRule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                                    ReportMessages.Add(string.Concat(viewtab.View.Name, ": Hide Right Overall : Old = ", str, "    New = ", viewtab.AutoDimSpacing.HideRightOverallRule));
                                }
                            }
                    }
                }
            }

            // All view groups are passed to the save, including the unchanged ones, because the
            // changes live inside the collection that was loaded above.
            if (changedvad)
                SettingTools.SaveViewExtAutoDimSettings(doc, viewgroups);
        }

        /// <summary>
        /// Same per-item rewrite and save as the transform options, for exterior opening
        /// auto-dimensions. These are loaded through AutoDimTools but saved through OptionTools.
        /// </summary>
        private static void FindAndReplaceAutoDims(Autodesk.Revit.DB.Document doc, ref List<string> ReportMessages, string lspecfile, GarbeRen.Common.Views.FindAndReplace v)
        {
            GarbeRen.Revit.Logger.LogDebug(string.Concat(nameof(ProjectTools), ".", nameof(FindAndReplaceAutoDims)), null);


            ReportMessages.Add("");
            ReportMessages.Add("Exterior Auto Dimensions:");

            // Both filters are null, so every exterior opening auto-dimension the helper returns
            // is checked.
            foreach (var opt in AutoDimTools.GetExtOpeningAutoDims(doc, null, null))
            {
                var changed = false;
                foreach (var cond in opt.Conditions)
                {
                    var str = cond.Rule;
                    var newstr = string.Concat(" ", cond.Rule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newstr = newstr.Trim();

                    if (cond.Rule.ToLower() != newstr.ToLower())
                    {
                        changed = true;
                        cond.Rule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                        ReportMessages.Add(string.Concat(opt.Elem.Id.ToString(), " : Old = ", str, "    New = ", cond.Rule));
                    }
                }

                if (changed == true)
                {
                    var line = "";
                    // Saved per auto-dimension, so one that did not change is not written.
                    OptionTools.SaveExtOpeningAutoDim(doc, opt, ref line);
                    if (string.IsNullOrEmpty(line) == false)
                    {
                        ReportMessages.Add(line);
                        ReportMessages.Add("");
                    }
                }
            }
        }

        /// <summary>
        /// Workset options hold one rule each instead of a list of conditions. All worksets are
        /// saved in one call if any rule changed.
        /// </summary>
        private static void FindAndReplaceWorkSetOpts(Autodesk.Revit.DB.Document doc, ref List<string> ReportMessages, string lspecfile, GarbeRen.Common.Views.FindAndReplace v)
        {
            GarbeRen.Revit.Logger.LogDebug(string.Concat(nameof(ProjectTools), ".", nameof(FindAndReplaceWorkSetOpts)), null);


            ReportMessages.Add("");
            ReportMessages.Add("Workset Options:");
            // The full workset list is kept because the save below takes the whole list, not just
            // the changed entries.
            var worksets = GetWorksets(doc);
            bool changedworkset = false;

            foreach (var opt in worksets)
            {
                // Same padding and replace as the other methods, applied to the workset's single
                // rule.
                var str = opt.Rule;
                var newstr = string.Concat(" ", opt.Rule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newstr = newstr.Trim();

                if (opt.Rule.ToLower() != newstr.ToLower())
                {
                    changedworkset = true;
                    opt.Rule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                    // Report lines name the workset instead of using an element id.
                    ReportMessages.Add(string.Concat(opt.Workset.Name, " : Old = ", str, "    New = ", opt.Rule));
                }
            }

            // One flag for all worksets, so at most one save happens however many rules changed.
            if (changedworkset == true)
            {
                var line = "";
                OptionTools.SaveWorksetOptions(doc, worksets, ref line);
                if (string.IsNullOrEmpty(line) == false)
                {
                    ReportMessages.Add(line);
                    ReportMessages.Add("");
                }
            }
        }

        /// <summary>
        /// For each linked-file option, rewrites its conditions' rules and turns every condition
        /// into a Revit or CAD linked-file record. If any condition in the option changed, all of
        /// that option's records are saved, changed or not.
        /// </summary>
        private static void FindAndReplaceLinkedFileOpts(Autodesk.Revit.DB.Document doc, ref List<string> ReportMessages, string lspecfile, GarbeRen.Common.Views.FindAndReplace v)
        {
            GarbeRen.Revit.Logger.LogDebug(string.Concat(nameof(ProjectTools), ".", nameof(FindAndReplaceLinkedFileOpts)), null);


            ReportMessages.Add("");
            ReportMessages.Add("Linked File Options:");

            foreach (var opt in OptionTools.GetLinkedFileOptions(doc, null, null))
            {
                var anychanges = false;
                // Both link collections are rebuilt for every option, so each option matches
                // against the links currently in the document.
                var RevitLinks = new ObservableCollection<GarbeRen.Revit.Models.RevitLinkModel>(GetRevitLinks(doc, null));
                var linkedFiles = new List<GarbeRen.Revit.Models.LinkedFile>();
                var cadLinkedFiles = new List<GarbeRen.Revit.Models.CADLinkedFile>();
                var CADLinks = new ObservableCollection<GarbeRen.Revit.Models.CADLinkModel>(GetCADLinks(doc));

                // The changed and unchanged branches below build the same records. Only the
                // changed branch rewrites the rule and reports it, so the save always sees the
                // option's full set of conditions.
                foreach (var linkedFileCond in opt.Conditions)
                {
                    var str = linkedFileCond.Rule;
                    var newstr = string.Concat(" ", linkedFileCond.Rule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newstr = newstr.Trim();

                    if (linkedFileCond.Rule.ToLower() != newstr.ToLower())
                    {
                        anychanges = true;
                        linkedFileCond.Rule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                        ReportMessages.Add(string.Concat(opt.Elem.Id.ToString(), " : Old = ", str, "    New = ", linkedFileCond.Rule));

                        // The file type is decided by text in the path. ".dwg" goes to the CAD
                        // list, and ".rvt" or ".ifc.RVT" goes to the Revit list. Both checks
                        // ignore case. A path that matches neither is not saved.
                        if (linkedFileCond.CurrentFilePath.IndexOf(".dwg", StringComparison.OrdinalIgnoreCase) >= 0)
                        {
                            // The record carries the rule, now updated, together with the current
                            // and new paths from the condition.
                            var cadLinkedFile = new GarbeRen.Revit.Models.CADLinkedFile();
                            cadLinkedFile.Rules = linkedFileCond.Rule;
                            cadLinkedFile.OriginalFilePath = linkedFileCond.CurrentFilePath;
                            cadLinkedFile.NewFilePath = linkedFileCond.NewFilePath;

                            // Exact, case-sensitive comparison of paths, where the first matching
                            // CAD link supplies the link type. If nothing matches, the record
                            // keeps the CAD link type it was created with.
                            foreach (var link in CADLinks)
                                if (link.FilePath == linkedFileCond.CurrentFilePath)
                                {
                                    cadLinkedFile.CADLinkType = link.CADLinkType;
                                    break;
                                }

                            // A path containing both ".dwg" and ".rvt" is added to both lists,
                            // because the two checks are independent.
                            cadLinkedFiles.Add(cadLinkedFile);
                        }

                        // The ".rvt" check already ignores case, so any path with ".ifc.RVT" also
                        // passes its first half.
                        if (linkedFileCond.CurrentFilePath.IndexOf(".rvt", StringComparison.OrdinalIgnoreCase) >= 0 || linkedFileCond.CurrentFilePath.Contains(".ifc.RVT"))
                        {
                            var linkedFile = new GarbeRen.Revit.Models.LinkedFile();
                            linkedFile.Rules = linkedFileCond.Rule;
                            linkedFile.OriginalFilePath = linkedFileCond.CurrentFilePath;
                            linkedFile.NewFilePath = linkedFileCond.NewFilePath;

                            // First, exact path equality against the document's Revit links.
                            foreach (var link in RevitLinks)
                                if (link.FilePath == linkedFileCond.CurrentFilePath)
                                {
                                    linkedFile.RevitLinkType = link.RevitLinkType;
                                    break;
                                }

                            // This is a safety check in case the linked file path is different due to environmental variabls or the file path has changed etc.
                            if (linkedFile.RevitLinkType == null)
                                ResolveRevitLinkTypeByPathOrName(linkedFileCond, linkedFile, RevitLinks);

                            // The record is added even if neither lookup found a link type, in
                            // which case its RevitLinkType stays null.
                            linkedFiles.Add(linkedFile);
                        }
                    }
                    else
                    {
                        // Unchanged conditions are still collected so that, if a sibling condition
                        // changed, the save below receives every record for this option.
                        if (linkedFileCond.CurrentFilePath.IndexOf(".dwg", StringComparison.OrdinalIgnoreCase) >= 0)
                        {
                            var cadLinkedFile = new GarbeRen.Revit.Models.CADLinkedFile();
                            cadLinkedFile.Rules = linkedFileCond.Rule;
                            cadLinkedFile.OriginalFilePath = linkedFileCond.CurrentFilePath;
                            cadLinkedFile.NewFilePath = linkedFileCond.NewFilePath;

                            foreach (var link in CADLinks)
                                if (link.FilePath == linkedFileCond.CurrentFilePath)
                                {
                                    cadLinkedFile.CADLinkType = link.CADLinkType;
                                    break;
                                }

                            cadLinkedFiles.Add(cadLinkedFile);
                        }

                        if (linkedFileCond.CurrentFilePath.IndexOf(".rvt", StringComparison.OrdinalIgnoreCase) >= 0 || linkedFileCond.CurrentFilePath.Contains(".ifc.RVT"))
                        {
                            var linkedFile = new GarbeRen.Revit.Models.LinkedFile();
                            linkedFile.Rules = linkedFileCond.Rule;
                            linkedFile.OriginalFilePath = linkedFileCond.CurrentFilePath;
                            linkedFile.NewFilePath = linkedFileCond.NewFilePath;

                            foreach (var link in RevitLinks)
                                if (link.FilePath == linkedFileCond.CurrentFilePath)
                                {
                                    linkedFile.RevitLinkType = link.RevitLinkType;
                                    break;
                                }

                            // This is a safety check in case the linked file path is different due to environmental variabls or the file path has changed etc.
                            if (linkedFile.RevitLinkType == null)
                                ResolveRevitLinkTypeByPathOrName(linkedFileCond, linkedFile, RevitLinks);

                            linkedFiles.Add(linkedFile);
                        }
                    }
                }

                // Only the option-level flag controls saving. An option whose conditions all
                // stayed the same saves nothing, even though records were built for it.
                if (anychanges == true)
                {
                    var line = "";
                    // Each list is saved only when it has entries, so an option with only CAD
                    // paths never calls the Revit save, and the reverse.
                    if (linkedFiles.Count > 0)
                        SettingTools.SaveRevitLinkedFiles(doc, linkedFiles);
                    if (cadLinkedFiles.Count > 0)
                        SettingTools.SaveCADLinkedFiles(doc, cadLinkedFiles);
                    // line stays empty in this method, so nothing is added to the report here.
                    if (string.IsNullOrEmpty(line) == false)
                    {
                        ReportMessages.Add(line);
                        ReportMessages.Add("");
                    }
                }
            }
        }

        /// <summary>
        /// Fallback lookup used when no Revit link's FilePath equals the condition's path exactly.
        /// It compares against each link's resolved absolute path instead. If nothing matches,
        /// linkedFile.RevitLinkType is left null.
        /// </summary>
        static void ResolveRevitLinkTypeByPathOrName(GarbeRen.Revit.Models.LinkedFileOptCond linkedFileCond, GarbeRen.Revit.Models.LinkedFile linkedFile, ObservableCollection<GarbeRen.Revit.Models.RevitLinkModel> RevitLinks)
        {
            GarbeRen.Revit.Logger.LogDebug(string.Concat(nameof(ProjectTools), ".", nameof(ResolveRevitLinkTypeByPathOrName)), null);


            // distinguish absolute vs relative
            bool linkedFilePathIsAbsolute = System.IO.Path.IsPathRooted(linkedFileCond.CurrentFilePath);

            // Overwritten for each link inside the loop. It holds only the path of the link being
            // checked.
            string strLinkedFilePath = "";

            foreach (var revitlinktype in RevitLinks)
            {
                // Links that are not external file references have no path to compare, so they are
                // skipped.
                if (!revitlinktype.RevitLinkType.IsExternalFileReference())
                    continue;

                // The absolute path is converted into a readable string so that it can be compared
                // with the stored text path.
                strLinkedFilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(revitlinktype.RevitLinkType.GetExternalFileReference().GetAbsolutePath());

                // if it is an absolute path, match the full path exactly
                if (linkedFilePathIsAbsolute)
                {
                    // A rooted path must equal the link's absolute path exactly, character for
                    // character and case included.
                    if (strLinkedFilePath == linkedFileCond.CurrentFilePath)
                    {
                        linkedFile.RevitLinkType = revitlinktype.RevitLinkType;
                        break;
                    }
                }
                else
                {
                    // A relative path matches any link whose absolute path contains it. Example:
                    // "Links\A.rvt" matches "C:\Proj\Links\A.rvt". The match is case-sensitive,
                    // and the first link in collection order wins.
                    if (strLinkedFilePath.Contains(linkedFileCond.CurrentFilePath))
                    {
                        linkedFile.RevitLinkType = revitlinktype.RevitLinkType;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Rewrites solve-routine rules read from the spec file rather than from the document.
        /// Change lines go to the caller's SolveRoutinesMessages first, then all of that list is
        /// copied into the report.
        /// </summary>
        private static void FindAndReplaceSolveRoutines(ref List<string> ReportMessages, string lspecfile, GarbeRen.Common.Views.FindAndReplace v, List<string> SolveRoutinesMessages)
        {
            GarbeRen.Revit.Logger.LogDebug(string.Concat(nameof(ProjectTools), ".", nameof(FindAndReplaceSolveRoutines)), null);


            ReportMessages.Add("");
            ReportMessages.Add("Solve Routines:");

            // Routines come from the spec file, so changes are written to the spec file, not to
            // the Revit document.
            foreach (var solveroutine in SettingTools.GetSolveRoutines(lspecfile))
            {
                var changed = false;
                var str = solveroutine.Rule;
                // Same padding, lowercasing and replace as the other methods, applied to the
                // routine's single rule.
                var newstr = string.Concat(" ", solveroutine.Rule.ToLower(), " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newstr = newstr.Trim();

                if (solveroutine.Rule.ToLower() != newstr.ToLower())
                {
                    changed = true;
                    solveroutine.Rule = new GarbeRen.Common.Models.OptRule(lspecfile, newstr).GetRuleString();
                    // Unlike the other methods, the change line goes into SolveRoutinesMessages,
                    // and identifies the routine by its GUID.
                    SolveRoutinesMessages.Add(string.Concat(solveroutine.GUID, " : Old = ", str, "    New = ", solveroutine.Rule));
                }

                if (changed == true)
                {
                    var line = "";
                    // Each changed routine is written back to the spec file under its own GUID,
                    // one call per routine.
                    SettingTools.EditSolveRoutine(lspecfile, solveroutine, solveroutine.GUID);
                    if (string.IsNullOrEmpty(line) == false)
                    {
                        SolveRoutinesMessages.Add(line);
                        SolveRoutinesMessages.Add("");
                    }
                }
            }

            // Copies every entry in SolveRoutinesMessages, including anything the caller had
            // already put there, into the report below the "Solve Routines:" heading.
            foreach (var message in SolveRoutinesMessages)
                ReportMessages.Add(message);
        }
    }
}
