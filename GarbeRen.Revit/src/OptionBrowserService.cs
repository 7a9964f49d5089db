/*
 * Fills an option browser window with one entry per conditional setting stored in a Revit
 * document, and opens the matching edit dialog for the entry the user selects.
 * RefreshOptionBrowser checks the configuration path, replaces the window's OptionTools collection
 * and calls AddOptionTools. For each enabled kind, AddOptionTools collects options within the
 * active view or the whole project, drops elements outside the checked categories, merges options
 * that FindDuplicate matches into one entry holding all their elements, builds a text description,
 * checks rules with OptRule.ValidRule and appends an OptionTool. Editing goes through
 * EditOptionToolEntities, which dispatches on the selected entry's type to a Handle method that
 * shows a dialog, saves on OK and refreshes the list. All methods share the public fields set by
 * the constructor, and the window's flags decide what is built.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

using Microsoft.VisualBasic.CompilerServices;

using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows;
using System.Windows.Interop;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Keeps no state beyond its five public fields. Every build, validate and edit method reads
    /// those fields directly, so they must hold a live window, document and UI handles before any
    /// method runs.
    /// </summary>
    public class OptionBrowserService
    {
        /// <summary>
        /// Source of every filter setting read here: the Show flags, ActiveViewOnly,
        /// ShowAllCategories, Categories, ConditionContains and the selection properties. It also
        /// owns the OptionTools collection that the Add methods append to.
        /// </summary>
        public Views.OptionBrowser vOptionBrowser;
        public Document doc;
        public UIApplication uiapp;
        public UIDocument uidoc;
        /// <summary>
        /// Configuration path given to each OptRule constructor and ValidRule call. It is separate
        /// from vOptionBrowser.lspecFile, which RefreshOptionBrowser checks for existence, and from
        /// GarbeRenDefaults.GetGarbeRenXML(doc), which the edit dialogs receive.
        /// </summary>
        public string lspecfile;

        /// <summary>
        /// Stores the arguments as given, with no null checks. A null window or document shows up
        /// later as a failure inside the first method that reads it.
        /// </summary>
        public OptionBrowserService(Views.OptionBrowser _vOptionBrowser, Document _doc, UIApplication _uiapp, UIDocument _uidoc, string _lspecfile)
        {
            vOptionBrowser = _vOptionBrowser;
            doc = _doc;
            uiapp = _uiapp;
            uidoc = _uidoc;
            lspecfile = _lspecfile;
        }

        /// <summary>
        /// Expands a link type element into the ids of its placed instances. For the Revit link
        /// category it scans RevitLinkInstance elements; for an element whose name equals its
        /// category name it scans ImportInstance elements. In both cases it keeps instances whose
        /// type id equals elem's id. The return type is object, but every path returns the same
        /// List&lt;ElementId&gt;, which lets GetSelectedElems cast it back. A null element, a
        /// missing category or an element matching neither test yields an empty list.
        /// </summary>
        public object GetLinkedElementIds(Autodesk.Revit.DB.Element elem)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetLinkedElementIds)}");

            List<ElementId> elementIdsResult = new List<ElementId>();

            if (elem == null)
            {
                Logger.LogWarning("Element is Nothing in GetLinkedElementIds");
                return elementIdsResult;
            }

            if (elem.Category == null)
            {
                Logger.LogWarning($"Element {elem.Id} has no category in GetLinkedElementIds");
                return elementIdsResult;
            }

            if (elem.Category.BuiltInCategory == BuiltInCategory.OST_RvtLinks)
            {
                FilteredElementCollector colRevitLinks = new FilteredElementCollector(doc);
                colRevitLinks.OfCategory(BuiltInCategory.OST_RvtLinks);

                FilteredElementCollector colRevitLinkInstances = new FilteredElementCollector(doc);
                colRevitLinkInstances.OfClass(typeof(RevitLinkInstance));

                // Example: a link type with id 4100 placed three times yields the three instance
                // ids whose GetTypeId() value is 4100. Instances of other link types are passed
                // over.
                foreach (RevitLinkInstance l in colRevitLinkInstances)
                {
                    if (l != null && l.GetTypeId() != null && l.GetTypeId().Value == elem.Id.Value)
                        elementIdsResult.Add(l.Id);
                }
            }
            else if (string.CompareOrdinal(elem.Category.Name.ToString(), elem.Name) == 0)
            {
                // This branch is taken when the element's category name and its own name are the
                // same string under ordinal comparison. It then matches ImportInstance elements by
                // type id exactly as the Revit link branch does.
                FilteredElementCollector colCADLinks = new FilteredElementCollector(doc);
                colCADLinks.OfCategoryId(elem.Category.Id);

                FilteredElementCollector colImportInstances = new FilteredElementCollector(doc);
                colImportInstances.OfClass(typeof(ImportInstance));

                foreach (ImportInstance i in colImportInstances)
                {
                    if (i != null && i.GetTypeId() != null && i.GetTypeId().Value == elem.Id.Value)
                        elementIdsResult.Add(i.Id);
                }
            }

            return elementIdsResult;
        }

        /// <summary>
        /// Rebuilds the browser list from scratch. Both checks on the window's configuration path
        /// show an error box and return before OptionTools is touched, so an unset or absent file
        /// leaves the previous list on screen.
        /// </summary>
        public void RefreshOptionBrowser()
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(RefreshOptionBrowser)}");

            if (string.IsNullOrWhiteSpace(vOptionBrowser.lspecFile))
            {
                Logger.LogWarning("lspecFile path is null or empty");
                MessageBox.Show("Configuration file path is not set.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            if (!File.Exists(vOptionBrowser.lspecFile))
            {
                Logger.LogWarning($"lspecFile not found: {vOptionBrowser.lspecFile}");
                MessageBox.Show($"Configuration file not found: {vOptionBrowser.lspecFile}", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            var xdoc = Common.GarbeRenXml.GetXdoc(vOptionBrowser.lspecFile);

            // v stays null unless the user asked for the active view only and one exists. Every
            // collector below receives v, and null means the whole project is searched.
            var v = ((vOptionBrowser.ActiveViewOnly) && (doc.ActiveView != null)) ? doc.ActiveView : null;

            // Example: with the active view named Level 1 the scope text is View: Level 1. With no
            // view scope and a document saved as Tower.rvt it is Project: Tower.
            vOptionBrowser.SearchScope = v != null ? $"View: {v.Name}" : $"Project: {Path.GetFileNameWithoutExtension(doc.PathName)}";

            // A new collection is assigned rather than the old one cleared, so the entries from
            // the previous refresh are dropped together. AddOptionTools then appends into this
            // fresh instance.
            vOptionBrowser.OptionTools = new ObservableCollection<OptionTool>();

            AddOptionTools(v);
        }

        #region Object Options

        /// <summary>
        /// Collects per-element object options and merges equal ones. Each option that passes the
        /// null, category and condition checks is rebuilt with GetObjectOption, and FindDuplicate
        /// is searched against the list built so far. The first occurrence joins the list holding
        /// its element; later matches only add their element to that entry. Example: three doors
        /// carrying the same option give one ObjectOpt whose Elems has three members.
        /// </summary>
        private List<ObjectOpt> BuildObjectOptions(View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildObjectOptions)}");

            var objectOpts = new List<ObjectOpt>();

            foreach (var opt in OptionTools.GetObjectOptions(doc, null, v))
            {
                if (opt == null)
                {
                    Logger.LogWarning("Encountered null ObjectOpt in BuildObjectOptions");
                    continue;
                }

                var elem = opt.Elem;
                if (elem == null)
                {
                    Logger.LogWarning("ObjectOpt contains null Element in BuildObjectOptions");
                    continue;
                }

                if (!IncludeElemCategory(elem))
                {
                    continue;
                }

                // Object options are filtered on the raw rule text here, before merging. The
                // property, text and transform kinds instead filter on their built description in
                // the Add methods.
                if (!IncludeCondition(opt.Rule))
                {
                    continue;
                }

                var optTool = OptionTools.GetObjectOption(elem);
                if (optTool == null)
                {
                    Logger.LogWarning($"GetObjectOption returned null for element {elem.Id}");
                    continue;
                }

                // The search runs before optTool is added to the list, so a new option can never
                // match itself.
                var dupOpt = optTool.FindDuplicate(objectOpts);

                if (dupOpt == null)
                {
                    // add initial element
                    optTool.Elems.Add(elem);

                    // add first object option
                    objectOpts.Add(optTool);
                }
                else
                {
                    // add additional elements where gatekeeper checks pass
                    dupOpt.Elems.Add(elem);
                }
            }

            return objectOpts;
        }

        /// <summary>
        /// Turns each merged object option into one browser entry whose description is the raw rule
        /// string. A null option or null Elems is skipped with a warning rather than failing the
        /// whole refresh.
        /// </summary>
        private void AddObjectOptionTools(List<ObjectOpt> objectOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddObjectOptionTools)}");

            if (objectOpts == null)
            {
                Logger.LogWarning("objectOpts parameter is Nothing in AddObjectOptionTools");
                return;
            }

            foreach (ObjectOpt oo in objectOpts)
            {
                if (oo == null)
                {
                    Logger.LogWarning("Encountered null ObjectOpt in AddObjectOptionTools");
                    continue;
                }

                if (oo.Elems == null)
                {
                    Logger.LogWarning("ObjectOpt has null Elems collection in AddObjectOptionTools");
                    continue;
                }

                var hasErrors = false;
                // Any non-null result from ValidRule is taken to mean the rule has a problem; the
                // value itself is used only for that test. The same convention holds for every
                // rule check in this class.
                var r = new OptRule(lspecfile, oo.Rule);
                var rp = r.ValidRule(lspecfile);
                if ((rp is not null))
                    hasErrors = true;

                // Elems is copied with ToList, so the entry holds its own list of the option's
                // elements as they are at this moment.
                var ot = new OptionTool(OptionToolType.ObjectOption, oo.Rule, oo.Elems.ToList(), hasErrors);
                vOptionBrowser.OptionTools.Add(ot);
            }
        }
        #endregion
        #region Property Options

        /// <summary>
        /// Runs the same collect, filter and merge pass as BuildObjectOptions, using collect mode
        /// All. No condition filter is applied here because the filter needs the built description,
        /// which AddPropertyOptionTools produces.
        /// </summary>
        private List<PropertyOpt> BuildPropertyOptions(View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildPropertyOptions)}");

            var propertyOpts = new List<PropertyOpt>();

            foreach (var opt in OptionTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, null, v))
            {
                if (opt == null)
                {
                    Logger.LogWarning("Encountered null PropertyOpt in BuildPropertyOptions");
                    continue;
                }

                var elem = opt.Elem;
                if (elem == null)
                {
                    Logger.LogWarning("PropertyOpt contains null Element in BuildPropertyOptions");
                    continue;
                }

                if (!IncludeElemCategory(elem))
                {
                    continue;
                }

                var optTool = OptionTools.GetPropertyOption(doc, elem);
                if (optTool == null)
                {
                    Logger.LogWarning($"GetPropertyOption returned null for element {elem.Id}");
                    continue;
                }

                // An option with no Elems collection is skipped here, whereas the text and
                // transform passes create an empty collection instead.
                if (optTool.Elems == null)
                {
                    Logger.LogWarning($"PropertyOpt has null Elems collection for element {elem.Id}");
                    continue;
                }

                var dupOpt = optTool.FindDuplicate(propertyOpts);

                if (dupOpt == null)
                {
                    // add initial element
                    optTool.Elems.Add(elem);

                    // add first property option
                    propertyOpts.Add(optTool);
                }
                else
                {
                    // add additional elements where gatekeeper checks pass
                    dupOpt.Elems.Add(elem);
                }
            }

            return propertyOpts;
        }

        /// <summary>
        /// Builds the description first, because it also reports missing parameters and the
        /// elements that lack them. Entries whose description fails the condition filter are
        /// dropped. The rest are rule-checked and appended, with the error elements as the fifth
        /// constructor argument.
        /// </summary>
        private void AddPropertyOptionTools(List<PropertyOpt> propertyOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddPropertyOptionTools)}");

            if (propertyOpts == null)
            {
                Logger.LogWarning("propertyOpts parameter is Nothing in AddPropertyOptionTools");
                return;
            }

            foreach (PropertyOpt o in propertyOpts)
            {
                if (o == null)
                {
                    Logger.LogWarning("Encountered null PropertyOpt in AddPropertyOptionTools");
                    continue;
                }

                if (o.Elems == null)
                {
                    Logger.LogWarning("PropertyOpt has null Elems collection in AddPropertyOptionTools");
                    continue;
                }

                bool hasErrors = false;
                var errorElems = new List<Autodesk.Revit.DB.Element>();
                var description = BuildPropertyOptionText(o, out hasErrors, out errorElems);

                if (!IncludeCondition(description))
                {
                    continue;
                }

                // Rule checks run only when the description found no error, and the loop stops at
                // the first invalid rule, since one error is enough to flag the entry.
                if (hasErrors == false)
                {
                    foreach (var c in o.Conditions)
                    {
                        if (c == null)
                        {
                            Logger.LogWarning("Encountered null PropertyOptCond in AddPropertyOptionTools");
                            continue;
                        }

                        var r = new OptRule(lspecfile, c.Rule);
                        var rp = r.ValidRule(lspecfile);
                        if ((rp is not null))
                        {
                            hasErrors = true;
                            break;
                        }
                    }
                }

                var ot = new OptionTool(OptionToolType.PropertyOption, description, o.Elems.ToList(), hasErrors, errorElems);
                vOptionBrowser.OptionTools.Add(ot);
            }
        }

        /// <summary>
        /// Produces one line per condition that has a rule, in the form IF rule THEN name = value,
        /// separated by CRLF. hasErrors and errorElems go by ref into BuildConditionText, so errors
        /// from every condition accumulate. Example: conditions R1 and R2 setting a parameter named
        /// Mark to 1 and 2 give IF R1 THEN Mark = 1, a CRLF, then IF R2 THEN Mark = 2.
        /// </summary>
        private string BuildPropertyOptionText(PropertyOpt opt, out bool hasErrors, out List<Autodesk.Revit.DB.Element> errorElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildPropertyOptionText)}");

            var text = "";
            hasErrors = false;
            errorElems = new List<Autodesk.Revit.DB.Element>();

            if (opt == null)
            {
                Logger.LogWarning("PropertyOpt parameter is Nothing in BuildPropertyOptionText");
                return string.Empty;
            }

            if (opt.Conditions == null)
            {
                Logger.LogWarning("PropertyOpt has null Conditions collection in BuildPropertyOptionText");
                return string.Empty;
            }

            // A null Elems is replaced on the option itself, so the caller and later reads see an
            // empty collection rather than null.
            if (opt.Elems == null)
            {
                Logger.LogWarning("PropertyOpt has null Elems collection in BuildPropertyOptionText");
                opt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();
            }

            foreach (var cond in opt.Conditions)
            {
                if (cond == null)
                {
                    Logger.LogWarning("Encountered null PropertyOptCond in BuildPropertyOptionText");
                    continue;
                }

                if (string.IsNullOrEmpty(cond.Rule))
                {
                    continue;
                }

                // The separator is added only once text is non-empty, so the result never starts
                // with a line break. Conditions skipped above add no separator.
                text += string.IsNullOrEmpty(text) ? "" : "\r\n";

                text = text + "IF " + cond.Rule + " THEN ";

                // A fresh list copy of the elements is passed for each condition, while the ref
                // arguments carry the error state forward.
                var condText = BuildConditionText(cond, opt.Elems.ToList(), ref hasErrors, ref errorElems);
                text += condText;
            }

            return text;
        }

        /// <summary>
        /// Returns the name = value part of one condition by reading the target parameter from each
        /// element in turn. duplicatedCond makes the name and value appear once for the whole
        /// group. Each element lacking the parameter is recorded through AppendError, whose marker
        /// text is appended at most once. Example: if w1 holds Mark with value 5 and w2 lacks it,
        /// the result is Mark = 5**MISSING TARGET PROPERTY** and errorElems gains w2.
        /// </summary>
        private string BuildConditionText(PropertyOptCond cond, List<Autodesk.Revit.DB.Element> elems, ref bool hasErrors, ref List<Autodesk.Revit.DB.Element> errorElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildConditionText)}");

            if (cond == null)
            {
                Logger.LogWarning("PropertyOptCond parameter is Nothing in BuildConditionText");
                hasErrors = true;
                return "**ERROR**";
            }

            if (elems == null)
            {
                Logger.LogWarning("Elements list is Nothing in BuildConditionText");
                hasErrors = true;
                return "**ERROR**";
            }

            // A condition with no valid target parameter fails before any element is read. The
            // marker is returned alone and no element is recorded.
            if (cond.ParameterId == null || cond.ParameterId == ElementId.InvalidElementId)
            {
                hasErrors = true;
                return "**MISSING TARGET PROPERTY**";
            }

            var text = "";
            var duplicatedCond = false;

            foreach (var elem in elems)
            {
                if (elem == null)
                {
                    continue;
                }

                // The parameter id's numeric value is cast to BuiltInParameter, so the lookup goes
                // through the built-in parameter overload of get_Parameter.
                var parameter = elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value);
                if (parameter == null)
                {
                    text = AppendError(text, "**MISSING TARGET PROPERTY**", ref hasErrors, elem, errorElems);
                }
                else
                {
                    // The name is written only while no value has been resolved yet.
                    // ResolveElementIdText sets duplicatedCond only when it resolves a name, so
                    // after an error the next element writes the parameter name again.
                    if ((!duplicatedCond && !(parameter.Definition == null)))
                    {
                        text = text + parameter.Definition.Name + " = ";
                    }

                    // A parameter that stores an element id shows the name of the referenced type
                    // or element instead of the raw OptValue.
                    if (parameter.StorageType == StorageType.ElementId)
                    {
                        text += ResolveElementIdText(cond, elem, ref hasErrors, ref errorElems, ref duplicatedCond);
                    }
                    else
                    {
                        if (!duplicatedCond)
                        {
                            text += cond.OptValue;
                            duplicatedCond = true;
                        }
                    }
                }
            }

            return text;
        }

        /// <summary>
        /// Resolves cond.ElementId to display text for id-valued parameters: an ElementType shows
        /// as FamilyName: Name, and any other element shows as its Name. The error paths call
        /// AppendError on an empty string, so they return just the marker and record elem, and the
        /// caller appends that marker to its own text. Once duplicatedCond is set, later calls that
        /// get past the id checks return an empty string.
        /// </summary>
        private string ResolveElementIdText(PropertyOptCond cond, Autodesk.Revit.DB.Element elem, ref bool hasErrors, ref List<Autodesk.Revit.DB.Element> errorElems, ref bool duplicatedCond)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ResolveElementIdText)}");

            if (cond.ElementId == null || cond.ElementId == ElementId.InvalidElementId)
                return AppendError("", "**MISSING TARGET FAMILY OR TYPE**", ref hasErrors, elem, errorElems);

            var e = doc.GetElement(cond.ElementId);
            if (e == null)
                return AppendError("", "**ELEMENT NOT FOUND**", ref hasErrors, elem, errorElems);

            // Example: a type named 36x84 in family Single-Flush yields Single-Flush: 36x84.
            var et = e as ElementType;
            if (et != null)
            {
                if (!duplicatedCond)
                {
                    duplicatedCond = true; // duplicated cond only on nested elements, actual duplicated conditions are stripped out
                    return et.FamilyName + ": " + et.Name;
                }
            }
            else
            {
                if (!duplicatedCond)
                {
                    duplicatedCond = true; // duplicated cond only on nested elements, actual duplicated conditions are stripped out
                    return e.Name;
                }
            }

            return "";
        }

        #endregion
        #region Text Options

        /// <summary>
        /// Runs the same collect, filter and merge pass as the other kinds. A null Elems on a
        /// rebuilt option is replaced with an empty collection so the first Add below cannot hit
        /// null.
        /// </summary>
        private List<TextOpt> BuildTextOptions(View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildTextOptions)}");

            var textOpts = new List<TextOpt>();

            foreach (var opt in OptionTools.GetTextOptions(doc, null, v))
            {
                if (opt == null || opt.Elem == null)
                {
                    Logger.LogWarning("Null TextOpt or Elem in BuildTextOptions");
                    continue;
                }

                var elem = opt.Elem;
                if (!IncludeElemCategory(elem))
                {
                    continue;
                }

                var optTool = OptionTools.GetTextOption(doc, elem);
                if (optTool == null)
                {
                    Logger.LogWarning($"GetTextOption returned null for element {elem.Id}");
                    continue;
                }

                if (optTool.Elems == null)
                    optTool.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();

                var dupOpt = optTool.FindDuplicate(textOpts);

                if (dupOpt == null)
                {
                    optTool.Elems.Add(elem);
                    textOpts.Add(optTool);
                }
                else
                {
                    dupOpt.Elems.Add(elem);
                }
            }

            return textOpts;
        }

        /// <summary>
        /// textOpts comes from BuildTextOptions, which returns a list and adds only non-null
        /// options, so no null checks are made here. Each entry's description is built, filtered
        /// against the condition text, rule-checked and appended.
        /// </summary>
        private void AddTextOptionTools(List<TextOpt> textOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddTextOptionTools)}");

            foreach (var o in textOpts)
            {
                var description = BuildTextOptionDescription(o);

                if (!IncludeCondition(description))
                {
                    continue;
                }

                var hasErrors = ValidateTextOptionRules(o);
                var ot = new OptionTool(OptionToolType.TextOption, description, o.Elems.ToList(), hasErrors);
                vOptionBrowser.OptionTools.Add(ot);
            }
        }

        /// <summary>
        /// Flattens the lines of every condition that has a rule into one CRLF-joined string. A
        /// null option or condition list yields an empty string, which IncludeCondition always
        /// accepts.
        /// </summary>
        private string BuildTextOptionDescription(TextOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildTextOptionDescription)}");

            var conditionLines = new List<string>();

            if (opt == null || opt.Conditions == null)
            {
                Logger.LogWarning("TextOpt or Conditions is Nothing in BuildTextOptionDescription");
                return string.Empty;
            }

            foreach (var cond in opt.Conditions)
            {
                if (cond == null)
                {
                    continue;
                }

                if (string.IsNullOrEmpty(cond.Rule))
                {
                    continue;
                }

                conditionLines.AddRange(GetTextConditionLines(cond));
            }

            return string.Join("\r\n", conditionLines);
        }

        /// <summary>
        /// Emits up to three lines for one condition, always in prefix, text, suffix order. The
        /// prefix and suffix lines need non-empty values, while the text line appears whenever
        /// ReplaceText is set, even with empty text. Example: rule R1 with prefix A-, ReplaceText
        /// off and no suffix gives the single line IF R1 THEN PREFIX = A-. A condition with none of
        /// the three set contributes nothing, so its rule is absent from the description.
        /// </summary>
        private List<string> GetTextConditionLines(TextOptCond cond)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetTextConditionLines)}");

            var conditionLines = new List<string>();

            if (!string.IsNullOrEmpty(cond.Prefix))
                conditionLines.Add($"IF {cond.Rule} THEN PREFIX = {cond.Prefix}");

            if (cond.ReplaceText)
                conditionLines.Add($"IF {cond.Rule} THEN TEXT = {cond.Text}");

            if (!string.IsNullOrEmpty(cond.Suffix))
                conditionLines.Add($"IF {cond.Rule} THEN SUFFIX = {cond.Suffix}");

            return conditionLines;
        }

        /// <summary>
        /// Returns true when the option has errors. A null option or condition list counts as an
        /// error, and the first rule that fails ValidRule ends the scan. Conditions with empty
        /// rules are left out of the description but are still validated here.
        /// </summary>
        private bool ValidateTextOptionRules(TextOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateTextOptionRules)}");

            if (opt == null || opt.Conditions == null)
            {
                Logger.LogWarning("TextOpt or Conditions is Nothing in ValidateTextOptionRules");
                return true;
            }

            foreach (var cond in opt.Conditions)
            {
                if (cond == null)
                {
                    continue;
                }

                var r = new OptRule(lspecfile, cond.Rule);
                var rp = r.ValidRule(lspecfile);
                if ((rp is not null))
                    return true;
            }

            return false;
        }
        #endregion
        #region Transform Options

        /// <summary>
        /// Runs the same pass as BuildTextOptions for transform options, with the same
        /// empty-collection fallback for Elems.
        /// </summary>
        private List<TransformOpt> BuildTransformOptions(View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildTransformOptions)}");

            var transformOpts = new List<TransformOpt>();

            foreach (var opt in OptionTools.GetTransformOptions(doc, null, v))
            {
                if (opt == null || opt.Elem == null)
                {
                    Logger.LogWarning("Null TransformOpt or Elem in BuildTransformOptions");
                    continue;
                }

                var elem = opt.Elem;
                if (!IncludeElemCategory(elem))
                {
                    continue;
                }

                var optTool = OptionTools.GetTransformOption(doc, elem);
                if (optTool == null)
                {
                    Logger.LogWarning($"GetTransformOption returned null for element {elem.Id}");
                    continue;
                }

                if (optTool.Elems == null)
                    optTool.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();

                var dupOpt = optTool.FindDuplicate(transformOpts);

                if (dupOpt == null)
                {
                    optTool.Elems.Add(elem);
                    transformOpts.Add(optTool);
                }
                else
                {
                    dupOpt.Elems.Add(elem);
                }
            }

            return transformOpts;
        }

        /// <summary>
        /// Mirrors AddTextOptionTools. transformOpts comes from BuildTransformOptions, which never
        /// returns null or adds a null option.
        /// </summary>
        private void AddTransformOptionTools(List<TransformOpt> transformOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddTransformOptionTools)}");

            foreach (var o in transformOpts)
            {
                var description = BuildTransformOptionDescription(o);

                if (!IncludeCondition(description))
                {
                    continue;
                }

                var hasErrors = ValidateTransformOptionRules(o);
                var ot = new OptionTool(OptionToolType.TransformOption, description, o.Elems.ToList(), hasErrors);
                vOptionBrowser.OptionTools.Add(ot);
            }
        }

        /// <summary>
        /// Joins the lines from every condition that has a rule with CRLF. A null option or
        /// condition list gives an empty string.
        /// </summary>
        private string BuildTransformOptionDescription(TransformOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildTransformOptionDescription)}");

            if (opt == null)
            {
                Logger.LogWarning("TransformOpt parameter is Nothing");
                return string.Empty;
            }

            if (opt.Conditions == null)
            {
                Logger.LogWarning("TransformOpt has null Conditions collection");
                return string.Empty;
            }

            var conditionLines = new List<string>();

            foreach (var cond in opt.Conditions)
            {
                if (cond == null)
                {
                    Logger.LogWarning("Encountered null TransformOptCond");
                    continue;
                }

                if (string.IsNullOrEmpty(cond.Rule))
                {
                    continue;
                }

                conditionLines.AddRange(GetTransformConditionLines(cond));
            }

            return string.Join("\r\n", conditionLines);
        }

        /// <summary>
        /// Builds one line per active operation, in translate, rotate, mirror, copy order.
        /// Translation needs all three components present and at least one non-zero; rotation needs
        /// both the flag and a non-zero angle. Example: X 0, Y 0, Z 3 with Rotate set and angle 90
        /// gives IF R THEN TRANSLATE 0, 0, 3 followed by IF R THEN ROTATE 90°. The numbers are
        /// formatted by string interpolation, which uses the current culture.
        /// </summary>
        private List<string> GetTransformConditionLines(TransformOptCond cond)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetTransformConditionLines)}");

            var conditionLines = new List<string>();

            if (cond == null)
            {
                Logger.LogWarning("TransformOptCond parameter is Nothing");
                return conditionLines;
            }

            if (cond.X != null && cond.Y != null && cond.Z != null)
                if (cond.X.UserInputTypeDouble != 0 || cond.Y.UserInputTypeDouble != 0 || cond.Z.UserInputTypeDouble != 0)
                    conditionLines.Add($"IF {cond.Rule} THEN TRANSLATE {cond.X.UserInputTypeDouble}, {cond.Y.UserInputTypeDouble}, {cond.Z.UserInputTypeDouble}");

            if (cond.Rotate && cond.RotateAngle != 0)
                conditionLines.Add($"IF {cond.Rule} THEN ROTATE {cond.RotateAngle}°");

            if (cond.Mirror)
                conditionLines.Add($"IF {cond.Rule} THEN MIRROR");

            if (cond.Copy)
                conditionLines.Add($"IF {cond.Rule} THEN COPY");

            return conditionLines;
        }

        /// <summary>
        /// Uses the same error convention as ValidateTextOptionRules: true for null input or at the
        /// first invalid rule, false otherwise.
        /// </summary>
        private bool ValidateTransformOptionRules(TransformOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateTransformOptionRules)}");

            if (opt == null || opt.Conditions == null)
            {
                Logger.LogWarning("TransformOpt or Conditions is Nothing in ValidateTransformOptionRules");
                return true;
            }

            foreach (var cond in opt.Conditions)
            {
                if (cond == null)
                {
                    continue;
                }

                var r = new OptRule(lspecfile, cond.Rule);
                var rp = r.ValidRule(lspecfile);
                if ((rp is not null))
                    return true;
            }

            return false;
        }
        #endregion
        #region Scope Box Options

        /// <summary>
        /// Scope box options are not merged: every option whose scope box passes the category check
        /// becomes its own entry. No condition filter is applied until its description exists.
        /// </summary>
        private List<ScopeBoxOpt> GetValidScopeBoxOptions(View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetValidScopeBoxOptions)}");

            var scopeBoxOpts = new List<ScopeBoxOpt>();

            foreach (var o in OptionTools.GetScopeBoxOptions(doc, null, v, null, false, false))
            {
                if (o == null || o.ScopeBox == null)
                {
                    Logger.LogWarning("Null ScopeBoxOpt or ScopeBox in GetValidScopeBoxOptions");
                    continue;
                }

                if (IncludeElemCategory(o.ScopeBox))
                    scopeBoxOpts.Add(o);
            }

            return scopeBoxOpts;
        }

        /// <summary>
        /// Each entry lists only its scope box as element. When the whole entry is edited,
        /// HandleScopeBoxOptions reads that scope box back as the first selected element.
        /// </summary>
        private void AddScopeBoxOptionTools(List<ScopeBoxOpt> scopeBoxOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddScopeBoxOptionTools)}");

            foreach (var o in scopeBoxOpts)
            {
                var description = BuildScopeBoxOptionDescription(o);

                if (!IncludeCondition(description))
                {
                    continue;
                }

                var hasErrors = ValidateScopeBoxOptionRules(o);
                var elems = new List<Autodesk.Revit.DB.Element> { o.ScopeBox };

                var ot = new OptionTool(OptionToolType.ScopeBoxOption, description, elems, hasErrors);
                vOptionBrowser.OptionTools.Add(ot);
            }
        }

        /// <summary>
        /// Unlike the other kinds, the description is just the rule strings, one per line, with no
        /// IF or THEN wording.
        /// </summary>
        private string BuildScopeBoxOptionDescription(ScopeBoxOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildScopeBoxOptionDescription)}");

            var conditionLines = new List<string>();

            if (opt == null || opt.Conditions == null)
            {
                Logger.LogWarning("ScopeBoxOpt or Conditions is Nothing in BuildScopeBoxOptionDescription");
                return string.Empty;
            }

            foreach (var cond in opt.Conditions)
            {
                if (cond == null)
                {
                    continue;
                }

                if (!string.IsNullOrEmpty(cond.Rule))
                    conditionLines.Add(cond.Rule);
            }

            return string.Join("\r\n", conditionLines);
        }

        /// <summary>
        /// Returns true when the option is null, has no condition list, or any condition's rule
        /// fails ValidRule.
        /// </summary>
        private bool ValidateScopeBoxOptionRules(ScopeBoxOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateScopeBoxOptionRules)}");

            if (opt == null || opt.Conditions == null)
            {
                Logger.LogWarning("ScopeBoxOpt or Conditions is Nothing in ValidateScopeBoxOptionRules");
                return true;
            }

            foreach (var cond in opt.Conditions)
            {
                if (cond == null)
                {
                    continue;
                }

                var r = new OptRule(lspecfile, cond.Rule);
                var rp = r.ValidRule(lspecfile);
                if ((rp is not null))
                    return true;
            }

            return false;
        }
        #endregion
        #region Global Parameter Options

        /// <summary>
        /// Called only when ActiveViewOnly is off. These options skip the category check, and each
        /// entry gets a single element, the option's Elem.
        /// </summary>
        private void AddGlobalParameterOptionTools(List<GlobalParameterOpt> globalParamOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddGlobalParameterOptionTools)}");

            foreach (var o in globalParamOpts)
            {
                var description = BuildGlobalParameterOptionDescription(o);

                if (!IncludeCondition(description))
                {
                    continue;
                }

                var hasErrors = ValidateGlobalParameterOptionRules(o);
                // HandleGlobalParameterOptions casts the first element of the edited entry to
                // GlobalParameter, so this list must keep the option's element first.
                var elems = new List<Autodesk.Revit.DB.Element> { o.Elem };

                var ot = new OptionTool(OptionToolType.GlobalParameterOption, description, elems, hasErrors);
                vOptionBrowser.OptionTools.Add(ot);
            }
        }

        /// <summary>
        /// Produces one line per condition with a rule, naming the element in quotes. Example:
        /// element Wall Height with display value 3000 under rule R gives IF R THEN 'Wall Height' =
        /// 3000. A null option, condition list or element gives an empty string.
        /// </summary>
        private string BuildGlobalParameterOptionDescription(GlobalParameterOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildGlobalParameterOptionDescription)}");

            var conditionLines = new List<string>();

            if (opt == null || opt.Conditions == null || opt.Elem == null)
            {
                Logger.LogWarning("GlobalParameterOpt, Conditions, or Elem is Nothing in BuildGlobalParameterOptionDescription");
                return string.Empty;
            }

            foreach (var cond in opt.Conditions)
            {
                if (cond == null)
                {
                    continue;
                }

                if (!string.IsNullOrEmpty(cond.Rule))
                    conditionLines.Add($"IF {cond.Rule} THEN '{opt.Elem.Name}' = {cond.OptDisplayValue}");
            }

            return string.Join("\r\n", conditionLines);
        }

        /// <summary>
        /// Follows the same error convention as the other validators: true for null input or at the
        /// first invalid rule.
        /// </summary>
        private bool ValidateGlobalParameterOptionRules(GlobalParameterOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateGlobalParameterOptionRules)}");

            if (opt == null || opt.Conditions == null)
            {
                Logger.LogWarning("GlobalParameterOpt or Conditions is Nothing in ValidateGlobalParameterOptionRules");
                return true;
            }

            foreach (var cond in opt.Conditions)
            {
                if (cond == null)
                {
                    continue;
                }

                var r = new OptRule(lspecfile, cond.Rule);
                var rp = r.ValidRule(lspecfile);
                if ((rp is not null))
                    return true;
            }

            return false;
        }
        #endregion
        #region Ext Opening Auto Dims

        /// <summary>
        /// Merges exterior opening dimension settings like the other kinds, but first drops options
        /// whose IsValid() returns false. A null from GetExtOpeningAutoDim is skipped silently. A
        /// null Elems on either the new or the matched option is replaced before adding.
        /// </summary>
        private List<ExtOpeningAutoDim> GetValidExtOpeningAutoDims(View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetValidExtOpeningAutoDims)}");

            var autoDims = new List<ExtOpeningAutoDim>();

            foreach (var o in AutoDimTools.GetExtOpeningAutoDims(doc, null, v))
            {
                if (o == null || o.Elem == null)
                {
                    Logger.LogWarning("Null ExtOpeningAutoDim or Elem in GetValidExtOpeningAutoDims");
                    continue;
                }

                if (!o.IsValid())
                    continue;

                if (!IncludeElemCategory(o.Elem))
                    continue;

                var aDim = AutoDimTools.GetExtOpeningAutoDim(doc, o.Elem);
                if (aDim == null)
                {
                    continue;
                }

                var dupOpt = aDim.FindDuplicate(autoDims);
                if (dupOpt == null)
                {
                    if (aDim.Elems == null)
                        aDim.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();

                    aDim.Elems.Add(o.Elem);
                    autoDims.Add(aDim);
                }
                else
                {
                    if (dupOpt.Elems == null)
                        dupOpt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();

                    dupOpt.Elems.Add(o.Elem);
                }
            }

            return autoDims;
        }

        /// <summary>
        /// Builds, filters, rule-checks and appends one entry per merged setting. autoDims comes
        /// from GetValidExtOpeningAutoDims and so is never null.
        /// </summary>
        private void AddExtOpeningAutoDimTools(List<ExtOpeningAutoDim> autoDims)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddExtOpeningAutoDimTools)}");

            foreach (var a in autoDims)
            {
                var description = BuildExtOpeningAutoDimDescription(a);

                if (!IncludeCondition(description))
                {
                    continue;
                }

                var hasErrors = ValidateExtOpeningAutoDimRules(a);
                var ot = new OptionTool(OptionToolType.ExtOpeningAutoDim, description, a.Elems.ToList(), hasErrors);
                vOptionBrowser.OptionTools.Add(ot);
            }
        }

        private string BuildExtOpeningAutoDimDescription(ExtOpeningAutoDim opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildExtOpeningAutoDimDescription)}");

            var conditionLines = new List<string>();

            if (opt == null || opt.Conditions == null)
            {
                Logger.LogWarning("ExtOpeningAutoDim or Conditions is Nothing in BuildExtOpeningAutoDimDescription");
                return string.Empty;
            }

            foreach (var cond in opt.Conditions)
            {
                if (cond == null || cond.ViewId == null)
                {
                    continue;
                }

                var viewName = doc.GetElement(cond.ViewId)?.Name;
                if (string.IsNullOrEmpty(viewName))
                {
                    continue;
                }

                var dimDirections = GetDimensionDirections(cond);
                var dimLocations = GetDimensionLocations(cond);

                var line = $"Dimension To {dimDirections} @{dimLocations} In {viewName}";

                if (!string.IsNullOrEmpty(cond.Rule))
                    line += $" If {cond.Rule}";

                conditionLines.Add(line);
            }

            return string.Join("\r\n", conditionLines);
        }

        /// <summary>
        /// Joins the directions with slashes in the fixed order LEFT, RIGHT, CENTER. With no flags
        /// set the result is empty, and the line reads Dimension To followed by two spaces.
        /// </summary>
        private string GetDimensionDirections(ExtOpeningAutoDimCond cond)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetDimensionDirections)}");

            var directions = new List<string>();

            if (cond.DimLeft)
                directions.Add("LEFT");

            if (cond.DimRight)
                directions.Add("RIGHT");

            if (cond.DimCenter)
                directions.Add("CENTER");

            return string.Join("/", directions);
        }

        /// <summary>
        /// Joins the locations with slashes in the fixed order FRONT, BACK, LEFT, RIGHT; for
        /// example, IsBack and IsRight give BACK/RIGHT.
        /// </summary>
        private string GetDimensionLocations(ExtOpeningAutoDimCond cond)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetDimensionLocations)}");

            var locations = new List<string>();

            if (cond.IsFront)
                locations.Add("FRONT");

            if (cond.IsBack)
                locations.Add("BACK");

            if (cond.IsLeft)
                locations.Add("LEFT");

            if (cond.IsRight)
                locations.Add("RIGHT");

            return string.Join("/", locations);
        }

        /// <summary>
        /// Validates every non-null condition, including those left out of the description because
        /// their view was not found.
        /// </summary>
        private bool ValidateExtOpeningAutoDimRules(ExtOpeningAutoDim opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateExtOpeningAutoDimRules)}");

            if (opt == null || opt.Conditions == null)
            {
                Logger.LogWarning("ExtOpeningAutoDim or Conditions is Nothing in ValidateExtOpeningAutoDimRules");
                return true;
            }

            foreach (var cond in opt.Conditions)
            {
                if (cond == null)
                {
                    continue;
                }

                var r = new OptRule(lspecfile, cond.Rule);
                var rp = r.ValidRule(lspecfile);
                if ((rp is not null))
                    return true;
            }

            return false;
        }
        #endregion
        #region Workset Options

        /// <summary>
        /// The caller passes only worksets that have a rule. Unlike the other kinds, the condition
        /// filter is applied to the raw rule. The element list is gathered from the workset itself
        /// rather than from stored options, with no category check.
        /// </summary>
        private void AddWorksetOptionTools(List<WorksetModel> worksets)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddWorksetOptionTools)}");

            foreach (var wsm in worksets)
            {
                if (IncludeCondition(wsm.Rule))
                {
                    var e = GetWorksetElements(wsm.Workset.Id);
                    var hasErrors = ValidateWorksetRule(wsm.Rule);
                    var description = BuildWorksetOptionDescription(wsm);
                    var ot = new OptionTool(OptionToolType.WorksetOption, description, e, hasErrors);
                    vOptionBrowser.OptionTools.Add(ot);
                }
            }
        }

        /// <summary>
        /// The false second argument of ElementWorksetFilter keeps elements that are in the workset
        /// rather than inverting the test. The collector is not scoped to a view or limited to
        /// instances, so everything in the workset that the filter passes is returned.
        /// </summary>
        private List<Autodesk.Revit.DB.Element> GetWorksetElements(WorksetId worksetId)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetWorksetElements)}");

            if (worksetId == null)
            {
                Logger.LogWarning("WorksetId is Nothing in GetWorksetElements");
                return new List<Autodesk.Revit.DB.Element>();
            }

            var fec = new FilteredElementCollector(doc);
            var filter = new ElementWorksetFilter(worksetId, false);
            return fec.WherePasses(filter).ToElements().ToList();
        }

        /// <summary>
        /// Returns true when the rule has an error, in the same sense as the other validators.
        /// </summary>
        private bool ValidateWorksetRule(string rule)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateWorksetRule)}");

            var r = new OptRule(lspecfile, rule);
            return r.ValidRule(lspecfile) != null;
        }

        /// <summary>
        /// Example: workset Furniture with rule R gives KEEP 'Furniture' IF R.
        /// </summary>
        private string BuildWorksetOptionDescription(WorksetModel wsm)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildWorksetOptionDescription)}");

            return $"KEEP '{wsm.Workset.Name}' IF {wsm.Rule}";
        }
        #endregion
        #region Interior Auto Dim Lines

        /// <summary>
        /// Interior dimension lines are neither merged nor filtered, and AddOptionTools calls this
        /// only when the condition filter is empty. Each entry's elements are the ones
        /// BuildIntAutoDimLineDescription collects.
        /// </summary>
        private void AddIntAutoDimLineTools(List<IntAutoDimLine> autoDimLines)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddIntAutoDimLineTools)}");

            foreach (var iadl in autoDimLines)
            {
                var hasErrors = false;
                var elems = new List<Autodesk.Revit.DB.Element>();
                var description = BuildIntAutoDimLineDescription(iadl, out hasErrors, out elems);
                var ot = new OptionTool(OptionToolType.IntAutoDimLine, description, elems, hasErrors);
                vOptionBrowser.OptionTools.Add(ot);
            }
        }

        private string BuildIntAutoDimLineDescription(IntAutoDimLine iadl, out bool hasErrors, out List<Autodesk.Revit.DB.Element> elems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildIntAutoDimLineDescription)}");

            elems = new List<Autodesk.Revit.DB.Element>();
            var text = new StringBuilder();
            hasErrors = false;

            if (iadl == null || iadl.DimensionLineId == null)
            {
                Logger.LogWarning("IntAutoDimLine or DimensionLineId is Nothing in BuildIntAutoDimLineDescription");
                hasErrors = true;
                return "**ERROR: INVALID DIMENSION LINE**";
            }

            var dimLine = doc.GetElement(iadl.DimensionLineId);
            if (dimLine == null || dimLine.OwnerViewId == null)
            {
                Logger.LogWarning("DimLine or OwnerViewId is Nothing in BuildIntAutoDimLineDescription");
                hasErrors = true;
                return "**ERROR: DIMENSION LINE NOT FOUND**";
            }

            var view = doc.GetElement(dimLine.OwnerViewId);
            if (view == null)
            {
                Logger.LogWarning("View is Nothing in BuildIntAutoDimLineDescription");
                hasErrors = true;
                return "**ERROR: VIEW NOT FOUND**";
            }

            elems.Add(dimLine);
            text.Append("Interior Auto Dimension");

            // An offset line takes precedence: the exterior orientation is described only when no
            // valid offset line id is set.
            if ((iadl.OffsetLineId != null) && (iadl.OffsetLineId != ElementId.InvalidElementId))
            {
                try
                {
                    var offsetLine = doc.GetElement(iadl.OffsetLineId);
                    if (offsetLine == null)
                        throw new InvalidOperationException($"Offset line {iadl.OffsetLineId} not found");
                    elems.Add(offsetLine);
                    text.Append(" w/Offset Line");
                }
                catch (Exception ex)
                {
                    text = new StringBuilder(AppendError(text.ToString(), "**MISSING OFFSET LINE**", ref hasErrors, (Autodesk.Revit.DB.Element)dimLine, elems));
                    Logger.LogWarning(ex);
                }
            }
            else if (iadl.ExteriorOrientation != Orientation.None)
            {
                text.Append(" @Exterior ").Append(iadl.ExteriorOrientation.ToString());
            }

            text.Append(" In ").Append(view.Name);

            // A spline dimension line needs an offset line id or an exterior orientation. With
            // neither, the marker goes after the view name, for example Interior Auto Dimension In
            // Level 2**SPLINE NEEDS OFFSET LINE OR EXT. ORIENTATION**.
            if ((dimLine is DetailNurbSpline) && (((iadl.OffsetLineId == null) || (iadl.OffsetLineId == ElementId.InvalidElementId)) && (iadl.ExteriorOrientation == Orientation.None)))
            {
                text = new StringBuilder(AppendError(text.ToString(), "**SPLINE NEEDS OFFSET LINE OR EXT. ORIENTATION**", ref hasErrors, (Autodesk.Revit.DB.Element)dimLine, elems));
            }

            return text.ToString();
        }
        #endregion
        #region Int Auto Dim Wall Overrides

        /// <summary>
        /// Merges interior wall overrides per element like the other kinds. Options rebuilt as null
        /// are skipped, null Elems are replaced before adding, and no condition filter is applied.
        /// </summary>
        private List<IntAutoDimWallOverride> GetValidIntAutoDimWallOverrides(View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetValidIntAutoDimWallOverrides)}");

            var ovrRides = new List<IntAutoDimWallOverride>();

            foreach (var o in AutoDimTools.GetIntAutoDimWallOverrides(doc, null, v))
            {
                if (o == null || o.Elem == null)
                {
                    Logger.LogWarning("Null IntAutoDimWallOverride or Elem in GetValidIntAutoDimWallOverrides");
                    continue;
                }

                if (!IncludeElemCategory(o.Elem))
                    continue;

                var aDim = AutoDimTools.GetIntAutoDimWallOverride(o.Elem);
                if (aDim == null)
                {
                    continue;
                }

                var dupOpt = aDim.FindDuplicate(ovrRides);
                if (dupOpt == null)
                {
                    if (aDim.Elems == null)
                        aDim.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();

                    aDim.Elems.Add(o.Elem);
                    ovrRides.Add(aDim);
                }
                else
                {
                    if (dupOpt.Elems == null)
                        dupOpt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();

                    dupOpt.Elems.Add(o.Elem);
                }
            }

            return ovrRides;
        }

        /// <summary>
        /// The entry's elements are the merged override's Elems. The list from the description
        /// method goes in as the error elements and is always empty.
        /// </summary>
        private void AddIntAutoDimWallOverrideTools(List<IntAutoDimWallOverride> ovrRides)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddIntAutoDimWallOverrideTools)}");

            foreach (var o in ovrRides)
            {
                var hasErrors = false;
                var elems = new List<Autodesk.Revit.DB.Element>();
                var description = BuildIntAutoDimWallOverrideDescription(o, out hasErrors, out elems);
                var ot = new OptionTool(OptionToolType.IntAutoDimWallOverride, description, o.Elems.ToList(), hasErrors, elems);
                vOptionBrowser.OptionTools.Add(ot);
            }
        }

        /// <summary>
        /// Returns the override's own Description text and never reports an error.
        /// </summary>
        private string BuildIntAutoDimWallOverrideDescription(IntAutoDimWallOverride opt, out bool hasErrors, out List<Autodesk.Revit.DB.Element> errorElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildIntAutoDimWallOverrideDescription)}");

            hasErrors = false;
            errorElems = new List<Autodesk.Revit.DB.Element>();

            var text = opt.Description;

            return text;
        }
        #endregion
        #region Linked File Options

        /// <summary>
        /// Linked file options are filtered on the raw rule before merging, as object options are.
        /// Each is rebuilt with GetLinkedFileOption passing false, and null rebuilds are skipped
        /// silently.
        /// </summary>
        private List<LinkedFileOpt> GetValidLinkedFileOptions(View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetValidLinkedFileOptions)}");

            var linkedFileOpts = new List<LinkedFileOpt>();

            foreach (var o in OptionTools.GetLinkedFileOptions(doc, null, v))
            {
                if (o == null || o.Elem == null)
                {
                    Logger.LogWarning("Null LinkedFileOpt or Elem in GetValidLinkedFileOptions");
                    continue;
                }

                var elem = o.Elem;
                if (!IncludeElemCategory(elem))
                {
                    continue;
                }

                if (!IncludeCondition(o.Rule))
                {
                    continue;
                }

                var lOpt = OptionTools.GetLinkedFileOption(doc, elem, false);
                if (lOpt == null)
                {
                    continue;
                }

                var dupOpt = lOpt.FindDuplicate(linkedFileOpts);
                if (dupOpt == null)
                {
                    if (lOpt.Elems == null)
                        lOpt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();

                    lOpt.Elems.Add(elem);
                    linkedFileOpts.Add(lOpt);
                }
                else
                {
                    if (dupOpt.Elems == null)
                        dupOpt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();

                    dupOpt.Elems.Add(elem);
                }
            }

            return linkedFileOpts;
        }

        /// <summary>
        /// Appends one entry per merged option, passing the elements recorded for invalid rules as
        /// error elements. No condition filter is applied to the description here.
        /// </summary>
        private void AddLinkedFileOptionTools(List<LinkedFileOpt> linkedFileOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddLinkedFileOptionTools)}");

            foreach (var o in linkedFileOpts)
            {
                var elems = new List<Autodesk.Revit.DB.Element>();
                var hasErrors = false;
                var description = BuildLinkedFileOptionDescription(o, out hasErrors, out elems);
                var ot = new OptionTool(OptionToolType.LinkedFileOption, description, o.Elems.ToList(), hasErrors, elems);
                vOptionBrowser.OptionTools.Add(ot);
            }
        }

        /// <summary>
        /// Produces one line per non-null condition, even one with an empty rule, in the form IF
        /// rule LOAD path. A rule that fails ValidRule gets the marker appended and the option's
        /// first element recorded; with no elements, FirstOrDefault gives null and only hasErrors
        /// is set. Example: an invalid rule R with path new.dwg gives IF R LOAD new.dwg**INVALID
        /// RULE**.
        /// </summary>
        private string BuildLinkedFileOptionDescription(LinkedFileOpt opt, out bool hasErrors, out List<Autodesk.Revit.DB.Element> errorElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildLinkedFileOptionDescription)}");

            var conditionLines = new List<string>();
            hasErrors = false;
            errorElems = new List<Autodesk.Revit.DB.Element>();

            if (opt == null || opt.Conditions == null)
            {
                Logger.LogWarning("LinkedFileOpt or Conditions is Nothing in BuildLinkedFileOptionDescription");
                return string.Empty;
            }

            foreach (var cond in opt.Conditions)
            {
                if (cond == null)
                {
                    continue;
                }

                var line = $"IF {cond.Rule} LOAD {cond.NewFilePath}";

                var r = new OptRule(lspecfile, cond.Rule);
                if (r.ValidRule(lspecfile) != null)
                {
                    line = AppendError(line, "**INVALID RULE**", ref hasErrors, opt.Elems?.FirstOrDefault(), errorElems);
                }

                conditionLines.Add(line);
            }

            return string.Join("\r\n", conditionLines);
        }
        #endregion

        /// <summary>
        /// Shared error helper. It appends the marker only when the text does not already contain
        /// it, always sets hasErrors, and records elem when both elem and the list exist. Example:
        /// two calls with the same marker on Mark = 5 leave Mark = 5 plus one marker, while
        /// errorElems gains one element per call, duplicates included.
        /// </summary>
        private string AppendError(string currentText, string errorMessage, ref bool hasErrors, Autodesk.Revit.DB.Element elem, List<Autodesk.Revit.DB.Element> errorElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AppendError)}");

            if (!currentText.Contains(errorMessage))
                currentText = currentText + errorMessage;

            hasErrors = true;

            if (elem != null && errorElems != null)
                errorElems.Add(elem);

            return currentText;
        }

        /// <summary>
        /// The order of the blocks fixes the order of kinds in the browser. Global parameter and
        /// workset entries are skipped under ActiveViewOnly. Interior dimension lines and wall
        /// overrides are skipped whenever a condition filter is set.
        /// </summary>
        private void AddOptionTools(View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddOptionTools)}");

            // object options

            if (vOptionBrowser.ShowObjectOptions)
                AddObjectOptionTools(BuildObjectOptions(v));

            // property options

            if (vOptionBrowser.ShowPropertyOptions)
                AddPropertyOptionTools(BuildPropertyOptions(v));

            // text options

            if (vOptionBrowser.ShowTextOptions)
                AddTextOptionTools(BuildTextOptions(v));

            // transform options 

            if (vOptionBrowser.ShowTransformOptions)
                AddTransformOptionTools(BuildTransformOptions(v));

            // scope box options

            if (vOptionBrowser.ShowScopeBoxOptions)
                AddScopeBoxOptionTools(GetValidScopeBoxOptions(v));

            // global parameter options

            if (vOptionBrowser.ShowGlobalParameterOptions && !vOptionBrowser.ActiveViewOnly)
                AddGlobalParameterOptionTools(OptionTools.GetGlobalParameterOptions(doc));

            // ext opening auto dim

            if (vOptionBrowser.ShowExtOpeningAutoDims)
                AddExtOpeningAutoDimTools(GetValidExtOpeningAutoDims(v));

            // worksets

            if (vOptionBrowser.ShowWorksetOptions && !vOptionBrowser.ActiveViewOnly)
            {
                var worksetModelList = ProjectTools.GetWorksets(doc);

                // Worksets without a rule carry no option and are left out before any entries are
                // built.
                var wsmFiltered = worksetModelList.Where(wsm => !string.IsNullOrEmpty(wsm.Rule)).ToList();

                AddWorksetOptionTools(wsmFiltered);
            }

            // interior auto dim lines

            if (vOptionBrowser.ShowIntAutoDimLines && string.IsNullOrEmpty(vOptionBrowser.ConditionContains))
                AddIntAutoDimLineTools(AutoDimTools.GetIntAutoDimLines(doc, null, v));

            // interior auto dim wall overrides

            if (vOptionBrowser.ShowIntAutoDimWallOverrides && string.IsNullOrEmpty(vOptionBrowser.ConditionContains))
                AddIntAutoDimWallOverrideTools(GetValidIntAutoDimWallOverrides(v));

            // linked file options

            if (vOptionBrowser.ShowLinkedFileOptions)
                AddLinkedFileOptionTools(GetValidLinkedFileOptions(v));
        }

        /// <summary>
        /// Chooses the elements an edit acts on. When the handler's EditSelElemsOnly is set, these
        /// are the rows the user picked in the element grid; otherwise they are every element of
        /// the selected entry. Either way a new list is returned, and a null window, handler or
        /// selection gives an empty list.
        /// </summary>
        public List<Autodesk.Revit.DB.Element> GetSelElems()
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetSelElems)}");

            if (vOptionBrowser is null)
            {
                Logger.LogWarning("vOptionBrowser is Nothing in GetSelElems");
                return new List<Autodesk.Revit.DB.Element>();
            }

            if (vOptionBrowser.m_Handler is null)
            {
                Logger.LogWarning("vOptionBrowser.m_Handler is Nothing in GetSelElems");
                return new List<Autodesk.Revit.DB.Element>();
            }

            if (vOptionBrowser.m_Handler.EditSelElemsOnly)
            {
                if (vOptionBrowser.SelOptionToolElements is null)
                {
                    Logger.LogWarning("SelOptionToolElements is Nothing in GetSelElems");
                    return new List<Autodesk.Revit.DB.Element>();
                }

                return vOptionBrowser.SelOptionToolElements.ToList();
            }
            else
            {
                if (vOptionBrowser.SelOptionTool is null || vOptionBrowser.SelOptionTool.Elems is null)
                {
                    Logger.LogWarning("SelOptionTool or Elems is Nothing in GetSelElems");
                    return new List<Autodesk.Revit.DB.Element>();
                }

                return vOptionBrowser.SelOptionTool.Elems.ToList();
            }
        }

        /// <summary>
        /// Elements without a category are always excluded, even when ShowAllCategories is set,
        /// because that check comes first. Otherwise an element passes when its category name
        /// matches a checked entry ignoring case, for example Doors against a checked doors entry.
        /// </summary>
        private bool IncludeElemCategory(Autodesk.Revit.DB.Element elem)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(IncludeElemCategory)}");

            if (elem == null)
            {
                Logger.LogWarning("Element is Nothing in IncludeElemCategory");
                return false;
            }

            if (elem.Category == null)
            {
                Logger.LogWarning($"Element {elem.Id} has no category in IncludeElemCategory");
                return false;
            }

            if (!vOptionBrowser.ShowAllCategories)
            {
                foreach (var cm in vOptionBrowser.Categories)
                {
                    if (cm == null || cm.Category == null)
                    {
                        Logger.LogWarning("CategoryModel or Category is Nothing in IncludeElemCategory");
                        continue;
                    }

                    if ((elem.Category != null && cm.IsChecked && string.CompareOrdinal(elem.Category.Name.ToLower(), cm.Category.Name.ToLower()) == 0))
                        return true;
                }

                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Passes everything when no filter text is set, and also passes an empty description, so
        /// entries with empty text are never hidden. Otherwise it is a case-insensitive substring
        /// test: the filter door matches IF Door_Type = A.
        /// </summary>
        private bool IncludeCondition(string txt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(IncludeCondition)}");

            if (string.IsNullOrEmpty(vOptionBrowser.ConditionContains))
                return true;

            if (string.IsNullOrEmpty(txt))
                return true;

            return txt.ToLower().Contains(vOptionBrowser.ConditionContains.ToLower());
        }

        /// <summary>
        /// Converts the grid's selected rows to element ids for the caller. Rows for Revit link
        /// types, or for elements named after their category, are expanded to their placed
        /// instances. The cast is sound because GetLinkedElementIds returns a List&lt;ElementId&gt;
        /// on every path. Rows with no category, or that are no longer valid, are skipped.
        /// </summary>
        public List<ElementId> GetSelectedElems()
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetSelectedElems)}");

            var elemIds = new List<ElementId>();

            if (vOptionBrowser == null || vOptionBrowser.dgOptionToolElements == null)
            {
                Logger.LogWarning("vOptionBrowser or dgOptionToolElements is Nothing in GetSelectedElems");
                return elemIds;
            }

            foreach (Autodesk.Revit.DB.Element o in vOptionBrowser.dgOptionToolElements.SelectedItems)
            {
                if (o == null || o.Category == null)
                {
                    Logger.LogWarning("Element or Category is Nothing in GetSelectedElems");
                    continue;
                }

                if (!o.IsValidObject)
                {
                    Logger.LogWarning($"Element {o.Id} is not a valid object in GetSelectedElems");
                    continue;
                }

                // These are the same two tests GetLinkedElementIds branches on, so a row that gets
                // here always goes through one of its two scans.
                if ((o.Category.BuiltInCategory == BuiltInCategory.OST_RvtLinks || string.CompareOrdinal(o.Category.Name.ToString(), o.Name) == 0))
                {
                    if (o.IsValidObject)
                        elemIds.AddRange((List<ElementId>)GetLinkedElementIds(o));
                }
                else
                {
                    if (o.IsValidObject)
                        elemIds.Add(o.Id);
                }
            }

            return elemIds;
        }

        #region Option Tool Entities

        /// <summary>
        /// A new map is built on each call. Workset and interior dimension line types have no
        /// entry, so RemoveOptionToolEntities returns without changes for them.
        /// </summary>
        private Dictionary<OptionToolType, SchemaDto> GetOptionToolSchemas()
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetOptionToolSchemas)}");

            return new Dictionary<OptionToolType, SchemaDto>
    {
        { OptionToolType.ObjectOption, SchemaProvider.ObjectOptionSchema() },
        { OptionToolType.PropertyOption, SchemaProvider.PropertyOptionSchema() },
        { OptionToolType.TextOption, SchemaProvider.TextOptionSchema() },
        { OptionToolType.TransformOption, SchemaProvider.TransformOptionSchema() },
        { OptionToolType.ScopeBoxOption, SchemaProvider.ScopeBoxOptionSchema() },
        { OptionToolType.GlobalParameterOption, SchemaProvider.GlobalParameterOptionSchema() },
        { OptionToolType.ExtOpeningAutoDim, SchemaProvider.ExtOpeningAutoDimSchema() },
        { OptionToolType.IntAutoDimWallOverride, SchemaProvider.IntAutoDimWallInstanceOverridesSchema() },
        { OptionToolType.LinkedFileOption, SchemaProvider.LinkedFileOptionSchema() },
    };
        }

        /// <summary>
        /// For each element, deletes the stored entity of the schema that belongs to the entry's
        /// type, but only when the element has a valid entity of that schema. Elements without one
        /// are left alone.
        /// </summary>
        public void RemoveOptionToolEntities(OptionTool ot, List<Autodesk.Revit.DB.Element> elems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(RemoveOptionToolEntities)}");

            if (ot == null)
            {
                Logger.LogWarning("OptionTool is Nothing in RemoveOptionToolEntities");
                return;
            }

            if (elems == null)
            {
                Logger.LogWarning("Elements list is Nothing in RemoveOptionToolEntities");
                return;
            }

            var schemaMap = GetOptionToolSchemas();
            if (!schemaMap.ContainsKey(ot.Type))
                return;

            var schema = schemaMap[ot.Type];

            if (schema == null)
            {
                Logger.LogWarning($"Schema is Nothing for OptionToolType {ot.Type} in RemoveOptionToolEntities");
                return;
            }

            foreach (var elem in elems)
            {
                if (elem == null)
                {
                    Logger.LogWarning("Element is Nothing in RemoveOptionToolEntities loop");
                    continue;
                }

                var elemAdapter = ElementDaoFactory.Create(elem);
                if (elemAdapter == null)
                {
                    Logger.LogWarning($"ElementDao is Nothing for element {elem.Id} in RemoveOptionToolEntities");
                    continue;
                }

                var entity = elemAdapter.GetEntity(schema);
                if (entity != null && entity.IsValid())
                    elemAdapter.DeleteEntity(schema);
            }
        }

        /// <summary>
        /// Reads vOptionBrowser.SelOptionTool without a null check, so an entry must be selected
        /// first. Workset and interior dimension line entries have no case here and do nothing.
        /// </summary>
        public void EditOptionToolEntities(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(EditOptionToolEntities)}");

            switch (vOptionBrowser.SelOptionTool.Type)
            {
                case OptionToolType.ObjectOption:
                    HandleObjectOptions(SelElems);
                    break;
                case OptionToolType.PropertyOption:
                    HandlePropertyOptions(SelElems);
                    break;
                case OptionToolType.TextOption:
                    HandleTextOptions(SelElems);
                    break;
                case OptionToolType.TransformOption:
                    HandleTransformOptions(SelElems);
                    break;
                case OptionToolType.ScopeBoxOption:
                    HandleScopeBoxOptions(SelElems);
                    break;
                case OptionToolType.GlobalParameterOption:
                    HandleGlobalParameterOptions(SelElems);
                    break;
                case OptionToolType.ExtOpeningAutoDim:
                    HandleExtOpeningAutoDims(SelElems);
                    break;
                case OptionToolType.IntAutoDimWallOverride:
                    HandleIntAutoDimWallOverrides(SelElems);
                    break;
                case OptionToolType.LinkedFileOption:
                    HandleLinkedFileOptions(SelElems);
                    break;
            }
        }

        /// <summary>
        /// Edits are allowed only when the selected elements share exactly one distinct option;
        /// zero or several mean the browser no longer matches the document, and the user is told to
        /// refresh. EditOpt is the option to change and OriginalOpt a separate read from its
        /// element. A confirmed dialog saves and rebuilds the list.
        /// </summary>
        private void HandleObjectOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleObjectOptions)}");

            var opts = OptionTools.GetDistinctObjectOptions(SelElems).ToList();

            if (opts.Count == 1)
            {
                var editObjectOpt = new EditObjectOpt(doc.ActiveView);
                editObjectOpt.IsModalDialog = true;
                editObjectOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                editObjectOpt.EditOpt = opts[0];
                editObjectOpt.OriginalOpt = OptionTools.GetObjectOption(editObjectOpt.EditOpt.Elem);
                editObjectOpt.SelElemCount = editObjectOpt.EditOpt.Elems.Count;

                var interopHelper = new WindowInteropHelper(editObjectOpt);
                // Setting the owner to Revit's main window handle parents the WPF dialog to Revit,
                // so it stays above Revit while open.
                interopHelper.Owner = uiapp.MainWindowHandle;

                var result = editObjectOpt.ShowDialog();
                if (result ?? false)
                {
                    OptionTools.SaveObjectOptions(doc, editObjectOpt.EditOpt);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Applies the same one-distinct-option rule as object options. PrepareForEdit must run
        /// before Properties is read, and an option with no properties shows an information box
        /// instead of the dialog. Conditions[0] is selected as the starting condition.
        /// </summary>
        private void HandlePropertyOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandlePropertyOptions)}");

            var opts = OptionTools.GetDistinctPropertyOptions(doc, SelElems);

            if (opts.Count == 1)
            {
                var editPropOpt = opts[0];
                editPropOpt.PrepareForEdit(doc);

                if (editPropOpt.Properties.Count > 0)
                {
                    var editPropertyDialog = new EditPropertyOpt(doc.ActiveView);
                    editPropertyDialog.EditOpt = editPropOpt;
                    editPropertyDialog.OriginalOpt = OptionTools.GetPropertyOption(doc, editPropOpt.Elem);
                    editPropertyDialog.EditOpt.SelCond = editPropOpt.Conditions[0];
                    editPropertyDialog.SelElemCount = editPropOpt.Elems.Count;
                    editPropertyDialog.IsModalDialog = true;
                    editPropertyDialog.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

                    var interopHelper = new WindowInteropHelper(editPropertyDialog);
                    interopHelper.Owner = uiapp.MainWindowHandle;

                    var result = editPropertyDialog.ShowDialog();
                    if (result ?? false)
                    {
                        OptionTools.SavePropertyOptions(doc, editPropertyDialog.EditOpt);
                        RefreshOptionBrowser();
                    }
                }
                else
                {
                    MessageBox.Show("Selected Object(s) has no Properties.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Follows the same flow as property editing without the properties check. Conditions[0]
        /// must exist because it is selected as the starting condition.
        /// </summary>
        private void HandleTextOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleTextOptions)}");

            var opts = OptionTools.GetDistinctTextOptions(doc, SelElems);

            if (opts.Count == 1)
            {
                var editTextOpt = new EditTextOpt(doc.ActiveView);
                editTextOpt.EditOpt = opts[0];
                editTextOpt.OriginalOpt = OptionTools.GetTextOption(doc, editTextOpt.EditOpt.Elem);
                editTextOpt.EditOpt.SelCond = editTextOpt.EditOpt.Conditions[0];
                editTextOpt.SelElemCount = editTextOpt.EditOpt.Elems.Count;
                editTextOpt.IsModalDialog = true;
                editTextOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

                var interopHelper = new WindowInteropHelper(editTextOpt);
                interopHelper.Owner = uiapp.MainWindowHandle;

                var result = editTextOpt.ShowDialog();
                if (result ?? false)
                {
                    OptionTools.SaveTextOptions(doc, editTextOpt.EditOpt);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Follows the same flow as text editing, except that this dialog also receives the
        /// document and the starting condition is set on the dialog rather than on EditOpt.
        /// </summary>
        private void HandleTransformOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleTransformOptions)}");

            var opts = OptionTools.GetDistinctTransformOptions(doc, SelElems);

            if (opts.Count == 1)
            {
                var editTransformOpt = new EditTransformOpt(doc.ActiveView, doc);
                editTransformOpt.EditOpt = opts[0];
                editTransformOpt.OriginalOpt = OptionTools.GetTransformOption(doc, editTransformOpt.EditOpt.Elem);
                editTransformOpt.SelCond = editTransformOpt.EditOpt.Conditions[0];
                editTransformOpt.SelElemCount = editTransformOpt.EditOpt.Elems.Count;
                editTransformOpt.IsModalDialog = true;
                editTransformOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

                var interopHelper = new WindowInteropHelper(editTransformOpt);
                interopHelper.Owner = uiapp.MainWindowHandle;

                var result = editTransformOpt.ShowDialog();
                if (result ?? false)
                {
                    OptionTools.SaveTransformOptions(doc, editTransformOpt.EditOpt);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Uses the first selected element as the scope box, with no distinct-option check. If
        /// GetScopeBoxOptionForEdit finds no option, the user is asked to refresh. The option
        /// handed to the dialog, cAdSb, is the object saved on confirmation, while a second call
        /// supplies OriginalScopeBoxOpt.
        /// </summary>
        private void HandleScopeBoxOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleScopeBoxOptions)}");

            var editScopeBoxOpt = new EditScopeBoxOpt(doc.ActiveView);
            editScopeBoxOpt.ScopeBoxOpt.ScopeBox = SelElems[0];

            var cAdSb = OptionTools.GetScopeBoxOptionForEdit(doc, SelElems[0]);
            if (cAdSb != null)
            {
                editScopeBoxOpt.ScopeBoxOpt = cAdSb;
                editScopeBoxOpt.OriginalScopeBoxOpt = OptionTools.GetScopeBoxOptionForEdit(doc, SelElems[0]);
                editScopeBoxOpt.IsModalDialog = true;
                editScopeBoxOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

                var interopHelper = new WindowInteropHelper(editScopeBoxOpt);
                interopHelper.Owner = uiapp.MainWindowHandle;

                var result = editScopeBoxOpt.ShowDialog();
                if (result ?? false)
                {
                    string rulePartsStr = "";
                    OptionTools.SaveScopeBoxOption(doc, cAdSb, ref rulePartsStr);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Casts the first selected element to GlobalParameter, which holds because the entry's
        /// only element is the option's Elem. The dialog opens only when the option has at least
        /// one condition, and no owner or modal flag is set on it here.
        /// </summary>
        private void HandleGlobalParameterOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleGlobalParameterOptions)}");

            var gp = (GlobalParameter)SelElems[0];
            var editGlobalParamOpt = new EditGlobalParameterOpt(OptionTools.GetGlobalParameterOption(doc, gp));
            editGlobalParamOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

            if (editGlobalParamOpt.EditOpt.Conditions.Count > 0)
            {
                var result = editGlobalParamOpt.ShowDialog();
                if (result ?? false)
                {
                    OptionTools.SaveGlobalParameterOption(doc, editGlobalParamOpt.EditOpt);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Both the option being edited and the separate original read are prepared for edit before
        /// the dialog opens. Conditions[0] becomes the starting condition.
        /// </summary>
        private void HandleExtOpeningAutoDims(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleExtOpeningAutoDims)}");

            var opts = OptionTools.GetDistinctExtOpeningAutoDims(doc, SelElems);

            if (opts.Count == 1)
            {
                var editAutoDim = new EditExtOpeningAutoDim();
                editAutoDim.EditOpt = opts[0];
                editAutoDim.EditOpt.PrepareForEdit(doc);
                editAutoDim.OriginalOpt = AutoDimTools.GetExtOpeningAutoDim(doc, editAutoDim.EditOpt.Elem);
                editAutoDim.OriginalOpt.PrepareForEdit(doc);
                editAutoDim.SelCond = editAutoDim.EditOpt.Conditions[0];
                editAutoDim.SelElemCount = editAutoDim.EditOpt.Elems.Count;
                editAutoDim.IsModalDialog = true;
                editAutoDim.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

                var interopHelper = new WindowInteropHelper(editAutoDim);
                interopHelper.Owner = uiapp.MainWindowHandle;

                var result = editAutoDim.ShowDialog();
                if (result ?? false)
                {
                    AutoDimTools.SaveExtOpeningAutoDims(doc, editAutoDim.EditOpt);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// PrepareForEdit runs on the dialog only after the override, its original and the element
        /// count have been assigned.
        /// </summary>
        private void HandleIntAutoDimWallOverrides(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleIntAutoDimWallOverrides)}");

            var opts = AutoDimTools.GetDistinctIntAutoDimWallOverrides(SelElems);

            if (opts.Count == 1)
            {
                var editRide = new EditIntAutoDimWallOverride(doc.ActiveView);
                editRide.IsModalDialog = true;
                editRide.IntAutoDimWallOverride = opts[0];
                editRide.OriginalIntAutoDimWallOverride = AutoDimTools.GetIntAutoDimWallOverride(editRide.IntAutoDimWallOverride.Elem);
                editRide.SelElemCount = editRide.IntAutoDimWallOverride.Elems.Count;
                editRide.PrepareForEdit(doc);

                var interopHelper = new WindowInteropHelper(editRide);
                interopHelper.Owner = uiapp.MainWindowHandle;

                var result = editRide.ShowDialog();
                if (result ?? false)
                {
                    AutoDimTools.SaveIntAutoDimWallOverrides(doc, editRide.IntAutoDimWallOverride);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Edits the file swap records for one linked file. Records of the matching kind are
        /// loaded, copied into a typed filter list and pruned to those whose link type id equals
        /// the first selected element's id. Each remaining record becomes a condition, and the
        /// first one seeds the dialog. Late binding is used because the record type depends on the
        /// link kind. The list is refreshed whether the dialog is confirmed or cancelled.
        /// </summary>
        public void HandleLinkedFileOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleLinkedFileOptions)}");

            // Determine if the selected element is a Revit link
            bool isRevitLink = SelElems[0].Category.BuiltInCategory == BuiltInCategory.OST_RvtLinks;

            // Get distinct options based on the link type
            var DistinctOpts = GetDistinctOptions(isRevitLink);
            var DistinctOptFilter = CreateFilterList(isRevitLink);

            // Add distinct options to filter, remove unmatched ones
            AddDistinctOptFilter(DistinctOpts, DistinctOptFilter);
            RemoveDistinctOptFilter(DistinctOpts, DistinctOptFilter, SelElems, isRevitLink);

            // From here DistinctOpts refers to the pruned list, so the conditions and the record
            // at index 0 all belong to the selected link type.
            DistinctOpts = DistinctOptFilter;
            string CategoryType = isRevitLink ? "RVT Links" : "CAD Links";
            object newOpt = CreateNewOption(isRevitLink);

            // Prepare the distinct option for editing
            var EditOpt = PrepareEditOption(doc, SelElems);
            PopulateConditions(EditOpt, DistinctOpts);

            // Create the edit dialog
            var selectedOpt = NewLateBinding.LateIndexGet(DistinctOpts, new object[] { 0 }, null);
            // If no record matched the selected link type, the list is empty and this index 0 read
            // fails.
            var dialog = CreateEditDialog(doc, EditOpt, selectedOpt, CategoryType, isRevitLink, newOpt);

            if (dialog.ShowDialog() ?? false)
                SaveLinkedFiles(doc, CategoryType, EditOpt, dialog);

            RefreshOptionBrowser();
        }

        /// <summary>
        /// Returns the project's CAD or Revit linked file records as object. Later code iterates
        /// the result and reads it by int index.
        /// </summary>
        private object GetDistinctOptions(bool isRevitLink)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetDistinctOptions)}");

            object DistinctOpts;
            if (!isRevitLink)
                DistinctOpts = SettingTools.GetCADLinkedFiles(doc);
            else
                DistinctOpts = SettingTools.GetRevitLinkedFiles(doc);
            return DistinctOpts;
        }

        /// <summary>
        /// Returns an empty list typed for the link kind, as object, so Add, Remove and Count are
        /// called on it by late binding.
        /// </summary>
        private object CreateFilterList(bool isRevitLink)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(CreateFilterList)}");

            object DistinctOptFilter;
            if (!isRevitLink)
                DistinctOptFilter = new List<CADLinkedFile>();

            else
                DistinctOptFilter = new List<LinkedFile>();

            return DistinctOptFilter;
        }

        /// <summary>
        /// Returns a blank record of the link kind. CreateEditDialog fills it from the selected
        /// record before it becomes the dialog's edit record.
        /// </summary>
        private object CreateNewOption(bool isRevitLink)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(CreateNewOption)}");

            object newOpt;
            if (!isRevitLink)
                newOpt = new CADLinkedFile();
            else
                newOpt = new LinkedFile();

            return newOpt;
        }

        private LinkedFileOpt PrepareEditOption(Document doc, List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(PrepareEditOption)}");

            var EditOpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
            EditOpt.Elems.Add(doc.ActiveView);
            EditOpt.PrepareForEdit(doc);

            // The option returned is a new LinkedFileOpt built for the first selected element and
            // prepared for edit.
            EditOpt = new LinkedFileOpt(SelElems[0]);
            EditOpt.PrepareForEdit(doc);

            return EditOpt;
        }

        /// <summary>
        /// Adds one condition per pruned record, reading its NewFilePath and Rules properties by
        /// name. It then removes whichever condition sits first in the list after the loop.
        /// </summary>
        private void PopulateConditions(LinkedFileOpt EditOpt, object DistinctOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(PopulateConditions)}");

            foreach (var o in (IEnumerable)DistinctOpts)
            {
                var cond = new LinkedFileOptCond
                {
                    NewFilePath = Conversions.ToString(NewLateBinding.LateGet(o, null, "NewFilePath", Array.Empty<object>(), null, null, null)),
                    Rule = Conversions.ToString(NewLateBinding.LateGet(o, null, "Rules", Array.Empty<object>(), null, null, null))
                };
                EditOpt.Conditions.Add(cond);
            }

            EditOpt.Conditions.RemoveAt(0);
        }

        /// <summary>
        /// The dialog gets the option's own Conditions collection, the original file path read from
        /// the selected record and the category label. For Revit links, the selected record becomes
        /// OriginalOpt2, and newOpt receives its Rules, OriginalFilePath, NewFilePath and
        /// RevitLinkType before becoming EditOpt2. The dialog therefore holds the selected record
        /// plus a separate record initialised from it.
        /// </summary>
        private EditLinkedFileOpt CreateEditDialog(Document doc, LinkedFileOpt EditOpt, object selectedOpt, string CategoryType, bool isRevitLink, object newOpt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(CreateEditDialog)}");

            var dialog = new EditLinkedFileOpt(doc.ActiveView, doc, EditOpt.Conditions, Conversions.ToString(NewLateBinding.LateGet(selectedOpt, null, "OriginalFilePath", Array.Empty<object>(), null, null, null)), CategoryType)
            {
                IsModalDialog = true,
                lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc)
            };

            if (isRevitLink)
            {
                // The cast holds because the filter list built for Revit links is a
                // List<LinkedFile>.
                dialog.OriginalOpt2 = (LinkedFile)selectedOpt;
                NewLateBinding.LateSet(newOpt, null, "Rules", new[] { NewLateBinding.LateGet(selectedOpt, null, "Rules", Array.Empty<object>(), null, null, null) }, null, null);
                NewLateBinding.LateSet(newOpt, null, "OriginalFilePath", new[] { NewLateBinding.LateGet(selectedOpt, null, "OriginalFilePath", Array.Empty<object>(), null, null, null) }, null, null);
                NewLateBinding.LateSet(newOpt, null, "NewFilePath", new[] { NewLateBinding.LateGet(selectedOpt, null, "NewFilePath", Array.Empty<object>(), null, null, null) }, null, null);
                NewLateBinding.LateSet(newOpt, null, "RevitLinkType", new[] { NewLateBinding.LateGet(selectedOpt, null, "RevitLinkType", Array.Empty<object>(), null, null, null) }, null, null);
                dialog.EditOpt2 = (LinkedFile)newOpt;
            }
            else
            {
                // Same as the Revit branch, but with the CAD link type, and the new record goes to
                // the dialog as EditOpt3.
                dialog.OriginalOpt3 = (CADLinkedFile)selectedOpt;
                NewLateBinding.LateSet(newOpt, null, "Rules", new[] { NewLateBinding.LateGet(selectedOpt, null, "Rules", Array.Empty<object>(), null, null, null) }, null, null);
                NewLateBinding.LateSet(newOpt, null, "OriginalFilePath", new[] { NewLateBinding.LateGet(selectedOpt, null, "OriginalFilePath", Array.Empty<object>(), null, null, null) }, null, null);
                NewLateBinding.LateSet(newOpt, null, "NewFilePath", new[] { NewLateBinding.LateGet(selectedOpt, null, "NewFilePath", Array.Empty<object>(), null, null, null) }, null, null);
                NewLateBinding.LateSet(newOpt, null, "CADLinkType", new[] { NewLateBinding.LateGet(selectedOpt, null, "CADLinkType", Array.Empty<object>(), null, null, null) }, null, null);
                dialog.EditOpt3 = (CADLinkedFile)newOpt;
            }

            return dialog;
        }

        /// <summary>
        /// Copies every record, in order, into the filter list through a late-bound Add. Keeping
        /// the same order makes index j in both lists refer to the same record, which
        /// RemoveUnmatchedRecords relies on.
        /// </summary>
        public void AddDistinctOptFilter(object DistinctOpts, object DistinctOptFilter)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddDistinctOptFilter)}");

            foreach (var opt in (IEnumerable)DistinctOpts)
            {
                var newOpt = RuntimeHelpers.GetObjectValue(opt);
                object[] arguments = { newOpt };
                bool[] CopyBack = { true };
                NewLateBinding.LateCall(DistinctOptFilter, null, "Add", arguments, null, null, CopyBack, true);
                if (CopyBack[0])
                    newOpt = RuntimeHelpers.GetObjectValue(arguments[0]);
            }
        }

        /// <summary>
        /// Chooses how a record's link type id is read, either RevitLinkType.Id or CADLinkType.Id,
        /// for comparison with the first selected element's id.
        /// </summary>
        public void RemoveDistinctOptFilter(object DistinctOpts, object DistinctOptFilter, List<Autodesk.Revit.DB.Element> SelElems, bool IsRevitLink)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(RemoveDistinctOptFilter)}");

            var selElemId = SelElems[0].Id;

            if (IsRevitLink)
            {
                RemoveUnmatchedRecords<LinkedFile>(
                    DistinctOpts,
                    DistinctOptFilter,
                    selElemId,
                    (record) => (ElementId)NewLateBinding.LateGet(
                        NewLateBinding.LateGet(record, null, "RevitLinkType", Array.Empty<object>(), null, null, null),
                        null, "Id", Array.Empty<object>(), null, null, null
                    )
                );
            }
            else
            {
                RemoveUnmatchedRecords<CADLinkedFile>(
                    DistinctOpts,
                    DistinctOptFilter,
                    selElemId,
                    (record) => (ElementId)NewLateBinding.LateGet(
                        NewLateBinding.LateGet(record, null, "CADLinkType", Array.Empty<object>(), null, null, null),
                        null, "Id", Array.Empty<object>(), null, null, null
                    )
                );
            }
        }

        /// <summary>
        /// Walks indexes from the last down to zero. At each index j it reads the id from the
        /// source list and, when the ids differ, removes the filter's record at j by value. Going
        /// backwards keeps the unvisited indexes in the filter aligned with the source, which is
        /// never modified. Example: source A (type 5), B (type 7), C (type 5) with selected id 5
        /// leaves the filter as A, C.
        /// </summary>
        private void RemoveUnmatchedRecords<T>(object DistinctOpts, object DistinctOptFilter, ElementId selElemId, Func<object, ElementId> getIdFunc)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(RemoveUnmatchedRecords)}");

            // The starting index is the filter's count minus one. After AddDistinctOptFilter the
            // filter holds the same count as the source, and an empty list gives -1, so the loop
            // does not run.
            int countMinusOne = Conversions.ToInteger(Operators.SubtractObject(NewLateBinding.LateGet(DistinctOptFilter, null, "Count", Array.Empty<object>(), null, null, null), 1));
            for (int j = countMinusOne; j >= 0; j--)
            {
                var record = Conversions.ToGenericParameter<T>(NewLateBinding.LateIndexGet(DistinctOptFilter, new object[] { j }, null));
                if (selElemId != getIdFunc.Invoke(NewLateBinding.LateIndexGet(DistinctOpts, new object[] { j }, null)))
                {
                    object[] arguments = { record };
                    bool[] CopyBack = { true };
                    NewLateBinding.LateCall(DistinctOptFilter, null, "Remove", arguments, null, null, CopyBack, true);
                    if (CopyBack[0])
                        record = (T)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(arguments[0]), typeof(T));
                }
            }
        }

        /// <summary>
        /// Builds one record per condition, each carrying the dialog's link type and original file
        /// path plus the condition's rule and new path. The whole list goes to the matching
        /// SettingTools save method. categoryType is compared ordinally with the exact label RVT
        /// Links, and any other value takes the CAD branch.
        /// </summary>
        public void SaveLinkedFiles(Document doc, string categoryType, LinkedFileOpt editOpt, EditLinkedFileOpt dialog)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(SaveLinkedFiles)}");

            if (string.CompareOrdinal(categoryType, "RVT Links") == 0)
            {
                // Example: conditions R1 with a.rvt and R2 with b.rvt produce two LinkedFile
                // records that share the same RevitLinkType and OriginalFilePath.
                var ls = new List<LinkedFile>();
                foreach (var cond in editOpt.Conditions)
                {
                    var newLinkedFile = new LinkedFile
                    {
                        RevitLinkType = dialog.EditOpt2.RevitLinkModel2.RevitLinkType,
                        Rules = cond.Rule,
                        OriginalFilePath = dialog.EditOpt2.OriginalFilePath,
                        NewFilePath = cond.NewFilePath
                    };
                    ls.Add(newLinkedFile);
                }

                SettingTools.SaveRevitLinkedFiles(doc, ls);
            }
            else
            {
                var cs = new List<CADLinkedFile>();
                foreach (var cond in editOpt.Conditions)
                {
                    var newCadLinkedFile = new CADLinkedFile
                    {
                        CADLinkType = dialog.EditOpt3.CADLinkModel2.CADLinkType,
                        Rules = cond.Rule,
                        OriginalFilePath = dialog.EditOpt3.OriginalFilePath,
                        NewFilePath = cond.NewFilePath
                    };
                    cs.Add(newCadLinkedFile);
                }

                SettingTools.SaveCADLinkedFiles(doc, cs);
            }
        }
        #endregion
    }
}
