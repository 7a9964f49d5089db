/*
 * Builds and edits the Option Browser's rows from option data stored on Revit model elements and
 * in document settings. RefreshOptionBrowser checks the spec path, works out the search scope,
 * replaces the browser's OptionTools collection and calls AddOptionTools. AddOptionTools runs one
 * collect-then-add pair for each kind the browser's Show flags turn on, and the category and
 * condition-text filters decide which groups become rows. Every step reads shared state from
 * vOptionBrowser (flags, filters, selection) and doc, and rule checks read lspecfile. Editing goes
 * through EditOptionToolEntities, which opens a modal dialog for the selected row's kind. After a
 * confirmed edit it saves and calls RefreshOptionBrowser again, so the rows always come from a
 * fresh collection.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Interop;
using System.Xml.Linq;
using Operators = Microsoft.VisualBasic.CompilerServices.Operators;
namespace GarbeRen.Revit
{
    /// <summary>
    /// Lists and edits the rule-driven options stored on model elements. Every Build/GetValid
    /// method gathers one kind of option, every Add method turns it into OptionTool rows on the
    /// browser, and the Handle methods open the edit dialog for the selected row.
    /// </summary>
    public class OptionBrowserService
    {
        /// <summary>
        /// The browser window this service serves. Its Show flags, ActiveViewOnly,
        /// ConditionContains, Categories and selection properties are read on every refresh and
        /// edit, and its OptionTools collection is replaced and filled here.
        /// </summary>
        public OptionBrowser vOptionBrowser;

        /// <summary>
        /// The model the collectors search, the source of the active view, and the target of every
        /// save made after an edit dialog closes with OK.
        /// </summary>
        public Autodesk.Revit.DB.Document doc;

        /// <summary>
        /// Read only for MainWindowHandle, which is set as the owner of the modal edit dialogs.
        /// </summary>
        public Autodesk.Revit.UI.UIApplication uiapp;
        public Autodesk.Revit.UI.UIDocument uidoc;
        /// <summary>
        /// The spec path handed to every OptRule constructor and ValidRule call when rows are
        /// checked for errors. RefreshOptionBrowser's existence check reads the browser's own
        /// lspecFile, not this field.
        /// </summary>
        public string lspecfile;
        /// <summary>
        /// Stores the references as given, with no null checks. A null browser or document
        /// therefore shows up only later, at the first member that uses it.
        /// </summary>
        public OptionBrowserService(OptionBrowser _vOptionBrowser, Autodesk.Revit.DB.Document _doc, Autodesk.Revit.UI.UIApplication _uiapp, Autodesk.Revit.UI.UIDocument _uidoc, string _lspecfile)
        {
            vOptionBrowser = _vOptionBrowser;
            doc = _doc;
            uiapp = _uiapp;
            uidoc = _uidoc;
            lspecfile = _lspecfile;
        }

        /// <summary>
        /// Expands a link or import type into the IDs of its placed instances. The result is always
        /// a List&lt;ElementId&gt;, which GetSelectedElems casts back. A null element, an element
        /// without a category, or a type with no instances gives an empty list.
        /// </summary>
        public object GetLinkedElementIds(Autodesk.Revit.DB.Element elem)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetLinkedElementIds)}");
            // The list is created before any check, so every early return hands back the same
            // List<ElementId> type that GetSelectedElems casts the result to.
            var linkedElemIds = new List<Autodesk.Revit.DB.ElementId>();
            if (elem is null)
            {
                Logger.LogWarning("Element is Nothing in GetLinkedElementIds");
                return linkedElemIds;
            }

            if (elem.Category is null)
            {
                Logger.LogWarning($"Element {elem.Id} has no category in GetLinkedElementIds");
                return linkedElemIds;
            }

            // For Revit links, the element is the link type, so instances are matched on their
            // type ID.
            if (elem.Category.BuiltInCategory == Autodesk.Revit.DB.BuiltInCategory.OST_RvtLinks)
            {
                // The collector runs over the whole document, not one view. Every placed link
                // instance of the type is found wherever it sits.
                var revitLinkInstances = new Autodesk.Revit.DB.FilteredElementCollector(doc);
                revitLinkInstances.OfClass(typeof(Autodesk.Revit.DB.RevitLinkInstance));
                foreach (Autodesk.Revit.DB.RevitLinkInstance revitLinkInstance in revitLinkInstances)
                {
                    if (revitLinkInstance is not null)
                    {
                        // Instances are matched on the numeric value of their type ID. For
                        // example, link type 4021 matches every RevitLinkInstance whose
                        // GetTypeId().Value is 4021, and no other instance.
                        if (revitLinkInstance.GetTypeId() is not null && revitLinkInstance.GetTypeId().Value == elem.Id.Value)
                            linkedElemIds.Add(((Autodesk.Revit.DB.Element)revitLinkInstance).Id);
                    }
                }
            }
            else if (Operators.CompareString(elem.Category.Name.ToString(), elem.Name, false) == 0)
            {
                // This branch is taken only when the element's name equals its category name under
                // a binary comparison, so letter case counts. Such an element is matched against
                // ImportInstance type IDs in the same way as the link branch.
                var importInstances = new Autodesk.Revit.DB.FilteredElementCollector(doc);
                importInstances.OfClass(typeof(Autodesk.Revit.DB.ImportInstance));
                foreach (Autodesk.Revit.DB.ImportInstance ii in importInstances)
                {
                    if (ii is not null)
                    {
                        if (ii.GetTypeId() is not null && ii.GetTypeId().Value == elem.Id.Value)
                            linkedElemIds.Add(((Autodesk.Revit.DB.Element)ii).Id);
                    }
                }

            }

            // A category that matches neither branch, or a type with no placed instance, falls
            // through to here with the list still empty.
            return linkedElemIds;
        }

        /// <summary>
        /// Rebuilds the whole list from scratch. It stops with a message, and leaves the old list
        /// alone, when the spec path is blank or the file does not exist.
        /// </summary>
        public void RefreshOptionBrowser()
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(RefreshOptionBrowser)}");
            // Both checks read the browser's lspecFile. The service's own lspecfile, which is used
            // for rule validation, is not consulted here.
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

            var xDoc = GarbeRenXml.GetXdoc(vOptionBrowser.lspecFile);
            // A null view means a project-wide search. This happens when "active view only" is off
            // or there is no active view.
            var activeView = vOptionBrowser.ActiveViewOnly && doc.ActiveView is not null
                              ? doc.ActiveView
                              : null;

            // The scope label uses the view name or the document file name without its extension.
            // For example, a project saved as Tower.rvt gives "Project: Tower", and an unsaved
            // document with an empty PathName gives "Project: ".
            vOptionBrowser.SearchScope = activeView is not null
                ? $"View: {activeView.Name}"
                : $"Project: {Path.GetFileNameWithoutExtension(doc.PathName)}";


            // The collection is replaced before it is filled, so rows never build up across
            // refreshes.
            vOptionBrowser.OptionTools = new ObservableCollection<OptionTool>();
            // The same view, or null, is passed to every collector, so all row kinds share one
            // search scope for this refresh.
            AddOptionTools(activeView);
        }
        /// <summary>
        /// Groups object options that are the same into one entry that holds every element carrying
        /// it. Elements that fail the category filter or the condition-text filter are skipped
        /// before grouping.
        /// </summary>
        private List<ObjectOpt> BuildObjectOptions(Autodesk.Revit.DB.View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildObjectOptions)}");
            var objectOpts = new List<ObjectOpt>();
            // Each enumerated entry carries one element and its rule. The view argument limits the
            // search when a view is given.
            foreach (var objectOpt in OptionTools.GetObjectOptions(doc, view: v))
            {
                if (objectOpt is null)
                {
                    Logger.LogWarning("Null ObjectOpt encountered.");
                    continue;
                }
                var elem = objectOpt.Elem;
                if (elem is null)
                {
                    Logger.LogWarning("ObjectOpt.Elem is null.");
                    continue;
                }
                // Category filtering comes first, so an element in an unchecked category is
                // dropped even when its rule would match the condition text.
                if (!IncludeElemCategory(elem))
                    continue;
                // For object options the condition filter runs on the raw rule text, before
                // grouping, so a group holds only elements whose rule passed the filter.
                if (!IncludeCondition(objectOpt.Rule))
                    continue;
                // The option is read again from the element through GetObjectOption, and that
                // result, not the enumerated entry, is what gets grouped and later shown.
                var opt = OptionTools.GetObjectOption(elem);
                if (opt is null)
                {
                    Logger.LogWarning($"GetObjectOption returned null for element {elem.Id}");
                    continue;
                }
                // FindDuplicate decides the grouping. The first element seeds a new entry and
                // later matches are added to that entry. For example, three doors with the same
                // rule give one entry with three Elems.
                var duplicateOpt = opt.FindDuplicate(objectOpts);
                if (duplicateOpt is null)
                {
                    // Elems is used here without a null check, so GetObjectOption must return an
                    // option whose Elems collection already exists.
                    opt.Elems.Add(elem);
                    objectOpts.Add(opt);
                }
                else
                {
                    duplicateOpt.Elems.Add(elem);
                }
            }
            // The groups keep the order in which their first element was met during enumeration.
            return objectOpts;
        }


        /// <summary>
        /// Makes one row per object group, with the raw rule as its text. There is no condition
        /// filter here, because BuildObjectOptions has already applied it to each element's rule.
        /// </summary>
        private void AddObjectOptionTools(List<ObjectOpt> objectOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddObjectOptionTools)}");
            if (objectOpts is null)
            {
                Logger.LogWarning("objectOpts parameter is Nothing in AddObjectOptionTools");
                return;
            }
            foreach (var objOpt in objectOpts)
            {
                if (objOpt is null)
                {
                    Logger.LogWarning("Null ObjectOpt encountered.");
                    continue;
                }
                if (objOpt.Elems is null)
                {
                    Logger.LogWarning("ObjectOpt.Elems is null.");
                    continue;
                }
                var hasErrors = false;
                // A throwaway OptRule is built from the spec path and this group's rule only to
                // run ValidRule. Its result does not change the row text.
                var tempRule = new OptRule(lspecfile, objOpt.Rule);
                // ValidRule returns non-null when the rule has a problem, so any non-null result
                // marks the row as an error.
                var valid = tempRule.ValidRule(lspecfile);
                if (valid is not null)
                    hasErrors = true;
                // ToList copies the group's elements, so the row holds a snapshot. Adding to
                // objOpt.Elems afterwards does not change the row.
                var optionTool = new OptionTool(OptionToolType.ObjectOption, objOpt.Rule, objOpt.Elems.ToList(), hasErrors);
                vOptionBrowser.OptionTools.Add(optionTool);
            }
        }

        /// <summary>
        /// Same grouping as BuildObjectOptions. The condition-text filter is applied later, in
        /// AddPropertyOptionTools, because the text is only built there.
        /// </summary>
        private List<PropertyOpt> BuildPropertyOptions(Autodesk.Revit.DB.View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildPropertyOptions)}");
            var propertyOpts = new List<PropertyOpt>();
            // The All mode is passed to the collector. The view argument limits the search in the
            // same way as for object options.
            foreach (var propertyOpt in OptionTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, view: v))
            {
                if (propertyOpt is null)
                {
                    Logger.LogWarning("Null PropertyOpt encountered.");
                    continue;
                }
                var elem = propertyOpt.Elem;
                if (elem is null)
                {
                    Logger.LogWarning("PropertyOpt.Elems is null");
                    continue;
                }
                if (!IncludeElemCategory(elem))
                    continue;
                // Unlike the object and text options, the property option is read with the
                // document as well as the element.
                var opt = OptionTools.GetPropertyOption(doc, elem);
                if (opt is null)
                {
                    Logger.LogWarning($"GetPropertyOption returned null for element {elem.Id}");
                    continue;
                }
                // A group seed with no Elems collection is skipped here rather than given an empty
                // one, which is how the text and transform collectors handle it.
                if (opt.Elems is null)
                {
                    Logger.LogWarning($"PropertyOpt.Elems is null for element {elem.Id}");
                    continue;
                }
                // FindDuplicate decides whether this element joins an existing property group or
                // starts a new one, in the same way as for object options.
                var duplicateOpt = opt.FindDuplicate(propertyOpts);
                if (duplicateOpt is null)
                {
                    opt.Elems.Add(elem);
                    propertyOpts.Add(opt);
                }
                else
                {
                    duplicateOpt.Elems.Add(elem);
                }
            }
            return propertyOpts;
        }

        /// <summary>
        /// Makes one row per property group. Building the text comes first, because both the
        /// condition filter and the first error flags depend on it.
        /// </summary>
        private void AddPropertyOptionTools(List<PropertyOpt> propertyOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddPropertyOptionTools)}");
            if (propertyOpts is null)
            {
                Logger.LogWarning("propertyOpts parameter is Nothing in AddPropertyOptionTools");
                return;
            }
            foreach (var propOpt in propertyOpts)
            {
                if (propOpt is null)
                {
                    Logger.LogWarning("Null PropertyOpt encountered.");
                    continue;
                }
                if (propOpt.Elems is null)
                {
                    Logger.LogWarning("PropertyOpt.Elems is null.");
                    continue;
                }
                var hasErrors = false;
                // A fresh error list is made for each row, so elements flagged for one group never
                // appear on another row.
                var errorElems = new List<Autodesk.Revit.DB.Element>();
                // hasErrors and errorElems may already be set while the display text is built, for
                // example when a target property is missing. Rules are only validated when nothing
                // has failed yet.
                var selectText = BuildPropertyOptionText(propOpt, ref hasErrors, ref errorElems);
                // Because the filter runs on the built text, the filter can match parameter names
                // and values as well as rule text. A group whose text is empty always passes.
                if (!IncludeCondition(selectText))
                    continue;
                if (!hasErrors)
                {
                    // Conditions is iterated without a null check here. When it is null,
                    // BuildPropertyOptionText has already returned an empty text but left
                    // hasErrors false, so execution reaches this loop.
                    foreach (var cond in propOpt.Conditions)
                    {
                        if (cond is null)
                            continue;
                        var tempRule = new OptRule(lspecfile, cond.Rule);
                        // Validation stops at the first bad rule, since one is enough to mark the
                        // row.
                        if (tempRule.ValidRule(lspecfile) is not null)
                        {
                            hasErrors = true;
                            break;
                        }
                    }
                }
                // errorElems goes to the row together with the full element list, so the row can
                // point out which of its elements caused the markers.
                var optionTool = new OptionTool(OptionToolType.PropertyOption, selectText, propOpt.Elems.ToList(), hasErrors, errorElems);
                vOptionBrowser.OptionTools.Add(optionTool);
            }
        }
        /// <summary>
        /// Writes one "IF rule THEN name = value" line per condition that has a rule, with lines
        /// separated by CRLF. Conditions with an empty rule are left out.
        /// </summary>
        private string BuildPropertyOptionText(PropertyOpt opt, ref bool hasErrors, ref List<Autodesk.Revit.DB.Element> errorElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildPropertyOptionText)}");
            // Starts empty so that the first condition line gets no leading separator.
            var text = "";
            if (opt is null)
            {
                Logger.LogWarning("PropertyOpt parameter is Nothing in BuildPropertyOptionText");
                return string.Empty;
            }
            if (opt.Conditions is null)
            {
                Logger.LogWarning("PropertyOpt has null Conditions collection in BuildPropertyOptionText");
                return string.Empty;
            }
            if (opt.Elems is null)
            {
                Logger.LogWarning("PropertyOpt has null Elems collection in BuildPropertyOptionText");
                // A null Elems is replaced with an empty collection so the element loop below runs
                // zero times instead of throwing.
                opt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();
            }
            // Each condition adds one line. Element lookups happen again for every condition,
            // because each condition may point to a different parameter.
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                {
                    Logger.LogWarning("Encountered null PropertyOptCond in BuildPropertyOptionText");
                    continue;
                }
                if (string.IsNullOrEmpty(cond.Rule))
                    continue;
                // The separator goes before each line except the first. For example, two
                // conditions give "IF r1 THEN Mark = A\r\nIF r2 THEN Mark = B".
                text += string.IsNullOrEmpty(text) ? "" : "\r\n";
                text += "IF " + cond.Rule + " THEN ";
                // The group's elements are copied to a list for each condition. hasErrors and
                // errorElems are passed on by ref, so markers from any condition collect on the
                // same row.
                var condText = BuildConditionText(cond, opt.Elems.ToList(), ref hasErrors, ref errorElems);
                text += condText;
            }
            return text;
        }
        /// <summary>
        /// Builds the "Name = Value" part for one condition across all grouped elements. defName
        /// makes sure the name and value are written only once. For example, two walls that both
        /// have the parameter give "Mark = A", not "Mark = A" twice. Later elements only add error
        /// markers.
        /// </summary>
        private string BuildConditionText(PropertyOptCond cond, List<Autodesk.Revit.DB.Element> elems, ref bool hasErrors, ref List<Autodesk.Revit.DB.Element> errorElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildConditionText)}");
            // A null condition or element list marks the whole row and writes a generic marker in
            // place of the name and value.
            if (cond is null)
                {
                Logger.LogWarning("PropertyOptCond parameter is Nothing in BuildConditionText");
                hasErrors = true;
                return "**ERROR**";
            }
            if (elems is null)
            {
                Logger.LogWarning("Elements list is Nothing in BuildConditionText");
                hasErrors = true;
                return "**ERROR**";
            }
            // Without a target parameter there is nothing to look up, so the whole condition is
            // flagged.
            if (cond.ParameterId is null || cond.ParameterId == Autodesk.Revit.DB.ElementId.InvalidElementId)
            {
                hasErrors = true;
                return "**MISSING TARGET PROPERTY**";
            }
            string condText = "";
            // defName stays false until the first value has been written. It is passed by ref to
            // ResolveElementIdText, which sets it there for ElementId parameters.
            var defName = false;
            foreach (var elem in elems)
            {
                // Null entries in the group are skipped silently, with no marker and no error
                // flag.
                if (elem is null)
                    continue;
                // The stored parameter ID is read as a built-in parameter. Elements that do not
                // have that parameter are flagged one by one.
                var p = elem.get_Parameter((Autodesk.Revit.DB.BuiltInParameter)cond.ParameterId.Value);
                if (p is null)
                {
                    // AppendError adds the marker only once per condition text, but every element
                    // without the parameter is recorded in errorElems. For example, two such walls
                    // give one marker and two flagged elements.
                    condText = AppendError(condText, "**MISSING TARGET PROPERTY**", ref hasErrors, elem, errorElems);
                }
                else
                {
                    // The parameter name comes from the first element that has the parameter and a
                    // Definition. Later elements add nothing here once defName is true.
                    if (!defName)
                    {
                        if (p.Definition is not null)
                            condText += p.Definition.Name + " = ";
                    }
                    // For an ElementId parameter, the value shown is the name of the referenced
                    // element, not OptValue.
                    if (p.StorageType == Autodesk.Revit.DB.StorageType.ElementId)
                    {
                        // When the reference cannot be resolved, defName is left false, so the
                        // next element that has the parameter writes the name again.
                        condText += ResolveElementIdText(cond, elem, ref hasErrors, ref errorElems, ref defName);
                    }
                    else
                    {
                        if (!defName)
                        {
                            // OptValue belongs to the condition, not to the element, so the same
                            // value would repeat for each element. defName keeps it to a single
                            // copy.
                            condText += cond.OptValue;
                            defName = true;
                        }
                    }
                }
            }
            return condText;
        }

        /// <summary>
        /// Returns the display name of the element the condition points to, but only the first time
        /// (duplicatedCond). Later calls return "", unless the target is missing, in which case
        /// they return an error marker.
        /// </summary>
        private string ResolveElementIdText(PropertyOptCond cond, Autodesk.Revit.DB.Element elem, ref bool hasErrors, ref List<Autodesk.Revit.DB.Element> errorElems, ref bool duplicatedCond)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ResolveElementIdText)}");
            // AppendError on an empty string always returns the bare marker. The caller appends it
            // after any name already written, which gives, for example, "Type = **MISSING TARGET
            // FAMILY OR TYPE**".
            if (cond.ElementId is null || cond.ElementId == Autodesk.Revit.DB.ElementId.InvalidElementId)
                return AppendError("", "**MISSING TARGET FAMILY OR TYPE**", ref hasErrors, elem, errorElems);

            // The referenced element is looked up in the current document each time, so a target
            // deleted since the option was stored shows as not found.
            var condElem = doc.GetElement(cond.ElementId);
            if (condElem is null)
            {
                return AppendError("", "**ELEMENT NOT FOUND**", ref hasErrors, elem, errorElems);
            }

            // Element types are shown as "Family: Type". Other elements are shown by their name
            // only.
            if (condElem is Autodesk.Revit.DB.ElementType elType)
            {
                if (!duplicatedCond)
                {
                    // Setting the shared flag here stops BuildConditionText from writing OptValue
                    // or a second name for the same condition.
                    duplicatedCond = true;
                    return elType.FamilyName + ": " + elType.Name;
                }
            }
            else
            {
                if (!duplicatedCond)
                {
                    duplicatedCond = true;
                    return condElem.Name;
                }
            }
            // A resolved reference met again for a later element adds nothing, because the flag is
            // already set.
            return "";
        }


        /// <summary>
        /// Groups text options the same way as object options. Elems is made non-null before
        /// FindDuplicate so that Add cannot fail.
        /// </summary>
        private List<TextOpt> BuildTextOptions(Autodesk.Revit.DB.View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildTextOptions)}");
            List<TextOpt> textOpts = new List<TextOpt>();
            // Entries with a null option or element are logged and skipped before any filtering.
            foreach (var textOpt in OptionTools.GetTextOptions(doc, view: v))
            {
                if (textOpt is null || textOpt.Elem is null)
                {
                    Logger.LogWarning("Null TextOpt or Elem in BuildTextOptions");
                    continue;
                }
                var elem = textOpt.Elem;
                if (!IncludeElemCategory(elem))
                    continue;
                // The option is re-read from the element with the document, and that result is
                // what gets grouped.
                var opt = OptionTools.GetTextOption(doc, elem);
                if (opt is null)
                {
                    Logger.LogWarning($"GetTextOption returned null for element {elem.Id}");
                    continue;
                }
                if (opt.Elems is null)
                    opt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();
                // The search looks only at groups already built in this call, so grouping does not
                // carry over between refreshes.
                var duplicateOpt = opt.FindDuplicate(textOpts);
                if (duplicateOpt is null)
                {
                    opt.Elems.Add(elem);
                    textOpts.Add(opt);
                }
                else
                {
                    duplicateOpt.Elems.Add(elem);
                }
            }
            return textOpts;
        }
        /// <summary>
        /// Makes one row per text group. The condition filter runs on the built description, and
        /// the rule check follows it.
        /// </summary>
        private void AddTextOptionTools(List<TextOpt> textOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddTextOptionTools)}");
            foreach (var txtOpt in textOpts)
            {
                // The description is built before the filter check, because the filter matches
                // against the description text, including prefixes, text and suffixes.
                var optionText = BuildTextOptionDescription(txtOpt);
                if (!IncludeCondition(optionText))
                    continue;
                // Validation is separate from the text, so a group that is filtered out is never
                // validated.
                var hasErrors = ValidateTextOptionRules(txtOpt);
                // Text rows carry no error element list, so only the overall flag marks them.
                var optionTool = new OptionTool(OptionToolType.TextOption, optionText, txtOpt.Elems.ToList(), hasErrors);
                vOptionBrowser.OptionTools.Add(optionTool);
            }
        }
        /// <summary>
        /// Joins the lines for every condition that has a rule. For example, two conditions that
        /// each give one line produce a two-line description separated by CRLF.
        /// </summary>
        private string BuildTextOptionDescription(TextOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildTextOptionDescription)}");
            if (opt is null || opt.Conditions is null)
            {
                Logger.LogWarning("TextOpt or Conditions is Nothing in BuildTextOptionDescription");
                return string.Empty;
            }
            var descriptionParts = new List<string>();
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                    continue;
                // A condition with an empty rule adds no line, even when it has a prefix or
                // suffix.
                if (string.IsNullOrEmpty(cond.Rule))
                    continue;
                var condLines = GetTextConditionLines(cond);
                descriptionParts.AddRange(condLines);
            }
            return string.Join("\r\n", descriptionParts);
        }

        /// <summary>
        /// Gives up to three lines per condition: prefix, replacement text and suffix. The text
        /// line is added only when ReplaceText is set. An empty prefix or suffix adds no line.
        /// </summary>
        private List<string> GetTextConditionLines(TextOptCond cond)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetTextConditionLines)}");
            var lines = new List<string>();
            // Only a non-empty prefix adds a line. For example, Prefix "A-", ReplaceText false and
            // Suffix "" give only "IF r THEN PREFIX = A-".
            if (!string.IsNullOrEmpty(cond.Prefix))
                lines.Add($"IF {cond.Rule} THEN PREFIX = {cond.Prefix}");
            if (cond.ReplaceText)
                lines.Add($"IF {cond.Rule} THEN TEXT = {cond.Text}");
            if (!string.IsNullOrEmpty(cond.Suffix))
                lines.Add($"IF {cond.Rule} THEN SUFFIX = {cond.Suffix}");
            return lines;
        }

        /// <summary>
        /// Returns true (has errors) when the option or its conditions are null. Otherwise it
        /// returns true at the first rule that ValidRule rejects.
        /// </summary>
        private bool ValidateTextOptionRules(TextOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateTextOptionRules)}");
            if (opt is null || opt.Conditions is null)
            {
                Logger.LogWarning("TextOpt or Conditions is Nothing in ValidateTextOptionRules");
                return true;
            }
            // Unlike the description, this loop does not skip conditions whose rule is empty, so
            // their rules are still passed to ValidRule.
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                    continue;
                var tempRule = new OptRule(lspecfile, cond.Rule);
                if (tempRule.ValidRule(lspecfile) is not null)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Collects transform options and groups them with FindDuplicate, following the same steps
        /// as BuildTextOptions: null filtering, the category check, a re-read from the element, and
        /// creation of Elems when it is missing.
        /// </summary>
        private List<TransformOpt> BuildTransformOptions(Autodesk.Revit.DB.View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildTransformOptions)}");
            List<TransformOpt> transformOpts = new List<TransformOpt>();
            foreach (var transformOpt in OptionTools.GetTransformOptions(doc, view: v))
            {
                if (transformOpt is null || transformOpt.Elem is null)
                {
                    Logger.LogWarning("Null TransformOpt or Elem in BuildTransformOptions");
                    continue;
                }
                var elem = transformOpt.Elem;
                if (!IncludeElemCategory(elem))
                    continue;
                var opt = OptionTools.GetTransformOption(doc, elem);
                if (opt is null)
                {
                    Logger.LogWarning($"GetTransformOption returned null for element {elem.Id}");
                    continue;
                }
                if (opt.Elems is null)
                    opt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();
                // Elems was made non-null just above, so both the new-group and the join branch
                // can add to it.
                var duplicateOpt = opt.FindDuplicate(transformOpts);
                if (duplicateOpt is null)
                {
                    opt.Elems.Add(elem);
                    transformOpts.Add(opt);
                }
                else
                {
                    duplicateOpt.Elems.Add(elem);
                }
            }
            return transformOpts;
        }

        /// <summary>
        /// Makes one row per transform group. The condition filter runs on the built description,
        /// so it can match words such as TRANSLATE or MIRROR.
        /// </summary>
        private void AddTransformOptionTools(List<TransformOpt> transformOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddTransformOptionTools)}");
            foreach (var transOpt in transformOpts)
            {
                var optionText = BuildTransformOptionDescription(transOpt);
                if (!IncludeCondition(optionText))
                    continue;
                var hasErrors = ValidateTransformOptionRules(transOpt);
                var optionTool = new OptionTool(OptionToolType.TransformOption, optionText, transOpt.Elems.ToList(), hasErrors);
                vOptionBrowser.OptionTools.Add(optionTool);
            }
        }

        /// <summary>
        /// A null option or null conditions give an empty description, and IncludeCondition always
        /// lets an empty text through.
        /// </summary>
        private string BuildTransformOptionDescription(TransformOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildTransformOptionDescription)}");
            if (opt is null)
            {
                Logger.LogWarning("TransformOpt parameter is Nothing");
                return string.Empty;
            }
            if (opt.Conditions is null)
            {
                Logger.LogWarning("TransformOpt has null Conditions collection");
                return string.Empty;
            }
            var descriptionParts = new List<string>();
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                {
                    Logger.LogWarning("Encountered null TransformOptCond");
                    continue;
                }
                if (string.IsNullOrEmpty(cond.Rule))
                    continue;
                // A single condition can give up to four lines (translate, rotate, mirror and
                // copy), each starting with the same IF clause.
                var condLines = GetTransformConditionLines(cond);
                descriptionParts.AddRange(condLines);
            }
            return string.Join("\r\n", descriptionParts);
        }

        /// <summary>
        /// The translate line is written only when all three components exist and at least one is
        /// non-zero. For example, X=0, Y=0, Z=5 gives "TRANSLATE 0, 0, 5", while all zeros give no
        /// line.
        /// </summary>
        private List<string> GetTransformConditionLines(TransformOptCond cond)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetTransformConditionLines)}");
            var lines = new List<string>();
            if (cond is null)
            {
                Logger.LogWarning("TransformOptCond parameter is Nothing");
                return lines;
            }
            if (cond.X is not null && cond.Y is not null && cond.Z is not null)
                if (cond.X.UserInputTypeDouble != 0d || cond.Y.UserInputTypeDouble != 0d || cond.Z.UserInputTypeDouble != 0d)
                    lines.Add($"IF {cond.Rule} THEN TRANSLATE {cond.X.UserInputTypeDouble}, {cond.Y.UserInputTypeDouble}, {cond.Z.UserInputTypeDouble}");
            // A rotation is listed only when it is enabled and the angle is non-zero.
            if (cond.Rotate && cond.RotateAngle != 0d)
                lines.Add($"IF {cond.Rule} THEN ROTATE {cond.RotateAngle}{Microsoft.VisualBasic.Strings.Chr(176)}");
            // Mirror and copy are plain flags with no value, so each adds its line whenever it is
            // true, whatever the translate or rotate settings are.
            if (cond.Mirror)
                lines.Add($"IF {cond.Rule} THEN MIRROR");
            if (cond.Copy)
                lines.Add($"IF {cond.Rule} THEN COPY");
            return lines;
        }

        /// <summary>
        /// Returns true at the first rule that ValidRule rejects. A null option or null conditions
        /// also count as errors.
        /// </summary>
        private bool ValidateTransformOptionRules(TransformOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateTransformOptionRules)}");
            if (opt is null || opt.Conditions is null)
            {
                Logger.LogWarning("TransformOpt or Conditions is Nothing in ValidateTransformOptionRules");
                return true;
            }
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                    continue;
                var tempRule = new OptRule(lspecfile, cond.Rule);
                if (tempRule.ValidRule(lspecfile) is not null)
                    return true;
            }
            return false;
        }
        
        /// <summary>
        /// Scope box options are not grouped. Each one becomes its own row holding only its scope
        /// box.
        /// </summary>
        private List<ScopeBoxOpt> GetValidScopeBoxOptions(Autodesk.Revit.DB.View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetValidScopeBoxOptions)}");
            List<ScopeBoxOpt> scopeBoxOpts = new List<ScopeBoxOpt>();
            // Scope box entries are kept as they come from the collector and are not re-read from
            // the element.
            foreach (var scopeBoxOpt in OptionTools.GetScopeBoxOptions(doc, view: v))
            {
                if (scopeBoxOpt is null || scopeBoxOpt.ScopeBox is null)
                {
                    Logger.LogWarning("Null ScopeBoxOpt or ScopeBox in GetValidScopeBoxOptions");
                    continue;
                }
                // The filter is applied to the scope box element itself.
                if (!IncludeElemCategory(scopeBoxOpt.ScopeBox))
                    continue;
                scopeBoxOpts.Add(scopeBoxOpt);
            }
            return scopeBoxOpts;
        }
        /// <summary>
        /// Makes one row per scope box. The row's element list is that single scope box.
        /// </summary>
        private void AddScopeBoxOptionTools(List<ScopeBoxOpt> scopeBoxOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddScopeBoxOptionTools)}");
            foreach (var sbOpt in scopeBoxOpts)
            {
                var optionText = BuildScopeBoxOptionDescription(sbOpt);
                if (!IncludeCondition(optionText))
                    continue;
                var hasErrors = ValidateScopeBoxOptionRules(sbOpt);
                // The row holds only the scope box, so edits from this row always work on that one
                // element.
                var optionTool = new OptionTool(OptionToolType.ScopeBoxOption, optionText, new List<Autodesk.Revit.DB.Element> { sbOpt.ScopeBox }, hasErrors);
                vOptionBrowser.OptionTools.Add(optionTool);
            }
        }
        /// <summary>
        /// Scope box rows show only the rule text of each condition, one per line.
        /// </summary>
        private string BuildScopeBoxOptionDescription(ScopeBoxOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildScopeBoxOptionDescription)}");
            if (opt is null || opt.Conditions is null)
            {
                Logger.LogWarning("ScopeBoxOpt or Conditions is Nothing in BuildScopeBoxOptionDescription");
                return string.Empty;
            }
            var descriptionParts = new List<string>();
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                    continue;
                // Only the rule text goes into the description, so the condition filter matches
                // only rule words on scope box rows.
                if (!string.IsNullOrEmpty(cond.Rule))
                    descriptionParts.Add(cond.Rule);
            }
            return string.Join("\r\n", descriptionParts);
        }

        /// <summary>
        /// Returns true at the first rule that ValidRule rejects. A null option or null conditions
        /// count as errors.
        /// </summary>
        private bool ValidateScopeBoxOptionRules(ScopeBoxOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateScopeBoxOptionRules)}");
            if (opt is null || opt.Conditions is null)
            {
                Logger.LogWarning("ScopeBoxOpt or Conditions is Nothing in ValidateScopeBoxOptionRules");
                return true;
            }
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                    continue;
                var tempRule = new OptRule(lspecfile, cond.Rule);
                if (tempRule.ValidRule(lspecfile) is not null)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Global parameter options come from the whole document. AddOptionTools therefore skips
        /// them when only the active view is searched.
        /// </summary>
        private void AddGlobalParameterOptionTools(List<GlobalParameterOpt> globalParamOpts)
        {
            // No category filter is applied to global parameter options. Only the condition filter
            // decides whether a row is added.
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddGlobalParameterOptionTools)}");
            foreach (var gpOpt in globalParamOpts)
            {
                var optionText = BuildGlobalParameterOptionDescription(gpOpt);
                if (!IncludeCondition(optionText))
                    continue;
                var hasErrors = ValidateGlobalParameterOptionRules(gpOpt);
                // The row holds only the option's own element.
                // BuildGlobalParameterOptionDescription returns empty when that element is null,
                // and the row is still added with a null entry.
                var optionTool = new OptionTool(OptionToolType.GlobalParameterOption, optionText, new List<Autodesk.Revit.DB.Element> { gpOpt.Elem }, hasErrors);
                vOptionBrowser.OptionTools.Add(optionTool);
            }
        }
        private string BuildGlobalParameterOptionDescription(GlobalParameterOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildGlobalParameterOptionDescription)}");
            // Elem is required because its name goes into every line of the description.
            if (opt is null
                || opt.Conditions is null
                || opt.Elem is null)
            {
                Logger.LogWarning("GlobalParameterOpt, Conditions, or Elem is Nothing in BuildGlobalParameterOptionDescription");
                return string.Empty;
            }
            var descriptionParts = new List<string>();
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                    continue;
                // Example line: IF rule THEN 'ParamName' = 10.
                if (!string.IsNullOrEmpty(cond.Rule))
                    descriptionParts.Add($"IF {cond.Rule} THEN '{opt.Elem.Name}' = {cond.OptDisplayValue}");
            }
            return string.Join("\r\n", descriptionParts);
        }

        /// <summary>
        /// Returns true at the first rule that ValidRule rejects. A null option or null conditions
        /// count as errors.
        /// </summary>
        private bool ValidateGlobalParameterOptionRules(GlobalParameterOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateGlobalParameterOptionRules)}");
            if (opt is null || opt.Conditions is null)
            {
                Logger.LogWarning("GlobalParameterOpt or Conditions is Nothing in ValidateGlobalParameterOptionRules");
                return true;
            }
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                    continue;
                var tempRule = new OptRule(lspecfile, cond.Rule);
                if (tempRule.ValidRule(lspecfile) is not null)
                    return true;
            }
            return false;
        }
        
        /// <summary>
        /// Only entries whose IsValid() passes and whose element passes the category filter are
        /// grouped. Both the new entry and a matched entry get a non-null Elems before the add.
        /// </summary>
        private List<ExtOpeningAutoDim> GetValidExtOpeningAutoDims(Autodesk.Revit.DB.View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetValidExtOpeningAutoDims)}");
            List<ExtOpeningAutoDim> autoDims = new List<ExtOpeningAutoDim>();
            foreach (var extOpeningAutoDim in AutoDimTools.GetExtOpeningAutoDims(doc, view: v))
            {
                if (extOpeningAutoDim is null || extOpeningAutoDim.Elem is null)
                {
                    Logger.LogWarning("Null ExtOpeningAutoDim or Elem in GetValidExtOpeningAutoDims");
                    continue;
                }
                // IsValid is checked on the collected entry before the element is re-read, so
                // invalid entries never reach grouping.
                if (extOpeningAutoDim.IsValid())
                {
                    if (IncludeElemCategory(extOpeningAutoDim.Elem))
                    {
                        // The re-read option, not the collected entry, is the one that gets
                        // grouped. A null result is skipped without a log message.
                        var eoad = AutoDimTools.GetExtOpeningAutoDim(doc, extOpeningAutoDim.Elem);
                        if (eoad is null)
                            continue;
                        var duplicateOpt = eoad.FindDuplicate(autoDims);
                        if (duplicateOpt is null)
                        {
                            if (eoad.Elems is null)
                                eoad.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();
                            eoad.Elems.Add(extOpeningAutoDim.Elem);
                            autoDims.Add(eoad);
                        }
                        else
                        {
                            if (duplicateOpt.Elems is null)
                                duplicateOpt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();
                            duplicateOpt.Elems.Add(extOpeningAutoDim.Elem);
                        }
                    }
                }
            }
            return autoDims;
        }
        /// <summary>
        /// Makes one row per grouped exterior-opening dimension option. The condition filter runs
        /// on the built description.
        /// </summary>
        private void AddExtOpeningAutoDimTools(List<ExtOpeningAutoDim> autoDims)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddExtOpeningAutoDimTools)}");
            foreach (var eoad in autoDims)
            {
                var optionText = BuildExtOpeningAutoDimDescription(eoad);
                if (!IncludeCondition(optionText))
                    continue;
                var hasErrors = ValidateExtOpeningAutoDimRules(eoad);
                // Elems is non-null here, because GetValidExtOpeningAutoDims creates it before
                // every add.
                var optionTool = new OptionTool(OptionToolType.ExtOpeningAutoDim, optionText, eoad.Elems.ToList(), hasErrors);
                vOptionBrowser.OptionTools.Add(optionTool);
            }
        }
        private string BuildExtOpeningAutoDimDescription(ExtOpeningAutoDim opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildExtOpeningAutoDimDescription)}");
            if (opt is null || opt.Conditions is null)
            {
                Logger.LogWarning("ExtOpeningAutoDim or Conditions is Nothing in BuildExtOpeningAutoDimDescription");
                return string.Empty;
            }
            var descriptionParts = new List<string>();
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                    continue;
                // A condition with no view, or with a view that cannot be resolved or has no name,
                // is left out of the text completely. It still takes part in validation.
                if (cond.ViewId is null)
                    continue;
                // The null-conditional operator turns a view ID that no longer resolves into a
                // null name, and the check below then skips that condition.
                var viewName = doc.GetElement(cond.ViewId)?.Name;
                if (string.IsNullOrEmpty(viewName))
                    continue;
                var dimDirection = GetDimensionDirections(cond);
                var dimLocation = GetDimensionLocations(cond);
                // Example: "Dimension To LEFT/RIGHT @FRONT In Level 1 If rule". The "If" part is
                // added only when a rule exists.
                var line = $"Dimension To {dimDirection} @{dimLocation} In {viewName}";
                if (!string.IsNullOrEmpty(cond.Rule))
                    line += $" If {cond.Rule}";
                descriptionParts.Add(line);
            }
            return string.Join("\r\n", descriptionParts);
        }

        /// <summary>
        /// Joins the chosen sides in a fixed order. For example, DimLeft and DimCenter give
        /// "LEFT/CENTER", and no flags give an empty string.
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
        /// Joins the chosen faces in the order front, back, left, right. For example, IsFront and
        /// IsRight give "FRONT/RIGHT".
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
        /// Returns true at the first rule that ValidRule rejects. A null option or null conditions
        /// count as errors.
        /// </summary>
        private bool ValidateExtOpeningAutoDimRules(ExtOpeningAutoDim opt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateExtOpeningAutoDimRules)}");
            if (opt is null || opt.Conditions is null)
            {
                Logger.LogWarning("ExtOpeningAutoDim or Conditions is Nothing in ValidateExtOpeningAutoDimRules");
                return true;
            }
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                    continue;
                var tempRule = new OptRule(lspecfile, cond.Rule);
                if (tempRule.ValidRule(lspecfile) is not null)
                    return true;
            }
            return false;
        }
        

        /// <summary>
        /// Each workset row lists every element on that workset, not only those in the view. This
        /// is why worksets are skipped when "active view only" is on.
        /// </summary>
        private void AddWorksetOptionTools(List<WorksetModel> worksets)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddWorksetOptionTools)}");
            foreach (var wsm in worksets)
            {
                // The filter is checked against the rule only, not the displayed text, so a filter
                // word that appears only in the workset name does not keep the row.
                if (!IncludeCondition(wsm.Rule))
                    continue;
                // The element lookup runs only after the filter has passed, so hidden worksets
                // cost no collector query.
                var worksetElems = GetWorksetElements(wsm.Workset.Id);
                var hasErrors = ValidateWorksetRule(wsm.Rule);
                var optionText = BuildWorksetOptionDescription(wsm);
                // The row's element list comes from the workset query, not from any stored option
                // on the elements.
                var optionTool = new OptionTool(OptionToolType.WorksetOption, optionText, worksetElems, hasErrors);
                vOptionBrowser.OptionTools.Add(optionTool);
            }
        }
        /// <summary>
        /// Returns every element of the document that the workset filter accepts. A null ID gives
        /// an empty list.
        /// </summary>
        private List<Autodesk.Revit.DB.Element> GetWorksetElements(Autodesk.Revit.DB.WorksetId worksetId)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetWorksetElements)}");
            if (worksetId is null)
            {
                Logger.LogWarning("WorksetId is Nothing in GetWorksetElements");
                return new List<Autodesk.Revit.DB.Element>();
            }
            var fec = new Autodesk.Revit.DB.FilteredElementCollector(doc);
            // false means elements on this workset are kept rather than excluded.
            var filter = new Autodesk.Revit.DB.ElementWorksetFilter(worksetId, false);
            // ToElements runs the query here, and ToList copies the result into a list that the
            // row can hold.
            return fec.WherePasses(filter).ToElements().ToList();
        }

        /// <summary>
        /// True means the rule is invalid, which matches the meaning of hasErrors on the other row
        /// kinds.
        /// </summary>
        private bool ValidateWorksetRule(string rule)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(ValidateWorksetRule)}");
            var tempRule = new OptRule(lspecfile, rule);
            return tempRule.ValidRule(lspecfile) is not null;
        }

        private string BuildWorksetOptionDescription(WorksetModel wsm)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildWorksetOptionDescription)}");
            // For example, a workset named "Shell" with rule r gives "KEEP 'Shell' IF r".
            return $"KEEP '{wsm.Workset.Name}' IF {wsm.Rule}";
        }
        /// <summary>
        /// Interior dimension lines have no condition text, so AddOptionTools adds them only when
        /// the condition filter is empty. Their elements are collected while the description is
        /// built.
        /// </summary>
        private void AddIntAutoDimLineTools(List<IntAutoDimLine> autoDimLines)
        {
            // Makes one row per interior dimension line. No condition filter is applied, since
            // AddOptionTools calls this only when the filter is empty.
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddIntAutoDimLineTools)}");
            foreach (var iadl in autoDimLines)
            {
                var hasErrors = false;
                var elems = new List<Autodesk.Revit.DB.Element>();
                // The element list starts empty and is filled by the description builder. A line
                // that fails before its dimension line is found gives a row with no elements.
                var optionText = BuildIntAutoDimLineDescription(iadl, ref hasErrors, ref elems);
                var optionTool = new OptionTool(OptionToolType.IntAutoDimLine, optionText, elems, hasErrors);
                vOptionBrowser.OptionTools.Add(optionTool);
            }
        }
        private string BuildIntAutoDimLineDescription(IntAutoDimLine iadl, ref bool hasErrors, ref List<Autodesk.Revit.DB.Element> elems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildIntAutoDimLineDescription)}");
            // A StringBuilder collects the parts. An error marker is added by rebuilding it from
            // AppendError's returned string.
            var desc = new StringBuilder();
            // Each missing link in the chain (line ID, then element, then owner view) returns a
            // fixed error string and marks the row.
            if (iadl is null || iadl.DimensionLineId is null)
            {
                Logger.LogWarning("IntAutoDimLine or DimensionLineId is Nothing in BuildIntAutoDimLineDescription");
                hasErrors = true;
                return "**ERROR: INVALID DIMENSION LINE**";
            }
            // The dimension line is looked up again by ID, so a line deleted since it was stored
            // gives the "not found" text.
            var dimLine = doc.GetElement(iadl.DimensionLineId);
            if (dimLine is null || dimLine.OwnerViewId is null)
            {
                Logger.LogWarning("DimLine or OwnerViewId is Nothing in BuildIntAutoDimLineDescription");
                hasErrors = true;
                return "**ERROR: DIMENSION LINE NOT FOUND**";
            }
            // The view name shown is that of the view owning the dimension line, not the view the
            // browser searched.
            var view = doc.GetElement(dimLine.OwnerViewId);
            if (view is null)
            {
                Logger.LogWarning("View is Nothing in BuildIntAutoDimLineDescription");
                hasErrors = true;
                return "**ERROR: VIEW NOT FOUND**";
            }
            // The dimension line is always the first element of the row. The offset line, when
            // present, follows it.
            elems.Add(dimLine);
            desc.Append("Interior Auto Dimension");
            // An offset line takes priority. The exterior orientation is shown only when there is
            // no usable offset line ID.
            if (iadl.OffsetLineId is not null && iadl.OffsetLineId != Autodesk.Revit.DB.ElementId.InvalidElementId)
            {
                // Any exception from the lookup is treated the same way as a missing offset line,
                // and it is logged.
                try
                {
                    var offsetLine = doc.GetElement(iadl.OffsetLineId);
                    if (offsetLine is null)
                    {
                        // The dimension line is the element recorded against this marker, and the
                        // row's own element list receives it.
                        desc = new StringBuilder(AppendError(desc.ToString(), "**MISSING OFFSET LINE**", ref hasErrors, dimLine, elems));
                    }
                    else
                    {
                        elems.Add(offsetLine);
                        desc.Append(" w/Offset Line");
                    }
                }
                catch (Exception ex)
                {
                    desc = new StringBuilder(AppendError(desc.ToString(), "**MISSING OFFSET LINE**", ref hasErrors, dimLine, elems));
                    Logger.LogWarning(ex);
                }
            }
            else if (iadl.ExteriorOrientation != Orientation.None)
                desc.Append(" @Exterior ").Append(iadl.ExteriorOrientation.ToString());
            desc.Append(" In ").Append(view.Name);
            // A spline line needs either an offset line or an exterior orientation. Without one of
            // them the row is flagged.
            if (dimLine is Autodesk.Revit.DB.DetailNurbSpline && (iadl.OffsetLineId is null || iadl.OffsetLineId == Autodesk.Revit.DB.ElementId.InvalidElementId) && iadl.ExteriorOrientation == Orientation.None)
                desc = new StringBuilder(AppendError(desc.ToString(), "**SPLINE NEEDS OFFSET LINE OR EXT. ORIENTATION**", ref hasErrors, dimLine, elems));
            return desc.ToString();
        }
        /// <summary>
        /// Collects interior wall overrides and groups them with FindDuplicate after the category
        /// check. A null re-read result is skipped without a log message.
        /// </summary>
        private List<IntAutoDimWallOverride> GetValidIntAutoDimWallOverrides(Autodesk.Revit.DB.View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetValidIntAutoDimWallOverrides)}");
            var intAutoDimWallOverrides = new List<IntAutoDimWallOverride>();
            foreach (var ia in AutoDimTools.GetIntAutoDimWallOverrides(doc, view: v))
            {
                if (ia is null || ia.Elem is null)
                {
                    Logger.LogWarning("Null IntAutoDimWallOverride or Elem in GetValidIntAutoDimWallOverrides");
                    continue;
                }
                if (!IncludeElemCategory(ia.Elem))
                    continue;
                // The override is re-read from the element alone, without the document, and that
                // result is what gets grouped.
                var iadwo = AutoDimTools.GetIntAutoDimWallOverride(ia.Elem);
                if (iadwo is null)
                    continue;
                var duplicateOpt = iadwo.FindDuplicate(intAutoDimWallOverrides);
                if (duplicateOpt is null)
                {
                    if (iadwo.Elems is null)
                        iadwo.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();
                    iadwo.Elems.Add(ia.Elem);
                    intAutoDimWallOverrides.Add(iadwo);
                }
                else
                {
                    if (duplicateOpt.Elems is null)
                        duplicateOpt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();
                    duplicateOpt.Elems.Add(ia.Elem);
                }
            }
            return intAutoDimWallOverrides;
        }
        /// <summary>
        /// Makes one row per override group. No condition filter is applied, since AddOptionTools
        /// calls this only when the filter is empty.
        /// </summary>
        private void AddIntAutoDimWallOverrideTools(List<IntAutoDimWallOverride> ovrRides)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddIntAutoDimWallOverrideTools)}");
            foreach (var ia in ovrRides)
            {
                var hasErrors = false;
                var errorElems = new List<Autodesk.Revit.DB.Element>();
                var optionText = BuildIntAutoDimWallOverrideDescription(ia, ref hasErrors, ref errorElems);
                // errorElems is passed to the row even though the description builder never adds
                // to it.
                var optionTool = new OptionTool(OptionToolType.IntAutoDimWallOverride, optionText, ia.Elems.ToList(), hasErrors, errorElems);
                vOptionBrowser.OptionTools.Add(optionTool);
            }
        }

        /// <summary>
        /// The text comes straight from the override's own Description. hasErrors and errorElems
        /// are left unchanged.
        /// </summary>
        private string BuildIntAutoDimWallOverrideDescription(IntAutoDimWallOverride opt, ref bool hasErrors, ref List<Autodesk.Revit.DB.Element> errorElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildIntAutoDimWallOverrideDescription)}");
            var desc = opt.Description;
            return desc;
        }
        private List<LinkedFileOpt> GetValidLinkedFileOptions(Autodesk.Revit.DB.View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetValidLinkedFileOptions)}");
            List<LinkedFileOpt> linkedFileOpts = new List<LinkedFileOpt>();
            // Linked file options are collected with the same view scope as the other kinds.
            foreach (var linkedFileOpt in OptionTools.GetLinkedFileOptions(doc, view: v))
            {
                if (linkedFileOpt is null || linkedFileOpt.Elem is null)
                {
                    Logger.LogWarning("Null LinkedFileOpt or Elem in GetValidLinkedFileOptions");
                    continue;
                }
                var elem = linkedFileOpt.Elem;
                if (!IncludeElemCategory(elem))
                    continue;
                // Linked file options filter on the rule here, before grouping, unlike most other
                // kinds.
                if (!IncludeCondition(linkedFileOpt.Rule))
                    continue;
                // The re-read option is what gets grouped. A null result is skipped without a log
                // message.
                var opt = OptionTools.GetLinkedFileOption(doc, elem);
                if (opt is null)
                    continue;
                var duplicateOpt = opt.FindDuplicate(linkedFileOpts);
                if (duplicateOpt is null)
                {
                    if (opt.Elems is null)
                        opt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();
                    opt.Elems.Add(elem);
                    linkedFileOpts.Add(opt);
                }
                else
                {
                    if (duplicateOpt.Elems is null)
                        duplicateOpt.Elems = new ObservableCollection<Autodesk.Revit.DB.Element>();
                    duplicateOpt.Elems.Add(elem);
                }
            }
            return linkedFileOpts;
        }
        /// <summary>
        /// Makes one row per linked-file group. Errors are found while the description is built,
        /// not in a separate pass.
        /// </summary>
        private void AddLinkedFileOptionTools(List<LinkedFileOpt> linkedFileOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddLinkedFileOptionTools)}");
            foreach (var linkedFileOpt in linkedFileOpts)
            {
                var errorElems = new List<Autodesk.Revit.DB.Element>();
                var hasErrors = false;
                var optionText = BuildLinkedFileOptionDescription(linkedFileOpt, ref hasErrors, ref errorElems);
                var optionTool = new OptionTool(OptionToolType.LinkedFileOption, optionText, linkedFileOpt.Elems.ToList(), hasErrors, errorElems);
                vOptionBrowser.OptionTools.Add(optionTool);
            }
        }
        private string BuildLinkedFileOptionDescription(LinkedFileOpt opt, ref bool hasErrors, ref List<Autodesk.Revit.DB.Element> errorElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(BuildLinkedFileOptionDescription)}");
            if (opt is null || opt.Conditions is null)
            {
                Logger.LogWarning("LinkedFileOpt or Conditions is Nothing in BuildLinkedFileOptionDescription");
                return string.Empty;
            }
            var descriptionParts = new List<string>();
            foreach (var cond in opt.Conditions)
            {
                if (cond is null)
                    continue;
                // Unlike the other kinds, conditions with an empty rule are not skipped here, so
                // every non-null condition adds a line.
                var description = $"IF {cond.Rule} LOAD {cond.NewFilePath}";
                var tempRule = new OptRule(lspecfile, cond.Rule);
                if (tempRule.ValidRule(lspecfile) is not null)
                {
                    // Invalid rules are flagged against the group's first element only.
                    description = AppendError(description, "**INVALID RULE**", ref hasErrors, opt.Elems?.FirstOrDefault(), errorElems);
                }
                // Each line is added whether or not it carries a marker, so the number of lines
                // equals the number of non-null conditions.
                descriptionParts.Add(description);
            }
            return string.Join("\r\n", descriptionParts);
        }
        /// <summary>
        /// Adds the marker only when the text does not already contain it, so "X" + marker twice
        /// still gives "X**ELEMENT NOT FOUND**" once. hasErrors is always set, and the element is
        /// recorded when it and the list are non-null.
        /// </summary>
        private string AppendError(string currentText, string errorMessage, ref bool hasErrors, Autodesk.Revit.DB.Element elem, List<Autodesk.Revit.DB.Element> errorElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AppendError)}");
            // Contains is an ordinal, case-sensitive check, so the marker must match exactly to be
            // left out.
            if (!currentText.Contains(errorMessage))
                currentText += errorMessage;
            hasErrors = true;
            // hasErrors is set even when no element can be recorded, so a row can be flagged with
            // an empty error list.
            if (elem is not null && errorElems is not null)
                errorElems.Add(elem);
            return currentText;
        }

        /// <summary>
        /// The order of the checks sets the row order in the browser. Kinds that span the whole
        /// project are skipped in active-view mode, and kinds without text are skipped while a
        /// condition filter is active.
        /// </summary>
        private void AddOptionTools(Autodesk.Revit.DB.View v)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddOptionTools)}");
            if (vOptionBrowser.ShowObjectOptions)
                AddObjectOptionTools(BuildObjectOptions(v));
            if (vOptionBrowser.ShowPropertyOptions)
                AddPropertyOptionTools(BuildPropertyOptions(v));
            if (vOptionBrowser.ShowTextOptions)
                AddTextOptionTools(BuildTextOptions(v));
            if (vOptionBrowser.ShowTransformOptions)
                AddTransformOptionTools(BuildTransformOptions(v));
            if (vOptionBrowser.ShowScopeBoxOptions)
                AddScopeBoxOptionTools(GetValidScopeBoxOptions(v));
            // Global parameter options are fetched without a view argument and have no category
            // filter.
            if (vOptionBrowser.ShowGlobalParameterOptions && !vOptionBrowser.ActiveViewOnly)
                AddGlobalParameterOptionTools(OptionTools.GetGlobalParameterOptions(doc));
            if (vOptionBrowser.ShowExtOpeningAutoDims)
                AddExtOpeningAutoDimTools(GetValidExtOpeningAutoDims(v));
            if (vOptionBrowser.ShowWorksetOptions && !vOptionBrowser.ActiveViewOnly)
            {
                // Only worksets with a rule become rows. A workset whose rule is null or empty is
                // dropped before AddWorksetOptionTools is called.
                List<WorksetModel> worksets = ProjectTools.GetWorksets(doc);
                AddWorksetOptionTools(worksets.Where(wsm => !string.IsNullOrEmpty(wsm.Rule)).ToList());
            }
            // Interior dimension lines and wall overrides have no condition text to match. They
            // are therefore left out as soon as any filter text is entered.
            if (vOptionBrowser.ShowIntAutoDimLines && string.IsNullOrEmpty(vOptionBrowser.ConditionContains))
                AddIntAutoDimLineTools(AutoDimTools.GetIntAutoDimLines(doc, view: v));
            if (vOptionBrowser.ShowIntAutoDimWallOverrides && string.IsNullOrEmpty(vOptionBrowser.ConditionContains))
                AddIntAutoDimWallOverrideTools(GetValidIntAutoDimWallOverrides(v));
            // Linked file rows come last, so they always appear at the bottom of the list.
            if (vOptionBrowser.ShowLinkedFileOptions)
                AddLinkedFileOptionTools(GetValidLinkedFileOptions(v));
        }
        /// <summary>
        /// Returns either the highlighted element rows or every element of the selected option,
        /// depending on the handler's EditSelElemsOnly. Missing pieces give an empty list.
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

            List<Autodesk.Revit.DB.Element> SelElems;
            // The handler's EditSelElemsOnly flag decides whether an edit covers only the
            // highlighted elements or the whole group of the selected row.
            if (vOptionBrowser.m_Handler.EditSelElemsOnly)
            {
                if (vOptionBrowser.SelOptionToolElements is not null)
                    SelElems = vOptionBrowser.SelOptionToolElements.ToList();
                else
                {
                    Logger.LogWarning("SelOptionToolElements is Nothing in GetSelElems");
                    SelElems = new List<Autodesk.Revit.DB.Element>();
                }
            }
            else
            {
                if (vOptionBrowser.SelOptionTool is not null && vOptionBrowser.SelOptionTool.Elems is not null)
                    SelElems = vOptionBrowser.SelOptionTool.Elems.ToList();
                else
                {
                    Logger.LogWarning("SelOptionTool or Elems is Nothing in GetSelElems");
                    SelElems = new List<Autodesk.Revit.DB.Element>();
                }
            }
            return SelElems;
        }
        /// <summary>
        /// Decides whether an element's category is currently shown. Null elements and elements
        /// without a category are rejected even when all categories are shown.
        /// </summary>
        private bool IncludeElemCategory(Autodesk.Revit.DB.Element elem)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(IncludeElemCategory)}");
            if (elem is null)
            {
                Logger.LogWarning("Element is Nothing in IncludeElemCategory");
                return false;
            }

            if (elem.Category is null)
            {
                Logger.LogWarning($"Element {elem.Id} has no category in IncludeElemCategory");
                return false;
            }
            // With all categories shown, the category list is not read at all.
            if (vOptionBrowser.ShowAllCategories) return true;

            
            foreach (var catModel in vOptionBrowser.Categories)
            {
                if (catModel is null || catModel.Category is null)
                {
                    Logger.LogWarning("CategoryModel or Category is Nothing in IncludeElemCategory");
                    continue;
                }
                // Category names are compared without regard to case. Only checked categories
                // count.
                if (elem.Category is not null && catModel.IsChecked && Operators.CompareString(elem.Category.Name.ToLower(), catModel.Category.Name.ToLower(), false) == 0)
                    return true;
            }
            // When no checked category matches, including when Categories is empty, the element is
            // excluded.
            return false;
        }


        /// <summary>
        /// An empty filter or an empty text always passes. Otherwise the match is a substring check
        /// that ignores case.
        /// </summary>
        private bool IncludeCondition(string txt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(IncludeCondition)}");
            if (string.IsNullOrEmpty(vOptionBrowser.ConditionContains)) 
                return true;
            if (string.IsNullOrEmpty(txt)) 
                return true;
            // For example, the filter "door" matches the text "IF Door.Width > 3" because both
            // sides are lowered first.
            return txt.ToLower().Contains(vOptionBrowser.ConditionContains.ToLower());
        }


        /// <summary>
        /// Link and import types are expanded into their placed instances so that the IDs can be
        /// selected in the model. Invalid or category-less rows are skipped.
        /// </summary>
        public List<Autodesk.Revit.DB.ElementId> GetSelectedElems()
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetSelectedElems)}");
            var selElems = new List<Autodesk.Revit.DB.ElementId>();
            if (vOptionBrowser is null || vOptionBrowser.dgOptionToolElements is null)
            {
                Logger.LogWarning("vOptionBrowser or dgOptionToolElements is Nothing in GetSelectedElems");
                return selElems;
            }
            // The selected rows of the element grid are read directly from the view control.
            foreach (var selectedItem in vOptionBrowser.dgOptionToolElements.SelectedItems)
            {
                // A direct cast, so every selected row must be an Element. A selected null gets
                // past the cast and is then skipped by the check below.
                var selElem = (Autodesk.Revit.DB.Element)selectedItem;
                if (selElem is null || selElem.Category is null)
                {
                    Logger.LogWarning("Element or Category is Nothing in GetSelectedElems");
                    continue;
                }
                if (!selElem.IsValidObject)
                {
                    Logger.LogWarning($"Element {selElem.Id} is not a valid object in GetSelectedElems");
                    continue;
                }
                // The same name-equals-category test as in GetLinkedElementIds picks out import
                // types. Link types are recognised by their built-in category.
                if (selElem.Category.BuiltInCategory == Autodesk.Revit.DB.BuiltInCategory.OST_RvtLinks || Operators.CompareString(selElem.Category.Name.ToString(), selElem.Name, false) == 0)
                {
                    if (selElem.IsValidObject)
                        selElems.AddRange((List<Autodesk.Revit.DB.ElementId>)this.GetLinkedElementIds(selElem));
                }
                else
                {
                    if (selElem.IsValidObject)
                        selElems.Add(selElem.Id);
                }
            }
            return selElems;
        }
        /// <summary>
        /// Maps each row kind to its storage schema. Text, transform and interior dimension line
        /// rows have no entry, so RemoveOptionToolEntities does nothing for them.
        /// </summary>
        private Dictionary<OptionToolType, SchemaDto> GetOptionToolSchemas()
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetOptionToolSchemas)}");
            // A new dictionary, with newly built schema objects, is made on every call. Of the row
            // kinds built in this class, only workset and interior dimension line rows have no
            // entry.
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
                { OptionToolType.LinkedFileOption, SchemaProvider.LinkedFileOptionSchema() }
            };
        }
        /// <summary>
        /// Deletes the stored entity of the row's kind from each given element. Nothing happens for
        /// a null row, a null list, or a row kind with no schema.
        /// </summary>
        public void RemoveOptionToolEntities(OptionTool ot, List<Autodesk.Revit.DB.Element> elems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(RemoveOptionToolEntities)}");
            if (ot is null)
            {
                Logger.LogWarning("OptionTool is Nothing in RemoveOptionToolEntities");
                return;
            }
            if (elems is null)
            {
                Logger.LogWarning("Elements list is Nothing in RemoveOptionToolEntities");
                return;
            }
            var schemaDict = GetOptionToolSchemas();
            // A kind with no entry returns quietly, with no warning logged.
            if (!schemaDict.ContainsKey(ot.Type))
                return;
            var schema = schemaDict[ot.Type];
            if (schema is null)
            {
                Logger.LogWarning($"Schema is Nothing for OptionToolType {ot.Type} in RemoveOptionToolEntities");
                return;
            }
            foreach (var elem in elems)
            {
                if (elem is null)
                {
                    Logger.LogWarning("Element is Nothing in RemoveOptionToolEntities loop");
                    continue;
                }
                // A new data access object is made for each element, and its GetEntity and
                // DeleteEntity calls use the same schema.
                var edao = ElementDaoFactory.Create(elem);
                if (edao is null)
                {
                    Logger.LogWarning($"ElementDao is Nothing for element {elem.Id} in RemoveOptionToolEntities");
                    continue;
                }
                var ent = edao.GetEntity(schema);
                // The entity is deleted only when it exists and is valid on that element.
                if (ent is not null && ent.IsValid())
                    edao.DeleteEntity(schema);
            }
        }
        /// <summary>
        /// Sends the edit to the handler for the selected row's type. Types that are not listed do
        /// nothing.
        /// </summary>
        public void EditOptionToolEntities(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(EditOptionToolEntities)}");
            // SelOptionTool is read without a null check, so a row must be selected before this is
            // called.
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

        private void HandleObjectOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleObjectOptions)}");
            // The selected elements are reduced to their distinct stored options. ToList gives the
            // Count and index access used below.
            var distinctOpts = OptionTools.GetDistinctObjectOptions(SelElems).ToList();
            // Exactly one distinct option is expected for the selected elements. Any other count
            // means the list no longer matches the model.
            if (distinctOpts.Count == 1)
            {
                var dialog = new EditObjectOpt(doc.ActiveView);
                dialog.IsModalDialog = true;
                // The dialog's spec path comes from GarbeRenDefaults for the document, not from
                // the service's lspecfile.
                dialog.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                dialog.EditOpt = distinctOpts[0];
                // The stored option is read again from the element, to serve as the baseline the
                // dialog compares against.
                dialog.OriginalOpt = OptionTools.GetObjectOption(dialog.EditOpt.Elem);
                // The count shown in the dialog is that of the option's own group, which may
                // differ from the number of selected elements.
                dialog.SelElemCount = dialog.EditOpt.Elems.Count;
                var wih = new WindowInteropHelper(dialog);
                // The dialog is owned by the Revit main window, so it stays in front of it.
                wih.Owner = uiapp.MainWindowHandle;
                // A null result from ShowDialog counts as a cancel, so nothing is saved or
                // refreshed.
                if (dialog.ShowDialog() ?? false)
                {
                    // The save comes before the refresh, so the rebuilt list reads the values just
                    // written.
                    OptionTools.SaveObjectOptions(doc, dialog.EditOpt);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        private void HandlePropertyOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandlePropertyOptions)}");
            // Unlike the object handler, the distinct property options are looked up with the
            // document.
            var distinctOpts = OptionTools.GetDistinctPropertyOptions(doc, SelElems);
            if (distinctOpts.Count == 1)
            {
                var EditOpt = distinctOpts[0];
                // PrepareForEdit must run before Properties is read, because the count check below
                // depends on what it fills in.
                EditOpt.PrepareForEdit(doc);
                // PrepareForEdit fills Properties. With none, there is nothing to edit.
                if (EditOpt.Properties.Count > 0)
                {
                    var dialog = new EditPropertyOpt(doc.ActiveView);
                    dialog.EditOpt = EditOpt;
                    // The baseline is re-read from the option's element. The edited option and the
                    // baseline are therefore separate reads of the same stored data.
                    dialog.OriginalOpt = OptionTools.GetPropertyOption(doc, EditOpt.Elem);
                    // The first condition is preselected. This needs at least one condition.
                    dialog.EditOpt.SelCond = EditOpt.Conditions[0];
                    dialog.SelElemCount = EditOpt.Elems.Count;
                    dialog.IsModalDialog = true;
                    dialog.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                    var wih = new WindowInteropHelper(dialog);
                    wih.Owner = uiapp.MainWindowHandle;
                    if (dialog.ShowDialog() ?? false)
                    {
                        OptionTools.SavePropertyOptions(doc, dialog.EditOpt);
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

        private void HandleTextOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleTextOptions)}");
            // The distinct text options are looked up with the document and the selected elements.
            // Exactly one result must be left for the dialog to open.
            var distinctOpts = OptionTools.GetDistinctTextOptions(doc, SelElems);
            if (distinctOpts.Count == 1)
            {
                var dialog = new EditTextOpt(doc.ActiveView);
                dialog.EditOpt = distinctOpts[0];
                dialog.OriginalOpt = OptionTools.GetTextOption(doc, dialog.EditOpt.Elem);
                // Conditions[0] is read without a check, so the single distinct text option must
                // have at least one condition.
                dialog.EditOpt.SelCond = dialog.EditOpt.Conditions[0];
                dialog.SelElemCount = dialog.EditOpt.Elems.Count;
                dialog.IsModalDialog = true;
                dialog.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                var wih = new WindowInteropHelper(dialog);
                wih.Owner = uiapp.MainWindowHandle;
                if (dialog.ShowDialog() ?? false)
                {
                    OptionTools.SaveTextOptions(doc, dialog.EditOpt);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        private void HandleTransformOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleTransformOptions)}");
            var distinctOpts = OptionTools.GetDistinctTransformOptions(doc, SelElems);
            if (distinctOpts.Count == 1)
            {
                // Unlike the other option dialogs, this one also receives the document.
                var dialog = new EditTransformOpt(doc.ActiveView, doc);
                dialog.EditOpt = distinctOpts[0];
                dialog.OriginalOpt = OptionTools.GetTransformOption(doc, dialog.EditOpt.Elem);
                // The first condition is preselected on the dialog itself, not on EditOpt.
                // Conditions must not be empty.
                dialog.SelCond = dialog.EditOpt.Conditions[0];
                dialog.SelElemCount = dialog.EditOpt.Elems.Count;
                dialog.IsModalDialog = true;
                dialog.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                var wih = new WindowInteropHelper(dialog);
                wih.Owner = uiapp.MainWindowHandle;
                if (dialog.ShowDialog() ?? false)
                {
                    OptionTools.SaveTransformOptions(doc, dialog.EditOpt);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        private void HandleScopeBoxOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleScopeBoxOptions)}");
            // No distinct-option check is made here. The option is looked up directly for the
            // first selected element.
            var dialog = new EditScopeBoxOpt(doc.ActiveView);
            // SelElems[0] is used, so the selection must not be empty.
            dialog.ScopeBoxOpt.ScopeBox = SelElems[0];
            var opt = OptionTools.GetScopeBoxOptionForEdit(doc, SelElems[0]);
            if (opt is not null)
            {
                // The option read for editing replaces the dialog's default option, so the scope
                // box set above is replaced as well.
                dialog.ScopeBoxOpt = opt;
                dialog.OriginalScopeBoxOpt = OptionTools.GetScopeBoxOptionForEdit(doc, SelElems[0]);
                dialog.IsModalDialog = true;
                dialog.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                var wih = new WindowInteropHelper(dialog);
                wih.Owner = uiapp.MainWindowHandle;
                if (dialog.ShowDialog() ?? false)
                {
                    var message = "";
                    // The same option object that was handed to the dialog is saved, so any edits
                    // made in the dialog are what gets written.
                    OptionTools.SaveScopeBoxOption(doc, opt, ref message);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        private void HandleGlobalParameterOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleGlobalParameterOptions)}");
            // The first selected element must be a GlobalParameter, or the cast throws.
            var elem = (Autodesk.Revit.DB.GlobalParameter)SelElems[0];
            var opt = OptionTools.GetGlobalParameterOption(doc, elem);
            // The dialog is built from the option. No owner window or IsModalDialog is set here,
            // unlike the other handlers.
            var dialog = new EditGlobalParameterOpt(opt);
            dialog.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            // An option with no conditions is treated as out of date rather than opened empty.
            if (dialog.EditOpt.Conditions.Count > 0)
            {
                if (dialog.ShowDialog() ?? false)
                {
                    OptionTools.SaveGlobalParameterOption(doc, dialog.EditOpt);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        private void HandleExtOpeningAutoDims(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleExtOpeningAutoDims)}");
            // Exactly one distinct exterior-opening option must be found for the selected
            // elements, as with the other grouped kinds.
            var distinctOpts = OptionTools.GetDistinctExtOpeningAutoDims(doc, SelElems);
            if (distinctOpts.Count == 1)
            {
                var dialog = new EditExtOpeningAutoDim();
                dialog.EditOpt = distinctOpts[0];
                dialog.EditOpt.PrepareForEdit(doc);
                // The baseline is re-read through AutoDimTools from the edited option's element.
                dialog.OriginalOpt = AutoDimTools.GetExtOpeningAutoDim(doc, dialog.EditOpt.Elem);
                // Both copies are prepared in the same way so that they can be compared.
                dialog.OriginalOpt.PrepareForEdit(doc);
                // The first condition is preselected on the dialog. Conditions must not be empty.
                dialog.SelCond = dialog.EditOpt.Conditions[0];
                dialog.SelElemCount = dialog.EditOpt.Elems.Count;
                dialog.IsModalDialog = true;
                dialog.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                var wih = new WindowInteropHelper(dialog);
                wih.Owner = uiapp.MainWindowHandle;
                if (dialog.ShowDialog() ?? false)
                {
                    AutoDimTools.SaveExtOpeningAutoDims(doc, dialog.EditOpt);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        private void HandleIntAutoDimWallOverrides(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleIntAutoDimWallOverrides)}");
            // The distinct overrides are found from the selected elements alone, without the
            // document.
            var distinctOpts = AutoDimTools.GetDistinctIntAutoDimWallOverrides(SelElems);
            if (distinctOpts.Count == 1)
            {
                var dialog = new EditIntAutoDimWallOverride(doc.ActiveView);
                dialog.IsModalDialog = true;
                dialog.IntAutoDimWallOverride = distinctOpts[0];
                dialog.OriginalIntAutoDimWallOverride = AutoDimTools.GetIntAutoDimWallOverride(dialog.IntAutoDimWallOverride.Elem);
                dialog.SelElemCount = dialog.IntAutoDimWallOverride.Elems.Count;
                // PrepareForEdit is called on the dialog after both the override and its baseline
                // have been set on it.
                dialog.PrepareForEdit(doc);
                var wih = new WindowInteropHelper(dialog);
                wih.Owner = uiapp.MainWindowHandle;
                if (dialog.ShowDialog() ?? false)
                {
                    // The dialog's override, with its edits, is what gets saved before the list is
                    // refreshed.
                    AutoDimTools.SaveIntAutoDimWallOverrides(doc, dialog.IntAutoDimWallOverride);
                    RefreshOptionBrowser();
                }
            }
            else
            {
                MessageBox.Show("Option Browser appears to be out of date. Please refresh before editing.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Linked file options are edited through the document's stored linked-file settings. The
        /// full list is narrowed to the records whose link type is the selected element, and the
        /// first of those seeds the dialog. The browser is refreshed even when the dialog is
        /// cancelled.
        /// </summary>
        public void HandleLinkedFileOptions(List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(HandleLinkedFileOptions)}");
            // The first selected element decides whether Revit or CAD link settings are used, so
            // the selection must not be empty.
            var isRevitLink = SelElems[0].Category.BuiltInCategory == Autodesk.Revit.DB.BuiltInCategory.OST_RvtLinks;
            var distinctOpts = GetDistinctOptions(isRevitLink);
            var distinctOptFilter = CreateFilterList(isRevitLink);
            AddDistinctOptFilter(distinctOpts, distinctOptFilter);
            // For example, stored records A (type 10), B (type 20) and C (type 10) with selected
            // element 10 leave the filter list as [A, C].
            RemoveDistinctOptFilter(distinctOpts, distinctOptFilter, SelElems, isRevitLink);
            // From here on only the matching records are used. Index 0 below is the first record
            // for the selected link.
            distinctOpts = distinctOptFilter; // reset filtered list
            var linkTypeStr = isRevitLink ? "RVT Links" : "CAD Links";
            // newOpt starts empty. CreateEditDialog fills it from the selected record, and it
            // becomes the dialog's edited record.
            var newOpt = CreateNewOption(isRevitLink);
            var editOpt = PrepareEditOption(doc, SelElems);
            // The conditions are filled from the filtered records, so the dialog lists one
            // condition per stored record for this link.
            PopulateConditions(editOpt, distinctOpts);
            // This throws when no stored record matches the selected link.
            var selectedOpt = Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateIndexGet(distinctOpts, new object[] { 0 }, null);
            var dialog = CreateEditDialog(doc, editOpt, selectedOpt, linkTypeStr, isRevitLink, newOpt);
            if (dialog.ShowDialog() ?? false)
                SaveLinkedFiles(doc, linkTypeStr, editOpt, dialog);
            RefreshOptionBrowser();
        }

        /// <summary>
        /// Returns the document's stored Revit or CAD link records, typed as object so that both
        /// list types can go through the same late-bound steps.
        /// </summary>
        private object GetDistinctOptions(bool isRevitLink)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(GetDistinctOptions)}");
            return isRevitLink ? (object)SettingTools.GetRevitLinkedFiles(doc) : SettingTools.GetCADLinkedFiles(doc);
        }

        /// <summary>
        /// The empty filter list has the same record type as the list from GetDistinctOptions, so
        /// late-bound Add and Remove calls get matching items.
        /// </summary>
        private object CreateFilterList(bool isRevitLink)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(CreateFilterList)}");
            return !isRevitLink ? new List<CADLinkedFile>() : (object)new List<LinkedFile>();
        }

        /// <summary>
        /// Makes an empty record of the matching type for CreateEditDialog to fill.
        /// </summary>
        private object CreateNewOption(bool isRevitLink)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(CreateNewOption)}");
            return !isRevitLink ? new CADLinkedFile() : (object)new LinkedFile();
        }

        private LinkedFileOpt PrepareEditOption(Autodesk.Revit.DB.Document doc, List<Autodesk.Revit.DB.Element> SelElems)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(PrepareEditOption)}");
            var editOpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
            editOpt.Elems.Add(doc.ActiveView);
            editOpt.PrepareForEdit(doc);
            // The option returned is the one built here for the first selected element, prepared
            // for editing.
            editOpt = new LinkedFileOpt(SelElems[0]);
            editOpt.PrepareForEdit(doc);
            return editOpt;
        }

        private void PopulateConditions(LinkedFileOpt EditOpt, object DistinctOpts)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(PopulateConditions)}");
            // Adds one condition per stored record, reading NewFilePath and Rules by name at run
            // time.
            foreach (var o in (IEnumerable)DistinctOpts)
            {
                // The stored record's Rules value becomes the condition's Rule, and its
                // NewFilePath is carried over unchanged.
                var cond = new LinkedFileOptCond()
                {
                    NewFilePath = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(o, null, "NewFilePath", new object[0] { }, null, null, null)),
                    Rule = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(o, null, "Rules", new object[0] { }, null, null, null))
                };
                EditOpt.Conditions.Add(cond);
            }
            // Drops the condition at index 0, which comes before the records added above. This
            // throws if Conditions is empty.
            EditOpt.Conditions.RemoveAt(0);
        }

        private EditLinkedFileOpt CreateEditDialog(Autodesk.Revit.DB.Document doc, LinkedFileOpt EditOpt, object selectedOpt, string CategoryType, bool isRevitLink, object newOpt)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(CreateEditDialog)}");
            // The original file path shown in the dialog is read by name from the selected record,
            // at run time.
            var dialog = new EditLinkedFileOpt(doc.ActiveView, doc, EditOpt.Conditions, Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(selectedOpt, null, "OriginalFilePath", new object[0] { }, null, null, null)), CategoryType)
            {
                IsModalDialog = true,
                lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc)
            };
            // The Revit and CAD branches copy the same four fields into newOpt. The only
            // difference is the link-type field.
            if (isRevitLink)
            {
                // The selected record must really be a LinkedFile in this branch, or the cast
                // throws.
                dialog.OriginalOpt2 = (LinkedFile)selectedOpt;
                Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateSet(newOpt, null, "Rules", new object[1] { Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(selectedOpt, null, "Rules", new object[0] { }, null, null, null) }, null, null);
                Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateSet(newOpt, null, "OriginalFilePath", new object[1] { Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(selectedOpt, null, "OriginalFilePath", new object[0] { }, null, null, null) }, null, null);
                Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateSet(newOpt, null, "NewFilePath", new object[1] { Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(selectedOpt, null, "NewFilePath", new object[0] { }, null, null, null) }, null, null);
                Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateSet(newOpt, null, "RevitLinkType", new object[1] { Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(selectedOpt, null, "RevitLinkType", new object[0] { }, null, null, null) }, null, null);
                dialog.EditOpt2 = (LinkedFile)newOpt;
            }
            else
            {
                // In this branch the selected record must be a CADLinkedFile, or the cast throws.
                dialog.OriginalOpt3 = (CADLinkedFile)selectedOpt;
                Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateSet(newOpt, null, "Rules", new object[1] { Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(selectedOpt, null, "Rules", new object[0] { }, null, null, null) }, null, null);
                Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateSet(newOpt, null, "OriginalFilePath", new object[1] { Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(selectedOpt, null, "OriginalFilePath", new object[0] { }, null, null, null) }, null, null);
                Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateSet(newOpt, null, "NewFilePath", new object[1] { Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(selectedOpt, null, "NewFilePath", new object[0] { }, null, null, null) }, null, null);
                Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateSet(newOpt, null, "CADLinkType", new object[1] { Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(selectedOpt, null, "CADLinkType", new object[0] { }, null, null, null) }, null, null);
                dialog.EditOpt3 = (CADLinkedFile)newOpt;
            }
            return dialog;
        }

        /// <summary>
        /// Copies every record into the filter list in the same order. RemoveUnmatchedRecords
        /// depends on this, because it indexes both lists in parallel.
        /// </summary>
        public void AddDistinctOptFilter(object DistinctOpts, object DistinctOptFilter)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(AddDistinctOptFilter)}");
            // Each record is added through a late-bound Add call on the filter list, which keeps
            // the source order.
            foreach (var o in (IEnumerable)DistinctOpts)
            {
                var opt = o;
                object[] args = { opt };
                bool[] argsAssigned = { true };
                Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateCall(DistinctOptFilter, null, "Add", args, null, null, argsAssigned, true);
                if (argsAssigned[0]) { opt = args[0]; }
            }
        }

        public void RemoveDistinctOptFilter(object DistinctOpts, object DistinctOptFilter, List<Autodesk.Revit.DB.Element> SelElems, bool IsRevitLink)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(RemoveDistinctOptFilter)}");
            // Only the first selected element's ID is used for matching, so records for other
            // selected links are removed.
            var selElemId = SelElems[0].Id;
            if (IsRevitLink)
            {
                // The link type's ID is read from each Revit record through two late-bound
                // property reads, RevitLinkType and then Id.
                RemoveUnmatchedRecords<LinkedFile>(DistinctOpts, DistinctOptFilter, selElemId, opt => (Autodesk.Revit.DB.ElementId)Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(opt, null, "RevitLinkType", new object[0] { }, null, null, null), null, "Id", new object[0] { }, null, null, null));
            }
            else
            {
                // CAD records expose their type through CADLinkType, so only the property name
                // differs from the Revit branch.
                RemoveUnmatchedRecords<CADLinkedFile>(DistinctOpts, DistinctOptFilter, selElemId, opt => (Autodesk.Revit.DB.ElementId)Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(opt, null, "CADLinkType", new object[0] { }, null, null, null), null, "Id", new object[0] { }, null, null, null));
            }
            
        }

        /// <summary>
        /// Walks from the end so that a removal does not shift the indices still to be visited.
        /// Index x in DistinctOpts refers to the same record as index x in the filter list, since
        /// the filter list is an ordered copy.
        /// </summary>
        private void RemoveUnmatchedRecords<T>(object DistinctOpts, object DistinctOptFilter, Autodesk.Revit.DB.ElementId selElemId, Func<object, Autodesk.Revit.DB.ElementId> getIdFunc)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(RemoveUnmatchedRecords)}");
            // The start index is Count minus one. An empty filter list gives -1, and the loop does
            // not run.
            int i = Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(Operators.SubtractObject(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(DistinctOptFilter, null, "Count", new object[0] { }, null, null, null), 1));
            for (int x = i; x >= 0; x--)
            {
                T filterOpt = Microsoft.VisualBasic.CompilerServices.Conversions.ToGenericParameter<T>(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateIndexGet(DistinctOptFilter, new object[] { x }, null));
                // Records whose link type ID differs from the selected element are removed from
                // the filter list only.
                if (selElemId != getIdFunc(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateIndexGet(DistinctOpts, new object[] { x }, null)))
                {
                    var filterOptObj = filterOpt;
                    object[] args = { filterOptObj };
                    bool[] argsAssigned = { true };
                    // A late-bound Remove takes out the first item in the filter list that the
                    // list considers equal to filterOpt.
                    Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateCall(DistinctOptFilter, null, "Remove", args, null, null, argsAssigned, true);
                    if (argsAssigned[0])
                    {
                        filterOpt = (T)Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(args[0], typeof(T));
                    }   
                }
            }
        }

        /// <summary>
        /// Writes one settings record per edited condition. Every record shares the link type and
        /// original path chosen in the dialog.
        /// </summary>
        public void SaveLinkedFiles(Autodesk.Revit.DB.Document doc, string categoryType, LinkedFileOpt editOpt, EditLinkedFileOpt dialog)
        {
            Logger.LogDebug($"{nameof(OptionBrowserService)}.{nameof(SaveLinkedFiles)}");
            // The comparison is exact and binary, and matches the "RVT Links" string that
            // HandleLinkedFileOptions passes. Any other value is saved as CAD links.
            if (Operators.CompareString(categoryType, "RVT Links", false) == 0)
            {
                
                var revitLinkedModelList = new List<LinkedFile>();
                // The link type and original path are read from the dialog on every pass, so all
                // the records share them. Only Rule and NewFilePath differ from record to record.
                foreach (var cond in editOpt.Conditions)
                {
                    var linkedFileRec = new LinkedFile
                    {
                        RevitLinkType = dialog.EditOpt2.RevitLinkModel2.RevitLinkType,
                        Rules = cond.Rule,
                        OriginalFilePath = dialog.EditOpt2.OriginalFilePath,
                        NewFilePath = cond.NewFilePath
                    };
                    revitLinkedModelList.Add(linkedFileRec);
                }
                // The whole list is handed to SettingTools at once, so one call saves every
                // condition of this link.
                SettingTools.SaveRevitLinkedFiles(doc, revitLinkedModelList);
            }
            else
            {
                var cadLinkedModelList = new List<CADLinkedFile>();
                foreach (var cond in editOpt.Conditions)
                {
                    var linkedFileRec = new CADLinkedFile
                    {
                        CADLinkType = dialog.EditOpt3.CADLinkModel2.CADLinkType,
                        Rules = cond.Rule,
                        OriginalFilePath = dialog.EditOpt3.OriginalFilePath,
                        NewFilePath = cond.NewFilePath
                    };
                    cadLinkedModelList.Add(linkedFileRec);
                }
                // The CAD records are likewise handed to SettingTools in a single call.
                SettingTools.SaveCADLinkedFiles(doc, cadLinkedModelList);
            }
        }


    }
}
