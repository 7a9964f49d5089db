/*
 * Checks and rewrites rule expressions stored on a Revit project's option elements, and identifies
 * documents so the original file can be told apart from others. GetOptionRuleErrorCount loads the
 * rule specification XML once and counts rule conditions that fail validation across every option
 * category. FindReplaceOptionRules shows a find/replace dialog and then walks the project files
 * listed in the GarbeRen XML, opening each one in turn and finishing with the original document.
 * For each opened document it runs the per-category find-and-replace helpers, which rewrite
 * matching rules and add lines to a shared report list. WriteFindAndReplaceReport appends that
 * list to one text report file per run.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using System.Xml.Linq;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Functions pertaining to entire project or project files.
    /// </summary>
    public sealed partial class ProjectTools
    {
        #region LotFrame
        /// <summary>
        /// Returns how many option rule conditions in doc are invalid against the rule
        /// specification file. Each category is counted separately and the counts are added, so a
        /// rule that is bad in two places adds two. The count uses checked arithmetic, so an
        /// overflow throws instead of wrapping around.
        /// </summary>
        public static Int32 GetOptionRuleErrorCount(Document doc, string _lspecfile)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetOptionRuleErrorCount)}");
            Int32 err = 0;

            // Get XDocument for valid rules check below
            XDocument lspec = GarbeRenXml.GetXdoc(_lspecfile);

            // OBJECT OPTIONS ***//
            List<ObjectOpt> objopt = new List<ObjectOpt>();
            ObjectOpt opt;
            OptRule rule;
            RulePart rp;
            //** Collect Option Rules
            objopt = OptionTools.GetObjectOptions(doc);
            //** Cycle through Object Option rules and verify all rules are valid
            foreach (ObjectOpt opt_loopVariable in objopt)
            {
                opt = opt_loopVariable;

                // A rule is judged invalid when ValidRule returns a non-null RulePart; a null
                // result means every part of the rule was accepted.
                rule = new OptRule(lspec, opt.Rule);

                rp = rule.ValidRule(lspec);
                if (rp != null)
                    err = checked(err + 1);
            }

            // PROPERTY OPTIONS
            List<PropertyOpt> propopt = new List<PropertyOpt>();
            PropertyOpt prop;
            OptRule proprule;
            RulePart proprp;
            //** Collect Property Option Rules
            propopt = OptionTools.GetPropertyOptions(doc);
            //** Cycle through Property Option rules and verify all rules are valid
            foreach (PropertyOpt prop_loopVariable in propopt)
            {
                prop = prop_loopVariable;
                // Each condition of a property option is checked on its own, so one option with
                // three bad conditions adds three to the count.
                foreach (PropertyOptCond cond in prop.Conditions)
                {
                    proprule = new OptRule(lspec, cond.Rule);
                    proprp = proprule.ValidRule(lspec);
                    // The non-short-circuit | evaluates both tests, but one failing condition
                    // still adds only one error. When ParameterId is null this branch is taken, so
                    // the dereference of ParameterId.Value in the else branch is never reached
                    // with a null.
                    if ((proprp != null) | (cond.ParameterId == null))
                        err = checked(err + 1);
                    else
                    {
                        // The condition's parameter id is cast to BuiltInParameter and looked up
                        // on the option's element; a null result means the element has no such
                        // parameter and counts as an error.
                        Parameter para = prop.Elem.get_Parameter((BuiltInParameter)(cond.ParameterId.Value));
                        if (para == null)
                            err = checked(err + 1);
                        else
                        {
                            // For parameters that store element ids, the condition must also carry
                            // a real target id; a null or InvalidElementId target counts as one
                            // error.
                            if (para.StorageType == StorageType.ElementId)
                                if (cond.ElementId == null || cond.ElementId == ElementId.InvalidElementId)
                                    err = checked(err + 1);
                        }
                    }
                }
            }

            // TEXT OPTIONS
            List<TextOpt> textopt = new List<TextOpt>();
            TextOpt txt;
            OptRule textrule;
            RulePart textrp;
            //** Collect Text Option Rules
            textopt = OptionTools.GetTextOptions(doc);
            //** Cycle through Text Option rules and verify all rules are valid
            foreach (TextOpt txt_loopVariable in textopt)
            {
                txt = txt_loopVariable;
                foreach (TextOptCond cond in txt.Conditions)
                {
                    textrule = new OptRule(lspec, cond.Rule);
                    textrp = textrule.ValidRule(lspec);
                    if (textrp != null)
                        err = checked(err + 1);
                }
            }

            // TRANSFORM OPTIONS
            List<TransformOpt> transformopt = new List<TransformOpt>();
            TransformOpt transform;
            OptRule transformptrule;
            RulePart transformrp;
            //** Collect Transform Option Rules
            transformopt = OptionTools.GetTransformOptions(doc);
            //** Cycle through Transform Option rules and verify all rules are valid
            foreach (TransformOpt transform_loopVariable in transformopt)
            {
                transform = transform_loopVariable;
                foreach (TransformOptCond cond in transform.Conditions)
                {
                    transformptrule = new OptRule(lspec, cond.Rule);
                    transformrp = transformptrule.ValidRule(lspec);
                    if (transformrp != null)
                        err = checked(err + 1);
                }
            }

            // COPY TO OTHER LINKED FILES OPTIONS
            List<LinkedFileOpt> linkopt = new List<LinkedFileOpt>();
            LinkedFileOpt link;
            OptRule linkrule;
            RulePart linkrp;
            //** Collect Copy to Other Linked Files Rules
            linkopt = OptionTools.GetLinkedFileOptions(doc);
            //** Cycle through Copy to Other Linked Files rules and verify all rules are valid
            foreach (LinkedFileOpt link_loopVariable in linkopt)
            {
                link = link_loopVariable;
                foreach (LinkedFileOptCond cond in link.Conditions)
                {
                    linkrule = new OptRule(lspec, cond.Rule);
                    linkrp = linkrule.ValidRule(lspec);
                    if (linkrp != null)
                        err = checked(err + 1);
                }
            }

            //SCOPE BOX OPTIONS
            List<ScopeBoxOpt> boxopt = OptionTools.GetScopeBoxOptions(doc);
            ScopeBoxOpt box;
            OptRule boxrule;
            RulePart boxrp;
            foreach (ScopeBoxOpt box_loopVariable in boxopt)
            {
                box = box_loopVariable;
                foreach (ScopeBoxOptCond cond in box.Conditions)
                {
                    boxrule = new OptRule(lspec, cond.Rule);
                    boxrp = boxrule.ValidRule(lspec);
                    if (boxrp != null)
                        err = checked(err + 1);
                }
            }

            //GLOBAL PARAM OPTIONS
            List<GlobalParameterOpt> globopt = OptionTools.GetGlobalParameterOptions(doc);
            GlobalParameterOpt globparamopt;
            OptRule globalrule;
            RulePart globalrp;
            foreach (GlobalParameterOpt globparamopt_loopVariable in globopt)
            {
                globparamopt = globparamopt_loopVariable;
                foreach (GlobalParameterOptCond cond in globparamopt.Conditions)
                {
                    globalrule = new OptRule(lspec, cond.Rule);
                    globalrp = globalrule.ValidRule(lspec);
                    if (globalrp != null)
                        err = checked(err + 1);
                }
            }

            //EXT AUTO DIM OPTIONS
            List<ExtOpeningAutoDim> extautodims = AutoDimTools.GetExtOpeningAutoDims(doc);
            ExtOpeningAutoDim extdimopt;
            OptRule extdimrule;
            RulePart extdimrp;
            foreach (ExtOpeningAutoDim extdimopt_loopVariable in extautodims)
            {
                extdimopt = extdimopt_loopVariable;
                foreach (ExtOpeningAutoDimCond cond in extdimopt.Conditions)
                {
                    extdimrule = new OptRule(lspec, cond.Rule);
                    extdimrp = extdimrule.ValidRule(lspec);
                    if (extdimrp != null)
                        err = checked(err + 1);
                }
            }

            // WORKSET OPTIONS
            List<WorksetModel> worksetOptList = GetWorksets(doc);
            // Only worksets that carry a non-empty rule are validated; worksets without a rule
            // never add to the count.
            foreach (WorksetModel wsm in worksetOptList.Where(wsm => !string.IsNullOrEmpty(wsm.Rule)))
            {
                FilteredElementCollector c = new FilteredElementCollector(doc);
                ElementWorksetFilter elemfilter = new ElementWorksetFilter(wsm.Workset.Id);
                IList<Element> elements = c.WherePasses(elemfilter).ToElements();

                bool errorwithrule = false;
                OptRule wsrule = new OptRule(lspec, wsm.Rule);
                RulePart wsrp = wsrule.ValidRule(lspec);
                if (wsrp != null)
                    err = checked(err + 1);
            }

            // Zero means no category reported an invalid rule, including the case where the
            // document has no options at all.
            return err;
        }

        /// <summary>
        /// GetIdentityOfRevitDocument() returns a unique identifier for the Revit document. The identifier is
        /// the cloud project GUID if the Revit document represents a project opened from the Revit Cloud Worksharing
        /// server. Otherwise, it is the Revit project path/filename.
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        public static string GetIdentityOfRevitDocument(Document doc)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetIdentityOfRevitDocument)}");

            // get document identifier
            string documentIdentifier = doc.PathName;
            // Cloud models are identified by their model GUID rather than PathName, so the same
            // cloud project compares equal however it was opened.
            if (doc.IsModelInCloud)
                documentIdentifier = doc.GetCloudModelPath().GetModelGUID().ToString();
            return documentIdentifier;
        }

        /// <summary>
        /// Runs an interactive find-and-replace over option rules in every listed project file and
        /// in the active document, writing one combined report. The optional arguments only prefill
        /// the dialog; nothing is changed unless the user confirms it.
        /// </summary>
        public static void FindReplaceOptionRules(UIApplication uiapp, string _find = "", string _replace = "")
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindReplaceOptionRules)}");
            Document doc = uiapp.ActiveUIDocument.Document;

            // get document identifier
            string documentIdentifier = GetIdentityOfRevitDocument(doc);

            // get revit cloud model path if the project is a cloud model.
            ModelPath revitCloudModelPath = null;
            // The cloud path is kept so the original document can be reopened and reactivated
            // after each other file has been processed.
            if (doc.IsModelInCloud)
                revitCloudModelPath = doc.GetCloudModelPath();

            string fileName = GarbeRenDefaults.GetGarbeRenXML(doc);
            List<RevitProjectFile> RevitProjects = GarbeRenXml.GetRevitProjectFiles(fileName);
            FindAndReplace v = new FindAndReplace();
            // Empty arguments leave the dialog's own defaults in place instead of overwriting them
            // with blanks.
            if (!string.IsNullOrEmpty(_find))
                v.FindWhat = _find;
            if (!string.IsNullOrEmpty(_replace))
                v.ReplaceWith = _replace;
            // Setting the Owner to Revit's main window handle makes the dialog modal over Revit.
            WindowInteropHelper wndHelper = new WindowInteropHelper(v) { Owner = uiapp.MainWindowHandle };
            bool? FindWhatReplWith = v.ShowDialog();
            // A cancelled or closed dialog returns false or null, and both leave every document
            // untouched.
            if (FindWhatReplWith.GetValueOrDefault() == true)
            {
                // Both strings are padded with one space on each side, and the helpers pad each
                // rule the same way, so only whole space-separated tokens match. For example, find
                // lot turns into " lot ", which matches in " lot and slab " but not in " lot2 and
                // slab ".
                v.FindWhat = " " + v.FindWhat + " ";
                v.ReplaceWith = " " + v.ReplaceWith + " ";
                long i = 0L;

                //*** Solve Routines (only for missing files) ***//
                List<string> SolveReport = new List<string>();

                //*** Summary Report (for missing files) ***//
                List<string> SummaryReport = new List<string>();

                // get report directory (local project folder or project central server folder)
                string reportDirectory = GarbeRenDefaults.GetProjectDir(doc).ToString();
                // The report file name holds the padded strings and a timestamp, so find A and
                // replace B give "(Find  A , Replace  B )". Characters that are not allowed in
                // file names can make writing the report fail, which the catch near the end of the
                // loop reports.
                string FindReplaceReportCurr = reportDirectory + "\\Find and Replace Report (Find " + v.FindWhat + ", Replace " + v.ReplaceWith + ") " + DateTime.Now.ToString("M-dd-yy HH-mm-ss") + ".txt";
                // The loop runs Count + 1 times. Indexes 0..Count-1 open the listed project files,
                // and the final pass with i == Count reopens and processes the original document,
                // so it is handled last.
                while (!(i > RevitProjects.Count))
                {
                    if (i < RevitProjects.Count)
                    {
                        // The checked cast throws rather than wrapping if the index were ever
                        // beyond Int32 range.
                        RevitProjectFile rf = RevitProjects[checked((int)i)];
                        bool skipiter = false;
                        try
                        {
                            // if Revit Project is a cloud model
                            if (rf.IsCloudModel)
                            {
                                // Cloud entries are rebuilt from the stored project and model
                                // GUIDs, always in the US cloud region; non-cloud entries are
                                // opened as .rvt files in the report directory.
                                ModelPath path = ModelPathUtils.ConvertCloudGUIDsToCloudPath(ModelPathUtils.CloudRegionUS, new Guid(rf.RevitProjectGuid), new Guid(rf.RevitModelGuid));

                                // open and activate document in revit
                                uiapp.OpenAndActivateDocument(path, new OpenOptions(), false, new OpenFromCloudCallback());
                            }
                            else
                            {
                                // open and activate document in revit
                                uiapp.OpenAndActivateDocument(reportDirectory + "\\" + rf.FileName + ".rvt");
                            }

                            // doc is switched to whichever document is now active, so every step
                            // below works on the file just opened.
                            doc = uiapp.ActiveUIDocument.Document;
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                            // A file that fails to open is logged and skipped, so the rest of the
                            // list is still processed.
                            skipiter = true;
                        }
                        if (!skipiter)
                        {
                            // The original document is skipped here because the final pass
                            // processes it; without this it would be edited twice and closed.
                            if (Operators.CompareString(GetIdentityOfRevitDocument(doc), documentIdentifier, false) == 0)
                                skipiter = true;
                        }
                        if (skipiter)
                        {
                            i = checked(i + 1L);
                            continue;
                        }
                    }
                    else
                    {
                        // The final pass reactivates the original document, by cloud path or by
                        // file path, before processing it.
                        if (revitCloudModelPath != null)
                        {
                            uiapp.OpenAndActivateDocument(revitCloudModelPath, new OpenOptions(), false, new OpenFromCloudCallback());
                        }
                        else
                        {
                            // open and activate original document in revit
                            uiapp.OpenAndActivateDocument(documentIdentifier);
                        }

                        doc = uiapp.ActiveUIDocument.Document;
                    }

                    //*** Find Report (also writes to Summary file) ***//
                    List<string> FindReport = new List<string>();

                    // All option edits for one document run inside a single transaction group.
                    // Assimilate then merges the inner transactions into one undo step named after
                    // the group.
                    using (TransactionGroup t = new TransactionGroup(doc, "Find and Replace Option Rule"))
                    {
                        t.Start();

                        //*** Object Options ***//
                        FindAndReplaceObjectOpts(doc, ref FindReport, fileName, v);

                        //** Property Options
                        FindAndReplacePropertyOpts(doc, ref FindReport, fileName, v);

                        //** Batch Property Options
                        FindAndReplaceBatchOpts(doc, ref FindReport, fileName, v);

                        //** Text Options
                        FindAndReplaceTextOpts(doc, ref FindReport, fileName, v);

                        //*** Transform Options ***//
                        FindAndReplaceTransformOpts(doc, ref FindReport, fileName, v);

                        //*** Scope Box Options *** //
                        FindAndReplaceScopeBoxOpts(doc, ref FindReport, fileName, v);

                        //*** Global Parameters *** //
                        FindAndReplaceGlobalParameterOpts(doc, ref FindReport, fileName, v);

                        //*** Ext Auto Dim Settings *** //
                        FindAndReplaceExtAutoDimSettings(doc, ref FindReport, fileName, v);

                        //*** Automatic Dimensioning *** //
                        FindAndReplaceAutoDims(doc, ref FindReport, fileName, v);

                        //*** Worksets *** //
                        FindAndReplaceWorkSetOpts(doc, ref FindReport, fileName, v);

                        //*** Copy to Other Linked File Options *** //
                        FindAndReplaceLinkedFileOpts(doc, ref FindReport, fileName, v);
                        // Solve routines, project files and PDF export settings below run outside
                        // this group, so they are not part of the merged undo step.
                        t.Assimilate();
                    }

                    //*** Solve Routines (only for missing files) ***//
                    FindAndReplaceSolveRoutines(ref FindReport, fileName, v, SolveReport);

                    //** Project files ***//
                    FindAndReplaceProjectFiles(ref FindReport, fileName, v, RevitProjects, SummaryReport);

                    //** Lot Job PDF Export Settings ***//
                                        FindAndReplaceLotJobPDFExportSettings(doc, ref FindReport, fileName, v);

                    try
                    {
                        // lastDoc controls whether the report gets a separator and whether the
                        // user is offered to open it. It is true on the final pass, or when the
                        // single listed project is the original document itself, by cloud model
                        // GUID or by the path built from the report directory.
                        bool lastDoc = false;
                        // if iterating up to the last doc in the RevitProjects list, then lastDoc = True
                        if (i == RevitProjects.Count)
                            lastDoc = true;
                        // if only one document in RevitProjects list, it corresponds to the current doc
                        // being worked on then lastDoc = True
                        if (RevitProjects.Count == 1)
                            if ((revitCloudModelPath != null && Operators.CompareString(RevitProjects[0].RevitModelGuid, revitCloudModelPath.GetModelGUID().ToString(), false) == 0) || Operators.CompareString(reportDirectory + "\\" + RevitProjects[0].FileName + ".rvt", documentIdentifier, false) == 0)
                                lastDoc = true;

                        // write report
                        WriteFindAndReplaceReport(doc, ref FindReplaceReportCurr, ref FindReport, ref v, lastDoc);
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show("Unable to write the Find and Replace report file. The find and replace operation completed successfully, but the report could not be saved.\r\n\r\nThis may occur if the find or replace text contains special characters.\r\n\r\nError: " + ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                        Logger.LogWarning($"{nameof(ProjectTools)}.{nameof(FindReplaceOptionRules)}: Failed to write report. Error: {ex.Message}");
                    }
                    // i is advanced before the close step so a failure while saving or closing
                    // still moves on to the next file.
                    i = checked(i + 1L);

                    // Close file
                    if (Operators.CompareString(GetIdentityOfRevitDocument(doc), documentIdentifier, false) != 0)
                    {
                        try
                        {
                            // Each other document is saved before the original is reactivated, so
                            // its edits persist. Reactivation comes before Close because Revit
                            // cannot close the active document.
                            doc.Save();

                            if (revitCloudModelPath != null)
                            {
                                uiapp.OpenAndActivateDocument(revitCloudModelPath, new OpenOptions(), false, new OpenFromCloudCallback());
                            }
                            else
                            {
                                // open and activate original document in revit
                                uiapp.OpenAndActivateDocument(documentIdentifier);
                            }

                            // Closes the processed file, which is no longer active. On failure the
                            // user is told to save and close it by hand, and the loop continues.
                            doc.Close();
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show("An error occurred while trying to close the processing document and activate the original opening document.\r\n Please manually close and save the processing document, then try again.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                            Logger.LogError(nameof(FindReplaceOptionRules), ex);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Appends one document's section to the report file, creating the file on the first write,
        /// so every document of a run lands in the same file. Sections other than the last end with
        /// a star separator. On the last document the user is asked whether to open the report.
        /// </summary>
        private static void WriteFindAndReplaceReport(Document doc, ref string FindReplaceReport, ref List<string> ReportMessages, ref FindAndReplace v, bool lastDocument)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(WriteFindAndReplaceReport)}");
            // The writer is disposed at the end of the block, so each document's section is
            // flushed and the file is released before the next document is opened.
            using (StreamWriter sw = File.AppendText(FindReplaceReport))
            {
                sw.WriteLine(("File = " + doc.PathName));
                sw.WriteLine(("User = " + Environment.UserName));
                sw.WriteLine(("Date = " + DateTime.Now.ToString("M-dd-yy HH-mm-ss")));
                sw.WriteLine(("Find what = " + v.FindWhat));
                sw.WriteLine(("Replace with = " + v.ReplaceWith));
                sw.WriteLine();
                foreach (string msg in ReportMessages)
                    sw.WriteLine(msg);
                if (lastDocument == false)
                {
                    sw.WriteLine("");
                    sw.WriteLine("***********************************");
                    sw.WriteLine("");
                }
            }

            if (lastDocument)
                if (MessageBox.Show("Find and Replace complete. Would you like to view the report?", "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                    BackwardCompatibleFactory.ProcessStart(FindReplaceReport);
        }

        /// <summary>
        /// Rewrites the single rule on each object option and saves only the options whose rule
        /// actually changed, logging old and new values by element id.
        /// </summary>
        private static void FindAndReplaceObjectOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceObjectOpts)}");
            ReportMessages.Add("Object Options:");
            foreach (ObjectOpt opt in OptionTools.GetObjectOptions(doc))
            {
                string oldrule = opt.Rule;
                // Matching is case-insensitive, and the rule is lowercased before replacing. For
                // example, a rule GarageL and Slab with padded find " garagel " and replace "
                // garager " becomes " garagel and slab ", then " garager and slab ", and finally
                // "garager and slab" after the trim.
                string newrule = (" " + opt.Rule.ToLower() + " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                newrule = newrule.Trim();
                // The comparison is made in lowercase so that a rule differing only in case from
                // the result is not treated as changed or saved again.
                if (Operators.CompareString(opt.Rule.ToLower(), newrule.ToLower(), false) != 0)
                {
                    // The rewritten text is passed through OptRule with the specification file
                    // path, and its GetRuleString output is what gets stored and reported.
                    opt.Rule = new OptRule(lspecfile, newrule).GetRuleString();
                    ReportMessages.Add(opt.Elem.Id.ToString() + " : Old = " + oldrule + "    New = " + opt.Rule);
                    string msg = string.Empty;
                    // SaveObjectOption reports problems through msg instead of throwing. A
                    // non-empty message is copied into the report followed by a blank line.
                    OptionTools.SaveObjectOption(doc, opt, ref msg);
                    if (!string.IsNullOrEmpty(msg))
                    {
                        ReportMessages.Add(msg);
                        ReportMessages.Add("");
                    }
                }
            }
        }

        /// <summary>
        /// Applies the same token replacement to each condition of each property option. The option
        /// is saved once, after all of its conditions are processed, and only if at least one
        /// condition changed.
        /// </summary>
        private static void FindAndReplacePropertyOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplacePropertyOpts)}");
            ReportMessages.Add("");
            ReportMessages.Add("Property Options:");
            foreach (PropertyOpt opt in OptionTools.GetPropertyOptions(doc))
            {
                // The flag collects changes across conditions so that one save covers several
                // edited conditions of the same option.
                var changedopt = false;
                foreach (PropertyOptCond cond in opt.Conditions)
                {
                    string oldrule = cond.Rule;
                    string newrule = (" " + cond.Rule.ToLower() + " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newrule = newrule.Trim();
                    if (Operators.CompareString(cond.Rule.ToLower(), newrule.ToLower(), false) != 0)
                    {
                        changedopt = true;
                        cond.Rule = new OptRule(lspecfile, newrule).GetRuleString();
                        ReportMessages.Add(opt.Elem.Id.ToString() + " : Old = " + oldrule + "    New = " + cond.Rule);
                    }
                }
                if (changedopt)
                {
                    string msg = string.Empty;
                    OptionTools.SavePropertyOption(doc, opt, ref msg);
                    if (!string.IsNullOrEmpty(msg))
                    {
                        ReportMessages.Add(msg);
                        ReportMessages.Add("");
                    }
                }
            }
        }

        /// <summary>
        /// Applies the token replacement to the property conditions of batch property options.
        /// Because a changed batch option is stored by deleting it and adding it again, each one
        /// runs in its own transaction.
        /// </summary>
        private static void FindAndReplaceBatchOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceBatchOpts)}");
            ReportMessages.Add("");
            ReportMessages.Add("Batch Property Options:");
            foreach (BatchPropertyOpt batchopt in OptionTools.GetBatchPropertyOptions(doc))
            {
                // The property option and each filter are prepared for editing before any
                // condition is read or changed.
                batchopt.PropertyOpt.PrepareForEdit(doc);
                foreach (var filter in batchopt.Filters)
                    filter.PrepareForEdit(doc);
                PropertyOpt opt = batchopt.PropertyOpt;
                var changedopt = false;
                foreach (PropertyOptCond cond in opt.Conditions)
                {
                    string oldrule = cond.Rule;
                    string newrule = (" " + cond.Rule.ToLower() + " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newrule = newrule.Trim();
                    if (Operators.CompareString(cond.Rule.ToLower(), newrule.ToLower(), false) != 0)
                    {
                        changedopt = true;
                        cond.Rule = new OptRule(lspecfile, newrule).GetRuleString();
                        ReportMessages.Add(opt.Elem.Id.ToString() + " : Old = " + oldrule + "    New = " + cond.Rule);
                    }
                }
                if (changedopt)
                {
                    try
                    {
                        // Delete and add share one transaction. If either step throws, the
                        // transaction is not committed, so a half-replaced batch option is not
                        // left behind.
                        using (Transaction t = new Transaction(doc, "Edit Property Option"))
                        {
                            t.Start();

                            // The option is removed and then added back from the edited in-memory
                            // object, which is how the changed conditions are written.
                            OptionTools.DeleteBatchPropertyOption(doc, batchopt, false);
                            OptionTools.AddBatchPropertyOption(doc, batchopt);

                            t.Commit();
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure is written into the report and logged, and the loop continues
                        // with the next batch option instead of stopping the whole run.
                        ReportMessages.Add("**ERROR**: " + ex.Message);
                        ReportMessages.Add("");
                        Logger.LogError($"{nameof(ProjectTools)}.{nameof(FindAndReplaceBatchOpts)}", ex);
                    }
                }
            }
        }

        /// <summary>
        /// Applies the token replacement to each condition of each text option, saving an option
        /// only once and only when one of its conditions changed.
        /// </summary>
        private static void FindAndReplaceTextOpts(Document doc, ref List<string> ReportMessages, string lspecfile, FindAndReplace v)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(FindAndReplaceTextOpts)}");
            ReportMessages.Add("");
            ReportMessages.Add("Text Options:");
            foreach (TextOpt opt in OptionTools.GetTextOptions(doc))
            {
                // As with property options, the flag lets one SaveTextOption call cover every
                // edited condition of the option.
                var changedopt = false;
                foreach (TextOptCond cond in opt.Conditions)
                {
                    string oldrule = cond.Rule;
                    string newrule = (" " + cond.Rule.ToLower() + " ").Replace(v.FindWhat.ToLower(), v.ReplaceWith.ToLower());
                    newrule = newrule.Trim();
                    if (Operators.CompareString(cond.Rule.ToLower(), newrule.ToLower(), false) != 0)
                    {
                        changedopt = true;
                        cond.Rule = new OptRule(lspecfile, newrule).GetRuleString();
                        ReportMessages.Add(opt.Elem.Id.ToString() + " : Old = " + oldrule + "    New = " + cond.Rule);
                    }
                }
                // Messages returned by SaveTextOption are added to the report so save problems
                // show up next to the rules that caused them.
                if (changedopt)
                {
                    string msg = string.Empty;
                    OptionTools.SaveTextOption(doc, opt, ref msg);
                    if (!string.IsNullOrEmpty(msg))
                    {
                        ReportMessages.Add(msg);
                        ReportMessages.Add("");
                    }
                }
            }
        }
        #endregion
    }
}
