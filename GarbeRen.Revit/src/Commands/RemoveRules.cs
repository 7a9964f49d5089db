/*
 * Removes eight kinds of option entities from the selected elements' extensible storage and clears
 * the option labels in the active view, all inside one "Remove Rules" transaction. The schemas are
 * fetched once up front, so the loop only tests and deletes. The selection comes from the active
 * view or, when that is empty, from a filtered prompt; a cancelled or empty pick ends with
 * Cancelled before any transaction starts. An exception inside the transaction block disposes the
 * uncommitted transaction, which Revit rolls back. Any exception is logged and returns Cancelled.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Tools.Admin;
using GarbeRen.Revit.Tools.Autodim;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Services.Gnb;
using GarbeRen.Revit.Services.Settings;
using GarbeRen.Revit.Services.Settings.Autodim;
using GarbeRen.Revit.Services.Settings.Macro;
using GarbeRen.Revit.Services.Shared;
using GarbeRen.Revit.Services.Shared.CopyUtility;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using GarbeRen.Revit.Controllers.Revit;

namespace GarbeRen.Revit.Commands
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]

    public class RemoveRules : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
        {
            try
            {
                Logger.LogEvent("Utilities - Remove Rules");
                Document doc = commandData.Application.ActiveUIDocument.Document;
                UIDocument uiDoc = new UIDocument(doc);

                // These are the same eight schemas that CopyWithRules writes back onto copies, so
                // an element cleared here has nothing left for that command to carry over.
                var schemaObjectOpt = SchemaProvider.ObjectOptionSchema();
                var schemaPropertyOption = SchemaProvider.PropertyOptionSchema();
                var schemaTextOption = SchemaProvider.TextOptionSchema();
                var schemaTransformOption = SchemaProvider.TransformOptionSchema();
                var schemaScopeBoxOpt = SchemaProvider.ScopeBoxOptionSchema();
                var schemaGlobalParamOpt = SchemaProvider.GlobalParameterOptionSchema();
                var schemaExtOpeningAutoDimOpt = SchemaProvider.ExtOpeningAutoDimSchema();
                var schemaIntAutoDimWallInstanceOverridesOpt = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();

                // The active view's selection is used whenever it holds at least one element; only
                // otherwise is the user prompted with SelObjectOptionFilter.
                List<Autodesk.Revit.DB.Element> selElems = ProjectTools.GetSelectionFromActiveView(uiDoc, default(BuiltInCategory));
                if (selElems.Count < 1) selElems = UserInput.SelectElems(uiDoc, new SelObjectOptionFilter(), "Select Element(s) to Remove Rules f̲r̲o̲m̲.", false);
                // A null list means the prompt was cancelled and an empty one that nothing was
                // picked; either ends the command without touching the model.
                if (selElems == null) return Result.Cancelled;
                if (selElems.Count < 1) return Result.Cancelled;                
                using (Autodesk.Revit.DB.Transaction transaction = new Autodesk.Revit.DB.Transaction(doc, "Remove Rules"))
                {
                    transaction.Start();
                    {
                        foreach(var elem in selElems)
                        {
                            // Every element gets its own data access object, so each element's
                            // entities are tested and deleted independently of the others.
                            var elementDao = ElementDaoFactory.Create(elem);
                            // An entity is deleted only when it is valid on the element, so a
                            // schema the element never held is skipped and an element with none is
                            // left unchanged.
                            if (elementDao.GetEntity(schemaObjectOpt).IsValid())
                                elementDao.DeleteEntity(schemaObjectOpt);

                            if (elementDao.GetEntity(schemaPropertyOption).IsValid())
                                elementDao.DeleteEntity(schemaPropertyOption);

                            if (elementDao.GetEntity(schemaTextOption).IsValid())
                                elementDao.DeleteEntity(schemaTextOption);

                            if (elementDao.GetEntity(schemaTransformOption).IsValid())
                                elementDao.DeleteEntity(schemaTransformOption);

                            if (elementDao.GetEntity(schemaScopeBoxOpt).IsValid())
                                elementDao.DeleteEntity(schemaScopeBoxOpt);

                            if (elementDao.GetEntity(schemaGlobalParamOpt).IsValid())
                                elementDao.DeleteEntity(schemaGlobalParamOpt);

                            if (elementDao.GetEntity(schemaExtOpeningAutoDimOpt).IsValid())
                                elementDao.DeleteEntity(schemaExtOpeningAutoDimOpt);

                            if (elementDao.GetEntity(schemaIntAutoDimWallInstanceOverridesOpt).IsValid())
                                elementDao.DeleteEntity(schemaIntAutoDimWallInstanceOverridesOpt);
                        }
                    }
                    // Label removal is passed the document and active view, not the selection, and
                    // runs once after the loop. Because it shares the transaction, labels and
                    // entities are either all removed on commit or all kept on rollback.
                    OptionLabelTools.DeleteAllOptionLabels(doc, doc.ActiveView);
                    transaction.Commit();
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(RemoveRules)}", ex);
                // The result is Cancelled rather than Failed, and the exception is logged here
                // instead of being passed on to Revit through message.
                Result result = Result.Cancelled;
                ProjectData.ClearProjectError();
                return result;
            }

            return Result.Succeeded;

        }
    }
}
