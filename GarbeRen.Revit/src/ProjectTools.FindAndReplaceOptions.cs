/*
 * Rewrites stored rule text across a Revit project and its spec file by replacing one substring
 * with another, ignoring case. Each method handles one kind of rule holder: transform, scope box,
 * global parameter, workset and linked-file options, exterior auto-dimension settings, exterior
 * opening auto dims, and solve routines. Each one adds a heading to the shared report list and
 * loads its holders. It lowercases and pads each rule, replaces FindWhat with ReplaceWith, and,
 * when the text differs, stores OptRule.GetRuleString for that text and reports an Old/New line.
 * Holders are saved only when at least one of their rules changed, and save messages or errors go
 * into the same report. Solve routines are read from and written to the spec file rather than the
 * document.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common.Views;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
namespace GarbeRen.Revit;
/// <summary>
/// Revit API utility methods.
/// </summary>
public sealed partial class ProjectTools
{
    #region Private Methods

    /// <summary>
    /// Rewrites the rules of every transform option found in the document, then saves each option
    /// whose conditions changed through OptionTools.SaveTransformOption. The report gets one
    /// Old/New line per changed condition, keyed by the option element's Id.
    /// </summary>
    static void FindAndReplaceTransformOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceTransformOpts)}");
        // The empty entry separates this section from the previous one in the report; the heading
        // is written even when nothing in the section changes.
        ReportMessages.Add("");
        ReportMessages.Add("Transform Options:");
        foreach (var transformOpt in OptionTools.GetTransformOptions(doc))
        {
            // Reset for each option so that an option is saved only for its own changes.
            var transformRuleChanged = false;
            foreach (var cond in transformOpt.Conditions)
            {
                var originalRule = cond.Rule;
                // Padding both ends with a space lets a FindWhat that begins or ends with a space
                // match the rule's first or last word. Example: rule "Width > 36 and Color = Red"
                // with FindWhat "red" and ReplaceWith "blue" becomes " width > 36 and color = red
                // ", then " width > 36 and color = blue ", then is trimmed to "width > 36 and
                // color = blue". Replace is an ordinal substring match, so "red" would also hit
                // inside "reduced". An empty FindWhat makes string.Replace throw
                // ArgumentException.
                var newRule = " " + cond.Rule.ToLower() + " ";
                newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newRule = newRule.Trim();
                // Both sides are compared in lower case, so a rule that differs only in letter
                // case is not counted as changed. Because Trim strips all outer whitespace, an
                // original rule with leading or trailing whitespace compares unequal and is
                // rewritten even without a match.
                if (cond.Rule.ToLower() != newRule.ToLower())
                {
                    transformRuleChanged = true;
                    // The lowercased text is passed with the spec file to OptRule, and whatever
                    // GetRuleString returns is what the condition keeps and what the report shows
                    // as New.
                    cond.Rule = new OptRule(lspecfile, newRule).GetRuleString();
                    ReportMessages.Add($"{transformOpt.Elem.Id} : Old = {originalRule}    New = {cond.Rule}");
                }
            }
            // A single save after all conditions are processed means one save call per option,
            // however many of its conditions changed.
            if (transformRuleChanged)
            {
                var userMessage = "";
                OptionTools.SaveTransformOption(doc, transformOpt, ref userMessage);
                // A non-empty message filled in by the save is copied into the report, followed by
                // a blank line; an empty message adds nothing.
                if (!string.IsNullOrEmpty(userMessage))
                {
                    ReportMessages.Add(userMessage);
                    ReportMessages.Add("");
                }
            }
        }
    }

    /// <summary>
    /// Applies the same rewrite as FindAndReplaceTransformOpts to scope box options. Report lines
    /// are keyed by the scope box element's Id, and each changed option is saved through
    /// OptionTools.SaveScopeBoxOption.
    /// </summary>
    static void FindAndReplaceScopeBoxOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceScopeBoxOpts)}");
        ReportMessages.Add("");
        ReportMessages.Add("Scope Box Options:");
        foreach (var scopeBoxOption in OptionTools.GetScopeBoxOptions(doc))
        {
            var el = scopeBoxOption.ScopeBox;
            var scopeBoxRuleChanged = false;
            foreach (var cond in scopeBoxOption.Conditions)
            {
                var originalRule = cond.Rule;
                var newRule = " " + cond.Rule.ToLower() + " ";
                newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newRule = newRule.Trim();
                if (cond.Rule.ToLower() != newRule.ToLower())
                {
                    scopeBoxRuleChanged = true;
                    cond.Rule = new OptRule(lspecfile, newRule).GetRuleString();
                    ReportMessages.Add($"{scopeBoxOption.ScopeBox.Id} : Old = {originalRule}    New = {cond.Rule}");
                }
            }
            if (scopeBoxRuleChanged)
            {
                var userMessage = "";
                OptionTools.SaveScopeBoxOption(doc, scopeBoxOption, ref userMessage);
                if (!string.IsNullOrEmpty(userMessage))
                {
                    ReportMessages.Add(userMessage);
                    ReportMessages.Add("");
                }
            }
        }
    }

    /// <summary>
    /// Applies the same rewrite to global parameter options. The save here takes no message
    /// argument, so failures are caught as exceptions instead.
    /// </summary>
    static void FindAndReplaceGlobalParameterOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceGlobalParameterOpts)}");
        ReportMessages.Add("");
        ReportMessages.Add("Global Parameter Options:");
        foreach (var gParamOpt in OptionTools.GetGlobalParameterOptions(doc))
        {
            var globalParameterRuleChanged = false;
            foreach (var cond in gParamOpt.Conditions)
            {
                var originalRule = cond.Rule;
                var newRule = " " + cond.Rule.ToLower() + " ";
                newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newRule = newRule.Trim();
                if (cond.Rule.ToLower() != newRule.ToLower())
                {
                    globalParameterRuleChanged = true;
                    cond.Rule = new OptRule(lspecfile, newRule).GetRuleString();
                    ReportMessages.Add($"{gParamOpt.Elem.Id} : Old = {originalRule}    New = {cond.Rule}");
                }
            }
            if (globalParameterRuleChanged)
            {
                // An exception while saving one option is reported as an **ERROR** line and
                // logged. The loop then moves on to the next option, so one failing save does not
                // stop the rest.
                try
                {
                    OptionTools.SaveGlobalParameterOption(doc, gParamOpt);
                }
                catch (Exception ex)
                {
                    ReportMessages.Add($"**ERROR**: {ex.Message}");
                    ReportMessages.Add("");
                    Logger.LogError("FindAndReplaceGlobalParameterOpts", ex);
                }
            }
        }
    }

    /// <summary>
    /// Rewrites the hide-overall rules of the exterior auto-dimension settings in two stages. The
    /// project-wide settings are handled and saved first, then the per-view settings in every view
    /// group are handled and saved together. Each stage has its own change flag and save call.
    /// </summary>
    static void FindAndReplaceExtAutoDimSettings(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceExtAutoDimSettings)}");
        ReportMessages.Add("");
        ReportMessages.Add("Exterior Auto Dimension Settings:");

        //Project
        var projSettings = SettingTools.GetProjectAutoDimSpacing(doc);
        var autoDimSettingChanged = false;

        // A direction's rule is only touched when its Hide flag is set and the rule is non-empty;
        // a rule kept under a cleared flag is left alone even if it contains FindWhat. The same
        // test and rewrite repeat below for back, left and right.
        if (projSettings.HideFrontOverall)
        {
            if (!string.IsNullOrEmpty(projSettings.HideFrontOverallRule))
            {
                var originalRule = projSettings.HideFrontOverallRule;
                var newRule = " " + projSettings.HideFrontOverallRule.ToLower() + " ";
                newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newRule = newRule.Trim();
                if (projSettings.HideFrontOverallRule.ToLower() != newRule.ToLower())
                {
                    autoDimSettingChanged = true;
                    projSettings.HideFrontOverallRule = new OptRule(lspecfile, newRule).GetRuleString();
                    ReportMessages.Add($"Project: Hide Front Overall : Old = {originalRule}    New = {projSettings.HideFrontOverallRule}");
                }
            }
        }

        if (projSettings.HideBackOverall)
        {
            if (!string.IsNullOrEmpty(projSettings.HideBackOverallRule))
            {
                var originalRule = projSettings.HideBackOverallRule;
                var newRule = " " + projSettings.HideBackOverallRule.ToLower() + " ";
                newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newRule = newRule.Trim();
                if (projSettings.HideBackOverallRule.ToLower() != newRule.ToLower())
                {
                    autoDimSettingChanged = true;
                    projSettings.HideBackOverallRule = new OptRule(lspecfile, newRule).GetRuleString();
                    ReportMessages.Add($"Project: Hide Back Overall : Old = {originalRule}    New = {projSettings.HideBackOverallRule}");
                }
            }
        }

        if (projSettings.HideLeftOverall)
        {
            if (!string.IsNullOrEmpty(projSettings.HideLeftOverallRule))
            {
                var originalRule = projSettings.HideLeftOverallRule;
                var newRule = " " + projSettings.HideLeftOverallRule.ToLower() + " ";
                newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newRule = newRule.Trim();
                if (projSettings.HideLeftOverallRule.ToLower() != newRule.ToLower())
                {
                    autoDimSettingChanged = true;
                    projSettings.HideLeftOverallRule = new OptRule(lspecfile, newRule).GetRuleString();
                    ReportMessages.Add($"Project: Hide Left Overall : Old = {originalRule}    New = {projSettings.HideLeftOverallRule}");
                }
            }
        }

        if (projSettings.HideRightOverall)
        {
            if (!string.IsNullOrEmpty(projSettings.HideRightOverallRule))
            {
                var originalRule = projSettings.HideRightOverallRule;
                var newRule = " " + projSettings.HideRightOverallRule.ToLower() + " ";
                newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newRule = newRule.Trim();
                if (projSettings.HideRightOverallRule.ToLower() != newRule.ToLower())
                {
                    autoDimSettingChanged = true;
                    projSettings.HideRightOverallRule = new OptRule(lspecfile, newRule).GetRuleString();
                    ReportMessages.Add($"Project: Hide Right Overall : Old = {originalRule}    New = {projSettings.HideRightOverallRule}");
                }
            }
        }
        // The project settings object is saved once, covering all four directions.
        if (autoDimSettingChanged)
            SettingTools.SaveProjectAutoDimSpacing(doc, projSettings);

        //View Groups
        autoDimSettingChanged = false;
        // The flag was reset just above so that project changes do not trigger a save of the view
        // groups. View groups are read using both the spec file and the document.
        var viewGroups = SettingTools.GetExtAutoDimViewGroups(lspecfile, doc);
        foreach (var viewGroup in viewGroups)
        {
            foreach (var viewSettings in viewGroup.Views)
            {
                // Only checked views are processed; a null IsChecked counts as unchecked through
                // GetValueOrDefault. Report lines for views start with the view's name in place of
                // the "Project" prefix.
                if (viewSettings.IsChecked.GetValueOrDefault())
                {
                    if (viewSettings.AutoDimSpacing.HideFrontOverall)
                    {
                        if (!string.IsNullOrEmpty(viewSettings.AutoDimSpacing.HideFrontOverallRule))
                        {
                            var originalRule = viewSettings.AutoDimSpacing.HideFrontOverallRule;
                            var newRule = " " + viewSettings.AutoDimSpacing.HideFrontOverallRule.ToLower() + " ";
                            newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                            newRule = newRule.Trim();
                            if (viewSettings.AutoDimSpacing.HideFrontOverallRule.ToLower() != newRule.ToLower())
                            {
                                autoDimSettingChanged = true;
                                viewSettings.AutoDimSpacing.HideFrontOverallRule = new OptRule(lspecfile, newRule).GetRuleString();
                                ReportMessages.Add($"{viewSettings.View.Name}: Hide Front Overall : Old = {originalRule}    New = {viewSettings.AutoDimSpacing.HideFrontOverallRule}");
                            }
                        }
                    }

                    if (viewSettings.AutoDimSpacing.HideBackOverall)
                    {
                        if (!string.IsNullOrEmpty(viewSettings.AutoDimSpacing.HideBackOverallRule))
                        {
                            var originalRule = viewSettings.AutoDimSpacing.HideBackOverallRule;
                            var newRule = " " + viewSettings.AutoDimSpacing.HideBackOverallRule.ToLower() + " ";
                            newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                            newRule = newRule.Trim();
                            if (viewSettings.AutoDimSpacing.HideBackOverallRule.ToLower() != newRule.ToLower())
                            {
                                autoDimSettingChanged = true;
                                viewSettings.AutoDimSpacing.HideBackOverallRule = new OptRule(lspecfile, newRule).GetRuleString();
                                ReportMessages.Add($"{viewSettings.View.Name}: Hide Back Overall : Old = {originalRule}    New = {viewSettings.AutoDimSpacing.HideBackOverallRule}");
                            }
                        }
                    }

                    if (viewSettings.AutoDimSpacing.HideLeftOverall)
                    {
                        if (!string.IsNullOrEmpty(viewSettings.AutoDimSpacing.HideLeftOverallRule))
                        {
                            var originalRule = viewSettings.AutoDimSpacing.HideLeftOverallRule;
                            var newRule = " " + viewSettings.AutoDimSpacing.HideLeftOverallRule.ToLower() + " ";
                            newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                            newRule = newRule.Trim();
                            if (viewSettings.AutoDimSpacing.HideLeftOverallRule.ToLower() != newRule.ToLower())
                            {
                                autoDimSettingChanged = true;
                                viewSettings.AutoDimSpacing.HideLeftOverallRule = new OptRule(lspecfile, newRule).GetRuleString();
                                ReportMessages.Add($"{viewSettings.View.Name}: Hide Left Overall : Old = {originalRule}    New = {viewSettings.AutoDimSpacing.HideLeftOverallRule}");
                            }
                        }
                    }

                    if (viewSettings.AutoDimSpacing.HideRightOverall)
                    {
                        if (!string.IsNullOrEmpty(viewSettings.AutoDimSpacing.HideRightOverallRule))
                        {
                            var originalRule = viewSettings.AutoDimSpacing.HideRightOverallRule;
                            var newRule = " " + viewSettings.AutoDimSpacing.HideRightOverallRule.ToLower() + " ";
                            newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                            newRule = newRule.Trim();
                            if (viewSettings.AutoDimSpacing.HideRightOverallRule.ToLower() != newRule.ToLower())
                            {
                                autoDimSettingChanged = true;
                                viewSettings.AutoDimSpacing.HideRightOverallRule = new OptRule(lspecfile, newRule).GetRuleString();
                                ReportMessages.Add($"{viewSettings.View.Name}: Hide Right Overall : Old = {originalRule}    New = {viewSettings.AutoDimSpacing.HideRightOverallRule}");
                            }
                        }
                    }
                }
            }
        }
        // When any checked view changed, the whole viewGroups collection, including unchanged and
        // unchecked views, goes to a single save call.
        if (autoDimSettingChanged)
            SettingTools.SaveViewExtAutoDimSettings(doc, viewGroups);
    }

    /// <summary>
    /// Applies the same per-condition rewrite to the exterior opening auto dims returned by
    /// AutoDimTools, saving each changed one through OptionTools.SaveExtOpeningAutoDim.
    /// </summary>
    static void FindAndReplaceAutoDims(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceAutoDims)}");
        ReportMessages.Add("");
        ReportMessages.Add("Exterior Auto Dimensions:");
        foreach (var autoDim in AutoDimTools.GetExtOpeningAutoDims(doc))
        {
            var autoDimRuleChanged = false;
            foreach (var cond in autoDim.Conditions)
            {
                var originalRule = cond.Rule;
                var newRule = " " + cond.Rule.ToLower() + " ";
                newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newRule = newRule.Trim();
                if (cond.Rule.ToLower() != newRule.ToLower())
                {
                    autoDimRuleChanged = true;
                    cond.Rule = new OptRule(lspecfile, newRule).GetRuleString();
                    ReportMessages.Add($"{autoDim.Elem.Id} : Old = {originalRule}    New = {cond.Rule}");
                }
            }
            if (autoDimRuleChanged)
            {
                var userMessage = "";
                OptionTools.SaveExtOpeningAutoDim(doc, autoDim, ref userMessage);
                if (!string.IsNullOrEmpty(userMessage))
                {
                    ReportMessages.Add(userMessage);
                    ReportMessages.Add("");
                }
            }
        }
    }

    /// <summary>
    /// Each workset carries a single rule rather than a list of conditions, so the rewrite works on
    /// the workset items directly.
    /// </summary>
    static void FindAndReplaceWorkSetOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceWorkSetOpts)}");
        ReportMessages.Add("");
        ReportMessages.Add("Workset Options:");
        var worksets = GetWorksets(doc);
        // One flag covers all worksets: if any rule changes, the whole list, unchanged worksets
        // included, is passed to SaveWorksetOptions in one call after the loop.
        var worksetRuleChanged = false;
        foreach (var workset in worksets)
        {
            var originalRule = workset.Rule;
            var newRule = " " + workset.Rule.ToLower() + " ";
            newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
            newRule = newRule.Trim();
            if (workset.Rule.ToLower() != newRule.ToLower())
            {
                worksetRuleChanged = true;
                workset.Rule = new OptRule(lspecfile, newRule).GetRuleString();
                ReportMessages.Add($"{workset.Workset.Name} : Old = {originalRule}    New = {workset.Rule}");
            }
        }
        if (worksetRuleChanged)
        {
            var userMessage = "";
            OptionTools.SaveWorksetOptions(doc, worksets, ref userMessage);
            if (!string.IsNullOrEmpty(userMessage))
            {
                ReportMessages.Add(userMessage);
                ReportMessages.Add("");
            }
        }
    }

    /// <summary>
    /// Rewrites linked-file option rules and rebuilds, for each option, the Revit and CAD link
    /// entries that are saved through SettingTools. Each condition becomes a CADLinkedFile, a
    /// LinkedFile, both or neither, depending on the extension in its current path. Each entry
    /// carries the condition's rule and its current and new paths, with a link type looked up among
    /// the document's links.
    /// </summary>
    static void FindAndReplaceLinkedFileOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceLinkedFileOpts)}");
        ReportMessages.Add("");
        ReportMessages.Add("Linked File Options:");
        foreach (var linkedFileOpt in OptionTools.GetLinkedFileOptions(doc))
        {
            var linkedFileOptRuleChanged = false;
            // The Revit and CAD links are read from the document again for each option. All four
            // collections start empty for each option, so a save only ever carries that option's
            // conditions.
            var RevitLinks = new ObservableCollection<RevitLinkModel>(GetRevitLinks(doc));
            var linkedFileList = new List<LinkedFile>();
            var cadLinkedFileList = new List<CADLinkedFile>();
            var CADLinks = new ObservableCollection<CADLinkModel>(GetCADLinks(doc));

            // Every condition is turned into list entries whether it changed or not, so the save
            // for a changed option receives all of its conditions rather than only the rewritten
            // ones.
            foreach (var cond in linkedFileOpt.Conditions)
            {
                var originalRule = cond.Rule;
                var newRule = " " + cond.Rule.ToLower() + " ";
                newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newRule = newRule.Trim();
                if (cond.Rule.ToLower() != newRule.ToLower())
                {
                    linkedFileOptRuleChanged = true;
                    cond.Rule = new OptRule(lspecfile, newRule).GetRuleString();
                    ReportMessages.Add($"{linkedFileOpt.Elem.Id} : Old = {originalRule}    New = {cond.Rule}");

                    // The path tests are substring tests that ignore case. A path holding both ".dwg"
                    // and ".rvt" goes into both lists.
                    if (cond.CurrentFilePath.IndexOf(".dwg", StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        var cadLinkedFile = new CADLinkedFile();
                        cadLinkedFile.Rules = cond.Rule;
                        cadLinkedFile.OriginalFilePath = cond.CurrentFilePath;
                        cadLinkedFile.NewFilePath = cond.NewFilePath;
                        // The CAD link type comes from the first CAD link whose FilePath equals
                        // the condition's path, using exact, case-sensitive string equality. With
                        // no match, CADLinkType is left unset and no fallback is tried.
                        foreach (var CADLink in CADLinks)
                        {
                            if (CADLink.FilePath == cond.CurrentFilePath)
                            {
                                cadLinkedFile.CADLinkType = CADLink.CADLinkType;
                                break;
                            }
                        }
                        cadLinkedFileList.Add(cadLinkedFile);
                    }

                    if (cond.CurrentFilePath.IndexOf(".rvt", StringComparison.OrdinalIgnoreCase) >= 0 || cond.CurrentFilePath.Contains(".ifc.RVT"))
                    {
                        var linkedFile = new LinkedFile();
                        linkedFile.Rules = cond.Rule;
                        linkedFile.OriginalFilePath = cond.CurrentFilePath;
                        linkedFile.NewFilePath = cond.NewFilePath;
                        foreach (var RevitLink in RevitLinks)
                        {
                            if (RevitLink.FilePath == cond.CurrentFilePath)
                            {
                                linkedFile.RevitLinkType = RevitLink.RevitLinkType;
                                break;
                            }
                        }
                        // When no Revit link matched the path exactly,
                        // ResolveRevitLinkTypeByPathOrName tries again against each link type's
                        // external file reference, and it may still leave RevitLinkType null.
                        if (linkedFile.RevitLinkType == null)
                        {
                            ResolveRevitLinkTypeByPathOrName(cond, linkedFile, RevitLinks);
                        }
                        linkedFileList.Add(linkedFile);
                    }
                }
                else
                {
                    // Unchanged conditions go through the same steps as the changed branch above,
                    // keeping the rule as it was.
                    if (cond.CurrentFilePath.IndexOf(".dwg", StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        var cadLinkedFile = new CADLinkedFile();
                        cadLinkedFile.Rules = cond.Rule;
                        cadLinkedFile.OriginalFilePath = cond.CurrentFilePath;
                        cadLinkedFile.NewFilePath = cond.NewFilePath;
                        foreach (var CADLink in CADLinks)
                        {
                            if (CADLink.FilePath == cond.CurrentFilePath)
                            {
                                cadLinkedFile.CADLinkType = CADLink.CADLinkType;
                                break;
                            }
                        }
                        cadLinkedFileList.Add(cadLinkedFile);
                    }

                    if (cond.CurrentFilePath.IndexOf(".rvt", StringComparison.OrdinalIgnoreCase) >= 0 || cond.CurrentFilePath.Contains(".ifc.RVT"))
                    {
                        var linkedFile = new LinkedFile();
                        linkedFile.Rules = cond.Rule;
                        linkedFile.OriginalFilePath = cond.CurrentFilePath;
                        linkedFile.NewFilePath = cond.NewFilePath;
                        foreach (var RevitLink in RevitLinks)
                        {
                            if (RevitLink.FilePath == cond.CurrentFilePath)
                            {
                                linkedFile.RevitLinkType = RevitLink.RevitLinkType;
                                break;
                            }
                        }
                        if (linkedFile.RevitLinkType == null)
                        {
                            ResolveRevitLinkTypeByPathOrName(cond, linkedFile, RevitLinks);
                        }
                        linkedFileList.Add(linkedFile);
                    }
                }
            }
            // Nothing is saved for an option unless one of its rules changed. In that case each
            // non-empty list gets its own save call, Revit links before CAD links.
            if (linkedFileOptRuleChanged)
            {
                var userMessage = "";
                if (linkedFileList.Count > 0)
                {
                    SettingTools.SaveRevitLinkedFiles(doc, linkedFileList);
                }
                if (cadLinkedFileList.Count > 0)
                {
                    SettingTools.SaveCADLinkedFiles(doc, cadLinkedFileList);
                }
                if (!string.IsNullOrEmpty(userMessage))
                {
                    ReportMessages.Add(userMessage);
                    ReportMessages.Add("");
                }
            }
        }
    }

    /// <summary>
    /// Sets linkedFile.RevitLinkType from the first Revit link whose external file reference path
    /// matches the condition's current path, and leaves it unchanged when none does. A rooted path
    /// must equal the link's absolute path exactly. An unrooted one such as "Site.rvt" matches any
    /// link path containing that text, so when several links contain it, the earliest in RevitLinks
    /// order wins.
    /// </summary>
    static void ResolveRevitLinkTypeByPathOrName(LinkedFileOptCond linkedFileCond, LinkedFile linkedFile, ObservableCollection<RevitLinkModel> RevitLinks)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(ResolveRevitLinkTypeByPathOrName)}");

        //Determine File Path should be checked for Equality (rooted file path) else
        //Check if File Path contains File Name (unrooted file name)
        bool useEqualityTest = Path.IsPathRooted(linkedFileCond.CurrentFilePath);

        //Try using RevitLink FilePath to parse RevitLinkType
        foreach (var RevitLink in RevitLinks)
        {
            // Link types that are not external file references have no path to compare, so they
            // are skipped.
            if (!RevitLink.RevitLinkType.IsExternalFileReference())
            {
                continue;
            }

            // The path comes from the link type's external file reference, converted from a
            // ModelPath to its user-visible string. The caller already compared against
            // RevitLinkModel.FilePath, which is a different source.
            string LinkFilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(
                RevitLink.RevitLinkType.GetExternalFileReference().GetAbsolutePath());

            // Both the equality and the containment test are ordinal and case-sensitive, so paths
            // that differ only in letter case do not match.
            if (useEqualityTest)
            {
                if (LinkFilePath == linkedFileCond.CurrentFilePath)
                {
                    linkedFile.RevitLinkType = RevitLink.RevitLinkType;
                    break;
                }
                continue;
            }

            if (LinkFilePath.Contains(linkedFileCond.CurrentFilePath))
            {
                linkedFile.RevitLinkType = RevitLink.RevitLinkType;
                break;
            }
        }
    }

    /// <summary>
    /// Rewrites solve routine rules, which are read from and written back to the spec file with no
    /// document involved. Changed lines are collected in the caller's SolveRoutinesMessages list
    /// and copied into the report only after the loop.
    /// </summary>
    static void FindAndReplaceSolveRoutines(ref List<string> ReportMessages, string lspecfile, FindAndReplace v, List<string> SolveRoutinesMessages)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceSolveRoutines)}");
        ReportMessages.Add("");
        ReportMessages.Add("Solve Routines:");
        foreach (var solveroute in SettingTools.GetSolveRoutines(lspecfile))
        {
            var currentRuleChanged = false;
            var originalRule = solveroute.Rule;
            var newRule = " " + solveroute.Rule.ToLower() + " ";
            newRule = newRule.Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
            newRule = newRule.Trim();
            if (solveroute.Rule.ToLower() != newRule.ToLower())
            {
                currentRuleChanged = true;
                solveroute.Rule = new OptRule(lspecfile, newRule).GetRuleString();
                SolveRoutinesMessages.Add($"{solveroute.GUID} : Old = {originalRule}    New = {solveroute.Rule}");
            }

            if (currentRuleChanged)
            {
                var userMessage = "";
                // Each changed routine is written back at once, identified by its GUID, rather
                // than in one batch after the loop.
                SettingTools.EditSolveRoutine(lspecfile, solveroute, solveroute.GUID);

                if (!string.IsNullOrEmpty(userMessage))
                {
                    SolveRoutinesMessages.Add(userMessage);
                    SolveRoutinesMessages.Add("");
                }
            }
        }
        // Every entry in SolveRoutinesMessages is copied, including any the caller added before
        // this call, so they all appear after the heading in their original order.
        foreach (var mes in SolveRoutinesMessages)
        {
            ReportMessages.Add(mes);
        }
    }
    #endregion
}
