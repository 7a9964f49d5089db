/*
 * Counts option rules in a Revit document that fail validation against an XML spec file, and runs
 * a find-and-replace over option rules across the project files listed in that spec and the
 * starting document. FindReplaceOptionRules shows a dialog, then visits each listed file and
 * finally the starting document. For each, it runs per-category helpers inside one transaction
 * group and appends that document's section to a shared report file. Each helper pads a lowercased
 * rule with spaces, replaces, trims, and rebuilds changed rules through OptRule before saving.
 * Document identity, either the local path or the cloud model GUID, decides which files are
 * skipped and when control returns to the starting document.
 */
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.CodeDom;
using System.IO;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using System.Windows;
using GarbeRen.Common.Views;
using System.Windows.Interop;
using System.Linq;

namespace GarbeRen.Revit;

public static partial class ProjectTools
{
    /// <summary>
    /// Loads the spec XML once, then validates every rule in each option category against it. A
    /// null RulePart from ValidRule means the rule passed, and any non-null result adds one error.
    /// Property conditions have extra parameter checks. Returns 0 when nothing fails.
    /// </summary>
    public static int GetOptionRuleErrorCount(Document doc, string _lspecfile)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetOptionRuleErrorCount)}");
        int result;

        //Gets current lspec file
        var lspecXDocument = GarbeRenXml.GetXdoc(_lspecfile);
        // Running total where each failing rule or condition adds exactly one, so an option with
        // three bad conditions contributes 3.
        int ruleErrorCount = 0;

        // Fetch all available option values
        List<ObjectOpt> oos = new List<ObjectOpt>();

        // Object Options
        foreach (var oo in OptionTools.GetObjectOptions(doc))
        {
            // Object options carry a single Rule each, so there is one validation per option
            // rather than one per condition.
            var objRule = new OptRule(lspecXDocument, oo.Rule);
            RulePart rt = objRule.ValidRule(lspecXDocument);
            if (rt != null)
            {
                ruleErrorCount += 1;
            }
        }


        // Property Options
        List<PropertyOpt> pos = new List<PropertyOpt>();
        // Property options are collected in All mode, and each of their conditions is counted
        // separately.
        foreach (var po in OptionTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All))
        {
            foreach (var poc in po.Conditions)
            {
                OptRule objRule = new OptRule(lspecXDocument, poc.Rule);
                RulePart rt = objRule.ValidRule(lspecXDocument);
                // A condition with no ParameterId counts as an error even if its rule is valid.
                // The short-circuit means ParameterId.Value below is only read when it is
                // non-null.
                if ((rt != null) || (poc.ParameterId == null))
                {
                    ruleErrorCount += 1;
                }
                else
                {
                    // ParameterId's value is cast to BuiltInParameter to look the parameter up on
                    // the option's element; a parameter the element lacks counts as one error.
                    var param = po.Elem.get_Parameter((BuiltInParameter)poc.ParameterId.Value);
                    if (param == null)
                    {
                        ruleErrorCount += 1;
                    }
                    else
                    {
                        // Only ElementId-stored parameters need a target element, and a null or
                        // InvalidElementId target counts as one error. Other storage types pass
                        // once the parameter exists.
                        if (param.StorageType == StorageType.ElementId)
                        {
                            if (poc.ElementId == null || poc.ElementId == ElementId.InvalidElementId)
                            {
                                ruleErrorCount += 1;
                            }
                        }
                    }
                }
            }
        }

        // Text Options
        List<TextOpt> tos = new List<TextOpt>();
        // Text, transform, linked-file, scope-box, global-parameter and exterior-opening auto-dim
        // options below follow the same pattern: one validation per condition and one error per
        // non-null RulePart.
        foreach (var to in OptionTools.GetTextOptions(doc))
        {
            foreach (var toc in to.Conditions)
            {
                OptRule objRule = new OptRule(lspecXDocument, toc.Rule);
                RulePart rt = objRule.ValidRule(lspecXDocument);
                if (rt != null)
                {
                    ruleErrorCount += 1;
                }
            }
        }

        // Transform Options
        List<TransformOpt> tro = new List<TransformOpt>();
        foreach (var t in OptionTools.GetTransformOptions(doc))
        {
            foreach (var tc in t.Conditions)
            {
                OptRule objRule = new OptRule(lspecXDocument, tc.Rule);
                RulePart rt = objRule.ValidRule(lspecXDocument);
                if (rt != null)
                {
                    ruleErrorCount += 1;
                }
            }
        }

        // Linked File Options
        List<LinkedFileOpt> lfos = new List<LinkedFileOpt>();
        foreach (var linkedFileOpt in OptionTools.GetLinkedFileOptions(doc))
        {
            foreach (var linkedFileOptCond in linkedFileOpt.Conditions)
            {
                OptRule lfoRule = new OptRule(lspecXDocument, linkedFileOptCond.Rule);
                RulePart rt = lfoRule.ValidRule(lspecXDocument);
                if (rt != null)
                {
                    ruleErrorCount += 1;
                }
            }
        }

        // Scope Box Options
        foreach (var sbOpt in OptionTools.GetScopeBoxOptions(doc, null, null, null))
        {
            foreach (var sbOptCond in sbOpt.Conditions)
            {
                OptRule sbRule = new OptRule(lspecXDocument, sbOptCond.Rule);
                RulePart rt = sbRule.ValidRule(lspecXDocument);
                if (rt != null)
                {
                    ruleErrorCount += 1;
                }
            }

        }

        // Rule-based Global Parameter Values
        foreach (var gParamOpt in OptionTools.GetGlobalParameterOptions(doc))
        {
            foreach (var gParamOptCond in gParamOpt.Conditions)
            {
                OptRule gparamRule = new OptRule(lspecXDocument, gParamOptCond.Rule);
                RulePart rt = gparamRule.ValidRule(lspecXDocument);
                if (rt != null)
                {
                    ruleErrorCount += 1;
                }
            }

        }

        // Exterior Opening Auto Dimension Options
        List<ExtOpeningAutoDim> eadinos = new List<ExtOpeningAutoDim>();
        foreach (var eadino in Revit.AutoDimTools.GetExtOpeningAutoDims(doc))
        {
            foreach (var eadinoc in eadino.Conditions)
            {
                OptRule objRule = new OptRule(lspecXDocument, eadinoc.Rule);
                RulePart rt = objRule.ValidRule(lspecXDocument);
                if (rt != null)
                {
                    ruleErrorCount += 1;
                }
            }
        }

        // Workset Options
        List<WorksetModel> workSets = GetWorksets(doc);
        // Only worksets with a non-empty Rule are validated, so worksets without a rule never add
        // to the count.
        var wsms = workSets.Where(wsm => !String.IsNullOrEmpty(wsm.Rule));
        foreach (var wsm in wsms)
        {
            FilteredElementCollector worksetCol = new FilteredElementCollector(doc);
            // The false argument keeps the filter non-inverted, so the collector gathers elements
            // that belong to this workset.
            ElementWorksetFilter worksetFilter = new ElementWorksetFilter(wsm.Workset.Id,false);
            var elementsInWorkSet = worksetCol.WherePasses(worksetFilter).ToElements();
            bool bElementFound = false;
            OptRule objRule = new OptRule(lspecXDocument, wsm.Rule);
            RulePart rt = objRule.ValidRule(lspecXDocument);
            if (rt != null)
            {
                ruleErrorCount += 1;
            }
        }

        // Example: one bad object rule plus a property condition with no ParameterId gives 2.
        result = ruleErrorCount;
        return result;
    }

    /// <summary>
    /// Returns the document's PathName for local files and the cloud model GUID for cloud models.
    /// FindReplaceOptionRules uses this string to tell documents apart while it switches between
    /// them.
    /// </summary>
    public static string GetIdentityOfRevitDocument(Autodesk.Revit.DB.Document doc)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetIdentityOfRevitDocument)}");
        string result = doc.PathName;

        if (doc.IsModelInCloud)
        {
            result = doc.GetCloudModelPath().GetModelGUID().ToString();
        }

        return result;
    }

    /// <summary>
    /// Shows the find-and-replace dialog owned by the Revit window and, if the user confirms, edits
    /// option rules in each listed project file and then in the starting document. Each document is
    /// saved and closed after its pass, and report sections are appended to one text file in the
    /// project directory.
    /// </summary>
    public static void FindReplaceOptionRules(UIApplication uiapp, String _find = "", String _replace = "")
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindReplaceOptionRules)}");
        Document doc = uiapp.ActiveUIDocument.Document;
        // Captured before any other document is activated, because the active document changes
        // during the loop. Later comparisons against this value detect the starting document.
        string docIdentity = GetIdentityOfRevitDocument(doc);
        ModelPath cloudModelPath = null;
        if (doc.IsModelInCloud)
        {
            // Kept so the starting cloud document can be reopened with the cloud overload of
            // OpenAndActivateDocument; it stays null for local files.
            cloudModelPath = doc.GetCloudModelPath();
        }
        string lspecfile = GarbeRenDefaults.GetGarbeRenXML(doc);
        List<RevitProjectFile> projectFiles = GarbeRenXml.GetRevitProjectFiles(lspecfile);

        FindAndReplace v = new FindAndReplace();
        // Only non-empty arguments prefill the dialog, so calling with the defaults leaves its own
        // initial values.
        if (string.IsNullOrEmpty(_find) == false)
        {
            v.FindWhat = _find;
        }

        if (string.IsNullOrEmpty(_replace) == false)
        {
            v.ReplaceWith = _replace;
        }

        var helper = new System.Windows.Interop.WindowInteropHelper(v);
        // Owning the dialog by Revit's main window handle keeps it in front of Revit while modal.
        helper.Owner = uiapp.MainWindowHandle;

        if (v.ShowDialog() == true)
        {
            // Both terms get one space on each side to match the padding the helpers add around
            // each rule, so only whole space-separated tokens match. Example: find "lot" becomes "
            // lot ". In " lot1 and lot ", only the final token matches, and "lot1" is untouched.
            v.FindWhat = " " + v.FindWhat + " ";
            v.ReplaceWith = " " + v.ReplaceWith + " ";
            long i = 0;
            List<string> solveTypes = new List<string>();
            List<string> solveTypesMsgs = new List<string>();
            string projDir = GarbeRenDefaults.GetProjectDir(doc).ToString();
            // One report file serves the whole run, and each document's pass appends to it. The
            // name carries the padded terms and the start time.
            string FindReplaceReport = projDir + @"\Find and Replace Report (Find " + v.FindWhat + ", Replace " + v.ReplaceWith + ") " + (DateTime.Now.ToString("M-dd-yy HH-mm-ss") + ".txt");

            // The loop runs Count + 1 passes. Indexes below Count are listed files, and the extra
            // pass at i == Count reopens the starting document so it is processed last. With 2
            // files, passes 0 and 1 handle files and pass 2 handles the original.
            while (i <= projectFiles.Count)
            {
                List<string> ReportMessages;
                if (i < projectFiles.Count)
                {
                    RevitProjectFile projectFile = projectFiles[(int)i];
                    bool skip = false;
                    try
                    {
                        if (projectFile.IsCloudModel == true)
                        {
                            // Cloud entries rebuild a model path from the stored project and model
                            // GUIDs in the US cloud region.
                            ModelPath remoteOpenPath = ModelPathUtils.ConvertCloudGUIDsToCloudPath(ModelPathUtils.CloudRegionUS, new Guid(projectFile.RevitProjectGuid), new Guid(projectFile.RevitModelGuid));

                            uiapp.OpenAndActivateDocument(remoteOpenPath, new OpenOptions(), false, new OpenFromCloudCallback());
                        }
                        else
                        {
                            // Local entries are resolved as the project directory plus FileName
                            // plus ".rvt".
                            uiapp.OpenAndActivateDocument(projDir + @"\" + projectFile.FileName + ".rvt");
                        }
                        // All helpers below work on doc, so it must point at the newly activated
                        // document.
                        doc = uiapp.ActiveUIDocument.Document;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                        // A file that fails to open is logged and skipped rather than ending the
                        // whole run.
                        skip = true;
                    }

                    // A listed file that is the starting document is skipped here. It is handled
                    // in the final pass, so it is not edited twice.
                    if (!skip && string.Compare(GetIdentityOfRevitDocument(doc), docIdentity, false) == 0)
                    {
                        skip = true;
                    }

                    if (skip)
                    {
                        // Skipped files still advance the index, otherwise the loop would retry
                        // the same entry forever.
                        i = i + 1;
                        continue;
                    }
                }
                else
                {
                    if (cloudModelPath != null)
                    {
                        // Final pass: the starting document is reactivated through its cloud path,
                        // or by using its identity string as a local path.
                        uiapp.OpenAndActivateDocument(cloudModelPath, new OpenOptions(), false, new OpenFromCloudCallback());
                    }
                    else
                    {
                        uiapp.OpenAndActivateDocument(docIdentity);
                    }
                    doc = uiapp.ActiveUIDocument.Document;
                }

                // A fresh message list per pass keeps each report section limited to the current
                // document.
                ReportMessages = new List<string>();

                // Object Options --------------------------------------------
                using (var trg = new TransactionGroup(doc, "Find and Replace Option Rule"))
                {
                    // The helpers each run their own transactions inside this group, and
                    // Assimilate merges them into a single undo entry named after the group.
                    trg.Start();
                    FindAndReplaceObjectOpts(doc, ref ReportMessages, lspecfile, v);

                    // Property Options --------------------------------------------
                    FindAndReplacePropertyOpts(doc, ref ReportMessages, lspecfile, v);

                    // Batch Property Options --------------------------------------------
                    FindAndReplaceBatchOpts(doc, ref ReportMessages, lspecfile, v);

                    // Text Options --------------------------------------------
                    FindAndReplaceTextOpts(doc, ref ReportMessages, lspecfile, v);

                    // Transform Options --------------------------------------------
                    FindAndReplaceTransformOpts(doc, ref ReportMessages, lspecfile, v);

                    // Scope Box Options ---------------------------------------
                    FindAndReplaceScopeBoxOpts(doc, ref ReportMessages, lspecfile, v);

                    // Global Parameter Options ---------------------------------------
                    FindAndReplaceGlobalParameterOpts(doc, ref ReportMessages, lspecfile, v);

                    //Exteriuor Opening Auto Dimension Settings
                    FindAndReplaceExtAutoDimSettings(doc, ref ReportMessages, lspecfile, v);

                    // Auto-Dims Options ---------------------------------------
                    FindAndReplaceAutoDims(doc, ref ReportMessages, lspecfile, v);

                    // Workset Options ---------------------------------------
                    FindAndReplaceWorkSetOpts(doc, ref ReportMessages, lspecfile, v);

                    // Linked File Options ---------------------------------------
                    FindAndReplaceLinkedFileOpts(doc, ref ReportMessages, lspecfile, v);

                    trg.Assimilate();
                }
                // ----------------------------------------------

                FindAndReplaceSolveRoutines(ref ReportMessages, lspecfile, v, solveTypes);

                // Project Files ---------------------------------------------
                FindAndReplaceProjectFiles(ref ReportMessages, lspecfile, v, projectFiles, solveTypesMsgs);



                // Lot Job / PDF Export Settings -------------------
                FindAndReplaceLotJobPDFExportSettings(doc, ref ReportMessages, lspecfile, v);

                // Print report ** -------------------------------
                try
                {
                    // bLastDoc decides whether a separator is written and whether the user is
                    // offered the report. It is true on the final pass. With exactly one listed
                    // file matching the starting document by cloud GUID or local path, the pass is
                    // also treated as last.
                    bool bLastDoc = false;
                    if (i == projectFiles.Count)
                        bLastDoc = true;
                    if ((projectFiles.Count == 1))
                    {
                        if (cloudModelPath != null && string.Compare(projectFiles[0].RevitModelGuid, cloudModelPath.GetModelGUID().ToString(), false) == 0)
                            bLastDoc = true;
                        if (string.Compare(projDir + @"\" + projectFiles[0].FileName + ".rvt", docIdentity, false) == 0)
                            bLastDoc = true;
                    }
                    WriteFindAndReplaceReport(doc, ref FindReplaceReport, ref ReportMessages, ref v, bLastDoc);
                }
                catch (Exception ex)
                {
                    // A report failure only warns; the rule edits already made in this pass stay
                    // in place.
                    MessageBox.Show("Unable to write the Find and Replace report file. The find and replace operation completed successfully, but the report could not be saved.\r\n\r\nThis may occur if the find or replace text contains special characters.\r\n\r\nError: " + ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    Logger.LogWarning($"{nameof(ProjectTools)}.{nameof(FindReplaceOptionRules)}: Failed to write report. Error: {ex.Message}");
                }

                // The index advances before the switch back, so the next pass moves on to the next
                // listed file.
                i = i + 1;

                // A processed document other than the starting one is saved, the starting document
                // is activated, and only then is the processed one closed, since Revit cannot
                // close the active document. The final pass on the starting document is neither
                // saved nor closed here.
                if (string.Compare(GetIdentityOfRevitDocument(doc), docIdentity, false) != 0)
                {
                    try
                    {
                        doc.Save();

                        if (cloudModelPath != null)
                        {
                            uiapp.OpenAndActivateDocument(cloudModelPath, new OpenOptions(), false, new OpenFromCloudCallback());
                        }
                        else
                        {
                            uiapp.OpenAndActivateDocument(docIdentity);
                        }
                        doc.Close();
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show("An error occurred while trying to close the processing document and activate the original opening document.\r\n Please manually close and save the processing document, then try again.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                        Logger.LogError("FindReplaceOptionRules", ex);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Appends one section per document: a header with path, user, time and the padded terms,
    /// followed by that document's messages. Sections are separated by a star line except after the
    /// last, and only the last call offers to open the file.
    /// </summary>
    private static void WriteFindAndReplaceReport(Document doc, ref String FindReplaceReport, ref List<string> ReportMessages, ref FindAndReplace v, bool lastDocument)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(WriteFindAndReplaceReport)}");
        // AppendText creates the file when it is absent, so the first document's section creates
        // the report.
        using (StreamWriter sw = File.AppendText(FindReplaceReport))
        {
            sw.WriteLine("File = " + doc.PathName);
            sw.WriteLine("User = " + System.Environment.UserName);
            sw.WriteLine("Date = " + DateTime.Now.ToString("M-dd-yy HH-mm-ss"));
            sw.WriteLine("Find what = " + v.FindWhat);
            sw.WriteLine("Replace with = " + v.ReplaceWith);
            sw.WriteLine();

            foreach (string Msg in ReportMessages)
                sw.WriteLine(Msg);

            if (lastDocument == false)
            {
                sw.WriteLine("");
                sw.WriteLine("***********************************");
                sw.WriteLine("");
            }
        }

        if (lastDocument)
        {

            if (System.Windows.MessageBox.Show("Find and Replace complete. Would you like to view the report?", "GarbeRen", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
            {
                // Opens the report with whatever the system associates with .txt files.
                BackwardCompatibleFactory.ProcessStart(FindReplaceReport);
            }
        }
    }

    /// <summary>
    /// Matching is case-insensitive because the rule and both terms are lowercased. Each changed
    /// object option is rebuilt through OptRule, logged with its element id and old and new text,
    /// and saved at once. A non-empty result from the save is added to the report.
    /// </summary>
    private static void FindAndReplaceObjectOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceObjectOpts)}");
        ReportMessages.Add("Object Options:");
        foreach (ObjectOpt OO in OptionTools.GetObjectOptions(doc))
        {
            string sOldRule = OO.Rule;
            // Example: rule "Garage AND Lot" with find " lot " and replace " lot2 " becomes "
            // garage and lot " and then " garage and lot2 ". After trimming, "garage and lot2" is
            // passed to OptRule.
            string sNewRule = (" " + OO.Rule.ToLower() + " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
            sNewRule = sNewRule.Trim();

            // Both sides are compared in lowercase, so a rule whose only difference is letter case
            // is not treated as changed and is not saved.
            if (string.Compare(OO.Rule.ToLower(), sNewRule.ToLower(), false) != 0)
            {
                OO.Rule = new OptRule(lspecfile, sNewRule).GetRuleString();
                ReportMessages.Add(OO.Elem.Id.ToString() + " : Old = " + sOldRule + "    New = " + OO.Rule);

                string result = "";
                OptionTools.SaveObjectOption(doc, OO, ref result);

                if (!string.IsNullOrEmpty(result))
                {
                    ReportMessages.Add(result);
                    ReportMessages.Add("");
                }
            }
        }
    }
    /// <summary>
    /// Same matching as object options, but applied to every condition of each property option. The
    /// option is saved once after all its conditions are processed.
    /// </summary>
    private static void FindAndReplacePropertyOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplacePropertyOpts)}");
        ReportMessages.Add("");
        ReportMessages.Add("Property Options:");
        foreach (PropertyOpt PO in OptionTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All))
        {
            // Set by any changed condition, so options with no match are never saved.
            bool bRuleModified = false;
            foreach (PropertyOptCond POC in PO.Conditions)
            {
                string sOldRule = POC.Rule;
                string sNewRule = (" " + POC.Rule.ToLower() + " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                sNewRule = sNewRule.Trim();

                if (string.Compare(POC.Rule.ToLower(), sNewRule.ToLower(), false) != 0)
                {
                    bRuleModified = true;
                    POC.Rule = new OptRule(lspecfile, sNewRule).GetRuleString();
                    ReportMessages.Add(PO.Elem.Id.ToString() + " : Old = " + sOldRule + "    New = " + POC.Rule);
                }
            }
            if (bRuleModified)
            {
                string result = "";
                OptionTools.SavePropertyOption(doc, PO, ref result);

                if (!string.IsNullOrEmpty(result))
                {
                    ReportMessages.Add(result);
                    ReportMessages.Add("");
                }
            }
        }
    }
    /// <summary>
    /// Batch options wrap a property option plus filters. All of them are prepared for edit before
    /// the conditions are changed. A changed batch option is replaced by deleting and re-adding it.
    /// </summary>
    private static void FindAndReplaceBatchOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceBatchOpts)}");
        ReportMessages.Add("");
        ReportMessages.Add("Batch Property Options:");
        foreach (BatchPropertyOpt BOpt in OptionTools.GetBatchPropertyOptions(doc))
        {
            BOpt.PropertyOpt.PrepareForEdit(doc);
            foreach (BatchPropertyOptFilter filter in BOpt.Filters)
                filter.PrepareForEdit(doc);

            PropertyOpt PO = BOpt.PropertyOpt;
            bool bRuleModified = false;
            foreach (PropertyOptCond POC in PO.Conditions)
            {
                string sOldRule = POC.Rule;
                string sNewRule = (" " + POC.Rule.ToLower() + " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                sNewRule = sNewRule.Trim();
                if (string.Compare(POC.Rule.ToLower(), sNewRule.ToLower(), false) != 0)
                {
                    bRuleModified = true;
                    POC.Rule = new OptRule(lspecfile, sNewRule).GetRuleString();
                    ReportMessages.Add(PO.Elem.Id.ToString() + " : Old = " + sOldRule + "    New = " + POC.Rule);
                }
            }
            if (bRuleModified)
            {
                try
                {
                    // Delete and add share one transaction. If either throws, Commit is skipped
                    // and disposal rolls the transaction back, so the original batch option is not
                    // left deleted.
                    using (Transaction t = new Transaction(doc, "Edit Property Option"))
                    {
                        t.Start();
                        OptionTools.DeleteBatchPropertyOption(doc, BOpt, false); //False because we don't want to reload the project settings
                        OptionTools.AddBatchPropertyOption(doc, BOpt);
                        t.Commit();
                    }
                }
                catch (Exception ex)
                {

                    // The failure is recorded in the report and the log, and the loop continues
                    // with the next batch option.
                    ReportMessages.Add("**ERROR**: " + ex.Message);
                    ReportMessages.Add("");

                    Logger.LogError("FindAndReplaceBatchOpts", ex);
                }
            }
        }
    }
    /// <summary>
    /// Same pattern as property options: every condition of each text option is edited, and the
    /// option is saved once if any condition changed.
    /// </summary>
    private static void FindAndReplaceTextOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceTextOpts)}");
        ReportMessages.Add("");
        ReportMessages.Add("Text Options:");
        foreach (TextOpt TO in OptionTools.GetTextOptions(doc))
        {
            bool bRuleModified = false;
            foreach (TextOptCond TOC in TO.Conditions)
            {
                string sOldRule = TOC.Rule;
                string sNewRule = (" " + TOC.Rule.ToLower() + " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                sNewRule = sNewRule.Trim();

                if (string.Compare(TOC.Rule.ToLower(), sNewRule.ToLower(), false) != 0)
                {
                    bRuleModified = true;
                    TOC.Rule = new OptRule(lspecfile, sNewRule).GetRuleString();
                    ReportMessages.Add(TO.Elem.Id.ToString() + " : Old = " + sOldRule + "    New = " + TOC.Rule);
                }
            }
            if (bRuleModified)
            {
                string result = "";
                OptionTools.SaveTextOption(doc, TO, ref result);

                if (!string.IsNullOrEmpty(result))
                {
                    ReportMessages.Add(result);
                    ReportMessages.Add("");
                }
            }
        }
    }
}
