/*
 * Static collectors that read a Revit document or the current UI selection and return fresh lists:
 * element types and instances sorted by name, line styles, global parameters in document order,
 * worksets combined with rules kept in extensible storage, and the selection filtered by category
 * or by active-view presence. Each method logs its own name on entry and keeps no state between
 * calls. GetLineStyles alone starts a transaction and rolls it back, so it needs a document where
 * a transaction can be started.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using PCON.Revit.API;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using static GarbeRen.Revit.Revit2022Extentions;

namespace GarbeRen.Revit;

public sealed partial class ProjectTools
{

    public static List<Element> GetAllElementTypes(Autodesk.Revit.DB.Document doc)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetAllElementTypes)}");

        List<Element> ret = new List<Element>();

        // A type is kept if either its family name or its own name is non-empty. The list is
        // sorted by family name, then by name, so family "A" with types "Y" and "X" yields A/X,
        // then A/Y; a null family name sorts first under the default string comparer.
        var elements = new FilteredElementCollector(doc)
            .WhereElementIsElementType()
            .Select(tmpElemType => (ElementType)tmpElemType)
            .Where(tmpElemType => !string.IsNullOrEmpty(tmpElemType.FamilyName) || !string.IsNullOrEmpty(tmpElemType.Name))
            .OrderBy(tmpElemType => tmpElemType.FamilyName)
            .ThenBy(tmpElemType => tmpElemType.Name)
            .ToList();

        // The query produces ElementType items, and they are copied into a List<Element> to match
        // the return type.
        foreach (ElementType tmpElemType in elements)
        {
            ret.Add(tmpElemType);
        }

        return ret;
    }

    public static List<Element> GetAllElements(Autodesk.Revit.DB.Document doc)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetAllElements)}");

        List<Element> ret = new();

        // Only instances are collected; unnamed ones are dropped, and the rest are sorted by Name
        // alone.
        var elements = new FilteredElementCollector(doc)
            .WhereElementIsNotElementType()
            .Where(tmpElem => !string.IsNullOrEmpty(tmpElem.Name))
            .OrderBy(tmpElem => tmpElem.Name)
            .ToList();

        foreach (Element tmpElem in elements)
        {
            ret.Add(tmpElem);
        }

        return ret;
    }

    public static List<Element> GetLineStyles(Autodesk.Revit.DB.Document doc)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetLineStyles)}");

        List<Element> ret = new List<Element>();

        // Line styles are read from a detail curve, which needs a view to host it. A plan view and
        // a curve are created only for that purpose, and the rollback at the end removes both, so
        // the document ends unchanged.
        using (var t = new Transaction(doc, "Get Line Styles"))
        {
            t.Start();

            // Any level will do here, because the view only hosts the temporary curve.
            var lvl = new FilteredElementCollector(doc)
                .OfCategory(BuiltInCategory.OST_Levels)
                .WhereElementIsNotElementType()
                .ElementAtOrDefault(0);

            ViewPlan vp = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), lvl.Id);
            DetailCurve dcurve = doc.Create.NewDetailCurve(vp, Line.CreateBound(new XYZ(0, 0, 0), new XYZ(10, 0, 0)));

            foreach (ElementId eId in dcurve.GetLineStyleIds())
            {
                ret.Add(doc.GetElement(eId));
            }

            // The sort by Name runs before the rollback; the returned line style elements existed
            // before the transaction, so they remain in the document afterwards.
            List<Element> ordered = ret
                .OrderBy(tmpElem => tmpElem.Name)
                .ToList();

            ret = new List<Element>(ordered);

            t.RollBack();
        }
        return ret;
    }

    /// <summary>
    /// Returns the members of a Revit enum as name/int pairs for the few integer built-in
    /// parameters listed below. A parameter that is not integer-typed, or not in the list, yields
    /// an empty list.
    /// </summary>
    public static List<EnumModel> GetParameterEnumValues(Parameter param)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetParameterEnumValues)}");
        var ret = new List<EnumModel>();

        if (param.StorageType == StorageType.Integer)
        {
            // A built-in parameter's id value equals its BuiltInParameter value, so each branch
            // compares the id against the enum converted to long.
            if (param.Id.Value == Convert.ToInt64(BuiltInParameter.WALL_CENTER_LOCATION))
            {
                foreach (WallLocationLine tmpWLL in Enum.GetValues(typeof(WallLocationLine)))
                {
                    ret.Add(new EnumModel(tmpWLL.ToString(), (int)tmpWLL));
                }
            }
            else if (param.Id.Value == Convert.ToInt64(BuiltInParameter.DIM_SPACING_JUST) || param.Id.Value == Convert.ToInt64(BuiltInParameter.GRID_SPACING_JUST))
            {
                foreach (SpacingRuleJustification tmpSRJ in Enum.GetValues(typeof(SpacingRuleJustification)))
                {
                    ret.Add(new EnumModel(tmpSRJ.ToString(), (int)tmpSRJ));
                }
            }
            else if (param.Id.Value == Convert.ToInt64(BuiltInParameter.VIEWER_DISCIPLINE))
            {
                foreach (ViewDiscipline tmpVD in Enum.GetValues(typeof(ViewDiscipline)))
                {
                    ret.Add(new EnumModel(tmpVD.ToString(), (int)tmpVD));
                }
            }
            else if (param.Id.Value == Convert.ToInt64(BuiltInParameter.SHOW_HIDDEN_LINES))
            {
                foreach (ShowHiddenLinesValues tmpVD in Enum.GetValues(typeof(ShowHiddenLinesValues)))
                {
                    ret.Add(new EnumModel(tmpVD.ToString(), (int)tmpVD));
                }
            }
            else if (param.Id.Value == Convert.ToInt64(BuiltInParameter.TEXT_ALIGN_HORZ))
            {
                foreach (HorizontalTextAlignment tmpVD in Enum.GetValues(typeof(HorizontalTextAlignment)))
                {
                    ret.Add(new EnumModel(tmpVD.ToString(), (int)tmpVD));
                }
            }
            else if (param.Id.Value == Convert.ToInt64(BuiltInParameter.LEADER_LINE) || param.Id.Value == Convert.ToInt64(BuiltInParameter.DIM_REFERENCE_ATTACHMENT_DIMLINE_1))
            {
                // The LeaderAtachement enum serves both the leader-line parameter and the first
                // dimension-line attachment parameter.
                foreach (LeaderAtachement tmpVD in Enum.GetValues(typeof(LeaderAtachement)))
                {
                    ret.Add(new EnumModel(tmpVD.ToString(), (int)tmpVD));
                }
            }
        }
        return ret;
    }

    public static List<GlobalParameter> GetGlobalParameters(Autodesk.Revit.DB.Document doc)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetGlobalParameters)}");
        var ret = new List<GlobalParameter>();

        // The manager's order is kept, with no sorting by name.
        foreach (var eid in GlobalParametersManager.GetGlobalParametersOrdered(doc))
        {
            ret.Add((GlobalParameter)doc.GetElement(eid));
        }

        return ret;
    }

    public static List<WorksetModel> GetWorksets(Autodesk.Revit.DB.Document doc)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetWorksets)}");

        List<WorksetModel> ret = new();
        // One WorksetModel is made per workset the collector returns, with no filter on workset
        // kind.
        foreach (var workset in new FilteredWorksetCollector(doc).ToList().ToList())
        {
            ret.Add(new WorksetModel(doc, workset));
        }

        SchemaDto worksetOptionsSchema = SchemaProvider.WorksetOptionsSchema();
        SchemaDto worksetOptionSchema = SchemaProvider.WorksetOptionSchema();
        // Workset rules are stored as an entity on the first project-information element.
        var projectInfo = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_ProjectInformation).ElementAtOrDefault(0) as ProjectInfo;

        var projectInfoElement = ElementDaoFactory.Create(projectInfo);

        IEntityDao worksetOptionsEntity = projectInfoElement.GetEntity(worksetOptionsSchema);
        // When no entity is stored, every model keeps the Rule that WorksetModel gave it.
        if (worksetOptionsEntity.IsValid())
        {
            // Each stored option holds a WorksetId and a Rule. A rule is applied to the first
            // model with a matching integer id, and an id with no matching workset is ignored. If
            // two options share an id, the later one wins.
            foreach (Entity worksetOptions in worksetOptionsEntity.Get<IList<Entity>>("Options"))
            {
                var worksetOption = worksetOptions;

                var worksetId = worksetOption.Get<int>("WorksetId");
                var worksetRule = worksetOption.Get<string>("Rule");
                var workset = ret.Where(x => x.Workset.Id.IntegerValue == worksetId);
                if (workset.Count() > 0)
                    workset.ElementAtOrDefault(0).Rule = worksetRule;
            }
        }

        return ret;
    }

    /// <summary>
    /// A cat of default(BuiltInCategory), value 0, means no category filter, so every selected
    /// element is returned.
    /// </summary>
    public static List<Element> GetSelection(UIDocument uidoc, BuiltInCategory cat = default)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetSelection)}");
        var doc = uidoc.Document;
        List<Element> ret = new();
        foreach (ElementId eid in uidoc.Selection.GetElementIds())
        {
            Element tmpElement = doc.GetElement(eid);
            if (cat == default(BuiltInCategory))
            {
                ret.Add(tmpElement);
            }
            else if (tmpElement.Category.Id.Value == (long)cat)
            {
                ret.Add(tmpElement);
            }
        }
        return ret;
    }

    public static List<Element> GetSelectionFromActiveView(UIDocument uidoc, BuiltInCategory cat = default)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetSelectionFromActiveView)}");
        var doc = uidoc.Document;
        List<Element> ret = new();
        foreach (ElementId eid in uidoc.Selection.GetElementIds())
        {
            Element tmpElement = doc.GetElement(eid);

            // An element with no bounding box in the active view is skipped before any category
            // test, so the category rule below applies only to elements that pass this check.
            if (tmpElement.get_BoundingBox(doc.ActiveView) == null)
            {
                continue;
            }
            else if (cat == default(BuiltInCategory))
            {
                ret.Add(tmpElement);
            }
            else if (tmpElement.Category.Id.Value == (long)cat)
            {
                ret.Add(tmpElement);
            }
        }
        return ret;
    }

    /// <summary>
    /// The argument is typed object and is cast to Document, so any other type throws
    /// InvalidCastException here.
    /// </summary>
    public static string GetXrayHouseCode(object doc)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetXrayHouseCode)}");
        return Utils.getHouseCodeFromProject((Document)doc);
    }

    /// <summary>
    /// Takes the same object argument as GetXrayHouseCode, with the same cast to Document.
    /// </summary>
    public static string GetXrayHouseName(object doc)
    {
        Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetXrayHouseName)}");
        return Utils.getHouseNameFromProject((Document)doc);
    }
}
