using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
namespace GarbeRen.Revit;

public sealed partial class SolveTools
{
    #region View Option Rules
        /// <summary>
        /// Both sides are lowered, so "Always" and "ALWAYS" both match. A null Code throws here
        /// instead of returning false.
        /// </summary>
        private static bool ViewIsAlwaysIncluded(OptSel osTmp) => osTmp.Code.ToLower() == "ALWAYS".ToLower();

        /// <summary>
        /// Case-insensitive like ViewIsAlwaysIncluded, and it also throws when Code is null.
        /// </summary>
        private static bool ViewIsToBeMirrored(OptSel osTmp) => osTmp.Code.ToLower() == "MIRROR".ToLower();

        /// <summary>
        /// Determines whether a scope-box option should be excluded because its Revit element is
        /// no longer a valid object.
        /// </summary>
        /// <param name="sbo">The scope-box option wrapper being evaluated.</param>
        /// <returns>True when the wrapped scope box is not a valid object.</returns>
        private static bool ScopeBoxOptElementIsInvalid(ScopeBoxOpt sbo)
        {
            // Stale wrappers must be excluded before any later step reads the scope box's Id or
            // Area.
            return !sbo.ScopeBox.IsValidObject;
        }

        /// <summary>
        /// Extracts the Element ID referenced by a scope-box option.
        /// </summary>
        /// <param name="sb">The scope-box option wrapper.</param>
        /// <returns>The Revit Element ID for the wrapped scope box.</returns>
        private static ElementId ScopeBoxOptElementId(ScopeBoxOpt sb)
        {
            return sb.ScopeBox.Id;
        }

        /// <summary>
        /// Identity projection so the workset sequence can be passed through a typed LINQ Select.
        /// </summary>
        private static WorksetPreview WorksetPreviewIdentity(WorksetPreview w) => w;

        /// <summary>
        /// Returns the configured area value for a scope-box option.
        /// </summary>
        /// <param name="sbo">The scope-box option wrapper.</param>
        /// <returns>The stored scope-box area value.</returns>
        private static double ScopeBoxOptArea(ScopeBoxOpt sbo) => sbo.Area;

        /// <summary>
        /// Returns the configured area value for an ordered scope-box option.
        /// </summary>
        /// <param name="sbo">The scope-box option wrapper.</param>
        /// <returns>The stored scope-box area value.</returns>
        private static double OrderedScopeBoxOptArea(ScopeBoxOpt sbo) => sbo.Area;

        /// <summary>
        /// Returns the configured area value for a filtered scope-box option.
        /// </summary>
        /// <param name="sbo">The scope-box option wrapper.</param>
        /// <returns>The stored scope-box area value.</returns>
        private static double FilteredScopeBoxOptArea(ScopeBoxOpt sbo) => sbo.Area;

        /// <summary>
        /// Returns a workset row unchanged so the LINQ pipeline can type-check the
        /// Revit <see cref="Autodesk.Revit.DB.FilteredWorksetCollector"/> enumeration.
        /// </summary>
        /// <param name="w">The workset preview row supplied by the Revit API.</param>
        /// <returns>The same workset preview row.</returns>
        private static WorksetPreview FilteredWorksetPreviewIdentity(WorksetPreview w) => w;
        #endregion View Option Rules

        #region File Model Rules
        /// <summary>
        /// Returns the area value for a scope-box option selected from the side navigation list.
        /// </summary>
        /// <param name="sbo">The selected scope-box option wrapper.</param>
        /// <returns>The stored scope-box area value.</returns>
        private static double SelectedSideNavScopeBoxOptArea(ScopeBoxOpt sbo) => sbo.Area;

        /// <summary>
        /// Determines whether a workset row is owned by the current Revit user or is unassigned.
        /// </summary>
        /// <param name="w">The workset preview row supplied by Revit.</param>
        /// <param name="currentUser">The active Revit username.</param>
        /// <returns>True when the workset owner matches the active Revit username or is unassigned.</returns>
        private static bool WorksetIsOwnedByCurrentUser(WorksetPreview w, string currentUser)
        {
            // A null owner and a null user both collapse to "", so they match each other. An empty
            // owner is accepted on its own as well. The two "Unassigned" labels are compared
            // case-sensitively, so "unassigned" would not count as free.
            return string.Equals(w.Owner ?? "", currentUser ?? "", StringComparison.Ordinal)
                || string.IsNullOrEmpty(w.Owner)
                || string.Equals(w.Owner, "Unassigned", StringComparison.Ordinal)
                || string.Equals(w.Owner, "Unassigned User", StringComparison.Ordinal);
        }

        /// <summary>
        /// Determines whether a scope-box option identifies another scope-box option by Revit element ID.
        /// </summary>
        /// <param name="allSBs">The scope-box options to search.</param>
        /// <param name="sbIn">The scope-box option identity to match.</param>
        /// <returns>True when any option has the same Revit element ID as <paramref name="sbIn"/>.</returns>
        private static bool ScopeBoxOptIdMatches(List<ScopeBoxOpt> allSBs, ScopeBoxOpt sbIn)
        {
            // ElementId equality compares the id values, not references. An empty list always
            // gives false.
            return allSBs.Any(sb => sb.ScopeBox.Id == sbIn.ScopeBox.Id);
        }

        /// <summary>
        /// Checks whether a group reference is present.
        /// </summary>
        /// <param name="g">The group being evaluated.</param>
        /// <returns>True when <paramref name="g"/> is not null.</returns>
        private static bool GroupIsNotNull(Group g)
        {
            // Filters nulls produced by GroupFromElementId before any member is read.
            return g != null;
        }

        /// <summary>
        /// Returns the Element ID used to remove duplicate groups.
        /// </summary>
        /// <param name="x">The group being keyed.</param>
        /// <returns>The Element ID of <paramref name="x"/>.</returns>
        private static ElementId DistinctGroupKey(Group x)
        {
            return x.Id;
        }

        /// <summary>
        /// Returns the first group of a set of groups sharing one Element ID.
        /// </summary>
        /// <param name="y">The groups sharing one Element ID.</param>
        /// <returns>The first group in <paramref name="y"/>.</returns>
        private static Group FirstOfDistinctGroupBucket(IGrouping<ElementId, Group> y)
        {
            // First() cannot throw here, because GroupBy never yields an empty bucket. Which
            // duplicate is kept follows the source order.
            return y.First();
        }

        /// <summary>
        /// Returns the Element ID used to remove duplicate placed groups.
        /// </summary>
        /// <param name="x">The group being keyed.</param>
        /// <returns>The Element ID of <paramref name="x"/>.</returns>
        private static ElementId DistinctPlacedGroupKey(Group x)
        {
            return x.Id;
        }

        /// <summary>
        /// Returns the first placed group of a set of groups sharing one Element ID.
        /// </summary>
        /// <param name="y">The groups sharing one Element ID.</param>
        /// <returns>The first group in <paramref name="y"/>.</returns>
        private static Group FirstOfDistinctPlacedGroupBucket(IGrouping<ElementId, Group> y)
        {
            // Same as FirstOfDistinctGroupBucket: buckets are never empty and the earliest
            // duplicate wins.
            return y.First();
        }

        /// <summary>
        /// Extracts the Element ID of a group.
        /// </summary>
        /// <param name="g">The group being evaluated.</param>
        /// <returns>The Element ID of <paramref name="g"/>.</returns>
        private static ElementId GroupElementId(Group g)
        {
            return g.Id;
        }

        /// <summary>
        /// Looks up a group in the document by Element ID.
        /// </summary>
        /// <param name="doc">The document holding the element.</param>
        /// <param name="eid">The Element ID to look up.</param>
        /// <returns>The group, or null when the element is missing or not a group.</returns>
        private static Group GroupFromElementId(Document doc, ElementId eid)
        {
            // The as-cast yields null for elements that exist but are not groups, and GetElement
            // yields null for ids it cannot resolve. Callers must handle both cases.
            return doc.GetElement(eid) as Group;
        }

        /// <summary>
        /// Checks whether a Revit group type has the requested display name.
        /// </summary>
        /// <param name="t">The group type being evaluated.</param>
        /// <param name="gmName">The group model/type name to match.</param>
        /// <returns>True when the group type name is an ordinal match for <paramref name="gmName"/>.</returns>
        private static bool GroupTypeNameMatches(GroupType t, string gmName)
        {
            // The comparison is ordinal and case-sensitive, so a group type name differing only in
            // case will not match.
            return string.Equals(t.Name, gmName, StringComparison.Ordinal);
        }

        /// <summary>
        /// Checks whether a Revit group belongs to the supplied group type.
        /// </summary>
        /// <param name="gr">The Revit group instance being evaluated.</param>
        /// <param name="pgt">The group type that should own the instance.</param>
        /// <returns>True when the group's type Element ID matches <paramref name="pgt"/>.</returns>
        private static bool GroupHasMatchingType(Group gr, GroupType pgt)
        {
            // Types are matched by Element Id, so renaming a group type does not break the match.
            return gr.GroupType.Id == pgt.Id;
        }
    #endregion File Model Rules

    #region Core Model Rules
        /// <summary>
        /// Checks whether a solve routine belongs to the current phase and is enabled.
        /// </summary>
        /// <param name="srCurSP">The current solve phase.</param>
        /// <param name="sr">The solve routine model being evaluated.</param>
        /// <returns>True when the routine is enabled and matches <paramref name="srCurSP"/>.</returns>
        private static bool solveRtnIsActiveThisPhase(RevitSolveRoutine.SolveRoutinePhase srCurSP, RevitSolveRoutine sr) => sr.SolvePhase == srCurSP && sr.IsEnabled;

        /// <summary>
        /// Checks whether a single option matches an option-set code using ordinal text comparison.
        /// </summary>
        /// <param name="ostIn">The option set whose code is matched.</param>
        /// <param name="ostCode">The option code to compare.</param>
        /// <returns>True when <paramref name="ostCode"/> matches the option-set code.</returns>
        private static bool OptionSetHasMatchingCode(OptSet ostIn, string ostCode) => string.Equals(ostCode, ostIn.Code, StringComparison.Ordinal);
    #endregion Core Model Rules

    #region Model Adapters
        /// <summary>
        /// Checks whether a view model row matches both the option set code and source view name.
        /// </summary>
        /// <param name="ostIn">The option set to match.</param>
        /// <param name="viewIn">The source view to match.</param>
        /// <param name="vmTmp">The view model row being evaluated.</param>
        /// <returns>True when both identifying properties match the supplied option set and view.</returns>
        private static bool ViewModelMatchesOptSetAndView(OptSet ostIn, View viewIn, ViewModel vmTmp) => string.Equals(vmTmp.OptSetCode.ToLower(), ostIn.Code.ToLower(), StringComparison.Ordinal) && string.Equals(vmTmp.SourceViewName.ToLower(), viewIn.Name.ToLower(), StringComparison.Ordinal);

        /// <summary>
        /// Casts a collected element to a Revit view for the export-view pipeline.
        /// </summary>
        /// <param name="v">The Revit element representing the source view.</param>
        /// <returns>The element as a view.</returns>
        private static View ExportViewFromElement(Element v)
        {
            return (View)v;
        }

        /// <summary>
        /// Pairs a view with its element DAO as the base state for export-view filtering.
        /// </summary>
        /// <param name="v">The source view.</param>
        /// <returns>A row containing the view and its element DAO.</returns>
        private static (View v, IElementDao vpDao) BuildSuppressionSolveEntTuple(View v)
        {
            return (v, ElementDaoFactory.Create(v));
        }

        /// <summary>
        /// Adds the export-view entity DAO to the view pipeline.
        /// </summary>
        /// <param name="thTup">The current view pipeline row.</param>
        /// <returns>A row containing the view row and its export-view entity DAO.</returns>
        private static ((View v, IElementDao vpDao) it, IEntityDao entDao) AttachAndValidateExportViewEntDao((View v, IElementDao vpDao) thTup)
        {
            // The DAO is cast to ElementDao for the schema lookup, so a factory result of another
            // IElementDao type throws InvalidCastException. The entity is attached even when it is
            // invalid; ExportViewIsValidAndNotTemplate filters those rows out later.
            return (thTup, thTup.vpDao.GetEntity(SchemaProvider.ExportViewSchema((ElementDao)thTup.vpDao)));
        }

        /// <summary>
        /// Checks whether an export-view pipeline row represents an active non-template export view.
        /// </summary>
        /// <param name="thTup">The pipeline row containing the view and export-view entity DAO.</param>
        /// <returns>True when the view is not a Revit template and has a valid entity DAO.</returns>
        private static bool ExportViewIsValidAndNotTemplate(((View v, IElementDao vpDao) it, IEntityDao entDao) thTup)
        {
            // Both conditions must hold: template views are dropped even when they carry a valid
            // export-view entity.
            return (thTup.it.v.IsTemplate == false) && thTup.entDao.IsValid();
        }

        /// <summary>
        /// Adds the element DAO of the view to an export-view pipeline row.
        /// </summary>
        /// <param name="thTup">The pipeline row containing the view, DAO, and entity DAO.</param>
        /// <returns>The pipeline row together with the view's element DAO.</returns>
        private static (((View v, IElementDao vpDao) it, IEntityDao entDao) row, ElementDao viewP) SuppressionSolveElementFromEntityValidatedPipeline(((View v, IElementDao vpDao) it, IEntityDao entDao) thTup)
        {
            // This repeats the ElementDao cast from AttachAndValidateExportViewEntDao, so it can
            // throw for the same reason.
            return (thTup, (ElementDao)thTup.it.vpDao);
        }

        /// <summary>
        /// Extracts the Revit view element from an element DAO pipeline row.
        /// </summary>
        /// <param name="thTup">The pipeline row containing the element DAO.</param>
        /// <returns>The Revit view element wrapped by the DAO.</returns>
        private static Element GetRevitViewElementFromViewElementDaoIViewElementPipeline((((View v, IElementDao vpDao) it, IEntityDao entDao) row, ElementDao viewP) thTup)
        {
            // The element comes back through the DAO rather than from the tuple's view, so it
            // reflects whatever the DAO wraps.
            return thTup.viewP.GetElement();
        }

        /// <summary>
        /// Checks whether a preset scope-box option has a usable area value.
        /// </summary>
        /// <param name="sbo">The preset scope-box option wrapper.</param>
        /// <returns>True when the option has a non-null bounding box and a positive area.</returns>
        private static bool PresetScopeBoxIsValidByAreaAndBB(ScopeBoxOpt sbo) => sbo.bb != null && sbo.Area > 0;

        /// <summary>
        /// Negates the configured area value so scope-box options can be ordered largest first.
        /// </summary>
        /// <param name="sbo">The preset scope-box option wrapper.</param>
        /// <returns>The negated area value.</returns>
        private static double PresetScopeBoxOptNegativeArea(ScopeBoxOpt sbo) => sbo.Area * -1;

        /// <summary>
        /// Returns the configured area value for a preset scope-box option.
        /// </summary>
        /// <param name="sbo">The preset scope-box option wrapper.</param>
        /// <returns>The stored scope-box area value.</returns>
        private static double PresetScopeBoxOptArea(ScopeBoxOpt sbo)
        {
            return sbo.Area;
        }

        /// <summary>
        /// Checks whether a Revit element is unpinned and valid for pin-state conditioning.
        /// </summary>
        /// <param name="elem">The Revit element being evaluated.</param>
        /// <returns>True when the element is valid and not pinned.</returns>
        private static bool ElementNotPinnedAndValid(Element elem)
        {
            // IsValidObject is tested first because reading Pinned on a deleted element throws.
            return elem.IsValidObject && elem.Pinned == false;
        }

        /// <summary>
        /// Extracts the Revit Element ID from an element model.
        /// </summary>
        /// <param name="elem">The Revit element being evaluated.</param>
        /// <returns>The Revit Element ID of <paramref name="elem"/>.</returns>
        private static ElementId ElementIdOf(Element elem)
        {
            return elem.Id;
        }

        /// <summary>
        /// Extracts the Revit Element ID from a valid, unpinned element.
        /// </summary>
        /// <param name="elem">The Revit element being evaluated.</param>
        /// <returns>The Revit Element ID of <paramref name="elem"/>.</returns>
        private static ElementId UnpinnedValidElementId(Element elem)
        {
            return elem.Id;
        }

        /// <summary>
        /// Returns the configured area value for a standard scope-box option.
        /// </summary>
        /// <param name="sbo">The scope-box option wrapper.</param>
        /// <returns>The stored scope-box area value.</returns>
        private static double StandardScopeBoxOptArea(ScopeBoxOpt sbo) => sbo.Area;

        /// <summary>
        /// Checks whether a Revit element is unpinned and valid for scope-box conditioning.
        /// </summary>
        /// <param name="elem">The Revit element being evaluated.</param>
        /// <returns>True when the element is valid and not pinned.</returns>
        private static bool ScopedBoxElementNotPinnedAndValid(Element elem)
        {
            // Same order as ElementNotPinnedAndValid: validity before Pinned.
            return elem.IsValidObject && elem.Pinned == false;
        }

        /// <summary>
        /// Extracts the Revit Element ID from a valid, unpinned element.
        /// </summary>
        /// <param name="elem">The Revit element being evaluated.</param>
        /// <returns>The Revit Element ID of <paramref name="elem"/>.</returns>
        private static ElementId ScopedBoxUnpinnedValidElementId(Element elem)
        {
            return elem.Id;
        }

        /// <summary>
        /// Creates the diagnostic label for an Element ID.
        /// </summary>
        /// <param name="eid">The Revit Element ID to describe.</param>
        /// <returns>The string representation of the Element ID.</returns>
        private static string OptOutViewElementIdText(ElementId eid)
        {
            // ElementId.ToString gives the numeric id text, which is used only as a label.
            return eid.ToString();
        }

        /// <summary>
        /// Checks whether an option represents the mirrored-selection option code.
        /// </summary>
        /// <param name="o">The option being evaluated.</param>
        /// <returns>True when the option code is mirror.</returns>
        private static bool AdditionalOptionIsMirror(OptSel o)
        {
            // This is ordinal and case-sensitive, unlike ViewIsToBeMirrored. A code of "mirror"
            // passes that check but fails this one.
            return string.Equals(o.Code, "MIRROR", StringComparison.Ordinal);
        }

        private static bool RevitFileSelectionIsNotCloudModel(RevitProjectFile file) => !file.IsCloudModel;

        /// <summary>
        /// File.Exists returns false rather than throwing for a null, empty or malformed path, so
        /// such entries are simply filtered out.
        /// </summary>
        private static bool RevitFileSourcePathExists(RevitProjectFile file) => System.IO.File.Exists(file.SourceFilePath);

        private static string RevitFileSourcePathIdentity(RevitProjectFile file) => file.SourceFilePath;

        /// <summary>
        /// Determines whether a file has the same name as the target file, ignoring case.
        /// </summary>
        /// <param name="target">The file whose name is matched.</param>
        /// <param name="f">The file being evaluated.</param>
        /// <returns>True when both file names match.</returns>
        private static bool FileNameMatches(FileInfo target, FileInfo f)
        {
            // Only the file name is compared, not the folder. "A.rvt" in two different directories
            // counts as a match, and so do "a.RVT" and "A.rvt".
            return f.Name.Equals(target.Name, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Determines whether a room tag is still a valid Revit object.
        /// </summary>
        /// <param name="rt">The room tag being evaluated.</param>
        /// <returns>True when the room tag is valid.</returns>
        private static bool RoomTagHasQueryDistance(RoomTag rt)
        {
            return rt.IsValidObject;
        }

        /// <summary>
        /// Determines whether a room tag is absent from the list of tags to leave alone.
        /// </summary>
        /// <param name="doNotTouchTags">The room tags to leave alone.</param>
        /// <param name="rt">The room tag being evaluated.</param>
        /// <returns>True when no listed tag has the same unique ID.</returns>
        private static bool RoomTagIsNotListed(List<RoomTag> doNotTouchTags, RoomTag rt)
        {
            // An empty list keeps every tag. Matching uses UniqueId with ordinal comparison, so a
            // tag counts as listed only when its id string is identical. Each call scans the whole
            // list.
            return !doNotTouchTags.Any(dntrt => string.Equals(dntrt.UniqueId, rt.UniqueId, StringComparison.Ordinal));
        }

        /// <summary>
        /// Determines whether a parameter is the leader line parameter.
        /// </summary>
        /// <param name="p">The parameter being evaluated.</param>
        /// <returns>True when the parameter name is "Leader Line".</returns>
        private static bool ParameterBelongsToLinkedRevitFile(Parameter p)
        {
            return string.Equals(p.Definition.Name, "Leader Line", StringComparison.Ordinal);
        }

        /// <summary>
        /// Creates the diagnostic label for an Element ID.
        /// </summary>
        /// <param name="eid">The Revit Element ID to describe.</param>
        /// <returns>The string representation of the Element ID.</returns>
        private static string LinkedRevitFileElementIdText(ElementId eid)
        {
            return eid.ToString();
        }

        /// <summary>
        /// Creates the diagnostic label for a Revit Element ID.
        /// </summary>
        /// <param name="id">The Revit Element ID to describe.</param>
        /// <returns>The string representation of the Element ID.</returns>
        private static string LinkedRevitElementIdText(ElementId id)
        {
            return id.ToString();
        }

        /// <summary>
        /// Checks whether a property option condition is met by the selected options.
        /// </summary>
        /// <param name="optSels">The selected options.</param>
        /// <param name="cond">The property option condition being evaluated.</param>
        /// <returns>True when the condition's rule is satisfied.</returns>
        private static bool PropertyOptCondIsMet(List<OptSel> optSels, PropertyOptCond cond)
        {
            // The rule is evaluated against the whole selection list. An empty selection is
            // handled by OptionRule, not here.
            return OptionRule.SolveRule(optSels, cond.Rule);
        }

        /// <summary>
        /// Applies a property option condition to its element.
        /// </summary>
        /// <param name="doc">The document being changed.</param>
        /// <param name="propOpt">The property option holding the condition.</param>
        /// <param name="cond">The condition to apply.</param>
        private static void ApplyPropertyOptCond(Document doc, PropertyOpt propOpt, PropertyOptCond cond)
        {
            // The condition is applied without checking its rule first; callers filter with
            // PropertyOptCondIsMet beforehand.
            PropertyOptionService.ApplyPropertyOptionConditionToElement(doc, propOpt, cond);
        }

        /// <summary>
        /// Checks whether an element has the same Element ID value as the target element.
        /// </summary>
        /// <param name="target">The element to match.</param>
        /// <param name="tmpElem">The element being evaluated.</param>
        /// <returns>True when both Element ID values are equal.</returns>
        private static bool ElementIdValueMatches(Element target, Element tmpElem)
        {
            // Comparing the raw long values gives the same result as ElementId equality and avoids
            // relying on reference identity.
            return tmpElem.Id.Value == target.Id.Value;
        }

        /// <summary>
        /// Checks whether a scoped element has the same Element ID value as the target element.
        /// </summary>
        /// <param name="target">The element to match.</param>
        /// <param name="tmpElem">The element being evaluated.</param>
        /// <returns>True when both Element ID values are equal.</returns>
        private static bool ScopedElementIdValueMatches(Element target, Element tmpElem)
        {
            // Same value comparison as ElementIdValueMatches.
            return tmpElem.Id.Value == target.Id.Value;
        }

        /// <summary>
        /// Checks whether an element may be changed by a solve: valid, unpinned, not nested,
        /// categorized, outside the excluded category, and still present in the document.
        /// </summary>
        /// <param name="doc">The document holding the element.</param>
        /// <param name="elem">The Revit element being evaluated.</param>
        /// <returns>True when the element may be changed.</returns>
        private static bool ElementIsSolvable(Document doc, Element elem)
        {
            // The checks run left to right and stop at the first false, so IsValidObject must come
            // first: reading Pinned, Category or Id on a deleted element throws. The Category null
            // test must also precede Category.Id. The super-component test rejects nested family
            // instances, and the final GetElement lookup drops elements the document no longer
            // resolves.
            return elem.IsValidObject && !elem.Pinned && ProjectTools.GetSuperComponent(elem) == null && elem.Category != null && elem.Category.Id.Value != -2000301L && doc.GetElement(elem.Id) != null;
        }

        /// <summary>
        /// Checks whether an element may be changed by a scope-box solve: valid, unpinned, not nested,
        /// categorized, outside the excluded category, and still present in the document.
        /// </summary>
        /// <param name="doc">The document holding the element.</param>
        /// <param name="elem">The Revit element being evaluated.</param>
        /// <returns>True when the element may be changed.</returns>
        private static bool ScopedElementIsSolvable(Document doc, Element elem)
        {
            // Same rule and order as ElementIsSolvable. Keep the two in step, or scope-box solves
            // and regular solves will accept different elements.
            return elem.IsValidObject && !elem.Pinned && ProjectTools.GetSuperComponent(elem) == null && elem.Category != null && elem.Category.Id.Value != -2000301L && doc.GetElement(elem.Id) != null;
        }

        /// <summary>
        /// Checks whether a scope-box option condition is met by the selected options.
        /// </summary>
        /// <param name="optSels">The selected options.</param>
        /// <param name="sbocTmp">The scope-box option condition being evaluated.</param>
        /// <returns>True when the condition's rule is satisfied.</returns>
        private static bool ScopeBoxOptCondIsMet(List<OptSel> optSels, ScopeBoxOptCond sbocTmp)
        {
            // Same evaluation as PropertyOptCondIsMet, applied to the scope-box condition's rule.
            return OptionRule.SolveRule(optSels, sbocTmp.Rule);
        }

        /// <summary>
        /// Checks whether an Element ID still resolves to an element in the document.
        /// </summary>
        /// <param name="doc">The document to search.</param>
        /// <param name="id">The Element ID to look up.</param>
        /// <returns>True when the element exists.</returns>
        private static bool ElementIdExistsInDocument(Document doc, ElementId id)
        {
            // This is the exact complement of ElementIdMissingFromDocument; keep the two
            // consistent.
            return doc.GetElement(id) != null;
        }

        /// <summary>
        /// Checks whether an Element ID no longer resolves to an element in the document.
        /// </summary>
        /// <param name="doc">The document to search.</param>
        /// <param name="id">The Element ID to look up.</param>
        /// <returns>True when the element is missing.</returns>
        private static bool ElementIdMissingFromDocument(Document doc, ElementId id)
        {
            // True for ids that no longer resolve, including ids removed earlier in the same
            // document session.
            return doc.GetElement(id) == null;
        }

        /// <summary>
        /// Checks whether a scope-box option is not among the given Element IDs.
        /// </summary>
        /// <param name="ids">The Element IDs to exclude.</param>
        /// <param name="sbo">The scope-box option wrapper.</param>
        /// <returns>True when the scope box's Element ID is not in <paramref name="ids"/>.</returns>
        private static bool ScopeBoxOptNotInIds(HashSet<ElementId> ids, ScopeBoxOpt sbo)
        {
            // HashSet lookup uses ElementId equality, so any Id with the same value is excluded,
            // whichever instance was stored.
            return !ids.Contains(sbo.ScopeBox.Id);
        }

        /// <summary>
        /// Checks whether a scope-box option's element still exists in the document.
        /// </summary>
        /// <param name="doc">The document to search.</param>
        /// <param name="sbo">The scope-box option wrapper.</param>
        /// <returns>True when the scope box is found; false when it is missing or the lookup fails.</returns>
        private static bool ScopeBoxOptExistsInDocument(Document doc, ScopeBoxOpt sbo)
        {
            // Any exception from the lookup counts as "not in the document". This covers a null
            // option or a null scope box, not only a stale Id.
            try
            {
                Element found = doc.GetElement(sbo.ScopeBox.Id);
                return found != null;
            }
            catch (Exception)
            {
                // Swallowing the exception makes callers treat a failed lookup exactly like a
                // missing element.
                return false;
            }
        }
        #endregion Model Adapters
}
