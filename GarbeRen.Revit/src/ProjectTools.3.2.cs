/*
 * Static helpers that read lists from an open Revit document for the rest of the tool: element
 * types, instances, line styles, global parameters, worksets and the current selection. Most build
 * a fresh list, and several sort it by name before returning it. GetLineStyles is the only one
 * that changes the model, and it undoes its changes by rolling back. GetWorksets combines live
 * workset data with per-workset rules stored as extensible storage on the project information
 * element. Each method first writes a debug log entry of the form "ProjectTools.MethodName".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.UI;
using Newtonsoft.Json;
using ZENRERO.Revit.API;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

using GarbeRen.Revit.Models;

using GarbeRen.Revit.DTOs;

namespace GarbeRen.Revit
{
    public static partial class ProjectTools
    {

        /// <summary>
        /// Returns every element type whose family name or type name is non-empty, sorted by family
        /// name and then by type name. Types with a null or empty family name sort ahead of named
        /// families.
        /// </summary>
        public static List<Element> GetAllElementTypes(Document doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ProjectTools), nameof(GetAllElementTypes)));

            List<Element> retList = new List<Element>();
            // The typed range variable casts each collected element to ElementType so that
            // FamilyName can be read.
            var sortedList = from ElementType tmpElemType in new FilteredElementCollector(doc).WhereElementIsElementType()
                             where !string.IsNullOrEmpty(tmpElemType.FamilyName) || !string.IsNullOrEmpty(tmpElemType.Name)
                             orderby tmpElemType.FamilyName ascending, tmpElemType.Name ascending
                             select tmpElemType;

            foreach (ElementType TmpElem in sortedList.ToList())
            {
                retList.Add(TmpElem);
            }

            return retList;
        }


        /// <summary>
        /// Returns every non-type element with a non-empty Name, sorted by that name using the
        /// default string comparer.
        /// </summary>
        public static List<Element> GetAllElements(Document doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ProjectTools), nameof(GetAllElements)));

            List<Element> retList = new List<Element>();
            var sortedList = from Element tmpElem in new FilteredElementCollector(doc).WhereElementIsNotElementType()
                             where !string.IsNullOrEmpty(tmpElem.Name)
                             orderby tmpElem.Name ascending
                             select tmpElem;

            foreach (Element TmpElem in sortedList.ToList())
            {
                retList.Add(TmpElem);
            }

            return retList;
        }


        /// <summary>
        /// Line styles are read from a temporary detail line, which needs a view to be drawn in. A
        /// throwaway floor plan and line are created inside a transaction that is always rolled
        /// back, so the model is left as it was. The document must contain at least one level and
        /// must accept a new transaction.
        /// </summary>
        public static List<Element> GetLineStyles(Document doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ProjectTools), nameof(GetLineStyles)));

            List<Element> retList = new List<Element>();
            using (Transaction TmpTrans = new Transaction(doc, "Get Line Styles"))
            {
                TmpTrans.Start();

                FilteredElementCollector planLevelList = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_Levels).WhereElementIsNotElementType();
                // The first level the collector returns is used. Any level will do, because the
                // plan only has to exist long enough to host the line.
                Level tmpLevel = (Level)planLevelList.ElementAtOrDefault(0);
                ViewPlan tmpViewPlan = ViewPlan.Create(doc, doc.GetDefaultElementTypeId(ElementTypeGroup.ViewTypeFloorPlan), tmpLevel.Id);

                // A 10-unit line along X is enough. Only its list of allowed line styles is read,
                // not its geometry.
                DetailCurve tmpLine = doc.Create.NewDetailCurve(tmpViewPlan, Line.CreateBound(new XYZ(0, 0, 0), new XYZ(10, 0, 0)));
                foreach (ElementId i in tmpLine.GetLineStyleIds())
                {
                    retList.Add(doc.GetElement(i));
                }
                // Sorting happens before the rollback, while the transaction is still open.
                var TmpList = from Element tmpElem in retList orderby tmpElem.Name ascending select tmpElem;
                retList = new List<Element>(TmpList);

                TmpTrans.RollBack();
            }

            return retList;
        }


        /// <summary>
        /// Maps certain integer-stored parameters to the members of the Revit enum they hold. Each
        /// member is returned as a name plus its integer value, for example to fill a dropdown. A
        /// non-integer parameter, or an id outside the fixed set below, gives an empty list.
        /// </summary>
        public static List<EnumModel> GetParameterEnumValues(Parameter param)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ProjectTools), nameof(GetParameterEnumValues)));

            List<EnumModel> retList = new List<EnumModel>();
            if (param.StorageType == StorageType.Integer)
            {
                // The parameter id is compared with fixed negative built-in ids. Two branches each
                // accept two ids that share the same enum.
                if (param.Id.Value == -1001122)
                {
                    foreach (WallLocationLine tmpEnum in Enum.GetValues(typeof(WallLocationLine)))
                    {
                        retList.Add(new EnumModel(tmpEnum.ToString(), (int)tmpEnum));
                    }
                }
                else if (param.Id.Value == -1013305 || param.Id.Value == -1013304)
                {
                    foreach (SpacingRuleJustification tmpEnum in Enum.GetValues(typeof(SpacingRuleJustification)))
                    {
                        retList.Add(new EnumModel(tmpEnum.ToString(), (int)tmpEnum));
                    }
                }
                else if (param.Id.Value == -1005163)
                {
                    foreach (ViewDiscipline tmpEnum in Enum.GetValues(typeof(ViewDiscipline)))
                    {
                        retList.Add(new EnumModel(tmpEnum.ToString(), (int)tmpEnum));
                    }
                }
                else if (param.Id.Value == -1154613)
                {
                    foreach (ShowHiddenLinesValues tmpEnum in Enum.GetValues(typeof(ShowHiddenLinesValues)))
                    {
                        retList.Add(new EnumModel(tmpEnum.ToString(), (int)tmpEnum));
                    }
                }
                else if (param.Id.Value == -1006308)
                {
                    foreach (HorizontalTextAlignment tmpEnum in Enum.GetValues(typeof(HorizontalTextAlignment)))
                    {
                        retList.Add(new EnumModel(tmpEnum.ToString(), (int)tmpEnum));
                    }
                }
                else if (param.Id.Value == -1150230 || param.Id.Value == -1150231)
                {
                    foreach (LeaderAtachement tmpEnum in Enum.GetValues(typeof(LeaderAtachement)))
                    {
                        retList.Add(new EnumModel(tmpEnum.ToString(), (int)tmpEnum));
                    }
                }
            }

            return retList;
        }


        /// <summary>
        /// Keeps the order returned by GetGlobalParametersOrdered and casts each id's element to
        /// GlobalParameter.
        /// </summary>
        public static List<GlobalParameter> GetGlobalParameters(Document doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ProjectTools), nameof(GetGlobalParameters)));

            List<GlobalParameter> retList = new List<GlobalParameter>();
            IList<ElementId> params_ = GlobalParametersManager.GetGlobalParametersOrdered(doc);
            foreach (ElementId id in params_)
            {
                retList.Add((GlobalParameter)doc.GetElement(id));
            }

            return retList;
        }


        /// <summary>
        /// First wraps every workset the collector returns in a WorksetModel. Then the project
        /// information's extensible storage is read, and a Rule is copied onto the matching models.
        /// Worksets with no stored entry keep whatever Rule WorksetModel gives them by default.
        /// </summary>
        public static List<WorksetModel> GetWorksets(Document doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ProjectTools), nameof(GetWorksets)));

            List<WorksetModel> retList = new List<WorksetModel>();
            var worksets = new FilteredWorksetCollector(doc);
            foreach (Workset workset in worksets.ToList())
            {
                retList.Add(new WorksetModel(doc, workset));
            }

            SchemaDto schema = SchemaProvider.WorksetOptionsSchema();
            SchemaDto schemaChild = SchemaProvider.WorksetOptionSchema();
            FilteredElementCollector infoList = new FilteredElementCollector(doc);
            infoList.OfCategory(BuiltInCategory.OST_ProjectInformation);
            // The project information element is taken as the first element in its category.
            ProjectInfo projectInfo = (ProjectInfo)infoList.ElementAtOrDefault(0);

            IElementDao entityDao = ElementDaoFactory.Create(projectInfo);
            IEntityDao entity = entityDao.GetEntity(schema);
            // When no entity exists for the options schema, the storage step is skipped and the
            // bare models are returned.
            if (entity.IsValid())
            {
                // "Options" holds a list of child entities. Each child carries an int "WorksetId"
                // and a string "Rule".
                IList<Autodesk.Revit.DB.ExtensibleStorage.Entity> entities = entity.Get<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("Options");
                foreach (Autodesk.Revit.DB.ExtensibleStorage.Entity tmpEntity in entities)
                {
                    var WorksetId = tmpEntity.Get<int>("WorksetId");
                    var EditableBy = tmpEntity.Get<string>("Rule");
                    // The stored id is matched against each model's ElementId integer value. A
                    // stored id with no matching workset is ignored. If the same id appears more
                    // than once, the last entry read sets the Rule.
                    var tmpList = from WorksetModel TmpModel in retList where ((ElementId)TmpModel.ElementId).IntegerValue == WorksetId select TmpModel;
                    if (tmpList.Count() > 0)
                    {
                        tmpList.ElementAtOrDefault(0).Rule = EditableBy;
                    }
                }
            }

            return retList;
        }


        /// <summary>
        /// Returns the selected elements in selection order. The default cat of 0 means no category
        /// filter.
        /// </summary>
        public static List<Element> GetSelection(UIDocument uidoc, BuiltInCategory cat = 0)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ProjectTools), nameof(GetSelection)));

            Document doc = uidoc.Document;
            List<Element> retList = new List<Element>();
            foreach (ElementId i in uidoc.Selection.GetElementIds())
            {
                Element TmpElem = doc.GetElement(i);
                if (cat == 0)
                {
                    retList.Add(TmpElem);
                }
                else
                {
                    // Category element ids carry the same numbers as BuiltInCategory, so casting
                    // cat to long allows a direct comparison.
                    if (TmpElem.Category.Id.Value == (long)cat)
                    {
                        retList.Add(TmpElem);
                    }
                }
            }

            return retList;
        }


        /// <summary>
        /// Works like GetSelection, but skips selected elements that have no bounding box in the
        /// active view.
        /// </summary>
        public static List<Element> GetSelectionFromActiveView(UIDocument uidoc, BuiltInCategory cat = 0)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ProjectTools), nameof(GetSelectionFromActiveView)));

            Document doc = uidoc.Document;
            List<Element> retList = new List<Element>();
            foreach (ElementId i in uidoc.Selection.GetElementIds())
            {
                Element TmpElem = doc.GetElement(i);
                // A null box is treated as "not present in this view", and the element is dropped
                // before the category test.
                if (TmpElem.get_BoundingBox(doc.ActiveView) == null)
                {
                }
                else if (cat == 0)
                {
                    retList.Add(TmpElem);
                }
                else
                {
                    if (TmpElem.Category.Id.Value == (long)cat)
                    {
                        retList.Add(TmpElem);
                    }
                }
            }

            return retList;
        }


        /// <summary>
        /// Takes an object and casts it to Document, so passing anything else throws
        /// InvalidCastException. The result comes straight from Utils.getHouseCodeFromProject.
        /// </summary>
        public static string GetXrayHouseCode(object doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ProjectTools), nameof(GetXrayHouseCode)));

            return Utils.getHouseCodeFromProject((Document)doc);
        }

        /// <summary>
        /// Same cast as GetXrayHouseCode. The result comes from Utils.getHouseNameFromProject.
        /// </summary>
        public static string GetXrayHouseName(object doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ProjectTools), nameof(GetXrayHouseName)));

            return Utils.getHouseNameFromProject((Document)doc);
        }

    }
}
